Imports TPSqlServer.MSSqlServer

' The balance of each card on each accumulator: the sum of the card's valid movements.
Public Class AccumulatoreFidelity_Saldi
    Inherits TPAnag.AnagBase

    Public Const ViewName As String = "viewAccumulatoreFidelity_Saldi"

    Public Const TableField_IDTessFid As String = "IDTessFid"
    Public Const TableField_IDAccumulatoreFid As String = "IDAccumulatoreFid"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
    Public Const TableField_FLSaldoCasse As String = "FLSaldoCasse"
    Public Const TableField_DataInizioRaccoltaFid As String = "DataInizioRaccoltaFid"
    Public Const TableField_PrioritaCasseRaccoltaFid As String = "PrioritaCasseRaccoltaFid"
    Public Const TableField_Saldo As String = "Saldo"

    Public Sub New(ByVal DBParams As DBParameters)
        ' The view's name is passed in both places where the table classes pass their table name.
        ' The card ID is the key, the code field is empty, and the last argument is Nothing, where
        ' AccumulatoriFidelity and CategorieTessFid pass an array holding their ID field.
        MyBase.New(DBParams, ViewName, ViewName, TableField_IDTessFid, String.Empty, Nothing)
    End Sub
End Class
