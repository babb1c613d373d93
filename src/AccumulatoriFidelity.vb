Imports TPSqlServer.MSSqlServer

Public Class AccumulatoriFidelity
    Inherits TPAnag.AnagBase

    Public Const TableName As String = "AccumulatoreFidelity"

    Public Const TableField_ID As String = "IDAccumulatoreFid"
    Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    ''' <summary>
    ''' The example writes 1 here for its points accumulator.
    ''' </summary>
    Public Const TableField_FLSaldoCasse As String = "FLSaldoCasse"

    Public Sub New(ByVal DBParams As DBParameters)
        ' Codice is passed as the code column, and the array holds IDAccumulatoreFid, the same
        ' field as the key.
        MyBase.New(DBParams, TableName, TableName, TableField_ID, TableField_Codice, {TableField_ID})
    End Sub
End Class
