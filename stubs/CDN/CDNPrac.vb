' Stand-in for the payroll host's CDNPrac COM API: employees (CDN.PracKod, CDN.Pracidx)
Namespace CDNPrac
    Public Class Pracownicy
        Friend Sesja As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As Pracownik
            Get
                Dim pWiersz = Sesja.Pierwszy_Wiersz("SELECT * FROM CDN.PracKod INNER JOIN CDN.Pracidx ON PRA_PraId = PRI_PraId WHERE " & filter)
                Return New Pracownik With {.ID = pWiersz("PRA_PraId"), .Kod = pWiersz("PRI_Kod") & "", .NazwiskoImie = pWiersz("PRI_Nazwisko") & " " & pWiersz("PRI_Imie1")}
            End Get
        End Property
    End Class

    Public Class Pracownik
        Public ID As Integer
        Public Kod, NazwiskoImie As String
    End Class
End Namespace
