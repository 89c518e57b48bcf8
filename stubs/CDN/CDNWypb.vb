' Stand-in for the payroll host's CDNWypb COM API: payroll lists, payslips (CDN.Wyplaty) and their elements (CDN.WypElementy)
Namespace CDNWypb
    Public Class Okres
        Public Period, MonthYear As Object
    End Class

    Public Class ListyPlac
        Friend Sesja As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As ListaPlac
            Get
                Dim pWiersz = Sesja.Pierwszy_Wiersz("SELECT * FROM CDN.ListyPlac WHERE " & filter)
                Return New ListaPlac With {.ID = pWiersz("LPL_LplId"), .MiesiacDeklaracji = New Okres With {.MonthYear = Val(pWiersz("LPL_RokDek") & "") * 100 + Val(pWiersz("LPL_MiesiacDek") & "")}}
            End Get
        End Property
    End Class

    Public Class ListaPlac
        Public ID As Integer
        Public MiesiacDeklaracji As Okres
    End Class

    Public Class Wyplaty
        Friend Sesja As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As Wyplata
            Get
                Dim pWiersz = Sesja.Pierwszy_Wiersz("SELECT * FROM CDN.Wyplaty WHERE " & filter)
                Dim pWyplata As New Wyplata With {.ID = pWiersz("WPL_WplId"), .PraId = pWiersz("WPL_PraId"), .Brutto = pWiersz("WPL_Brutto"), .Netto = pWiersz("WPL_Wartosc")}
                pWyplata.Okres.Period = pWiersz("WPL_DataOd")
                For Each pWierszElementu As DataRow In Sesja.Zapytanie("SELECT * FROM CDN.WypElementy LEFT JOIN CDN.TypWyplata ON WPE_TwpId = TWP_TwpId WHERE WPE_WplId = @p0 ORDER BY WPE_WpeId", pWyplata.ID).Rows
                    Dim pElement As New WypElementClass With {.ID = pWierszElementu("WPE_WpeId"), .Wyplata = pWyplata, .Wartosc = pWierszElementu("WPE_Wartosc"), .Netto = pWierszElementu("WPE_Netto")}
                    pElement.Podstawowy.Typ = New CDNPlcfg.TypSkladnika With {.ID = pWierszElementu("WPE_TwpId"), .Nazwa = pWierszElementu("WPE_Nazwa") & "", .WchodziDoWyplaty = Not Equals(pWierszElementu("TWP_WchodziDoWyplaty"), 0)}
                    pElement.Stan_Zapisany = pElement.Stan_Biezacy
                    pWyplata.Elementy.Add(pElement)
                Next
                Sesja.Wczytane_Wyplaty.Add(pWyplata)
                Return pWyplata
            End Get
        End Property
    End Class

    Public Class Wyplata
        Public ID As Integer
        Friend PraId As Integer, Brutto As Decimal
        Public Netto As Decimal
        Public Okres As New Okres
        Public Elementy As New WypElementy With {.Wyplata = Me}

        ' Gross of all elements; net of those whose type counts towards the payout.
        Public Sub PrzeliczWartosc()
            Brutto = 0 : Netto = 0
            For Each pElement In Elementy
                Brutto += pElement.Wartosc
                If pElement.Podstawowy.Typ.WchodziDoWyplaty Then Netto += pElement.Netto
            Next
        End Sub

        Public Sub PrzeliczZajeciaWynagr()
        End Sub
    End Class

    Public Class WypElementy
        Inherits List(Of WypElementClass)
        Friend Wyplata As Wyplata
        Public Function AddNew() As WypElementClass
            AddNew = New WypElementClass With {.Wyplata = Wyplata}
            Add(AddNew)
        End Function
    End Class

    Public Class WypElementClass
        Public ID As Integer
        Public Wyplata As Wyplata
        Public Podstawowy As New WypSkladnik
        Friend Netto As Decimal, Stan_Zapisany As String
        Dim _Wartosc As Decimal

        Public Property Wartosc As Decimal
            Get
                Return _Wartosc
            End Get
            Set(value As Decimal)
                _Wartosc = Math.Round(value, 2, MidpointRounding.AwayFromZero)
            End Set
        End Property

        Public ReadOnly Property Skladniki As WypSkladnik()
            Get
                Return {Podstawowy}
            End Get
        End Property

        Friend Function Stan_Biezacy() As String
            Return Podstawowy.Typ.ID & "|" & Podstawowy.Typ.Nazwa & "|" & _Wartosc & "|" & Netto
        End Function

        ' Net from gross: social 13.71%, then health 9% and tax 12% of the rest, each to the grosz.
        Friend Sub Przelicz_Netto()
            Dim pSpoleczne = Math.Round(_Wartosc * 0.1371D, 2, MidpointRounding.AwayFromZero), pReszta = _Wartosc - pSpoleczne
            Netto = pReszta - Math.Round(pReszta * 0.09D, 2, MidpointRounding.AwayFromZero) - Math.Round(pReszta * 0.12D, 2, MidpointRounding.AwayFromZero)
        End Sub
    End Class

    ' The element's type and name (WPE_TwpId, WPE_Nazwa) come from Typ.
    Public Class WypSkladnik
        Public Okres As New Okres
        Public Typ As CDNPlcfg.TypSkladnika
    End Class

    Public Class PoliczPodatki
        Friend Sesja As CDNBase.AdoSession
        Public Pracownik As CDNPrac.Pracownik
        Public MiesiacDeklaracji As Object
        Public ListaPlac As ListaPlac

        ' Recomputes the nets of this employee's payslips loaded in the session, and their sums.
        Public Sub Przelicz()
            For Each pWyplata In Sesja.Wczytane_Wyplaty
                If pWyplata.PraId = Pracownik.ID Then
                    For Each pElement In pWyplata.Elementy
                        pElement.Przelicz_Netto()
                    Next
                    pWyplata.PrzeliczWartosc()
                End If
            Next
        End Sub
    End Class
End Namespace
