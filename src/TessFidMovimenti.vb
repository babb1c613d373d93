Imports TPSqlServer

''' <summary>Classe per la gestione della tabella TESSERAFIDELITY_MOVIMENTI per le transazioni su Tessera Fidelity (DB SStore5)</summary>
Public Class TessFidMovimenti
	Implements IDisposable

#Region " Enumeratori e Strutture "

	''' <summary>Tipo di movimento su Tessera Fidelity</summary>
	Public Enum TipoMovFid
		''' <summary>Movimento su Tessera Fidelity derivato da Incasso per Accumulo (da invio a STAFFInv)</summary>
		DaCassa = 1
		''' <summary>Movimento su Tessera Fidelity inserito manualmente</summary>
		Manuale = 2
		''' <summary>Movimento su Tessera Fidelity inserito automaticamente</summary>
		Automatico = 3
	End Enum

	''' <summary>Stato del movimento su Tessera Fidelity</summary>
	Public Enum StatoMovFid As Short
		''' <summary>Movimento su Tessera Fidelity Valido</summary>
		Valido = 0
		''' <summary>Movimento su Tessera Fidelity Annullato</summary>
		Annullato = 99
	End Enum

	''' <summary>Accumulatori o Contatori per Saldo totale colleggato con ContatoreFid</summary>
	Public Enum ContatoreSaldo As Byte
		''' <summary>Interni (Accumulato fisso, Premi e/o Regali tramite Transazioni al Cassa)</summary>
		Interni = 1
		''' <summary>Circolarita (es. accumulati tramite App)</summary>
		Circolarita = 2
		''' <summary>Manuali (inseriti e annullati dall'operatore o automaticamente per prenotazione)</summary>
		Manuali = 3
		''' <summary>Prenotati (defalcati tramite prenotazione e rimossi tramite funzionalità autonome)</summary>
		Prenotati = 4
		''' <summary>Utilizzati (premi utilizzatie + saldi disponibili spostati da saldo prenotati)</summary>
		Utilizzati = 5
	End Enum

	''' <summary>Struttura con informazioni su UN SINGOLO MOVIMENTO su TESSERA FIDELITY</summary>
	Public Structure TessFidMovimento
		''' <summary>ID del movimento su Tessera Fidelity</summary>
		Public ID As Long
		''' <summary>ID della Tessera Fidelity</summary>
		Public IDTessFid As Integer
		''' <summary>ID dell'Accumulatore Fidelity</summary>
		Public IDAccumulatoreFid As Integer
		''' <summary>Tipo del movimento su Tessera Fidelity</summary>
		Public CodTipo As TipoMovFid
		''' <summary>Stato del movimento su Tessera Fidelity</summary>
		Public CodStato As StatoMovFid
		''' <summary>Codice del Contatore</summary>
		Public CodContatoreSaldo As ContatoreSaldo
		''' <summary>ID del Punto Vendita in cui è stato effettuato il Movimento</summary>
		Public IDPVExec As Integer
		''' <summary>ID del Punto Vendita DESTINATARIO del Movimento</summary>
		Public IDPVDest As Integer
		''' <summary>Data di esecuzione del Movimento</summary>
		Public Data As Date
		''' <summary>ID Scontrino Originante il Movimento</summary>
		Public IDScontrino As Long
		''' <summary>Numero Riga dello Scontrino Originante il Movimento</summary>
		Public NumRigaScontrino As Integer
		''' <summary>ID Riga di ritiro del Premio legata al Movimento</summary>
		Public IDRitiroArtPremio As Integer
		''' <summary>Valore dell'Unità di misura di Accumulo</summary>
		Public Valore As Decimal
		''' <summary>Note relative al Movimento</summary>
		Public Nota As String
		''' <summary>Momento dell'ultima modifica / creazione del record sul DataBase</summary>
		Public TimeStamp As Object
		''' <summary>Imposta validi tutti i parametri della struttura</summary>
		Public Sub SetDefault()
			' -1 marks an unset id throughout. GetItem returns these values unchanged when no row
			' matches, so callers treat ID = -1 as "not found".
			ID = -1
			IDTessFid = -1
			IDAccumulatoreFid = -1
			CodTipo = TipoMovFid.Manuale
			CodStato = StatoMovFid.Valido
			CodContatoreSaldo = ContatoreSaldo.Interni
			IDPVExec = -1
			IDPVDest = -1
			' 1900-01-01 is used rather than the zero Date (year 1), because SQL Server's datetime
			' type does not accept year 1.
			Data = New Date(1900, 1, 1)
			IDScontrino = -1
			NumRigaScontrino = -1
			IDRitiroArtPremio = -1
			Valore = 0
			Nota = String.Empty
			TimeStamp = Nothing
		End Sub
	End Structure

#End Region

#Region " Inizializzazione Classe "

	''' <summary>Dichiarazione oggetto per la connessione al DataBase</summary>
	Private _DBConn As SqlClient.SqlConnection = Nothing

	''' <summary>Costante che identifica il nome della Tabella sul DataBase</summary>
	Public Const TableName As String = "TesseraFidelity_Movimenti"
	''' <summary>Costante che identifica il nome della Vista sul DataBase</summary>
	Public Const ViewName As String = "viewTesseraFidelity_Movimenti"

	''' <summary>Costante che identifica il nome del Campo IDTessFidMov sul DataBase</summary>
	Public Const TableField_ID As String = "IDTessFidMov"
	''' <summary>Costante che identifica il nome del Campo IDTessFid sul DataBase</summary>
	Public Const TableField_IDTessFid As String = "IDTessFid"
	''' <summary>Costante che identifica il nome del Campo IDAccumulatoreFid sul DataBase</summary>
	Public Const TableField_IDAccumulatoreFid As String = "IDAccumulatoreFid"
	''' <summary>Costante che identifica il nome del Campo CodTipo sul DataBase</summary>
	Public Const TableField_CodTipo As String = "CodTipo"
	''' <summary>Costante che identifica il nome del Campo CodStato sul DataBase</summary>
	Public Const TableField_CodStato As String = "CodStato"
	''' <summary>Costante che identifica il nome del Campo CodContatoreSaldo sul DataBase</summary>
	Public Const TableField_CodContatoreSaldo As String = "CodContatoreSaldo"
	''' <summary>Costante che identifica il nome del Campo IDPVExec sul DataBase</summary>
	Public Const TableField_IDPVExec As String = "IDPVExec"
	''' <summary>Costante che identifica il nome del Campo IDPVDest sul DataBase</summary>
	Public Const TableField_IDPVDest As String = "IDPVDest"
	''' <summary>Costante che identifica il nome del Campo Data sul DataBase</summary>
	Public Const TableField_Data As String = "Data"
	''' <summary>Costante che identifica il nome del Campo IDScontrino sul DataBase</summary>
	Public Const TableField_IDScontrino As String = "IDScontrino"
	''' <summary>Costante che identifica il nome del Campo NumRigaScontrino sul DataBase</summary>
	Public Const TableField_NumRigaScontrino As String = "NumRigaScontrino"
	''' <summary>Costante che identifica il nome del Campo IDRitiroArtPremio sul DataBase</summary>
	Public Const TableField_IDRitiroArtPremio As String = "IDRitiroArtPremio"
	''' <summary>Costante che identifica il nome del Campo Valore sul DataBase</summary>
	Public Const TableField_Valore As String = "Valore"
	''' <summary>Costante che identifica il nome del Campo CodArtPremio sul DataBase</summary>
	Public Const TableField_CodArtPremio As String = "CodArtPremio"
	''' <summary>Costante che identifica il nome del Campo Nota sul DataBase</summary>
	Public Const TableField_Nota As String = "Nota"
	''' <summary>Costante che identifica il nome del Campo FLEsportato sul DataBase</summary>
	Public Const TableField_FLEsportato As String = "FLEsportato"
	''' <summary>Costante che identifica il nome del Campo TimeStampCol sul DataBase</summary>
	Public Const TableField_TimeStampCol As String = "TimeStampCol"
	''' <summary>Costante che identifica il nome del Campo CodPVExec sul DataBase</summary>
	Public Const TableField_CodPVExec As String = "CodPVExec"
	''' <summary>Costante che identifica il nome del Campo CodPVDest sul DataBase</summary>
	Public Const TableField_CodPVDest As String = "CodPVDest"
	''' <summary>Costante che identifica il nome del Campo CodTessFid sul DataBase</summary>
	Public Const TableField_CodTessFid As String = "CodTessFid"
	''' <summary>Costante che identifica il nome del Campo CodAccumulatoreFid sul DataBase</summary>
	Public Const TableField_CodAccumulatoreFid As String = "CodAccumulatoreFid"
	''' <summary>Costante che identifica il nome del Campo DescrPVExec sul DataBase</summary>
	Public Const TableField_DescrPVExec As String = "DescrPVExec"
	''' <summary>Costante che identifica il nome del Campo CodRegCassa sul DataBase</summary>
	Public Const TableField_CodRegCassa As String = "CodRegCassa"
	''' <summary>Costante che identifica il nome del Campo NumScontrino sul DataBase</summary>
	Public Const TableField_NumScontrino As String = "NumScontrino"
	''' <summary>Costante che identifica il nome del Campo NumTransazione sul DataBase</summary>
	Public Const TableField_NumTransazione As String = "NumTransazione"
	''' <summary>Costante che identifica il nome del Campo DataScontrino sul DataBase</summary>
	Public Const TableField_DataScontrino As String = "DataScontrino"
	''' <summary>Costante che identifica il nome del Campo IDRaccoltaFid sul DataBase</summary>
	Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"

	''' <summary>
	''' Carica l'ID di un Movimento su Tessera Fidelity sulla base di alcune proprietà
	''' </summary>
	''' <param name="IDTessFid">ID della Tessera Fidelity</param>
	''' <param name="IDAccumulatoreFid">ID dell'Accumulatore Fidelity</param>
	''' <param name="CodTipo">Tipo del movimento su Tessera Fidelity</param>
	''' <param name="CodStato">Stato del movimento su Tessera Fidelity</param>
	''' <param name="CodContatoreSaldo">Codice dell'ID Contatore</param>
	''' <param name="IDPVExec">ID del Punto Vendita in cui è stato effettuato il Movimento</param>
	''' <param name="IDPVDest">ID del Punto Vendita DESTINATARIO del Movimento</param>
	''' <param name="Data">Data di esecuzione del Movimento</param>
	''' <param name="IDScontrino">ID Scontrino Originante il Movimento</param>
	''' <param name="NumRigaScontrino">Numero Riga dello Scontrino Originante il Movimento</param>
	''' <param name="IDRitiroArtPremio">ID Riga di ritiro del Premio legata al Movimento</param>
	''' <returns>ID del Movimento su Tessera Fidelity caricato</returns>
	Public Function GetItemID(IDTessFid As Integer, IDAccumulatoreFid As Integer, CodTipo As TipoMovFid, CodStato As StatoMovFid, CodContatoreSaldo As ContatoreSaldo, IDPVExec As Integer, IDPVDest As Integer, Data As DateTime, IDScontrino As Long, NumRigaScontrino As Integer, IDRitiroArtPremio As Integer) As Long

		' Inizializza il valore da restituire
		Dim ReturnValue As Long = -1

		' Predispone l'SQL rapido x ottenere l'ID del record ricercato mediante le proprietà specificate
		Dim SQL As String = "SELECT IDTessFidMov FROM {0} WHERE IDTessFid = {1} AND IDAccumulatoreFid = {2} AND CodTipo = {3} AND CodStato = {4} AND CodContatoreSaldo = {5} AND IDPVExec = {6} AND IDPVDest = {7} AND Data = '{8}' AND IDScontrino = {9} AND NumRigaScontrino = {10} AND IDRitiroArtPremio = {11}"
		' Enums are formatted with "D" so the SQL gets their numeric codes, not their names. Data
		' is written as 'yyyyMMdd HH:mm:ss.fff' with the invariant culture, a form SQL Server
		' reads the same way whatever the session language. Every argument, including Data down to
		' the milliseconds, must equal the stored value, or no row is found.
		SQL = String.Format(SQL,
												TableName, IDTessFid, IDAccumulatoreFid, CodTipo.ToString("D"), CodStato.ToString("D"), CodContatoreSaldo.ToString("D"), IDPVExec, IDPVDest,
												Data.ToString("yyyyMMdd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture), IDScontrino, NumRigaScontrino, IDRitiroArtPremio
												)

		' Crea l'oggetto per la gestione del DataBase
		Dim DBM As New MSSqlServer

		' Ottiene l'ID del Movimento su Tessera Fidelity desiderato
		Dim oRet As Object = DBM.ExecuteScalar(SQL, _DBConn)
		' When the query returns nothing, -1 is kept, so callers must test for -1 rather than for
		' an exception.
		If oRet IsNot Nothing Then ReturnValue = CType(oRet, Long)

		' Restituisce il valore
		Return ReturnValue

	End Function

	''' <summary>Carica <b>un singolo Movimento su Tessera Fidelity</b> dal Database</summary>
	''' <param name="IDTessMovFid">ID del Movimento su Tessera Fidelity da caricare</param>
	''' <returns>Oggetto <b>TessFidMovimento</b> con le proprietà del Movimento su Tessera Fidelity caricate</returns>
	Public Function GetItem(IDTessMovFid As Long) As TessFidMovimento

		' Legge il Movimento su Tessera Fidelity desiderato
		Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDTessFidMov = {1}", TableName, IDTessMovFid)

		' Crea l'oggetto per la gestione del DataBase
		Dim DBM As New MSSqlServer

		' Ottiene il Reader con il Movimento su Tessera Fidelity desiderato
		Dim DBR As SqlClient.SqlDataReader = DBM.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

		' Crea la variabile per la restituzione dei risultati
		Dim RetItem As New TessFidMovimento
		' Defaults are set first because a New structure holds zeros. A missing row therefore
		' comes back with ID = -1, not 0.
		RetItem.SetDefault()

		' Legge il primo valore se presente
		If DBR.Read Then

			' Carica le proprietà del Movimento su Tessera Fidelity letto
			RetItem.ID = CType(DBR.Item(TableField_ID), Long)
			RetItem.IDTessFid = CType(DBR.Item(TableField_IDTessFid), Integer)
			RetItem.IDAccumulatoreFid = CType(DBR.Item(TableField_IDAccumulatoreFid), Integer)
			' CodTipo, CodStato and CodContatoreSaldo are read as Integer, Short and Byte,
			' matching the underlying types of their enums. A NULL in any of these numeric columns
			' makes CType throw, so the columns are expected to be non-null.
			RetItem.CodTipo = CType(DBR.Item(TableField_CodTipo), Integer)
			RetItem.CodStato = CType(DBR.Item(TableField_CodStato), Short)
			RetItem.CodContatoreSaldo = CType(DBR.Item(TableField_CodContatoreSaldo), Byte)
			RetItem.IDPVExec = CType(DBR.Item(TableField_IDPVExec), Integer)
			RetItem.IDPVDest = CType(DBR.Item(TableField_IDPVDest), Integer)
			RetItem.Data = CType(DBR.Item(TableField_Data), Date)
			RetItem.IDScontrino = CType(DBR.Item(TableField_IDScontrino), Long)
			RetItem.NumRigaScontrino = CType(DBR.Item(TableField_NumRigaScontrino), Integer)
			RetItem.IDRitiroArtPremio = CType(DBR.Item(TableField_IDRitiroArtPremio), Integer)
			RetItem.Valore = CType(DBR.Item(TableField_Valore), Decimal)
			' Nota is the only field read through ToString. A NULL becomes an empty string, and
			' Trim removes any padding.
			RetItem.Nota = DBR.Item(TableField_Nota).ToString.Trim
			' The timestamp is kept as an untyped Object. It must go back unchanged to UpdItem,
			' which passes it as @OriginalTimeStampCol.
			RetItem.TimeStamp = DBR.Item(TableField_TimeStampCol)

		End If

		' Chiude il Reader
		DBR.Close()

		' Restituisce il valore letto
		Return RetItem

	End Function

	''' <summary>Aggiunge un Movimento su Tessera Fidelity al database</summary>
	''' <param name="Item">Movimento su Tessera Fidelity da aggiungere. Viene restituito con l'ID del Movimento su Tessera Fidelity aggiunto</param>
	Public Sub AddItem(ByRef Item As TessFidMovimento)

		' Crea le proprietà della Stored Procedure
		Dim SP As New MSSqlServer.StoredProcedureProperty("uspInsTessFidMov", "@TimeStampCol", "@IDTessFidMov")
		' Names and values are paired by position, so the two arrays must stay in the same order
		' and length. The constructor declares @TimeStampCol and @IDTessFidMov as the timestamp
		' and id fields. Their Nothing and -1L entries only fill their slots, and the procedure
		' supplies the real values.
		SP.ParametersName = New String() {"@IDTessFid", "@IDAccumulatoreFid", "@CodTipo", "@CodStato", "@CodContatoreSaldo", "@IDPVExec", "@IDPVDest", "@Data", "@IDScontrino", "@NumRigaScontrino", "@IDRitiroArtPremio", "@Valore", "@Nota", "@TimeStampCol", "@IDTessFidMov"}
		' Enums again go in as their numeric codes as strings, as in GetItemID.
		SP.ParametersValue = New Object() {Item.IDTessFid, Item.IDAccumulatoreFid, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodContatoreSaldo.ToString("D"), Item.IDPVExec, Item.IDPVDest, Item.Data, Item.IDScontrino, Item.NumRigaScontrino, Item.IDRitiroArtPremio, Item.Valore, Item.Nota, Nothing, -1L}

		' Crea l'oggetto per la connessione al DB
		Dim DBM As New MSSqlServer

		' Scrive l'Item
		DBM.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Copia il nuovo ID ed il nuovo TimeStamp
		Item.ID = CType(SP.IDFieldValue, Long)
		' The new timestamp is copied into Item, so the same structure can be passed straight to
		' UpdItem without being read again.
		Item.TimeStamp = SP.TimeStampFieldValue

	End Sub

	''' <summary>Aggiorna un Movimento su Tessera Fidelity su database</summary>
	''' <param name="Item">Movimento su Tessera Fidelity da aggiornare. Viene restituito con il TimeStamp aggiornato</param>
	Public Sub UpdItem(ByRef Item As TessFidMovimento)

		' Crea le proprietà della Stored Procedure
		Dim SP As New MSSqlServer.StoredProcedureProperty("uspUpdTessFidMov", "@TimeStampCol", Nothing)
		' There is no id output here, hence Nothing in the constructor. Item.TimeStamp must be the
		' value returned by the last GetItem, AddItem or UpdItem for this row. It goes in as
		' @OriginalTimeStampCol, and the new value comes back through @TimeStampCol.
		SP.ParametersName = New String() {"@IDTessFidMov", "@IDTessFid", "@IDAccumulatoreFid", "@CodTipo", "@CodStato", "@CodContatoreSaldo", "@IDPVExec", "@IDPVDest", "@Data", "@IDScontrino", "@NumRigaScontrino", "@IDRitiroArtPremio", "@Valore", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
		SP.ParametersValue = New Object() {Item.ID, Item.IDTessFid, Item.IDAccumulatoreFid, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodContatoreSaldo.ToString("D"), Item.IDPVExec, Item.IDPVDest, Item.Data, Item.IDScontrino, Item.NumRigaScontrino, Item.IDRitiroArtPremio, Item.Valore, Item.Nota, Item.TimeStamp, Nothing}

		' Crea l'oggetto per la connessione al DB
		Dim DBM As New MSSqlServer

		' Scrive l'Item
		DBM.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Copia il nuovo TimeStamp
		Item.TimeStamp = SP.TimeStampFieldValue

	End Sub

	''' <summary>Carica una Lista di Movimenti su Tessere Fidelity dal Database</summary>
	''' <param name="Fields">Specifica quali colonne caricare (TUTTE SE OMESSO)</param>
	''' <param name="Filter">Filtro (es. "IDPVExec = 4")</param>
	''' <param name="Sort">Ordinamento (es. "IDPVExec, IDTessFid")</param>
	''' <returns>Oggetto DataTable con la Lista di Movimenti su Tessere Fidelity richiesti</returns>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

		' Crea l'SQL per la lettura dei dati e lo restituisce
		Dim SQL As String = "SELECT {0} FROM {1}"
		' Nothing and an empty array both mean all columns. The query reads from the view, so
		' view-only columns such as CodPVExec, DescrPVExec or NumScontrino can be used in Fields,
		' Filter and Sort.
		If Fields Is Nothing OrElse Fields.Length = 0 Then
			SQL = String.Format(SQL, "*", ViewName)
		Else
			' Field names are joined as given, so each entry must be a column name or expression
			' valid against the view.
			SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
		End If
		' Filter and Sort are SQL fragments appended as they are, without the WHERE and ORDER BY
		' keywords. A blank or whitespace-only value adds no clause at all.
		If Not String.IsNullOrWhiteSpace(Filter) Then SQL += " WHERE " & Filter
		If Not String.IsNullOrWhiteSpace(Sort) Then SQL += " ORDER BY " & Sort

		' Crea l'oggetto per la gestione del DataBase
		Dim DBM As New MSSqlServer

		' Ottiene il DataTable corrispondente alla query creata
		Dim ItemsTable As DataTable = DBM.GetDataTable(SQL, _DBConn, TableField_ID, 360)

		' Restituisce il DataTable letto
		Return ItemsTable

	End Function

	''' <summary>Imposta il flag di Esportazione su un Movimento su Tessera Fidelity</summary>
	''' <param name="IDTessFidMov">ID del Movimento su Tessera Fidelity su cui impostare il Flag di Esportazione</param>
	Public Sub SetExportFlag(ByVal IDTessFidMov As Long)

		' Crea l'oggetto per la gestione del DataBase
		Dim DBM As New MSSqlServer
		' The flag is set to 1 by id alone, regardless of CodStato. An id with no row changes
		' nothing and raises no error. This call uses a 30-second timeout instead of the 360 used
		' elsewhere.
		DBM.ExecuteNonQuery(String.Format("UPDATE {0} SET {3} = 1 WHERE {1} = {2}", TableName, TableField_ID, IDTessFidMov, TableField_FLEsportato), _DBConn, 30)

	End Sub

	''' <summary>Restituisce il numero di Movimenti su Tessere Fidelity presenti sul Database</summary>
	''' <param name="Filter">Condizioni da applicare al conteggio degli elementi richiesti (es. "IDPVExec = 4")</param>
	''' <returns>Numero di elementi</returns>
	Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

		' Costruisce l'SQL
		Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)
		' Count reads the view, so it takes the same Filter syntax as ItemList. An empty filter
		' counts every movement.
		If Not String.IsNullOrWhiteSpace(Filter) Then SQL += " WHERE " & Filter

		' Esegue il conteggio corrispondente alla query creata
		Dim DBM As New MSSqlServer
		' COUNT(*) returns an int, so the cast to Integer matches the scalar type.
		Count = CType(DBM.ExecuteScalar(SQL, _DBConn), Integer)

	End Function

#Region " Gestione del Dispose "

	''' <summary>
	''' Crea una classe x la gestione dei DataBase della categoria / settore
	''' </summary>
	''' <param name="DBParams">Parametri di connessione al DataBase Aziendale</param>
	Sub New(ByVal DBParams As MSSqlServer.DBParameters)

		' Crea l'oggetto per la gestione del DataBase
		Dim DBM As New MSSqlServer

		' Apre la connessione al DB
		_DBConn = DBM.OpenDBConn(DBParams, 400, 120)

	End Sub

	''' <summary>Identifica se la funzione Dispose è stata invocata in precedenza</summary>
	Private disposedValue As Boolean

	''' <summary>
	''' disposedValue makes a second call do nothing. The connection is closed, disposed and cleared
	''' whatever its state, open, closed or broken.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then

				' Chiude le connessioni ai DB
				If _DBConn IsNot Nothing Then
					_DBConn.Close()
					_DBConn.Dispose()
					_DBConn = Nothing
				End If

			End If
		End If
		' This is set even when disposing is False, so any later Dispose(True) skips the
		' connection.
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura nel metodo Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

#End Region

End Class
