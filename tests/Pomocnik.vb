''' <summary>
''' Starts Form1 as the program does, against the sample company "Firma Demo 1", and answers its modal windows:
''' messages are read and confirmed, any other dialog is handed to Odpowiedz.
''' </summary>
Public Module Pomocnik
    Public Komunikaty As New List(Of String)
    Public Odpowiedz As Action(Of Form)
    Private Zegar As Timer

    Public Sub Ustaw(ByVal pNazwa As String, ByVal pWartosc As String)
        JK_Rejestry.Rejestr_Zapisz(pNazwa, pWartosc, False)
    End Sub

    Public Function Otworz(Optional ByVal pBaza As String = "CDN_Firma1") As Form1
        Ustaw("Serwer", "localhost") : Ustaw("Baza", pBaza) : Ustaw("Użytkownik", "sa") : Ustaw("Hasło", "sa") : Ustaw("Zintegrowane", "Nie")
        Ustaw("Lista dodatków do wyświetlenia rozdzielona średnikiem", "Premia uznaniowa;Dodatek motywacyjny")
        Komunikaty.Clear()
        Odpowiedz = Nothing
        Zegar = New Timer With {.Interval = 50}
        AddHandler Zegar.Tick, AddressOf Odpowiadaj
        Zegar.Start()
        Dim pForm As New Form1
        pForm.Show()
        Application.DoEvents()
        Return pForm
    End Function

    Private Sub Odpowiadaj(sender As Object, e As EventArgs)
        For Each pF As Form In Application.OpenForms.Cast(Of Form).ToList
            If pF.Name = "JK_Komunikat" Then
                Komunikaty.Add(pF.Controls("Label_Tekst").Text)
                pF.DialogResult = DialogResult.OK
            ElseIf pF.Modal And Odpowiedz IsNot Nothing Then
                Odpowiedz(pF)
            End If
        Next
    End Sub

    Public Function SQL(ByVal pSQL As String, Optional ByVal pBaza As String = "CDN_Firma1") As DataTable
        SQL = New DataTable
        Using pDA As New SqlDataAdapter(pSQL, "Data Source=localhost;Initial Catalog=" & pBaza & ";user id=sa;password=sa")
            pDA.Fill(SQL)
        End Using
    End Function

    Public Function Kolumna(ByVal pForm As Form1, ByVal pAlias As String) As List(Of Object)
        Return pForm.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(pAlias).Value).ToList
    End Function
End Module
