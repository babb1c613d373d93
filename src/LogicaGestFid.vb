Imports System.Data.SqlClient
Imports TPSqlServer
Imports TPSqlServer.MSSqlServer

Public Class LogicaGestFid

#Region "   Members"
    Private _DBParams As DBParameters
    Private _strPassPhrase As String
#End Region

    Public Const TableRelName_TessereFidelity_SaldoAccumulatoreFidelity As String = "TessereFidelity_SaldoAccumulatoreFidelity"
    Public Const TableRelName_RaccolteFidelity_AccumulatoriFidelity As String = "RaccolteFidelity_AccumulatoriFidelity"

#Region " Enums "
    Public Enum AssegnazionePuntiManualiResult As Short
        OK = 0
        ValorePuntiErrato = 1
        IDTessFidErrato = 2
        IDAccumulatoreErrato = 3
        IDPVErrato = 4
    End Enum
#End Region

    ''' <summary>
    ''' Validation runs in a fixed order (points, card, point of sale, accumulator), so only the
    ''' first failing check is reported. For example, Punti = 0 together with IDTessFid = -1 returns
    ''' ValorePuntiErrato. Only zero points are rejected: a negative value passes and is stored as
    ''' the movement value. A -1 ID counts as invalid, but other IDs are not checked against the
    ''' database here.
    ''' </summary>
    Public Function AssegnaPuntiManuali(ByVal IDTessFid As Integer, ByVal IDAccumulatoreFid As Integer, ByVal IDPV As Integer, ByVal Punti As Integer, ByVal Nota As String) As AssegnazionePuntiManualiResult
        If Nota Is Nothing Then Nota = String.Empty
        If Punti = 0 Then Return AssegnazionePuntiManualiResult.ValorePuntiErrato
        If IDTessFid = -1 Then Return AssegnazionePuntiManualiResult.IDTessFidErrato
        If IDPV = -1 Then Return AssegnazionePuntiManualiResult.IDPVErrato
        If IDAccumulatoreFid = -1 Then Return AssegnazionePuntiManualiResult.IDAccumulatoreErrato

        ' The movement helper is created only for this single insert and is disposed as soon as
        ' AddItem returns.
        Using TessFidMovs As New TessFidMovimenti(_DBParams)
            Dim TessFidMovimento As TessFidMovimenti.TessFidMovimento = Nothing
            ' SetDefault seeds the record before the fields that define a manual movement are set,
            ' so any field not assigned below keeps its default value.
            TessFidMovimento.SetDefault()
            TessFidMovimento.IDTessFid = IDTessFid
            TessFidMovimento.IDAccumulatoreFid = IDAccumulatoreFid
            TessFidMovimento.CodTipo = TessFidMovimenti.TipoMovFid.Manuale
            TessFidMovimento.CodStato = TessFidMovimenti.StatoMovFid.Valido
            ' The movement is booked on the Manuali counter. GetDatasetTessereFidelity later
            ' selects this counter when it filters the unexported movements for a point of sale.
            TessFidMovimento.CodContatoreSaldo = TessFidMovimenti.ContatoreSaldo.Manuali
            ' The same point of sale is used as both the executing and the destination point. That
            ' is why a per-point-of-sale dataset, which filters on the destination, picks up the
            ' movement.
            TessFidMovimento.IDPVExec = IDPV
            TessFidMovimento.IDPVDest = IDPV
            TessFidMovimento.Data = Now
            ' A manual movement has no receipt, receipt row or prize withdrawal, so -1 is stored
            ' in all three. -1 is the same marker the checks above treat as an empty ID.
            TessFidMovimento.IDScontrino = -1
            TessFidMovimento.NumRigaScontrino = -1
            TessFidMovimento.IDRitiroArtPremio = -1
            TessFidMovimento.Valore = Punti
            TessFidMovimento.Nota = Nota
            TessFidMovs.AddItem(TessFidMovimento)
        End Using

        Return AssegnazionePuntiManualiResult.OK
    End Function

    ''' <summary>
    ''' Builds a DataSet with eight named tables and two relations. An IDPV of -1 means no
    ''' point-of-sale restriction: then every card, every qualifying balance and every unexported
    ''' movement is loaded.
    ''' </summary>
    Public Function GetDatasetTessereFidelity(ByVal IDPV As Integer) As DataSet
        Dim _ret As New DataSet
        Using RacFids As New RaccolteFid(_DBParams),
                CircuitiFids As New CircuitiTessFid(_DBParams),
                ClienteFids As New ClientiFid(_DBParams),
                TessFidItems As New TessereFid(_DBParams, _strPassPhrase),
                AccumulatoriFids As New AccumulatoriFidelity(_DBParams),
                AccumulatoreFid_Saldis As New AccumulatoreFidelity_Saldi(_DBParams),
                CategorieFids As New CategorieTessFid(_DBParams),
                TessFidMovItems As New TessFidMovimenti(_DBParams)
            With _ret
                ' The first five tables are loaded whole, with no field list, filter or sort. Each
                ' one is renamed so the relations below can find it by name.
                Dim RaccolteTable As DataTable = RacFids.ItemList(Nothing, Nothing, Nothing)
                RaccolteTable.TableName = "RaccoltaFidelity"
                Dim AccumulatoriTable As DataTable = AccumulatoriFids.ItemList(Nothing, Nothing, Nothing)
                AccumulatoriTable.TableName = "AccumulatoreFidelity"
                Dim CategorieTable As DataTable = CategorieFids.ItemList(Nothing, Nothing, Nothing)
                CategorieTable.TableName = "CategoriaTessereFidelity"
                Dim CircuitiTable As DataTable = CircuitiFids.ItemList(Nothing, Nothing, Nothing)
                CircuitiTable.TableName = "CircuitoTessereFidelity"
                Dim ClientiTable As DataTable = ClienteFids.ItemList(Nothing, Nothing, Nothing)
                ClientiTable.TableName = "ClienteFidelity"
                Dim Filter As String = Nothing
                Dim Sort As String
                ' The point-of-sale condition is built once and reused for the balances query.
                ' This keeps the cards and their balances limited to the same IDPV.
                If IDPV <> -1 Then
                    Filter = TessereFid.TableField_IDPV &
                     " = " &
                     IDPV
                End If
                Sort = TessereFid.TableField_IDClienteFidEncoded & "," &
                 TessereFid.TableField_Codice
                Dim TessereTable As DataTable = TessFidItems.ItemList(Nothing, Filter, Sort, -1)
                TessereTable.TableName = "TesseraFidelity"
                ' When a point of sale is given, the filter goes on with AND. Otherwise the
                ' balance filter starts fresh. For IDPV = 5 it becomes "<IDPV> = 5 AND
                ' <DataInizio> <= '<today as yyyyMMdd>' AND <FLSaldoCasse> = 1".
                If Not String.IsNullOrEmpty(Filter) Then Filter += " AND "
                ' Today's date is written as a yyyyMMdd literal, which SQL Server reads regardless
                ' of its language settings. Only collections that have already started and carry
                ' the flag set to 1 are kept.
                Filter += AccumulatoreFidelity_Saldi.TableField_DataInizioRaccoltaFid &
                 " <= '" &
                 Now.Date.ToString("yyyyMMdd") &
                 "' AND " &
                 AccumulatoreFidelity_Saldi.TableField_FLSaldoCasse &
                 " = 1"
                ' Balances are sorted by ascending priority and then by most recent collection
                ' start. Within one priority, the newest collection comes first.
                Sort = AccumulatoreFidelity_Saldi.TableField_PrioritaCasseRaccoltaFid & ", " &
                 AccumulatoreFidelity_Saldi.TableField_DataInizioRaccoltaFid & " DESC"
                Dim SaldiTable As DataTable = AccumulatoreFid_Saldis.ItemList(Nothing, Filter, Sort)
                SaldiTable.TableName = "AccumulatoreFidelity_Saldo"
                ' The filter is reset because the movements query has its own conditions and must
                ' not inherit the balance ones.
                Filter = String.Empty
                If IDPV <> -1 Then
                    ' Formatting with "D" writes the numeric value of each counter. The IN list
                    ' therefore holds the two integer codes, not the enum names.
                    Filter += TessFidMovimenti.TableField_IDPVDest &
                     " = " &
                     IDPV &
                     " AND " &
                     TessFidMovimenti.TableField_CodContatoreSaldo &
                     " IN (" & TessFidMovimenti.ContatoreSaldo.Circolarita.ToString("D") & "," & TessFidMovimenti.ContatoreSaldo.Manuali.ToString("D") & ")"
                End If
                If Not String.IsNullOrEmpty(Filter) Then Filter += " AND "
                ' Whether or not IDPV is set, only movements with FLEsportato = 0 are returned,
                ' sorted by date.
                Filter += TessFidMovimenti.TableField_FLEsportato &
                 " = 0"
                Sort = TessFidMovimenti.TableField_Data
                Dim MovimentiTable As DataTable = TessFidMovItems.ItemList(Nothing, Filter, Sort)
                MovimentiTable.TableName = "TesseraFidelity_Movimenti"
                ' Tables are added only after all queries have run. If any query throws, the Using
                ' block disposes every helper and no partial DataSet is returned.
                .Tables.Add(RaccolteTable)
                .Tables.Add(AccumulatoriTable)
                .Tables.Add(CircuitiTable)
                .Tables.Add(CategorieTable)
                .Tables.Add(ClientiTable)
                .Tables.Add(TessereTable)
                .Tables.Add(SaldiTable)
                .Tables.Add(MovimentiTable)
                ' The accumulators table is joined through a column with the same name as the
                ' collection ID. Relations.Add creates constraints by default, so it throws if an
                ' accumulator refers to a collection that is not loaded.
                .Relations.Add(TableRelName_RaccolteFidelity_AccumulatoriFidelity,
                                   .Tables("RaccoltaFidelity").Columns(RaccolteFid.TableField_ID),
                                   .Tables("AccumulatoreFidelity").Columns(RaccolteFid.TableField_ID))
                ' Balances are linked to cards through IDTessFid. With the default constraints,
                ' every balance card ID must be among the loaded cards, which is why both queries
                ' share the same IDPV condition.
                .Relations.Add(TableRelName_TessereFidelity_SaldoAccumulatoreFidelity,
                                   .Tables("TesseraFidelity").Columns(TessereFid.TableField_ID),
                                   .Tables("AccumulatoreFidelity_Saldo").Columns(AccumulatoreFidelity_Saldi.TableField_IDTessFid))
            End With
        End Using
        Return _ret
    End Function

    ''' <summary>
    ''' Returns one row per client for each matching card: all client view columns plus card code,
    ''' dates, category, circuit and a state description. Filter is appended as a raw WHERE clause.
    ''' </summary>
    Public Function GetInfoClientiFidExportExcel(ByVal IDUtente As Integer, ByVal Filter As String) As DataTable
        Dim _MSSQLSrv As New MSSqlServer
        Using _DBconn As SqlClient.SqlConnection = _MSSQLSrv.OpenDBConn(_DBParams, 400, 120)

            Dim SQLQuery As String
            ' The array starts empty. Each ReDim Preserve Fields(Fields.Length) adds one slot, and
            ' the next line fills it through UBound.
            Dim Fields(-1) As String
            ReDim Preserve Fields(Fields.Length)
            ' The LEFT JOIN leaves card columns NULL for clients with no card. ISNULL turns them
            ' into an empty string, or the 19000101 date for the two date fields.
            Fields(UBound(Fields)) = String.Format("ISNULL({0}.{1}, '') AS Codice",
                                                   TessereFid.ViewName,
                                                   TessereFid.TableField_Codice)
            ReDim Preserve Fields(Fields.Length)
            Fields(UBound(Fields)) = String.Format("ISNULL({0}, '19000101') AS {0}",
                                                   TessereFid.TableField_DataEmissione)
            ReDim Preserve Fields(Fields.Length)
            Fields(UBound(Fields)) = String.Format("ISNULL({0}, '19000101') AS {0}",
                                                   TessereFid.TableField_DataScadenza)
            ReDim Preserve Fields(Fields.Length)
            Fields(UBound(Fields)) = String.Format("ISNULL({0}, '') AS {0}",
                                                   TessereFid.TableField_DescrCatTessFid)
            ReDim Preserve Fields(Fields.Length)
            Fields(UBound(Fields)) = String.Format("ISNULL({0}, '') AS {0}",
                                                   TessereFid.TableField_DescrCircuitoTessFid)
            ' With no user, the state description is requested with a fixed first argument and a
            ' fourth argument. Otherwise the joined user's CodLingua is passed instead.
            If IDUtente = -1 Then
                ReDim Preserve Fields(Fields.Length)
                Fields(UBound(Fields)) = String.Format("dbo.ufnGetLocDescrInfoComune(0, 22, {0}, 0) AS {1}",
                                                       TessereFid.TableField_CodStato,
                                                       TessereFid.TableField_DescrStatoTessFid)
            Else
                ReDim Preserve Fields(Fields.Length)
                Fields(UBound(Fields)) = String.Format("dbo.ufnGetLocDescrInfoComune(Utente.CodLingua, 22, {0}) AS {1}",
                                                       TessereFid.TableField_CodStato,
                                                       TessereFid.TableField_DescrStatoTessFid)
            End If
            ReDim Preserve Fields(Fields.Length)
            Fields(UBound(Fields)) = String.Format("{0}.*",
                                                   ClientiFid.ViewName)

            SQLQuery = String.Format("SELECT {0} FROM {1} ",
                                     String.Join(",", Fields),
                                     ClientiFid.ViewName)
            ' The card's client ID is stored encrypted, so each card value is decrypted with the
            ' passphrase and cast to VARCHAR before it is compared with the client view ID.
            SQLQuery += String.Format(" LEFT JOIN {0} ON CAST(DECRYPTBYPASSPHRASE('{1}', {2}.{3}) AS VARCHAR(MAX)) = {4}.{5}",
                                        TessereFid.ViewName,
                                        _strPassPhrase,
                                        TessereFid.ViewName,
                                        TessereFid.TableField_IDClienteFid,
                                        ClientiFid.ViewName,
                                        ClientiFid.TableField_ID)
            ' The user join has no condition linking it to the other tables, so it only adds that
            ' user's row to every result row. If the ID does not exist, the query returns no rows.
            If IDUtente <> -1 Then SQLQuery += String.Format(" INNER JOIN Utente On Utente.IDUtente = {0}",
                                       IDUtente)
            If Not String.IsNullOrEmpty(Filter) Then SQLQuery += " WHERE " & Filter

            ' Returning inside Using disposes the connection after the table has been filled.
            Return _MSSQLSrv.GetDataTable(SQLQuery, _DBconn, Nothing, 360)
        End Using
    End Function
#Region " New e Dispose "
    ''' <summary>
    ''' Only the parameters and passphrase are kept here. Each method opens its own connections
    ''' through the helper classes it creates.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters, ByVal PassPhrase As String)
        _DBParams = DBParams
        _strPassPhrase = PassPhrase
    End Sub
#End Region
End Class
