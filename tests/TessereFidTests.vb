Imports System.Collections.ObjectModel
Imports LinkResult = Sydadex.Base.Enumerati.TessereFid_LinkCheckResult

Public Class TessereFidTests
	Implements IDisposable

	''' <summary>
	''' xUnit builds a fresh instance of this class for each test, so every test gets its own
	''' TessereFid, which Dispose below releases when the test ends.
	''' </summary>
	Private ReadOnly _Cards As New TessereFid(Params, PassPhrase)

	Public Sub Dispose() Implements IDisposable.Dispose
		_Cards.Dispose()
	End Sub

	<Fact>
	Public Sub GeneraPacchettoTessere_MakesCodesOf13WithCheckDigit()
		' Mod binds tighter than +, so the prefix is always three digits from 100 to 999; a
		' NewNumber of 1234 gives 1234 Mod 900 = 334, hence prefix 434.
		Dim Prefix As String = CStr(100 + NewNumber() Mod 900)
		Dim IDPV = NewPV()
		Dim Cat = NewCategory("GEN" & NewNumber())

		' The assertions below show what this call does: it makes three cards numbered from 41,
		' with no customer (-1), status Attiva, and an expiry two years after the given date.
		_Cards.GeneraPacchettoTessere(IDPV, -1, Cat, 41, 3, Prefix, #3/1/2026#, 2)

		' Sorting by Codice puts the lowest number first, so IDs(0) is card 41 and IDs(2) is card
		' 43.
		Dim IDs As Collection(Of Integer) = _Cards.GetItemIDs(String.Format("IDPV = {0}", IDPV), "Codice")
		Assert.Equal(3, IDs.Count)
		Dim Card = _Cards.GetItem(IDs(0))
		Assert.Equal(13, Card.Codice.Length)
		' Three prefix digits plus the number zero-padded to nine digits make the first twelve
		' characters; the thirteenth is the check digit.
		Assert.Equal(Prefix & "000000041", Card.Codice.Substring(0, 12))
		' Digits at even positions weigh 1 and odd ones weigh 3; subtracting 48 turns a digit
		' character into its value.
		Dim Sum As Integer = Enumerable.Range(0, 12).Sum(Function(I) (AscW(Card.Codice(I)) - 48) * If(I Mod 2 = 0, 1, 3))
		' A weighted sum of 87 gives (10 - 7) Mod 10 = 3; a sum of 90 gives 10 Mod 10 = 0, so the
		' outer Mod keeps the check a single digit.
		Assert.Equal((10 - Sum Mod 10) Mod 10, AscW(Card.Codice(12)) - 48)
		Assert.Equal(Prefix & "000000043", _Cards.GetItem(IDs(2)).Codice.Substring(0, 12))
		Assert.Equal(#3/1/2028#, Card.DataScadenza)
		Assert.Equal(TesseraFid_Stato.Attiva, Card.Stato)
		Assert.Equal(Cat, Card.IDCategoriaTessFid)
		Assert.Equal(-1, Card.IDClienteFid)
	End Sub

	<Fact>
	Public Sub ActivateLink_LinksADaughterAndListsTheDescendants()
		Dim Mother = NewCard(), Daughter = NewCard(), Grandchild = NewCard()

		Assert.Equal(LinkResult.Completato, _Cards.ActivateLink(Mother.Codice, Daughter.Codice, "link"))
		Assert.Equal(LinkResult.Completato, _Cards.ActivateLink(Daughter.Codice, Grandchild.Codice))

		Assert.Equal(Mother.ID, _Cards.GetItem(Daughter.ID).IDTessFidMadre)
		Assert.Equal(Mother.Codice, _Cards.GetItem(Daughter.ID).CodTessFidMadre)
		' The list holds every descendant, not only direct daughters, so the grandchild appears
		' through the daughter.
		Assert.Equal({Daughter.ID, Grandchild.ID}, _Cards.ElencoIDTessFidFiglie(Mother.ID))
		Assert.Empty(_Cards.ElencoIDTessFidFiglie(Grandchild.ID))
	End Sub

	<Fact>
	Public Sub ActivateLink_RefusesBadLinks()
		Dim Mother = NewCard(), Daughter = NewCard(), Other = NewCard()
		Dim Inactive = NewCard(Stato:=TesseraFid_Stato.NonValida)
		' This existing link is what the already-linked and hierarchy checks below run into.
		_Cards.ActivateLink(Mother.Codice, Daughter.Codice)

		Assert.Equal(LinkResult.CodiceMadreNonValorizzato, _Cards.ActivateLink("", Daughter.Codice))
		Assert.Equal(LinkResult.CodiceFiglioNonValorizzato, _Cards.ActivateLink(Mother.Codice, Nothing))
		' A trailing space still counts as the same card.
		Assert.Equal(LinkResult.TessereCoincidenti, _Cards.ActivateLink(Mother.Codice, Mother.Codice & " "))
		Assert.Equal(LinkResult.TessereFidMadreNonTrovata, _Cards.ActivateLink("NONE" & NewNumber(), Daughter.Codice))
		' Other is a free card, so the inactive mother is the only problem in this call.
		Assert.Equal(LinkResult.TessereFidMadreNonAttiva, _Cards.ActivateLink(Inactive.Codice, Other.Codice))
		Assert.Equal(LinkResult.TessereFidFiglioNonTrovata, _Cards.ActivateLink(Mother.Codice, "NONE" & NewNumber()))
		Assert.Equal(LinkResult.TessereFidFiglioLegataAdAltraCardMadre, _Cards.ActivateLink(Other.Codice, Daughter.Codice))
		' Making the daughter the mother of its own mother would close a loop in the hierarchy.
		Assert.Equal(LinkResult.TessereFidMadreInGerarchia, _Cards.ActivateLink(Daughter.Codice, Mother.Codice))
		' None of the refused calls gave Mother a mother; -1 means no link.
		Assert.Equal(-1, _Cards.GetItem(Mother.ID).IDTessFidMadre)
	End Sub

	<Fact>
	Public Sub Replace_CarriesTheCustomerAndInvalidatesTheOldCard()
		Dim Customer = NewCustomer()
		Dim Old = NewCard(IDClienteFid:=Customer.ID), Card = NewCard()

		Assert.Equal(LinkResult.Completato, _Cards.Replace(Old.Codice, Card.Codice))

		Assert.Equal(Customer.ID, _Cards.GetItem(Card.ID).IDClienteFid)
		Dim Replaced = _Cards.GetItem(Old.ID)
		Assert.Equal(TesseraFid_Stato.NonValida, Replaced.Stato)
		' After a replacement, the old card points to its replacement through the mother field.
		Assert.Equal(Card.ID, Replaced.IDTessFidMadre)
		Assert.Equal(String.Format("Sostituzione con tessera '{0}'", Card.Codice), CStr(Exec("SELECT Nota FROM TesseraFidelity WHERE IDTessFid = @p0", Old.ID)))
	End Sub

	<Fact>
	Public Sub Replace_RefusesBadReplacements()
		Dim Card = NewCard(IDClienteFid:=NewCustomer().ID), OtherCustomersCard = NewCard(IDClienteFid:=NewCustomer().ID)
		Dim Inactive = NewCard(Stato:=TesseraFid_Stato.NonValida)

		Assert.Equal(LinkResult.CodiceTessOldNonValorizzato, _Cards.Replace("", Card.Codice))
		Assert.Equal(LinkResult.CodiceTessNewNonValorizzato, _Cards.Replace(Card.Codice, ""))
		Assert.Equal(LinkResult.TessereCoincidenti, _Cards.Replace(Card.Codice, Card.Codice))
		Assert.Equal(LinkResult.TessereFidOldNonTrovata, _Cards.Replace("NONE" & NewNumber(), Card.Codice))
		Assert.Equal(LinkResult.TessereFidOldNonAttiva, _Cards.Replace(Inactive.Codice, Card.Codice))
		Assert.Equal(LinkResult.TessereFidNewNonTrovata, _Cards.Replace(Card.Codice, "NONE" & NewNumber()))
		Assert.Equal(LinkResult.TessereFidNewNonAttiva, _Cards.Replace(Card.Codice, Inactive.Codice))
		Assert.Equal(LinkResult.TessereFidClienteNonCoincidenti, _Cards.Replace(Card.Codice, OtherCustomersCard.Codice))
		' The refused replacements left the card active.
		Assert.Equal(TesseraFid_Stato.Attiva, _Cards.GetItem(Card.ID).Stato)
	End Sub

	<Fact>
	Public Sub CardRecords_KeepTheCustomerEncrypted()
		Dim Customer = NewCustomer()
		Dim Card = NewCard(NewPV())
		Assert.Equal(Card.ID, _Cards.GetItemID(Card.Codice))

		Card.IDClienteFid = Customer.ID
		Card.Nota = "aggiornata"
		_Cards.UpdItem(Card)

		Dim Stored = _Cards.GetItem(Card.ID)
		Assert.Equal("aggiornata", Stored.Nota)
		Assert.Equal(Customer.ID, Stored.IDClienteFid)
		Assert.Equal(Customer.Cognome, Stored.Cognome)
		Assert.Equal(Customer.ID, _Cards.GetItemIDClienteFid(Card.Codice))
		' The raw column does not hold the ID as plain ASCII digits.
		Assert.NotEqual(Text.Encoding.ASCII.GetBytes(CStr(Customer.ID)), Exec("SELECT IDClienteFid FROM TesseraFidelity WHERE IDTessFid = @p0", Card.ID))
		' With a different pass phrase the customer cannot be read back, and -1 is returned.
		Using WrongPhrase As New TessereFid(Params, "altra frase")
			Assert.Equal(-1, WrongPhrase.GetItemIDClienteFid(Card.Codice))
		End Using

		' The IDClienteFidEncoded column of ItemList carries the readable customer ID.
		Dim Row As DataRow = _Cards.ItemList(Nothing, "IDTessFid = " & Card.ID).Rows(0)
		Assert.Equal(Customer.ID, CInt(Row("IDClienteFidEncoded")))
		Stored.IDClienteFid = 77
		TessereFid.Item2DataRow(Stored, Row)
		Assert.Equal(77, CInt(Row("IDClienteFidEncoded")))
		Assert.Equal(Card.Codice, CStr(Row("Codice")))

		Dim Second = NewCard(IDClienteFid:=Customer.ID), Third = NewCard(IDClienteFid:=Customer.ID)
		' Dissocia takes one ID or an array of IDs, and clears the customer back to -1.
		_Cards.Dissocia(Card.ID)
		Assert.Equal(-1, _Cards.GetItem(Card.ID).IDClienteFid)
		_Cards.Dissocia({Second.ID, Third.ID})
		Assert.Equal(-1, _Cards.GetItemIDClienteFid(Second.Codice))
		Assert.Equal(-1, _Cards.GetItemIDClienteFid(Third.Codice))
	End Sub

	<Fact>
	Public Sub CardLists_FilterOnCustomerFieldsAndPage()
		Dim Cognome As String = "Pagina" & NewNumber()
		Dim Customer = NewCustomer(Cognome)
		' The cards are made in order, so their IDs rise from Cards(0) to Cards(4).
		Dim Cards = Enumerable.Range(0, 5).Select(Function(I) NewCard(IDClienteFid:=Customer.ID)).ToList()
		Dim Filter As String = String.Format("Cognome = '{0}'", Cognome)

		Assert.Equal(5, _Cards.ItemList(Nothing, Filter).Rows.Count)
		Assert.Equal(5, _Cards.Count(Filter))
		' Sorting by IDTessFid DESC with a limit of 2 returns the two newest cards.
		Assert.Equal({Cards(4).ID, Cards(3).ID}, _Cards.GetItemIDs("IDClienteFidEncoded = " & Customer.ID, "IDTessFid DESC", 2))
		' Five matching rows at three per page need two pages.
		Assert.Equal(2, _Cards.GetPageCount(3, Filter))
		' Page 2 holds the fourth and fifth rows in ascending ID order.
		Assert.Equal({Cards(3).ID, Cards(4).ID}, _Cards.GetPageIDs(2, 3, Filter, "IDTessFid"))
		' A filter matching nothing gives zero pages, not one empty page.
		Assert.Equal(0, _Cards.GetPageCount(3, "Cognome = 'Nessuno'"))
	End Sub

End Class
