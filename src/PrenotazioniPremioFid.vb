Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer


''' <summary>
''' Reads prize reservations for loyalty cards from the view viewPrenotazioniArtFidelity. The three
''' public GetItems overloads each build a filter and share a single sort. They all pass through the
''' private GetItems, which runs the query on the connection inherited from AnagBase.
''' </summary>
Public Class PrenotazioniPremioFid
	Inherits AnagBase

	''' <summary>
	''' The same name is passed to the base constructor and used in the FROM clause.
	''' </summary>
	Public Const ViewName As String = "viewPrenotazioniArtFidelity"

#Region " Costanti campi tabella "
	Public Const TableField_IDTessFid As String = "IDTessFid"
	Public Const TableField_IDAccumulatoreFid As String = "IDAccumulatoreFid"
	Public Const TableField_IDArtPremio As String = "IDArtPremio"
	Public Const TableField_FLRitirata As String = "FLRitirata"
	Public Const TableField_Qta As String = "Qta"
	Public Const TableField_Valore As String = "Valore"
	Public Const TableField_TessFidCod As String = "TessFidCod"
	Public Const TableField_FLSaldoCasse As String = "FLSaldoCasse"
	Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
	Public Const TableField_RaccoltaFidCod As String = "RaccoltaFidCod"
	Public Const TableField_RaccoltaFidDescr As String = "RaccoltaFidDescr"
	Public Const TableField_RaccoltaFidDataFineRitiroPremi As String = "RaccoltaFidDataFineRitiroPremi"
	Public Const TableField_ArtPremioCod As String = "ArtPremioCod"
	Public Const TableField_ArtPremioDescr As String = "ArtPremioDescr"

