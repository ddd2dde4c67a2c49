' Keeps the fidelity collection records of the RaccoltaFidelity table, building on a base class
' that is given the table and column names in the constructor. Reads use SQL text through
' _MSSqlServer and _DBConn, while inserts, updates and deletes go through stored procedures. The
' RaccoltaFid structure carries one record between these methods. AddItem and UpdItem write the
' new ID and TimeStamp back into the caller's structure, and UpdItem and DelItem send the stored
' TimeStamp back, so a record should come from GetItem or AddItem before it is changed or deleted.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class RaccolteFid : Inherits AnagBaseItemWithIntIDAndStrCode

    Public Structure RaccoltaFid
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public DataInizio As Date
        Public DataFine As Date
        Public DataFineRitiroPremi As Date
        Public Nota As String
        Public PrioritaCasse As Byte
        Public TimeStamp As Object

        ''' <summary>
        ''' ID -1 marks a record with no row yet, and GetItem returns this state when nothing
        ''' matches.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            DataInizio = #1/1/1900#
            DataFine = #1/1/1900#
            DataFineRitiroPremi = #1/1/1900#
            Nota = String.Empty
            PrioritaCasse = 1
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Finds the collection whose period includes the given date, with both ends inclusive; when
    ''' periods overlap, the latest DataInizio wins, then the latest DataFine.
    ''' </summary>
    Public Overloads Function GetItemID(Data As Date) As Integer
        Dim sSQL As String = String.Format("SELECT TOP 1 {0} FROM {1} " _
        & "WHERE '{2:yyyyMMdd}' BETWEEN {3} AND {4} " _
        & "ORDER BY {5} DESC, {6} DESC",
        "IDRaccoltaFid", "RaccoltaFidelity", Data, "DataInizio", "DataFine", "DataInizio", "DataFine")
        Dim ret As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
        ' No matching row gives Nothing, reported as -1.
        If ret IsNot Nothing Then
            Return CInt(ret)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' An empty code returns -1 without a query. An unknown code returns -1 unless MakeItem is set,
    ''' in which case a record is inserted with default dates and a description built from the code,
    ''' and its new ID is returned.
    ''' </summary>
    Public Overloads Function GetItemID(Codice As String, MakeItem As Boolean) As Integer
        If Not String.IsNullOrEmpty(Codice) Then
            Dim ItemID As Integer = MyBase.GetItemID(Codice)
            If ItemID = -1 Then
                If MakeItem Then
                    Dim itm As New RaccoltaFid
                    itm.SetDefault()
                    itm.Codice = Codice
                    itm.Descrizione = String.Format("Raccolta Fidelity {0}", Codice)

                    AddItem(itm)
                    Return itm.ID
                End If
            End If
            Return ItemID
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' A missing ID leaves the defaulted structure, so callers can test ID = -1.
    ''' </summary>
    Public Overloads Function GetItem(IDRaccoltaFid As Integer) As RaccoltaFid

        Dim reader As SqlClient.SqlDataReader
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                "RaccoltaFidelity", "IDRaccoltaFid", IDRaccoltaFid)

        reader = _MSSqlServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

        Dim ret As New RaccoltaFid
        ret.SetDefault()

        ' Finally closes the reader even when a column conversion throws.
        Try
            If reader.Read Then
                ret.ID = CInt(reader("IDRaccoltaFid"))
                ret.Codice = reader("Codice").ToString
                ret.Descrizione = reader("Descrizione").ToString
                ret.DataInizio = CDate(reader("DataInizio"))
                ret.DataFine = CDate(reader("DataFine"))
                ret.DataFineRitiroPremi = CDate(reader("DataFineRitiroPremi"))
                ret.PrioritaCasse = CByte(reader("PrioritaCasse"))
                ret.Nota = reader("Nota").ToString
                ret.TimeStamp = reader("TimeStampCol")
            End If
        Finally
            reader.Close()
        End Try

        Return ret
    End Function

    Public Overloads Sub AddItem(ByRef Item As RaccoltaFid)
        ' The last two constructor arguments name the output parameters whose values come back
        ' through TimeStampFieldValue and IDFieldValue.
        Dim sqlSP As New SqlDBStoredProc("uspInsRaccoltaFidelity", "@TimeStampCol", "@IDRaccoltaFid")

        ' Names and values pair by position, so both arrays must keep the same order and length.
        sqlSP.ParamNames = New String() {"@Codice", "@Descrizione", "@DataInizio", "@DataFine", "@DataFineRitiroPremi", "@Nota", "@PrioritaCasse", "@TimeStampCol", "@IDRaccoltaFid"}
        sqlSP.ParamValues = New Object() {Item.Codice, Item.Descrizione, Item.DataInizio, Item.DataFine, Item.DataFineRitiroPremi, Item.Nota, Item.PrioritaCasse, Nothing, -1}

        _MSSqlServer.ExecStoredProcedure(sqlSP, _DBConn, , 360)

        Item.ID = CInt(sqlSP.IDFieldValue)
        Item.TimeStamp = sqlSP.TimeStampFieldValue

    End Sub

    Public Overloads Sub UpdItem(ByRef Item As RaccoltaFid)
        Dim sqlSP As New SqlDBStoredProc("uspUpdRaccoltaFidelity", "@TimeStampCol", Nothing)

        sqlSP.ParamNames = New String() {"@IDRaccoltaFid", "@Codice", "@Descrizione", "@DataInizio", "@DataFine", "@DataFineRitiroPremi", "@Nota", "@PrioritaCasse", "@OriginalTimeStampCol", "@TimeStampCol"}
        sqlSP.ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.DataInizio, Item.DataFine, Item.DataFineRitiroPremi, Item.Nota, Item.PrioritaCasse, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(sqlSP, _DBConn, , 360)

        Item.TimeStamp = sqlSP.TimeStampFieldValue
    End Sub


    ''' <summary>
    ''' Sends the ID together with the TimeStamp last read or written for this record.
    ''' </summary>
    Public Overloads Sub DelItem(ByRef Item As RaccoltaFid)
        Dim sqlSP As New SqlDBStoredProc("uspDelRaccoltaFid", Nothing, Nothing)

        sqlSP.ParamNames = New String() {"@IDRaccoltaFid", "@TimeStampCol"}
        sqlSP.ParamValues = New Object() {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(sqlSP, _DBConn, , 360)

    End Sub


    Public Enum RaccolteFid_CheckItemResult
        OK = 0

        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum


    ''' <summary>
    ''' The checks run in a fixed order, so only the first failure is reported. A filled code is
    ''' checked for uniqueness even when CodRequired is False.
    ''' </summary>
    Public Overloads Function CheckItem(ByRef Item As RaccoltaFid,
                                        ByVal CodRequired As Boolean) As RaccolteFid_CheckItemResult

        If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then
            Return RaccolteFid_CheckItemResult.CodiceObbligatorio
        End If

        If Not String.IsNullOrEmpty(Item.Codice) AndAlso
                Not MyBase.CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return RaccolteFid_CheckItemResult.CodiceNonUnivoco
        End If

        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return RaccolteFid_CheckItemResult.DescrizioneObbligatoria
        End If

        Return RaccolteFid_CheckItemResult.OK
    End Function

    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams, "RaccoltaFidelity", "viewRaccoltaFidelity", "IDRaccoltaFid", "Codice", {"IDRaccoltaFid"})
    End Sub

End Class
