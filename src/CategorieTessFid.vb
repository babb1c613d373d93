Imports TPSqlServer.MSSqlServer

Public Class CategorieTessFid
    Inherits TPAnag.AnagBase

    Public Const TableName As String = "CategoriaTessereFidelity"

    Public Const TableField_ID As String = "IDCategoriaTessFid"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"

    Public Sub New(ByVal DBParams As DBParameters)
        ' This is the same base call as in AccumulatoriFidelity: this table's name twice,
        ' IDCategoriaTessFid as key and sole array entry, and Codice as code column.
        MyBase.New(DBParams, TableName, TableName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
