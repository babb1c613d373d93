' Small working replacement for the maker's library TPSqlServer, written from LandaRia's calls:
' the connection and the command helpers over System.Data.SqlClient.
Imports System.Data
Imports System.Data.SqlClient

Namespace TPSqlServer

    Public Class MSSqlServer

        ' What a caller fills to reach a server.
        Public Class DBParameters
            Public Property Server As String
            Public Property Database As String
            Public Property User As String
            Public Property Password As String
        End Class

        Public Enum ReturnValueType
            None
            NumRowAffected
        End Enum

        ' A stored procedure call: its parameters, and the two that come back (the timestamp and the new id).
        Public Class StoredProcedureProperty
            Public Property Name As String
            Public Property TimeStampFieldName As String
            Public Property IDFieldName As String
            Public Property ParametersName As String()
            Public Property ParametersValue As Object()
            Public Property TimeStampFieldValue As Object
            Public Property IDFieldValue As Object

            Public Sub New(Name As String, TimeStampFieldName As String, IDFieldName As String)
                Me.Name = Name
                Me.TimeStampFieldName = TimeStampFieldName
                Me.IDFieldName = IDFieldName
            End Sub
        End Class

        Public Function OpenDBConn(DBParams As DBParameters, MaxPoolSize As Integer, ConnectTimeout As Integer) As SqlConnection
            Dim csb As New SqlConnectionStringBuilder With {
                .DataSource = DBParams.Server, .InitialCatalog = DBParams.Database,
                .UserID = DBParams.User, .Password = DBParams.Password,
                .MaxPoolSize = MaxPoolSize, .ConnectTimeout = ConnectTimeout}
            Dim Conn As New SqlConnection(csb.ConnectionString)
            Conn.Open()
            Return Conn
        End Function

        ' Nothing when the query gives no row.
        Public Function ExecuteScalar(SQL As String, Conn As SqlConnection) As Object
            Using cmd As New SqlCommand(SQL, Conn)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(SQL As String, Conn As SqlConnection, Behavior As CommandBehavior, Timeout As Integer) As SqlDataReader
            Using cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
                Return cmd.ExecuteReader(Behavior)
            End Using
        End Function

        Public Function ExecuteNonQuery(SQL As String, Conn As SqlConnection, Timeout As Integer) As Integer
            Using cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ' KeyField, when given and present, becomes the table's primary key.
        Public Function GetDataTable(SQL As String, Conn As SqlConnection, KeyField As String, Timeout As Integer) As DataTable
            Return GetDataTable(New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}, If(KeyField Is Nothing, Nothing, {KeyField}))
        End Function

        Friend Function GetDataTable(cmd As SqlCommand, KeyFields As String()) As DataTable
            Dim dt As New DataTable
            Using cmd
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            If KeyFields IsNot Nothing AndAlso KeyFields.All(Function(f) dt.Columns.Contains(f)) Then
                dt.PrimaryKey = KeyFields.Select(Function(f) dt.Columns(f)).ToArray()
            End If
            Return dt
        End Function

        Public Function ExecStoredProcedure(SPP As StoredProcedureProperty, Conn As SqlConnection, Optional ReturnValue As ReturnValueType = ReturnValueType.None, Optional Timeout As Integer = 30) As Integer
            Using cmd As New SqlCommand(SPP.Name, Conn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = Timeout}
                Dim TimeStampParam As SqlParameter = Nothing, IDParam As SqlParameter = Nothing
                For i As Integer = 0 To SPP.ParametersName.Length - 1
                    Dim p As SqlParameter = cmd.Parameters.AddWithValue(SPP.ParametersName(i), If(SPP.ParametersValue(i), DBNull.Value))
                    If SameName(p.ParameterName, SPP.TimeStampFieldName) Then
                        ' SQL Server's rowversion: SqlClient refuses a variable-length output parameter of size 0.
                        p.SqlDbType = SqlDbType.VarBinary
                        p.Size = 8
                        p.Direction = ParameterDirection.InputOutput
                        TimeStampParam = p
                    ElseIf SameName(p.ParameterName, SPP.IDFieldName) Then
                        p.Direction = ParameterDirection.InputOutput
                        IDParam = p
                    End If
                Next
                Dim Rows As Integer = cmd.ExecuteNonQuery()
                If TimeStampParam IsNot Nothing Then SPP.TimeStampFieldValue = TimeStampParam.Value
                If IDParam IsNot Nothing Then SPP.IDFieldValue = IDParam.Value
                Return If(ReturnValue = ReturnValueType.NumRowAffected, Rows, 0)
            End Using
        End Function

        ' The callers name the timestamp and id parameters with or without the leading "@".
        Private Shared Function SameName(ParameterName As String, FieldName As String) As Boolean
            Return FieldName IsNot Nothing AndAlso
                String.Equals(ParameterName.TrimStart("@"c), FieldName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
