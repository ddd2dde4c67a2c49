' Manages loyalty accumulator records in the AccumulatoreFidelity table. Lookups by code or by
' collection build inline SQL, single reads come from viewAccumulatoreFidelity, and inserts,
' updates and deletes go through stored procedures. All of them exchange the nested
' AccumulatoreFid structure, which SetDefault resets to -1 IDs and empty values, so a missing row
' shows up as ID = -1. Insert and update take the structure ByRef because the generated ID and the
' row timestamp are copied back into it, and that timestamp then goes with the next update or
' delete. GetItemID can create a missing accumulator on the fly through AddItem.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class AccumulatoriFid
    Inherits Anag.AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Returns the ID of the accumulator whose Codice matches, or -1 when none exists. A missing
    ''' code is inserted, and its new ID returned, only when IDRaccoltaFid is not -1 and MakeItem is
    ''' True. Example: Codice "X12" is absent, IDRaccoltaFid is 5 and MakeItem is True, so a row
    ''' with Descrizione "Accumulatore Fidelity X12" is inserted and the ID handed back by the
    ''' insert is returned. With MakeItem False the result stays -1.
    ''' </summary>
    Function GetItemID(ByVal Codice As String,
                       Optional ByVal IDRaccoltaFid As Integer = -1,
                       Optional ByVal MakeItem As Boolean = False) As Integer

        Dim SQLCmd As String
        Dim IDAccumulatoreFid As Object
        Dim Ret As Integer

        ' Single quotes in the code are doubled, so a value such as O'K becomes 'O''K' inside the
        ' literal and does not end the string early.
        SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'",
                                   "IDAccumulatoreFid", "AccumulatoreFidelity",
                                   "Codice", Replace(Codice, "'", "''"))

        IDAccumulatoreFid = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

        ' A scalar of Nothing or of DBNull both mean no matching row, and both map to the -1
        ' sentinel used throughout the class.
        If IDAccumulatoreFid Is Nothing OrElse IsDBNull(IDAccumulatoreFid) Then
            Ret = -1
        Else
            Ret = CInt(IDAccumulatoreFid)
        End If

        If Ret = -1 Then
            If IDRaccoltaFid <> -1 Then
                If MakeItem Then
                    ' se è stato richiesto un auto-inserimento...
                    Dim Item As AccumulatoreFid
                    ' A Structure local starts with Nothing strings and zero values, so SetDefault
                    ' is needed to set ID -1, SaldoCasse False and ValorePuntiRifat 0 before the
                    ' three fields below are filled.
                    Item.SetDefault()
                    Item.IDRaccoltaFid = IDRaccoltaFid
                    Item.Codice = Codice.ToString
                    Item.Descrizione = String.Format("Accumulatore Fidelity {0}", Codice)

                    ' AddItem receives Item ByRef and writes back the generated ID, which is what
                    ' the following lines return.
                    AddItem(Item)

                    Ret = Item.ID
                End If
            End If
        End If

        Return Ret

    End Function

    ''' <summary>
    ''' Returns the ID of an accumulator in the given collection with FLSaldoCasse = 1, or -1 if
    ''' there is none. The query has no ORDER BY, so if several rows are flagged, which one comes
    ''' back is not fixed by this code.
    ''' </summary>
    Function GetItemIDSaldoCasse(ByVal IDRaccoltaFid As Integer) As Integer

        Dim SQLCmd As String
        Dim IDAccumulatoreFid As Object

        SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = 1",
                                   "IDAccumulatoreFid", "AccumulatoreFidelity",
                                   "IDRaccoltaFid", IDRaccoltaFid,
                                   "FLSaldoCasse")

        IDAccumulatoreFid = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

        If IDAccumulatoreFid Is Nothing OrElse IsDBNull(IDAccumulatoreFid) Then
            Return -1
        Else
            Return CInt(IDAccumulatoreFid)
        End If

    End Function

    Structure AccumulatoreFid
        Dim ID As Integer
        Dim IDRaccoltaFid As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim ValorePuntiRifat As Decimal
        Dim SaldoCasse As Boolean
        ''' <summary>
        ''' Row version read from TimeStampCol. It is Nothing until the item has been read or
        ''' inserted, and it is sent back on update and delete.
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Torna una struttura AccumulatoreFid con valori di default
        ''' </summary>
        Sub SetDefault()
            ID = -1
            IDRaccoltaFid = -1
            Codice = String.Empty
            Descrizione = String.Empty
            ValorePuntiRifat = 0
            SaldoCasse = False
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Reads one accumulator from the view by ID; when no row matches, the SetDefault values come
    ''' back, so callers test for ID = -1. A NULL in the numeric or flag columns would make CInt,
    ''' CDec or CBool throw.
    ''' </summary>
    Public Overloads Function GetItem(ByVal IDAccumulatoreFid As Integer) As AccumulatoreFid

        Dim Item As AccumulatoreFid
        Dim SQLCmd As String

        SQLCmd = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                "viewAccumulatoreFidelity",
                                "IDAccumulatoreFid", IDAccumulatoreFid)

        Dim AccumulatoreFidReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult, 360)

        Item.SetDefault()

        If AccumulatoreFidReader.Read Then

            Item.ID = CInt(AccumulatoreFidReader.Item("IDAccumulatoreFid"))
            Item.IDRaccoltaFid = CInt(AccumulatoreFidReader.Item("IDRaccoltaFid"))
            Item.Codice = AccumulatoreFidReader.Item("Codice").ToString
            Item.Descrizione = AccumulatoreFidReader.Item("Descrizione").ToString
            Item.ValorePuntiRifat = CDec(AccumulatoreFidReader.Item("ValorePuntiRifat"))
            Item.SaldoCasse = CBool(AccumulatoreFidReader.Item("FLSaldoCasse"))
            Item.TimeStamp = AccumulatoreFidReader.Item("TimeStampCol")

        End If

        ' The reader is closed explicitly here because it is not wrapped in a Using block.
        AccumulatoreFidReader.Close()

        Return Item

    End Function

    Overloads Sub AddItem(ByRef Item As AccumulatoreFid)

        ' The procedure name is followed by the timestamp and ID parameter names whose values are
        ' read back after execution through TimeStampFieldValue and IDFieldValue.
        Dim SQLSProc As New SqlDBStoredProc("uspInsAccumulatoreFidelity", "@TimeStampCol", "@IDAccumulatoreFid")

        ' ReDim to 6 gives seven slots, 0 to 6. Names and values are paired by index, so a new
        ' parameter needs both arrays grown and filled at the same position.
        ReDim SQLSProc.ParamNames(6)
        ReDim SQLSProc.ParamValues(6)

        SQLSProc.ParamNames(0) = "@IDRaccoltaFid"
        SQLSProc.ParamNames(1) = "@Codice"
        SQLSProc.ParamNames(2) = "@Descrizione"
        SQLSProc.ParamNames(3) = "@ValorePuntiRifat"
        SQLSProc.ParamNames(4) = "@FLSaldoCasse"
        SQLSProc.ParamNames(5) = "@TimeStampCol"
        SQLSProc.ParamNames(6) = "@IDAccumulatoreFid"

        SQLSProc.ParamValues(0) = Item.IDRaccoltaFid
        SQLSProc.ParamValues(1) = Item.Codice
        SQLSProc.ParamValues(2) = Item.Descrizione
        SQLSProc.ParamValues(3) = Item.ValorePuntiRifat
        SQLSProc.ParamValues(4) = Item.SaldoCasse
        ' Slots 5 and 6 are placeholders for the two returned values named in the constructor;
        ' their real values are read after the call.
        SQLSProc.ParamValues(5) = Nothing
        SQLSProc.ParamValues(6) = -1

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.ID = CInt(SQLSProc.IDFieldValue)
        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    Overloads Sub UpdItem(ByRef Item As AccumulatoreFid)

        Dim SQLSProc As New SqlDBStoredProc("uspUpdAccumulatoreFidelity", "@TimeStampCol")

        ReDim SQLSProc.ParamNames(7)
        ReDim SQLSProc.ParamValues(7)

        SQLSProc.ParamNames(0) = "@IDAccumulatoreFid"
        SQLSProc.ParamNames(1) = "@IDRaccoltaFid"
        SQLSProc.ParamNames(2) = "@Codice"
        SQLSProc.ParamNames(3) = "@Descrizione"
        SQLSProc.ParamNames(4) = "@ValorePuntiRifat"
        SQLSProc.ParamNames(5) = "@FLSaldoCasse"
        SQLSProc.ParamNames(6) = "@OriginalTimeStampCol"
        SQLSProc.ParamNames(7) = "@TimeStampCol"

        SQLSProc.ParamValues(0) = Item.ID
        SQLSProc.ParamValues(1) = Item.IDRaccoltaFid
        SQLSProc.ParamValues(2) = Item.Codice
        SQLSProc.ParamValues(3) = Item.Descrizione
        SQLSProc.ParamValues(4) = Item.ValorePuntiRifat
        SQLSProc.ParamValues(5) = Item.SaldoCasse
        SQLSProc.ParamValues(6) = Item.TimeStamp
        SQLSProc.ParamValues(7) = Nothing

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID and the held timestamp; Item itself is not changed by this call.
    ''' </summary>
    Overloads Sub DelItem(ByRef Item As AccumulatoreFid)

        Dim SQLSProc As New SqlDBStoredProc("uspDelAccumulatoreFidelity")

        ReDim SQLSProc.ParamNames(1)
        ReDim SQLSProc.ParamValues(1)

        SQLSProc.ParamNames(0) = "@IDAccumulatoreFid"
        SQLSProc.ParamNames(1) = "@TimeStampCol"

        SQLSProc.ParamValues(0) = Item.ID
        SQLSProc.ParamValues(1) = Item.TimeStamp

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

    End Sub

    ''' <summary>
    ''' Builds an item from a DataRow but takes only ID, Codice, Descrizione, SaldoCasse and
    ''' ValorePuntiRifat. IDRaccoltaFid therefore stays -1 and TimeStamp stays Nothing from
    ''' SetDefault. The function name serves as the return variable.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As AccumulatoreFid

        DataRow2Item.SetDefault()

        DataRow2Item.ID = CInt(ItemRow.Item("IDAccumulatoreFid"))
        DataRow2Item.Codice = ItemRow.Item("Codice").ToString
        DataRow2Item.Descrizione = ItemRow.Item("Descrizione").ToString
        DataRow2Item.SaldoCasse = CBool(ItemRow.Item("FLSaldoCasse"))
        DataRow2Item.ValorePuntiRifat = CDec(ItemRow.Item("ValorePuntiRifat"))

    End Function

    Public Sub New(ByVal DBParams As DBParams)
        ' Passes the table name, view name, ID column, code column and key column list to the base
        ' class.
        MyBase.New(DBParams, "AccumulatoreFidelity", "viewAccumulatoreFidelity", "IDAccumulatoreFid", "Codice", New String() {"IDAccumulatoreFid"})
    End Sub

End Class
