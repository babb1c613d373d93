' Stand-in for SQL Server: the T-SQL that LandaRia writes, turned into PostgreSQL, and the spelling of names.
Imports System.Globalization
Imports System.Text.RegularExpressions

Module TSql
    ' Lower-case name -> the spelling of the schema files.
    Public ReadOnly SchemaNames As New Dictionary(Of String, String)

    ' SELECT TOP n … → … LIMIT n; [name] → name; ISNULL( → COALESCE(; VARCHAR(MAX) → VARCHAR;
    ' @name → $k, k being its place in ParameterNames. String literals stay as they are.
    Public Function Translate(SQL As String, Optional ParameterNames As List(Of String) = Nothing) As String
        Dim Top As String = Nothing
        Dim Result As String = Regex.Replace(SQL, "'(?:[^']|'')*'|[^']+",
            Function(Part As Match) As String
                If Regex.IsMatch(Part.Value, "^'\d{8} \d\d:\d\d:\d\d\.\d{3}'$") Then Return DatetimeLiteral(Part.Value)
                If Part.Value.StartsWith("'") Then Return Part.Value
                Dim s As String = Regex.Replace(Part.Value, "\[([^\]]*)\]", "$1")
                s = Regex.Replace(s, "\bISNULL\s*\(", "COALESCE(", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "\bVARCHAR\s*\(\s*MAX\s*\)", "VARCHAR", RegexOptions.IgnoreCase)
                s = Regex.Replace(s, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", Function(m As Match) As String
                                                                                Top = m.Groups(1).Value
                                                                                Return "SELECT "
                                                                            End Function, RegexOptions.IgnoreCase)
                If ParameterNames Is Nothing Then Return s
                Return Regex.Replace(s, "@\w+", Function(m As Match) As String
                                                    Dim k As Integer = ParameterNames.FindIndex(Function(n) String.Equals(n, m.Value, StringComparison.OrdinalIgnoreCase))
                                                    Return If(k < 0, m.Value, "$" & (k + 1))
                                                End Function)
            End Function)
        Return If(Top Is Nothing, Result, Result & " LIMIT " & Top)
    End Function

    ' A literal compared with a datetime is rounded to its ticks, as SQL Server does (see TdsColumn.DatetimeTicks).
    Private Function DatetimeLiteral(Literal As String) As String
        Dim dt As Date = Date.ParseExact(Literal, "\'yyyyMMdd HH:mm:ss.fff\'", CultureInfo.InvariantCulture)
        Dim Milliseconds As Long = TdsColumn.TickMilliseconds(TdsColumn.DatetimeTicks(dt.Millisecond))
        Return dt.AddMilliseconds(Milliseconds - dt.Millisecond).ToString("\'yyyyMMdd HH:mm:ss.fff\'", CultureInfo.InvariantCulture)
    End Function

    ' Every name written with capitals, by its lower-case form: PostgreSQL folds unquoted names to lower case.
    Public Sub LearnNames(Text As String, Names As Dictionary(Of String, String))
        For Each Name As Match In Regex.Matches(Text, "\b[A-Za-z_]\w*")
            If Name.Value <> Name.Value.ToLowerInvariant() Then Names.TryAdd(Name.Value.ToLowerInvariant(), Name.Value)
        Next
    End Sub

    ' A column's name as the query writes it, else as the schema does.
    Public Function Spell(Name As String, QueryNames As Dictionary(Of String, String)) As String
        Dim Spelled As String = Nothing
        If QueryNames.TryGetValue(Name, Spelled) OrElse SchemaNames.TryGetValue(Name, Spelled) Then Return Spelled
        Return Name
    End Function
End Module
