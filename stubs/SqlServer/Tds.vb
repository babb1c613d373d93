' Stand-in for SQL Server: the TDS 7.4 tokens that it sends and the parameter values that it reads.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Class TdsWriter
    Inherits BinaryWriter

    Public Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF
    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20
    Public Const CmdSelect As Integer = &HC1
    ' Latin1_General_CI_AS: SqlClient needs the default collation to send string parameters.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H0}

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub WriteBigEndian(Value As Integer)
        Write(CByte(Value >> 8))
        Write(CByte(Value And &HFF))
    End Sub

    Public Sub BVarChar(Text As String)
        Write(CByte(Text.Length))
        Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Sub Token(Type As Byte, Body As Action(Of TdsWriter))
        Dim Content As New TdsWriter
        Body(Content)
        Dim Data As Byte() = Content.ToArray()
        Write(Type)
        Write(CUShort(Data.Length))
        Write(Data)
    End Sub

    ' Database (1) and packet size (4) are texts; the collation (7) is bytes.
    Public Sub EnvChange(Type As Byte, NewValue As Object, OldValue As Object)
        Token(&HE3, Sub(t)
                        t.Write(Type)
                        For Each Value As Object In {NewValue, OldValue}
                            If TypeOf Value Is String Then
                                t.BVarChar(CStr(Value))
                            Else
                                t.Write(CByte(Value.Length))
                                t.Write(DirectCast(Value, Byte()))
                            End If
                        Next
                    End Sub)
    End Sub

    Public Sub LoginAck()
        Token(&HAD, Sub(t)
                        t.Write(CByte(1))
                        t.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
                        t.BVarChar("SQL Server stand-in")
                        ' TDS 7.4 and server version 11.0 are answered whatever the client asked
                        ' for, where SQL Server reports its own version.
                        t.Write(New Byte() {11, 0, 0, 0})
                    End Sub)
    End Sub

    Public Sub ErrorMessage(Message As String)
        Token(&HAA, Sub(t)
                        t.Write(50000)
                        t.Write(CByte(1)) ' state
                        t.Write(CByte(16)) ' class
                        t.Write(CUShort(Message.Length))
                        t.Write(Encoding.Unicode.GetBytes(Message))
                        t.BVarChar("SqlServer")
                        t.BVarChar(String.Empty)
                        t.Write(1) ' line
                    End Sub)
    End Sub

    Public Sub Done(Type As Byte, Status As Integer, CurCmd As Integer, Optional Count As Long = 0)
        Write(Type)
        Write(CUShort(Status))
        Write(CUShort(CurCmd))
        Write(Count)
    End Sub

    Public Sub ReturnStatus(Value As Integer)
        Write(CByte(&H79))
        Write(Value)
    End Sub

    Public Sub ReturnValue(Ordinal As Integer, Name As String, Column As TdsColumn, Value As Object)
        Write(CByte(&HAC))
        Write(CUShort(Ordinal))
        BVarChar(Name)
        Write(CByte(1)) ' output parameter
        Write(0) ' user type
        Write(CUShort(1)) ' nullable
        Column.WriteTypeInfo(Me)
        Column.WriteValue(Me, Value)
    End Sub

    ' COLMETADATA and the ROWs of one result set; names as the query or the schema write them.
    Public Function ResultSet(rdr As NpgsqlDataReader, Query As String) As Integer
        Dim Rows As New List(Of Object())
        While rdr.Read()
            Dim Values(rdr.FieldCount - 1) As Object
            rdr.GetValues(Values)
            Rows.Add(Values)
        End While
        Dim QueryNames As New Dictionary(Of String, String)
        TSql.LearnNames(Query, QueryNames)
        Write(CByte(&H81))
        Write(CUShort(rdr.FieldCount))
        Dim Columns As New List(Of TdsColumn)
        For c As Integer = 0 To rdr.FieldCount - 1
            Dim Ordinal As Integer = c
            Columns.Add(New TdsColumn(rdr.GetFieldType(c), rdr.GetDataTypeName(c), Rows.Select(Function(Row) Row(Ordinal))))
            Write(0) ' user type
            Write(CUShort(1)) ' nullable
            Columns(c).WriteTypeInfo(Me)
            BVarChar(TSql.Spell(rdr.GetName(c), QueryNames))
        Next
        For Each Row As Object() In Rows
            Write(CByte(&HD1))
            For c As Integer = 0 To Columns.Count - 1
                Columns(c).WriteValue(Me, Row(c))
            Next
        Next
        Return Rows.Count
    End Function
End Class

