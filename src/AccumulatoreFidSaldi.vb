Imports Sydadex.DB.SqlServer.MSSqlServer

''' <summary>
''' Saldi delle tessere fidelity su ogni accumulatore, dalla vista viewAccumulatoreFidelity_Saldo.
''' </summary>
Public Class AccumulatoreFidSaldi
	Inherits Anag.AnagBase

	''' <summary>
	''' Set only by the constructor; a Nothing pass phrase is treated as empty when the query is
	''' built.
	''' </summary>
	Private ReadOnly _strPassPhrase As String = String.Empty

	''' <summary>
	''' Come TessereFid.ItemList, aggiunge IDClienteFidEncoded, l'ID cliente decifrato con la
	''' pass phrase.
	''' </summary>
	Public Overloads Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional DataTableName As String = Nothing) As DataTable
		Dim sqlString As String, sqlStringIDClienteFidEncoded As String

		' Quotes are doubled to keep the phrase one T-SQL literal (d'oro becomes 'd''oro'); a row
		' that does not decrypt with it gets NULL.
		sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", If(_strPassPhrase, String.Empty).Replace("'", "''"), "viewAccumulatoreFidelity_Saldo", "IDClienteFid")
		' The common table expression names the decrypted ID, so Fields, Filter and Sort can use
		' IDClienteFidEncoded like a column of the view.
		sqlString = String.Format("WITH tmp As (SELECT {0}.*, {1} AS {2} FROM {0}) SELECT {3} FROM tmp ", "viewAccumulatoreFidelity_Saldo", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded", If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)))
		If Not String.IsNullOrEmpty(Filter) Then sqlString &= " WHERE " & Filter
		If Not String.IsNullOrEmpty(Sort) Then sqlString &= " ORDER BY " & Sort

		' Unlike the base ItemList there is no TopN, and the timeout is 360 seconds rather than
		' DefaultTimeout.
		Return _MSSqlServer.GetDataTable(sqlString, _DBConn, Nothing, 360, DataTableName)
	End Function

	Public Sub New(ByVal DBParams As DBParams, ByVal PassPhrase As String)
		MyBase.New(DBParams, "viewAccumulatoreFidelity_Saldo", "viewAccumulatoreFidelity_Saldo", Nothing)
		_strPassPhrase = PassPhrase
	End Sub

End Class