#End Region
	''' <summary>
	''' Holds one view row. Text fields are trimmed when read.
	''' </summary>
	Public Structure PrenotazionePremioFid

		Public IDTessFid As Integer
		Public IDAccumulatoreFid As Integer
		Public IDArtPremio As Integer
		Public Ritirata As Boolean
		Public Qta As Integer
		Public Valore As Integer
		Public TessFidCod As String
		Public SaldoCasse As Boolean
		Public IDRaccoltaFid As Integer
		Public RaccoltaFidCod As String
		Public RaccoltaFidDescr As String
		Public RaccoltaFidDataFineRitiroPremi As Date
		Public ArtPremioCod As String
		Public ArtPremioDescr As String

		''' <summary>
		''' IDs are reset to -1, counts to 0, text to empty strings and the date to 1/1/1900.
		''' </summary>
		Public Sub SetDefault()

			Me.IDTessFid = -1
			Me.IDAccumulatoreFid = -1
			Me.IDArtPremio = -1
			Me.Ritirata = False
			Me.Qta = 0
			Me.Valore = 0
			Me.TessFidCod = String.Empty
			Me.SaldoCasse = False
			Me.IDRaccoltaFid = -1
			Me.RaccoltaFidCod = String.Empty
			Me.RaccoltaFidDescr = String.Empty
			Me.RaccoltaFidDataFineRitiroPremi = #1/1/1900#
			Me.ArtPremioCod = String.Empty
			Me.ArtPremioDescr = String.Empty

		End Sub
	End Structure

	''' <summary>
	''' Every overload shares this ordering. Rows with the latest prize pickup end date come first,
	''' followed by card code, prize article code and the picked-up flag.
	''' </summary>
	Public Overloads Function GetItems(ByVal IDTessFid As Integer) As ObjectModel.Collection(Of PrenotazionePremioFid)
		Dim Criteria As String
		Dim Sort As String

		Criteria = String.Format("{0} = {1}",
														 TableField_IDTessFid,
														 IDTessFid)

		Sort = String.Format("{0} DESC, {1}, {2}, {3}",
												 TableField_RaccoltaFidDataFineRitiroPremi,
												 TableField_TessFidCod,
												 TableField_ArtPremioCod,
												 TableField_FLRitirata)

		Return GetItems(Criteria, Sort)

	End Function

	''' <summary>
	''' The filter keeps one card and one accumulator. For example, card 5 and accumulator 3 give
	''' "IDTessFid = 5 AND IDAccumulatoreFid = 3".
	''' </summary>
	Public Overloads Function GetItems(ByVal IDTessFid As Integer, ByVal IDAccumulatoreFid As Integer) As ObjectModel.Collection(Of PrenotazionePremioFid)
		Dim Criteria As String
		Dim Sort As String

		Criteria = String.Format("{0} = {1} AND {2} = {3}",
														 TableField_IDTessFid,
														 IDTessFid,
														 TableField_IDAccumulatoreFid,
														 IDAccumulatoreFid)

		Sort = String.Format("{0} DESC, {1}, {2}, {3}",
												 TableField_RaccoltaFidDataFineRitiroPremi,
												 TableField_TessFidCod,
												 TableField_ArtPremioCod,
												 TableField_FLRitirata)

		Return GetItems(Criteria, Sort)

	End Function

	''' <summary>
	''' The Boolean becomes 1 or 0 in the filter, so True for card 5 gives "IDTessFid = 5 AND
	''' FLSaldoCasse = 1".
	''' </summary>
	Public Overloads Function GetItems(ByVal IDTessFid As Integer, ByVal SaldoCasse As Boolean) As ObjectModel.Collection(Of PrenotazionePremioFid)
		Dim Criteria As String
		Dim Sort As String

		Criteria = String.Format("{0} = {1} AND {2} = {3}",
														 TableField_IDTessFid,
														 IDTessFid,
														 TableField_FLSaldoCasse,
														 If(SaldoCasse, 1, 0))

		Sort = String.Format("{0} DESC, {1}, {2}, {3}",
												 TableField_RaccoltaFidDataFineRitiroPremi,
												 TableField_TessFidCod,
												 TableField_ArtPremioCod,
												 TableField_FLRitirata)

		Return GetItems(Criteria, Sort)

	End Function

	''' <summary>
	''' Filter and Sort are added to the SQL only when they are not empty. Both are inserted as
	''' given.
	''' </summary>
	Private Overloads Function GetItems(ByVal Filter As String,
																			ByVal Sort As String) As ObjectModel.Collection(Of PrenotazionePremioFid)

		Dim SQL As String

		SQL = String.Format("SELECT * FROM {0}",
												ViewName)

		If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
		If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort

		Dim DR As SqlClient.SqlDataReader
		DR = _MSSqlServer.ExecuteReader(SQL,
																		_DBConn,
																		CommandBehavior.SingleResult,
																		360)

		' A single structure variable is filled for every row. Because it is a structure,
		' Items.Add stores a copy, so earlier entries are not changed by later rows.
		Dim PPF As PrenotazionePremioFid
		PPF = New PrenotazionePremioFid
		Dim Items As New ObjectModel.Collection(Of PrenotazionePremioFid)
		Try
			Do While DR.Read
				' CInt, CBool and CDate throw InvalidCastException if the column holds DBNull.
				PPF.IDTessFid = CInt(DR(TableField_IDTessFid))
				PPF.IDAccumulatoreFid = CInt(DR(TableField_IDAccumulatoreFid))
				PPF.IDArtPremio = CInt(DR(TableField_IDArtPremio))
				PPF.Ritirata = CBool(DR(TableField_FLRitirata))
				PPF.Qta = CInt(DR(TableField_Qta))
				PPF.Valore = CInt(DR(TableField_Valore))
				PPF.TessFidCod = DR(TableField_TessFidCod).ToString.Trim
				PPF.SaldoCasse = CBool(DR(TableField_FLSaldoCasse))
				PPF.IDRaccoltaFid = CInt(DR(TableField_IDRaccoltaFid))
				PPF.RaccoltaFidCod = DR(TableField_RaccoltaFidCod).ToString.Trim
				PPF.RaccoltaFidDescr = DR(TableField_RaccoltaFidDescr).ToString.Trim
				PPF.RaccoltaFidDataFineRitiroPremi = CDate(DR(TableField_RaccoltaFidDataFineRitiroPremi))
				PPF.ArtPremioCod = DR(TableField_ArtPremioCod).ToString.Trim
				PPF.ArtPremioDescr = DR(TableField_ArtPremioDescr).ToString.Trim

				Items.Add(PPF)

			Loop
		Finally
			' The reader is closed in Finally, so it closes even when a conversion fails partway
			' through.
			DR.Close()
		End Try
		Return Items

	End Function

	''' <summary>
	''' The base class receives the view name twice, along with the columns IDTessFid,
	''' IDAccumulatoreFid, IDArtPremio and FLRitirata.
	''' </summary>
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		MyBase.New(DBParams, ViewName, ViewName, {TableField_IDTessFid, TableField_IDAccumulatoreFid, TableField_IDArtPremio, TableField_FLRitirata})
	End Sub

End Class