' The TDS type of a PostgreSQL column: smallint, integer, bigint as INTN; boolean as BITN; numeric as DECIMALN;
' date and timestamp as DATETIMN; bytea as BIGVARBINARY; text and the rest as NVARCHAR(MAX).
Class TdsColumn
    Private Const INTN As Byte = &H26, BITN As Byte = &H68, DECIMALN As Byte = &H6A, DATETIMN As Byte = &H6F
    Private Const BIGVARBINARY As Byte = &HA5, NVARCHAR As Byte = &HE7

    Private ReadOnly _Type As Byte = NVARCHAR
    Private ReadOnly _Length As Byte
    Private ReadOnly _Precision As Byte = 38
    Private ReadOnly _Scale As Byte

    Public Sub New(FieldType As Type, DataTypeName As String, Values As IEnumerable(Of Object))
        If FieldType Is GetType(Short) OrElse FieldType Is GetType(Integer) OrElse FieldType Is GetType(Long) Then
            _Type = INTN
            _Length = CByte(Runtime.InteropServices.Marshal.SizeOf(FieldType))
        ElseIf FieldType Is GetType(Boolean) Then
            _Type = BITN
            _Length = 1
        ElseIf FieldType Is GetType(Decimal) Then
            _Type = DECIMALN
            _Length = 17
            Dim Facets As Match = Regex.Match(DataTypeName, "\((\d+),\s*(\d+)\)")
            ' A numeric column without declared precision and scale goes out as DECIMAL(38, s),
            ' with s the largest scale among its rows. Values 1.5 and 2.25 give scale 2, and 1.5
            ' is then sent as 150. SQL Server uses the column's declared scale instead.
            If Facets.Success Then
                _Precision = CByte(Facets.Groups(1).Value)
                _Scale = CByte(Facets.Groups(2).Value)
            Else
                ' numeric without a declared scale: the largest scale of its values
                _Scale = Values.OfType(Of Decimal).Select(Function(d) d.Scale).DefaultIfEmpty(CByte(0)).Max()
            End If
        ElseIf FieldType Is GetType(Date) OrElse FieldType Is GetType(DateOnly) Then
            _Type = DATETIMN
            _Length = 8
        ElseIf FieldType Is GetType(Byte()) Then
            _Type = BIGVARBINARY
        End If
    End Sub

    ' SQL Server's datetime keeps three-hundredths of a second (ticks), rounding half up;
    ' the stand-in stores the millisecond at which a tick begins.
    Public Shared Function DatetimeTicks(Milliseconds As Double) As Long
        ' For example, 5 ms gives round(1.5) = 2 ticks, which TickMilliseconds turns back into 2 *
        ' 10 \ 3 = 6 ms, where SQL Server shows two ticks as .007.
        Return CLng(Math.Round(Milliseconds * 3 / 10, MidpointRounding.AwayFromZero))
    End Function

    Public Shared Function TickMilliseconds(Ticks As Long) As Long
        Return Ticks * 10 \ 3
    End Function

    Public Sub WriteTypeInfo(w As TdsWriter)
        w.Write(_Type)
        Select Case _Type
            Case BIGVARBINARY
                ' bytea is declared as varbinary(8000) whatever its length, where SQL Server
                ' declares varbinary(max) with an all-ones length and sends its values in chunks.
                w.Write(CUShort(8000))
            Case NVARCHAR
                w.Write(UShort.MaxValue)
                w.Write(TdsWriter.Collation)
            Case Else
                w.Write(_Length)
                If _Type = DECIMALN Then
                    w.Write(_Precision)
                    w.Write(_Scale)
                End If
        End Select
    End Sub

    Public Sub WriteValue(w As TdsWriter, Value As Object)
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then
            If _Type = NVARCHAR Then
                w.Write(ULong.MaxValue)
            ElseIf _Type = BIGVARBINARY Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CByte(0))
            End If
            Return
        End If
        Select Case _Type
            Case INTN
                w.Write(_Length)
                Select Case _Length
                    Case 2 : w.Write(CShort(Value))
                    Case 4 : w.Write(CInt(Value))
                    Case Else : w.Write(CLng(Value))
                End Select
            Case BITN
                w.Write(_Length)
                w.Write(CBool(Value))
            Case DECIMALN
                Dim d As Decimal = CDec(Value)
                Dim Magnitude As Decimal = Decimal.Truncate(Decimal.Round(Math.Abs(d), _Scale) * CDec(Math.Pow(10, _Scale)))
                Dim Bits As Integer() = Decimal.GetBits(Magnitude)
                w.Write(_Length)
                w.Write(d >= 0)
                w.Write(Bits(0))
                w.Write(Bits(1))
                w.Write(Bits(2))
                ' The fourth magnitude word is always zero, so at most the 96 bits of a .NET
                ' Decimal go out, where SQL Server's decimal reaches 38 digits.
                w.Write(0)
            Case DATETIMN
                ' days since 1900-01-01 and three-hundredths of a second
                Dim dt As Date = If(TypeOf Value Is DateOnly, DirectCast(Value, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(Value))
                Dim Ticks As Long = DatetimeTicks(dt.TimeOfDay.TotalMilliseconds)
                w.Write(_Length)
                w.Write(CInt((dt.Date - New Date(1900, 1, 1)).Days + Ticks \ 25920000))
                w.Write(CUInt(Ticks Mod 25920000))
            Case BIGVARBINARY
                Dim Data As Byte() = DirectCast(Value, Byte())
                w.Write(CUShort(Data.Length))
                w.Write(Data)
            Case Else
                ' PLP: total length, one chunk, terminator
                Dim Data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, CultureInfo.InvariantCulture))
                w.Write(CULng(Data.Length))
                If Data.Length > 0 Then
                    w.Write(Data.Length)
                    w.Write(Data)
                End If
                w.Write(0)
        End Select
    End Sub
