''' <summary>
''' Exercises TessereFid against a live database: batch card generation with EAN-13 codes, reads
''' with joined descriptions, filtered lists, counts and paging, the Replace outcomes, and
''' mother/child card links. Each test makes its own store, customers and cards through the shared
''' helpers and then works through one TessereFid opened with the test passphrase. Assertions on the
''' listed customer IDs and on Replace show that the passphrase governs how customer IDs are stored
''' and read.
''' </summary>
Public Class TessereFidTests
    <Fact>
    Public Sub GeneraPacchettoTessereWithCheckDigitAndExpiry()
        Dim IDPV As Integer = NewPuntoVendita(), IDCategoria As Integer = NewCategoria()
        Using Tessere As New TessereFid(Params, PassPhrase)
            Tessere.GeneraPacchettoTessere(IDPV, -1, IDCategoria, 93, 2, "4006381333", #12/1/2026#, 3)
            ' 400638133393 and 400638133394 with their EAN-13 check digits
            Dim Item As TessereFid.TesseraFid = Tessere.GetItem(Tessere.GetItemID("4006381333931"))
            ' -1 means no customer; with creation on 12/1/2026, the final argument 3 is borne out
            ' as a three-year expiry, giving 12/1/2029.
            Assert.Equal((TessereFid.Stato.Attiva, -1, IDPV, IDCategoria, #12/1/2026#, #12/1/2029#),
                         (Item.Stato, Item.IDClienteFid, Item.IDPV, Item.IDCategoriaTessFid, Item.DataCreazione, Item.DataScadenza))
            ' A final 4 instead of 3 adds 3 to the weighted sum, giving 92 and check digit 8, so
            ' the second card of the batch exists.
            Assert.NotEqual(-1, Tessere.GetItemID("4006381333948"))
        End Using
    End Sub

    <Fact>
    Public Sub AddReadUpdateWithAndWithoutUser()
        Dim IDPV As Integer = NewPuntoVendita(), Cliente As ClientiFid.ClienteFid = Make.Cliente()
        Dim Added As TessereFid.TesseraFid = Make.Tessera(IDPV, Cliente.ID, Nota:="consegnata a mano")
        ' Stores a description for the Smarrimento state under 7; only the read made with the user
        ' from 7 sees it.
        NewDescrizione(7, 22, CInt(TessereFid.Stato.Smarrimento), "Lost")
        Using Tessere As New TessereFid(Params, PassPhrase)
            Dim Item As TessereFid.TesseraFid = Tessere.GetItem(Added.ID)
            ' The read joins in the state description, the customer's surname and the store's
            ' description alongside the card's own fields.
            Assert.Equal((Added.Codice, Cliente.ID, "Attiva", "Rossi", "Negozio", "consegnata a mano"),
                         (Item.Codice, Item.IDClienteFid, Item.DescrStato, Item.Cognome, Item.DescrPV, Item.Nota))
            Assert.Equal(Cliente.ID, Tessere.GetItemIDClienteFid(Added.Codice))
            Item.Stato = TessereFid.Stato.Smarrimento
            Tessere.UpdItem(Item)
            Dim Updated As TessereFid.TesseraFid = Tessere.GetItem(Added.ID)
            ' Without a user, the state's default name comes back, and the update keeps the note.
            Assert.Equal(("Smarrimento", "consegnata a mano"), (Updated.DescrStato, Updated.Nota))
            Assert.Equal("Lost", Tessere.GetItem(Added.ID, NewUtente(7)).DescrStato)
        End Using
    End Sub

    <Fact>
    Public Sub ListsCountsAndPages()
        Dim IDPV As Integer = NewPuntoVendita(), Cliente As ClientiFid.ClienteFid = Make.Cliente()
        Dim Cards As TessereFid.TesseraFid() = {Make.Tessera(IDPV, Cliente.ID), Make.Tessera(IDPV, Cliente.ID), Make.Tessera(IDPV, -1)}
        Dim ByPV As String = "IDPV = " & IDPV, ByCliente As String = "IDClienteFidEncoded = " & Cliente.ID
        Using Tessere As New TessereFid(Params, PassPhrase)
            Dim dt As DataTable = Tessere.ItemList(Nothing, ByPV, TessereFid.TableField_ID)
            Assert.Equal(Cards.Select(Function(c) c.ID), dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(TessereFid.TableField_ID))))
            ' The listed IDClienteFidEncoded column holds plain customer IDs, -1 for the
            ' unassigned card, and the same name works in filters.
            Assert.Equal({Cliente.ID, Cliente.ID, -1}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(TessereFid.TableField_IDClienteFidEncoded))))
            Assert.Equal(2, Tessere.Count(ByCliente))
            ' IDs grow with creation, as the ordered listing above shows, so descending order puts
            ' the second card first.
            Assert.Equal({Cards(1).ID, Cards(0).ID}, Tessere.GetItemIDs(ByCliente, "IDTessFid DESC"))
            ' The pages' queries are logged, with the passphrase hidden.
            Dim Logged As New IO.StringWriter, Listener As New TextWriterTraceListener(Logged)
            Trace.Listeners.Add(Listener)
            ' Three cards at the store in pages of two give two pages, and the second page holds
            ' only the third card.
            Assert.Equal(2, Tessere.GetPageCount(2, ByPV))
            Assert.Equal({Cards(2).ID}, Tessere.GetPageIDs(2, 2, ByPV, TessereFid.TableField_ID))
            Trace.Listeners.Remove(Listener)
            Assert.Contains("GetPageIDs", Logged.ToString())
            Assert.DoesNotContain(PassPhrase, Logged.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceErrorResultsChangeNothing()
        Dim IDPV As Integer = NewPuntoVendita(), A As Integer = Make.Cliente().ID, B As Integer = Make.Cliente().ID
        Dim Old As TessereFid.TesseraFid = Make.Tessera(IDPV, A), OfB As TessereFid.TesseraFid = Make.Tessera(IDPV, B)
        Dim Disabled As TessereFid.TesseraFid = Make.Tessera(IDPV, A, TessereFid.Stato.NonAttiva)
        Dim Child As TessereFid.TesseraFid = Make.Tessera(IDPV, A, IDTessFidMadre:=Old.ID)
        Dim WithMother As TessereFid.TesseraFid = Make.Tessera(IDPV, A, IDTessFidMadre:=OfB.ID)
        Using Tessere As New TessereFid(Params, PassPhrase)
            Assert.Equal(TessereFid.ReplaceResult.ErrOldCardEmpty, Tessere.Replace("", OfB.Codice, -1))
            Assert.Equal(TessereFid.ReplaceResult.ErrNewCardEmpty, Tessere.Replace(Old.Codice, Nothing, -1))
            ' A trailing space still counts as the same code, so codes are compared after
            ' trimming.
            Assert.Equal(TessereFid.ReplaceResult.ErrSameCardCode, Tessere.Replace(Old.Codice, Old.Codice & " ", -1))
            ' Prefixing "X" yields a code no card has.
            Assert.Equal(TessereFid.ReplaceResult.ErrOldCardCodeNotFound, Tessere.Replace("X" & Old.Codice, OfB.Codice, -1))
            Assert.Equal(TessereFid.ReplaceResult.ErrOldCardDisabled, Tessere.Replace(Disabled.Codice, OfB.Codice, -1))
            Assert.Equal(TessereFid.ReplaceResult.ErrNewCardCodeNotFound, Tessere.Replace(Old.Codice, "X" & Old.Codice, -1))
            Assert.Equal(TessereFid.ReplaceResult.ErrNewCardDisabled, Tessere.Replace(Old.Codice, Disabled.Codice, -1))
            ' Both cards are active and exist but belong to customers A and B.
            Assert.Equal(TessereFid.ReplaceResult.ErrNotSameIDCliente, Tessere.Replace(Old.Codice, OfB.Codice, -1))
            ' Child already names Old as its mother.
            Assert.Equal(TessereFid.ReplaceResult.ErrCardsCrossReference, Tessere.Replace(Old.Codice, Child.Codice, -1))
            ' An old card that already has a mother is refused the same way, even though its
            ' mother is a third card.
            Assert.Equal(TessereFid.ReplaceResult.ErrCardsCrossReference, Tessere.Replace(WithMother.Codice, Old.Codice, -1))
            Using WrongPassPhrase As New TessereFid(Params, "not the passphrase")
                ' With a different passphrase the same pair yields ErrUnexpeted instead of the
                ' cross-reference result.
                Assert.Equal(TessereFid.ReplaceResult.ErrUnexpeted, WrongPassPhrase.Replace(Old.Codice, Child.Codice, -1))
            End Using
            Dim Read As TessereFid.TesseraFid = Tessere.GetItem(Old.ID)
            ' None of the refused calls changed the old card's state or mother link.
            Assert.Equal((TessereFid.Stato.Attiva, -1), (Read.Stato, Read.IDTessFidMadre))
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceOntoAGeneratedCard()
        Dim IDPV As Integer = NewPuntoVendita(), Cliente As Integer = Make.Cliente().ID
        Dim Old As TessereFid.TesseraFid = Make.Tessera(IDPV, Cliente)
        Using Tessere As New TessereFid(Params, PassPhrase)
            Tessere.GeneraPacchettoTessere(IDPV, -1, -1, Unique(), 1, "21", Today, 2)
            ' The generated card is the only other card at this new store.
            Dim Generated As DataRow = Tessere.ItemList(Nothing, String.Format("IDPV = {0} AND IDTessFid <> {1}", IDPV, Old.ID), Nothing).Rows(0)
            Assert.Equal(TessereFid.ReplaceResult.OK, Tessere.Replace(Old.Codice, CStr(Generated(TessereFid.TableField_Codice)), -1, "Smarrita"))
            Dim OldRead As TessereFid.TesseraFid = Tessere.GetItem(Old.ID), NewRead As TessereFid.TesseraFid = Tessere.GetItem(CInt(Generated(TessereFid.TableField_ID)))
            ' The replaced card moves to Sostituzione, is marked modified, and its IDTessFidMadre
            ' points at the card that replaces it.
            Assert.Equal((TessereFid.Stato.Sostituzione, NewRead.ID, True), (OldRead.Stato, OldRead.IDTessFidMadre, OldRead.Modificato))
            ' The new card, generated with no customer, takes over the old card's customer and is
            ' active.
            Assert.Equal((TessereFid.Stato.Attiva, Cliente), (NewRead.Stato, NewRead.IDClienteFid))
        End Using
    End Sub

    <Fact>
    Public Sub ChildCardsAndDissocia()
        Dim IDPV As Integer = NewPuntoVendita(), Cliente As Integer = Make.Cliente().ID
        Dim Root As TessereFid.TesseraFid = Make.Tessera(IDPV, Cliente)
        Dim Child As TessereFid.TesseraFid = Make.Tessera(IDPV, Cliente, IDTessFidMadre:=Root.ID)
        Dim GrandChild As TessereFid.TesseraFid = Make.Tessera(IDPV, Cliente, IDTessFidMadre:=Child.ID)
        Using Tessere As New TessereFid(Params, PassPhrase)
            ' Descendants at every depth are returned, not only direct children.
            Assert.Equal({Child.ID, GrandChild.ID}, Tessere.ElencoIDTessFidFiglie(Root.ID))
            Assert.Empty(Tessere.ElencoIDTessFidFiglie(GrandChild.ID))
            ' Rebuilt on each call so every check re-reads the three cards from the database.
            Dim Customers = Function() {Root, Child, GrandChild}.Select(Function(t) Tessere.GetItem(t.ID).IDClienteFid).ToArray()
            Tessere.Dissocia(Child.ID)
            ' Dissocia clears only the given card's customer; neither its mother nor its child is
            ' touched.
            Assert.Equal({Cliente, -1, Cliente}, Customers())
            Tessere.Dissocia({Root.ID, GrandChild.ID})
            ' The array overload clears each listed card.
            Assert.Equal({-1, -1, -1}, Customers())
        End Using
    End Sub
End Class
