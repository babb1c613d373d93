''' <summary>
''' Links a new customer to a new consent, reads the link back by the pair of ids, and checks that
''' its id, flag and date came through the round trip; it then turns the flag off with UpdItem and
''' checks that the stored value follows.
''' </summary>
Public Class ClienteFidConsensiTests
    <Fact>
    Public Sub AddReadUpdate()
        Dim Item As ClienteFidConsensi.ClienteFidConsenso = Nothing
        Item.SetDefault()
        Item.IDClienteFid = Make.Cliente().ID
        Item.IDConsensoFid = NewConsenso()
        Item.Consenso = True
        Item.Data = #3/4/2026 10:30:00#
        Using Consensi As New ClienteFidConsensi(Params)
            Consensi.AddItem(Item)
            Dim Read As ClienteFidConsensi.ClienteFidConsenso = Consensi.GetItem(Item.IDClienteFid, Item.IDConsensoFid)
            Assert.Equal((Item.ID, True, #3/4/2026 10:30:00#), (Read.ID, Read.Consenso, Read.Data))
            Read.Consenso = False
            Consensi.UpdItem(Read)
            Assert.False(Consensi.GetItem(Item.IDClienteFid, Item.IDConsensoFid).Consenso)
        End Using
    End Sub
End Class
