Imports System.Data.SqlClient
Imports RaccoltaCheck = Sydadex.Fidelity.RaccolteFid.RaccolteFid_CheckItemResult

Public Class AnagraficheTests

	<Fact>
	Public Sub Accumulators_AreFoundCreatedUpdatedAndDeleted()
		' NewAccumulator creates a collection starting on the given date, running 30 days by
		' default, together with an accumulator flagged SaldoCasse. This accumulator is therefore
		' found both by its own code and by its collection's ID.
		Dim Acc = NewAccumulator(#1/1/2080#)
		Using DB As New AccumulatoriFid(Params)
			Assert.Equal(Acc.ID, DB.GetItemID(Acc.Codice))
			Assert.Equal(Acc.ID, DB.GetItemIDSaldoCasse(Acc.IDRaccoltaFid))
			Dim Code As String = "NEW" & NewNumber()
			' With the create flag False, an unknown code gives -1. With the flag True but
			' collection ID -1, nothing is created and the result is still -1.
			Assert.Equal(-1, DB.GetItemID(Code, Acc.IDRaccoltaFid, False))
			Assert.Equal(-1, DB.GetItemID(Code, -1, True))
			' A known collection and the create flag True make GetItemID insert the accumulator
			' and return its new ID. The new row gets a description built from the code and has
			' SaldoCasse False.
			Dim Created = DB.GetItem(DB.GetItemID(Code, Acc.IDRaccoltaFid, True))
			Assert.Equal("Accumulatore Fidelity " & Code, Created.Descrizione)
			Assert.Equal(Acc.IDRaccoltaFid, Created.IDRaccoltaFid)
			Assert.False(Created.SaldoCasse)

			Created.ValorePuntiRifat = 0.25D
			DB.UpdItem(Created)
			' ItemList takes a filter clause, and DataRow2Item maps the row back. This shows that
			' UpdItem stored the decimal and that the code survives the round trip.
			Dim Row As DataRow = DB.ItemList(Nothing, "IDAccumulatoreFid = " & Created.ID).Rows(0)
			Dim FromRow = AccumulatoriFid.DataRow2Item(Row)
			Assert.Equal(0.25D, FromRow.ValorePuntiRifat)
			Assert.Equal(Code, FromRow.Codice)

			DB.DelItem(Created)
			' GetItem returns an item with ID -1 for a deleted or unknown row instead of throwing.
			' GetItemIDSaldoCasse does the same for a collection that does not exist.
			Assert.Equal(-1, DB.GetItem(Created.ID).ID)
			Assert.Equal(-1, DB.GetItemIDSaldoCasse(-7))
		End Using
	End Sub

	<Fact>
	Public Sub Collections_AreFoundByDateAndCodeAndChecked()
		' Each run shifts the start by three days per unit of NewNumber modulo 20000. For example,
		' 4000123 gives 123 × 3 = 369 days, which is 5 January 2101.
		Dim Start As Date = #1/1/2100#.AddDays(NewNumber() Mod 20000 * 3)
		' Older covers Start to Start+60, and Newer covers Start+14 to Start+24, so Newer lies
		' wholly inside Older.
		Dim Older = NewAccumulator(Start, 60), Newer = NewAccumulator(Start.AddDays(14), 10)
		Using DB As New RaccolteFid(Params)
			' Day 19 at 15:00 lies in both collections, and the one expected is Newer. The time of
			' day does not keep the date from matching.
			Assert.Equal(Newer.IDRaccoltaFid, DB.GetItemID(Start.AddDays(19).AddHours(15)))
			' Day 50 is past Newer's end on day 24 but still inside Older.
			Assert.Equal(Older.IDRaccoltaFid, DB.GetItemID(Start.AddDays(50)))
			Assert.Equal(-1, DB.GetItemID(#1/1/2070#))

			Dim Code As String = "RC" & NewNumber()
			Assert.Equal(-1, DB.GetItemID(Code, False))
			' An empty code with the create flag True still gives -1, so no collection is ever
			' created without a code.
			Assert.Equal(-1, DB.GetItemID("", True))
			Dim Raccolta = DB.GetItem(DB.GetItemID(Code, True))
			Assert.Equal("Raccolta Fidelity " & Code, Raccolta.Descrizione)

			Raccolta.Nota = "nota"
			Raccolta.PrioritaCasse = 3
			DB.UpdItem(Raccolta)
			Assert.Equal(3, DB.GetItem(Raccolta.ID).PrioritaCasse)
			' The second argument True makes the code required. The stored collection passes the
			' uniqueness check against itself.
			Assert.Equal(RaccoltaCheck.OK, DB.CheckItem(Raccolta, True))
			Dim Other = Raccolta
			' With ID -1 the item counts as a new one, so its code clashes with the stored
			' collection's code.
			Other.ID = -1
			Assert.Equal(RaccoltaCheck.CodiceNonUnivoco, DB.CheckItem(Other, True))
			Other.Codice = ""
			Assert.Equal(RaccoltaCheck.CodiceObbligatorio, DB.CheckItem(Other, True))
			Other.Descrizione = ""
			' With the code no longer required, an empty code passes and the missing description
			' is reported.
			Assert.Equal(RaccoltaCheck.DescrizioneObbligatoria, DB.CheckItem(Other, False))
			' with no code required, more than one collection is saved with none
			Other.Descrizione = "senza codice"
			' Looping twice shows the check still passes after one collection without a code is
			' already stored. AddItem sets Other.ID, which is then read back.
			For I As Integer = 1 To 2
				Assert.Equal(RaccoltaCheck.OK, DB.CheckItem(Other, False))
				DB.AddItem(Other)
				Assert.Equal("", DB.GetItem(Other.ID).Codice)
			Next

			' Stale is read before UpdItem changes the stored row. Deleting with that earlier copy
			' raises SqlException, while the current item deletes normally.
			Dim Stale = DB.GetItem(Raccolta.ID)
			DB.UpdItem(Raccolta)
			Assert.Throws(Of SqlException)(Sub() DB.DelItem(Stale))
			DB.DelItem(Raccolta)
			Assert.Equal(-1, DB.GetItem(Raccolta.ID).ID)
		End Using
	End Sub

	<Fact>
	Public Sub CategoriesAndCircuits_AreFound()
		Dim Code As String = "K" & NewNumber()
		' The same code goes into two separate tables, so each lookup must find only its own row.
		Dim IDCat = NewCategory(Code), IDCirc = NewCircuit(Code)
		Using Cats As New CategorieTessFid(Params), Circuits As New CircuitiTessFid(Params)
			Assert.Equal(IDCat, Cats.GetItemID(Code))
			Assert.Equal(-1, Cats.GetItemID("NONE" & NewNumber()))
			' Assert.Single also checks that the filter on the ID matches exactly one row.
			Assert.Equal(Code, CStr(Assert.Single(Cats.ItemList(Nothing, "IDCategoriaTessFid = " & IDCat).Rows.Cast(Of DataRow))("Codice")))
			Dim Circuit = Circuits.GetItem(IDCirc)
			Assert.Equal(Code, Circuit.Codice)
			' Reading a circuit fills its TimeStamp.
			Assert.NotNull(Circuit.TimeStamp)
			Assert.Equal(-1, Circuits.GetItem(-5).ID)
		End Using
	End Sub

	<Fact>
	Public Sub Consents_AreAddedAndUpdated()
		Dim Customer = NewCustomer()
		Using DB As New ClienteFidConsensi(Params)
			' Consents are looked up by customer ID and consent ID, here 3, and none exists before
			' AddItem.
			Assert.Equal(-1, DB.GetItem(Customer.ID, 3).ID)
			Dim Consent As New ClienteFidConsensi.ClienteFidConsenso
			Consent.SetDefault()
			Consent.IDClienteFid = Customer.ID
			Consent.IDConsensoFid = 3
			Consent.Consenso = True
			Consent.Data = #4/5/2026#
			' AddItem writes the new ID back into Consent, which the next assertion compares with
			' the stored row.
			DB.AddItem(Consent)

			Dim Stored = DB.GetItem(Customer.ID, 3)
			Assert.Equal(Consent.ID, Stored.ID)
			Assert.True(Stored.Consenso)
			Stored.Consenso = False
			DB.UpdItem(Stored)
			Assert.False(DB.GetItem(Customer.ID, 3).Consenso)
			' Consent still holds the values from before Stored was updated, so updating with it
			' raises SqlException.
			Assert.Throws(Of SqlException)(Sub() DB.UpdItem(Consent))
		End Using
	End Sub

	<Fact>
	Public Sub PrizeReservations_AreListedNewestCollectionFirst()
		Dim Card = NewCard()
		Dim Old = NewAccumulator(#1/1/2050#), Recent = NewAccumulator(#1/1/2051#)
		Dim Other As AccumulatoriFid.AccumulatoreFid
		Using DB As New AccumulatoriFid(Params)
			' A second accumulator in Recent's collection is created through the create flag, so
			' its SaldoCasse is False, unlike Old and Recent.
			Other = DB.GetItem(DB.GetItemID("P" & NewNumber(), Recent.IDRaccoltaFid, True))
		End Using
		Dim Art As Integer = CInt(Exec("INSERT INTO ArticoloPremioFidelity (Codice, Descrizione) VALUES (@p0, 'Premio') RETURNING IDArtPremio", "ART" & NewNumber()))
		For Each Acc In {Old, Recent, Other}
			' One reservation is inserted directly per accumulator, each with quantity 1 and value
			' 100.
			Exec("INSERT INTO PrenotazioneArtFidelity (IDTessFid, IDAccumulatoreFid, IDArtPremio, Qta, Valore) VALUES (@p0, @p1, @p2, 1, 100)", Card.ID, Acc.ID, Art)
		Next

		Using DB As New PrenotazioniPremioFid(Params)
			Dim All = DB.GetItems(Card.ID)
			' The two reservations in the 2051 collection come before the one in the 2050
			' collection.
			Assert.Equal({Recent.IDRaccoltaFid, Recent.IDRaccoltaFid, Old.IDRaccoltaFid}, All.Select(Function(P) P.IDRaccoltaFid))
			Assert.Equal(Card.Codice, All(0).TessFidCod)
			' NewAccumulator sets the prize-collection end to the start plus Days + 10. That gives
			' 1 January 2051 + 40 days = 10 February 2051, the same date as 11 January + 30.
			Assert.Equal(#1/11/2051#.AddDays(30), All(0).RaccoltaFidDataFineRitiroPremi)
			Assert.Equal(Old.ID, Assert.Single(DB.GetItems(Card.ID, Old.ID)).IDAccumulatoreFid)
			' True keeps only the reservations on the SaldoCasse accumulators, Recent and Old,
			' still ordered newest collection first. False keeps only Other.
			Assert.Equal({Recent.ID, Old.ID}, DB.GetItems(Card.ID, True).Select(Function(P) P.IDAccumulatoreFid))
			Assert.Equal(Other.ID, Assert.Single(DB.GetItems(Card.ID, False)).IDAccumulatoreFid)
		End Using
	End Sub

	<Fact>
	Public Sub CardMovements_AreAddedFoundUpdatedAndExported()
		Dim Card = NewCard()
		' movement IDs past the 32-bit range
		Exec("SELECT setval('tesserafidelity_movimenti_idtessfidmov_seq', GREATEST(last_value, 3000000000)) FROM tesserafidelity_movimenti_idtessfidmov_seq")
		Using DB As New TessFidMovs(Params)
			Dim Mov As New TessFidMovs.TessFidMov
			Mov.SetDefault()
			Mov.IDTessFid = Card.ID
			Mov.IDAccumulatoreFid = 4
			Mov.IDPVExec = 2
			Mov.IDPVDest = 3
			' The time has a fractional millisecond, 345.6.
			Mov.Data = #6/7/2026 10:11:12 AM#.AddMilliseconds(345.6)
			Mov.Valore = 12.5D
			Mov.Nota = "acquisto"
			DB.AddItem(Mov)

			Dim Stored = DB.GetItem(Mov.ID)
			Assert.Equal(12.5D, Stored.Valore)
			' The time is read back as 347 ms because the stored value is rounded to the column's
			' precision. Later lookups must therefore use the value read back, not the one set.
			Assert.Equal(#6/7/2026 10:11:12 AM#.AddMilliseconds(347), Stored.Data)
			Assert.Equal(Mov.ID, DB.GetItemID(Card.ID, 4, Stored.CodTipo, Stored.CodStato, Stored.CodContatoreSaldo, 2, 3, Stored.Data, -1, -1, -1))
			' Matching on Data is exact, so a time 3 ms off finds nothing.
			Assert.Equal(-1, DB.GetItemID(Card.ID, 4, Stored.CodTipo, Stored.CodStato, Stored.CodContatoreSaldo, 2, 3, Stored.Data.AddMilliseconds(3), -1, -1, -1))

			Stored.Valore = -3
			Stored.CodStato = TessFidMov_Stato.NonSpecificato
			DB.UpdItem(Stored)
			Assert.Equal(-3D, DB.GetItem(Mov.ID).Valore)
			' Mov still holds the values from before Stored was updated, so updating with it
			' raises SqlException.
			Assert.Throws(Of SqlException)(Sub() DB.UpdItem(Mov))

			DB.SetExportFlag(Mov.ID)
			' SetExportFlag sets FLEsportato to 1 on the movement's row.
			Assert.Equal(1, CInt(Exec("SELECT FLEsportato FROM TesseraFidelity_Movimenti WHERE IDTessFidMov = @p0", Mov.ID)))
		End Using
	End Sub

End Class
