Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the connection to the SQL Server stand-in, the pass phrase, unique
''' codes and the rows that the library has no writer for, inserted by parameterized SQL.
''' </summary>
Public Module Db

	Public ReadOnly Params As New MSSqlServer.DBParams With {
		.Server = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"),
		.Database = If(Environment.GetEnvironmentVariable("SQLSERVER_DB"), "fidelity"), .User = "sa", .Password = "sa"}
	Public Const PassPhrase As String = "Frase segreta"

	Private _Counter As Integer = CInt(Date.Now.TimeOfDay.TotalSeconds) * 100

	''' <summary>A number never used before in this database.</summary>
	Public Function NewNumber() As Integer
		Return Threading.Interlocked.Increment(_Counter)
	End Function

	''' <summary>Runs Sql with @p0, @p1… set to Values and returns the first value.</summary>
	Public Function Exec(Sql As String, ParamArray Values() As Object) As Object
		Dim DB As New MSSqlServer
		Using Conn As SqlConnection = DB.OpenDBConn(Params)
			Return DB.ExecuteScalar(Sql, Conn, Values.Select(Function(V, I) New SqlParameter("@p" & I, V)).ToArray())
		End Using
	End Function

	Public Function NewPV() As Integer
		Return CInt(Exec("INSERT INTO PuntoVendita (Codice, Descrizione) VALUES (@p0, @p0) RETURNING IDPV", "PV" & NewNumber()))
	End Function

	Public Function NewCategory(Codice As String) As Integer
		Return CInt(Exec("INSERT INTO CategoriaTessereFidelity (Codice, Descrizione) VALUES (@p0, @p0) RETURNING IDCategoriaTessFid", Codice))
	End Function

	Public Function NewCircuit(Codice As String) As Integer
		Return CInt(Exec("INSERT INTO CircuitoTessereFidelity (Codice, Descrizione) VALUES (@p0, @p0) RETURNING IDCircuitoTessFid", Codice))
	End Function

	''' <summary>A new active card, stored through TessereFid.AddItem.</summary>
	Public Function NewCard(Optional IDPV As Integer = -1, Optional IDClienteFid As Integer = -1, Optional Stato As TesseraFid_Stato = TesseraFid_Stato.Attiva) As TessereFid.TesseraFid
		Dim Card As New TessereFid.TesseraFid
		Card.SetDefault()
		Card.Codice = "C" & NewNumber()
		Card.IDPV = IDPV
		Card.IDClienteFid = IDClienteFid
		Card.Stato = Stato
		Using DB As New TessereFid(Params, PassPhrase)
			DB.AddItem(Card)
		End Using
		Return Card
	End Function

	''' <summary>A new customer, stored through ClientiFid.AddItem with the next free code.</summary>
	Public Function NewCustomer(Optional Cognome As String = "Rossi") As ClientiFid.ClienteFid
		Dim Customer As New ClientiFid.ClienteFid
		Customer.SetDefault()
		Customer.Nome = "Mario"
		Customer.Cognome = Cognome
		Using DB As New ClientiFid(Params)
			DB.AddItem(Customer)
			Return DB.GetItem(Customer.ID)
		End Using
	End Function

	''' <summary>A collection running from Inizio for Days days, with its SaldoCasse accumulator.</summary>
	Public Function NewAccumulator(Inizio As Date, Optional Days As Integer = 30) As AccumulatoriFid.AccumulatoreFid
		Dim Raccolta As New RaccolteFid.RaccoltaFid
		Raccolta.SetDefault()
		Raccolta.Codice = "R" & NewNumber()
		Raccolta.Descrizione = Raccolta.Codice
		Raccolta.DataInizio = Inizio
		Raccolta.DataFine = Inizio.AddDays(Days)
		Raccolta.DataFineRitiroPremi = Inizio.AddDays(Days + 10)
		Using DB As New RaccolteFid(Params)
			DB.AddItem(Raccolta)
		End Using
		Dim Acc As New AccumulatoriFid.AccumulatoreFid
		Acc.SetDefault()
		Acc.IDRaccoltaFid = Raccolta.ID
		Acc.Codice = "A" & NewNumber()
		Acc.Descrizione = Acc.Codice
		Acc.SaldoCasse = True
		Using DB As New AccumulatoriFid(Params)
			DB.AddItem(Acc)
		End Using
		Return Acc
	End Function

End Module
