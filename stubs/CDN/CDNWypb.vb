' Stand-in for the payroll host's CDNWypb COM API: payroll lists, payslips (CDN.Wyplaty) and their elements (CDN.WypElementy)
Namespace CDNWypb
    Public Class Okres
        Public Period, MonthYear As Object
    End Class

    Public Class ListyPlac
        Friend S As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As ListaPlac
            Get
                Dim r = S.R("SELECT * FROM CDN.ListyPlac WHERE " & filter)
                Return New ListaPlac With {.ID = r("LPL_LplId"), .MiesiacDeklaracji = New Okres With {.MonthYear = Val(r("LPL_RokDek") & "") * 100 + Val(r("LPL_MiesiacDek") & "")}}
            End Get
        End Property
    End Class

    Public Class ListaPlac
        Public ID As Integer
        Public MiesiacDeklaracji As Okres
    End Class

    Public Class Wyplaty
        Friend S As CDNBase.AdoSession
        Default Public ReadOnly Property Item(filter As String) As Wyplata
            Get
                Dim r = S.R("SELECT * FROM CDN.Wyplaty WHERE " & filter)
                Dim w As New Wyplata With {.ID = r("WPL_WplId"), .PraId = r("WPL_PraId"), .Brutto = r("WPL_Brutto"), .Netto = r("WPL_Wartosc")}
                w.Okres.Period = r("WPL_DataOd")
                For Each d As DataRow In S.Q("SELECT * FROM CDN.WypElementy LEFT JOIN CDN.TypWyplata ON WPE_TwpId = TWP_TwpId WHERE WPE_WplId = @p0 ORDER BY WPE_WpeId", w.ID).Rows
                    Dim e As New WypElementClass With {.ID = d("WPE_WpeId"), .Wyplata = w, .Wartosc = d("WPE_Wartosc"), .Netto = d("WPE_Netto")}
                    e.Podstawowy.Typ = New CDNPlcfg.TypSkladnika With {.ID = d("WPE_TwpId"), .Nazwa = d("WPE_Nazwa") & "", .WchodziDoWyplaty = Not Equals(d("TWP_WchodziDoWyplaty"), 0)}
                    e.Stan = e.Sig
                    w.Elementy.Add(e)
                Next
                S.Wpl.Add(w)
                Return w
            End Get
        End Property
    End Class

    Public Class Wyplata
        Public ID As Integer
        Friend PraId As Integer, Brutto As Decimal
        Public Netto As Decimal
        Public Okres As New Okres
        Public Elementy As New WypElementy With {.W = Me}

        ' Gross of all elements; net of those whose type counts towards the payout.
        Public Sub PrzeliczWartosc()
            Brutto = 0 : Netto = 0
            For Each e In Elementy
                Brutto += e.Wartosc
                If e.Podstawowy.Typ.WchodziDoWyplaty Then Netto += e.Netto
            Next
        End Sub

        Public Sub PrzeliczZajeciaWynagr()
        End Sub
    End Class

    Public Class WypElementy
        Inherits List(Of WypElementClass)
        Friend W As Wyplata
        Public Function AddNew() As WypElementClass
            AddNew = New WypElementClass With {.Wyplata = W}
            Add(AddNew)
        End Function
    End Class

    Public Class WypElementClass
        Public ID As Integer
        Public Wyplata As Wyplata
        Public Podstawowy As New WypSkladnik
        Friend Netto As Decimal, Stan As String
        Dim g As Decimal

        Public Property Wartosc As Decimal
            Get
                Return g
            End Get
            Set(v As Decimal)
                g = Math.Round(v, 2, MidpointRounding.AwayFromZero)
            End Set
        End Property

        Public ReadOnly Property Skladniki As WypSkladnik()
            Get
                Return {Podstawowy}
            End Get
        End Property

        Friend Function Sig() As String
            Return Podstawowy.Typ.ID & "|" & Podstawowy.Typ.Nazwa & "|" & g & "|" & Netto
        End Function

        ' Net from gross: social 13.71%, then health 9% and tax 12% of the rest, each to the grosz.
        Friend Sub Licz()
            Dim s = Math.Round(g * 0.1371D, 2, MidpointRounding.AwayFromZero), r = g - s
            Netto = r - Math.Round(r * 0.09D, 2, MidpointRounding.AwayFromZero) - Math.Round(r * 0.12D, 2, MidpointRounding.AwayFromZero)
        End Sub
    End Class

    ' The element's type and name (WPE_TwpId, WPE_Nazwa) come from Typ.
    Public Class WypSkladnik
        Public Okres As New Okres
        Public Typ As CDNPlcfg.TypSkladnika
    End Class

    Public Class PoliczPodatki
        Friend S As CDNBase.AdoSession
        Public Pracownik As CDNPrac.Pracownik
        Public MiesiacDeklaracji As Object
        Public ListaPlac As ListaPlac

        ' Recomputes the nets of this employee's payslips loaded in the session, and their sums.
        Public Sub Przelicz()
            For Each w In S.Wpl
                If w.PraId = Pracownik.ID Then
                    For Each e In w.Elementy
                        e.Licz()
                    Next
                    w.PrzeliczWartosc()
                End If
            Next
        End Sub
    End Class
End Namespace
