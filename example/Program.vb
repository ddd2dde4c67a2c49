' Generates a few cards at the head office, assigns points to one of them and prints its balance.
' Usage: dotnet run --project example -- SERVER   (for example 127.0.0.1,1433)
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Fidelity

Module Program

	Sub Main(args As String())
		Dim DBParams As New MSSqlServer.DBParams With {.Server = If(args.Length > 0, args(0), "127.0.0.1,1433"), .Database = "fidelity", .User = "sa", .Password = "sa"}
		Dim PassPhrase As String = "Frase segreta"
		Dim IDPV As Integer, IDAccumulatore As Integer, Tessera As TessereFid.TesseraFid

		' Each of these four objects opens its own connection when created and closes it when the
		' Using block ends.
		Using PuntiVendita As New PuntiVendita(DBParams), Tessere As New TessereFid(DBParams, PassPhrase),
			  Raccolte As New RaccolteFid(DBParams), Accumulatori As New AccumulatoriFid(DBParams)
			' The head office is the point of sale with FLSede = 1; -1 comes back when there is
			' none.
			IDPV = PuntiVendita.GetItemID()
			' The value after the two -1 arguments is the seconds since midnight, rounded, times
			' ten: at 10:00:00 it is 36000 × 10 = 360000.
			Tessere.GeneraPacchettoTessere(IDPV, -1, -1, CInt(Now.TimeOfDay.TotalSeconds) * 10, 3, "200", Today, 2)
			' Asks for at most one ID, the highest IDTessFid of that point of sale, so indexing
			' with (0) throws when it has no card.
			Tessera = Tessere.GetItem(Tessere.GetItemIDs("IDPV = " & IDPV, "IDTessFid DESC", 1)(0))

			' the collection running today, with its accumulator of the balance at the tills
			Dim Raccolta As New RaccolteFid.RaccoltaFid
			Raccolta.ID = Raccolte.GetItemID(Today)
			If Raccolta.ID = -1 Then
				Raccolta.SetDefault()
				Raccolta.Codice = "ESEMPIO" & Today.Year
				Raccolta.Descrizione = "Raccolta " & Today.Year
				Raccolta.DataInizio = New Date(Today.Year, 1, 1)
				Raccolta.DataFine = New Date(Today.Year, 12, 31)
				' With DataFine on 31 December, prizes can be collected until 31 January of the
				' next year.
				Raccolta.DataFineRitiroPremi = Raccolta.DataFine.AddMonths(1)
				Raccolte.AddItem(Raccolta)
			End If
			IDAccumulatore = Accumulatori.GetItemIDSaldoCasse(Raccolta.ID)
			If IDAccumulatore = -1 Then
				Dim Accumulatore As New AccumulatoriFid.AccumulatoreFid
				Accumulatore.SetDefault()
				Accumulatore.IDRaccoltaFid = Raccolta.ID
				Accumulatore.Codice = "PUNTI" & Today.Year
				Accumulatore.Descrizione = "Punti " & Today.Year
				Accumulatore.SaldoCasse = True
				Accumulatori.AddItem(Accumulatore)
				IDAccumulatore = Accumulatore.ID
			End If
		End Using

		Dim Logica As New Logica(DBParams, PassPhrase)
		Console.WriteLine("Card {0}: {1}", Tessera.Codice, Logica.AssignManualPoints(Tessera.Codice, IDAccumulatore, IDPV, 150, "Benvenuto"))
		Dim DS As DataSet = Logica.GetDatasetTessereFid(IDPV, PassPhrase)
		' Rows.Find needs a primary key on the TesseraFidelity table and returns Nothing when the
		' card ID is not there.
		For Each Saldo As DataRow In DS.Tables("TesseraFidelity").Rows.Find(Tessera.ID).GetChildRows("TessereFid_SaldoAccumulatoreFid")
			Console.WriteLine("Balance on accumulator {0}: {1}", Saldo("IDAccumulatoreFid"), Saldo("Saldo"))
		Next
	End Sub

End Module
