Namespace Global.Sydadex.Shared

	''' <summary>
	''' Log applicativo: ogni chiamata scrive una riga tramite System.Diagnostics.Trace.
	''' </summary>
	Public Class Log

		Public Enum LevelType
			Debug
			Info
			Warning
			Err
			Audit
		End Enum

		Public Enum LoggerType
			[DEFAULT]
			Tracer
			Debugger
			FullEventLog
			Database
		End Enum

		Public Shared Sub WriteLog(ByVal Level As LevelType, ByVal Logger As LoggerType, Optional ByVal Message As String = Nothing, Optional ByVal Ex As Exception = Nothing, Optional ByVal Extra As Object = Nothing)
			' Level and Logger are written by name, as in [Warning] Database: followed by the
			' message after a millisecond timestamp; Logger only labels the line, and every call
			' goes to Trace.
			Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}: {3}", Now, Level, Logger, Message)
			If Ex IsNot Nothing Then Line &= " " & Ex.ToString
			If Extra IsNot Nothing Then Line &= " " & Extra.ToString
			Diagnostics.Trace.WriteLine(Line)
		End Sub

		Public Shared Sub WriteSPLog(ByVal Level As LevelType, ByVal Logger As LoggerType, ByVal Title As String, ByVal ParamNames() As String, ByVal ParamValues() As Object, ByVal Extra As Object)
			Dim Params As New List(Of String)
			For I As Integer = 0 To ParamNames.Length - 1
				' ParamValues needs at least as many items as ParamNames; names {@ID} and values
				' {5} give @ID = '5', and a Nothing value gives ''.
				Params.Add(String.Format("{0} = '{1}'", ParamNames(I), ParamValues(I)))
			Next
			WriteLog(Level, Logger, Title & " " & String.Join(", ", Params), Nothing, Extra)
		End Sub

	End Class

End Namespace