End Class

' Reads an RPC request; parameter values come out as text for PostgreSQL, NULL as Nothing.
Class TdsReader
    Private ReadOnly _Data As Byte()
    Private _Position As Integer

    Public Sub New(Data As Byte(), Position As Integer)
        _Data = Data
        _Position = Position
    End Sub

    Public ReadOnly Property More As Boolean
        Get
            ' Reading stops at a batch separator, so a further RPC in the same message is never
            ' run, where SQL Server runs each one.
            Return _Position < _Data.Length AndAlso _Data(_Position) < &H80 ' not a batch separator
        End Get
    End Property

    Public Function [Byte]() As Byte
        _Position += 1
        Return _Data(_Position - 1)
    End Function

    Public Function Bytes(Count As Integer) As Byte()
        _Position += Count
        Dim Result(Count - 1) As Byte
        Array.Copy(_Data, _Position - Count, Result, 0, Count)
        Return Result
    End Function

    Public Function UInt16() As Integer
        Return BitConverter.ToUInt16(Bytes(2), 0)
    End Function

    Public Function Chars(Count As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * Count))
    End Function

    ' INTN, BITN, DECIMALN/NUMERICN, FLTN, NVARCHAR (also MAX), DATETIMN, BIGVARBINARY and their NULLs.
    Public Function Value() As String
        Dim Type As Byte = [Byte]()
        Select Case Type
            Case &H26, &H68, &H6D, &H6F
                [Byte]() ' maximum length
                Dim b As Byte() = Bytes([Byte]())
                If b.Length = 0 Then Return Nothing
                Select Case Type
                    Case &H26
                        Return If(b.Length = 1, b(0), If(b.Length = 2, BitConverter.ToInt16(b, 0), If(b.Length = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0)))).ToString()
                    Case &H68
                        Return If(b(0) = 0, "0", "1")
                    Case &H6D
                        Return If(b.Length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0)).ToString("R", CultureInfo.InvariantCulture)
                    Case Else
                        Dim dt As Date = If(b.Length = 4,
                            New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                            New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(TdsColumn.TickMilliseconds(BitConverter.ToUInt32(b, 4))))
                        Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End Select
            Case &H6A, &H6C
                [Byte]() ' maximum length
                [Byte]() ' precision
                Dim Scale As Byte = [Byte]()
                Dim Length As Integer = [Byte]()
                If Length = 0 Then Return Nothing
                Dim Positive As Boolean = [Byte]() = 1
                ' Magnitude bytes past the twelfth are dropped, so wider parameter values lose
                ' their high part.
                Dim Magnitude As Byte() = Bytes(Length - 1).Concat(New Byte(15) {}).ToArray()
                Return New Decimal(BitConverter.ToInt32(Magnitude, 0), BitConverter.ToInt32(Magnitude, 4), BitConverter.ToInt32(Magnitude, 8), Not Positive, Scale).ToString(CultureInfo.InvariantCulture)
            Case &HE7, &HA5
                Dim MaxLength As Integer = UInt16()
                If Type = &HE7 Then Bytes(5) ' collation
                Dim Data As Byte() = If(MaxLength = &HFFFF, Plp(), Nothing)
                If MaxLength <> &HFFFF Then
                    Dim Length As Integer = UInt16()
                    If Length <> &HFFFF Then Data = Bytes(Length)
                End If
                If Data Is Nothing Then Return Nothing
                Return If(Type = &HE7, Encoding.Unicode.GetString(Data), "\x" & Convert.ToHexString(Data))
        End Select
        ' Other parameter types, such as date, datetime2, uniqueidentifier or money, end the call
        ' with an error, where SQL Server accepts them.
        Throw New NotSupportedException("TDS type " & Type)
    End Function

    ' Partially length-prefixed: total length (all ones for NULL), chunks, a zero terminator.
    Private Function Plp() As Byte()
        If BitConverter.ToUInt64(Bytes(8), 0) = ULong.MaxValue Then Return Nothing
        Dim Data As New List(Of Byte)
        Do
            Dim Chunk As Integer = BitConverter.ToInt32(Bytes(4), 0)
            If Chunk = 0 Then Return Data.ToArray()
            Data.AddRange(Bytes(Chunk))
        Loop
    End Function
End Class
