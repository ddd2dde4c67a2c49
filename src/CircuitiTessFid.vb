' Reads loyalty card circuits from the CircuitoTessereFidelity table into the nested
' CircuitoTessFid structure. The constructor passes that same table in the position where other
' classes pass a view.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class CircuitiTessFid
    Inherits Anag.AnagBaseItemWithIntIDAndStrCode

    Structure CircuitoTessFid
        Dim ID As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim Nota As String
        ''' <summary>
        ''' Row version from TimeStampCol, left Nothing when no row was found.
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Torna una struttura CircuitoTessFid con valori di default
        ''' </summary>
        Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Looks up one circuit by ID directly in the table. When nothing matches, the SetDefault
    ''' values come back with ID -1, so callers test for -1.
    ''' </summary>
    Public Overloads Function GetItem(ByVal IDCircuitoTessFid As Integer) As CircuitoTessFid

        Dim Item As CircuitoTessFid
        Dim SQLCmd As String

        SQLCmd = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                "CircuitoTessereFidelity",
                                "IDCircuitoTessFid", IDCircuitoTessFid)

        Dim CircuitoTessFidReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult, 360)

        Item.SetDefault()

        If CircuitoTessFidReader.Read Then

            Item.ID = CInt(CircuitoTessFidReader.Item("IDCircuitoTessFid"))
            Item.Codice = CircuitoTessFidReader.Item("Codice").ToString
            Item.Descrizione = CircuitoTessFidReader.Item("Descrizione").ToString
            Item.Nota = CircuitoTessFidReader.Item("Nota").ToString
            Item.TimeStamp = CircuitoTessFidReader.Item("TimeStampCol")

        End If

        ' Closed explicitly because the reader is not in a Using block.
        CircuitoTessFidReader.Close()

        Return Item

    End Function

    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "CircuitoTessereFidelity", "CircuitoTessereFidelity", "IDCircuitoTessFid", "Codice", New String() {"IDCircuitoTessFid"})
    End Sub

End Class
