Imports MiniExcelLibs
Imports AssignResult = Sydadex.Base.Enumerati.TessereFid_AssignManualPointsCheckResult

Public Class LogicaTests

	''' <summary>
	''' Each test gets its own Logica, built with the shared pass phrase.
	''' </summary>
	Private ReadOnly _Logica As New Logica(Params, PassPhrase)

	<Fact>
	Public Sub AssignManualPoints_WritesAMovementOfThePoints()
		Dim Card = NewCard()
		Dim Acc = NewAccumulator(Today)
		Dim IDPV = NewPV()

		Assert.Equal(AssignResult.Valida, _Logica.AssignManualPoints(Card.Codice, Acc.ID, IDPV, 25, "Bonus"))

		' The movement is found by card, accumulator, executing point of sale and
		' manual-assignment type, and the values sum to exactly the 25 points assigned.
		Assert.Equal(25D, CDec(Exec("SELECT SUM(Valore) FROM TesseraFidelity_Movimenti WHERE IDTessFid = @p0 AND IDAccumulatoreFid = @p1 AND IDPVExec = @p2 AND CodTipo = @p3", Card.ID, Acc.ID, IDPV, CShort(TessFidMov_Tipo.AssegnazionePuntiManuali))))
	End Sub

	<Fact>
	Public Sub AssignManualPoints_RefusesWhatItCannotAssign()
		Dim Card = NewCard()
		Dim Replaced = NewCard(Stato:=TesseraFid_Stato.NonValida)

		' Each call fails one check. The count below shows that no refused call wrote a movement.
		Assert.Equal(AssignResult.ParamCodiceTesseraVuoto, _Logica.AssignManualPoints("", 1, 1, 10, Nothing))
		Assert.Equal(AssignResult.TesseraFidAssignPointsNonTrovata, _Logica.AssignManualPoints("NONE" & NewNumber(), 1, 1, 10, Nothing))
		Assert.Equal(AssignResult.TesseraFidAssignPointsNonValida, _Logica.AssignManualPoints(Replaced.Codice, 1, 1, 10, Nothing))
		Assert.Equal(AssignResult.ParamPuntiVuoto, _Logica.AssignManualPoints(Card.Codice, 1, 1, 0, Nothing))
		Assert.Equal(AssignResult.ParamPVVuoto, _Logica.AssignManualPoints(Card.Codice, 1, -1, 10, Nothing))
		Assert.Equal(AssignResult.ParamAccumulatoreVuoto, _Logica.AssignManualPoints(Card.Codice, -1, 1, 10, Nothing))
		Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM TesseraFidelity_Movimenti WHERE IDTessFid IN (@p0, @p1)", Card.ID, Replaced.ID)))
	End Sub

	<Fact>
	Public Sub GetDatasetTessereFid_GivesTheCardsWithTheirBalances()
		Dim IDPV = NewPV(), OtherPV = NewPV()
		Dim Card = NewCard(IDPV), OtherCard = NewCard(OtherPV)
		Dim Acc = NewAccumulator(Today.AddDays(-3))
		' This collection ran from 100 days ago for 30 days, so it ended 70 days ago.
		Dim Ended = NewAccumulator(Today.AddDays(-100))
		_Logica.AssignManualPoints(Card.Codice, Acc.ID, IDPV, 30, Nothing)
		_Logica.AssignManualPoints(Card.Codice, Acc.ID, IDPV, 12, Nothing)
		_Logica.AssignManualPoints(Card.Codice, Ended.ID, IDPV, 7, Nothing)
		_Logica.AssignManualPoints(OtherCard.Codice, Acc.ID, OtherPV, 5, Nothing)

		' Only cards of the point of sale IDPV are included, so OtherCard is left out.
		Dim DS As DataSet = _Logica.GetDatasetTessereFid(IDPV, PassPhrase)

		Assert.Equal({"RaccoltaFidelity", "CircuitoTessereFidelity", "CategoriaTessereFidelity", "ClienteFidelity", "TesseraFidelity", "AccumulatoreFidelity", "AccumulatoreFidelity_Saldo"},
					 DS.Tables.Cast(Of DataTable).Select(Function(T) T.TableName))
		Assert.Equal({"RaccolteFid_AccumulatoriFid", "TessereFid_SaldoAccumulatoreFid"}, DS.Relations.Cast(Of DataRelation).Select(Function(R) R.RelationName))
		Dim CardRow As DataRow = Assert.Single(DS.Tables("TesseraFidelity").Rows.Cast(Of DataRow))
		Assert.Equal({"IDTessFid", "Codice"}, CardRow.Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).Take(2))
		' The card has one balance row, for Acc, holding 30 + 12 = 42. The 7 points on the ended
		' collection give no row.
		Dim Saldo As DataRow = Assert.Single(CardRow.GetChildRows("TessereFid_SaldoAccumulatoreFid"))
		Assert.Equal(Acc.ID, CInt(Saldo("IDAccumulatoreFid")))
		Assert.Equal(42D, CDec(Saldo("Saldo")))
		' The card has no customer, so the encoded customer ID is -1.
		Assert.Equal(-1, CInt(Saldo("IDClienteFidEncoded")))

		' -1 for the point of sale includes every card, so OtherCard and its balance on Acc appear
		' too.
		Dim All As DataSet = _Logica.GetDatasetTessereFid(-1, PassPhrase)
		Assert.Equal(2, All.Tables("TesseraFidelity").Select(String.Format("IDTessFid IN ({0}, {1})", Card.ID, OtherCard.ID)).Length)
		Assert.Single(All.Tables("AccumulatoreFidelity_Saldo").Select("IDTessFid = " & OtherCard.ID))
	End Sub

	<Fact>
	Public Sub GetDatasetTessereFid_LogsAWarningWithNoReliableBalance()
		Dim Log As New IO.StringWriter
		Dim Listener As New TextWriterTraceListener(Log)
		' The listener captures Trace output. It is removed in Finally so later tests do not write
		' to it.
		Trace.Listeners.Add(Listener)
		Try
			' A new point of sale has no cards, so the balance table comes back empty.
			Dim DS As DataSet = _Logica.GetDatasetTessereFid(NewPV(), PassPhrase)
			Assert.Equal(0, DS.Tables("AccumulatoreFidelity_Saldo").Rows.Count)
		Finally
			Trace.Listeners.Remove(Listener)
		End Try
		Assert.Contains("Nessun Saldo Tessera Fidelity Attendibile", Log.ToString)
	End Sub

	<Fact>
	Public Sub GetInfoClientiFidExportExcel_DescribesTheCardStateInTheUsersLanguage()
		Dim Customer = NewCustomer()
		Dim Card = NewCard(IDClienteFid:=Customer.ID)
		Dim IDUtente As Integer = NewNumber()
		' The user is created with language code 7. The description row added for that language is
		' what the export shows as the card state, and ON CONFLICT DO NOTHING keeps reruns from
		' failing.
		Exec("INSERT INTO Utente (IDUtente, CodLingua) VALUES (@p0, 7)", IDUtente)
		Exec("INSERT INTO InfoComuneDescrizione (CodLingua, IDInfoComune, Codice, Descrizione) VALUES (7, 22, 1, 'Active') ON CONFLICT DO NOTHING")
		' The filter is an SQL clause on the view, matching the customer's numeric code.
		Dim Filter As String = "viewClienteFidelity.Codice = " & Customer.Codice

		Dim Row As DataRow = Assert.Single(_Logica.GetInfoClientiFidExportExcel(IDUtente, Filter).Rows.Cast(Of DataRow))
		Assert.Equal({"Codice", "DataEmissione", "DataScadenza", "DescrCatTessFid", "DescrCircuitoTessFid", "DescrStatoTessFid", "IDClienteFid", "Codice1", "Nome", "Cognome"},
					 Row.Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).Take(10))
		Assert.Equal("Active", CStr(Row("DescrStatoTessFid")))
		Assert.Equal(Card.Codice, CStr(Row("Codice")))
		Assert.Equal("Rossi", CStr(Row("Cognome")))

		Row = Assert.Single(_Logica.GetInfoClientiFidExportExcel(-1, Filter).Rows.Cast(Of DataRow))
		' User -1 has no language row, so the state is described as Attiva.
		Assert.Equal("Attiva", CStr(Row("DescrStatoTessFid")))
		Assert.Equal(0, _Logica.GetInfoClientiFidExportExcel(-1, "viewClienteFidelity.Codice = -5").Rows.Count)
	End Sub

	''' <summary>
	''' Each row is padded with empty strings to 19 cells keyed F1 to F19. MiniExcel writes those
	''' keys as a header row, and the file goes into the temp folder under a unique name.
	''' </summary>
	Private Shared Function Sheet(Name As String, ParamArray Rows()() As String) As String
		Dim File As String = IO.Path.Combine(IO.Path.GetTempPath(), "tessere" & NewNumber() & ".xlsx")
		Dim Values = Rows.Select(Function(R) Enumerable.Range(0, 19).ToDictionary(Function(I) "F" & (I + 1), Function(I) CObj(If(I < R.Length, R(I), ""))))
		MiniExcel.SaveAs(File, Values.ToList(), sheetName:=Name)
		Return File
	End Function

	<Fact>
	Public Sub ImportInfoTessereFid_RefusesAMissingOrWrongFile()
		Assert.Equal(Logica.ImportExcelExecCodes.ParamExcelFullFileNameEmpty, _Logica.ImportInfoTessereFid(""))
		Assert.Equal(Logica.ImportExcelExecCodes.FileNotFound, _Logica.ImportInfoTessereFid("/nonexistent/tessere.xlsx"))
		' A sheet named Clienti, instead of Tessere, is refused.
		Assert.Equal(Logica.ImportExcelExecCodes.ExcelIncorrectFormat, _Logica.ImportInfoTessereFid(Sheet("Clienti", {"X"})))
	End Sub

	<Fact>
	Public Sub ImportInfoTessereFid_ImportsCardsCustomersAndPoints()
		Dim N As Integer = NewNumber()
		Dim Cat As String = "CAT" & N, Circ As String = "CIR" & N
		NewCategory(Cat)
		NewCircuit(Circ)
		Dim PVCode As String = CStr(Exec("SELECT Codice FROM PuntoVendita WHERE IDPV = @p0", NewPV()))
		' Sede is the point of sale flagged FLSede, expected for movements from a row with no
		' point-of-sale code.
		Dim Sede As Integer = CInt(Exec("SELECT IDPV FROM PuntoVendita WHERE FLSede = 1"))
		Dim Acc = NewAccumulator(Today)
		Dim Existing = NewCard()
		Dim Customer = NewCustomer()
		Dim NewCode As String = "N" & N, NoPVCode As String = "S" & N

		' The rows cover five cases: a new card with a new customer and 10 points on Acc; the
		' existing card linked to Customer with an unknown accumulator; a row with no point of
		' sale; and two rows whose category or circuit is unknown.
		Dim Result = _Logica.ImportInfoTessereFid(Sheet("Tessere",
			{"F1"},
			{NewCode, PVCode, Cat, Circ, "10", Acc.Codice, "", "Anna", "Bianchi", "Via Roma 1", "Pisa", "PI", "56100", "31/12/1980", "2", "050123", "", "333123", "anna@example.com"},
			{Existing.Codice, PVCode, Cat, Circ, "5", "NOACC" & N, CStr(Customer.Codice), "Mario", "Verdi", "Via Po 2", "Roma", "RM", "00100", "1/1/80"},
			{NoPVCode, "", Cat, Circ, "7", Acc.Codice},
			{"X" & N, PVCode, "NOCAT" & N, Circ},
			{"Y" & N, PVCode, Cat, "NOCIRC" & N}))

		' The result is OK even though two rows were not imported.
		Assert.Equal(Logica.ImportExcelExecCodes.OK, Result)
		Using Cards As New TessereFid(Params, PassPhrase), Customers As New ClientiFid(Params)
			Dim Card = Cards.GetItem(Cards.GetItemID(NewCode))
			Assert.Equal(Cat, Card.CodCategoria)
			Assert.Equal(PVCode, Card.CodPV)
			Dim Anna = Customers.GetItem(Card.IDClienteFid)
			Assert.Equal("Bianchi", Anna.Cognome)
			Assert.Equal(#12/31/1980#, Anna.DataNascita)
			' The customer created by the import is given a positive code.
			Assert.True(Anna.Codice > 0)

			Card = Cards.GetItem(Existing.ID)
			Assert.Equal(Circ, Card.CodCircuito)
			Assert.Equal(Customer.ID, Card.IDClienteFid)
			Dim Verdi = Customers.GetItem(Customer.ID)
			Assert.Equal("Roma", Verdi.Citta)
			' The short date 1/1/80 is not taken, so the birth date is 1 January 1900.
			Assert.Equal(#1/1/1900#, Verdi.DataNascita)

			Assert.Equal(-1, Cards.GetItemID("X" & N))
			Assert.Equal(-1, Cards.GetItemID("Y" & N))
		End Using
		Assert.Equal(10D, CDec(Exec("SELECT SUM(m.Valore) FROM TesseraFidelity_Movimenti m JOIN TesseraFidelity t ON t.IDTessFid = m.IDTessFid WHERE t.Codice = @p0", NewCode)))
		' The unknown accumulator code means the existing card gets no movement.
		Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM TesseraFidelity_Movimenti WHERE IDTessFid = @p0", Existing.ID)))
		' The row without a point-of-sale code writes its movement with Sede as the executing
		' point of sale.
		Assert.Equal(Sede, CInt(Exec("SELECT m.IDPVExec FROM TesseraFidelity_Movimenti m JOIN TesseraFidelity t ON t.IDTessFid = m.IDTessFid WHERE t.Codice = @p0", NoPVCode)))
	End Sub

End Class
