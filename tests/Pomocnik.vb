''' <summary>
''' Starts Form1 as the program does, against the sample company "Firma Demo 1", and answers its modal windows:
''' messages are read and confirmed, any other dialog is handed to Odpowiedz, or closed and noted when none is expected.
''' </summary>
Public Module Pomocnik
    Public Komunikaty As New List(Of String)
    Public Odpowiedz As Action(Of Form)
    Private Zegar As Timer
    ' Form1 names the flag with My.Application.Info.Version: the version of the process's entry assembly.
    Public ReadOnly Flaga As String = "Aktualizacja tabeli JK_DorreLor4 [{0}] " & If(Reflection.Assembly.GetEntryAssembly(), GetType(Form1).Assembly).GetName.Version.ToString

    Public Sub Ustaw(ByVal pNazwa As String, ByVal pWartosc As String)
        JK_Rejestry.Rejestr_Zapisz(pNazwa, pWartosc, False)
    End Sub

    Public Sub Odpowiadaj()
        Komunikaty.Clear()
        Odpowiedz = Nothing
        If Zegar IsNot Nothing Then Zegar.Dispose()
        Zegar = New Timer With {.Interval = 50}
        AddHandler Zegar.Tick, Sub()
                                   For Each pF As Form In Application.OpenForms.Cast(Of Form).ToList
                                       If pF.Name = "JK_Komunikat" Then
                                           Komunikaty.Add(pF.Controls("Label_Tekst").Text)
                                           pF.DialogResult = DialogResult.OK
                                       ElseIf pF.Modal And Odpowiedz IsNot Nothing Then
                                           Odpowiedz(pF)
                                       ElseIf pF.Modal Then
                                           Komunikaty.Add("Nieoczekiwane okno: " & pF.Text)
                                           pF.DialogResult = DialogResult.Cancel
                                       End If
                                   Next
                               End Sub
        Zegar.Start()
    End Sub

    ''' <summary>
    ''' The main window as the start creates it; pPrzedStartem runs between the constructor and Load.
    ''' </summary>
    Public Function Otworz(Optional ByVal pPrzedStartem As Action(Of Form1) = Nothing) As Form1
        Ustaw("Serwer", "localhost") : Ustaw("Baza", "CDN_Firma1") : Ustaw("Użytkownik", "sa") : Ustaw("Hasło", "sa") : Ustaw("Zintegrowane", "Nie")
        Ustaw("Lista dodatków do wyświetlenia rozdzielona średnikiem", "Premia uznaniowa;Dodatek motywacyjny")
        ' The databases may be newer than the registry: the table is checked at every start.
        JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", String.Format(Flaga, "CDN_Firma1"), "Nie", False)
        Odpowiadaj()
        Dim pForm As New Form1
        If pPrzedStartem IsNot Nothing Then pPrzedStartem(pForm)
        pForm.Show()
        Application.DoEvents()
        Return pForm
    End Function

    Public Function Kontrolki(ByVal pC As Control) As IEnumerable(Of Control)
        Return pC.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Kontrolki(c)))
    End Function

    ''' <summary>
    ''' Answers the next file dialog with a file of tests/dane, or cancels it (Nothing).
    ''' </summary>
    Public Sub Wybierz_Plik(ByVal pForm As Form1, ByVal pPlik As String)
        Odpowiedz = Sub(f)
                        Dim pK = Kontrolki(f)
                        If pPlik IsNot Nothing Then pK.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text =
                            IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Pomocnik).Assembly.Location), "dane", pPlik)
                        pK.OfType(Of Button).First(Function(b) b.Text.Contains(If(pPlik Is Nothing, "Cancel", "Open"))).PerformClick()
                    End Sub
        pForm.Button_WczytajPlik.PerformClick()
        Odpowiedz = Nothing
    End Sub

    Public Function SQL(ByVal pSQL As String, Optional ByVal pBaza As String = "CDN_Firma1") As DataTable
        SQL = New DataTable
        Using pDA As New SqlDataAdapter(pSQL, "Data Source=localhost;Initial Catalog=" & pBaza & ";user id=sa;password=sa")
            pDA.Fill(SQL)
        End Using
    End Function

    Public Function Kolumna(ByVal pForm As Form1, ByVal pAlias As String) As List(Of String)
        Return pForm.DGV.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(pAlias).Value.ToString).ToList
    End Function

    Public Function Statusy() As List(Of ListViewItem)
        Return CType(Form_Status.Controls("LV_Status"), ListView).Items.Cast(Of ListViewItem).ToList
    End Function

    Public Function Wiersz(ByVal pForm As Form1, ByVal pAkronim As String) As DataGridViewRow
        Return pForm.DGV.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("PRI_Kod").Value = pAkronim)
    End Function
End Module
