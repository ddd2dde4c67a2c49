Imports System.Data.SqlClient
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Provides the loyalty-card operations that sit above the individual data classes. These are
''' adding manual points to a card, building a linked DataSet of collections, accumulators, cards
''' and balances, querying customers with their cards for an Excel export, and importing cards and
''' customers from an Excel sheet. Every operation opens its own data objects from the DB parameters
''' and pass phrase held since construction. The import reuses AssignManualPoints for each row, so
''' that method's checks also apply to imported points. None of the methods share state beyond those
''' two fields.
''' </summary>
Public Class Logica
	Private ReadOnly _DBParams As MSSqlServer.DBParams
	Private ReadOnly _strPassPhrase As String

	Public Enum ImportExcelExecCodes As Short

		OK = 0
		ParamExcelFullFileNameEmpty = 1
		FileNotFound = 2
		ExcelIncorrectFormat = 3
		GenericError = 4
	End Enum

	''' <summary>
	''' The card checks run before the other parameter checks, so an unknown code returns
	''' TesseraFidAssignPointsNonTrovata even when Punti is also zero. Only zero is rejected for
	''' Punti, so a negative value such as -50 is stored as a movement of -50. A movement is written
	''' only after every check passes.
	''' </summary>
	Public Function AssignManualPoints(ByVal CodTessFid As String,
																		 ByVal IDAccumulatoreFid As Integer,
																		 ByVal IDPV As Integer,
																		 ByVal Punti As Integer,
																		 ByVal Nota As String) As Base.Enumerati.TessereFid_AssignManualPointsCheckResult

		' Verifica validità parametri in ingresso
		If String.IsNullOrEmpty(CodTessFid) Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.ParamCodiceTesseraVuoto

		' Ricerca del codice tessera e verifica sia valida
		Dim TessFid As TessereFid.TesseraFid
		' The card is looked up by code first, and the full record is loaded only when the ID is
		' not -1. The state check then needs the loaded record.
		Using TessFidDB As New TessereFid(_DBParams, _strPassPhrase)
			TessFid.ID = TessFidDB.GetItemID(CodTessFid)

			If TessFid.ID = -1 Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.TesseraFidAssignPointsNonTrovata

			TessFid = TessFidDB.GetItem(TessFid.ID, Base.Enumerati.Lingua.NonSpecificata)

			If TessFid.Stato <> Base.Enumerati.TesseraFid_Stato.Valida Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.TesseraFidAssignPointsNonValida
		End Using

		' Verifica validità parametri in ingresso
		If Punti = 0 Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.ParamPuntiVuoto
		If IDPV = -1 Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.ParamPVVuoto
		If IDAccumulatoreFid = -1 Then Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.ParamAccumulatoreVuoto

		Using TessFidMovsDB As New TessFidMovs(_DBParams)
			Dim TessFidMov As New TessFidMovs.TessFidMov

			TessFidMov.SetDefault()
			TessFidMov.IDTessFid = TessFid.ID
			TessFidMov.IDAccumulatoreFid = IDAccumulatoreFid
			TessFidMov.CodTipo = Base.Enumerati.TessFidMov_Tipo.AssegnazionePuntiManuali
			TessFidMov.CodStato = Base.Enumerati.TessFidMov_Stato.NonSpecificato
			TessFidMov.CodContatoreSaldo = Base.Enumerati.TessFidMov_ContatoreSaldo.Totalizzatore
			' The same point of sale is recorded as both the executing and the destination one.
			TessFidMov.IDPVExec = IDPV
			TessFidMov.IDPVDest = IDPV
			TessFidMov.Data = Now
			TessFidMov.IDScontrino = -1
			TessFidMov.NumRigaScontrino = -1
			TessFidMov.IDArtPremio = -1
			TessFidMov.Valore = Punti
			' A null note is stored as an empty string.
			TessFidMov.Nota = If(String.IsNullOrEmpty(Nota), String.Empty, Nota)

			TessFidMovsDB.AddItem(TessFidMov)

			Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Tracer, String.Format("Assegnazione punti manuali IDPV = '{0}' IDTessFid: '{1}' IDAccumulatoreFid: '{2}' Punti: '{3}'",
																																						 IDPV,
																																						 TessFid.ID,
																																						 IDAccumulatoreFid,
																																						 Punti), Nothing, Nothing)
		End Using

		Return Base.Enumerati.TessereFid_AssignManualPointsCheckResult.Valida

	End Function

	''' <summary>
	''' Two pass phrases are in play. The card reader uses the one given at construction, while the
	''' balance reader uses the PassPhrase argument. An IDPV of -1 means no point-of-sale filter on
	''' cards or balances.
	''' </summary>
	Public Function GetDatasetTessereFid(ByVal IDPV As Integer, ByVal PassPhrase As String) As DataSet
		Dim rDS As New DataSet

		Using RaccolteFidDB As New RaccolteFid(_DBParams), CircuitiFidDB As New CircuitiTessFid(_DBParams), ClientiFidDB As New ClientiFid(_DBParams),
														TessereFidDB As New TessereFid(_DBParams, _strPassPhrase), AccumulatoriFidDB As New AccumulatoriFid(_DBParams),
														AccumulatoreFidSaldiDB As New AccumulatoreFidSaldi(_DBParams, PassPhrase), CategorieFidDB As New CategorieTessFid(_DBParams),
														TessFidMovsDB As New TessFidMovs(_DBParams)
			Dim RaccolteFid_DT As DataTable
			Dim AccumulatoriFid_DT As DataTable
			Dim CategorieFid_DT As DataTable
			Dim CircuitiFid_DT As DataTable
			Dim ClientiFid_DT As DataTable
			Dim TessereFid_DT As DataTable
			Dim Criteria As String
			Dim Sort As String
			Dim AccumulatoreFidSaldi_DT As DataTable

			' Recupero dati delle raccolte con i relativi accumulatori
			RaccolteFid_DT = RaccolteFidDB.ItemList(Nothing, Nothing, Nothing, Nothing, "RaccoltaFidelity")

			' Recupero dati degli accumulatori con le regole di accumulo associate e, loadati i dati, chiude la connessione
			AccumulatoriFid_DT = AccumulatoriFidDB.ItemList(Nothing, Nothing, Nothing, Nothing, "AccumulatoreFidelity")

			' Recupero dati delle categorie tessere e, loadati i dati, chiude la connessione
			CategorieFid_DT = CategorieFidDB.ItemList(Nothing, Nothing, Nothing, Nothing, "CategoriaTessereFidelity")


			' Recupero dati dei circuiti delle tessere fidelity e, loadati i dati, chiude la connessione
			CircuitiFid_DT = CircuitiFidDB.ItemList(Nothing, Nothing, Nothing, Nothing, "CircuitoTessereFidelity")

			' Recupero dati dei clienti fedeltà e, loadati i dati, chiude la connessione
			ClientiFid_DT = ClientiFidDB.ItemList(Nothing, Nothing, Nothing, Nothing, "ClienteFidelity")

			' Recupero dei dati delle tessere fidelity richieste con la frazione conseguita in ogni accumulatore associato agli accumulatori, e, loadati i dati, chiude la connessione
			Criteria = If(IDPV <> -1, String.Format("{0} = {1}", "IDPV", IDPV), Nothing)
			Sort = String.Format("{0}, {1}", "IDClienteFidEncoded", "Codice")
			' Cards are ordered by the encoded customer ID and then by card code. When IDPV is 12,
			' the criteria is "IDPV = 12".
			TessereFid_DT = TessereFidDB.ItemList(Nothing, Criteria, Sort, Base.Enumerati.Lingua.NonSpecificata, "TesseraFidelity")

			' Recupero del Saldo accumulatori - viene estratto solo l'ultimo saldo per ogni accumulatore attendibile 
			' e con contatore saldo del tipo SaldoCasse
			Criteria = String.Format("{0}", If(IDPV <> -1, String.Format("{0} = {1} AND ", "IDPVTessFid", IDPV), String.Empty)) &
								 String.Format("'{0:yyyyMMdd}' BETWEEN {1} AND {2} AND ", Now.Date, "DataInizioRaccoltaFid", "DataFineRitiroPremiRaccoltaFid") &
								 String.Format("{0} = 1 AND {1} = 1", "FLSaldoCasse", "FLAttendibile")
			' Rows are ordered by cash-register priority and then by the newest collection start
			' date.
			Sort = String.Format("{0}, {1} DESC", "PrioritaCasseRaccoltaFid", "DataInizioRaccoltaFid")
			AccumulatoreFidSaldi_DT = AccumulatoreFidSaldiDB.ItemList(Nothing, Criteria, Sort, "AccumulatoreFidelity_Saldo")
			' An empty balance table is only logged. The DataSet is still built and returned.
			If AccumulatoreFidSaldi_DT.Rows.Count = 0 Then
				Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.Tracer, "GetDatasetTessereFid - Nessun Saldo Tessera Fidelity Attendibile.", Nothing, Nothing)
			End If

			' The names given to each ItemList call must match the names used below. Relations
			' look the tables and columns up by those names.
			rDS.Tables.Add(RaccolteFid_DT)
			rDS.Tables.Add(CircuitiFid_DT)
			rDS.Tables.Add(CategorieFid_DT)
			rDS.Tables.Add(ClientiFid_DT)
			rDS.Tables.Add(TessereFid_DT)
			rDS.Tables.Add(AccumulatoriFid_DT)
			rDS.Tables.Add(AccumulatoreFidSaldi_DT)
			rDS.Relations.Add("RaccolteFid_AccumulatoriFid", rDS.Tables("RaccoltaFidelity").Columns("IDRaccoltaFid"), rDS.Tables("AccumulatoreFidelity").Columns("IDRaccoltaFid"))
			rDS.Relations.Add("TessereFid_SaldoAccumulatoreFid", rDS.Tables("TesseraFidelity").Columns("IDTessFid"), rDS.Tables("AccumulatoreFidelity_Saldo").Columns("IDTessFid"))

			Return rDS

		End Using

	End Function

	Public Function GetInfoClientiFidExportExcel(ByVal IDUtente As Integer, ByVal Filter As String) As DataTable
		Dim rValue As DataTable
		Dim DB As New MSSqlServer
		' The query runs on a connection opened here and closed by the Using block.
		Using DBConn As SqlConnection = DB.OpenDBConn(_DBParams, 400, 120)
			Dim Fields As String()
			Dim SQL As String

			' Null codes and descriptions become empty strings, and null dates become 19000101.
			' With no user, state descriptions are looked up with language 0. Otherwise the user's
			' CodLingua is used.
			Fields = New String() {String.Format("ISNULL({0}.{1}, '') AS Codice", "viewTesseraFidelity", "Codice"),
														 String.Format("ISNULL({0}, '19000101') AS DataEmissione", "DataEmissione"),
														 String.Format("ISNULL({0}, '19000101') AS DataScadenza", "DataScadenza"),
														 String.Format("ISNULL({0}, '') AS DescrCatTessFid", "DescrCatTessFid"),
														 String.Format("ISNULL({0}, '') AS DescrCircuitoTessFid", "DescrCircuitoTessFid"),
														 If(IDUtente = -1,
																String.Format("dbo.ufnGetLocDescrInfoComune(0, 22, {0}, 0) AS {1}", "CodStato", "DescrStatoTessFid"),
																String.Format("dbo.ufnGetLocDescrInfoComune(Utente.CodLingua, 22, {0}) AS {1}", "CodStato", "DescrStatoTessFid")),
														 String.Format("{0}.*", "viewClienteFidelity")}

			' Cards are joined by decrypting their IDClienteFid with the pass phrase. Single
			' quotes in the phrase are doubled so it stays inside the SQL string literal. The join
			' is a LEFT JOIN, so customers without a card still appear with empty card columns.
			SQL = String.Format("SELECT {0} FROM {1} ", String.Join(",", Fields), "viewClienteFidelity") &
						String.Format(" LEFT JOIN {0} ON CAST(DECRYPTBYPASSPHRASE('{1}', {2}.{3}) AS VARCHAR(MAX)) = {4}.{5}",
													 "viewTesseraFidelity", If(_strPassPhrase, String.Empty).Replace("'", "''"), "viewTesseraFidelity", "IDClienteFid", "viewClienteFidelity", "IDClienteFid") &
						If(IDUtente = -1, String.Empty, String.Format(" INNER JOIN Utente On Utente.IDUtente = {0}", IDUtente))
			' Filter is appended as the WHERE clause exactly as given.
			If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
			rValue = DB.GetDataTable(SQL, DBConn, Nothing, 360, Nothing)

		End Using

		DB = Nothing

		Return rValue
	End Function

	''' <summary>
	''' Any exception, such as a non-numeric points or customer code, stops the loop at that row and
	''' returns GenericError. The error is logged, but nothing is raised to the caller.
	''' </summary>
	Public Function ImportInfoTessereFid(ByVal ExcelFullFileName As String) As ImportExcelExecCodes

		Try
			Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Inizio importazione file Excel '{0}'", ExcelFullFileName), Nothing, Nothing)

			' Verifica parametri richiesti
			If String.IsNullOrEmpty(ExcelFullFileName) Then Return ImportExcelExecCodes.ParamExcelFullFileNameEmpty
			If Not IO.File.Exists(ExcelFullFileName) Then Return ImportExcelExecCodes.FileNotFound

			' Istanziazione oggetto gestione file Excel
			Dim ExcelFiles As New ExcelFiles(ExcelFullFileName, False)

			' Verifica presenza nella cartella di lavoro di tutti i fogli richiesti
			If Not ExcelFiles.SheetExist("Tessere$") Then Return ImportExcelExecCodes.ExcelIncorrectFormat

			' Caricamento contenuto foglio richiesto
			Dim Excel_DT As DataTable = ExcelFiles.LoadExcelFileContent("Tessere$")

			' Importazione tessere e clienti
			Using PuntiVenditaDB As New PuntiVendita(_DBParams), TessereFidDB As New TessereFid(_DBParams, _strPassPhrase),
							CategorieFidDB As New CategorieTessFid(_DBParams), CircuitiFidDB As New CircuitiTessFid(_DBParams),
							ClientiFidDB As New ClientiFid(_DBParams), AccumulatoriFidDB As New AccumulatoriFid(_DBParams)
				Dim Excel_Row As DataRow
				Dim TessFid As TessereFid.TesseraFid
				Dim ClienteFid As ClientiFid.ClienteFid
				' This point-of-sale ID is used for points on cards whose own IDPV is -1.
				Dim IDPVSede As Integer = PuntiVenditaDB.GetItemID
				Dim IDAccFid As Integer
				Dim NumPuntiAccFid As Integer
				Dim StrValue As String

				TessFid = New TessereFid.TesseraFid
				ClienteFid = New ClientiFid.ClienteFid

				' The loop starts at index 1, so the first sheet row is never imported.
				For I As Integer = 1 To Excel_DT.Rows.Count - 1
					Excel_Row = Excel_DT.Rows(I)

					' The same card variable is reused for every row. It is reset first, and then
					' replaced by the stored record when the code already exists.
					TessFid.SetDefault()

					TessFid.Codice = Excel_Row("F1").ToString.Trim
					TessFid.ID = TessereFidDB.GetItemID(TessFid.Codice)
					If TessFid.ID <> -1 Then TessFid = TessereFidDB.GetItem(TessFid.ID, Base.Enumerati.Lingua.NonSpecificata)

					StrValue = Excel_Row("F2").ToString.Trim
					' An empty point-of-sale code leaves IDPV at -1.
					TessFid.IDPV = If(String.IsNullOrEmpty(StrValue), -1, PuntiVenditaDB.GetItemID(StrValue))

					TessFid.IDCategoriaTessFid = CategorieFidDB.GetItemID(Excel_Row("F3").ToString.Trim)
					TessFid.IDCircuitoTessFid = CircuitiFidDB.GetItemID(Excel_Row("F4").ToString.Trim)

					' A row whose category or circuit code is unknown is skipped entirely, with no
					' card, points or customer written.
					If TessFid.IDCategoriaTessFid = -1 Then
						Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Tessera {0} scartata - codice categoria non in archivio.", TessFid.Codice), Nothing, Nothing)
						Continue For
					End If

					If TessFid.IDCircuitoTessFid = -1 Then
						Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Tessera {0} scartata - codice circuito non in archivio.", TessFid.Codice), Nothing, Nothing)
						Continue For
					End If

					If TessFid.ID = -1 Then
						TessereFidDB.AddItem(TessFid)
					Else
						TessereFidDB.UpdItem(TessFid)
					End If


					' An empty F5 means 0 points, so no points are assigned.
					StrValue = Excel_Row("F5").ToString.Trim
					NumPuntiAccFid = If(String.IsNullOrEmpty(StrValue), 0, Integer.Parse(StrValue))

					If NumPuntiAccFid > 0 Then
						IDAccFid = AccumulatoriFidDB.GetItemID(Excel_Row("F6").ToString.Trim, -1, False)

						If IDAccFid = -1 Then
							Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Tessera {0} assegnazione punti non eseguita - codice accumulatore non in archivio.", TessFid.Codice), Nothing, Nothing)
						Else
							' Points are assigned only after the card is saved, because
							' AssignManualPoints looks the card up by code. That method's result
							' is ignored here, so a card that is not in the valid state simply
							' gets no points.
							AssignManualPoints(TessFid.Codice, IDAccFid, If(TessFid.IDPV = -1, IDPVSede, TessFid.IDPV), NumPuntiAccFid, String.Empty)
						End If

					End If

					ClienteFid.SetDefault()

					StrValue = Excel_Row("F7").ToString.Trim
					' An empty customer code becomes -1, and the customer is then treated as new.
					ClienteFid.Codice = If(String.IsNullOrEmpty(StrValue), -1, Integer.Parse(StrValue))

					ClienteFid.Nome = Excel_Row("F8").ToString.Trim
					ClienteFid.Cognome = Excel_Row("F9").ToString.Trim

					' A row with neither a first name nor a surname keeps its card, but gets no
					' customer and no card link.
					If String.IsNullOrEmpty(ClienteFid.Nome) AndAlso String.IsNullOrEmpty(ClienteFid.Cognome) Then Continue For

					If ClienteFid.Codice <> -1 Then
						ClienteFid.ID = ClientiFidDB.GetItemID(ClienteFid.Codice)

						' An existing customer is loaded and then has its fields overwritten by
						' the sheet values below.
						If ClienteFid.ID <> -1 Then ClienteFid = ClientiFidDB.GetItem(ClienteFid.ID)

					End If

					ClienteFid.Indirizzo = Excel_Row("F10").ToString.Trim
					ClienteFid.Citta = Excel_Row("F11").ToString.Trim
					ClienteFid.Prov = Excel_Row("F12").ToString.Trim
					ClienteFid.CAP = Excel_Row("F13").ToString.Trim
					' The birth date must be exactly dd/MM/yyyy. Any other text stores 1/1/1900.
					If Not Date.TryParseExact(Excel_Row("F14").ToString.Trim, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ClienteFid.DataNascita) Then
						ClienteFid.DataNascita = #1/1/1900#
					End If
					StrValue = Excel_Row("F15").ToString.Trim
					' An empty F15 gives Uomo. A non-numeric value throws and ends the import.
					ClienteFid.CodSesso = If(Not String.IsNullOrEmpty(StrValue), Short.Parse(StrValue), Base.Enumerati.ClienteFid_Sesso.Uomo)
					ClienteFid.Telefono1 = Excel_Row("F16").ToString.Trim
					ClienteFid.Telefono2 = Excel_Row("F17").ToString.Trim
					ClienteFid.TelMobile = Excel_Row("F18").ToString.Trim
					ClienteFid.IndirizzoEMail = Excel_Row("F19").ToString.Trim


					If ClienteFid.ID = -1 Then
						ClientiFidDB.AddItem(ClienteFid)
					Else
						ClientiFidDB.UpdItem(ClienteFid)
					End If

					' The card is saved a second time so it carries the customer's ID.
					TessFid.IDClienteFid = ClienteFid.ID
					TessereFidDB.UpdItem(TessFid)
				Next
			End Using

			Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Fine importazione file Excel '{0}'", ExcelFullFileName), Nothing, Nothing)

			Return ImportExcelExecCodes.OK

		Catch ex As Exception
			Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Tracer, String.Format("Si sono verificati errori durente la lettura del file '{0}'.", ExcelFullFileName), Nothing, Nothing)
			Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Debugger, Nothing, ex, Nothing)
			Return ImportExcelExecCodes.GenericError

		End Try

	End Function

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal PassPhrase As String)
		_DBParams = DBParams
		_strPassPhrase = PassPhrase
	End Sub

End Class
