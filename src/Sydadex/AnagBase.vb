Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

	''' <summary>
	''' Base delle classi anagrafiche: apre la propria connessione alla creazione e la chiude
	''' in Dispose.
	''' </summary>
	Public Class AnagBase
		Implements IDisposable

		''' <summary>
		''' Each instance has its own MSSqlServer, so changing its DefaultTimeout affects only this
		''' object's queries.
		''' </summary>
		Protected _MSSqlServer As MSSqlServer
		''' <summary>
		''' Opened by the constructor and closed by Dispose; every query of the instance runs on
		''' this one connection.
		''' </summary>
		Protected _DBConn As SqlConnection
		Protected ReadOnly _ViewName As String

		''' <summary>
		''' Only set here; all queries read _ViewName, so table and view may differ.
		''' </summary>
		Public ReadOnly Property TableName As String

		Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing, Optional ByVal TopN As Integer = 0, Optional ByVal DataTableName As String = Nothing) As DataTable
			Dim SQL As String

			' Fields {IDPV, Codice}, TopN 5, Filter FLSede = 1 and Sort Codice on view
			' PuntoVendita give SELECT TOP 5 IDPV,Codice FROM PuntoVendita WHERE FLSede = 1 ORDER
			' BY Codice; a TopN of 0 or less adds no TOP, and no Fields selects *.
			SQL = String.Format("SELECT {0}{1} FROM {2}", If(TopN > 0, String.Format("TOP {0} ", TopN), String.Empty), If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)), _ViewName)
			If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
			If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort

			Return _MSSqlServer.GetDataTable(SQL, _DBConn, Nothing, _MSSqlServer.DefaultTimeout, DataTableName)
		End Function

		Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String, ByVal KeyFields() As String)
			Me.TableName = TableName
			_ViewName = ViewName
			_MSSqlServer = New MSSqlServer
			' The connection opens here, so an unreachable server makes the constructor throw.
			_DBConn = _MSSqlServer.OpenDBConn(DBParams)
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _DBConn IsNot Nothing Then _DBConn.Close()
			_DBConn = Nothing
		End Sub

	End Class

	''' <summary>
	''' Anagrafica con ID intero e codice stringa.
	''' </summary>
	Public Class AnagBaseItemWithIntIDAndStrCode
		Inherits AnagBase

		Protected ReadOnly _IDField As String
		Protected ReadOnly _CodeField As String

		''' <summary>
		''' Torna l'ID dell'elemento con il codice indicato, -1 se non esiste.
		''' </summary>
		Public Function GetItemID(ByVal Codice As String) As Integer
			' Nothing becomes an empty string before the lookup.
			Return GetItemIDByCode(If(Codice, String.Empty))
		End Function

		''' <summary>
		''' Takes an Object so string and integer codes share one query; no row or a NULL ID gives
		''' -1, and with duplicate codes whichever row the server returns first wins.
		''' </summary>
		Protected Function GetItemIDByCode(ByVal Codice As Object) As Integer
			Dim res As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = @Codice", _IDField, _ViewName, _CodeField), _DBConn, New SqlParameter("@Codice", Codice))
			Return If(res Is Nothing OrElse IsDBNull(res), -1, CInt(res))
		End Function

		''' <summary>
		''' True se nessun altro elemento, oltre a quello di ID indicato, ha il codice Codice.
		''' </summary>
		Public Function CheckUniqueItemCod(ByVal Codice As String, ByVal ID As Integer) As Boolean
			' For an item not yet saved, an ID that no row has, such as -1, makes every row with
			' that code count.
			Return CInt(_MSSqlServer.ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @Codice AND {2} <> @ID", _ViewName, _CodeField, _IDField), _DBConn, New SqlParameter("@Codice", Codice), New SqlParameter("@ID", ID))) = 0
		End Function

		Public Overridable Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing, Optional ByVal TopN As Integer = 0) As ObjectModel.Collection(Of Integer)
			Dim IDs As New ObjectModel.Collection(Of Integer)
			' Only the ID column is selected, so Row(0) is the ID; the list keeps the order given
			' by Sort.
			For Each Row As DataRow In ItemList(New String() {_IDField}, Filter, Sort, TopN).Rows
				IDs.Add(CInt(Row(0)))
			Next
			Return IDs
		End Function

		Public Overridable Function Count(Optional ByVal Filter As String = Nothing) As Integer
			Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", _ViewName)
			If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
			Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn))
		End Function

		Public Overridable Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
			' Rounds up: 25 rows with MaxPageRows 10 give (25 + 9) \ 10 = 3 pages, 0 rows give 0;
			' MaxPageRows must be positive or the integer division throws.
			Return (Count(Filter) + MaxPageRows - 1) \ MaxPageRows
		End Function

		Public Overridable Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As ObjectModel.Collection(Of Integer)
			' Pages count from 1: the first PageNumber × MaxPageRows IDs are read and the earlier
			' pages dropped, so page 3 of size 10 reads 30 and keeps IDs 21 to 30, or 5 IDs when
			' there are 25 rows; without Sort the code field orders them.
			Dim IDs As ObjectModel.Collection(Of Integer) = GetItemIDs(Filter, If(String.IsNullOrEmpty(Sort), _CodeField, Sort), PageNumber * MaxPageRows)
			' Math.Min stops removal at the list size, so a page past the end is empty; PageNumber
			' 0 reads with no TOP and removes nothing, giving every ID.
			For I As Integer = 1 To Math.Min(IDs.Count, (PageNumber - 1) * MaxPageRows)
				IDs.RemoveAt(0)
			Next
			Return IDs
		End Function

		Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String, ByVal IDField As String, ByVal CodeField As String, ByVal KeyFields() As String)
			MyBase.New(DBParams, TableName, ViewName, KeyFields)
			_IDField = IDField
			_CodeField = CodeField
		End Sub

	End Class

	''' <summary>
	''' Anagrafica con ID intero e codice intero.
	''' </summary>
	Public Class AnagBaseItemWithIntIDAndIntCode
		Inherits AnagBaseItemWithIntIDAndStrCode

		''' <summary>
		''' Torna l'ID dell'elemento con il codice indicato, -1 se non esiste.
		''' </summary>
		Public Overloads Function GetItemID(ByVal Codice As Integer) As Integer
			' The Integer goes to the query as an int parameter rather than a string.
			Return GetItemIDByCode(Codice)
		End Function

		Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String, ByVal IDField As String, ByVal CodeField As String, ByVal KeyFields() As String)
			MyBase.New(DBParams, TableName, ViewName, IDField, CodeField, KeyFields)
		End Sub

	End Class

	''' <summary>
	''' Anagrafica con ID Int64 e senza codice.
	''' </summary>
	Public Class AnagBaseItemWithInt64ID
		Inherits AnagBase

		Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String, ByVal IDField As String, ByVal KeyFields() As String)
			MyBase.New(DBParams, TableName, ViewName, KeyFields)
		End Sub

	End Class

	''' <summary>
	''' Punti vendita. GetItemID senza codice torna il punto vendita della sede.
	''' </summary>
	Public Class PuntiVendita
		Inherits AnagBaseItemWithIntIDAndStrCode

		Public Overloads Function GetItemID() As Integer
			' Reads the PuntoVendita table itself; with several FLSede rows the first returned
			' wins, with none -1.
			Dim res As Object = _MSSqlServer.ExecuteScalar("SELECT IDPV FROM PuntoVendita WHERE FLSede = 1", _DBConn)
			Return If(res Is Nothing OrElse IsDBNull(res), -1, CInt(res))
		End Function

		Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
			MyBase.New(DBParams, "PuntoVendita", "PuntoVendita", "IDPV", "Codice", New String() {"IDPV"})
		End Sub

	End Class

End Namespace
