' Stand-in for the payroll host's CDNPlcfg COM API: pay component types (CDN.TypWyplata)
Namespace CDNPlcfg
    Public Class TypySkladnikow
        Friend Sesja As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As TypSkladnika
            Get
                Dim pWiersz = Sesja.Pierwszy_Wiersz("SELECT * FROM CDN.TypWyplata WHERE " & filter)
                Return New TypSkladnika With {.ID = pWiersz("TWP_TwpId"), .Nazwa = pWiersz("TWP_Nazwa") & "", .WchodziDoWyplaty = Not Equals(pWiersz("TWP_WchodziDoWyplaty"), 0)}
            End Get
        End Property
    End Class

    Public Class TypSkladnika
        Public ID As Integer
        Public WchodziDoWyplaty As Boolean
        Friend Nazwa As String
    End Class
End Namespace
