Imports ExcelDataReader

Namespace Global.Sydadex.Shared

	''' <summary>
	''' Lettura dei fogli di un file Excel (.xls o .xlsx). I nomi dei fogli si indicano con il
	''' $ finale; le colonne si chiamano F1…Fn.
	''' </summary>
	Public Class ExcelFiles

		Private ReadOnly _FileName As String
		Private ReadOnly _HasHeaderRow As Boolean

		Public Sub New(ByVal FileName As String, ByVal HasHeaderRow As Boolean)
			_FileName = FileName
			_HasHeaderRow = HasHeaderRow
			Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
		End Sub

		Public Function SheetExist(ByVal Name As String) As Boolean
			Using Stream As IO.FileStream = IO.File.OpenRead(_FileName), Reader As IExcelDataReader = ExcelReaderFactory.CreateReader(Stream)
				Return MoveToSheet(Reader, Name)
			End Using
		End Function

		''' <summary>
		''' Torna il contenuto del foglio, Nothing se il foglio non esiste. Senza riga di
		''' intestazione anche la prima riga del foglio è tra le righe.
		''' </summary>
		Public Function LoadExcelFileContent(ByVal Name As String) As DataTable
			Using Stream As IO.FileStream = IO.File.OpenRead(_FileName), Reader As IExcelDataReader = ExcelReaderFactory.CreateReader(Stream)
				If Not MoveToSheet(Reader, Name) Then Return Nothing
				Dim DT As New DataTable(Reader.Name)
				For I As Integer = 1 To Reader.FieldCount
					DT.Columns.Add("F" & I)
				Next
				If _HasHeaderRow Then Reader.Read()
				While Reader.Read()
					Dim Values(Reader.FieldCount - 1) As Object
					Reader.GetValues(Values)
					DT.Rows.Add(Values)
				End While
				Return DT
			End Using
		End Function

		' Porta il lettore sul foglio Name (con il $ finale)
		Private Shared Function MoveToSheet(ByVal Reader As IExcelDataReader, ByVal Name As String) As Boolean
			Do
				If Reader.Name = Name.TrimEnd("$"c) Then Return True
			Loop While Reader.NextResult()
			Return False
		End Function

	End Class

End Namespace
