' Stand-in for the payroll host's CDNBase COM API: login and sessions on the company database (SqlClient)
Namespace CDNBase
    Public Class Application
        Shared Zalogowany As Login
        Public Function Login(operatorName As String, password As String, company As String) As CDNBase.Login
            Dim pBazy = (New AdoSession With {.Baza = "CDN_KNF_Konfiguracja"}).Zapytanie("SELECT BAZ_NazwaBazy FROM CDN.Bazy WHERE BAZ_Nazwa = @p0", company)
            If pBazy.Rows.Count = 0 Then Throw New Exception("Nieznana firma: " & company)
            Zalogowany = New Login With {.Baza = pBazy.Rows(0)(0)}
            Return Zalogowany
        End Function
        Public Sub Logout()
            If Zalogowany IsNot Nothing Then Zalogowany.Baza = Nothing
            Zalogowany = Nothing
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Login
        Friend Baza As String
        Public Function CreateSession() As AdoSession
            If Baza Is Nothing Then Throw New InvalidOperationException("Wylogowano")
            Return New AdoSession With {.Baza = Baza}
        End Function
    End Class

    Public Class AdoSession
        Friend Baza As String
        Friend Wczytane_Wyplaty As New List(Of CDNWypb.Wyplata)

        Public Function CreateObject(progId As String) As Object
            Select Case progId.ToUpper
                Case "CDNPLCFG.TYPYSKLADNIKOW" : Return New CDNPlcfg.TypySkladnikow With {.Sesja = Me}
                Case "CDNWYPLATY.LISTYPLAC" : Return New CDNWypb.ListyPlac With {.Sesja = Me}
                Case "CDNWYPLATY.WYPLATY" : Return New CDNWypb.Wyplaty With {.Sesja = Me}
                Case "CDN.PRACOWNICY" : Return New CDNPrac.Pracownicy With {.Sesja = Me}
                Case "CDNWYPLATY.POLICZPODATKI" : Return New CDNWypb.PoliczPodatki With {.Sesja = Me}
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & progId)
        End Function

        ' Writes new (INSERT) and changed (UPDATE) elements, then their payslips' totals.
        Public Sub Save()
            For Each pWyplata In Wczytane_Wyplaty
                Dim pZmieniona = False
                For Each pElement In pWyplata.Elementy
                    Dim pStan = pElement.Stan_Biezacy
                    If pElement.ID = 0 Then
                        pElement.ID = Pierwszy_Wiersz("INSERT INTO CDN.WypElementy (WPE_WplId, WPE_PraId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_Netto) VALUES (@p0, @p1, @p2, @p3, @p4, @p5); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                 pWyplata.ID, pWyplata.PraId, pElement.Podstawowy.Typ.ID, pElement.Podstawowy.Typ.Nazwa, pElement.Wartosc, pElement.Netto)(0)
                    ElseIf pStan <> pElement.Stan_Zapisany Then
                        Zapytanie("UPDATE CDN.WypElementy SET WPE_TwpId = @p0, WPE_Nazwa = @p1, WPE_Wartosc = @p2, WPE_Netto = @p3 WHERE WPE_WpeId = @p4",
                          pElement.Podstawowy.Typ.ID, pElement.Podstawowy.Typ.Nazwa, pElement.Wartosc, pElement.Netto, pElement.ID)
                    Else
                        Continue For
                    End If
                    pElement.Stan_Zapisany = pStan
                    pZmieniona = True
                Next
                If pZmieniona Then Zapytanie("UPDATE CDN.Wyplaty SET WPL_Brutto = @p0, WPL_Wartosc = @p1 WHERE WPL_WplId = @p2", pWyplata.Brutto, pWyplata.Netto, pWyplata.ID)
            Next
        End Sub

        Friend Function Zapytanie(sql As String, ParamArray parametry() As Object) As DataTable
            Zapytanie = New DataTable
            Dim pSerwer = If(Environment.GetEnvironmentVariable("CDN_SERWER"), "localhost")
            Using pPolaczenie As New SqlConnection("Data Source=" & pSerwer & ";Initial Catalog=" & Baza & ";user id=sa;password=sa"), pAdapter As New SqlDataAdapter(sql, pPolaczenie)
                For i = 0 To parametry.Length - 1
                    pAdapter.SelectCommand.Parameters.AddWithValue("@p" & i, parametry(i))
                Next
                pAdapter.Fill(Zapytanie)
            End Using
        End Function

        ' First row of the query; throws when there is none.
        Friend Function Pierwszy_Wiersz(sql As String, ParamArray parametry() As Object) As DataRow
            Dim pTabela = Zapytanie(sql, parametry)
            If pTabela.Rows.Count = 0 Then Throw New Exception("Nie znaleziono: " & sql)
            Return pTabela.Rows(0)
        End Function
    End Class
End Namespace
