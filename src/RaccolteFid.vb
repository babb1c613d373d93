Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

''' <summary>
''' Every instance opens its own connection in the constructor and holds it until Dispose. All
''' methods run their queries and procedures on that connection, so instances should be disposed, as
''' LogicaGestFid does with Using.
''' </summary>
Public Class RaccolteFid
    Implements IDisposable
#Region " Members "
    Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region

#Region " DataStructures "

    Public Structure RaccoltaFid
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        ''' <summary>
        ''' The item is loaded and saved with three dates. GetItemID(Date) matches a date against
        ''' DataInizio and DataFine, inclusive at both ends.
        ''' </summary>
        Public DataInizio As Date
        Public DataFine As Date
        Public DataFineRitiroPremi As Date 'Al primo giorno successivo alla data di scadenza della Raccolta, il programma darà la possibilità di ritirare dei premi utilizzando i punti ottenuti nella Raccolta scaduta
        Public Nota As String
        Public PrioritaCasse As Byte
        ''' <summary>
        ''' This holds the row version, which is returned by the insert and update procedures and
        ''' sent back on update and delete. An item must carry its current value before UpdItem or
        ''' DelItem is called.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' An ID of -1 marks an item that has not been saved yet. Both GetItem and
        ''' GetItemID(Codice) return -1 when nothing is found.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            DataInizio = New Date(1900, 1, 1)
            DataFine = New Date(1900, 1, 1)
            DataFineRitiroPremi = New Date(1900, 1, 1)
            Nota = String.Empty
            PrioritaCasse = 1
            TimeStamp = Nothing
        End Sub
    End Structure

#End Region

#Region " Constants "
    ''' <summary>
    ''' TableName is used by the single-row queries, while ItemList reads ViewName.
    ''' </summary>
    Public Const [TableName] As String = "RaccoltaFidelity"
    Public Const [ViewName] As String = "viewRaccoltaFidelity"
    Public Const [TableField_ID] As String = "IDRaccoltaFid"
    Public Const [TableField_Codice] As String = "Codice"
    Public Const [TableField_Descrizione] As String = "Descrizione"
    Public Const [TableField_DataInizio] As String = "DataInizio"
    Public Const [TableField_DataFine] As String = "DataFine"
    Public Const [TableField_DataFineRitiroPremi] As String = "DataFineRitiroPremi" 'Al primo giorno successivo alla data di scadenza della Raccolta, il programma darà la possibilità di ritirare dei premi utilizzando i punti ottenuti nella Raccolta scaduta
    Public Const [TableField_Nota] As String = "Nota"
    Public Const [TableField_PrioritaCasse] As String = "PrioritaCasse"
    Public Const [TableField_TimeStampCol] As String = "TimeStampCol"
    Public Const [TableField_FullDescr] As String = "FullDescr"
    Public Const [CaptionField_Codice] As String = "Codice"
    Public Const [CaptionField_Descrizione] As String = "Descrizione"
    Public Const [CaptionField_DataInizio] As String = "Inizio"
    Public Const [CaptionField_DataFine] As String = "Fine"
    ''' <summary>
    ''' The caption is split over two lines with vbCrLf.
    ''' </summary>
    Public Const [CaptionField_DataFineRitiroPremi] As String = "Termine" & vbCrLf & "Ritiro Premi"
    Public Const [CaptionField_Nota] As String = "Nota"
#End Region

