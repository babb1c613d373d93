Imports System.Data.SqlClient

''' <summary>
''' Wraps one table of fidelity card circuits. The constructor opens a connection that every lookup,
''' stored procedure call and list query here shares until Dispose closes it.
''' </summary>
Public Class CircuitiTessFid
    Implements IDisposable

    Public Const TableName As String = "CircuitoTessereFidelity"

    ''' <summary>
    ''' These column names are used both in SQL text and in reader lookups, so renaming a column
    ''' means changing the matching constant.
    ''' </summary>
    Public Const TableField_ID As String = "IDCircuitoTessFid"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"

    ''' <summary>
    ''' Holds the row values for one circuit. ID -1 marks an item not yet stored, and GetItem also
    ''' returns it when no row matches. TimeStamp is kept as Object because it is handed back
    ''' unchanged to the update and delete procedures.
    ''' </summary>
    Public Structure CircuitoTessFid
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Opened in the constructor and set to Nothing by Dispose, so any call made after Dispose
    ''' passes Nothing as its connection.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Function GetItemID(ByVal Codice As String) As Integer
        ' Stays -1 when the scalar call yields Nothing, so callers test for -1 to detect an
        ' unknown code.
        Dim IDCircuitoTessFid As Integer = -1

        ' The code is trimmed and its single quotes are doubled before it goes inside the quoted
        ' literal: "  O'K " becomes 'O''K'.
        Dim SQLQuery As String = String.Format("SELECT IDCircuitoTessFid FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim().Replace("'", "''"))

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Dim ret As Object = objSQLSrv.ExecuteScalar(SQLQuery, _DBConn)

        If ret IsNot Nothing Then
            IDCircuitoTessFid = ret
        End If

        Return IDCircuitoTessFid
    End Function

    Public Function GetItem(ByVal IDCircuitoTessFid As Integer) As CircuitoTessFid
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDCircuitoTessFid = {1}", TableName, IDCircuitoTessFid)

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Dim rdr As SqlDataReader = objSQLSrv.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim ret As New CircuitoTessFid
        ' Defaults are set before reading, so an unmatched ID returns ID -1 with empty strings
        ' rather than a partly filled structure.
        ret.SetDefault()

        If rdr.Read() Then
            ret.ID = rdr(TableField_ID)
            ' ToString turns a DBNull in a text column into an empty string. ID and TimeStamp are
            ' assigned directly instead.
            ret.Codice = rdr(TableField_Codice).ToString()
            ret.Descrizione = rdr(TableField_Descrizione).ToString()
            ret.Nota = rdr(TableField_Nota).ToString
            ret.TimeStamp = rdr(TableField_TimeStampCol)
        End If

        rdr.Close()

        Return ret
    End Function

    Public Sub AddItem(ByRef Item As CircuitoTessFid)
        ' Names and values are paired by position, so a new parameter must go into both arrays at
        ' the same index. Nothing and -1 fill the two output slots. After the call, the generated
        ' ID and the new row version are copied back into the ByRef Item.
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspInsCircuitoTessFid", "@TimeStampCol", "@IDCircuitoTessFid") With {
            .ParametersName = {"@Codice", "@Descrizione", "@Nota", "@TimeStampCol", "@IDCircuitoTessFid"},
            .ParametersValue = {Item.Codice, Item.Descrizione, Item.Nota, Nothing, -1}}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.ID = objSPP.IDFieldValue
        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As CircuitoTessFid)
        ' Item.TimeStamp goes in as @OriginalTimeStampCol, the version the caller last read. The
        ' new version read back afterwards lets the same Item be updated again without reloading
        ' it.
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspUpdCircuitoTessFid", "@TimeStampCol", Nothing) With {
            .ParametersName = {"@IDCircuitoTessFid", "@Codice", "@Descrizione", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"},
            .ParametersValue = {Item.ID, Item.Codice, Item.Descrizione, Item.Nota, Item.TimeStamp, Nothing}}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = objSPP.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As CircuitoTessFid)
        ' The ID and the last-read TimeStamp are sent together, so Item should come from GetItem,
        ' AddItem or UpdItem.
        Dim objSPP As New TPSqlServer.MSSqlServer.StoredProcedureProperty("uspDelCircuitoTessFid", Nothing, Nothing)
        objSPP.ParametersName = {"@IDCircuitoTessFid", "@TimeStampCol"}
        objSPP.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim objSSQLSrv As New TPSqlServer.MSSqlServer
        objSSQLSrv.ExecStoredProcedure(objSPP, _DBConn, TPSqlServer.MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Fields are joined with commas, and Filter and Sort are appended verbatim, so they must
    ''' already be valid SQL with any quotes escaped. For example, Fields {"Codice","Descrizione"},
    ''' Filter "Codice LIKE 'A%'" and Sort "Descrizione" give SELECT Codice,Descrizione FROM
    ''' CircuitoTessereFidelity WHERE Codice LIKE 'A%' ORDER BY Descrizione. Nothing or an empty
    ''' array selects *.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"

        If (Fields Is Nothing) OrElse (Fields.Length = 0) Then
            SQLQuery = String.Format(SQLQuery, "*", TableName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), TableName)
        End If
        If (Not String.IsNullOrWhiteSpace(Filter)) Then
            SQLQuery = SQLQuery + " WHERE " + Filter
        End If
        If (Not String.IsNullOrWhiteSpace(Sort)) Then
            SQLQuery = SQLQuery + " ORDER BY " + Sort
        End If

        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        Dim dt As DataTable = objSQLSrv.GetDataTable(SQLQuery, _DBConn, TableField_ID, 360)

        Return dt
    End Function

    Public Sub New(ByVal DBParams As TPSqlServer.MSSqlServer.DBParameters)
        Dim objSQLSrv As New TPSqlServer.MSSqlServer
        ' The connection stays open for the object's whole lifetime, so callers should dispose it,
        ' for example with a Using block.
        _DBConn = objSQLSrv.OpenDBConn(DBParams, 400, 120)
    End Sub

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' Set outside the disposing branch, so a second Dispose call does nothing and the
        ' connection is closed only once.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
