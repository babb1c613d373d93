Imports System.Data.SqlClient
Imports LandaRia
Imports TPSqlServer

' A caller of LandaRia: a campaign, a circuit and a batch of cards, one card to a new customer,
' manual points on it, then the data set that goes to the store's tills.
Module Esempio
    ''' <summary>
    ''' The same phrase is passed to both TessereFid and LogicaGestFid below.
    ''' </summary>
    Const PassPhrase As String = "LandaRia example"

    Sub Main()
        ' Only the server name comes from the LANDARIA_DB_SERVER environment variable. Database,
        ' user and password are fixed in the code.
        Dim DBParams As New MSSqlServer.DBParameters With {
            .Server = Environment.GetEnvironmentVariable("LANDARIA_DB_SERVER"), .Database = "landaria", .User = "landaria", .Password = "landaria"}

        ' Master rows of the wider program, which the library reads but does not write.
        Dim IDPV As Integer = Insert(DBParams, "INSERT INTO PuntoVendita (Codice, Descrizione) VALUES (@p0, @p1) RETURNING IDPV", "PV01", "Negozio Centro")
        ' Each Insert returns the new row's ID through the RETURNING clause. The store and
        ' category IDs feed the card batch below.
        Dim IDCategoria As Integer = Insert(DBParams, "INSERT INTO CategoriaTessereFidelity (Codice, Descrizione) VALUES (@p0, @p1) RETURNING IDCategoriaTessFid", "STD", "Standard")

        Dim Raccolta As RaccolteFid.RaccoltaFid = Nothing
        Raccolta.SetDefault()
        ' Code and description carry the current year, and the campaign runs from 1 January to 31
        ' December of that year.
        Raccolta.Codice = "R" & Today.Year
        Raccolta.Descrizione = "Raccolta punti " & Today.Year
        Raccolta.DataInizio = New Date(Today.Year, 1, 1)
        Raccolta.DataFine = New Date(Today.Year, 12, 31)
        Using Raccolte As New RaccolteFid(DBParams)
            Raccolte.AddItem(Raccolta)
        End Using
        ' This insert must come after AddItem, because it reads Raccolta.ID. FLSaldoCasse is
        ' written as 1 in the SQL text itself.
        Dim IDAccumulatore As Integer = Insert(DBParams, "INSERT INTO AccumulatoreFidelity (IDRaccoltaFid, Codice, Descrizione, FLSaldoCasse) VALUES (@p0, @p1, @p2, 1) RETURNING IDAccumulatoreFid", Raccolta.ID, "PUNTI", "Punti spesa")

        Dim Circuito As CircuitiTessFid.CircuitoTessFid = Nothing
        Circuito.SetDefault()
        Circuito.Codice = "CIRC"
        Circuito.Descrizione = "Circuito regionale"
        Using Circuiti As New CircuitiTessFid(DBParams)
            Circuiti.AddItem(Circuito)
        End Using

        Dim Cliente As ClientiFid.ClienteFid = Nothing
        Cliente.SetDefault()
        Cliente.Codice = 1001
        Cliente.Nome = "Maria"
        Cliente.Cognome = "Verdi"
        Cliente.IndirizzoEMail = "maria.verdi@example.com"
        Using Clienti As New ClientiFid(DBParams)
            Clienti.AddItem(Cliente)
        End Using

        Using Tessere As New TessereFid(DBParams, PassPhrase)
            Tessere.GeneraPacchettoTessere(IDPV, Circuito.ID, IDCategoria, 1, 3, "20", Today, 5)
            ' The filter appends the store's integer ID to the text and orders by Codice. Index
            ' (0) takes the first ID returned, so at least one card of this store must exist.
            Dim Tessera As TessereFid.TesseraFid = Tessere.GetItem(Tessere.GetItemIDs("IDPV = " & IDPV, "Codice")(0))
            Tessera.IDClienteFid = Cliente.ID
            Tessera.DataEmissione = Today
            Tessere.UpdItem(Tessera)

            Dim Logica As New LogicaGestFid(DBParams, PassPhrase)
            Logica.AssegnaPuntiManuali(Tessera.ID, IDAccumulatore, IDPV, 150, "Benvenuto")
            ' The correction is a second movement with a negative amount, not a change to the
            ' first movement of 150.
            Logica.AssegnaPuntiManuali(Tessera.ID, IDAccumulatore, IDPV, -20, "Correzione")

            For Each Table As DataTable In Logica.GetDatasetTessereFidelity(IDPV).Tables
                Console.WriteLine()
                Console.WriteLine("{0} ({1} rows)", Table.TableName, Table.Rows.Count)
                Console.WriteLine(String.Join(" | ", Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each Row As DataRow In Table.Rows
                    ' Byte arrays print as 0x followed by hex digits. A NULL field arrives as
                    ' DBNull, whose ToString is empty, so it shows as a blank between the bars.
                    Console.WriteLine(String.Join(" | ", Row.ItemArray.Select(Function(v) If(TypeOf v Is Byte(), "0x" & Convert.ToHexString(CType(v, Byte())), v.ToString()))))
                Next
            Next
        End Using
    End Sub

    Private Function Insert(DBParams As MSSqlServer.DBParameters, SQL As String, ParamArray Values() As Object) As Integer
        ' Each call opens and disposes its own connection and command. Parameters are named @p0,
        ' @p1 and so on in the order of Values, so the SQL text must use those names.
        Using Conn As SqlConnection = (New MSSqlServer).OpenDBConn(DBParams, 10, 30), cmd As New SqlCommand(SQL, Conn)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            ' ExecuteScalar reads the first column of the first row. With no row it gives Nothing,
            ' which CInt turns into 0, while a NULL value fails the cast.
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function
End Module
