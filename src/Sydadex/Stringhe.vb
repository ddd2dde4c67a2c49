Imports System.Text.RegularExpressions

Namespace Global.Sydadex.Shared

	''' <summary>
	''' Controlli di formato su stringhe.
	''' </summary>
	Public Class Stringhe

		''' <summary>
		''' Un numero vuoto va bene; altrimenti cifre, con un + iniziale facoltativo e i
		''' separatori spazio, punto, trattino, barra e parentesi.
		''' </summary>
		Public Shared Function ISNumTelOK(ByVal Number As String) As Boolean
			Return String.IsNullOrEmpty(Number) OrElse Regex.IsMatch(Number, "^\+?[0-9][0-9 ./()-]*$")
		End Function

		''' <summary>
		''' Un indirizzo vuoto va bene se non è obbligatorio; altrimenti una sola @ tra una
		''' parte locale e un dominio con almeno un punto.
		''' </summary>
		Public Shared Function EMailAddressISOK(ByVal Address As String, ByVal Required As Boolean) As Boolean
			If String.IsNullOrEmpty(Address) Then Return Not Required
			Return Regex.IsMatch(Address, "^[^@\s]+@[^@\s.]+(\.[^@\s.]+)+$")
		End Function

	End Class

End Namespace
