Imports System.Data.SqlClient
Imports CheckResult = Sydadex.Fidelity.ClientiFid.ClientiFid_CheckItemResult

Public Class ClientiFidTests
	Implements IDisposable

	''' <summary>
	''' xUnit creates a new instance for each test, so every test gets its own ClientiFid, which
	''' Dispose releases.
	''' </summary>
	Private ReadOnly _Customers As New ClientiFid(Params)

	Public Sub Dispose() Implements IDisposable.Dispose
		_Customers.Dispose()
	End Sub

	<Fact>
	Public Sub CustomerRecords_AreAddedUpdatedAndDeleted()
		Dim Customer As New ClientiFid.ClienteFid
		Customer.SetDefault()
		' The customer code is numeric. The offset keeps it apart from the codes NewCustomer
		' assigns.
		Customer.Codice = 900000 + NewNumber()
		Customer.Nome = "Lucia"
		Customer.Cognome = "Neri"
		Customer.DataNascita = #5/6/1990#
		_Customers.AddItem(Customer)

		Assert.Equal(Customer.ID, _Customers.GetItemID(Customer.Codice))
		Dim Stored = _Customers.GetItem(Customer.ID)
		Assert.Equal("Neri", Stored.Cognome)
		Assert.Equal(#5/6/1990#, Stored.DataNascita)
		' SetDefault leaves the title as NonSpecificato, and AddItem keeps it.
		Assert.Equal(ClienteFid_Titolo.NonSpecificato, Stored.CodTitolo)

		Stored.Citta = "Lucca"
		_Customers.UpdItem(Stored)
		Assert.Equal("Lucca", _Customers.GetItem(Customer.ID).Citta)

		Dim List As DataTable = _Customers.ItemList(Nothing, "IDClienteFid = " & Customer.ID)
		Dim Row As DataRow = List.Rows(0)
		Assert.Equal("Lucca", CStr(Row("Citta")))
		Stored.Nome = "Lucia Maria"
		' Item2DataRow copies the item's fields into an existing row, here the one returned by
		' ItemList.
		ClientiFid.Item2DataRow(Stored, Row)
		Assert.Equal("Lucia Maria", CStr(Row("Nome")))

		' Customer still holds the values from before the update to Citta. Both update and delete
		' with it raise SqlException, and only the current copy, Stored, deletes.
		Dim Stale = Customer
		Assert.Throws(Of SqlException)(Sub() _Customers.UpdItem(Stale))
		Assert.Throws(Of SqlException)(Sub() _Customers.DelItem(Stale))
		_Customers.DelItem(Stored)
		Assert.Equal(-1, _Customers.GetItem(Customer.ID).ID)
		Assert.Equal(-1, _Customers.GetItemID(Customer.Codice))
	End Sub

	<Fact>
	Public Sub CheckItem_ReturnsTheFirstFailingCheck()
		' Taken holds a mobile number and an address that later cases copy to test the uniqueness
		' checks.
		Dim Taken = NewCustomer()
		Taken.TelMobile = "+39 333 " & NewNumber()
		Taken.IndirizzoEMail = NewNumber() & "@example.com"
		_Customers.UpdItem(Taken)

		Dim Item As New ClientiFid.ClienteFid
		Item.SetDefault()
		' CheckItem stops at the first failure, checking in turn name, surname, phone 1, phone 2,
		' mobile, then e-mail.
		Assert.Equal(CheckResult.NomeObbligatorio, _Customers.CheckItem(Item))
		Item.Nome = "Anna"
		Assert.Equal(CheckResult.CognomeObbligatorio, _Customers.CheckItem(Item))
		Item.Cognome = "Bianchi"
		Item.Telefono1 = "050-abc"
		Item.Telefono2 = "x"
		' Both phones are malformed, but only Telefono1 is reported.
		Assert.Equal(CheckResult.Telefono1NonCorretto, _Customers.CheckItem(Item))
		Item.Telefono1 = "+39 050 123456"
		Assert.Equal(CheckResult.Telefono2NonCorretto, _Customers.CheckItem(Item))
		Item.Telefono2 = ""
		' an empty mobile or address is no duplicate of another customer's empty one
		NewCustomer()
		Assert.Equal(CheckResult.OK, _Customers.CheckItem(Item, EMailUnivoca:=True, NumTelMobileUnivoco:=True))
		Assert.Equal(CheckResult.TelMobileObbligatorio, _Customers.CheckItem(Item, NumTelMobileObbligatorio:=True))
		Item.TelMobile = "333/12a"
		Assert.Equal(CheckResult.TelMobileNonCorretto, _Customers.CheckItem(Item))
		Item.TelMobile = Taken.TelMobile
		Assert.Equal(CheckResult.TelMobileNonUnivoco, _Customers.CheckItem(Item, NumTelMobileUnivoco:=True))
		' Without the uniqueness option the copied mobile passes, and the check moves on to the
		' missing address.
		Assert.Equal(CheckResult.IndirizzoMailObbligatorio, _Customers.CheckItem(Item, EMailObbligatoria:=True))
		Item.IndirizzoEMail = "anna@localhost"
		Assert.Equal(CheckResult.IndirizzoMailNonCorretto, _Customers.CheckItem(Item))
		Item.IndirizzoEMail = Taken.IndirizzoEMail
		Assert.Equal(CheckResult.IndirizzoMailNonUnivoco, _Customers.CheckItem(Item, EMailUnivoca:=True))
		' With no options set, the copied mobile and address are accepted.
		Assert.Equal(CheckResult.OK, _Customers.CheckItem(Item))

		' With all four options set, Taken passes against its own stored mobile and address.
		Assert.Equal(CheckResult.OK, _Customers.CheckItem(Taken, True, True, True, True))
	End Sub

End Class
