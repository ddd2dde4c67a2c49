' Reads, inserts, updates and flags fidelity-card movement rows in SQL Server, using the
' connection and server helper held by the base class. A movement travels as a value structure:
' GetItem fills it from a SELECT *, and AddItem and UpdItem send it to stored procedures and write
' the generated ID and row timestamp back through the ByRef parameter. UpdItem passes the
' structure's current TimeStamp as @OriginalTimeStampCol, so it should carry the value last
' returned by GetItem, AddItem or UpdItem. Each insert and update writes an audit log entry with
' the parameter names and values.
Imports System.Data
Imports System.Data.SqlClient
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared


'Classe per la gestione dei movimenti delle tessere fidelity
Public Class TessFidMovs : Inherits Anag.AnagBaseItemWithInt64ID

#Region "Struttura"
    ''' <summary>
    ''' Value type holding one movement row; being a structure, callers get copies, which is why
    ''' AddItem and UpdItem take it ByRef to return the new ID and timestamp.
    ''' </summary>
    Public Structure TessFidMov
        Public ID As Int64
        Public IDTessFid As Int32
        Public IDAccumulatoreFid As Int32
        Public CodTipo As Enumerati.TessFidMov_Tipo
        Public CodStato As Enumerati.TessFidMov_Stato
        Public CodContatoreSaldo As Enumerati.TessFidMov_ContatoreSaldo
        Public IDPVExec As Int32
        Public IDPVDest As Int32
        Public Data As Date
        Public IDScontrino As Int64
        Public NumRigaScontrino As Int32
        Public IDArtPremio As Int32
        Public Valore As Decimal
        Public Nota As String
        Public TimeStamp As Object

        ''' <summary>
        ''' Sets every field to a sentinel, so GetItem returns ID = -1 when no row matches.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDTessFid = -1
            Me.IDAccumulatoreFid = -1
            Me.CodTipo = Enumerati.TessFidMov_Tipo.Acquisizione
            Me.CodStato = Enumerati.TessFidMov_Stato.OK
            Me.CodContatoreSaldo = Enumerati.TessFidMov_ContatoreSaldo.Saldo_1
            Me.IDPVExec = -1
            Me.IDPVDest = -1
            ' Fixed placeholder date used only as the default.
            Me.Data = #1/1/1900#
            Me.IDScontrino = -1
            Me.NumRigaScontrino = -1
            Me.IDArtPremio = -1
            Me.Valore = 0
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns the ID of a movement whose columns all equal the given values, or -1 when none
    ''' matches; the filter also uses IDTessFidMovRitiro, which the structure does not carry.
    ''' </summary>
    Public Function GetItemID(IDTessFid As Integer, IDAccumulatoreFid As Integer, _
                              CodTipo As Enumerati.TessFidMov_Tipo, CodStato As Enumerati.TessFidMov_Stato, CodContatoreSaldo As Enumerati.TessFidMov_ContatoreSaldo, _
                              IDPVExec As Integer, IDPVDest As Integer, Data As Date, IDScontrino As Long, NumRigaScontrino As Integer, _
                              IDTessFidMovRitiro As Integer) As Int64
        Dim SQL As String
        Dim objValue As Object
        ' inizializza variabile stringa.
        SQL = String.Format("SELECT {0} IDTessFidMov FROM {1} ", _
                            "IDTessFidMov", Me.TableName) & _
              String.Format("WHERE {0} = {1} AND {2} = {3} AND {4} = {5:D} AND {6} = {7:D} ", _
                            "IDTessFid", IDTessFid, "IDAccumulatoreFid", IDAccumulatoreFid, "CodTipo", CodTipo, "CodStato", CodStato) & _
              String.Format("AND {0} = {1:D} AND {2} = {3} AND {4} = {5} AND {6} = '{7:yyyyMMdd HH:mm:ss.fff}' ", _
                            "CodContatoreSaldo", CodContatoreSaldo, "IDPVExec", IDPVExec, "IDPVDest", IDPVDest, "Data", Data) & _
              String.Format("AND {0} = {1} AND {2} = {3} AND {4} = {5}", _
                            "IDScontrino", IDScontrino, "NumRigaScontrino", NumRigaScontrino, "IDTessFidMovRitiro", IDTessFidMovRitiro)
        ' recupera ID.
        objValue = Me._MSSqlServer.ExecuteScalar(SQL, Me._DBConn)
        ' ExecuteScalar yields the first column of the first row, so with several matches only one
        ' ID comes back; Nothing or DBNull both map to -1.
        If (objValue IsNot Nothing) AndAlso Not (IsDBNull(objValue)) Then
            Return CType(objValue, Int64)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Loads a movement by ID, starting from SetDefault so an unknown ID gives a structure with ID
    ''' -1 instead of failing.
    ''' </summary>
    Public Function GetItem(IDTessFidMov As Int64) As TessFidMov
        Dim SQL As String
        Dim DRD As SqlDataReader
        Dim Item As New TessFidMov
        ' imposta la stringa SQL.
        SQL = String.Format("SELECT * " & _
                            "FROM {0} " & _
                            "WHERE IDTessFidMov = {1}", _
                            Me.TableName, IDTessFidMov)
        ' recupera il record dal database.
        DRD = Me._MSSqlServer.ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult, Me._MSSqlServer.DefaultTimeout)
        ' imposta i valori di default.
        Item.SetDefault()
        ' carica i dati nel buffer.
        If DRD.Read Then
            ' Each CType cast throws if the column holds DBNull, so these columns must be non-null
            ' in the table.
            Item.ID = CType(DRD.Item("IDTessFidMov"), Int64)
            Item.IDTessFid = CType(DRD.Item("IDTessFid"), Int32)
            Item.IDAccumulatoreFid = CType(DRD.Item("IDAccumulatoreFid"), Int32)
            Item.CodTipo = CType(DRD.Item("CodTipo"), Enumerati.TessFidMov_Tipo)
            Item.CodStato = CType(DRD.Item("CodStato"), Enumerati.TessFidMov_Stato)
            Item.CodContatoreSaldo = CType(DRD.Item("CodContatoreSaldo"), Enumerati.TessFidMov_ContatoreSaldo)
            Item.IDPVExec = CType(DRD.Item("IDPVExec"), Int32)
            Item.IDPVDest = CType(DRD.Item("IDPVDest"), Int32)
            Item.Data = CType(DRD.Item("Data"), Date)
            Item.IDScontrino = CType(DRD.Item("IDScontrino"), Int64)
            Item.NumRigaScontrino = CType(DRD.Item("NumRigaScontrino"), Int32)
            Item.IDArtPremio = CType(DRD.Item("IDArtPremio"), Int32)
            Item.Valore = CType(DRD.Item("Valore"), Decimal)
            ' Nota alone tolerates NULL, since DBNull.ToString returns an empty string, and
            ' surrounding spaces are trimmed.
            Item.Nota = DRD.Item("Nota").ToString.Trim
            ' The row version is kept as an opaque Object so it can be passed back unchanged to
            ' UpdItem.
            Item.TimeStamp = DRD.Item("TimeStampCol")
        End If
        ' Closed only after a normal read; an exception while casting leaves the reader open.
        DRD.Close()
        ' restituisce l'oggetto.
        Return Item
    End Function
    Public Sub AddItem(ByRef Item As TessFidMov)
        Dim SQL As New MSSqlServer.SqlDBStoredProc("uspInsTessFidMov", "@TimeStampCol", "@IDTessFidMov")
        ' imposta i parametri di aggiunta.
        SQL.ParamNames = New String() {"@IDTessFid", "@IDAccumulatoreFid", "@CodTipo", "@CodStato", "@CodContatoreSaldo", "@IDPVExec", "@IDPVDest", "@Data", "@IDScontrino", "@NumRigaScontrino", "@IDArtPremio", "@Valore", "@Nota", "@TimeStampCol", "@IDTessFidMov"}
        ' Enums go as numeric strings via D, and Nothing and -1L fill the two output slots that
        ' the procedure returns.
        SQL.ParamValues = New Object() {Item.IDTessFid, Item.IDAccumulatoreFid, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodContatoreSaldo.ToString("D"), Item.IDPVExec, Item.IDPVDest, Item.Data, Item.IDScontrino, Item.NumRigaScontrino, Item.IDArtPremio, Item.Valore, Item.Nota, Nothing, -1L}
        ' aggiunge l'elemento.
        Me._MSSqlServer.ExecStoredProcedure(SQL, Me._DBConn, SqlServer.MSSqlServer.ReturnValueType.NoReturn, Me._MSSqlServer.DefaultTimeout)
        ' imposta valori di ritorno.
        Item.ID = CLng(SQL.IDFieldValue)
        ' Stores the new row version so a later UpdItem can pass it as the original timestamp.
        Item.TimeStamp = SQL.TimeStampFieldValue
        ' aggiorna il log.
        Log.WriteSPLog(Log.LevelType.Audit, Log.LoggerType.Database, "TessFidMovs AddItem", SQL.ParamNames, SQL.ParamValues, Nothing)
    End Sub
    ''' <summary>
    ''' Updates through uspUpdTessFidMov, reading back only the new timestamp, as no ID field is
    ''' named.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As TessFidMov)
        Dim SQL As New MSSqlServer.SqlDBStoredProc("uspUpdTessFidMov", "@TimeStampCol", Nothing)
        ' imposta i parametri di aggiornamento.
        SQL.ParamNames = New String() {"@IDTessFidMov", "@IDTessFid", "@IDAccumulatoreFid", "@CodTipo", "@CodStato", "@CodContatoreSaldo", "@IDPVExec", "@IDPVDest", "@Data", "@IDScontrino", "@NumRigaScontrino", "@IDArtPremio", "@Valore", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The current Item.TimeStamp goes in as @OriginalTimeStampCol while @TimeStampCol is left
        ' empty to receive the new value.
        SQL.ParamValues = New Object() {Item.ID, Item.IDTessFid, Item.IDAccumulatoreFid, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodContatoreSaldo.ToString("D"), Item.IDPVExec, Item.IDPVDest, Item.Data, Item.IDScontrino, Item.NumRigaScontrino, Item.IDArtPremio, Item.Valore, Item.Nota, Item.TimeStamp, Nothing}
        ' aggiorna l'elemento.
        Me._MSSqlServer.ExecStoredProcedure(SQL, Me._DBConn, SqlServer.MSSqlServer.ReturnValueType.NoReturn, Me._MSSqlServer.DefaultTimeout)
        ' imposta valori di ritorno.
        Item.TimeStamp = SQL.TimeStampFieldValue
        ' aggiorna il log.
        Log.WriteSPLog(Log.LevelType.Audit, Log.LoggerType.Database, "TessFidMovs UpdItem", SQL.ParamNames, SQL.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' Marks one movement as exported by setting FLEsportato to 1; this column is not in the
    ''' structure, so GetItem and UpdItem neither read nor change it.
    ''' </summary>
    Public Sub SetExportFlag(IDTessFidMov As Int64)
        ' variabili.
        Dim SQL As String

        ' imposta la stringa SQL.
        SQL = String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", Me.TableName, "FLEsportato", "IDTessFidMov", IDTessFidMov)

        ' operazione di update.
        Me._MSSqlServer.ExecuteNonQuery(SQL, Me._DBConn)
    End Sub

#End Region

#Region "Constructors"
    ' inizializza variabile oggetto.
    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' Passes the table name, a view name, the ID column and a one-element key-column array to
        ' the base class.
        MyBase.New(DBParams, "TesseraFidelity_Movimenti", "viewTesseraFidelity_Movimenti", "IDTessFidMov", New String() {"IDTessFidMov"})
    End Sub
#End Region

End Class
