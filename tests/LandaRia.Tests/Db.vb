Imports System.Data.SqlClient
Imports System.Threading
Imports TPSqlServer

' The tests read and write the rows of one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The database that stubs/with-sqlserver starts, and the master rows that no class of the library writes.
Public Module Db
    ''' <summary>
    ''' The same phrase goes to TessereFid in Make.Tessera and to LogicaGestFid in its tests.
    ''' </summary>
    Public Const PassPhrase As String = "LandaRia tests"

    ''' <summary>
    ''' Only the server comes from the environment variable; database and login are fixed, and an
    ''' unset variable leaves Server as Nothing.
    ''' </summary>
    Public ReadOnly Params As New MSSqlServer.DBParameters With {
        .Server = Environment.GetEnvironmentVariable("LANDARIA_DB_SERVER"), .Database = "landaria", .User = "landaria", .Password = "landaria"}

    ''' <summary>
    ''' Starts at 0 each run and is shared by every caller of Unique, so the first number handed out
    ''' is 1.
    ''' </summary>
    Private _Last As Integer

    ' A number that no other row of this run has.
    Public Function Unique() As Integer
        ' Interlocked keeps two calls from getting the same number even if they overlap.
        Return Interlocked.Increment(_Last)
    End Function

    ''' <summary>
    ''' Opens its own short connection for each insert (pool of 10, 30 seconds to connect) and
    ''' returns the statement's single value as an Integer.
    ''' </summary>
    Private Function Insert(SQL As String, ParamArray Values() As Object) As Integer
        Using Conn As SqlConnection = (New MSSqlServer).OpenDBConn(Params, 10, 30), cmd As New SqlCommand(SQL, Conn)
            For i As Integer = 0 To Values.Length - 1
                ' Values are bound by position as @p0, @p1 and so on, so they must be listed in
                ' the order the SQL names them.
                cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Public Function NewPuntoVendita() As Integer
        ' The code carries a fresh number so that each call makes a distinct row.
        Return Insert("INSERT INTO PuntoVendita (Codice, Descrizione) VALUES (@p0, @p1) RETURNING IDPV", "PV" & Unique(), "Negozio")
    End Function

    Public Function NewCategoria() As Integer
        Return Insert("INSERT INTO CategoriaTessereFidelity (Codice, Descrizione) VALUES (@p0, @p1) RETURNING IDCategoriaTessFid", "CAT" & Unique(), "Categoria")
    End Function

    ''' <summary>
    ''' The dataset test passes 0 for the accumulator whose balance must not appear among the card's
    ''' balances.
    ''' </summary>
    Public Function NewAccumulatore(IDRaccoltaFid As Integer, Optional FLSaldoCasse As Integer = 1) As Integer
        Return Insert("INSERT INTO AccumulatoreFidelity (IDRaccoltaFid, Codice, Descrizione, FLSaldoCasse) VALUES (@p0, @p1, @p2, @p3) RETURNING IDAccumulatoreFid",
                      IDRaccoltaFid, "ACC" & Unique(), "Punti", FLSaldoCasse)
    End Function

    ''' <summary>
    ''' The export test creates a user with language 8, the same language it gives NewDescrizione,
    ''' so that the user sees the translated text.
    ''' </summary>
    Public Function NewUtente(CodLingua As Integer) As Integer
        Return Insert("INSERT INTO Utente (CodLingua) VALUES (@p0) RETURNING IDUtente", CodLingua)
    End Function

    Public Function NewConsenso() As Integer
        Return Insert("INSERT INTO ConsensoFidelity (Descrizione) VALUES (@p0) RETURNING IDConsensoFid", "Marketing")
    End Function

    ''' <summary>
    ''' The row is keyed by language, table code and value code; the export test translates a card
    ''' state with table 22.
    ''' </summary>
    Public Sub NewDescrizione(CodLingua As Integer, CodTabella As Integer, Codice As Integer, Descrizione As String)
        Insert("INSERT INTO InfoComune (CodLingua, CodTabella, Codice, Descrizione) VALUES (@p0, @p1, @p2, @p3) RETURNING 0", CodLingua, CodTabella, Codice, Descrizione)
    End Sub
End Module

' Rows written through the library's own classes.
Public Module Make
    ''' <summary>
    ''' Every field set here is a value the customer tests compare against; the returned copy
    ''' carries the ID that AddItem filled in, which every caller reads.
    ''' </summary>
    Public Function Cliente(Optional Cognome As String = "Rossi") As ClientiFid.ClienteFid
        Dim Item As ClientiFid.ClienteFid = Nothing
        Item.SetDefault()
        Item.Codice = Unique()
        Item.Nome = "Mario"
        Item.Cognome = Cognome
        Item.DataNascita = New Date(1980, 5, 17)
        Item.CodProfessione = ClientiFid.Professione.Insegnante
        Using Clienti As New ClientiFid(Params)
            Clienti.AddItem(Item)
        End Using
        Return Item
    End Function

    ''' <summary>
    ''' The end date is always one year after the start, which RaccolteFidTests expects for the 2000
    ''' default.
    ''' </summary>
    Public Function Raccolta(Optional DataInizio As Date = #1/1/2000#) As RaccolteFid.RaccoltaFid
        Dim Item As RaccolteFid.RaccoltaFid = Nothing
        Item.SetDefault()
        Item.Codice = "R" & Unique()
        Item.Descrizione = "Raccolta punti"
        Item.DataInizio = DataInizio
        Item.DataFine = DataInizio.AddYears(1)
        Using Raccolte As New RaccolteFid(Params)
            Raccolte.AddItem(Item)
        End Using
        Return Item
    End Function

    ''' <summary>
    ''' Cards default to the Attiva state with IDTessFidMadre -1; the tests pass -1 as IDClienteFid
    ''' for cards made without a customer.
    ''' </summary>
    Public Function Tessera(IDPV As Integer, IDClienteFid As Integer, Optional Stato As TessereFid.Stato = TessereFid.Stato.Attiva, Optional IDTessFidMadre As Integer = -1,
                            Optional Nota As String = "") As TessereFid.TesseraFid
        Dim Item As TessereFid.TesseraFid = Nothing
        Item.SetDefault()
        Item.Codice = "T" & Unique()
        Item.IDPV = IDPV
        Item.IDClienteFid = IDClienteFid
        Item.Stato = Stato
        Item.IDTessFidMadre = IDTessFidMadre
        Item.Nota = Nota
        ' TessereFid needs the test phrase besides the connection parameters.
        Using Tessere As New TessereFid(Params, PassPhrase)
            Tessere.AddItem(Item)
        End Using
        Return Item
    End Function
End Module
