''' <summary>
''' Checks LogicaGestFid. Manual points give an error result for a zero value or for a card, store
''' or accumulator id of -1, and otherwise write one movement: Valore 10, CodTipo 2,
''' CodContatoreSaldo 3, the store as IDPVDest, and Nothing kept as an empty note. The dataset for
''' one store holds eight named tables with only that store's card, its three movements, and one
''' balance, 10 + 5 = 15, from the accumulator with FLSaldoCasse 1; store -1 takes every store. The
''' export shows the card state's enum name for user -1 and the user's language text otherwise.
''' </summary>
Public Class LogicaGestFidTests
    Private ReadOnly Logica As New LogicaGestFid(Params, PassPhrase)

    <Fact>
    Public Sub AssegnaPuntiManualiResults()
        Dim IDPV As Integer = NewPuntoVendita(), IDTessFid As Integer = Make.Tessera(IDPV, -1).ID, IDAcc As Integer = NewAccumulatore(Make.Raccolta().ID)
        Assert.Equal(LogicaGestFid.AssegnazionePuntiManualiResult.ValorePuntiErrato, Logica.AssegnaPuntiManuali(IDTessFid, IDAcc, IDPV, 0, "x"))
        Assert.Equal(LogicaGestFid.AssegnazionePuntiManualiResult.IDTessFidErrato, Logica.AssegnaPuntiManuali(-1, IDAcc, IDPV, 10, "x"))
        Assert.Equal(LogicaGestFid.AssegnazionePuntiManualiResult.IDPVErrato, Logica.AssegnaPuntiManuali(IDTessFid, IDAcc, -1, 10, "x"))
        Assert.Equal(LogicaGestFid.AssegnazionePuntiManualiResult.IDAccumulatoreErrato, Logica.AssegnaPuntiManuali(IDTessFid, -1, IDPV, 10, "x"))
        Assert.Equal(LogicaGestFid.AssegnazionePuntiManualiResult.OK, Logica.AssegnaPuntiManuali(IDTessFid, IDAcc, IDPV, 10, Nothing))
        Using Movimenti As New TessFidMovimenti(Params)
            Dim Row As DataRow = Movimenti.ItemList(Nothing, "IDTessFid = " & IDTessFid, Nothing).Rows.Cast(Of DataRow).Single()
            Assert.Equal((10D, 2S, 3S, IDPV, ""), (CDec(Row("Valore")), CShort(Row("CodTipo")), CShort(Row("CodContatoreSaldo")), CInt(Row("IDPVDest")), CStr(Row("Nota"))))
        End Using
    End Sub

    <Fact>
    Public Sub DatasetTessereFidelityForOneStoreAndForAll()
        Dim IDPV As Integer = NewPuntoVendita(), OtherPV As Integer = NewPuntoVendita()
        Dim IDRaccolta As Integer = Make.Raccolta().ID
        Dim ToTills As Integer = NewAccumulatore(IDRaccolta), NotToTills As Integer = NewAccumulatore(IDRaccolta, 0)
        Dim Card As Integer = Make.Tessera(IDPV, Make.Cliente().ID).ID, OtherCard As Integer = Make.Tessera(OtherPV, -1).ID
        Logica.AssegnaPuntiManuali(Card, ToTills, IDPV, 10, Nothing)
        Logica.AssegnaPuntiManuali(Card, ToTills, IDPV, 5, Nothing)
        Logica.AssegnaPuntiManuali(Card, NotToTills, IDPV, 7, Nothing)
        Logica.AssegnaPuntiManuali(OtherCard, ToTills, OtherPV, 3, Nothing)

        Dim ds As DataSet = Logica.GetDatasetTessereFidelity(IDPV)
        Assert.Equal({"RaccoltaFidelity", "AccumulatoreFidelity", "CircuitoTessereFidelity", "CategoriaTessereFidelity", "ClienteFidelity",
                      "TesseraFidelity", "AccumulatoreFidelity_Saldo", "TesseraFidelity_Movimenti"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal({Card}, ds.Tables("TesseraFidelity").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDTessFid"))))
        Dim Saldo As DataRow = ds.Tables("TesseraFidelity").Rows.Find(Card).GetChildRows(LogicaGestFid.TableRelName_TessereFidelity_SaldoAccumulatoreFidelity).Single()
        Assert.Equal((ToTills, 15D), (CInt(Saldo("IDAccumulatoreFid")), CDec(Saldo("Saldo"))))
        Dim Accumulatori As DataRow() = ds.Tables("RaccoltaFidelity").Rows.Find(IDRaccolta).GetChildRows(LogicaGestFid.TableRelName_RaccolteFidelity_AccumulatoriFidelity)
        Assert.Equal({ToTills, NotToTills}, Accumulatori.Select(Function(r) CInt(r("IDAccumulatoreFid"))).Order())
        Assert.Equal(3, ds.Tables("TesseraFidelity_Movimenti").Rows.Count)

        ds = Logica.GetDatasetTessereFidelity(-1)
        Assert.Equal(3D, CDec(ds.Tables("TesseraFidelity").Rows.Find(OtherCard).GetChildRows(LogicaGestFid.TableRelName_TessereFidelity_SaldoAccumulatoreFidelity).Single()("Saldo")))
        Assert.Equal(4, ds.Tables("TesseraFidelity_Movimenti").Select("IDTessFid IN (" & Card & "," & OtherCard & ")").Length)
    End Sub

    <Fact>
    Public Sub InfoClientiFidExportExcelWithAndWithoutUser()
        Dim Cliente As ClientiFid.ClienteFid = Make.Cliente()
        Dim Card As TessereFid.TesseraFid = Make.Tessera(NewPuntoVendita(), Cliente.ID, TessereFid.Stato.Smarrimento)
        NewDescrizione(8, 22, CInt(TessereFid.Stato.Smarrimento), "Lost")
        Dim Filter As String = "viewClienteFidelity.IDClienteFid = " & Cliente.ID
        Dim Row As DataRow = Logica.GetInfoClientiFidExportExcel(-1, Filter).Rows.Cast(Of DataRow).Single()
        Assert.Equal((Card.Codice, "Smarrimento", "Rossi"), (CStr(Row("Codice")), CStr(Row("DescrStatoTessFid")), CStr(Row("Cognome"))))
        Row = Logica.GetInfoClientiFidExportExcel(NewUtente(8), Filter).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Lost", CStr(Row("DescrStatoTessFid")))
    End Sub
End Class
