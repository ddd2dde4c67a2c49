Namespace Global.Sydadex.Base

	''' <summary>
	''' Enumerazioni condivise dalle classi anagrafiche. I codici sono quelli salvati nei campi
	''' smallint del database.
	''' </summary>
	Public Class Enumerati

		Public Enum Lingua As Short
			NotDefined = -1
			NonSpecificata = 0
		End Enum

		' Valida ha il valore di Attiva: solo una tessera attiva è valida
		Public Enum TesseraFid_Stato As Short
			Attiva = 1
			''' <summary>
			''' Because two names share 1, turning the value 1 back into a name, as ToString does,
			''' may give either Attiva or Valida.
			''' </summary>
			Valida = 1
			NonValida = 2
		End Enum

		''' <summary>
		''' Members after Valida number on from 0, so ParamAccumulatoreVuoto is 6; inserting a
		''' member in the middle renumbers every one that follows.
		''' </summary>
		Public Enum TessereFid_AssignManualPointsCheckResult As Short
			Valida = 0
			ParamCodiceTesseraVuoto
			TesseraFidAssignPointsNonTrovata
			TesseraFidAssignPointsNonValida
			ParamPuntiVuoto
			ParamPVVuoto
			ParamAccumulatoreVuoto
		End Enum

		Public Enum TessereFid_LinkCheckResult As Short
			''' <summary>
			''' By the same implicit numbering the last member, ErroreCodificato, is 16.
			''' </summary>
			Completato = 0
			CodiceMadreNonValorizzato
			CodiceFiglioNonValorizzato
			TessereCoincidenti
			TessereFidMadreNonTrovata
			TessereFidMadreNonAttiva
			TessereFidFiglioNonTrovata
			TessereFidFiglioLegataAdAltraCardMadre
			TessereFidMadreInGerarchia
			CodiceTessOldNonValorizzato
			CodiceTessNewNonValorizzato
			TessereFidOldNonTrovata
			TessereFidOldNonAttiva
			TessereFidNewNonTrovata
			TessereFidNewNonAttiva
			TessereFidClienteNonCoincidenti
			ErroreCodificato
		End Enum

		''' <summary>
		''' Codes start at 1, so 0, the default of a Short field, has no name here.
		''' </summary>
		Public Enum TessFidMov_Tipo As Short
			Acquisizione = 1
			AssegnazionePuntiManuali = 2
		End Enum

		Public Enum TessFidMov_Stato As Short
			NonSpecificato = 0
			OK = 1
		End Enum

		Public Enum TessFidMov_ContatoreSaldo As Short
			Totalizzatore = 0
			Saldo_1 = 1
		End Enum

		Public Enum ClienteFid_Sesso As Short
			NonDichiarato = 0
			Uomo = 1
		End Enum

		Public Enum ClienteFid_Professione As Short
			NonDichiarata = 0
		End Enum

		Public Enum ClienteFid_LivelloIstruzione As Short
			NonDichiarato = 0
		End Enum

		Public Enum ClienteFid_StatoCivile As Short
			NonDichiarato = 0
		End Enum

		Public Enum ClienteFid_Titolo As Short
			''' <summary>
			''' Unlike the other ClienteFid enums, the unspecified value is 1; 0 has no name.
			''' </summary>
			NonSpecificato = 1
		End Enum

	End Class

End Namespace
