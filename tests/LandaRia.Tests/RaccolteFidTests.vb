''' <summary>
''' Covers point collections. One made by Make.Raccolta reads back with its dates and a
''' PrioritaCasse of 1 it never set; after an update, ItemList shows FullDescr as code, " - " and
''' description; after deletion, GetItem gives ID -1. A start year of 2100 plus a unique number
''' keeps the span clear of other collections, so a date six months in finds it and the day before
''' finds none. GetItemID with MakeItem creates a missing code once, with "Raccolta Fidelity " and
''' the code as description, and gives the same id on the next call.
''' </summary>
Public Class RaccolteFidTests
    <Fact>
    Public Sub AddReadUpdateDeleteList()
        Dim Added As RaccolteFid.RaccoltaFid = Make.Raccolta()
        Using Raccolte As New RaccolteFid(Params)
            Dim Item As RaccolteFid.RaccoltaFid = Raccolte.GetItem(Added.ID)
            Assert.Equal((Added.Codice, #1/1/2000#, #1/1/2001#, CByte(1)), (Item.Codice, Item.DataInizio, Item.DataFine, Item.PrioritaCasse))
            Item.Descrizione = "Natale"
            Item.PrioritaCasse = 2
            Raccolte.UpdItem(Item)
            Dim dt As DataTable = Raccolte.ItemList(Nothing, String.Format("Codice = '{0}'", Added.Codice), Nothing)
            Assert.Equal((Added.Codice & " - Natale", 2S), (CStr(dt.Rows(0)(RaccolteFid.TableField_FullDescr)), CShort(dt.Rows(0)(RaccolteFid.TableField_PrioritaCasse))))
            Raccolte.DelItem(Item)
            Assert.Equal(-1, Raccolte.GetItem(Added.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub GetItemIDByCodeAndDateAndGetItemCode()
        Dim Added As RaccolteFid.RaccoltaFid = Make.Raccolta(New Date(2100 + Unique(), 3, 1))
        Using Raccolte As New RaccolteFid(Params)
            Assert.Equal(Added.ID, Raccolte.GetItemID(Added.Codice))
            Assert.Equal(Added.ID, Raccolte.GetItemID(Added.DataInizio.AddMonths(6)))
            Assert.Equal(-1, Raccolte.GetItemID(Added.DataInizio.AddDays(-1)))
            Dim Codice As String = "NEW" & Unique()
            Assert.Equal(-1, Raccolte.GetItemID(Codice))
            Dim Made As Integer = Raccolte.GetItemID(Codice, MakeItem:=True)
            Assert.NotEqual(-1, Made)
            Assert.Equal(Codice, Raccolte.GetItemCode(Made))
            Assert.Equal("", Raccolte.GetItemCode(-1))
            Assert.Equal("Raccolta Fidelity " & Codice, Raccolte.GetItem(Made).Descrizione)
            Assert.Equal(Made, Raccolte.GetItemID(Codice, MakeItem:=True))
        End Using
    End Sub
End Class
