' Stand-in for SQL Server, so that LandaRia runs unchanged through System.Data.SqlClient:
' it speaks the part of TDS 7.4 that SqlClient uses, on 127.0.0.1, and hands every statement on to PostgreSQL.
' No TLS, authentication, MARS, transactions or bulk copy.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Module Program
    ' Settings: the port (on 127.0.0.1), the PostgreSQL connection string, then the SQL files
    ' whose spelling of names the answers keep.
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer PORT POSTGRESQL-CONNECTION-STRING [SQL-FILE...]")
            Environment.Exit(2)
        End If
        For Each SqlFile As String In args.Skip(2)
            TSql.LearnNames(File.ReadAllText(SqlFile), TSql.SchemaNames)
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0))
        Do
            Dim Client As New Session(Listener.AcceptTcpClient(), args(1))
            Call New Thread(AddressOf Client.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub
End Module

' One client connection, with its own PostgreSQL connection.
Class Session
    Private Const SpExecuteSql As Integer = 10

    Private ReadOnly _Client As TcpClient
    Private ReadOnly _Stream As NetworkStream
    Private ReadOnly _PgConnectionString As String
    Private _Pg As NpgsqlConnection
    Private _PacketSize As Integer = 4096
    Private _PacketID As Integer

    Public Sub New(Client As TcpClient, PgConnectionString As String)
        _Client = Client
        _Stream = Client.GetStream()
        _PgConnectionString = PgConnectionString
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Message As Byte() = ReadMessage(Type)
                Dim w As New TdsWriter
                Select Case Type
                    Case &H12 : PreLogin(w)
                    Case &H10 : Login(Message, w)
                    Case &H1 : Batch(Message, w)
                    Case &H3 : Rpc(Message, w)
                    Case &H6 : w.Done(TdsWriter.TokenDone, TdsWriter.DoneAttn, 0)
                    Case Else : Reply(w, TdsWriter.TokenDone, Sub() Throw New NotSupportedException("TDS message type " & Type))
                End Select
                Send(w.ToArray())
            Loop
        Catch ex As IOException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            _Pg?.Dispose()
            _Client.Dispose()
        End Try
    End Sub

    ' A message may span several packets.
    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            _Stream.ReadExactly(Header, 0, Header.Length)
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            _Stream.ReadExactly(Body, 0, Body.Length)
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    ' Answers are cut at the negotiated packet size.
    Private Sub Send(Data As Byte())
        Dim Offset As Integer = 0
        Do
            Dim Length As Integer = Math.Min(_PacketSize - 8, Data.Length - Offset)
            Dim Packet(Length + 7) As Byte
            Packet(0) = 4
            Packet(1) = If(Offset + Length = Data.Length, CByte(1), CByte(0))
            Packet(2) = CByte((Length + 8) >> 8)
            Packet(3) = CByte((Length + 8) And &HFF)
            _PacketID = (_PacketID + 1) Mod 256
            ' Bytes 4 and 5 of each header, the server process ID, stay zero, where SQL Server
            ' puts the session's ID there.
            Packet(6) = CByte(_PacketID)
            Buffer.BlockCopy(Data, Offset, Packet, 8, Length)
            _Stream.Write(Packet, 0, Packet.Length)
            Offset += Length
        Loop Until Offset = Data.Length
    End Sub

    Private Sub PreLogin(w As TdsWriter)
        ' VERSION 11.0, ENCRYPTION NOT_SUP (the session runs without TLS), INSTOPT OK, MARS off.
        Dim Options As New List(Of (Token As Byte, Data As Byte())) From {
            (0, {11, 0, 0, 0, 0, 0}), (1, {2}), (2, {0}), (4, {0})}
        Dim Offset As Integer = Options.Count * 5 + 1
        For Each o In Options
            w.Write(o.Token)
            w.WriteBigEndian(Offset)
            w.WriteBigEndian(o.Data.Length)
            Offset += o.Data.Length
        Next
        w.Write(CByte(&HFF))
        For Each o In Options
            w.Write(o.Data)
        Next
    End Sub

    Private Sub Login(Message As Byte(), w As TdsWriter)
        Dim Database As String = Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, 68), 2 * BitConverter.ToUInt16(Message, 70))
        Dim Builder As New NpgsqlConnectionStringBuilder(_PgConnectionString)
        If Database <> String.Empty Then Builder.Database = Database
        _Pg = New NpgsqlConnection(Builder.ConnectionString)
        _Pg.Open()
        Dim OldPacketSize As Integer = _PacketSize
        _PacketSize = BitConverter.ToInt32(Message, 8)
        w.EnvChange(1, Database, "master")
        w.EnvChange(4, _PacketSize.ToString(), OldPacketSize.ToString())
        w.EnvChange(7, TdsWriter.Collation, New Byte() {})
        w.LoginAck()
        w.Done(TdsWriter.TokenDone, 0, 0)
    End Sub

    Private Sub Batch(Message As Byte(), w As TdsWriter)
        Dim Headers As Integer = BitConverter.ToInt32(Message, 0)
        Dim SQL As String = Encoding.Unicode.GetString(Message, Headers, Message.Length - Headers)
        Reply(w, TdsWriter.TokenDone, Sub() RunStatements(TSql.Translate(SQL), New List(Of Object), SQL, w, TdsWriter.TokenDone))
    End Sub

    Private Sub Rpc(Message As Byte(), w As TdsWriter)
        Dim r As New TdsReader(Message, BitConverter.ToInt32(Message, 0))
        Dim NameLength As Integer = r.UInt16()
        Dim ProcID As Integer = If(NameLength = &HFFFF, r.UInt16(), -1)
        Dim ProcName As String = If(NameLength = &HFFFF, Nothing, r.Chars(NameLength))
        r.UInt16() ' option flags
        Dim Names As New List(Of String), Outputs As New List(Of Boolean), Values As New List(Of Object)
        Reply(w, TdsWriter.TokenDoneProc,
              Sub()
                  While r.More
                      Names.Add(r.Chars(r.Byte()))
                      Outputs.Add((r.Byte() And 1) = 1)
                      Values.Add(r.Value())
                  End While
                  If ProcName IsNot Nothing Then
                      RunProcedure(ProcName, Names, Outputs, Values, w)
                  ElseIf ProcID = SpExecuteSql Then
                      ' @stmt, @params, then the statement's own parameters
                      Dim Statement As String = CStr(Values(0))
                      RunStatements(TSql.Translate(Statement, Names.Skip(2).ToList()), Values.Skip(2).ToList(), Statement, w, TdsWriter.TokenDoneInProc)
                  Else
                      ' Only sp_executesql is served by number. Other special procedures, such as
                      ' sp_prepare and sp_execute, end in an error here, where SQL Server runs
                      ' them.
                      Throw New NotSupportedException("RPC " & ProcID)
                  End If
              End Sub)
    End Sub

    ' A failure goes back as an ERROR token; the connection stays usable.
    Private Sub Reply(w As TdsWriter, FinalToken As Byte, Body As Action)
        Dim Status As Integer = 0
        Try
            Body()
        Catch ex As Exception
            w.ErrorMessage(If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            Status = TdsWriter.DoneError
        End Try
        ' The return status is always 0, where SQL Server sends the value the procedure returned.
        If FinalToken = TdsWriter.TokenDoneProc Then w.ReturnStatus(0)
        w.Done(FinalToken, Status, 0)
    End Sub

    ' Parameter values reach PostgreSQL untyped: it converts them as SQL Server converts a parameter.
    Private Function Command(SQL As String, Values As List(Of Object)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(SQL, _Pg)
        For Each v As Object In Values
            cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = If(v, DBNull.Value)})
        Next
        Return cmd
    End Function

    Private Sub RunStatements(SQL As String, Values As List(Of Object), Query As String, w As TdsWriter, DoneToken As Byte)
        Using cmd As NpgsqlCommand = Command(SQL, Values), rdr As NpgsqlDataReader = cmd.ExecuteReader()
            Do
                If rdr.FieldCount > 0 Then
                    Dim Rows As Integer = w.ResultSet(rdr, Query)
                    w.Done(DoneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, TdsWriter.CmdSelect, Rows)
                End If
            Loop While rdr.NextResult()
            ' Rows changed by all statements arrive summed in one DONE after every result set,
            ' where SQL Server sends one DONE for each statement in turn.
            If rdr.RecordsAffected >= 0 Then w.Done(DoneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, 0, rdr.RecordsAffected)
        End Using
    End Sub

    ' A procedure runs as SELECT * FROM name(values…); its output parameters are the columns of that row.
    Private Sub RunProcedure(ProcName As String, Names As List(Of String), Outputs As List(Of Boolean), Values As List(Of Object), w As TdsWriter)
        Dim SQL As String = String.Format("SELECT * FROM {0}({1})", TSql.Translate(ProcName),
                                          String.Join(",", Enumerable.Range(1, Values.Count).Select(Function(i) "$" & i)))
        Using cmd As NpgsqlCommand = Command(SQL, Values), rdr As NpgsqlDataReader = cmd.ExecuteReader()
            ' Only the first row is read, and no result set reaches the client. With no row, no
            ' output parameter comes back, where SQL Server returns every output parameter.
            If Not rdr.Read() Then Return
            For p As Integer = 0 To Names.Count - 1
                For c As Integer = 0 To rdr.FieldCount - 1
                    If Outputs(p) AndAlso String.Equals(rdr.GetName(c), Names(p).TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then
                        w.ReturnValue(p, Names(p), New TdsColumn(rdr.GetFieldType(c), rdr.GetDataTypeName(c), {rdr.GetValue(c)}), rdr.GetValue(c))
                    End If
                Next
            Next
        End Using
    End Sub
End Class
