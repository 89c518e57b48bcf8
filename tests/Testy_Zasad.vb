Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Wspolne_Scripty_SQL

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class Testy_Zasad

    <Fact>
    Public Sub Pomocnicy_Tabel_Zwracaja_Wynik_Lub_Minus_1_Z_Komunikatem()
        ' Opening and closing the form sets up the connection the table helpers use; JK_Test is
        ' dropped so that creating it returns 1.
        Otworz().Close()
        SQL("DROP TABLE IF EXISTS dbo.JK_Test")
        Assert.Equal(1, Tabela_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma1", "JK_Test", "JK_Test_ID"))
        ' The helpers return 1 when they create something and 0 when it already exists.
        Assert.Equal(0, Tabela_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma1", "JK_Test", "JK_Test_ID"))
        Assert.Equal(1, Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma1", "JK_Test", "JK_Test_Kwota", "[decimal](18,2)", False, "''"))
        ' This returns 0 even though the type changes, yet 1.2345 is read back unrounded, so the
        ' column holds four decimal places rather than two.
        Assert.Equal(0, Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma1", "JK_Test", "JK_Test_Kwota", "[decimal](18,4)", False, "''"))
        ' Tabela_Insert returns the new ID: 1, then 2.
        Assert.Equal(1, Tabela_Insert("dbo.JK_Test", "JK_Test_Kwota", "1.2345", "JK_Test_ID", "JK_Test_ID", False, 0))
        Assert.Equal(2, Tabela_Insert("dbo.JK_Test", "JK_Test_Kwota", "2", "JK_Test_ID", "JK_Test_ID", False, 0))
        Assert.Equal(1.2345D, Tabela_Select("JK_Test_Kwota", "dbo.JK_Test", "", "JK_Test_ID", False, 0).Rows(0)(0))
        ' Before the failing calls, the only allowed message is the "Pamietaj" reminder.
        Assert.Empty(Komunikaty.Where(Function(k) Not k.Contains("Pamietaj")))
        Assert.Equal(-1, Tabela_Dodaj_Jak_Nie_Ma("brak_schematu", "CDN_Firma1", "JK_Test", "JK_Test_ID"))
        Assert.Equal(-1, Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma1", "JK_Test", "JK_Test_X", "[typ_nieznany]", False, ""))
        Assert.Equal(-1, Tabela_WykonajPolecenie("delete from dbo.Brak_Tabeli", False, 0))
        Assert.Equal(0, Tabela_Select("JK_Test_ID", "dbo.JK_Test", "Brak_Kolumny = 1", "", False, 0).Rows.Count)
        ' Gives the timer a tick to record any message still open; each of the four failing calls
        ' adds exactly one message, and one of them names the bad column.
        Application.DoEvents()
        Assert.Equal(4, Komunikaty.Where(Function(k) Not k.Contains("Pamietaj")).Count)
        Assert.Contains(Komunikaty, Function(k) k.Contains("brak_kolumny"))
    End Sub

    <Fact>
    Public Sub Polaczenie_Nieudane_Pokazuje_Blad_I_Pyta_Ponownie()
        ' The missing database makes the first attempt fail; the dialog handler then supplies
        ' CDN_Firma1, and exactly one error message is expected before the connection succeeds.
        Ustaw("Serwer", "localhost") : Ustaw("Baza", "Brak_Bazy")
        Odpowiadaj()
        Odpowiedz = Sub(f)
                        f.Controls("TextBox_Baza").Text = "CDN_Firma1"
                        f.DialogResult = DialogResult.OK
                    End Sub
        Dim pForm As New Form
        Ustal_Connection(pForm, True, "KB", False)
        Assert.True(pForm.Tag)
        Assert.Single(Komunikaty)
        Assert.Equal("CDN_Firma1", Connection_Baza.Database)
    End Sub

    <Fact>
    Public Sub Ustawienie_Zmienione_Zostaje_Przy_Rejestracji_Domyslnej()
        Ustaw("Nazwa arkusza do importu", "Inny")
        Try
            ' Registering a default must not overwrite a value already stored; the Finally block
            ' restores "Dodatki".
            Call New MyApp_Par_Dodatkowe_Class().AddNew("Nazwa arkusza do importu", "Dodatki", "Ustawienia DorreLor")
            Assert.Equal("Inny", Rejestr_Odczytaj("Nazwa arkusza do importu", False))
        Finally
            Ustaw("Nazwa arkusza do importu", "Dodatki")
        End Try
    End Sub

    <Fact>
    Public Sub Siatka_Kolumny_W_Nawiasach_Dodatek_Podmieniony_Kolumny_Zablokowane_Ukryte()
        Dim f = Otworz()
        Dim pSQL As String = f.JKDGV.SQL
        Assert.StartsWith("SELECT (select (CDN.Pracidx.PRI_Nazwisko + ' ' +  CDN.Pracidx.PRI_Imie1 )) AS Nazwisko, (LPL_NumerPelny) AS LPL_NumerPelny,", pSQL)
        ' The first addition (type 53) is built into the grid query, and the other addition (type
        ' 52) does not appear in it.
        Assert.Contains("(WPE_TwpId = 53)), 'Brak dodatku')) AS WPE_Nazwa", pSQL)
        Assert.DoesNotContain("WPE_TwpId = 52", pSQL)
        ' Pokaz_Kolumne leaves PRI_Typ hidden but makes WPL_Archiwalna visible.
        f.JKDGV.Pokaz_Kolumne("PRI_Typ")
        f.JKDGV.Pokaz_Kolumne("WPL_Archiwalna")
        Assert.False(f.DGV.Columns("PRI_Typ").Visible)
        Assert.True(f.DGV.Columns("WPL_Archiwalna").Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub Lista_Firm_Przy_Starcie_Nie_Przelacza_Firmy()
        ' Licence number 2, set before Load, fills the company list; filling it must not switch
        ' companies, reload the grid or raise any message beyond the single reminder.
        Dim f = Otworz(Sub(x) x._Licencja_WersjaNr = 2)
        Assert.Equal("Firma Demo 1", f.TSCB_Wielofirmowosc.Text)
        Assert.Equal("CDN_Firma1", Connection_Baza.Database)
        Assert.Equal(2, f.DGV.Rows.Count)
        Assert.Single(Komunikaty)
        f.Close()
    End Sub

    <Fact>
    Public Sub Import_Xls_Limit_Demo_Brak_Kolumny_I_Anulowanie()
        Dim f = Otworz()
        Wybierz_Plik(f, "dodatki.xls")
        Assert.Equal(1234.56D, CDec(Wiersz(f, "P002").Cells("JK_DorreLor4_Kwota").Value))
        ' A 12-row file yields 10 documents in the demo version and 12 in the full one; a file
        ' without the Kwota column gives a message and disables saving.
        Wybierz_Plik(f, "dwanascie.xlsx")
        Assert.EndsWith(": 10", f.Button_Zapisz.Text)
        f._Czy_Wersja_Demo = False
        Wybierz_Plik(f, "dwanascie.xlsx")
        Assert.EndsWith(": 12", f.Button_Zapisz.Text)
        Wybierz_Plik(f, "bez_kwoty.xlsx")
        Assert.Contains(Komunikaty, Function(k) k.Contains("Kwota"))
        Assert.False(f.Button_Zapisz.Enabled)
        Komunikaty.Clear()
        ' Cancelling the dialog resets the button text and reports the error in the status bar,
        ' not in a message.
        Wybierz_Plik(f, Nothing)
        Assert.Equal("Rozpocznij import", f.Button_Zapisz.Text)
        Assert.StartsWith("Błąd wczytywania pliku!", f.TSL_Status.Text)
        Assert.Empty(Komunikaty)
        f.Close()
    End Sub

    <Fact>
    Public Sub Przeliczanie_Pomija_Kwote_Zero_Rowna_I_W_Odchylce_A_Limit_Licencji_Je_Zatrzymuje()
        Dim f = Otworz()
        f.ComboBox_ListyPlac.SelectedIndex = 1
        f.ComboBox_Dodatek.SelectedIndex = 1
        Wybierz_Plik(f, "kolory.xlsx")
        f._Czy_Wersja_Demo = False
        f.Button_Zapisz.PerformClick()
        ' The status lines are looked up by their text; skipped payouts (amount zero, or already
        ' equal) are shown in gray, and only the two payouts that were recalculated get new nets.
        Dim pStatus = Statusy.ToDictionary(Function(i) i.Text, Function(i) i.ForeColor)
        Assert.Equal(Color.Gray, pStatus("Pomijam wypłatę (Nowak Anna) ponieważ oczekiwana kwota netto dodatku jest równa 0."))
        Assert.Equal(Color.Gray, pStatus("Pomijam wypłatę (Kowalski Jan) ponieważ oczekiwana kwota netto dodatku jest równa dodatkowi."))
        Assert.True(pStatus.ContainsKey("Pomijam wypłatę (Wiśniewski Piotr) ponieważ oczekiwana kwota netto dodatku jest równa dodatkowi."))
        Assert.Equal({545.35D, 681.69D}, SQL("SELECT WPE_Netto FROM CDN.WypElementy WHERE WPE_TwpId = 52 AND WPE_WplId IN (3, 4, 5) ORDER BY WPE_WplId").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))))
        Ustaw("Licencja - liczba pozycji 1", "5")
        ' With a limit of 5 the next save stops with the licence message, and no skip line is left
        ' in the status list, so the limit stops the run before any row is checked.
        f._Licencja_Limit_Pozycji = 5
        f.Button_Zapisz.PerformClick()
        Assert.Contains(Komunikaty, Function(k) k.Contains("Osiągnięto limit pozycji licencji (5)."))
        Assert.DoesNotContain(Statusy, Function(i) i.Text.StartsWith("Pomijam"))
        f.Close()
    End Sub

End Class
