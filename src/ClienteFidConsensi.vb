' Stores which consents each loyalty customer has given, one row per pair of customer and consent,
' in ClienteFidelity_Consensi. Reads go through viewClienteFidelity_Consensi and find a row by
' that pair. Insert and update go through stored procedures that exchange the nested
' ClienteFidConsenso structure. Insert fills in the 64-bit ID and the timestamp and update
' replaces the timestamp, so the structure passed to a later update carries the current one.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class ClienteFidConsensi
    Inherits Anag.AnagBaseItemWithInt64ID

    Structure ClienteFidConsenso
        ''' <summary>
        ''' 64-bit key of the consent row; it is -1 until AddItem fills it.
        ''' </summary>
        Dim ID As Int64
        Dim IDClienteFid As Integer
        Dim IDConsensoFid As Integer
        Dim Consenso As Boolean
        Dim Data As Date
        Dim TimeStamp As Object

        ''' <summary>
        ''' Torna una struttura ClienteFidConsenso con valori di default
        ''' </summary>
        Sub SetDefault()
            ID = -1
            IDClienteFid = -1
            IDConsensoFid = -1
            Consenso = False
            ' 1/1/1900 is the placeholder date for a structure that has not been read or set.
            Data = #1/1/1900#
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Finds the row for one customer and one consent. With no match the defaults come back, so ID
    ''' = -1 means this customer has no stored row for that consent.
    ''' </summary>
    Function GetItem(ByVal IDClienteFid As Integer,
                     ByVal IDConsensoFid As Integer) As ClienteFidConsenso

        Dim SQLCmd As String
        Dim Item As ClienteFidConsenso

        SQLCmd = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}",
                                   "viewClienteFidelity_Consensi",
                                   "IDClienteFid", IDClienteFid,
                                   "IDConsensoFid", IDConsensoFid)

        Using ClienteFidConsensoReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult, 360)

            Item.SetDefault()

            If ClienteFidConsensoReader.Read Then

                Item.ID = CLng(ClienteFidConsensoReader.Item("IDConsensoClienteFid"))
                Item.IDClienteFid = CInt(ClienteFidConsensoReader.Item("IDClienteFid"))
                Item.IDConsensoFid = CInt(ClienteFidConsensoReader.Item("IDConsensoFid"))
                Item.Consenso = CBool(ClienteFidConsensoReader.Item("FLConsenso"))
                Item.Data = CDate(ClienteFidConsensoReader.Item("Data"))
                Item.TimeStamp = ClienteFidConsensoReader.Item("TimeStampCol")

            End If

            ' Close ends the reader on the normal path, and the Using block still disposes it if a
            ' conversion above throws.
            ClienteFidConsensoReader.Close()

        End Using

        Return Item

    End Function

    Overloads Sub AddItem(ByRef Item As ClienteFidConsenso)

        Dim SQLSProc As New SqlDBStoredProc("uspInsClienteFidConsenso", "@TimeStampCol", "@IDConsensoClienteFid")

        ReDim SQLSProc.ParamNames(5)
        ReDim SQLSProc.ParamValues(5)

        SQLSProc.ParamNames(0) = "@IDClienteFid"
        SQLSProc.ParamNames(1) = "@IDConsensoFid"
        SQLSProc.ParamNames(2) = "@FLConsenso"
        SQLSProc.ParamNames(3) = "@Data"
        SQLSProc.ParamNames(4) = "@TimeStampCol"
        SQLSProc.ParamNames(5) = "@IDConsensoClienteFid"

        SQLSProc.ParamValues(0) = Item.IDClienteFid
        SQLSProc.ParamValues(1) = Item.IDConsensoFid
        ' The Boolean is sent as the integer 1 or 0.
        SQLSProc.ParamValues(2) = If(Item.Consenso, 1, 0)
        SQLSProc.ParamValues(3) = Item.Data
        SQLSProc.ParamValues(4) = Nothing
        SQLSProc.ParamValues(5) = -1

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.ID = CLng(SQLSProc.IDFieldValue)
        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    Overloads Sub UpdItem(ByRef Item As ClienteFidConsenso)

        Dim SQLSProc As New SqlDBStoredProc("uspUpdClienteFidConsenso", "@TimeStampCol")

        ReDim SQLSProc.ParamNames(5)
        ReDim SQLSProc.ParamValues(5)

        SQLSProc.ParamNames(0) = "@IDClienteFid"
        SQLSProc.ParamNames(1) = "@IDConsensoFid"
        SQLSProc.ParamNames(2) = "@FLConsenso"
        SQLSProc.ParamNames(3) = "@Data"
        SQLSProc.ParamNames(4) = "@OriginalTimeStampCol"
        SQLSProc.ParamNames(5) = "@TimeStampCol"

        SQLSProc.ParamValues(0) = Item.IDClienteFid
        SQLSProc.ParamValues(1) = Item.IDConsensoFid
        SQLSProc.ParamValues(2) = If(Item.Consenso, 1, 0)
        SQLSProc.ParamValues(3) = Item.Data
        SQLSProc.ParamValues(4) = Item.TimeStamp
        SQLSProc.ParamValues(5) = Nothing

        _MSSqlServer.ExecStoredProcedure(SQLSProc, _DBConn, ReturnValueType.None, 360)

        Item.TimeStamp = SQLSProc.TimeStampFieldValue

    End Sub

    Public Sub New(ByVal DBParams As DBParams)
        ' Passes Nothing in the position where the other classes pass a code column name.
        MyBase.New(DBParams, "ClienteFidelity_Consensi", "viewClienteFidelity_Consensi", "IDConsensoClienteFid", Nothing)
    End Sub

End Class