#Region " Functions "
    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string, so an ID that does not exist
    ''' gives "" instead of an exception.
    ''' </summary>
    Public Function GetItemCode(ByVal IDRaccoltaFid As Integer) As String
        Dim sSQL As String
        sSQL = String.Format("SELECT TOP 1 Codice FROM RaccoltaFidelity WHERE IDRaccoltaFid = {0}", IDRaccoltaFid)
        Dim oMSSQLSrv As New MSSqlServer
        Dim _ret As String = Convert.ToString(oMSSQLSrv.ExecuteScalar(sSQL, _DBConn)).Trim
        Return _ret
    End Function

    Public Function GetItemID(ByVal Data As DateTime) As Integer
        ' The date is formatted as yyyyMMdd and tested with BETWEEN, so the first and last days of
        ' a collection both match. If periods overlap, the scalar holds only the first ID
        ' returned.
        Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE '{2:yyyyMMdd}' BETWEEN DataInizio AND DataFine", [TableField_ID], [TableName], Data)
        Dim _ret As Integer = -1
        Dim oMSSQLSrv As New MSSqlServer
        Dim tmpObj As Object = oMSSQLSrv.ExecuteScalar(sSQL, _DBConn)
        If tmpObj IsNot Nothing Then _ret = tmpObj
        Return _ret
    End Function

    Public Function GetItemID(ByVal Codice As String, Optional ByVal MakeItem As Boolean = False) As Integer
        Dim _ret As Integer = -1
        ' A null or blank code returns -1 without querying the database, even when MakeItem is
        ' True.
        If String.IsNullOrWhiteSpace(Codice) Then Return _ret
        ' Single quotes are doubled to fit inside the SQL literal, so AB'C is sent as 'AB''C'.
        Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE [{2}] = '{3}'", [TableField_ID], [TableName], [TableField_Codice], Codice.Replace("'", "''"))
        Dim oMSSQLSrv As New MSSqlServer
        Dim tmpObj As Object = oMSSQLSrv.ExecuteScalar(sSQL, _DBConn)
        If tmpObj IsNot Nothing Then _ret = tmpObj
        ' With MakeItem set, a missing code creates a collection with the default dates and
        ' priority. Because AddItem takes the item ByRef, the new ID is available right away.
        If _ret = -1 AndAlso MakeItem Then
            Dim item_raccolta_Fid As RaccoltaFid = Nothing
            item_raccolta_Fid.SetDefault()
            item_raccolta_Fid.Codice = Codice
            item_raccolta_Fid.Descrizione = "Raccolta Fidelity " & Codice
            AddItem(item_raccolta_Fid)
            _ret = item_raccolta_Fid.ID
        End If
        Return _ret
    End Function

    Public Function GetItem(ByVal IDRaccoltaFid As Integer) As RaccoltaFid
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDRaccoltaFid = {1}", [TableName], IDRaccoltaFid)
        Dim oMSSQLSrv As New MSSqlServer
        Dim ODRead As SqlClient.SqlDataReader = oMSSQLSrv.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

        ' If no row is read, the caller gets the SetDefault values, with ID -1.
        Dim _item As RaccoltaFid : _item.SetDefault()
        Try
            If ODRead.Read Then
                _item.ID = ODRead.Item(TableField_ID)
                _item.Codice = ODRead.Item(TableField_Codice).ToString
                _item.Descrizione = ODRead.Item(TableField_Descrizione).ToString
                ' The date and priority columns are assigned with no DBNull check, so a NULL there
                ' raises a cast error. The Finally block still closes the reader.
                _item.DataInizio = ODRead.Item(TableField_DataInizio)
                _item.DataFine = ODRead.Item(TableField_DataFine)
                _item.DataFineRitiroPremi = ODRead.Item(TableField_DataFineRitiroPremi)
                _item.PrioritaCasse = ODRead.Item(TableField_PrioritaCasse)
                _item.Nota = ODRead.Item(TableField_Nota).ToString
                _item.TimeStamp = ODRead.Item(TableField_TimeStampCol)
            End If
        Finally
            ODRead.Close()
        End Try

        Return _item
    End Function

    ''' <summary>
    ''' Parameter names and values are paired by position, so both arrays must keep the same order.
    ''' The last two values are placeholders that the procedure fills in. The ID and row version it
    ''' returns are written back into the caller's item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As RaccoltaFid)
        Dim oSP_Prop As New StoredProcedureProperty("uspInsRaccoltaFidelity", [TableField_TimeStampCol], [TableField_ID])

        oSP_Prop.ParametersName = {"@" & TableField_Codice, "@" & TableField_Descrizione, "@" & TableField_DataInizio,
                                                             "@" & TableField_DataFine, "@" & TableField_DataFineRitiroPremi,
                                                             "@" & TableField_Nota, "@" & TableField_PrioritaCasse,
                                                             "@" & TableField_TimeStampCol, "@" & TableField_ID}
        oSP_Prop.ParametersValue = {Item.Codice, Item.Descrizione, Item.DataInizio,
                                                        Item.DataFine, Item.DataFineRitiroPremi,
                                                        Item.Nota, Item.PrioritaCasse, Nothing, -1}

        Dim oMSSQLSrv As New MSSqlServer
        oMSSQLSrv.ExecStoredProcedure(oSP_Prop, _DBConn, , 360)
        Item.ID = oSP_Prop.IDFieldValue
        Item.TimeStamp = oSP_Prop.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RaccoltaFid)
        Dim oSP_Prop As New StoredProcedureProperty("uspUpdRaccoltaFidelity", [TableField_TimeStampCol], Nothing)

        ' The version the caller last read goes in as @Original_, and the new version comes back
        ' through the timestamp parameter. It is stored in the item so that the next update or
        ' delete sends the current value.
        oSP_Prop.ParametersName = {"@" & TableField_ID, "@" & TableField_Codice, "@" & TableField_Descrizione, "@" & TableField_DataInizio,
                                   "@" & TableField_DataFine, "@" & TableField_DataFineRitiroPremi, "@" & TableField_Nota,
                                   "@" & TableField_PrioritaCasse, "@Original_" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
        oSP_Prop.ParametersValue = {Item.ID, Item.Codice, Item.Descrizione, Item.DataInizio,
                                    Item.DataFine, Item.DataFineRitiroPremi, Item.Nota,
                                    Item.PrioritaCasse, Item.TimeStamp, Nothing}

        Dim oMSSQLSrv As New MSSqlServer
        oMSSQLSrv.ExecStoredProcedure(oSP_Prop, _DBConn, , 360)
        Item.TimeStamp = oSP_Prop.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only the item's ID and row version are sent, and the item is not changed.
    ''' </summary>
    Public Sub DelItem(ByRef Item As RaccoltaFid)
        Dim oSP_Prop As StoredProcedureProperty = New StoredProcedureProperty("uspDelRaccoltaFid", Nothing, Nothing)

        oSP_Prop.ParametersName = {"@" & [TableField_ID], "@" & [TableField_TimeStampCol]}
        oSP_Prop.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim oMSSQLSrv As New MSSqlServer
        oMSSQLSrv.ExecStoredProcedure(oSP_Prop, _DBConn, , 360)
    End Sub

    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"
        ' Without a field list, every view column is selected.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            sSQL = String.Format(sSQL, "*", [ViewName])
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), [ViewName])
        End If
        ' Filter and Sort are appended verbatim, and a value that is only whitespace is ignored.
        ' For example, Sort = "Codice" gives "SELECT * FROM viewRaccoltaFidelity ORDER BY Codice".
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL += " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL += " ORDER BY " & Sort

        Dim oMSSQLSrv As New MSSqlServer
        Dim DT As DataTable = oMSSQLSrv.GetDataTable(sSQL, _DBConn, [TableField_ID], 360)
        Return DT
    End Function
#End Region

#Region " New e Dispose "
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim oMSSQLSrv As New MSSqlServer
        ' The connection is opened right away, so a connection failure surfaces when the object is
        ' constructed.
        _DBConn = oMSSQLSrv.OpenDBConn(DBParams, 400, 120)
    End Sub

    ' IDisposable
    Private disposedValue As Boolean
    ''' <summary>
    ''' The connection is released only on an explicit Dispose. The flag is set either way, so a
    ''' second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
