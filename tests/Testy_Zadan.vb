Imports JK_Bibliotekax_4.JK_Rejestry

''' <summary>
''' One test for each job of the program, through Form1 as the start creates it.
''' </summary>
Public Class Testy_Zadan

    ''' <summary>
    ''' The registry name of the addition list that Otworz fills; the configuration test reads the
    ''' saved selection back under this same name.
    ''' </summary>
    Private Const Lista_Dodatkow As String = "Lista dodatków do wyświetlenia rozdzielona średnikiem"

    ''' <summary>
    ''' Reads one field from each item of a data-bound combo box, in display order, so a test can
    ''' compare what the user sees with an expected array; every item must be a DataRowView or the
    ''' cast throws.
    ''' </summary>
    Private Shared Function Pozycje(ByVal pCombo As ComboBox, ByVal pPole As String) As String()
        Return pCombo.Items.Cast(Of DataRowView).Select(Function(r) r(pPole).ToString).ToArray
    End Function

    <Fact>
    Public Sub Start_Laczy_Tworzy_Tabele_Kasuje_Stare_Wiersze_Rejestruje_Ustawienia()
        ' Dropping the table and setting the per-database flag back to "Nie" makes the start build
        ' the table again instead of treating it as up to date.
        SQL("DROP TABLE IF EXISTS dbo.JK_DorreLor4")
        Rejestr_ZapiszPath("Aktualizacje tabel", String.Format(Flaga, "CDN_Firma1"), "Nie", False)
        Using pKlucz = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
            ' Deleting the sheet name lets the test see the start register it again with its
            ' default value "Dodatki".
            pKlucz.DeleteValue("Nazwa arkusza do importu", False)
        End Using
        ' Blank server and database make the constructor ask for connection data; Odpowiadaj after
        ' them starts the timer that answers that dialog.
        Ustaw("Serwer", "") : Ustaw("Baza", "")
        Odpowiadaj()
        ' Counts how often the connection dialog is answered; the count must be exactly 1, and it
        ' is checked right after New, so the question comes from the constructor and not from Show
        ' or Load.
        Dim pPytania As Integer = 0
        Odpowiedz = Sub(f)
                        pPytania += 1
                        f.Controls("TextBox_Serwer").Text = "localhost" : f.Controls("TextBox_Baza").Text = "CDN_Firma1"
                        f.Controls("TextBox_Użytkownik").Text = "sa" : f.Controls("TextBox_Hasło").Text = "sa"
                        f.DialogResult = DialogResult.OK
                    End Sub
        Dim pForm As New Form1
        Assert.Equal(1, pPytania)
        Assert.Equal("Tak", Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", String.Format(Flaga, "CDN_Firma1"), ""))
        Assert.Equal("Dodatki", Rejestr_Odczytaj("Nazwa arkusza do importu", False))
        Assert.Equal("CDN_Firma1", Rejestr_Odczytaj("Baza", False))
        ' Two rows dated 4 and 2 days back; after Sprawdz_Tabele_DorreLor4 only the 2-day-old row
        ' remains, so rows of 4 days are removed and rows of 2 days are kept.
        SQL("INSERT INTO dbo.JK_DorreLor4 (JK_DorreLor4_Pracownik, JK_DorreLor4_Kwota, JK_DorreLor4_Guid, JK_DorreLor4_Stanowisko, JK_DorreLor4_TS) " &
            "VALUES ('stary', 1, 'g', 'inny', getdate() - 4), ('nowy', 1, 'g', 'inny', getdate() - 2)")
        Assert.True(pForm.Sprawdz_Tabele_DorreLor4())
        Assert.Equal({"nowy"}, SQL("SELECT JK_DorreLor4_Pracownik FROM dbo.JK_DorreLor4").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        pForm.Dispose()
    End Sub

    <Fact>
    Public Sub Okno_Glowne_Pokazuje_Listy_Dodatki_Wyplaty_I_Komunikaty()
        Dim f = Otworz()
        ' Pay lists come newest first, each shown as its date in brackets followed by its number.
        Assert.Equal({"[2026-03-31] EPP/2026/03", "[2026-02-27] EPP/2026/02"}, Pozycje(f.ComboBox_ListyPlac, "NumerPelny"))
        ' The registry lists premium before motivational, but the combo shows them ordered by
        ' their bracketed code, so DOD precedes PREM.
        Assert.Equal({"[DOD] Dodatek motywacyjny", "[PREM] Premia uznaniowa"}, Pozycje(f.ComboBox_Dodatek, "Dodatek"))
        Assert.Equal({"P001", "P002"}, Kolumna(f, "PRI_Kod"))
        ' With no file loaded, every row has placeholder texts in the addition column and in the
        ' file column.
        Assert.Equal({"Brak dodatku", "Brak dodatku"}, Kolumna(f, "WPE_Nazwa"))
        Assert.Equal({"Brak pracownika w pliku lub NIE wczytany plik!", "Brak pracownika w pliku lub NIE wczytany plik!"}, Kolumna(f, "JK_DorreLor4_Pracownik"))
        Assert.Contains(Komunikaty, Function(k) k.Contains("Pamietaj!!!"))
        f.Close()
        ' The callback runs before Load, so Load reads the unknown addition name; the test expects
        ' a message, not a failure.
        f = Otworz(Sub(x) Ustaw(Lista_Dodatkow, "Nieznany"))
        Assert.Contains(Komunikaty, Function(k) k.Contains("Brak dodatków lub błąd konfiguracji dodatków!"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Zmiana_Listy_Lub_Dodatku_Wczytuje_Siatke()
        Dim f = Otworz()
        ' Index 1 is the premium addition because the items are ordered by code, so the grid now
        ' shows that addition for P001.
        f.ComboBox_Dodatek.SelectedIndex = 1
        Assert.Equal("Premia uznaniowa", Wiersz(f, "P001").Cells("WPE_Nazwa").Value)
        ' Index 1 is the older February list, which has four employees; the codes are sorted
        ' because the test does not depend on row order.
        f.ComboBox_ListyPlac.SelectedIndex = 1
        Assert.Equal({"P001", "P002", "P003", "P004"}, Kolumna(f, "PRI_Kod").OrderBy(Function(k) k))
        Assert.Equal(800D, CDec(Wiersz(f, "P001").Cells("WPE_Wartosc_Brutto").Value))
        f.Close()
    End Sub

    <Fact>
    Public Sub Odswiez_Zachowuje_Wybor_I_Pokazuje_Zmiany()
        Dim f = Otworz()
        f.ComboBox_ListyPlac.SelectedIndex = 1
        ' Adds the DOD addition (type 53) of 100 to payout 6 of employee 4, so a refresh must make
        ' it appear; the Finally block deletes it whatever the outcome, so other tests see the
        ' original data.
        SQL("INSERT INTO CDN.WypElementy (WPE_WplId, WPE_PraId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_Netto) VALUES (6, 4, 53, 'Dodatek motywacyjny', 100, 68.17)")
        Try
            ' Refresh must reload the grid and still keep both selections, the February list and
            ' the first addition.
            f.Button_OdswiezLP.PerformClick()
            Assert.Equal("[2026-02-27] EPP/2026/02", f.ComboBox_ListyPlac.Text)
            Assert.Equal("[DOD] Dodatek motywacyjny", f.ComboBox_Dodatek.Text)
            Assert.Equal(100D, CDec(Wiersz(f, "P004").Cells("WPE_Wartosc_Brutto").Value))
        Finally
            SQL("DELETE FROM CDN.WypElementy WHERE WPE_WplId = 6 AND WPE_TwpId = 53")
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Konfiguracja_Dodatkow_Zapisuje_Liste()
        Dim f = Otworz()
        Dim pZaznaczone As String() = Nothing
        ' The dialog handler records which entries start checked, expects three candidates,
        ' unchecks item 1 and confirms; afterwards only the premium remains in the registry, so
        ' item 1 was the motivational addition.
        Odpowiedz = Sub(d)
                        Dim pLista = CType(d, JK_Form_CheckedListBox).CheckedListBox
                        pZaznaczone = pLista.CheckedItems.Cast(Of ListItem).Select(Function(i) i.Name).ToArray
                        Assert.Equal(3, pLista.Items.Count)
                        pLista.SetItemChecked(1, False)
                        d.DialogResult = DialogResult.OK
                    End Sub
        ' PerformClick returns only after the timer handler closes the modal dialog, so the
        ' asserts below see what it saved.
        f.Button_Konfiguracja_Dodatków.PerformClick()
        Assert.Equal({"[DOD] Dodatek motywacyjny", "[PREM] Premia uznaniowa"}, pZaznaczone)
        Assert.Equal("Premia uznaniowa", Rejestr_Odczytaj(Lista_Dodatkow, False))
        Assert.Equal({"[PREM] Premia uznaniowa"}, Pozycje(f.ComboBox_Dodatek, "Dodatek"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Import_Pliku_Zapisuje_Wiersze_I_Wlacza_Przeliczanie()
        Dim f = Otworz()
        ' Reading the file already writes its rows to dbo.JK_DorreLor4 before any save; rows with
        ' the position 'inny', like those the first-start test inserts, are filtered out.
        Wybierz_Plik(f, "dodatki.xlsx")
        Assert.True(f.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import, liczba dokumentów: 3", f.Button_Zapisz.Text)
        Assert.Equal({"P001", "P002", "P004"}, SQL("SELECT JK_DorreLor4_Pracownik FROM dbo.JK_DorreLor4 WHERE JK_DorreLor4_Stanowisko <> 'inny' ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Equal(1000D, CDec(Wiersz(f, "P001").Cells("JK_DorreLor4_Kwota").Value))
        Assert.Equal(1234.56D, CDec(Wiersz(f, "P002").Cells("JK_DorreLor4_Kwota").Value))
        f.Close()
    End Sub

    <Fact>
    Public Sub Kolory_Wierszy()
        Dim f = Otworz()
        f.ComboBox_ListyPlac.SelectedIndex = 1
        f.ComboBox_Dodatek.SelectedIndex = 1
        Wybierz_Plik(f, "kolory.xlsx")
        ' The styles are read only after the grid has been repainted and messages pumped a few
        ' times.
        For i As Integer = 1 To 3
            f.DGV.Refresh()
            Application.DoEvents()
        Next
        Assert.Equal(Color.LightGreen, Wiersz(f, "P001").Cells("PRI_Kod").Style.BackColor)
        Assert.Equal(Color.LightBlue, Wiersz(f, "P003").Cells("PRI_Kod").Style.BackColor)
        Assert.Equal(Color.LightPink, Wiersz(f, "P002").Cells("WPE_Nazwa").Style.BackColor)
        Assert.Equal(Color.Red, Wiersz(f, "P002").Cells("JK_DorreLor4_Kwota").Style.BackColor)
        Assert.Equal(Color.LightPink, Wiersz(f, "P004").Cells("JK_DorreLor4_Pracownik").Style.BackColor)
        f.Close()
    End Sub

    <Fact>
    Public Sub Przeliczanie_Ustawia_Netto_Dodatku_Na_Kwote_Z_Pliku()
        ' Puts the premium (type 52) into a known state: payout 10 has none, and payout 9 has a
        ' value of 650 and a net of 443.09.
        SQL("DELETE FROM CDN.WypElementy WHERE WPE_WplId = 10 AND WPE_TwpId = 52; UPDATE CDN.WypElementy SET WPE_Wartosc = 650, WPE_Netto = 443.09 WHERE WPE_WplId = 9 AND WPE_TwpId = 52")
        Dim pNetto = Function(pWplId As Integer) SQL("SELECT WPE_Netto FROM CDN.WypElementy WHERE WPE_TwpId = 52 AND WPE_WplId = " & pWplId).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray
        Dim f = Otworz()
        f.ComboBox_Dodatek.SelectedIndex = 1
        Wybierz_Plik(f, "dodatki.xlsx")
        ' In the demo version saving leaves net 443.09 untouched; only the full version sets it to
        ' the file amount of 1000 and adds the premium to payout 10 with net 1234.56.
        f.Button_Zapisz.PerformClick()
        Assert.Equal({443.09D}, pNetto(9))
        f._Czy_Wersja_Demo = False
        f.Button_Zapisz.PerformClick()
        Assert.Equal({1000D}, pNetto(9))
        Assert.Equal({1234.56D}, pNetto(10))
        Dim pStatus = Statusy.Select(Function(i) i.Text)
        Assert.Contains("Dodaję dodatek: [PREM] Premia uznaniowa.", pStatus)
        Assert.Contains("Przeliczam element dla : [P001] Kowalski Jan", pStatus)
        f.DGV.Refresh()
        Application.DoEvents()
        f.DGV.Refresh()
        ' After the repaints, P002 turns green once its new net matches the amount in the file.
        Assert.Equal(Color.LightGreen, Wiersz(f, "P002").Cells("PRI_Kod").Style.BackColor)
        f.Close()
    End Sub

    <Fact>
    Public Sub Zmiana_Firmy_Laczy_Z_Jej_Baza()
        ' Same reset for the second company, so switching to it must build its table, which then
        ' has no rows.
        SQL("DROP TABLE IF EXISTS dbo.JK_DorreLor4", "CDN_Firma2")
        Rejestr_ZapiszPath("Aktualizacje tabel", String.Format(Flaga, "CDN_Firma2"), "Nie", False)
        Dim f = Otworz()
        Dim pFirmy = f.TSCB_Wielofirmowosc.Items.Cast(Of ListItem).ToList
        Assert.Equal("Firma Demo 1", f.TSCB_Wielofirmowosc.SelectedItem.Name)
        ' With the default licence number, choosing the second company keeps the connection on
        ' CDN_Firma1; after setting number 2 the test selects the first company and then the
        ' second, because selecting the item already selected would cause no change.
        f.TSCB_Wielofirmowosc.SelectedItem = pFirmy.First(Function(i) i.Value = "CDN_Firma2")
        Assert.Equal("CDN_Firma1", Connection_Baza.Database)
        f._Licencja_WersjaNr = 2
        f.TSCB_Wielofirmowosc.SelectedItem = pFirmy.First(Function(i) i.Value = "CDN_Firma1")
        f.TSCB_Wielofirmowosc.SelectedItem = pFirmy.First(Function(i) i.Value = "CDN_Firma2")
        Assert.Equal("CDN_Firma2", Connection_Baza.Database)
        Assert.Equal(0, SQL("SELECT JK_DorreLor4_Kwota FROM dbo.JK_DorreLor4", "CDN_Firma2").Rows.Count)
        Assert.Equal({"[2026-05-29] LP/F2/2026/05"}, Pozycje(f.ComboBox_ListyPlac, "NumerPelny"))
        Assert.Equal({"K001", "K002"}, Kolumna(f, "PRI_Kod").OrderBy(Function(k) k))
        f.Close()
    End Sub

    <Fact>
    Public Sub Ustawienia_Zmienione_W_Panelu_Czyta_Nastepny_Start()
        Const pFiltr As String = "Filtr SQL (where) ograniczający wyświetlanie list płac (tabela ListyPlac)"
        Dim f = Otworz()
        f.TSB_Ustawienia.PerformClick()
        Assert.True(f._Form_Opcje.Visible)
        ' The options panel finds the filter editor by its Tag; widening the filter makes the next
        ' start show 3 lists, which proves the saved value is read at start; the Finally block
        ' restores the default filter so that other tests again see two lists.
        Kontrolki(f._Form_Opcje).First(Function(c) pFiltr.Equals(c.Tag)).Text = "LPL_LplId > 0"
        CType(Kontrolki(f._Form_Opcje).First(Function(c) c.Name = "Button_Zapisz"), Button).PerformClick()
        f.Close()
        Try
            f = Otworz()
            Assert.Equal(3, f.ComboBox_ListyPlac.Items.Count)
            f.Close()
        Finally
            Ustaw(pFiltr, " LPL_Zamknieta <> 1 or LPL_Zamknieta is null ")
        End Try
    End Sub

End Class
