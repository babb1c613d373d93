''' <summary>
''' Drives one loyalty-card movement through insert, read-back, lookup by its full field set,
''' update, filtered count and listing, and export flagging, on a store and card built by the shared
''' helpers. All steps share one TessFidMovimenti and must run in this order, since each asserts
''' what the one before left.
''' </summary>
Public Class TessFidMovimentiTests
    <Fact>
    Public Sub AddReadUpdateListAndExport()
        Dim IDPV As Integer = NewPuntoVendita(), Card As TessereFid.TesseraFid = Make.Tessera(IDPV, -1)
        Dim Item As TessFidMovimenti.TessFidMovimento = Nothing
        ' Fields not set below, such as CodStato, NumRigaScontrino and IDRitiroArtPremio, keep
        ' what SetDefault gives them; FindAt passes them back unchanged so the lookup can match.
        Item.SetDefault()
        Item.IDTessFid = Card.ID
        Item.IDAccumulatoreFid = NewAccumulatore(Make.Raccolta().ID)
        Item.CodTipo = TessFidMovimenti.TipoMovFid.DaCassa
        Item.CodContatoreSaldo = TessFidMovimenti.ContatoreSaldo.Circolarita
        Item.IDPVExec = IDPV
        Item.IDPVDest = IDPV
        Item.Data = #12/16/2026 10:11:12#.AddMilliseconds(345.6)
        Item.IDScontrino = 77
        Item.Valore = 12.5D
        Using Movimenti As New TessFidMovimenti(Params)
            Movimenti.AddItem(Item)
            Dim Read As TessFidMovimenti.TessFidMovimento = Movimenti.GetItem(Item.ID)
            Assert.Equal((Card.ID, TessFidMovimenti.TipoMovFid.DaCassa, TessFidMovimenti.ContatoreSaldo.Circolarita, 77L, 12.5D),
                         (Read.IDTessFid, Read.CodTipo, Read.CodContatoreSaldo, Read.IDScontrino, Read.Valore))
            ' to the millisecond, as SQL Server's datetime rounds it: with the value written and with the value read back
            Dim FindAt = Function(Data As Date) Movimenti.GetItemID(Item.IDTessFid, Item.IDAccumulatoreFid, Item.CodTipo, Item.CodStato, Item.CodContatoreSaldo,
                                                                     Item.IDPVExec, Item.IDPVDest, Data, Item.IDScontrino, Item.NumRigaScontrino, Item.IDRitiroArtPremio)
            ' A time two milliseconds earlier no longer matches, so GetItemID returns -1.
            Assert.Equal({Item.ID, Item.ID, -1L}, {FindAt(Item.Data), FindAt(Read.Data), FindAt(Item.Data.AddMilliseconds(-2))})
            Read.Valore = 20
            Movimenti.UpdItem(Read)
            Dim Filter As String = "IDTessFid = " & Card.ID
            Assert.Equal(1, Movimenti.Count(Filter))
            Dim Row As DataRow = Movimenti.ItemList(Nothing, Filter, Nothing).Rows(0)
            ' A new movement starts with FLEsportato 0, and the listing carries the card's code
            ' from the joined card row.
            Assert.Equal((20D, Card.Codice, 0S), (CDec(Row(TessFidMovimenti.TableField_Valore)), CStr(Row(TessFidMovimenti.TableField_CodTessFid)), CShort(Row(TessFidMovimenti.TableField_FLEsportato))))
            Movimenti.SetExportFlag(Item.ID)
            Assert.Equal(1, Movimenti.Count(Filter & " AND FLEsportato = 1"))
        End Using
    End Sub
End Class
