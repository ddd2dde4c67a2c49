Imports System.Data.SqlClient

Namespace Global.Sydadex.DB.SqlServer

	''' <summary>
	''' Accesso a SQL Server: apertura connessioni, comandi testuali e stored procedure.
	''' </summary>
	Public Class MSSqlServer

		''' <summary>
		''' Parametri di connessione, valorizzati dal chiamante della libreria.
		''' </summary>
		Public Class DBParams
			''' <summary>
			''' Read only by OpenDBConn, which logs in with User and Password as a SQL Server login;
			''' nothing here is checked.
			''' </summary>
			Public Server As String
			Public Database As String
			Public User As String
			Public Password As String
		End Class

		''' <summary>
		''' Definizione di una chiamata a stored procedure. ParamNames e ParamValues sono
		''' abbinati per indice; i parametri TimeStampFieldName e IDFieldName sono di
		''' input/output e il loro valore dopo la chiamata va in TimeStampFieldValue e
		''' IDFieldValue.
		''' </summary>
		Public Class SqlDBStoredProc
			''' <summary>
			''' Sent as the command text with CommandType.StoredProcedure.
			''' </summary>
			Public Name As String
			Public TimeStampFieldName As String
			Public IDFieldName As String
			''' <summary>
			''' Both arrays must be set before ExecStoredProcedure, and ParamValues must be at least
			''' as long as ParamNames.
			''' </summary>
			Public ParamNames() As String
			Public ParamValues() As Object
			Public IDFieldValue As Object
			Public TimeStampFieldValue As Object

			Public Sub New(ByVal Name As String, Optional ByVal TimeStampFieldName As String = Nothing, Optional ByVal IDFieldName As String = Nothing)
				Me.Name = Name
				Me.TimeStampFieldName = TimeStampFieldName
				Me.IDFieldName = IDFieldName
			End Sub
		End Class

		' None e NoReturn: nessun valore di ritorno
		Public Enum ReturnValueType
			None
			NoReturn
		End Enum

		''' <summary>
		''' In seconds; ExecuteScalar always uses it, while the other methods take a timeout
		''' argument.
		''' </summary>
		Public DefaultTimeout As Integer = 30

		''' <summary>
		''' The connection is open on return, so login or network errors surface here; MaxPoolSize
		''' is part of the connection string, so different sizes use different pools.
		''' </summary>
		Public Function OpenDBConn(ByVal DBParams As DBParams, Optional ByVal MaxPoolSize As Integer = 100, Optional ByVal ConnectTimeout As Integer = 15) As SqlConnection
			Dim ConnString As New SqlConnectionStringBuilder With {
				.DataSource = DBParams.Server,
				.InitialCatalog = DBParams.Database,
				.UserID = DBParams.User,
				.Password = DBParams.Password,
				.Encrypt = False,
				.MaxPoolSize = MaxPoolSize,
				.ConnectTimeout = ConnectTimeout}
			Dim Conn As New SqlConnection(ConnString.ConnectionString)
			Conn.Open()
			Return Conn
		End Function

		Private Function NewCommand(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal Timeout As Integer, ByVal Params() As SqlParameter) As SqlCommand
			Dim Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
			' A SqlParameter can belong to only one command, so each call needs new parameter
			' objects.
			If Params IsNot Nothing Then Cmd.Parameters.AddRange(Params)
			Return Cmd
		End Function

		Public Function ExecuteScalar(ByVal SQL As String, ByVal Conn As SqlConnection, ParamArray Params() As SqlParameter) As Object
			Using Cmd As SqlCommand = NewCommand(SQL, Conn, DefaultTimeout, Params)
				' Nothing when the query returns no row, DBNull when the first column is NULL;
				' callers test both.
				Return Cmd.ExecuteScalar()
			End Using
		End Function

		Public Function ExecuteReader(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal Behavior As CommandBehavior, ByVal Timeout As Integer) As SqlDataReader
			Using Cmd As SqlCommand = NewCommand(SQL, Conn, Timeout, Nothing)
				' Disposing the command leaves the reader open; the caller must close it before
				' the connection runs another command.
				Return Cmd.ExecuteReader(Behavior)
			End Using
		End Function

		Public Function ExecuteNonQuery(ByVal SQL As String, ByVal Conn As SqlConnection, Optional ByVal Timeout As Integer = 30) As Integer
			Using Cmd As SqlCommand = NewCommand(SQL, Conn, Timeout, Nothing)
				' Rows affected, or -1 for statements that report none.
				Return Cmd.ExecuteNonQuery()
			End Using
		End Function

		''' <summary>
		''' Carica il risultato di SQL in una DataTable di nome TableName, con KeyField, se
		''' indicato, come chiave primaria.
		''' </summary>
		Public Function GetDataTable(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal KeyField As String, ByVal Timeout As Integer, ByVal TableName As String) As DataTable
			Dim DT As New DataTable
			If Not String.IsNullOrEmpty(TableName) Then DT.TableName = TableName
			Using Cmd As SqlCommand = NewCommand(SQL, Conn, Timeout, Nothing), DA As New SqlDataAdapter(Cmd)
				' The connection is already open, so Fill leaves it open.
				DA.Fill(DT)
			End Using
			' KeyField must name a column of the result.
			If Not String.IsNullOrEmpty(KeyField) Then DT.PrimaryKey = New DataColumn() {DT.Columns(KeyField)}
			Return DT
		End Function

		Public Sub ExecStoredProcedure(ByVal SP As SqlDBStoredProc, ByVal Conn As SqlConnection, Optional ByVal ReturnValue As ReturnValueType = ReturnValueType.None, Optional ByVal Timeout As Integer = 30)
			Using Cmd As SqlCommand = NewCommand(SP.Name, Conn, Timeout, Nothing)
				Dim Param As SqlParameter
				Cmd.CommandType = CommandType.StoredProcedure
				For I As Integer = 0 To SP.ParamNames.Length - 1
					' Nothing values become DBNull; the SQL type is inferred from each value.
					Param = Cmd.Parameters.AddWithValue(SP.ParamNames(I), If(SP.ParamValues(I), DBNull.Value))
					If SP.ParamNames(I) = SP.TimeStampFieldName Then
						' Sent as binary(8) in both directions so the value the procedure sets
						' comes back.
						Param.SqlDbType = SqlDbType.Binary
						Param.Size = 8
						Param.Direction = ParameterDirection.InputOutput
					ElseIf SP.ParamNames(I) = SP.IDFieldName Then
						' InputOutput so the ID the procedure assigns is read back after the call.
						Param.Direction = ParameterDirection.InputOutput
					End If
				Next
				Cmd.ExecuteNonQuery()
				' Output values are readable only after the command has run; a NULL left by the
				' procedure comes back as DBNull.
				If SP.TimeStampFieldName IsNot Nothing Then SP.TimeStampFieldValue = Cmd.Parameters(SP.TimeStampFieldName).Value
				If SP.IDFieldName IsNot Nothing Then SP.IDFieldValue = Cmd.Parameters(SP.IDFieldName).Value
			End Using
		End Sub

	End Class

End Namespace
