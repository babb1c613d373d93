Imports System.Data.SqlClient

''' <summary>
''' Each test builds its own customers through Make.Cliente, so no test needs rows left by another.
''' </summary>
Public Class ClientiFidTests
    <Fact>
    Public Sub AddReadUpdateDelete()
        Dim Added As ClientiFid.ClienteFid = Make.Cliente()
        Using Clienti As New ClientiFid(Params)
            Dim Item As ClientiFid.ClienteFid = Clienti.GetItem(Added.ID)
            ' The expected values are the ones Make.Cliente writes.
            Assert.Equal(("Mario", "Rossi", #5/17/1980#, ClientiFid.Professione.Insegnante), (Item.Nome, Item.Cognome, Item.DataNascita, Item.CodProfessione))
            Item.Citta = "Torino"
            Item.CodTitolo = ClientiFid.Titolo.Dott
            Clienti.UpdItem(Item)
            Dim Updated As ClientiFid.ClienteFid = Clienti.GetItem(Added.ID)
            ' The test sets only CodTitolo; the "Dott." text is what GetItem reads back for that
            ' code.
            Assert.Equal(("Torino", "Dott."), (Updated.Citta, Updated.DescrTitolo))
            Clienti.DelItem(Item)
            ' After deletion GetItem returns an item with ID -1 rather than throwing or returning
            ' Nothing.
            Assert.Equal(-1, Clienti.GetItem(Added.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub StaleTimeStampIsRefusedAndChangesNothing()
        Dim Added As ClientiFid.ClienteFid = Make.Cliente()
        Using Clienti As New ClientiFid(Params)
            ' Both copies carry the timestamp of the same read, so once First is saved, Second's
            ' timestamp no longer matches the row; the test relies on that for the next two
            ' failures.
            Dim First As ClientiFid.ClienteFid = Clienti.GetItem(Added.ID), Second As ClientiFid.ClienteFid = Clienti.GetItem(Added.ID)
            First.Citta = "Torino"
            Clienti.UpdItem(First)
            Second.Citta = "Milano"
            Assert.Throws(Of SqlException)(Sub() Clienti.UpdItem(Second))
            Assert.Throws(Of SqlException)(Sub() Clienti.DelItem(Second))
            ' The refused update and delete left First's change in place.
            Assert.Equal("Torino", Clienti.GetItem(Added.ID).Citta)
        End Using
    End Sub

    <Fact>
    Public Sub InheritedListsAndPages()
        ' A surname with a unique number makes the filter select only the three customers made
        ' here.
        Dim Cognome As String = "Lista" & Unique()
        Dim IDs As Integer() = {Make.Cliente(Cognome).ID, Make.Cliente(Cognome).ID, Make.Cliente(Cognome).ID}
        Dim Filter As String = String.Format("Cognome = '{0}'", Cognome)
        Using Clienti As New ClientiFid(Params)
            Dim dt As DataTable = Clienti.ItemList(Nothing, Filter, "IDClienteFid")
            Assert.Equal(3, dt.Rows.Count)
            ' ItemList sets the primary key only when every key field is among the returned
            ' columns; here that is the id alone.
            Assert.Equal(ClientiFid.TableField_ID, dt.PrimaryKey.Single().ColumnName)
            ' The profession text is not a field of the item: the list reads it from the view for
            ' the code Make.Cliente stored.
            Assert.Equal("Insegnante", CStr(dt.Rows(0)(ClientiFid.TableField_DescrProfessione)))
            Assert.Equal(3, Clienti.Count(Filter))
            Assert.Equal(IDs(1), Clienti.GetItemID(Clienti.GetItem(IDs(1)).Codice.ToString()))
            ' Unique only counts up from 1, so "-5" is never a code and the lookup gives -1.
            Assert.Equal(-1, Clienti.GetItemID("-5"))
            ' The test expects descending ids to be the creation order reversed, so it relies on
            ' ids growing with each insert.
            Assert.Equal(IDs.Reverse(), Clienti.GetItemIDs(Filter, "IDClienteFid DESC"))
            ' Three rows in pages of 2: (3 + 2 - 1) \ 2 = 2 pages.
            Assert.Equal(2, Clienti.GetPageCount(2, Filter))
            ' Page 2 of size 2 covers row numbers 3 to 4; with no sort the pages follow the id, so
            ' only the third id is left.
            Assert.Equal({IDs(2)}, Clienti.GetPageIDs(2, 2, Filter, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemResults()
        Dim Other As ClientiFid.ClienteFid = Make.Cliente()
        Using Clienti As New ClientiFid(Params)
            ' Other is saved with a unique mobile and e-mail so that the duplicate checks below
            ' have a row to clash with.
            Other.TelMobile = "+39 333 " & Unique()
            Other.IndirizzoEMail = "altro" & Unique() & "@example.com"
            Clienti.UpdItem(Other)
            ' a new customer with one field changed
            Dim Check = Function(Field As String, Value As String) As ClientiFid.CheckItemResult
                            Dim Item As ClientiFid.ClienteFid = Nothing
                            Item.SetDefault()
                            Item.Nome = "Anna"
                            Item.Cognome = "Bianchi"
                            Item.TelMobile = "333 1234567"
                            Item.IndirizzoEMail = "anna@example.com"
                            Dim Boxed As ValueType = Item
                            GetType(ClientiFid.ClienteFid).GetField(Field).SetValue(Boxed, Value)
                            Return Clienti.CheckItem(CType(Boxed, ClientiFid.ClienteFid), True, True, True, True)
                        End Function
            Assert.Equal(ClientiFid.CheckItemResult.OK, Check("Telefono1", "011/123.45-67"))
            Assert.Equal(ClientiFid.CheckItemResult.NomeObbligatorio, Check("Nome", " "))
            Assert.Equal(ClientiFid.CheckItemResult.CognomeObbligatorio, Check("Cognome", ""))
            Assert.Equal(ClientiFid.CheckItemResult.Telefono1NonCorretto, Check("Telefono1", "tel 011"))
            ' The test expects a number with only two digits to be refused.
            Assert.Equal(ClientiFid.CheckItemResult.Telefono2NonCorretto, Check("Telefono2", "12"))
            Assert.Equal(ClientiFid.CheckItemResult.TelMobileObbligatorio, Check("TelMobile", ""))
            Assert.Equal(ClientiFid.CheckItemResult.TelMobileNonCorretto, Check("TelMobile", "333-ABC"))
            Assert.Equal(ClientiFid.CheckItemResult.TelMobileNonUnivoco, Check("TelMobile", Other.TelMobile))
            Assert.Equal(ClientiFid.CheckItemResult.IndirizzoMailObbligatorio, Check("IndirizzoEMail", ""))
            Assert.Equal(ClientiFid.CheckItemResult.IndirizzoMailNonCorretto, Check("IndirizzoEMail", "anna.example.com"))
            Assert.Equal(ClientiFid.CheckItemResult.IndirizzoMailNonUnivoco, Check("IndirizzoEMail", Other.IndirizzoEMail))
            ' a saved customer is not a duplicate of itself
            Assert.Equal(ClientiFid.CheckItemResult.OK, Clienti.CheckItem(Other, True, True, True, True))
        End Using
    End Sub
End Class
