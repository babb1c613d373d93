' Small working replacement for the maker's library TPAnag, written from LandaRia's calls:
' the base of the master-data classes, with its connection, its lookup by code and its lists and pages.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.SqlClient
Imports TPSqlServer

Namespace TPAnag

    Public Class AnagBase
        Implements IDisposable

        Protected _DBConn As SqlConnection = Nothing

        Private ReadOnly _TableName As String
        Private ReadOnly _ViewName As String
        Private ReadOnly _TableField_ID As String
        Private ReadOnly _TableField_Codice As String
        Private ReadOnly _KeyFields As String()

        ' KeyFields: the primary key of the tables that ItemList returns, or Nothing.
        Public Sub New(DBParams As MSSqlServer.DBParameters, TableName As String, ViewName As String,
                       TableField_ID As String, TableField_Codice As String, KeyFields As String())
            _TableName = TableName
            _ViewName = ViewName
            _TableField_ID = TableField_ID
            _TableField_Codice = TableField_Codice
            _KeyFields = KeyFields
            _DBConn = (New MSSqlServer).OpenDBConn(DBParams, 400, 120)
        End Sub

        ' -1 when no row has that code.
        Public Function GetItemID(Codice As String) As Integer
            Using cmd As New SqlCommand(String.Format("SELECT {0} FROM {1} WHERE {2} = @Codice", _TableField_ID, _TableName, _TableField_Codice), _DBConn)
                cmd.Parameters.AddWithValue("@Codice", Codice)
                Dim ret As Object = cmd.ExecuteScalar()
                Return If(ret Is Nothing, -1, CInt(ret))
            End Using
        End Function

        Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
            Dim SQL As String = String.Format("SELECT {0} FROM {1}", If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)), _ViewName) &
                Where(Filter) & OrderBy(Sort)
            Return (New MSSqlServer).GetDataTable(New SqlCommand(SQL, _DBConn) With {.CommandTimeout = 360}, _KeyFields)
        End Function

        Public Overridable Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As Collection(Of Integer)
            Return ReadIDs(New SqlCommand(String.Format("SELECT {0} FROM {1}", _TableField_ID, _ViewName) & Where(Filter) & OrderBy(Sort), _DBConn))
        End Function

        Public Overridable Function Count(Optional Filter As String = Nothing) As Integer
            Return CInt((New MSSqlServer).ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0}", _ViewName) & Where(Filter), _DBConn))
        End Function

        Public Overridable Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
            Return (Count(Filter) + MaxPageRows - 1) \ MaxPageRows
        End Function

        ' Pages are numbered from 1; without a sort they follow the id.
        Public Overridable Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As Collection(Of Integer)
            Dim SQL As String = String.Format("SELECT {0} FROM (SELECT {0}, ROW_NUMBER() OVER (ORDER BY {1}) AS RowNum FROM {2}{3}) AS Page WHERE RowNum BETWEEN @FirstRow AND @LastRow ORDER BY RowNum",
                                              _TableField_ID, If(String.IsNullOrWhiteSpace(Sort), _TableField_ID, Sort), _ViewName, Where(Filter))
            Dim cmd As New SqlCommand(SQL, _DBConn)
            cmd.Parameters.AddWithValue("@FirstRow", (PageNumber - 1) * MaxPageRows + 1)
            cmd.Parameters.AddWithValue("@LastRow", PageNumber * MaxPageRows)
            Return ReadIDs(cmd)
        End Function

        Private Function ReadIDs(cmd As SqlCommand) As Collection(Of Integer)
            Dim IDs As New Collection(Of Integer)
            Using cmd
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        IDs.Add(CInt(rdr(0)))
                    End While
                End Using
            End Using
            Return IDs
        End Function

        Private Shared Function Where(Filter As String) As String
            Return If(String.IsNullOrWhiteSpace(Filter), String.Empty, " WHERE " & Filter)
        End Function

        Private Shared Function OrderBy(Sort As String) As String
            Return If(String.IsNullOrWhiteSpace(Sort), String.Empty, " ORDER BY " & Sort)
        End Function

        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue AndAlso disposing AndAlso _DBConn IsNot Nothing Then
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
