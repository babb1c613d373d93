''' <summary>
''' Runs one circuit through its whole life against the database: it is added, found again by its
''' code even with spaces around it, read back, its Nota changed and seen in the ItemList row
''' filtered by code, then deleted, after which the code lookup gives -1.
''' </summary>
Public Class CircuitiTessFidTests
    <Fact>
    Public Sub AddReadUpdateDeleteList()
        Dim Item As CircuitiTessFid.CircuitoTessFid = Nothing
        Item.SetDefault()
        Item.Codice = "C" & Unique()
        Item.Descrizione = "Circuito"
        Using Circuiti As New CircuitiTessFid(Params)
            Circuiti.AddItem(Item)
            Assert.Equal(Item.ID, Circuiti.GetItemID(" " & Item.Codice & " "))
            Dim Read As CircuitiTessFid.CircuitoTessFid = Circuiti.GetItem(Item.ID)
            Assert.Equal((Item.Codice, "Circuito"), (Read.Codice, Read.Descrizione))
            Read.Nota = "Nord"
            Circuiti.UpdItem(Read)
            Dim dt As DataTable = Circuiti.ItemList(Nothing, String.Format("Codice = '{0}'", Item.Codice), Nothing)
            Assert.Equal("Nord", CStr(dt.Rows.Cast(Of DataRow).Single()(CircuitiTessFid.TableField_Nota)))
            Circuiti.DelItem(Read)
            Assert.Equal(-1, Circuiti.GetItemID(Item.Codice))
        End Using
    End Sub
End Class
