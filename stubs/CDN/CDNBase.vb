' Stand-in for the payroll host's CDNBase COM API: login and sessions on the company database (SqlClient)
Namespace CDNBase
    Public Class Application
        Shared L As Login
        Public Function Login(operatorName As String, password As String, company As String) As CDNBase.Login
            Dim t = (New AdoSession With {.Baza = "CDN_KNF_Konfiguracja"}).Q("SELECT BAZ_NazwaBazy FROM CDN.Bazy WHERE BAZ_Nazwa = @p0", company)
            If t.Rows.Count = 0 Then Throw New Exception("Nieznana firma: " & company)
            L = New Login With {.Baza = t.Rows(0)(0)}
            Return L
        End Function
        Public Sub Logout()
            If L IsNot Nothing Then L.Baza = Nothing
            L = Nothing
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
        Friend Wpl As New List(Of CDNWypb.Wyplata)

        Public Function CreateObject(progId As String) As Object
            Select Case progId.ToUpper
                Case "CDNPLCFG.TYPYSKLADNIKOW" : Return New CDNPlcfg.TypySkladnikow With {.S = Me}
                Case "CDNWYPLATY.LISTYPLAC" : Return New CDNWypb.ListyPlac With {.S = Me}
                Case "CDNWYPLATY.WYPLATY" : Return New CDNWypb.Wyplaty With {.S = Me}
                Case "CDN.PRACOWNICY" : Return New CDNPrac.Pracownicy With {.S = Me}
                Case "CDNWYPLATY.POLICZPODATKI" : Return New CDNWypb.PoliczPodatki With {.S = Me}
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & progId)
        End Function

        ' Writes new (INSERT) and changed (UPDATE) elements, then their payslips' totals.
        Public Sub Save()
            For Each w In Wpl
                Dim z = False
                For Each e In w.Elementy
                    Dim k = e.Sig
                    If e.ID = 0 Then
                        e.ID = R("INSERT INTO CDN.WypElementy (WPE_WplId, WPE_PraId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_Netto) VALUES (@p0, @p1, @p2, @p3, @p4, @p5); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                 w.ID, w.PraId, e.Podstawowy.Typ.ID, e.Podstawowy.Typ.Nazwa, e.Wartosc, e.Netto)(0)
                    ElseIf k <> e.Stan Then
                        Q("UPDATE CDN.WypElementy SET WPE_TwpId = @p0, WPE_Nazwa = @p1, WPE_Wartosc = @p2, WPE_Netto = @p3 WHERE WPE_WpeId = @p4",
                          e.Podstawowy.Typ.ID, e.Podstawowy.Typ.Nazwa, e.Wartosc, e.Netto, e.ID)
                    Else
                        Continue For
                    End If
                    e.Stan = k
                    z = True
                Next
                If z Then Q("UPDATE CDN.Wyplaty SET WPL_Brutto = @p0, WPL_Wartosc = @p1 WHERE WPL_WplId = @p2", w.Brutto, w.Netto, w.ID)
            Next
        End Sub

        Friend Function Q(sql As String, ParamArray p() As Object) As DataTable
            Q = New DataTable
            Dim s = If(Environment.GetEnvironmentVariable("CDN_SERWER"), "localhost")
            Using c As New SqlConnection("Data Source=" & s & ";Initial Catalog=" & Baza & ";user id=sa;password=sa"), a As New SqlDataAdapter(sql, c)
                For i = 0 To p.Length - 1
                    a.SelectCommand.Parameters.AddWithValue("@p" & i, p(i))
                Next
                a.Fill(Q)
            End Using
        End Function

        ' First row of the query; throws when there is none.
        Friend Function R(sql As String, ParamArray p() As Object) As DataRow
            Dim t = Q(sql, p)
            If t.Rows.Count = 0 Then Throw New Exception("Nie znaleziono: " & sql)
            Return t.Rows(0)
        End Function
    End Class
End Namespace
