Imports System.Collections.ObjectModel
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag
Imports Sydadex.Shared.Log

''' <summary>
''' Manages fidelity cards. Cards are stored in table TesseraFidelity and read through view
''' viewTesseraFidelity, and the customer ID is kept encrypted with the pass phrase given to the
''' constructor. Reads build SQL text around a "tmp" CTE that decrypts the customer ID with
''' DECRYPTBYPASSPHRASE into IDClienteFidEncoded and left-joins ClienteFidelity on it, so callers'
''' Filter and Sort text can use those columns. Whole-card inserts and updates go through stored
''' procedures that receive the pass phrase and hand back a row timestamp, which UpdItem returns as
''' the original timestamp. Cards form a mother/daughter tree through IDTessFidMadre, and
''' ActivateLink and Replace check codes, states, customers and that tree (via
''' ElencoIDTessFidFiglie) before saving with UpdItem.
''' </summary>
Public Class TessereFid
	Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' In-memory image of one card row. The fields from DescrStato onward are filled only by
    ''' GetItem from the view and the customer join, and AddItem and UpdItem never send them.
    ''' </summary>
    Public Structure TesseraFid
		''' <summary>
		''' -1 means the card is not stored yet. AddItem overwrites it with the ID returned by the
		''' insert procedure.
		''' </summary>
		Public ID As Integer
		Public Codice As String
		Public IDCategoriaTessFid As Integer
		Public IDCircuitoTessFid As Integer
		''' <summary>
		''' Stored as CodStato and sent to the procedures as the enum's number in text form.
		''' </summary>
		Public Stato As TesseraFid_Stato
		''' <summary>
		''' Held decrypted in memory and encrypted in the database. -1 means no customer, which is
		''' also the value Dissocia writes.
		''' </summary>
		Public IDClienteFid As Integer
		Public IDPV As Integer
		''' <summary>
		''' -1 means the card has no mother. Otherwise it holds the ID of the card this one is
		''' linked under, or was replaced by in Replace.
		''' </summary>
		Public IDTessFidMadre As Integer
		Public DataEmissione As Date
		Public DataPrimaSpesa As Date
		Public DataUltimaSpesa As Date
		Public DataCreazione As Date
		Public DataScadenza As Date
		Public Modificato As Boolean
        Public Nota As String

        ' non persistenti
        Public TimeStamp As Object
        ''' <summary>
        ''' Localized state text, produced by ufnGetLocDescrInfoComune for the Lingua passed to
        ''' GetItem.
        ''' </summary>
        Public DescrStato As String
		Public DescrCategoria As String
		Public DescrCircuito As String
		Public DescrPV As String
		Public CodCategoria As String
		Public CodCircuito As String
		Public CodPV As String
		Public Cognome As String
		Public Nome As String
		Public CodTessFidMadre As String

        ''' <summary>
        ''' A structure's New leaves zeros and Nothing, so this sets the -1 ID sentinels that the
        ''' rest of the class tests for, a fixed placeholder date and empty strings. GetItem calls
        ''' it first so that a card that is not found comes back with ID -1.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            IDCategoriaTessFid = -1
            IDCircuitoTessFid = -1
            Stato = TesseraFid_Stato.Attiva
            IDClienteFid = -1
            IDPV = -1
            IDTessFidMadre = -1
            DataEmissione = #1/1/1900#
            DataPrimaSpesa = #1/1/1900#
            DataUltimaSpesa = #1/1/1900#
            DataCreazione = #1/1/1900#
            DataScadenza = #1/1/1900#
            Modificato = False
            Nota = String.Empty

            TimeStamp = Nothing
            DescrStato = String.Empty
            DescrCategoria = String.Empty
            DescrCircuito = String.Empty
            DescrPV = String.Empty
            CodCategoria = String.Empty
            CodCircuito = String.Empty
            CodPV = String.Empty
            Cognome = String.Empty
            Nome = String.Empty
            CodTessFidMadre = String.Empty
        End Sub

    End Structure

    ' Dichiarazione parametro item 
	' ****************************************************************
	Private ReadOnly _strPassPhrase As String = String.Empty

    ''' <summary>
    ''' Creates a batch of NumTessere cards with one call to uspGeneraTessereFidelity, starting from
    ''' ProgressivoIniziale and using the constant prefix. It passes 360 as the last argument, the
    ''' same value the long reads use.
    ''' </summary>
    Public Sub GeneraPacchettoTessere(ByVal IDPV As Integer, ByVal IDCircuitoTessFid As Integer, ByVal IDCategoriaTessFid As Integer, ByVal ProgressivoIniziale As Integer, ByVal NumTessere As Integer, ByVal PrefissoCostante As String, ByVal DataCreazione As Date, ByVal AnniValidita As Byte)
		Dim oSPDef As New SqlDBStoredProc("uspGeneraTessereFidelity")
		With oSPDef
			' Names and values are matched by position, so both arrays must keep the same order.
			' The code length is fixed at 13, the check-digit flag is always True, and the pass
			' phrase lets the procedure encrypt what it stores.
			.ParamNames = New String() {"@IDPV", "@IDCircuitoTessFid", "@IDCategoriaTessFid", "@ProgIniziale", "@NumTessere", "@LenghtCodTess", "@PrefCostante", "@FLWithCheckDigit", "@DataCreazione", "@AnniValidita", "@PassPhrase"}
			.ParamValues = New Object() {IDPV, IDCircuitoTessFid, IDCategoriaTessFid, ProgressivoIniziale, NumTessere, 13, PrefissoCostante, True, DataCreazione, AnniValidita, _strPassPhrase}
		End With
		_MSSqlServer.ExecStoredProcedure(oSPDef, _DBConn, , 360)
	End Sub

	''' <summary>
	''' Collects every descendant of IDTessFid, breadth first, not including IDTessFid itself.
	''' ProcCollection is a work queue that starts with the root, and posIdProc points at the next
	''' entry to expand. Each pass appends that entry's children to both the queue and the result.
	''' The loop ends once the index passes the end of the queue. Example: A has daughters B and C,
	''' and B has D. Expanding A adds B and C, expanding B adds D, and C and D add nothing, so the
	''' result is B, C, D.
	''' </summary>
	Public Function ElencoIDTessFidFiglie(ByVal IDTessFid As Integer) As Collection(Of Integer)
		Dim ret As New Collection(Of Integer)
		Dim ProcCollection As New Collection(Of Integer) From {IDTessFid}
		Dim tessDT As DataTable, IDTessFidFiglia As Integer, posIdProc As Integer = 0
		Do
			' Fetches only the direct children of the current queue entry, through ItemList's tmp
			' CTE.
			tessDT = ItemList(New String() {"IDTessFid", "IDTessFidMadre"}, String.Format("{0} = {1}", "IDTessFidMadre", ProcCollection.Item(posIdProc)))
			For ri As Integer = 0 To tessDT.Rows.Count - 1
				IDTessFidFiglia = CInt(tessDT.Rows(ri)("IDTessFid"))
				ProcCollection.Add(IDTessFidFiglia)
				ret.Add(IDTessFidFiglia)
			Next ri
			posIdProc += 1
		Loop While posIdProc <= ProcCollection.Count - 1

		Return ret
	End Function

    ''' <summary>
    ''' Resolves both card codes and checks, in a fixed order, that they are given, distinct,
    ''' existing and that the mother is active. The first check that fails decides which result is
    ''' returned. The remaining checks and the write are left to the private overload.
    ''' </summary>
    Public Function ActivateLink(ByVal MotherCardCode As String, ByVal DaughterCardCode As String, Optional Nota As String = Nothing) As TessereFid_LinkCheckResult

        ' controllo parametri
        If String.IsNullOrEmpty(MotherCardCode) Then
            Return TessereFid_LinkCheckResult.CodiceMadreNonValorizzato
        End If

        If String.IsNullOrEmpty(DaughterCardCode) Then
            Return TessereFid_LinkCheckResult.CodiceFiglioNonValorizzato
        End If

        ' Codes that differ only by surrounding spaces count as the same card, but the codes are
        ' passed to GetItemID untrimmed.
        If MotherCardCode.Trim = DaughterCardCode.Trim Then
            Return TessereFid_LinkCheckResult.TessereCoincidenti
        End If

        Dim TessMadre As New TesseraFid
        ' -1 from GetItemID is treated as an unknown code.
        TessMadre.ID = GetItemID(MotherCardCode)

        If TessMadre.ID = -1 Then
            Return TessereFid_LinkCheckResult.TessereFidMadreNonTrovata
        End If

        ' recupero Tessera Madre
        TessMadre = GetItem(TessMadre.ID)

        ' chk stato tessera padre
        If TessMadre.Stato <> TesseraFid_Stato.Attiva Then
            ' Only the mother's state is checked here; the daughter's state is not tested anywhere
            ' on this path.
            Return TessereFid_LinkCheckResult.TessereFidMadreNonAttiva
        End If

        ' recupero Tessera da sostituire e chk se esiste
        Dim TessFiglio As New TesseraFid
        ' The daughter is looked up only after the mother has passed its checks, so a bad mother
        ' is reported first even if the daughter code is also wrong.
        TessFiglio.ID = GetItemID(DaughterCardCode)
        If TessFiglio.ID = -1 Then
            Return TessereFid_LinkCheckResult.TessereFidFiglioNonTrovata
        End If

        ' recupero Tessera Figlio
        TessFiglio = GetItem(TessFiglio.ID)

        ' Both cards were just read with GetItem, so the daughter carries the current timestamp
        ' that UpdItem needs.
        Return ActivateLink(TessMadre, TessFiglio, Nota)

    End Function

    ''' <summary>
    ''' Refuses the link if the daughter already belongs to another mother or if it would create a
    ''' cycle. Otherwise it stores the mother ID on the daughter only; the mother row is never
    ''' written.
    ''' </summary>
    Private Function ActivateLink(ByRef MotherCard As TesseraFid, ByRef DaughterCard As TesseraFid, Optional Nota As String = Nothing) As TessereFid_LinkCheckResult

        If Nota Is Nothing Then Nota = String.Empty

        ' chk se la tessera figlio è già utilizzata con altra madre
        '-e*	Madre non attiva...							no
        '-e*	Figlio non attivo.......check stato.					si
        '-e*	Figlio legato ad una madre	(IDTessFidMadre diverso da null)		no..tranne che non ci sia….pari e patta
        '-e*	Madre con padre in gerarchia.	sola….per evitare i cicli 			no
        If DaughterCard.IDTessFidMadre <> -1 AndAlso Not DaughterCard.IDTessFidMadre = MotherCard.ID Then
            ' A daughter already linked to this same mother is not rejected. It falls through and
            ' returns Completato without any write.
            Return TessereFid_LinkCheckResult.TessereFidFiglioLegataAdAltraCardMadre
        End If

        ' If the mother is among the daughter's descendants, linking would close a loop. Example:
        ' D is M's mother and the call asks to put D under M; the descendants of D include M, so
        ' the link is refused. Keeping loops out is what lets ElencoIDTessFidFiglie terminate.
        Dim ChildList As Collection(Of Integer) = ElencoIDTessFidFiglie(DaughterCard.ID)
        If ChildList IsNot Nothing AndAlso ChildList.Count > 0 AndAlso ChildList.IndexOf(MotherCard.ID) <> -1 Then
            Return TessereFid_LinkCheckResult.TessereFidMadreInGerarchia
        End If

        ' aggiornamento tessere
        If DaughterCard.IDTessFidMadre = -1 Then
            ' Reached only for an unlinked daughter. The note is overwritten and Modificato is set
            ' before the single UpdItem call.
            DaughterCard.IDTessFidMadre = MotherCard.ID
            DaughterCard.Nota = Nota
            DaughterCard.Modificato = True
            UpdItem(DaughterCard)
        End If

        Return TessereFid_LinkCheckResult.Completato
    End Function

    ''' <summary>
    ''' Retires OldCardCode in favour of NewCardCode. The old card becomes a daughter of the new one
    ''' and is set to NonValida, and the new card takes over the old card's customer if it has none.
    ''' Any exception is logged to both loggers and turned into ErroreCodificato, so callers never
    ''' see it.
    ''' </summary>
    Public Function Replace(ByVal OldCardCode As String, ByVal NewCardCode As String, Optional Nota As String = Nothing) As TessereFid_LinkCheckResult

        Try
            WriteLog(LevelType.Info, LoggerType.DEFAULT, String.Format("Sostituzione tessera '{0}' con '{1}'.", OldCardCode, NewCardCode))

            ' controllo parametri
            If String.IsNullOrEmpty(OldCardCode) Then
                Return TessereFid_LinkCheckResult.CodiceTessOldNonValorizzato
            End If
            If String.IsNullOrEmpty(NewCardCode) Then
                Return TessereFid_LinkCheckResult.CodiceTessNewNonValorizzato
            End If

            If OldCardCode.Trim = NewCardCode.Trim Then
                Return TessereFid_LinkCheckResult.TessereCoincidenti
            End If

            ' An empty or missing note is replaced by one that names the new card code.
            If String.IsNullOrEmpty(Nota) Then Nota = String.Format("Sostituzione con tessera '{0}'", NewCardCode)

            ' recupero Tessera Madre e chk se esiste
            Dim TessOld As New TesseraFid
            TessOld.ID = GetItemID(OldCardCode)
            If TessOld.ID = -1 Then
                Return TessereFid_LinkCheckResult.TessereFidOldNonTrovata
            End If
            ' GetItem fills Stato, the customer and the timestamp that the checks and UpdItem
            ' below need.
            TessOld = GetItem(TessOld.ID)

            ' chk stato tessera madre
            If TessOld.Stato <> TesseraFid_Stato.Attiva Then
                Return TessereFid_LinkCheckResult.TessereFidOldNonAttiva
            End If

            ' recupero Tessera Figlio e chk se esiste
            Dim TessNew As New TesseraFid
            TessNew.ID = GetItemID(NewCardCode)
            If TessNew.ID = -1 Then
                Return TessereFid_LinkCheckResult.TessereFidNewNonTrovata
            End If
            TessNew = GetItem(TessNew.ID)

            ' chk stato tessera figlio
            If TessNew.Stato <> TesseraFid_Stato.Attiva Then
                Return TessereFid_LinkCheckResult.TessereFidNewNonAttiva
            End If

            ' aggiorno in automatico il cliente di TessNew, se non è assegnato ad un cliente
            ' (saved below, once every check has passed)
            Dim TessNewSenzaCliente As Boolean = (TessNew.IDClienteFid = -1)
            ' The customer is copied only in memory here. It is saved just before the old card is
            ' updated, after every later check has passed, so a refused replacement leaves the new
            ' card's customer as it was.
            If TessNewSenzaCliente Then
                TessNew.IDClienteFid = TessOld.IDClienteFid
            End If

            ' chk che i codici IDClienteFid di TessOld e TessNew siano uguali
            If TessOld.IDClienteFid <> TessNew.IDClienteFid Then
                ' After the copy, this fails only when both cards had customers and they differ.
                ' Example: old 7 and new -1 gives new 7, which passes; old 7 and new 9 fails; old
                ' -1 and new -1 passes.
                Return TessereFid_LinkCheckResult.TessereFidClienteNonCoincidenti
            End If

            ' chk che TessOld non sia già linkata ad un padre diverso (TessNew)
            If TessOld.IDTessFidMadre <> -1 AndAlso Not TessOld.IDTessFidMadre = TessNew.ID Then
                ' An old card already linked under this same new card is allowed through and gets
                ' no second update.
                Return TessereFid_LinkCheckResult.TessereFidFiglioLegataAdAltraCardMadre
            End If

            ' chk che TessNew non si già ascendente di TessOld con problema di gerarchia
            Dim ChildList As Collection(Of Integer) = ElencoIDTessFidFiglie(TessOld.ID)
            ' If the new card is already below the old one, making it the old card's mother would
            ' close a loop.
            If ChildList IsNot Nothing AndAlso ChildList.Count > 0 AndAlso ChildList.IndexOf(TessNew.ID) <> -1 Then
                Return TessereFid_LinkCheckResult.TessereFidMadreInGerarchia
            End If

            ' aggiornamento tessere
            If TessNewSenzaCliente Then UpdItem(TessNew)
            ' These are separate update calls. If the old card's update throws after the new card
            ' was saved, the catch returns ErroreCodificato and the new card's customer change
            ' stays saved.
            If TessOld.IDTessFidMadre = -1 Then
                TessOld.IDTessFidMadre = TessNew.ID
                TessOld.Nota = Nota
                ' The old card is marked invalid as part of the same update that links it, so an
                ' old card that is already linked keeps its state.
                TessOld.Stato = TesseraFid_Stato.NonValida
                TessOld.Modificato = True
                UpdItem(TessOld)
            End If

        Catch ex As Exception
            ' The message goes to the default log, and the full exception is sent to the event log
            ' on the next line.
            WriteLog(LevelType.Err, LoggerType.DEFAULT, ex.Message)
            WriteLog(LevelType.Err, LoggerType.FullEventLog, Nothing, ex)
            Return TessereFid_LinkCheckResult.ErroreCodificato
        End Try

        Return TessereFid_LinkCheckResult.Completato
	End Function

    ''' <summary>
    ''' Returns the decrypted customer ID of the card with this code, or -1 when no card matches or
    ''' the value is NULL. -1 is also what a dissociated card decrypts to, so the two cases cannot
    ''' be told apart. A Nothing code is searched as an empty string, and single quotes are doubled
    ''' before the code is put into the SQL.
    ''' </summary>
    Public Function GetItemIDClienteFid(ByVal Codice As String) As Integer
        Dim sqlString As String, res As Object

        ' Decrypting to VARCHAR(10) and then casting to INT expects the stored value to be the
        ' text form of an integer, like the '-1' that Dissocia encrypts.
        sqlString = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "viewTesseraFidelity", "IDClienteFid")
        res = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", sqlString, "viewTesseraFidelity", "Codice", If(Codice, String.Empty).Replace("'", "''")), _DBConn)

        If res IsNot Nothing AndAlso Not IsDBNull(res) Then
            Return CInt(res)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Lists card IDs from the base table. The tmp CTE exposes every table column plus the
    ''' decrypted IDClienteFidEncoded, so Filter and Sort can use either. Both are appended as raw
    ''' SQL. Example: TopN 5 with Filter "IDPV = 3" gives "...SELECT TOP 5 IDTessFid FROM tmp WHERE
    ''' IDPV = 3".
    ''' </summary>
    Public Overrides Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional TopN As Integer = 0) As Collection(Of Integer)
		Dim sqlString As String = String.Empty
        Dim sqlStringIDClienteFidEncoded As String = String.Empty
        Dim IDslist As New Collection(Of Integer)

        sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "IDClienteFid")
        sqlString = String.Format("WITH tmp As (SELECT {0}.*, {1} AS {2} FROM {3}) SELECT {4}{5} FROM tmp ", "TesseraFidelity", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded", "TesseraFidelity", If(TopN > 0, String.Format("TOP {0} ", TopN), String.Empty), "IDTessFid")
        If Not String.IsNullOrEmpty(Filter) Then sqlString &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then sqlString &= " ORDER BY " & Sort

		' Using closes the reader even if a conversion in the loop throws.
		Using myDRD As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sqlString, _DBConn, CommandBehavior.SingleResult, 360)
			Do While myDRD.Read = True
				IDslist.Add(CInt(myDRD("IDTessFid")))
			Loop
		End Using

		Return IDslist
	End Function


	''' <summary>
	''' Reads one card by ID from the view, together with the decrypted customer ID, the joined
	''' customer columns and the state description localized for Lingua. A missing customer yields
	''' Nome 'Cliente' and Cognome 'Fidelity'. If no row matches, the SetDefault values come back,
	''' with ID -1.
	''' </summary>
	Public Function GetItem(ByVal IDTessFid As Integer, Optional Lingua As Lingua = Lingua.NotDefined) As TesseraFid
        Dim sqlString As String = String.Empty
		Dim sqlStringIDClienteFidEncoded As String = String.Empty
		Dim myReader As SqlClient.SqlDataReader
		Dim getTessera As New TesseraFid

		' volutamente la vista viewTesseraFidelity non contiene il campo IDClienteFid
		sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "viewTesseraFidelity", "IDClienteFid")
		' {3:D} writes the Lingua enum as its number, which is the language argument of
		' ufnGetLocDescrInfoComune.
		sqlString = String.Format("SELECT {0}.*, {1} AS {2}, dbo.ufnGetLocDescrInfoComune({3:D}, 22, {4})", "viewTesseraFidelity", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded", Lingua, "CodStato") &
					String.Format(" AS {0}, ", "DescrStatoTessFid") &
					String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", "ClienteFidelity", "Codice", "CodiceClienteFid") &
					String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", "ClienteFidelity", "Nome", "Nome") &
					String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", "ClienteFidelity", "Cognome", "Cognome") &
					String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", "ClienteFidelity", "DataNascita", "DataNascita") &
					String.Format("From {0} ", "viewTesseraFidelity") &
					String.Format("LEFT JOIN {0} ON {1}.{2} = {3} ", "ClienteFidelity", "ClienteFidelity", "IDClienteFid", sqlStringIDClienteFidEncoded) &
					String.Format("WHERE {0} = {1} ", "IDTessFid", IDTessFid)

		myReader = _MSSqlServer.ExecuteReader(sqlString, _DBConn, CommandBehavior.SingleResult, 360)

		' getTessera was made with New, so without this call a missing card would come back with
		' ID 0 instead of -1.
		getTessera.SetDefault()

		Try
			If myReader.Read = True Then
				getTessera.ID = CInt(myReader("IDTessFid"))
				getTessera.Codice = myReader("Codice").ToString
				getTessera.IDCategoriaTessFid = CInt(myReader("IDCategoriaTessFid"))
				getTessera.IDCircuitoTessFid = CInt(myReader("IDCircuitoTessFid"))
				' CodStato is read through Short and stored in the state enum.
				getTessera.Stato = CShort(myReader("CodStato"))
				' The customer comes from the decrypted alias, not from the encrypted column.
				getTessera.IDClienteFid = CInt(myReader("IDClienteFidEncoded"))
				getTessera.IDPV = CInt(myReader("IDPV"))
				' CInt throws on DBNull, so the view must give -1, not NULL, for a card without a
				' mother.
				getTessera.IDTessFidMadre = CInt(myReader("IDTessFidMadre"))
				getTessera.DataEmissione = CDate(myReader("DataEmissione"))
				getTessera.DataPrimaSpesa = CDate(myReader("DataPrimaSpesa"))
				getTessera.DataUltimaSpesa = CDate(myReader("DataUltimaSpesa"))
				getTessera.DataCreazione = CDate(myReader("DataCreazione"))
				getTessera.DataScadenza = CDate(myReader("DataScadenza"))
				getTessera.Modificato = CBool(myReader("FLModificato"))
				getTessera.Nota = myReader("Nota").ToString
                ' The row timestamp read here is what UpdItem later sends as the original value.
                getTessera.TimeStamp = myReader("TimeStampCol")

                getTessera.DescrStato = myReader("DescrStatoTessFid").ToString
                getTessera.DescrCategoria = myReader("DescrCatTessFid").ToString
                getTessera.DescrCircuito = myReader("DescrCircuitoTessFid").ToString
                getTessera.DescrPV = myReader("DescrPV").ToString
                getTessera.CodCategoria = myReader("CodCatTessFid").ToString
                getTessera.CodCircuito = myReader("CodCircuitoTessFid").ToString
                getTessera.CodPV = myReader("CodPV").ToString
                getTessera.Cognome = myReader("Cognome").ToString
                getTessera.Nome = myReader("Nome").ToString
                getTessera.CodTessFidMadre = myReader("CodTessFidMadre").ToString

            End If
		Finally
			' Closed in Finally because, unlike the other readers here, this one is not in a Using
			' block.
			myReader.Close()
		End Try

		Return getTessera
	End Function

    ''' <summary>
    ''' Inserts the card with uspInsTesseraFidelity. The constructor is also given the timestamp and
    ''' ID parameter names, and their array slots carry DBNull and -1. After the call, the new ID
    ''' and timestamp are copied back into the caller's Item through ByRef.
    ''' </summary>
    Public Sub AddItem(ByRef Item As TesseraFid)
        Dim oSPDef As New SqlDBStoredProc("uspInsTesseraFidelity", "@TimeStampCol", "@IDTessFid")

        With oSPDef
            .ParamNames = New String() {"@Codice", "@IDCategoriaTessFid", "@IDCircuitoTessFid", "@CodStato", "@IDClienteFid", "@IDPV", "@IDTessFidMadre", "@DataEmissione", "@DataPrimaSpesa", "@DataUltimaSpesa", "@DataCreazione", "@DataScadenza", "@FLModificato", "@Nota", "@PassPhrase", "@TimeStampCol", "@IDTessFid"}
            ' ToString("D") sends the state as its number in text form, matching the CodStato
            ' column that GetItem reads.
            .ParamValues = New Object() {Item.Codice, Item.IDCategoriaTessFid, Item.IDCircuitoTessFid, Item.Stato.ToString("D"), Item.IDClienteFid, Item.IDPV, Item.IDTessFidMadre, Item.DataEmissione, Item.DataPrimaSpesa, Item.DataUltimaSpesa, Item.DataCreazione, Item.DataScadenza, Item.Modificato, Item.Nota, _strPassPhrase, DBNull.Value, -1}
        End With
        _MSSqlServer.ExecStoredProcedure(oSPDef, _DBConn, , 360)
        Item.ID = CInt(oSPDef.IDFieldValue)
        Item.TimeStamp = oSPDef.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As TesseraFid)
        Dim oSPDef As New SqlDBStoredProc("uspUpdTesseraFidelity", "@TimeStampCol")

        With oSPDef
            .ParamNames = New String() {"@IDTessFid", "@Codice", "@IDCategoriaTessFid", "@IDCircuitoTessFid", "@CodStato", "@IDClienteFid", "@IDPV", "@IDTessFidMadre", "@DataEmissione", "@DataPrimaSpesa", "@DataUltimaSpesa", "@DataCreazione", "@DataScadenza", "@FLModificato", "@Nota", "@PassPhrase", "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.Codice, Item.IDCategoriaTessFid, Item.IDCircuitoTessFid, Item.Stato.ToString("D"), Item.IDClienteFid, Item.IDPV, Item.IDTessFidMadre, Item.DataEmissione, Item.DataPrimaSpesa, Item.DataUltimaSpesa, Item.DataCreazione, Item.DataScadenza, Item.Modificato, Item.Nota, _strPassPhrase, Item.TimeStamp, DBNull.Value}
        End With
        _MSSqlServer.ExecStoredProcedure(oSPDef, _DBConn, , 360)
        ' Without this refresh, a second UpdItem with the same Item would send a timestamp that is
        ' out of date.
        Item.TimeStamp = oSPDef.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Returns only the opening "WITH tmp As (...)" clause. Callers must append a SELECT ... FROM
    ''' tmp. tmp has all view columns, IDClienteFidEncoded, the customer code, names and birth date
    ''' with fallbacks, and the localized state description.
    ''' </summary>
    Private Function GetSqlSelect(Optional ByVal Lingua As Lingua = Lingua.NotDefined) As String
		Dim strSQL As String, selectFields(), joinFields() As String
		Dim sqlStringIDClienteFidEncoded As String = String.Empty

		' volutamente la vista viewTesseraFidelity non contiene il campo IDClienteFid
		sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "viewTesseraFidelity", "IDClienteFid")

		selectFields = {String.Format("{0}.*", "viewTesseraFidelity"), String.Format("{0} AS {1}", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded"), String.Format("ISNULL({0}.{1}, -1) AS {2}", "ClienteFidelity", "Codice", "CodiceClienteFid"), String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}", "ClienteFidelity", "Nome", "Nome"), String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}", "ClienteFidelity", "Cognome", "Cognome"), String.Format("ISNULL({0}.{1}, '19000101') AS {2}", "ClienteFidelity", "DataNascita", "DataNascita"), String.Format("dbo.ufnGetLocDescrInfoComune({0:D}, 22, {1}) AS {2}", Lingua, "CodStato", "DescrStatoTessFid")}
		joinFields = {String.Format("LEFT JOIN {0} On {1}.{2} = {3}", "ClienteFidelity", "ClienteFidelity", "IDClienteFid", sqlStringIDClienteFidEncoded)}

		' joinFields has one element, so String.Join adds no comma.
		strSQL = String.Format("WITH tmp As (SELECT {0} FROM {1} {2})", String.Join(",", selectFields), "viewTesseraFidelity", String.Join(",", joinFields))

		Return strSQL
	End Function

	''' <summary>
	''' Masks the pass phrase in SQL text before it is logged. The empty check is needed because
	''' String.Replace rejects an empty search string.
	''' </summary>
	Private Function NascondiPassPhrase(ByVal sql As String) As String
		If String.IsNullOrEmpty(sql) OrElse String.IsNullOrEmpty(_strPassPhrase) Then Return sql
		Return sql.Replace(_strPassPhrase, "***")
	End Function

	''' <summary>
	''' Runs a select over GetSqlSelect's tmp CTE. A missing or empty Fields array selects *, and
	''' Filter and Sort are appended as raw SQL. The result is a DataTable built around the
	''' IDTessFid key column, with the optional table name.
	''' </summary>
	Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional ByVal Lingua As Lingua = Lingua.NotDefined, Optional DataTableName As String = Nothing) As DataTable
		Dim sqlString As String

		sqlString = String.Format("{0} SELECT {1} FROM tmp ", GetSqlSelect(Lingua), If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)))
		If Not String.IsNullOrEmpty(Filter) Then sqlString &= " WHERE " & Filter
		If Not String.IsNullOrEmpty(Sort) Then
			sqlString &= " ORDER BY " & Sort
		End If

        Return _MSSqlServer.GetDataTable(sqlString, _DBConn, "IDTessFid", 360, DataTableName)

    End Function

	''' <summary>
	''' Counts cards with its own CTE over the base table. Filter can use only the columns this
	''' select produces: IDTessFid, IDClienteFidEncoded, CodiceClienteFid, Nome, Cognome and
	''' DataNascita.
	''' </summary>
	Public Overrides Function Count(Optional Filter As String = Nothing) As Integer
		Dim sqlString As String, res As Object, joinFields() As String, sqlStringIDClienteFidEncoded As String = String.Empty

		sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "TesseraFidelity", "IDClienteFid")
		sqlString = String.Format("SELECT {0}.{1}, {2} AS {3}, ", "TesseraFidelity", "IDTessFid", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded") &
					String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", "ClienteFidelity", "Codice", "CodiceClienteFid") &
					String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", "ClienteFidelity", "Nome", "Nome") &
					String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", "ClienteFidelity", "Cognome", "Cognome") &
					String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", "ClienteFidelity", "DataNascita", "DataNascita") &
					String.Format("From {0} ", "TesseraFidelity")

		joinFields = {String.Format("LEFT JOIN {0} ON {1}.{2} = {3}", "ClienteFidelity", "ClienteFidelity", "IDClienteFid", sqlStringIDClienteFidEncoded)}
		sqlString &= String.Join(",", joinFields)
		' The WHERE is added after the CTE, so it filters the rows of tmp that COUNT(*) sees.
		sqlString = String.Format("WITH tmp AS ({0}) SELECT COUNT(*) FROM tmp", sqlString)
		If Not String.IsNullOrEmpty(Filter) Then sqlString &= " WHERE " & Filter

		res = _MSSqlServer.ExecuteScalar(sqlString, _DBConn)
		Return CInt(res)
	End Function

	''' <summary>
	''' Counts the rows matching Filter over GetSqlSelect's CTE and returns how many pages of
	''' MaxPageRows they fill, rounding up. Example: 25 rows with 10 per page gives 2 plus 1 for the
	''' remainder, so 3; 20 rows gives 2; 0 rows gives 0. With rows present, a MaxPageRows of 0
	''' makes the integer division throw.
	''' </summary>
	Public Overrides Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
		Dim sqlString As String, recCount As Integer, res As Object, PageCount As Integer = 0

		sqlString = String.Format("{0} SELECT COUNT(*) FROM tmp ", GetSqlSelect())
		If Not String.IsNullOrEmpty(Filter) Then sqlString = String.Format("{0} WHERE {1}", sqlString, Filter)

		' The SQL contains the pass phrase literally, so it is masked before it goes to the debug
		' log.
		WriteLog(LevelType.Debug, LoggerType.DEFAULT, String.Format("TessereFidelity.GetPageCount: '{0}'", NascondiPassPhrase(sqlString)))

		res = _MSSqlServer.ExecuteScalar(sqlString, _DBConn)
		recCount = CInt(res)

		If recCount > 0 Then
			PageCount = recCount \ MaxPageRows
			If recCount Mod MaxPageRows <> 0 Then PageCount += 1
			If PageCount = 0 AndAlso recCount <> 0 Then PageCount = 1
		End If

		Return PageCount
	End Function

	''' <summary>
	''' Returns the IDs on one 1-based page. tmp holds the view plus the customer columns. tmp2
	''' applies Filter and numbers the remaining rows with ROW_NUMBER in Sort order, which defaults
	''' to Codice. The outer query keeps the row numbers of the requested page.
	''' </summary>
	Public Overrides Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Collection(Of Integer)
		Dim sqlString As String, actualRow As Integer, endRow As Integer
		Dim inTmpSelect As String, outTmpSelect As String, joinFields() As String, sqlStringIDClienteFidEncoded As String = String.Empty

		sqlStringIDClienteFidEncoded = String.Format("CAST(CAST(DECRYPTBYPASSPHRASE('{0}', {1}.{2}) AS VARCHAR(10)) AS INT)", _strPassPhrase, "viewTesseraFidelity", "IDClienteFid")
		inTmpSelect = String.Format("SELECT {0}.*, {1} AS {2},", "viewTesseraFidelity", sqlStringIDClienteFidEncoded, "IDClienteFidEncoded") &
					String.Format("ISNULL({0}.{1}, '-1') AS {2}, ", "ClienteFidelity", "Codice", "CodiceClienteFid") &
					String.Format("ISNULL({0}.{1}, 'Cliente') AS {2}, ", "ClienteFidelity", "Nome", "Nome") &
					String.Format("ISNULL({0}.{1}, 'Fidelity') AS {2}, ", "ClienteFidelity", "Cognome", "Cognome") &
					String.Format("ISNULL({0}.{1}, '19000101') AS {2} ", "ClienteFidelity", "DataNascita", "DataNascita") &
					String.Format("From {0} ", "viewTesseraFidelity")

		joinFields = {String.Format("LEFT JOIN {0} ON {1}.{2} = {3}", "ClienteFidelity", "ClienteFidelity", "IDClienteFid", sqlStringIDClienteFidEncoded)}
		inTmpSelect &= String.Join(",", joinFields)

		If String.IsNullOrEmpty(Sort) Then Sort = "Codice"
		outTmpSelect = String.Format("SELECT {0}, ROW_NUMBER() OVER (ORDER BY {1}) AS RowNum FROM tmp", "IDTessFid", Sort)
		' Filtering happens before numbering, so pages are counted over the matching rows only.
		If Not String.IsNullOrEmpty(Filter) Then outTmpSelect &= " WHERE " & Filter

		' Example: PageNumber 3 with MaxPageRows 20 gives rows 41 through 60.
		actualRow = MaxPageRows * (PageNumber - 1) + 1
		endRow = actualRow + MaxPageRows - 1

		sqlString = String.Format("WITH tmp AS ({0}), tmp2 AS ({1}) SELECT {2} FROM tmp2 WHERE RowNum BETWEEN {3} AND {4} ORDER BY RowNum", inTmpSelect, outTmpSelect, "IDTessFid", actualRow, endRow)

		' Logged with the pass phrase masked, like GetPageCount.
		WriteLog(LevelType.Debug, LoggerType.DEFAULT, "TessereFidelity.GetPageIDs:         '" & NascondiPassPhrase(sqlString) & "'")

		' recupero gli ID
		Dim IDsCollection As New Collection(Of Integer)
		Using myReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sqlString, _DBConn, CommandBehavior.SingleResult, 360)
			While myReader.Read = True
				IDsCollection.Add(CInt(myReader("IDTessFid")))
			End While
		End Using

		Return IDsCollection
	End Function

	''' <summary>
	''' Detaches the card from its customer by storing an encrypted '-1', which the reads decrypt to
	''' -1. This writes the table directly, without going through a stored procedure.
	''' </summary>
	Public Sub Dissocia(ByVal IDTessFid As Integer)
		_MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = ENCRYPTBYPASSPHRASE('{2}', '-1') WHERE {3} = {4}", "TesseraFidelity", "IDClienteFid", _strPassPhrase, "IDTessFid", IDTessFid), _DBConn, 30)
	End Sub

	''' <summary>
	''' Same detach as the single-ID overload, for all given IDs in one UPDATE with an IN list.
	''' </summary>
	Public Sub Dissocia(ByVal IDsTessFid() As Integer)
		_MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = ENCRYPTBYPASSPHRASE('{2}', '-1') WHERE {3} IN ({4})", "TesseraFidelity", "IDClienteFid", _strPassPhrase, "IDTessFid", String.Join(Of Integer)(",", IDsTessFid)), _DBConn, 30)
	End Sub

	''' <summary>
	''' Copies a card into a row whose column names match the ones GetItem reads. The customer goes
	''' into IDClienteFidEncoded, and the row must already have every column named here.
	''' </summary>
	Public Shared Sub Item2DataRow(ByVal Item As TesseraFid, ByRef ItemRow As DataRow)
		ItemRow("IDTessFid") = Item.ID
        ItemRow("Codice") = Item.Codice
        ItemRow("IDCategoriaTessFid") = Item.IDCategoriaTessFid
        ItemRow("IDCircuitoTessFid") = Item.IDCircuitoTessFid
        ItemRow("CodStato") = Item.Stato
        ItemRow("IDClienteFidEncoded") = Item.IDClienteFid
        ItemRow("IDPV") = Item.IDPV
        ItemRow("IDTessFidMadre") = Item.IDTessFidMadre
        ItemRow("DataEmissione") = Item.DataEmissione
        ItemRow("DataPrimaSpesa") = Item.DataPrimaSpesa
        ItemRow("DataUltimaSpesa") = Item.DataUltimaSpesa
        ItemRow("DataCreazione") = Item.DataCreazione
        ItemRow("DataScadenza") = Item.DataScadenza
        ItemRow("FLModificato") = Item.Modificato
        ItemRow("TimeStampCol") = Item.TimeStamp

        ItemRow("DescrStatoTessFid") = Item.DescrStato
        ItemRow("DescrCatTessFid") = Item.DescrCategoria
        ItemRow("DescrCircuitoTessFid") = Item.DescrCircuito
        ItemRow("DescrPV") = Item.DescrPV
        ItemRow("CodCatTessFid") = Item.CodCategoria
        ItemRow("CodCircuitoTessFid") = Item.CodCircuito
        ItemRow("CodPV") = Item.CodPV
        ItemRow("Cognome") = Item.Cognome
        ItemRow("Nome") = Item.Nome
        ItemRow("CodTessFidMadre") = Item.CodTessFidMadre
    End Sub

    ''' <summary>
    ''' Gives the base class the table, view, ID column and code column. The pass phrase is
    ''' read-only, so it can be set only here, and every query and procedure call uses it.
    ''' </summary>
    Public Sub New(DBParams As DBParams, PassPhrase As String)
        MyBase.New(DBParams, "TesseraFidelity", "viewTesseraFidelity", "IDTessFid", "Codice", Nothing)
        _strPassPhrase = PassPhrase
    End Sub
End Class
