' Binds the CategoriaTessereFidelity table, named as both table and view, to the base class, keyed
' by IDCategoriaTessFid and Codice.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class CategorieTessFid
    Inherits Anag.AnagBaseItemWithIntIDAndStrCode

    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "CategoriaTessereFidelity", "CategoriaTessereFidelity", "IDCategoriaTessFid", "Codice", New String() {"IDCategoriaTessFid"})
    End Sub

End Class
