' Manages loyalty customers in the ClienteFidelity table. GetItem reads one customer from
' viewClienteFidelity into the nested ClienteFid structure, AddItem, UpdItem and DelItem write it
' back through stored procedures, and Item2DataRow copies it into a DataRow. CheckItem validates a
' structure before saving and stops at the first failing rule; for the optional uniqueness rules
' it calls the private count queries on e-mail and mobile number. Enum codes are sent to the
' procedures as numeric text and are cast back from Short when read. The generated ID and the row
' timestamp are written back into the ByRef structure, which must carry the latest timestamp into
' each update or delete.
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base.Enumerati

Public Class ClientiFid
    Inherits Anag.AnagBaseItemWithIntIDAndIntCode

    ''' <summary>
    ''' Controlla se l'indirizzo e-mail è già in uso da un cliente di pari livello
    ''' </summary>
    Private Function CheckUniqueEMail(ByVal EMail As String, ByVal ItemID As Integer) As Boolean

        Dim SQLCmd As String
        Dim ClientiWithSameEMailCount As Integer

        ' Only the -1 sentinel selects the query without exclusion; any other value, including 0,
        ' is treated as a stored ID to leave out.
        Select Case ItemID
            Case -1
                ' Quotes in the address are doubled so the value stays inside the SQL literal.
                SQLCmd =
                    String.Format("Select COUNT(*) FROM {0} WHERE {1} = '{2}'",
                                  "ClienteFidelity",
                                  "IndirizzoEMail", Replace(EMail, "'", "''"))
            Case Else
                SQLCmd =
                    String.Format("Select COUNT(*) FROM {0} WHERE {1} <> {2} AND {3} = '{4}'",
                                  "ClienteFidelity",
                                  "IDClienteFid", ItemID,
                                  "IndirizzoEMail", Replace(EMail, "'", "''"))
        End Select

        ClientiWithSameEMailCount = CInt(_MSSqlServer.ExecuteScalar(SQLCmd, _DBConn))

        ' True only when no other customer holds this address. CheckItem doesn't call this for
        ' an empty one.
        Return ClientiWithSameEMailCount = 0

    End Function

    ''' <summary>
    ''' Controlla se il numero di telefono mobile è già in uso da un cliente di pari livello
    ''' </summary>
    Private Function CheckUniqueTelMobile(ByVal TelMobile As String, ByVal ItemID As Integer) As Boolean

        Dim SQLCmd As String
        Dim ClientiWithSameTelMobileCount As Integer

        Select Case ItemID
            Case -1
                SQLCmd =
                    String.Format("Select COUNT(*) FROM {0} WHERE {1} = '{2}'",
                                  "ClienteFidelity",
                                  "TelMobile", Replace(TelMobile, "'", "''"))
            Case Else
                SQLCmd =
                    String.Format("Select COUNT(*) FROM {0} WHERE {1} <> {2} AND {3} = '{4}'",
                                  "ClienteFidelity",
                                  "IDClienteFid", ItemID,
                                  "TelMobile", Replace(TelMobile, "'", "''"))
        End Select

        ClientiWithSameTelMobileCount = CInt(_MSSqlServer.ExecuteScalar(SQLCmd, _DBConn))

        ' True only when no other customer holds this mobile number. CheckItem doesn't call
        ' this for an empty one.
        Return ClientiWithSameTelMobileCount = 0

    End Function

    Structure ClienteFid
        Dim ID As Integer
        ''' <summary>
        ''' Integer code, -1 by default. AddItem sends it; UpdItem does not.
        ''' </summary>
        Dim Codice As Integer
        Dim Nome As String
        Dim Cognome As String
        Dim Indirizzo As String
        Dim Citta As String
        Dim Prov As String
        Dim CAP As String
        Dim DataNascita As Date
        Dim CittaNascita As String
        ''' <summary>
        ''' The Cod* fields are enums. GetItem converts the stored Short into them without a range
        ''' check, so an unknown number becomes an enum value with no named member.
        ''' </summary>
        Dim CodSesso As ClienteFid_Sesso
        Dim CodProfessione As ClienteFid_Professione
        Dim CodLivelloIstruzione As ClienteFid_LivelloIstruzione
        Dim CodStatoCivile As ClienteFid_StatoCivile
        Dim CodTitolo As ClienteFid_Titolo
        Dim Telefono1 As String
        Dim Telefono2 As String
        Dim TelMobile As String
        Dim IndirizzoEMail As String
        Dim Nota As String
        Dim TimeStamp As Object

        ''' <summary>
        ''' Not filled by GetItem and not sent by AddItem or UpdItem; in this class only
        ''' Item2DataRow uses it, by writing it into the row.
        ''' </summary>
        Dim DescrTitolo As String

        ''' <summary>
        ''' Torna una struttura ClienteFid con valori di default
        ''' </summary>
        Sub SetDefault()
            ID = -1
            Codice = -1
            Nome = String.Empty
            Cognome = String.Empty
            Indirizzo = String.Empty
            Citta = String.Empty
            Prov = String.Empty
            CAP = String.Empty
            DataNascita = #1/1/1900#
            CittaNascita = String.Empty
            CodSesso = ClienteFid_Sesso.NonDichiarato
            CodProfessione = ClienteFid_Professione.NonDichiarata
            CodLivelloIstruzione = ClienteFid_LivelloIstruzione.NonDichiarato
            CodStatoCivile = ClienteFid_StatoCivile.NonDichiarato
            CodTitolo = ClienteFid_Titolo.NonSpecificato
            Telefono1 = String.Empty
            Telefono2 = String.Empty
            TelMobile = String.Empty
            IndirizzoEMail = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
            DescrTitolo = String.Empty
        End Sub

    End Structure

    ''' <summary>
    ''' Reads one customer by ID from the view; with no row the SetDefault values come back with ID
    ''' -1. CInt, CDate and CShort throw on NULL, so those columns must hold values. Text columns go
    ''' through ToString, which turns a NULL into an empty string.
    ''' </summary>
    Public Overloads Function GetItem(ByVal IDClienteFidelity As Integer) As ClienteFid

        Dim ClienteFid As ClienteFid
        Dim SQLCmd As String

        SQLCmd = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                               "viewClienteFidelity",
                               "IDClienteFid", IDClienteFidelity)

        Using ClientiFidReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult, 360)

            ClienteFid.SetDefault()

            If ClientiFidReader.Read Then

                ClienteFid.ID = CInt(ClientiFidReader.Item("IDClienteFid"))
                ClienteFid.Codice = CInt(ClientiFidReader.Item("Codice"))
                ClienteFid.Nome = ClientiFidReader.Item("Nome").ToString
                ClienteFid.Cognome = ClientiFidReader.Item("Cognome").ToString
                ClienteFid.Indirizzo = ClientiFidReader.Item("Indirizzo").ToString
                ClienteFid.Citta = ClientiFidReader.Item("Citta").ToString
                ClienteFid.Prov = ClientiFidReader.Item("Prov").ToString
                ClienteFid.CAP = ClientiFidReader.Item("CAP").ToString
                ClienteFid.DataNascita = CDate(ClientiFidReader.Item("DataNascita"))
                ClienteFid.CittaNascita = ClientiFidReader.Item("CittaNascita").ToString
                ' The column is read as Short and reinterpreted as the enum, so a stored 2 becomes
                ' the member whose value is 2.
                ClienteFid.CodSesso = CType(CShort(ClientiFidReader.Item("CodSesso")), ClienteFid_Sesso)
                ClienteFid.CodProfessione = CType(CShort(ClientiFidReader.Item("CodProfessione")), ClienteFid_Professione)
                ClienteFid.CodLivelloIstruzione = CType(CShort(ClientiFidReader.Item("CodLivelloIstruzione")), ClienteFid_LivelloIstruzione)
                ClienteFid.CodStatoCivile = CType(CShort(ClientiFidReader.Item("CodStatoCivile")), ClienteFid_StatoCivile)
                ClienteFid.CodTitolo = CType(CShort(ClientiFidReader.Item("CodTitolo")), ClienteFid_Titolo)
                ClienteFid.Telefono1 = ClientiFidReader.Item("Telefono1").ToString
                ClienteFid.Telefono2 = ClientiFidReader.Item("Telefono2").ToString
                ClienteFid.TelMobile = ClientiFidReader.Item("TelMobile").ToString
                ClienteFid.IndirizzoEMail = ClientiFidReader.Item("IndirizzoEMail").ToString
                ClienteFid.Nota = ClientiFidReader.Item("Nota").ToString
                ClienteFid.TimeStamp = ClientiFidReader.Item("TimeStampCol")

            End If

            ' Close ends the reader on the normal path, and the Using block still disposes it if a
            ' conversion above throws.
            ClientiFidReader.Close()

        End Using

        Return ClienteFid

    End Function

    Overloads Sub AddItem(ByRef Item As ClienteFid)

        Dim SQLSProc As New SqlDBStoredProc("uspInsClienteFidelity", "@TimeStampCol", "@IDClienteFid")

        ReDim SQLSProc.ParamNames(20)
        ReDim SQLSProc.ParamValues(20)

        SQLSProc.ParamNames(0) = "@Codice"
        SQLSProc.ParamNames(1) = "@Nome"
        SQLSProc.ParamNames(2) = "@Cognome"
        SQLSProc.ParamNames(3) = "@Indirizzo"
        SQLSProc.ParamNames(4) = "@Citta"
        SQLSProc.ParamNames(5) = "@Prov"
        SQLSProc.ParamNames(6) = "@CAP"
        SQLSProc.ParamNames(7) = "@DataNascita"
        SQLSProc.ParamNames(8) = "@CittaNascita"
        SQLSProc.ParamNames(9) = "@CodSesso"
        SQLSProc.ParamNames(10) = "@CodProfessione"
        SQLSProc.ParamNames(11) = "@CodLivelloIstruzione"
        SQLSProc.ParamNames(12) = "@CodStatoCivile"
        SQLSProc.ParamNames(13) = "@CodTitolo"
        SQLSProc.ParamNames(14) = "@Telefono1"
        SQLSProc.ParamNames(15) = "@Telefono2"
        SQLSProc.ParamNames(16) = "@TelMobile"
        SQLSProc.ParamNames(17) = "@IndirizzoEMail"
        SQLSProc.ParamNames(18) = "@Nota"
        SQLSProc.ParamNames(19) = "@TimeStampCol"
        SQLSProc.ParamNames(20) = "@IDClienteFid"

        SQLSProc.ParamValues(0) = Item.Codice
        SQLSProc.ParamValues(1) = Item.Nome
        SQLSProc.ParamValues(2) = Item.Cognome
        SQLSProc.ParamValues(3) = Item.Indirizzo
        SQLSProc.ParamValues(4) = Item.Citta
        SQLSProc.ParamValues(5) = Item.Prov
        SQLSProc.ParamValues(6) = Item.CAP
        SQLSProc.ParamValues(7) = Item.DataNascita
        SQLSProc.ParamValues(8) = Item.CittaNascita
        ' ToString("D") sends each enum as its decimal number in text, so a member with value 3
        ' goes as "3", not as its name.
        SQLSProc.ParamValues(9) = Item.CodSesso.ToString("D")
        SQLSProc.ParamValues(10) = Item.CodProfessione.ToString("D")
        SQLSProc.ParamValues(11) = Item.CodLivelloIstruzione.ToString("D")
        SQLSProc.ParamValues(12) = Item.CodStatoCivile.ToString("D")
        SQLSProc.ParamValues(13) = Item.CodTitolo.ToString("D")

        SQLSProc.ParamValues(14) = Item.Telefono1
        SQLSProc.ParamValues(15) = Item.Telefono2
        SQLSProc.ParamValues(16) = Item.TelMobile
        SQLSProc.ParamValues(17) = Item.IndirizzoEMail
        SQLSProc.ParamValues(18) = Item.Nota
        ' Slots 19 and 20 are placeholders for the returned timestamp and ID, and -1 seeds the ID.
        SQLSProc.ParamValues(19) = Nothing
        SQLSProc.ParamValues(20) = -1

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.ID = CInt(SQLSProc.IDFieldValue)
        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    Overloads Sub UpdItem(ByRef Item As ClienteFid)

        Dim SQLSProc As New SqlDBStoredProc("uspUpdClienteFidelity", "@TimeStampCol")

        ReDim SQLSProc.ParamNames(20)
        ReDim SQLSProc.ParamValues(20)

        SQLSProc.ParamNames(0) = "@IDClienteFid"
        SQLSProc.ParamNames(1) = "@Nome"
        SQLSProc.ParamNames(2) = "@Cognome"
        SQLSProc.ParamNames(3) = "@Indirizzo"
        SQLSProc.ParamNames(4) = "@Citta"
        SQLSProc.ParamNames(5) = "@Prov"
        SQLSProc.ParamNames(6) = "@CAP"
        SQLSProc.ParamNames(7) = "@DataNascita"
        SQLSProc.ParamNames(8) = "@CittaNascita"
        SQLSProc.ParamNames(9) = "@CodSesso"
        SQLSProc.ParamNames(10) = "@CodProfessione"
        SQLSProc.ParamNames(11) = "@CodLivelloIstruzione"
        SQLSProc.ParamNames(12) = "@CodStatoCivile"
        SQLSProc.ParamNames(13) = "@CodTitolo"
        SQLSProc.ParamNames(14) = "@Telefono1"
        SQLSProc.ParamNames(15) = "@Telefono2"
        SQLSProc.ParamNames(16) = "@TelMobile"
        SQLSProc.ParamNames(17) = "@IndirizzoEMail"
        SQLSProc.ParamNames(18) = "@Nota"
        SQLSProc.ParamNames(19) = "@OriginalTimeStampCol"
        SQLSProc.ParamNames(20) = "@TimeStampCol"

        SQLSProc.ParamValues(0) = Item.ID
        SQLSProc.ParamValues(1) = Item.Nome
        SQLSProc.ParamValues(2) = Item.Cognome
        SQLSProc.ParamValues(3) = Item.Indirizzo
        SQLSProc.ParamValues(4) = Item.Citta
        SQLSProc.ParamValues(5) = Item.Prov
        SQLSProc.ParamValues(6) = Item.CAP
        SQLSProc.ParamValues(7) = Item.DataNascita
        SQLSProc.ParamValues(8) = Item.CittaNascita
        SQLSProc.ParamValues(9) = Item.CodSesso.ToString("D")
        SQLSProc.ParamValues(10) = Item.CodProfessione.ToString("D")
        SQLSProc.ParamValues(11) = Item.CodLivelloIstruzione.ToString("D")
        SQLSProc.ParamValues(12) = Item.CodStatoCivile.ToString("D")
        SQLSProc.ParamValues(13) = Item.CodTitolo.ToString("D")

        SQLSProc.ParamValues(14) = Item.Telefono1
        SQLSProc.ParamValues(15) = Item.Telefono2
        SQLSProc.ParamValues(16) = Item.TelMobile
        SQLSProc.ParamValues(17) = Item.IndirizzoEMail
        SQLSProc.ParamValues(18) = Item.Nota
        SQLSProc.ParamValues(19) = Item.TimeStamp
        SQLSProc.ParamValues(20) = Nothing

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID and the held timestamp; Item is left unchanged.
    ''' </summary>
    Overloads Sub DelItem(ByRef Item As ClienteFid)

        Dim SQLSProc As New SqlDBStoredProc("uspDelClienteFidelity")

        ReDim SQLSProc.ParamNames(1)
        ReDim SQLSProc.ParamValues(1)

        SQLSProc.ParamNames(0) = "@IDClienteFid"
        SQLSProc.ParamNames(1) = "@TimeStampCol"

        SQLSProc.ParamValues(0) = Item.ID
        SQLSProc.ParamValues(1) = Item.TimeStamp

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Result codes of CheckItem. OK is 0 and the other members take the following numbers in
    ''' declaration order, so their values shift if a member is inserted in the middle.
    ''' </summary>
    Enum ClientiFid_CheckItemResult
        OK = 0
        NomeObbligatorio
        CognomeObbligatorio
        Telefono1NonCorretto
        Telefono2NonCorretto
        TelMobileNonCorretto
        TelMobileObbligatorio
        TelMobileNonUnivoco
        IndirizzoMailNonCorretto
        IndirizzoMailObbligatorio
        IndirizzoMailNonUnivoco
    End Enum
    ''' <summary>
    ''' Applies the rules in a fixed order and returns at the first failure: name, surname, phone 1,
    ''' phone 2, mobile required, mobile format, mobile unique, e-mail required, e-mail format,
    ''' e-mail unique. The four flags switch on only the required and unique rules; the format
    ''' checks always run. Example: an empty Nome together with a bad mobile yields NomeObbligatorio
    ''' only. Each uniqueness query runs last in its group, so the database is queried only for a
    ''' value that passed the format check.
    ''' </summary>
    Function CheckItem(ByRef Item As ClienteFid,
                       Optional ByVal EMailObbligatoria As Boolean = False,
                       Optional ByVal EMailUnivoca As Boolean = False,
                       Optional ByVal NumTelMobileObbligatorio As Boolean = False,
                       Optional ByVal NumTelMobileUnivoco As Boolean = False) As ClientiFid_CheckItemResult

        ' Controllo NomeObblig.
        If String.IsNullOrEmpty(Item.Nome) Then
            Return ClientiFid_CheckItemResult.NomeObbligatorio
        End If

        ' Controllo CognomeObblig.
        If String.IsNullOrEmpty(Item.Cognome) Then
            Return ClientiFid_CheckItemResult.CognomeObbligatorio
        End If

        ' Controllo le Proprietà di tipo Telefono
        If Not Sydadex.Shared.Stringhe.ISNumTelOK(Item.Telefono1) Then
            Return ClientiFid_CheckItemResult.Telefono1NonCorretto
        End If
        If Not Sydadex.Shared.Stringhe.ISNumTelOK(Item.Telefono2) Then
            Return ClientiFid_CheckItemResult.Telefono2NonCorretto
        End If
        ' The required check comes before the format check, so an empty mandatory mobile reports
        ' TelMobileObbligatorio rather than a format error.
        If NumTelMobileObbligatorio AndAlso String.IsNullOrEmpty(Item.TelMobile) Then
            Return ClientiFid_CheckItemResult.TelMobileObbligatorio
        End If
        If Not Sydadex.Shared.Stringhe.ISNumTelOK(Item.TelMobile) Then
            Return ClientiFid_CheckItemResult.TelMobileNonCorretto
        End If

        ' se tutte le verifiche solo passate, verifica che il numero di cellulare sia univoco
        ' Skipped for an empty mobile, which more than one customer may have.
        If NumTelMobileUnivoco AndAlso Not String.IsNullOrEmpty(Item.TelMobile) Then
            ' For a new customer Item.ID is -1, so every row is counted; a saved customer's own
            ' row is excluded.
            If Not CheckUniqueTelMobile(Item.TelMobile, Item.ID) Then
                Return ClientiFid_CheckItemResult.TelMobileNonUnivoco
            End If
        End If

        ' Se l'indirizzo e-mail è obbligatorio e non è stato specificato, emette errore
        If EMailObbligatoria AndAlso String.IsNullOrEmpty(Item.IndirizzoEMail) Then
            Return ClientiFid_CheckItemResult.IndirizzoMailObbligatorio
        End If

        ' Se l'indirizzo e-mail è stato specificato ma non è corretto, emette errore
        If Not Sydadex.Shared.Stringhe.EMailAddressISOK(Item.IndirizzoEMail, False) Then
            Return ClientiFid_CheckItemResult.IndirizzoMailNonCorretto
        End If

        ' se tutte le verifiche solo passate, verifica che l'indirizzo e-mail sia univoco
        ' Skipped for an empty address, as for the mobile.
        If EMailUnivoca AndAlso Not String.IsNullOrEmpty(Item.IndirizzoEMail) Then
            If Not CheckUniqueEMail(Item.IndirizzoEMail, Item.ID) Then
                Return ClientiFid_CheckItemResult.IndirizzoMailNonUnivoco
            End If
        End If

        ' se siamo qui, non ci sono errori
        Return ClientiFid_CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Copies every field of Item into an existing row, including TimeStamp and DescrTitolo. The
    ''' row must have all these columns, or the DataRow indexer throws. Enums are stored as enum
    ''' values, not as text, and only the row's contents are changed.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ClienteFid,
                                   ByRef ItemRow As DataRow)

        ItemRow.Item("IDClienteFid") = Item.ID
        ItemRow.Item("Codice") = Item.Codice
        ItemRow.Item("Nome") = Item.Nome
        ItemRow.Item("Cognome") = Item.Cognome
        ItemRow.Item("Indirizzo") = Item.Indirizzo
        ItemRow.Item("Citta") = Item.Citta
        ItemRow.Item("Prov") = Item.Prov
        ItemRow.Item("CAP") = Item.CAP

        ItemRow.Item("DataNascita") = Item.DataNascita
        ItemRow.Item("CittaNascita") = Item.CittaNascita
        ItemRow.Item("CodSesso") = Item.CodSesso
        ItemRow.Item("CodProfessione") = Item.CodProfessione
        ItemRow.Item("CodLivelloIstruzione") = Item.CodLivelloIstruzione
        ItemRow.Item("CodStatoCivile") = Item.CodStatoCivile
        ItemRow.Item("CodTitolo") = Item.CodTitolo
        ItemRow.Item("Telefono1") = Item.Telefono1
        ItemRow.Item("Telefono2") = Item.Telefono2
        ItemRow.Item("TelMobile") = Item.TelMobile
        ItemRow.Item("IndirizzoEMail") = Item.IndirizzoEMail
        ItemRow.Item("Nota") = Item.Nota
        ItemRow.Item("TimeStampCol") = Item.TimeStamp

        ItemRow.Item("DescrTitolo") = Item.DescrTitolo

    End Sub

    Public Sub New(ByVal DBParams As DBParams)
        ' Passes the table, view, ID column, Codice column and key column list to the base class.
        MyBase.New(DBParams, "ClienteFidelity", "viewClienteFidelity", "IDClienteFid", "Codice", New String() {"IDClienteFid"})
    End Sub

End Class
