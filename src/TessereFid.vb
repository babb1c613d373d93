Imports TPCommon
Imports TPAnag
Imports TPSqlServer

''' <summary>
''' Manages fidelity cards stored in the TesseraFidelity table and read through viewTesseraFidelity,
''' inheriting from TPAnag.AnagBase. Each read decrypts the card's client ID in SQL with
''' DECRYPTBYPASSPHRASE, using the passphrase given to the constructor, and exposes the plain value
''' under the IDClienteFidEncoded alias so that filters and the join to ClientiFid can use it. Each
''' write passes the same passphrase to a stored procedure or to ENCRYPTBYPASSPHRASE. GetItem,
''' AddItem and UpdItem move single cards as TesseraFid structures, and the timestamp from each read
''' or write is sent back on the next update. Replace checks two card codes, walks the mother-card
''' chain with ElencoIDTessFidFiglie, and only then saves both cards. The list, count and paging
''' methods wrap a base query in a WITH tmp CTE and append WHERE and ORDER BY text supplied by the
''' caller.
''' </summary>
Public Class TessereFid
    Inherits TPAnag.AnagBase

    ''' <summary>
    ''' Set only by the constructor. Every query and stored procedure that touches the client ID
    ''' column uses this passphrase, so all instances working on the same data must be built with
    ''' the same value. The debug logs in GetPageCount and GetPageIDs replace it with *** before
    ''' writing the SQL.
    ''' </summary>
    Private _strPassPhrase As String = String.Empty

    ''' <summary>
    ''' The base table is used by GetItemIDs, Count and Dissocia. The view is used by GetItem,
    ''' GetSqlSelect and GetPageIDs, which need the lookup columns listed further down.
    ''' </summary>
    Public Const TableName As String = "TesseraFidelity"
    Public Const ViewName As String = "viewTesseraFidelity"
    Public Const TableField_ID As String = "IDTessFid"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_IDCategoriaTessFid As String = "IDCategoriaTessFid"
    Public Const TableField_IDCircuitoTessFid As String = "IDCircuitoTessFid"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_IDClienteFid As String = "IDClienteFid"
    ''' <summary>
    ''' This is not a stored column. Every query uses it as the alias for the decrypted client ID,
    ''' so filters and sorts must name this alias, not IDClienteFid, to compare plain integer
    ''' values.
    ''' </summary>
    Public Const TableField_IDClienteFidEncoded As String = "IDClienteFidEncoded"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDTessFidMadre As String = "IDTessFidMadre"
    Public Const TableField_DataEmissione As String = "DataEmissione"
    Public Const TableField_DataPrimaSpesa As String = "DataPrimaSpesa"
    Public Const TableField_DataUltimaSpesa As String = "DataUltimaSpesa"
    Public Const TableField_DataCreazione As String = "DataCreazione"
    Public Const TableField_DataScadenza As String = "DataScadenza"
    Public Const TableField_FLModificato As String = "FLModificato"
    Public Const TableField_DataInserimento As String = "DataInserimento"
    Public Const TableField_DataModifica As String = "DataModifica"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' From here on, the names are view or join columns read only by GetItem and the list queries.
    ''' AddItem and UpdItem never send them.
    ''' </summary>
    Public Const TableField_CodCatTessFid As String = "CodCatTessFid"
    Public Const TableField_DescrCatTessFid As String = "DescrCatTessFid"
    Public Const TableField_CodCircuitoTessFid As String = "CodCircuitoTessFid"
    Public Const TableField_DescrCircuitoTessFid As String = "DescrCircuitoTessFid"
    Public Const TableField_DescrStatoTessFid As String = "DescrStatoTessFid"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_FullDescrPV As String = "FullDescrPV"
    Public Const TableField_CodiceClienteFid As String = "CodiceClienteFid"
    Public Const TableField_Nome As String = "Nome"
    Public Const TableField_Cognome As String = "Cognome"
    Public Const TableField_DataNascita As String = "DataNascita"
    Public Const TableField_CodTessFidMadre As String = "CodTessFidMadre"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_DataCreazione As String = "Data Creazione"
    Public Const CaptionField_DataPrimaSpesa As String = "Data Prima Spesa"
    ''' <summary>
    ''' Captions with vbNewLine split the header over two lines, for example "Data" above
    ''' "Emissione".
    ''' </summary>
    Public Const CaptionField_DataUltimaSpesa As String = "Data Ultima" & vbNewLine & "Spesa"
    Public Const CaptionField_DataEmissione As String = "Data" & vbNewLine & "Emissione"
    Public Const CaptionField_DataScadenza As String = "Data" & vbNewLine & "Scadenza"
    Public Const CaptionField_CodCatTessFid As String = "Codice" & vbNewLine & "Categoria"
    Public Const CaptionField_DescrCatTessFid As String = "Categoria"
    Public Const CaptionField_CodCircuitoTessFid As String = "Codice" & vbNewLine & "Circuito"
    Public Const CaptionField_DescrCircuitoTessFid As String = "Circuito"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_CodPV As String = "Codice" & vbNewLine & "Punto Vendita"
    Public Const CaptionField_DescrPV As String = "Punto Vendita"
    Public Const CaptionField_Nome As String = "Nome"
    Public Const CaptionField_Cognome As String = "Cognome"
    Public Const CaptionField_DataNascita As String = "Data" & vbNewLine & "Nascita"
    Public Const CaptionField_CodTessFidMadre As String = "Tessera Madre"

    ''' <summary>
    ''' Stored in CodStato as its numeric value: writes send Stato.ToString("D"), for example
    ''' Sostituzione gives "4", and GetItem reads the value back through CShort. Codes 5 to 98 have
    ''' no name. A row holding one of them still converts to a Stato value without a name.
    ''' </summary>
    Public Enum Stato As Short
        Attiva = 1
        ComportamentoAnomalo = 2
        Smarrimento = 3
        Sostituzione = 4
        NonAttiva = 99
    End Enum

    ''' <summary>
    ''' Holds one card as GetItem returns it. The fields up to TimeStamp are what AddItem and
    ''' UpdItem send. The fields from DescrStato on are filled only by GetItem from the view and the
    ''' ClientiFid join, and the write methods ignore them.
    ''' </summary>
    Public Structure TesseraFid
        Public ID As Integer
        Public Codice As String
        Public IDCategoriaTessFid As Integer
        Public IDCircuitoTessFid As Integer
        Public Stato As Stato
        Public IDClienteFid As Integer
        Public IDPV As Integer
        Public IDTessFidMadre As Integer
        Public DataEmissione As Date
        Public DataPrimaSpesa As Date
        Public DataUltimaSpesa As Date
        Public DataCreazione As Date
        Public DataScadenza As Date
        Public Modificato As Boolean
        Public Nota As String
        Public TimeStamp As Object

        Public DescrStato As String
        Public DescrCategoria As String
        Public DescrCircuito As String
        Public DescrPV As String
        Public CodCategoria As String
        Public CodCircuito As String
        Public CodPV As String
        Public Cognome As String
        Public Nome As String
        Public CodTessFidMadre As String

        ''' <summary>
        ''' The -1 values are the "none" markers that the rest of the class tests: Replace checks ID
        ''' = -1, IDClienteFid = -1 and IDTessFidMadre = -1. The 1/1/1900 dates act as empty dates.
        ''' GetItem calls this first, so a card that is not found comes back with ID -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            IDCategoriaTessFid = -1
            IDCircuitoTessFid = -1
            Stato = Stato.Attiva
            IDClienteFid = -1
            IDPV = -1
            IDTessFidMadre = -1
            DataEmissione = #1/1/1900#
            DataPrimaSpesa = #1/1/1900#
            DataUltimaSpesa = #1/1/1900#
            DataCreazione = #1/1/1900#
            DataScadenza = #1/1/1900#
            Modificato = False
            Nota = String.Empty
            TimeStamp = Nothing
            DescrStato = String.Empty
            DescrCategoria = String.Empty
            DescrCircuito = String.Empty
            DescrPV = String.Empty
            CodCategoria = String.Empty
            CodCircuito = String.Empty
            CodPV = String.Empty
            Cognome = String.Empty
            Nome = String.Empty
            CodTessFidMadre = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' Creates a batch of cards in one call to uspGeneraTessereFidelity. The procedure receives the
    ''' start number, the count, the prefix and the validity years as given, plus fixed values for
    ''' code length and check digit. Nothing is returned, because the procedure call is made with
    ''' the NumRowAffected mode and its result is discarded.
    ''' </summary>
    Public Sub GeneraPacchettoTessere(IDPV As Integer, IDCircuitoTessFid As Integer, IDCategoriaTessFid As Integer,
                                      ProgressivoIniziale As Integer, NumTessere As Integer, PrefissoCostante As String,
                                      DataCreazione As Date, AnniValidita As Byte)
        Dim STP As New MSSqlServer.StoredProcedureProperty("uspGeneraTessereFidelity", Nothing, Nothing)
        STP.ParametersName = {"@IDPV", "@IDCircuitoTessFid", "@IDCategoriaTessFid",
            "@ProgIniziale", "@NumTessere", "@LenghtCodTess", "@PrefCostante", "@FLWithCheckDigit",
            "@DataCreazione", "@AnniValidita", "@PassPhrase"}
        ' The array matches ParametersName by position: 13 goes to @LenghtCodTess, True goes to
        ' @FLWithCheckDigit, and the passphrase goes last to @PassPhrase.
        STP.ParametersValue = {IDPV, IDCircuitoTessFid, IDCategoriaTessFid,
            ProgressivoIniziale, NumTessere, 13, PrefissoCostante, True,
            DataCreazione, AnniValidita, _strPassPhrase}

        Dim dbMan As New MSSqlServer()
        dbMan.ExecStoredProcedure(STP, _DBConn, MSSqlServer.ReturnValueType.NumRowAffected, 360)
    End Sub

    ''' <summary>
    ''' Collects every card below IDTessFid in the mother-card tree, breadth first, and leaves out
    ''' IDTessFid itself. arrIDTessFidsMadri is the work queue, and arrIDTFFiglie is the result.
    ''' Example: 10 has child 20, and 20 has child 30. The queue becomes [10,20] with result [20],
    ''' then [10,20,30] with result [20,30]. Index 2 finds no children, so the loop ends. A card
    ''' with no children gives an empty array, never Nothing.
    ''' </summary>
    Public Function ElencoIDTessFidFiglie(IDTessFid As Integer) As Integer()
        Dim arrIDTFFiglie() As Integer = {}
        Dim arrIDTessFidsMadri() As Integer = {IDTessFid}

        Dim i As Integer = 0
        ' Do...Loop Until runs the body at least once, so the starting card is always queried.
        ' Each card in the queue costs one ItemList query.
        Do
            Dim IDTessFidMadre As Integer = arrIDTessFidsMadri(i)

            Dim SearchFilter As String = TableField_IDTessFidMadre + " = " + IDTessFidMadre.ToString
            ' Only the ID and mother columns are fetched. Because IDUtente is -1, GetSqlSelect
            ' adds no Utente join.
            Dim dt As DataTable = ItemList({TableField_ID, TableField_IDTessFidMadre}, SearchFilter, Nothing, -1)
            For j As Integer = 0 To dt.Rows.Count - 1
                Dim IDTF As Integer = CInt(dt.Rows(j)(TableField_ID))
                ' Each child is appended to the queue so that a later pass looks for its own
                ' children. Growing the array by one lets the loop condition see the new upper
                ' bound.
                ReDim Preserve arrIDTessFidsMadri(arrIDTessFidsMadri.GetUpperBound(0) + 1)
                arrIDTessFidsMadri(arrIDTessFidsMadri.GetUpperBound(0)) = IDTF
                ' The same child also goes into the result, in the order it was discovered.
                ReDim Preserve arrIDTFFiglie(arrIDTFFiglie.GetUpperBound(0) + 1)
                arrIDTFFiglie(arrIDTFFiglie.GetUpperBound(0)) = IDTF
            Next
            ' The loop stops once the index passes the last queued card, meaning every discovered
            ' card has been searched for children.
            i += 1
        Loop Until i > arrIDTessFidsMadri.GetUpperBound(0)

        Return arrIDTFFiglie
    End Function

    ''' <summary>
    ''' The values start at 0 with OK and follow the declaration order. Replace returns the first
    ''' check that fails, so the order of the checks decides which error the caller sees.
    ''' </summary>
    Public Enum ReplaceResult As Short
        OK
        ErrOldCardEmpty
        ErrNewCardEmpty
        ErrSameCardCode
        ErrOldCardCodeNotFound
        ErrOldCardDisabled
        ErrNewCardCodeNotFound
        ErrNewCardDisabled
        ErrNotSameIDCliente
        ErrCardsCrossReference
        ErrUnexpeted
    End Enum

    ''' <summary>
    ''' Marks the old card as replaced by the new one. The checks run in this order: both codes
    ''' present, codes differ, both cards exist, both are Attiva, both belong to the same client,
    ''' and the cards do not already reference each other the wrong way. Nothing is saved until
    ''' every check passes. Any exception is logged and turned into ErrUnexpeted.
    ''' </summary>
    Public Function Replace(OldCardCode As String, NewCardCode As String, IDUtente As Integer, Optional Nota As String = Nothing) As ReplaceResult
        Try
            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.ELMAH,
                      String.Format("Sostituzione tessera '{0}' con '{1}'.",
                      OldCardCode, NewCardCode), Nothing, Nothing)

            If String.IsNullOrEmpty(OldCardCode) Then
                Return ReplaceResult.ErrOldCardEmpty
            ElseIf String.IsNullOrEmpty(NewCardCode) Then
                Return ReplaceResult.ErrNewCardEmpty
            ElseIf OldCardCode.Trim = NewCardCode.Trim Then
                Return ReplaceResult.ErrSameCardCode
            End If

            ' A missing note becomes empty, so the concatenation and Trim near the end leave only
            ' the old card's note.
            If String.IsNullOrEmpty(Nota) Then Nota = String.Empty

            ' The code lookup from the base class gives the ID, and -1 means the code was not
            ' found. GetItem then replaces the whole structure with the full row.
            Dim OldTF As New TesseraFid With {.ID = MyBase.GetItemID(OldCardCode)}
            If OldTF.ID = -1 Then
                Return ReplaceResult.ErrOldCardCodeNotFound
            End If
            ' Passing IDUtente makes GetItem localise the state description for that user. It does
            ' not change the fields checked here.
            OldTF = GetItem(OldTF.ID, IDUtente)
            If OldTF.Stato <> Stato.Attiva Then
                Return ReplaceResult.ErrOldCardDisabled
            End If
            Dim NewTF As New TesseraFid With {.ID = MyBase.GetItemID(NewCardCode)}
            If NewTF.ID = -1 Then
                Return ReplaceResult.ErrNewCardCodeNotFound
            End If
            NewTF = GetItem(NewTF.ID, IDUtente)
            If NewTF.Stato <> Stato.Attiva Then
                Return ReplaceResult.ErrNewCardDisabled
            End If

            ' Se la nuova tessera non è associata a un cliente, l'associo al cliente della TF vecchia (salvata dopo i controlli)
            Dim NewTFSenzaCliente As Boolean = NewTF.IDClienteFid = -1
            ' The client is copied only in memory, so the client check below passes for a new card
            ' that has no client. The card is saved with this client only at the UpdItem call
            ' further down, after the cross-reference checks.
            If NewTFSenzaCliente Then
                NewTF.IDClienteFid = OldTF.IDClienteFid
            End If

            ' La vecchia e la nuova tessera devono essere associate allo stesso cliente Fidelity
            If OldTF.IDClienteFid <> NewTF.IDClienteFid Then
                Return ReplaceResult.ErrNotSameIDCliente
            End If

            ' La vecchia tessera non deve avere la tessera figlia come Tessera madre
            ' E NON deve avere la tessera figlia
            If OldTF.IDTessFidMadre <> -1 AndAlso OldTF.IDTessFidMadre <> NewTF.ID Then
                Return ReplaceResult.ErrCardsCrossReference
            Else
                Dim arrIDTFFiglie() As Integer = ElencoIDTessFidFiglie(OldTF.ID)
                If arrIDTFFiglie IsNot Nothing AndAlso arrIDTFFiglie.Length > 0 AndAlso Array.IndexOf(arrIDTFFiglie, NewTF.ID) <> -1 Then
                    Return ReplaceResult.ErrCardsCrossReference
                End If
            End If

            ' Reached only when every check passed, so a failed replacement never assigns a client
            ' to the new card.
            If NewTFSenzaCliente Then UpdItem(NewTF)

            ' Aggiorno la vecchia tessera come nuova tessera madre
            If OldTF.IDTessFidMadre = -1 Then
                OldTF.IDTessFidMadre = NewTF.ID
                OldTF.Modificato = True
                OldTF.Nota = $"Sostituzione con tessera '{NewCardCode}'"
            End If
            OldTF.Stato = Stato.Sostituzione
            ' Example: NewCardCode "B2" and Nota "danneggiata" give "Sostituzione con tessera 'B2'
            ' danneggiata". With an empty Nota, Trim removes the trailing space.
            OldTF.Nota = (OldTF.Nota + " " + Nota).Trim
            OldTF.Modificato = True
            ' The old card's TimeStamp comes from the GetItem call above, which UpdItem needs to
            ' send as the original value.
            Me.UpdItem(OldTF)

        Catch ex As Exception
            ' The message goes to the ELMAH logger and the full exception goes to the DB logger.
            ' The caller gets only ErrUnexpeted, whichever step failed.
            Log.WriteLog(Log.LevelType.ERR, Log.LoggerType.ELMAH, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.ERR, Log.LoggerType.DB, Nothing, ex, Nothing)
            Return ReplaceResult.ErrUnexpeted
        End Try
        Return ReplaceResult.OK
    End Function

    ''' <summary>
    ''' Returns the decrypted client ID of the card whose Codice matches exactly, or -1 when no row
    ''' is found. The decrypted bytes are cast to VARCHAR(10) and then to INT, so the stored plain
    ''' text must be an integer. Single quotes in the code are doubled before it is placed in the
    ''' literal.
    ''' </summary>
    Public Function GetItemIDClienteFid(Codice As String) As Integer
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, ViewName, TableField_IDClienteFid)
        Dim strSelect As String = String.Format(
            "SELECT {0} FROM {1} WHERE {2} = '{3}'",
            strSelectIDClienteFidDecrypted, ViewName, TableField_Codice, Strings.Replace(Codice, "'", "''"))
        Dim o As Object = (New MSSqlServer).ExecuteScalar(strSelect, _DBConn)
        Dim ID As Integer = -1
        If Not o Is Nothing Then ID = CInt(o)
        Return ID
    End Function

    ''' <summary>
    ''' Returns card IDs from the base table. The CTE adds the decrypted client ID under the
    ''' IDClienteFidEncoded alias, so Filter and Sort can refer to it. Both are appended as raw SQL
    ''' and must name columns of tmp.
    ''' </summary>
    Public Overrides Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As ObjectModel.Collection(Of Integer)
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, TableField_IDClienteFid)
        Dim strSqlSelect As String = String.Format(
            "WITH tmp As (SELECT {0}.*, {1} AS {2} FROM {3}) SELECT {4} FROM tmp ",
            TableName, strSelectIDClienteFidDecrypted, TableField_IDClienteFidEncoded, TableName, TableField_ID)

        If Not String.IsNullOrWhiteSpace(Filter) Then strSqlSelect += " WHERE " + Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then strSqlSelect += " ORDER BY " + Sort

        Dim ic As New ObjectModel.Collection(Of Integer)
        ' The Using block closes the reader even if reading a row fails.
        Using r As SqlClient.SqlDataReader = (New MSSqlServer).ExecuteReader(strSqlSelect, _DBConn, CommandBehavior.SingleResult, 360)

            While r.Read
                ic.Add(CInt(r(TableField_ID)))
            End While
        End Using

        Return ic
    End Function

    ''' <summary>
    ''' Loads one card with its lookups in a single query. With IDUtente = -1, the state description
    ''' uses language 0. Otherwise the query joins Utente and uses that user's CodLingua. With that
    ''' INNER JOIN, a user ID missing from Utente returns no row. Cards with no matching client get
    ''' the placeholders 'Cliente', 'Fidelity', '-1' and 1900-01-01. A card that is not found comes
    ''' back with SetDefault values and ID -1.
    ''' </summary>
    Public Overloads Function GetItem(IDTessFid As Integer, Optional IDUtente As Integer = -1) As TesseraFid
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, ViewName, TableField_IDClienteFid)
        Dim strSql As String =
            String.Format("SELECT {0}.*, {1} AS {2}, ", ViewName, strSelectIDClienteFidDecrypted, TableField_IDClienteFidEncoded) +
            If(IDUtente = -1, String.Format("dbo.ufnGetLocDescrInfoComune(0, 22, {0})", TableField_CodStato), String.Format("dbo.ufnGetLocDescrInfoComune(Utente.CodLingua, 22, {0})", TableField_CodStato)) + String.Format(" AS {0}, ", TableField_DescrStatoTessFid) +
            String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Codice, TableField_CodiceClienteFid) +
            String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Nome, TableField_Nome) +
            String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Cognome, TableField_Cognome) +
            String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", ClientiFid.TableName, TableField_DataNascita, TableField_DataNascita) +
            String.Format("From {0} ", ViewName) +
            If(IDUtente = -1, String.Empty, String.Format("INNER JOIN Utente On Utente.IDUtente = {0} ", IDUtente)) +
            String.Format("LEFT JOIN {0} ", ClientiFid.TableName) +
            String.Format("ON {0}.{1} = {2} ", ClientiFid.TableName, TableField_IDClienteFid, strSelectIDClienteFidDecrypted) +
            String.Format("WHERE {0} = {1} ", TableField_ID, IDTessFid)

        Dim r As SqlClient.SqlDataReader
        r = (New MSSqlServer).ExecuteReader(strSql, _DBConn, CommandBehavior.SingleResult, 360)

        Dim tf As New TesseraFid
        ' The defaults stay in place when Read finds no row.
        tf.SetDefault()

        If r.Read Then
            tf.ID = CInt(r(TableField_ID))
            tf.Codice = r(TableField_Codice).ToString
            tf.IDCategoriaTessFid = CInt(r(TableField_IDCategoriaTessFid))
            tf.IDCircuitoTessFid = CInt(r(TableField_IDCircuitoTessFid))
            ' CodStato is read as Short and cast to Stato, so an unnamed code is kept as a number.
            tf.Stato = CType(CShort(r(TableField_CodStato)), Stato)
            ' The plain ID is read from the decrypted alias, not from the encrypted IDClienteFid
            ' column.
            tf.IDClienteFid = CInt(r(TableField_IDClienteFidEncoded))
            tf.IDPV = CInt(r(TableField_IDPV))
            tf.IDTessFidMadre = CInt(r(TableField_IDTessFidMadre))
            tf.DataEmissione = CDate(r(TableField_DataEmissione))
            tf.DataPrimaSpesa = CDate(r(TableField_DataPrimaSpesa))
            tf.DataUltimaSpesa = CDate(r(TableField_DataUltimaSpesa))
            tf.DataCreazione = CDate(r(TableField_DataCreazione))
            tf.DataScadenza = CDate(r(TableField_DataScadenza))
            tf.Modificato = CBool(r(TableField_FLModificato))
            tf.TimeStamp = r(TableField_TimeStampCol)

            tf.DescrStato = r(TableField_DescrStatoTessFid).ToString
            tf.DescrCategoria = r(TableField_DescrCatTessFid).ToString
            tf.DescrCircuito = r(TableField_DescrCircuitoTessFid).ToString
            tf.DescrPV = r(TableField_DescrPV).ToString
            tf.CodCategoria = r(TableField_CodCatTessFid).ToString
            tf.CodCircuito = r(TableField_CodCircuitoTessFid).ToString
            tf.CodPV = r(TableField_CodPV).ToString
            tf.Cognome = r(TableField_Cognome).ToString
            tf.Nome = r(TableField_Nome).ToString
            ' Nota is read by its literal column name, because the class has no constant for it.
            tf.Nota = r("Nota").ToString
            tf.CodTessFidMadre = r(TableField_CodTessFidMadre).ToString
        End If
        ' The reader is closed here explicitly rather than in a Using block.
        r.Close()

        Return tf
    End Function

    ''' <summary>
    ''' Inserts the card through uspInsTesseraFidelity. Item is ByRef so the new ID and timestamp
    ''' returned by the procedure can be written back into the caller's structure. Item.ID is not
    ''' sent, so its value here does not matter.
    ''' </summary>
    Public Overloads Sub AddItem(ByRef Item As TesseraFid)
        Dim STP As New MSSqlServer.StoredProcedureProperty("uspInsTesseraFidelity", "@TimeStampCol", "@IDTessFid")
        ' The last two names, @TimeStampCol and @IDTessFid, are the ones given to
        ' StoredProcedureProperty. Their Nothing and -1 values are only initial values. The
        ' results are read back from TimeStampFieldValue and IDFieldValue.
        STP.ParametersName = {"@Codice", "@IDCategoriaTessFid", "@IDCircuitoTessFid", "@CodStato",
            "@IDClienteFid", "@IDPV", "@IDTessFidMadre", "@DataEmissione",
            "@DataPrimaSpesa", "@DataUltimaSpesa", "@DataCreazione", "@DataScadenza",
            "@FLModificato", "@Nota", "@PassPhrase", "@TimeStampCol", "@IDTessFid"}
        STP.ParametersValue = {Item.Codice, Item.IDCategoriaTessFid, Item.IDCircuitoTessFid, Item.Stato.ToString("D"),
            Item.IDClienteFid, Item.IDPV, Item.IDTessFidMadre, Item.DataEmissione,
            Item.DataPrimaSpesa, Item.DataUltimaSpesa, Item.DataCreazione, Item.DataScadenza,
            Item.Modificato, Item.Nota, _strPassPhrase, Nothing, -1}

        Dim dbMan As New MSSqlServer()
        dbMan.ExecStoredProcedure(STP, _DBConn, MSSqlServer.ReturnValueType.NumRowAffected, 360)

        Item.ID = CInt(STP.IDFieldValue)
        Item.TimeStamp = STP.TimeStampFieldValue
    End Sub

    Public Overloads Sub UpdItem(ByRef Item As TesseraFid)
        Dim STP As New MSSqlServer.StoredProcedureProperty("uspUpdTesseraFidelity", "@TimeStampCol", Nothing)
        STP.ParametersName = {"@IDTessFid", "@Codice", "@IDCategoriaTessFid", "@IDCircuitoTessFid",
            "@CodStato", "@IDClienteFid", "@IDPV", "@IDTessFidMadre", "@DataEmissione",
            "@DataPrimaSpesa", "@DataUltimaSpesa", "@DataCreazione", "@DataScadenza",
            "@FLModificato", "@Nota", "@PassPhrase", "@OriginalTimeStampCol", "@TimeStampCol"}
        STP.ParametersValue = {Item.ID, Item.Codice, Item.IDCategoriaTessFid, Item.IDCircuitoTessFid,
            Item.Stato.ToString("D"), Item.IDClienteFid, Item.IDPV, Item.IDTessFidMadre, Item.DataEmissione,
            Item.DataPrimaSpesa, Item.DataUltimaSpesa, Item.DataCreazione, Item.DataScadenza,
            Item.Modificato, Item.Nota, _strPassPhrase, Item.TimeStamp, Nothing}

        Dim dbMan As New MSSqlServer()
        dbMan.ExecStoredProcedure(STP, _DBConn, MSSqlServer.ReturnValueType.NumRowAffected, 360)

        Item.TimeStamp = STP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Returns only the opening "WITH tmp As (...)" clause, so callers must append "SELECT ... FROM
    ''' tmp". The columns are the view's columns plus the decrypted client ID, the client fields
    ''' with placeholders, and the localised state description, all of which filters may use. Unlike
    ''' GetItem, the CodiceClienteFid placeholder here is the number -1, not the text '-1'.
    ''' </summary>
    Private Function GetSqlSelect(Optional IDUtente As Integer = -1) As String
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, ViewName, TableField_IDClienteFid)
        Dim strFields() As String = {
                                String.Format("{0}.*", ViewName),
                                String.Format("{0} AS {1}", strSelectIDClienteFidDecrypted, TableField_IDClienteFidEncoded),
                                String.Format("ISNULL({0}.{1}, -1) AS {2}", ClientiFid.TableName, ClientiFid.TableField_Codice, TableField_CodiceClienteFid),
                                String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}", ClientiFid.TableName, ClientiFid.TableField_Nome, TableField_Nome),
                                String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}", ClientiFid.TableName, ClientiFid.TableField_Cognome, TableField_Cognome),
                                String.Format("ISNULL({0}.{1}, '19000101') AS {2}", ClientiFid.TableName, TableField_DataNascita, TableField_DataNascita),
                                If(IDUtente = -1,
                                   String.Format("dbo.ufnGetLocDescrInfoComune(0, 22, {0}) AS {1}", TableField_CodStato, TableField_DescrStatoTessFid),
                                   String.Format("dbo.ufnGetLocDescrInfoComune(Utente.CodLingua, 22, {0}) AS {1}", TableField_CodStato, TableField_DescrStatoTessFid))
                               }
        ' With a user ID, the INNER JOIN supplies Utente.CodLingua for the description. A user ID
        ' that does not exist makes tmp empty.
        Dim strJoinUtente As String = If(IDUtente = -1, String.Empty,
                                            String.Format("INNER JOIN Utente On Utente.IDUtente = {0}", IDUtente))
        Dim strJoinClienteFid As String = String.Format("LEFT JOIN {0} On {1}.{2} = {3}",
                                          ClientiFid.TableName, ClientiFid.TableName, TableField_IDClienteFid, strSelectIDClienteFidDecrypted)
        Dim strSelect As String = String.Format("WITH tmp As (SELECT {0} FROM {1} {2} {3})",
                                                String.Join(",", strFields), ViewName, strJoinClienteFid, strJoinUtente)
        Return strSelect
    End Function

    ''' <summary>
    ''' Returns the selected columns of tmp, which GetSqlSelect builds, as a DataTable. If no fields
    ''' are given, every column is returned. Filter and Sort are raw SQL over tmp's columns, so they
    ''' can use IDClienteFidEncoded, Nome, Cognome or DescrStatoTessFid. IDUtente is passed on only
    ''' to pick the language of the state description.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing,
                              Optional Filter As String = Nothing,
                              Optional Sort As String = Nothing,
                              Optional IDUtente As Integer = -1) As DataTable
        Dim strSelect As String = GetSqlSelect(IDUtente)

        ' Campi
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            ReDim Fields(0)
            Fields(0) = "*"
        End If
        strSelect = String.Format("{0} SELECT {1} FROM tmp ", strSelect, String.Join(",", Fields))

        ' Filtro
        If Not String.IsNullOrWhiteSpace(Filter) Then strSelect += " WHERE " + Filter

        ' Ordinamento
        If Not String.IsNullOrWhiteSpace(Sort) Then strSelect += " ORDER BY " + Sort

        Dim db As New MSSqlServer
        ' The ID column name is passed to GetDataTable along with the query.
        Dim dt As DataTable = db.GetDataTable(strSelect, _DBConn, TableField_ID, 360)

        Return dt
    End Function

    ''' <summary>
    ''' Counts cards with a CTE over the base table, not the view. tmp holds only the ID, the
    ''' decrypted client ID and the four client columns, so Filter may refer only to those columns.
    ''' GetPageCount filters over the larger column set of GetSqlSelect.
    ''' </summary>
    Public Overrides Function Count(Optional Filter As String = Nothing) As Integer
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, TableName, TableField_IDClienteFid)
        Dim strSql As String =
            String.Format("SELECT {0}.{1}, {2} AS {3}, ", TableName, TableField_ID, strSelectIDClienteFidDecrypted, TableField_IDClienteFidEncoded) +
            String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Codice, TableField_CodiceClienteFid) +
            String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Nome, TableField_Nome) +
            String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Cognome, TableField_Cognome) +
            String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", ClientiFid.TableName, TableField_DataNascita, TableField_DataNascita) +
            String.Format("From {0} ", TableName) +
            String.Format("LEFT JOIN {0} ", ClientiFid.TableName) +
            String.Format("ON {0}.{1} = {2}", ClientiFid.TableName, TableField_IDClienteFid, strSelectIDClienteFidDecrypted)
        strSql = String.Format("WITH tmp AS ({0}) SELECT COUNT(*) FROM tmp", strSql)
        If Not String.IsNullOrWhiteSpace(Filter) Then strSql += " WHERE " + Filter

        Dim objMan As New MSSqlServer
        Dim intCount As Integer = CInt(objMan.ExecuteScalar(strSql, _DBConn))

        Return intCount
    End Function

    ''' <summary>
    ''' Returns the number of pages needed for the rows that match Filter, rounding up. Example: 45
    ''' rows with 20 per page gives 45 \ 20 = 2, and the remainder 5 adds one, for 3 pages. Zero
    ''' rows give 0 without any division. MaxPageRows = 0 with some rows raises
    ''' DivideByZeroException.
    ''' </summary>
    Public Overrides Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
        Dim strSqlSelect As String

        ' Uses GetSqlSelect without a user, so the state description is in language 0, and Filter
        ' sees the same columns as ItemList.
        strSqlSelect = GetSqlSelect()
        strSqlSelect = String.Format("{0} SELECT COUNT(*) FROM tmp ", strSqlSelect)
        If Not String.IsNullOrWhiteSpace(Filter) Then strSqlSelect += " WHERE " + Filter
        Log.WriteLog(Log.LevelType.InfoDebug, Log.LoggerType.ELMAH, "TessereFidelity.GetPageCount: '" + Strings.Replace(strSqlSelect, _strPassPhrase, "***") + "'", Nothing, Nothing)

        Dim count As Integer = 0
        Dim intRowCount As Integer = CInt((New MSSqlServer).ExecuteScalar(strSqlSelect, _DBConn))
        If intRowCount > 0 Then
            count = intRowCount \ MaxPageRows
            If intRowCount Mod MaxPageRows <> 0 Then count += 1
            If count = 0 AndAlso intRowCount <> 0 Then count = 1
        End If
        Return count
    End Function

    ''' <summary>
    ''' Returns the IDs on one page, with pages numbered from 1. ROW_NUMBER follows Sort, or Codice
    ''' if none is given. Filter sits in tmp2's WHERE, which SQL applies before numbering, so rows
    ''' are numbered within the filtered set. Example: page 3 with 20 rows covers RowNum 41 to 60. A
    ''' page past the end gives an empty collection.
    ''' </summary>
    Public Overrides Function GetPageIDs(PageNumber As Integer,
                                         MaxPageRows As Integer,
                                         Optional Filter As String = Nothing,
                                         Optional Sort As String = Nothing) As ObjectModel.Collection(Of Integer)
        Dim strSelectIDClienteFidDecrypted As String = String.Format(
            "CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)",
            _strPassPhrase, ViewName, TableField_IDClienteFid)
        ' This tmp exposes the view's columns plus the decrypted client ID and client fields. It
        ' has no localised state description column, so Filter and Sort cannot use
        ' DescrStatoTessFid.
        Dim strSqlSelect As String =
            String.Format("SELECT {0}.*, {1} AS {2},", ViewName, strSelectIDClienteFidDecrypted, TableField_IDClienteFidEncoded) +
            String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Codice, TableField_CodiceClienteFid) +
            String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Nome, TableField_Nome) +
            String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", ClientiFid.TableName, ClientiFid.TableField_Cognome, TableField_Cognome) +
            String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", ClientiFid.TableName, TableField_DataNascita, TableField_DataNascita) +
            String.Format("From {0} ", ViewName) +
            String.Format("LEFT JOIN {0} ", ClientiFid.TableName) +
            String.Format("ON {0}.{1} = {2}", ClientiFid.TableName, TableField_IDClienteFid, strSelectIDClienteFidDecrypted)

        If String.IsNullOrEmpty(Sort) Then Sort = TableField_Codice
        Dim strSqlCountAndRowNumber As String = String.Format(
            "SELECT {0}, ROW_NUMBER() OVER (ORDER BY {1}) AS RowNum FROM tmp",
            TableField_ID, Sort)
        If Not String.IsNullOrWhiteSpace(Filter) Then strSqlCountAndRowNumber += " WHERE " + Filter

        Dim StartRow As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim EndRow As Integer = StartRow + MaxPageRows - 1
        Dim strSql As String = String.Format(
            "WITH tmp AS ({0}), tmp2 AS ({1}) SELECT {2} FROM tmp2 WHERE RowNum BETWEEN {3} AND {4} ORDER BY RowNum",
            strSqlSelect, strSqlCountAndRowNumber, TableField_ID, StartRow, EndRow)
        Log.WriteLog(Log.LevelType.InfoDebug, Log.LoggerType.ELMAH, "TessereFidelity.GetPageIDs:         '" + Strings.Replace(strSql, _strPassPhrase, "***") + "'", Nothing, Nothing)

        Dim ic As New ObjectModel.Collection(Of Integer)
        Using r As SqlClient.SqlDataReader = (New MSSqlServer).ExecuteReader(strSql, _DBConn, CommandBehavior.SingleResult, 360)
            While r.Read
                ic.Add(CInt(r(TableField_ID)))
            End While
        End Using

        Return ic
    End Function

    ''' <summary>
    ''' Detaches a card from its client by storing '-1' encrypted with the passphrase. The readers
    ''' decrypt and cast this to -1, the "no client" value that Replace tests.
    ''' </summary>
    Public Sub Dissocia(IDTessFid As Integer)
        Dim strSql As String = String.Format("UPDATE {0} SET {1} = ENCRYPTBYPASSPHRASE('{2}', '-1') WHERE {3} = {4}",
                                             TableName, TableField_IDClienteFid, _strPassPhrase, TableField_ID, IDTessFid)
        Dim dbMan As New MSSqlServer
        dbMan.ExecuteNonQuery(strSql, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Same as the single-card version, but a single UPDATE handles every ID through an IN list
    ''' built from the array.
    ''' </summary>
    Public Sub Dissocia(IDsTessFid() As Integer)
        Dim strSql As String = String.Format("UPDATE {0} SET {1} = ENCRYPTBYPASSPHRASE('{2}', '-1') WHERE {3} IN ({4})",
                                             TableName, TableField_IDClienteFid, _strPassPhrase, TableField_ID, String.Join(",", IDsTessFid))
        Dim dbMan As New MSSqlServer
        dbMan.ExecuteNonQuery(strSql, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Passes the table, the view, the ID column and the code column to AnagBase, then keeps the
    ''' passphrase that every query in this class uses.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParameters, PassPhrase As String)
        MyBase.New(DBParams, TableName, ViewName, TableField_ID, TableField_Codice, Nothing)
        _strPassPhrase = PassPhrase
    End Sub

End Class
