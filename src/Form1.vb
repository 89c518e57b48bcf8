' Windows form that loads each employee's expected net amount of a pay addition from an Excel
' sheet. It then adjusts the gross value of that addition in each employee's payout on a chosen
' payroll list until the net stored by the payroll engine matches. Imported rows are staged in the
' SQL table JK_DorreLor4, tagged with a per-run GUID and the Windows user name, and LEFT JOINed to
' payouts, employees and payroll lists to feed the JKDGV grid. Form1_Load builds the column set
' and the FROM/WHERE text, and the combo handlers rewrite the WHERE and the addition subqueries
' before each Odswiez_DGV. Button_Zapisz_Click walks the grid rows and, through CDNBase COM
' sessions opened per row, recalculates and saves each payout step by step. The _load and
' odswiezanie flags keep the combo handlers from refreshing while setup or rebinding is in
' progress.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CDNWypb
Imports CDNPlcfg
Imports CDNPrac

Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_ControlsCollection_System_Windows_Forms_Extension
Imports JK_Bibliotekax_4.JK_Rejestry
Imports System.ComponentModel
Imports JK_Bibliotekax_4.JKDGV_Class
Imports JK_Bibliotekax_4.Module_JK_Wspolne_Scripty_SQL
Imports System.Data.Common
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class
Imports System.Runtime.CompilerServices
Imports JK_Bibliotekax_4.JK_ControlsCollection_System_Windows_Forms
Imports JK_Bibliotekax_4.JK_Struktury

''' <summary>
''' Form1 extends Form_Pusta. The constructor registers settings and connects, Load builds the grid,
''' and the handlers drive file import, recalculation, addition selection and company switching.
''' </summary>
Public Class Form1

    Inherits Form_Pusta
    Dim _Application As CDNBase.Application = New CDNBase.ApplicationClass

    ''' <summary>
    ''' Column definitions shared with JKDGV. Each SQL_DataColumn_Alias also becomes a DataGridView
    ''' cell name read by Button_Zapisz_Click and DGV_RowPrePaint, so renaming an alias breaks those
    ''' lookups.
    ''' </summary>
    Dim pKolumny As New Kolumny_Class
    ''' <summary>
    ''' Created once near the end of Form1_Load; handlers that touch it are held back by _load until
    ''' then.
    ''' </summary>
    Public JKDGV As JKDGV_Class

    ''' <summary>
    ''' Stays True until the last line of Form1_Load. Combo change handlers and Wczytaj_Wyplaty
    ''' return immediately while it is set, because the combos are bound before JKDGV exists.
    ''' </summary>
    Private _load As Boolean = True
    ''' <summary>
    ''' WHERE text for CDN.ListyPlac read from settings and passed unchanged to Tabela_Select in
    ''' wczytaj_listy_plac; the registered default leaves out lists whose LPL_Zamknieta is 1.
    ''' </summary>
    Private Filtr_SQL_ListPlac As String = ""
    ''' <summary>
    ''' First holds the raw semicolon-separated setting. After Form1_Load or Konfiguruj_Dodatki it
    ''' holds the quoted SQL IN list that wczytaj_listy_plac splices into its filter.
    ''' </summary>
    Private Lista_Dodatkow As String = ""
    ''' <summary>
    ''' Column name, TWP_Nazwa or TWP_Skrot, that the IN list of chosen additions is compared
    ''' against.
    ''' </summary>
    Private Szukaj_Dodatkow_Po As String = ""
    ''' <summary>
    ''' Chooses the JOIN condition linking the file's Pracownik text to an employee: "Nazwisko i
    ''' imię", "Imię i nazwisko", or any other value meaning the employee code PRI_Kod.
    ''' </summary>
    Private OdszukajPracownikaPo As String = ""
    Private ArkuszDodatkow As String = ""
    ''' <summary>
    ''' Tolerance in grosze. Every comparison divides it by 100, so the default "5" means 0.05 in
    ''' currency units.
    ''' </summary>
    Private DopusczalnaOdchylka As Integer = 0
    ''' <summary>
    ''' New GUID for each form load. It is written into every imported row and used in the WHERE and
    ''' DELETE statements to keep this run's rows apart from other sessions.
    ''' </summary>
    Private AppGuidKey As String = ""
    ''' <summary>
    ''' WHERE text for JKDGV. Form1_Load appends to its initial empty value, and ustwa_Where clears
    ''' it and builds it again.
    ''' </summary>
    Private pWhere As String = ""
    ''' <summary>
    ''' Set by Button_OdswiezLP_Click so the combo handlers skip their own refreshes while data
    ''' sources are rebound.
    ''' </summary>
    Private odswiezanie As Boolean = False

    ''' <summary>
    ''' Registers settings with defaults before anything reads them. It then connects and ends the
    ''' process with End when the connection result in Tag is False or the staging table cannot be
    ''' prepared.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The allowed option strings here are the exact values later compared in Form1_Load and
        ' Konfiguruj_Dodatki, so they must stay in step.
        MyApp_Par_Dodatkowe.AddNew("Szukaj w liście dodatków wg:", "Nazwy", "Ustawienia DorreLor", MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Wprowadzenie_Komtola_Lista_Opcji, {"Nazwy", "Skrótu"})

        MyApp_Par_Dodatkowe.AddNew("Filtr SQL (where) ograniczający wyświetlanie list płac (tabela ListyPlac)", " LPL_Zamknieta <> 1 or LPL_Zamknieta is null ", "Ustawienia DorreLor")
        MyApp_Par_Dodatkowe.AddNew("W pliku pole Pracownik zawiera", "Akronim", "Ustawienia DorreLor", MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Wprowadzenie_Komtola_Lista_Opcji, {"Akronim", "Nazwisko i imię", "Imię i nazwisko"})
        MyApp_Par_Dodatkowe.AddNew("Nazwa arkusza do importu", "Dodatki", "Ustawienia DorreLor")
        ' Stored as text; Form1_Load converts it with CInt, which throws on a non-numeric entry.
        MyApp_Par_Dodatkowe.AddNew("Dopuszczalna odchyłka Do wypłaty od Celu wypłaty (w groszach)", "5", "Ustawienia DorreLor")

        _Bledy_Do_Logu = True

        ' Attached by hand because the method has no Handles clause. Selecting another company
        ' reconnects and reloads everything.
        AddHandler TSCB_Wielofirmowosc.SelectedIndexChanged, AddressOf TSCB_Wielofirmowosc_SelectedIndexChanged
        Ustal_Connection(Me, True, "KB;KP", True)
        ' Tag is read right after Ustal_Connection; a False value ends the application before the
        ' form is ever shown.
        If Tag = False Then End
        If Sprawdz_Tabele_DorreLor4() = False Then End

    End Sub

    ''' <summary>
    ''' Makes sure JK_DorreLor4 and its columns exist in the current database, doing the schema work
    ''' once per database and application version, then purges old staging rows. It returns True on
    ''' success. When any schema helper returns -1, Exit Function leaves the default False, and
    ''' every caller then ends the application.
    ''' </summary>
    Function Sprawdz_Tabele_DorreLor4() As Boolean
        Dim pText As String = ""
        ' Extracts the database name. From "Data Source=S;Initial Catalog=Firma;User Id=u", Mid
        ' gives "Initial Catalog=Firma;User Id=u", Replace leaves "Firma;User Id=u", and Split
        ' keeps "Firma". That name keys both the registry flag and the schema calls.
        pText = Mid(Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog="))
        pText = pText.Replace("Initial Catalog=", "")
        pText = pText.Split(";")(0)

        ' Registry flag keyed by database name and application version. While it reads "Nie" (the
        ' default written when absent) the schema steps run, and the Rejestr_ZapiszPath call below
        ' sets it to "Tak". A new version or another database therefore runs the check again.
        If Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja tabeli JK_DorreLor4 [" & pText & "] " + My.Application.Info.Version.ToString, "Nie").ToString.Trim.ToUpper = "NIE".ToUpper Then

            JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_AddInfo("Aktualizacja tabeli JK_DorreLor4...", False)
            ' Each helper adds the table or column only when it is missing. DoEvents between the
            ' steps keeps the progress form responsive.
            If Tabela_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_ID") = -1 Then Exit Function
            Application.DoEvents()
            If Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_Pracownik", "[nvarchar](250)", False, "''") = -1 Then Exit Function
            Application.DoEvents()
            If Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_Kwota", "[decimal](18,2)", False, "''") = -1 Then Exit Function
            Application.DoEvents()
            If Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_Guid", "[nvarchar](250)", False, "''") = -1 Then Exit Function
            Application.DoEvents()
            If Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_Stanowisko", "[nvarchar](250)", False, "''") = -1 Then Exit Function
            Application.DoEvents()
            ' The getdate() default timestamps each inserted row; the purge below depends on it.
            If Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pText, "JK_DorreLor4", "JK_DorreLor4_TS", "[datetime]", False, "getdate()") = -1 Then Exit Function
            Application.DoEvents()
            JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_AddInfo("Zakończono aktualizację tabeli JK_DorreLor4.", False)
            Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja tabeli JK_DorreLor4 [" & pText & "] " + My.Application.Info.Version.ToString, "Tak", False)

        End If

        ' Runs on every call, even when the schema steps were skipped. In SQL Server, datetime
        ' minus 3 subtracts days, so rows older than three days are removed whichever session or
        ' user wrote them.
        Tabela_WykonajPolecenie("delete from dbo.JK_DorreLor4 where JK_DorreLor4_TS < getdate() - 3", False, 0)
        If Not IsNothing(JK_Form_Aktualizacja_Tabel_Form) Then JK_Form_Aktualizacja_Tabel_Form.Close()
        Return True

    End Function

    ''' <summary>
    ''' Order of the load steps: company selection, table check, a fresh GUID, settings, quoting of
    ''' the addition list, combo binding, columns, FROM and WHERE, JKDGV creation, then the first
    ''' refresh. _load is cleared only at the very end.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo


        JK_OPT_Wielofirmowosc(Me, True)
        ' Repeated after JK_OPT_Wielofirmowosc; a failure ends the application just as in the
        ' constructor.
        If Sprawdz_Tabele_DorreLor4() = False Then End
        Application.DoEvents()

        AppGuidKey = System.Guid.NewGuid.ToString

        OdszukajPracownikaPo = Rejestr_Odczytaj("W pliku pole Pracownik zawiera", False).ToString.Trim
        ArkuszDodatkow = Rejestr_Odczytaj("Nazwa arkusza do importu", False).ToString.Trim
        ' CInt throws here if the tolerance setting is not a whole number.
        DopusczalnaOdchylka = CInt(Rejestr_Odczytaj("Dopuszczalna odchyłka Do wypłaty od Celu wypłaty (w groszach)", False).ToString.Trim)

        Filtr_SQL_ListPlac =
         Rejestr_Odczytaj("Filtr SQL (where) ograniczający wyświetlanie list płac (tabela ListyPlac)", False).ToString.Trim
        Lista_Dodatkow = Rejestr_Odczytaj_DopiszJakNieMa("Lista dodatków do wyświetlenia rozdzielona średnikiem", "").ToString.Trim

        ' The comparison is case-insensitive, and any value other than "Nazwy" selects TWP_Skrot.
        Szukaj_Dodatkow_Po = IIf(Rejestr_Odczytaj("Szukaj w liście dodatków wg:", False).ToString.Trim.ToUpper = "Nazwy".ToUpper, "TWP_Nazwa", "TWP_Skrot")

        Dim pText_ As String = ""
        Dim pText As String
        ' Quotes each item and doubles embedded apostrophes, e.g. "AB;C'D" gives
        ' "'AB','C''D','xxxxxxxxxxxxxxxxxx'". The closing literal means the list never ends in a
        ' comma, and an empty setting still yields "'','xxxxxxxxxxxxxxxxxx'".
        For Each pItem As String In Lista_Dodatkow.Split(";")
            pText_ += "'" & pItem.Replace("'", "''") & "',"
        Next
        pText_ += "'xxxxxxxxxxxxxxxxxx'"
        Lista_Dodatkow = pText_

        ' Binds both combos first, because the WHERE text and the addition subqueries below read
        ' their SelectedValue.
        wczytaj_listy_plac()

        ' SQL_DataColumn_Select is the select expression and SQL_DataColumn_Alias names the result
        ' column. The alias "Nazwisko" is what status messages in Button_Zapisz_Click read.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "Nazwisko i imię",
             .DGV_Display_Format = "",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
       .SQL_DataColumn_Select = "select (CDN.Pracidx.PRI_Nazwisko + ' ' +  CDN.Pracidx.PRI_Imie1 )",
       .SQL_DataColumn_Alias = "Nazwisko"})
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
     .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
     .DGV_ColumnHeaderText = "Lista płac",
     .DGV_Display_Format = "",
     .DGV_DomyslnieWidoczna = True,
     .DGV_TylkoDoOdczytu = True,
     .DGV_ToolTipText = "",
     .DGV_WrapMode = True,
     .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
       .SQL_DataColumn_Select = "LPL_NumerPelny",
       .SQL_DataColumn_Alias = "LPL_NumerPelny"})

        ' PRI_Kod is shown in the status bar while a row is processed and in the not-in-list error
        ' message.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
     .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
     .DGV_ColumnHeaderText = "Akronim",
     .DGV_DomyslnieWidoczna = True,
     .DGV_TylkoDoOdczytu = True,
     .DGV_ToolTipText = "",
     .DGV_WrapMode = True,
     .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
       .SQL_DataColumn_Select = "PRI_Kod",
       .SQL_DataColumn_Alias = "PRI_Kod"})
        ' WPL_Wartosc is the payout's amount to pay, shown for comparison only; the save loop
        ' works from the addition's own net, not from this total.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
     .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
     .DGV_ColumnHeaderText = "Do wypłaty",
     .DGV_DomyslnieWidoczna = True,
     .DGV_TylkoDoOdczytu = True,
     .DGV_ToolTipText = "",
     .DGV_WrapMode = True,
     .DGV_Display_Format = "# ### ##0.00",
     .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
       .SQL_DataColumn_Select = "WPL_Wartosc",
       .SQL_DataColumn_Alias = "WPL_Wartosc"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
             .DGV_ColumnHeaderText = "Brutto",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Display_Format = "# ### ##0.00",
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
       .SQL_DataColumn_Select = "WPL_Brutto",
       .SQL_DataColumn_Alias = "WPL_Brutto"})

        ' The addition subqueries start with a fixed type id. Right after JKDGV is created they
        ' are replaced with the selected addition through Zmien_Parametry_Kolumny, and
        ' Wczytaj_Wyplaty does the same on every combo change. ISNULL yields 0 when the payout has
        ' no such element.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
             .DGV_ColumnHeaderText = "Wartość dodatku Brutto",
             .DGV_DomyslnieWidoczna = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Display_Format = "# ### ##0.00",
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
    .SQL_DataColumn_Select = "ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = 52)), 0)",
    .SQL_DataColumn_Alias = "WPE_Wartosc_Brutto"})

        ' Sum of the addition's net values. Button_Zapisz_Click and DGV_RowPrePaint compare the
        ' expected amount against this value.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
             .DGV_ColumnHeaderText = "Wartość dodatku Netto",
             .DGV_DomyslnieWidoczna = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Display_Format = "# ### ##0.00",
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
             .SQL_DataColumn_Select = "ISNULL ((SELECT SUM(WPE_Netto) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = 52)), 0)",
             .SQL_DataColumn_Alias = "WPE_Wartosc_Netto"})

        ' TOP (1) returns one element name when several exist. The 'Brak dodatku' fallback is
        ' matched literally in DGV_RowPrePaint to highlight payouts without the addition.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "Dodatek",
             .DGV_DomyslnieWidoczna = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
             .SQL_DataColumn_Select = "ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = 52)), 'Brak dodatku')",
             .SQL_DataColumn_Alias = "WPE_Nazwa"})

        ' Columns with DGV_Zablokuj_Pokazanie_Kolumny carry ids and filter fields the user cannot
        ' display. The subqueries refer to the outer row's PRA_PraId and WPL_WplId, and the save
        ' loop reads WPL_PraId.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "PRI_Typ",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
        .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "PRI_Typ",
                          .SQL_DataColumn_Alias = "PRI_Typ"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "WPL_LplId",
             .DGV_DomyslnieWidoczna = False,
        .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "WPL_LplId",
                          .SQL_DataColumn_Alias = "WPL_LplId"})


        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "Archiwalna",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "WPL_Archiwalna",
                          .SQL_DataColumn_Alias = "WPL_Archiwalna"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "WPL_PraId",
             .DGV_DomyslnieWidoczna = False,
        .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "WPL_PraId",
                          .SQL_DataColumn_Alias = "WPL_PraId"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "PRA_PraId",
             .DGV_DomyslnieWidoczna = False,
        .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "PRA_PraId",
                          .SQL_DataColumn_Alias = "PRA_PraId"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "WPL_WplId",
             .DGV_DomyslnieWidoczna = False,
        .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "WPL_WplId",
                          .SQL_DataColumn_Alias = "WPL_WplId"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "Lista zamknięta",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
                 .SQL_DataColumn_Select = "WPL_Zamknieta",
                          .SQL_DataColumn_Alias = "WPL_Zamknieta"})


        ' The only editable column, so the user can override an imported amount on the grid; the
        ' save loop reads the cell, not the table. The spinner allows ±999999 with two decimals.
        ' isnull gives 0 for payouts without an imported row, and the save loop skips those.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight,
             .DGV_ColumnHeaderText = "Oczekiwana kwota netto dodatku",
             .DGV_DomyslnieWidoczna = True,
             .DGV_TylkoDoOdczytu = False,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Display_Format = "# ### ##0.00",
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Liczbowa_Sortuj_Sumuj,
             ._NumericUpDown_DecimalPlaces = 2,
             ._NumericUpDown_Minimum = -999999,
             ._NumericUpDown_Maximum = +999999,
             .SQL_DataColumn_Select = "isnull(JK_DorreLor4_Kwota,0)",
             .SQL_DataColumn_Alias = "JK_DorreLor4_Kwota"})

        ' The fallback text must match the literal in DGV_RowPrePaint character for character, or
        ' missing employees are no longer highlighted.
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "Pracownik odczytany z pliku",
             .DGV_DomyslnieWidoczna = True,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
      .SQL_DataColumn_Select = "isnull(JK_DorreLor4_Pracownik,'Brak pracownika w pliku lub NIE wczytany plik!')",
             .SQL_DataColumn_Alias = "JK_DorreLor4_Pracownik"})


        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "JK_DorreLor4_Guid",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
             .SQL_DataColumn_Select = "JK_DorreLor4_Guid",
             .SQL_DataColumn_Alias = "JK_DorreLor4_Guid"})

        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "JK_DorreLor4_TS",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_ToolTipText = "",
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
             .SQL_DataColumn_Select = "JK_DorreLor4_TS",
             .SQL_DataColumn_Alias = "JK_DorreLor4_TS"})
        pKolumny.AddNew(New Kolumny_Class.Kolumna_Class With {
             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft,
             .DGV_ColumnHeaderText = "JK_DorreLor4_Stanowisko",
             .DGV_DomyslnieWidoczna = False,
             .DGV_TylkoDoOdczytu = True,
             .DGV_ToolTipText = "",
             .DGV_Zablokuj_Pokazanie_Kolumny = True,
             .DGV_WrapMode = True,
             .DGV_Typ_Kolumny = DGV_Typ_Kolumny_Enum.Tekst_Nie_Sortuj_Sumuj_Grupuj,
             .SQL_DataColumn_Select = "JK_DorreLor4_Stanowisko",
         .SQL_DataColumn_Alias = "JK_DorreLor4_Stanowisko"})

        ' INNER JOINs to employee code, employee index and payroll list mean a payout missing any
        ' of them never appears. The staging table is LEFT JOINed so payouts without an imported
        ' row still show, with null staging columns.
        pText = "CDN.Wyplaty  "
        pText += " INNER JOIN CDN.PracKod ON CDN.Wyplaty.WPL_PraId = CDN.PracKod.PRA_PraId  "
        pText += " INNER JOIN CDN.Pracidx ON CDN.PracKod.PRA_PraId = CDN.Pracidx.PRI_PraId  "
        pText += " INNER JOIN CDN.ListyPlac ON CDN.Wyplaty.WPL_LplId = CDN.ListyPlac.LPL_LplId  "
        ' The join key follows the setting. For "Nazwisko i imię" the file must hold "Surname
        ' Name" exactly as PRI_Nazwisko + ' ' + PRI_Imie1, with one space, as judged by the
        ' database collation.
        Select Case OdszukajPracownikaPo
            Case "Nazwisko i imię"
                pText += " LEFT OUTER JOIN JK_DorreLor4 ON CDN.Pracidx.PRI_Nazwisko + ' ' + CDN.Pracidx.PRI_Imie1  = JK_DorreLor4.JK_DorreLor4_Pracownik"
            Case "Imię i nazwisko"
                pText += " LEFT OUTER JOIN JK_DorreLor4 ON CDN.Pracidx.PRI_Imie1 + ' ' + CDN.Pracidx.PRI_Nazwisko  = JK_DorreLor4.JK_DorreLor4_Pracownik"
            Case Else
                pText += " LEFT OUTER JOIN JK_DorreLor4 ON CDN.Pracidx.PRI_Kod = JK_DorreLor4.JK_DorreLor4_Pracownik"
        End Select

        ' Clears staging rows of this GUID or of this Windows user before the first display, so
        ' leftovers from the same user's earlier runs do not appear; other users' rows are kept.
        Tabela_WykonajPolecenie("delete from dbo.JK_DorreLor4 where JK_DorreLor4_Guid = '" & AppGuidKey & "' or  JK_DorreLor4_Stanowisko = '" & My.User.Name.Replace("'", "''") & "' ", False, 0)

        ' With no list selected, WPL_LplId = -1 matches nothing. The remaining conditions mirror
        ' ustwa_Where: non-archived, open payouts, PRI_Typ below 10, and staging rows that are
        ' absent (null from the LEFT JOIN), blank, or owned by this GUID and user.
        pWhere &= " (WPL_LplId = " & IIf(IsNothing(ComboBox_ListyPlac.SelectedValue), -1, ComboBox_ListyPlac.SelectedValue) & ") "
        pWhere &= " AND (WPL_Archiwalna = 0) "
        pWhere &= " AND (WPL_Zamknieta = 0) "
        pWhere &= " AND (PRI_Typ < 10) "
        pWhere &= " AND ( JK_DorreLor4_Guid is null OR JK_DorreLor4_Guid='' or JK_DorreLor4_Guid = '" & AppGuidKey & "' ) "
        pWhere &= " AND ( JK_DorreLor4_Stanowisko is null or JK_DorreLor4_Stanowisko = '' or JK_DorreLor4_Stanowisko = '" & My.User.Name.Replace("'", "''") & "') "

        ' JKDGV receives the grid, the column set, named helper controls, pText and pWhere. Later
        ' WHERE changes go through its DataSource_Where property in ustwa_Where.
        JKDGV = New JKDGV_Class(DGV, pKolumny, New CheckBox With {.Name = "CheckBox_EditOnGrid", .Checked = False},,,, New CheckBox With {.Name = "CheckBox_AutoSzukanie", .Checked = True}, New Button With {.Name = "Button_Odswiez"}, True,,,,,,,, pText, pWhere)
        ' Splices the selected addition id into the subquery. When nothing is selected, -1 makes
        ' the sums 0 and the name 'Brak dodatku'.
        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc_Brutto", Nothing, Nothing, Nothing, Nothing,
                                        "ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                        ")), 0)", Nothing, Nothing, False, Nothing, Nothing)

        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc_Netto", Nothing, Nothing, Nothing, Nothing,
                                        "ISNULL ((SELECT SUM(WPE_Netto) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                        ")), 0)", Nothing, Nothing, False, Nothing, Nothing)


        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Nazwa", Nothing, Nothing, Nothing, Nothing,
                                        "ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                        ")), 'Brak dodatku')", Nothing, Nothing, False, Nothing, Nothing)

        JKDGV.WierszSumowania_Ukryj()
        JKDGV.Odswiez_DGV(True, Nothing, False)
        ' Modal reminder shown on every load, because the grid only reflects payout changes made
        ' elsewhere after a refresh.
        JK_Komunikat(_Tlo.Pomaranczowe, _Ikona.Ostrzezenie, "",
      "||Pamietaj!!!||aby po każdej zmienie wprowadzonej w bezpośrednio w wypłatach pracowników w Optimie|odświeżyć dane w aplikacji!!!", "",
      _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, 0, "", _Button_Ikona.Brak, Nothing)
        _load = False

    End Sub

    ''' <summary>
    ''' Takes each row whose nonzero expected net differs from the current net by more than the
    ''' tolerance. It makes sure the addition element exists on the payout, then adjusts its gross
    ''' value until the net read back from the database equals the rounded target or 51 passes have
    ''' run. Nothing happens in the demo version.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click

        If _Czy_Wersja_Demo = False Then
            JK_Powiedz(True)
            ' Refreshing first makes each row's current net match the database before the
            ' comparisons below.
            JKDGV.Odswiez_DGV(True, Nothing, False)
            Button_Zapisz.Enabled = False
            TS_ProgressBar.Visible = True
            TSL_Status.Visible = True
            TSL_Status.Text = "Rozpoczynam import danych..."
            Form_Status_Kasuj_Poprzedne_Statusy()

            ' Logs in to the payroll engine; the row loop runs only when the login succeeds, and
            ' Wylogowanie closes the login afterwards.
            If JK_CDN_Logowanie_OPT("KB;PK", TSCB_Wielofirmowosc,
        New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False
        ) = True Then
                Try
                    Dim Application_FK_WZ_Firma As New CDNBase.AdoSession
                    Dim PoliczPodaki As New PoliczPodatki
                    For Each pDd As DataGridViewRow In DGV.Rows
                        ' Stops at the limited-licence threshold; rows already processed stay
                        ' saved.
                        If _Czy_Wersja_Ograniczona_Przekroczona(True, Nothing) = True Then Exit For
                        ' The isnull in the column definition makes payouts without an imported
                        ' row read as 0.
                        Dim Kwota_do_dodatku As Double = pDd.Cells("JK_DorreLor4_Kwota").Value
                        If Kwota_do_dodatku = 0 Then
                            ' Example with tolerance 5: expected 100.00 against a current net of
                            ' 99.97 leaves a gap of 0.03, which is not above 0.05, so the row is
                            ' skipped. Against 99.90 the gap of 0.10 sends the row through
                            ' processing.
                            Form_Status_Dodaj_Opis("#SPomijam wypłatę (" & pDd.Cells("Nazwisko").Value & ") ponieważ oczekiwana kwota netto dodatku jest równa 0.", False, "", False, False)
                        ElseIf pDd.Cells("JK_DorreLor4_Kwota").Value <> pDd.Cells("WPE_Wartosc_Netto").Value And Math.Abs(pDd.Cells("JK_DorreLor4_Kwota").Value - pDd.Cells("WPE_Wartosc_Netto").Value) > DopusczalnaOdchylka / 100 Then
                            Dim pStart As Integer = 0
                            JK_Redukuj_Pamiec()
                            TSL_Status.Text = "Import danych pracownika: " & vbCrLf & "[" & pDd.Cells("PRI_Kod").Value & "] " & pDd.Cells("Nazwisko").Value
                            Application.DoEvents()
                            ' A new session for every row. Objects created below belong to it, and
                            ' each Save commits the work done so far.
                            Application_FK_WZ_Firma = JK_OPT_Login.CreateSession
                            ' Addition type, payroll list, payouts, employees and tax calculator
                            ' are looked up with filter strings built from the combo values.
                            Dim pTWP As CDNPlcfg.TypSkladnika = Application_FK_WZ_Firma.CreateObject("CDNPlCfg.TypySkladnikow").Item("TWP_TwpId = " & ComboBox_Dodatek.SelectedValue)

                            Dim pLP As CDNWypb.ListaPlac = Application_FK_WZ_Firma.CreateObject("CDNWyplaty.ListyPlac").Item(" LPL_LplId = " & ComboBox_ListyPlac.SelectedValue)
                            Dim pWyplaty As CDNWypb.Wyplaty = Application_FK_WZ_Firma.CreateObject("CDNWyplaty.Wyplaty")
                            Dim pPracownicy As CDNPrac.Pracownicy = Application_FK_WZ_Firma.CreateObject("CDN.Pracownicy")
                            PoliczPodaki = Application_FK_WZ_Firma.CreateObject("CDNWyplaty.PoliczPodatki")
                            Dim Wyplata As New Wyplata
                            Dim WypElement As New WypElementClass
                            Dim WypSkladnik As New WypSkladnik
                            Application.DoEvents()

                            Dim Pracownik As Pracownik
                            Try
                                ' If the employee lookup fails, the outer catch reports the
                                ' employee as missing from the payroll list.
                                Pracownik = pPracownicy(("PRA_PraId = '" & pDd.Cells("WPL_PraId").Value & "'"))
                                Try
                                    ' If there is no payout for this list and employee, the inner
                                    ' catch reports a missing element, missing payout or closed
                                    ' payout.
                                    Wyplata = pWyplaty("WPL_LplId = " & pLP.ID & " and WPL_PraId = " & Pracownik.ID)
                                    Try
                                        Dim Czy_Dodatek_Jest_z_Wyplata As Boolean = False
                                        ' Elements of the chosen type are reset to 0, and the
                                        ' payout and taxes are recalculated and saved, so
                                        ' adjustment starts from a known net. When several match,
                                        ' WypElement ends up as the last one.
                                        For Each pElementWyplaty As WypElementClass In Wyplata.Elementy
                                            If pElementWyplaty.Podstawowy.Typ.ID = ComboBox_Dodatek.SelectedValue Then
                                                WypElement = pElementWyplaty
                                                WypSkladnik = WypElement.Podstawowy
                                                WypSkladnik.Okres.Period = Wyplata.Okres.Period
                                                WypSkladnik.Typ = pTWP
                                                PoliczPodaki.Pracownik = Pracownik
                                                PoliczPodaki.MiesiacDeklaracji = pLP.MiesiacDeklaracji.MonthYear
                                                PoliczPodaki.ListaPlac = pLP
                                                WypElement.Wartosc = 0
                                                Wyplata.PrzeliczWartosc()
                                                PoliczPodaki.Przelicz()
                                                Application_FK_WZ_Firma.Save()
                                                Czy_Dodatek_Jest_z_Wyplata = True
                                            End If
                                        Next
                                        ' When none was found, a new element of the chosen type is
                                        ' added with value 0 and the payout's period, then
                                        ' recalculated and saved the same way.
                                        If Czy_Dodatek_Jest_z_Wyplata = False Then
                                            Form_Status_Dodaj_Opis("#PDodaję dodatek: " & ComboBox_Dodatek.Text & ".", False, "", False, False)
                                            WypElement = Wyplata.Elementy.AddNew
                                            WypElement.Wyplata = Wyplata
                                            WypSkladnik = WypElement.Podstawowy
                                            WypSkladnik.Okres.Period = Wyplata.Okres.Period
                                            WypSkladnik.Typ = pTWP
                                            WypElement.Wartosc = 0
                                            Wyplata.PrzeliczWartosc()
                                            PoliczPodaki.Pracownik = Pracownik
                                            PoliczPodaki.MiesiacDeklaracji = pLP.MiesiacDeklaracji.MonthYear
                                            PoliczPodaki.ListaPlac = pLP
                                            PoliczPodaki.Przelicz()
                                            Application_FK_WZ_Firma.Save()
                                        End If
                                    Catch ex As Exception
                                        Form_Status_Dodaj_Opis("#CBłąd! " & ex.Message, False, "", False, False)
                                    End Try

                                    ' Built from cell values captured before this row was changed.
                                    Dim Roznica As Double = (Math.Abs(pDd.Cells("JK_DorreLor4_Kwota").Value - pDd.Cells("WPE_Wartosc_Netto").Value))

                                    If Roznica < DopusczalnaOdchylka / 100 And Roznica > DopusczalnaOdchylka / 100 Then
                                        Form_Status_Dodaj_Opis(
                                        "#NPomijam wypłatę (" & pDd.Cells("Nazwisko").Value & ") ponieważ dodatek mieści się w dozwolonej odchyłce (" & Format(DopusczalnaOdchylka / 100, "##0.00") & ").", False, "", False, False)
                                    Else



                                        Form_Status_Dodaj_Opis("Przeliczam element dla : [" & Pracownik.Kod & "] " & Pracownik.NazwiskoImie, False, "", False, False)
                                        Application.DoEvents()

                                        ' Scans every component, and a type with WchodziDoWyplaty
                                        ' False triggers a single warning that the exact net may
                                        ' not be reachable. Both loops stop at the first hit.
                                        Dim pWyplataCzyPosiadaElementyNieWplywajaceNaWyplate As Boolean = False
                                        For Each pItemElement As WypElementClass In Wyplata.Elementy
                                            For Each pItemSkl As CDNWypb.WypSkladnik In pItemElement.Skladniki
                                                If pItemSkl.Typ.WchodziDoWyplaty = False Then
                                                    Form_Status_Dodaj_Opis("#PWypłata zawiera elementy NIE wpływające na kwotę do wypłaty! Może nie być możliwe dokładne wyliczenie netto dodatku!", False, "", False, False)
                                                    pWyplataCzyPosiadaElementyNieWplywajaceNaWyplate = True
                                                    Exit For
                                                End If
                                            Next
                                            If pWyplataCzyPosiadaElementyNieWplywajaceNaWyplate = True Then Exit For
                                        Next

                                        ' Target net rounded half away from zero to cents, e.g.
                                        ' 123.455 becomes 123.46. The loop stops on an exact match
                                        ' with this value.
                                        Dim pDodatekZaokraglenie = Math.Round(Kwota_do_dodatku, 2, MidpointRounding.AwayFromZero)


                                        Dim pLicznik As Integer = 0
                                        ' Starting gross is the expected amount minus its
                                        ' integer-divided third (\ converts to an integer first).
                                        ' For example 300 becomes 300 − 100 = 200, which is
                                        ' recalculated and saved before the first readback.
                                        WypElement.Wartosc = Kwota_do_dodatku - Kwota_do_dodatku \ 3
                                        Wyplata.PrzeliczZajeciaWynagr()
                                        Wyplata.PrzeliczWartosc()
                                        PoliczPodaki.Przelicz()
                                        Application_FK_WZ_Firma.Save()
                                        Application.DoEvents()
                                        pStart = 0

                                        Dim pZmianaWartosci As Double = Math.Round(pDodatekZaokraglenie - WypElement.Wartosc, 2, MidpointRounding.AwayFromZero)
                                        ' The net is read back from CDN.WypElementy by element id
                                        ' after Save, so comparisons use what the payroll engine
                                        ' stored.
                                        Dim pDT As DataTable = Tabela_Select("WPE_Netto", "cdn.WypElementy", "WPE_WPEID = " & WypElement.ID, "", False, 0)
                                        Dim pNetto As Double = pDT.Rows(0).Item("WPE_Netto")

                                        ' Each pass changes the gross, recalculates deductions,
                                        ' payout and taxes, saves, and re-reads the net. The loop
                                        ' leaves on an exact cent match or after the pass limit.
                                        Do
                                            If pZmianaWartosci < 0.2 And pZmianaWartosci > 0.1 Then
                                                pZmianaWartosci = 0.015
                                            ElseIf pZmianaWartosci < 0.1 Then
                                                pZmianaWartosci = 0.01
                                            End If

                                            pLicznik += 1
                                            pStart += 1

                                            ' When the net is below target, the gross is scaled by
                                            ' the shortfall: change = gross × (1 − net/expected).
                                            ' With expected 1000, gross 667 and net 500, the
                                            ' change is 333.5 and the gross becomes 1000.5.
                                            If Kwota_do_dodatku > pNetto Then
                                                pZmianaWartosci = (CDbl(WypElement.Wartosc) * (1 + ((100 - (pNetto * 100 / Kwota_do_dodatku)) / 100))) - CDbl(WypElement.Wartosc)

                                                WypElement.Wartosc = CDbl(WypElement.Wartosc) + pZmianaWartosci
                                                Wyplata.PrzeliczZajeciaWynagr()
                                                Wyplata.PrzeliczWartosc()
                                                PoliczPodaki.Przelicz()
                                                Application_FK_WZ_Firma.Save()
                                            Else
                                                ' When the net is at or above target, change =
                                                ' round(target − net, 2) − 0.01. With target 1000.00
                                                ' and net 1000.30 the gross drops by 0.31.
                                                pZmianaWartosci = Math.Round(pDodatekZaokraglenie - pNetto, 2, MidpointRounding.AwayFromZero) - 0.01
                                                WypElement.Wartosc = CDbl(WypElement.Wartosc) + pZmianaWartosci
                                                Wyplata.PrzeliczZajeciaWynagr()
                                                Wyplata.PrzeliczWartosc()
                                                PoliczPodaki.Przelicz()
                                                Application_FK_WZ_Firma.Save()

                                                oo()
                                            End If
                                            pDT = Tabela_Select("WPE_Netto", "cdn.WypElementy", "WPE_WPEID = " & WypElement.ID, "", False, 0)
                                            pNetto = pDT.Rows(0).Item("WPE_Netto")
                                            ' Exact equality of Doubles read from the database and
                                            ' rounded in code; a net that keeps landing a cent
                                            ' away runs until the pass limit.
                                            If pNetto = pDodatekZaokraglenie Then Exit Do

                                            ' In Visual Basic, And binds tighter than Or, so
                                            ' memory cleanup runs every second pass or whenever
                                            ' the last change lies between 0.1 and 2.
                                            If pStart >= 2 Or pZmianaWartosci > 0.1 And pZmianaWartosci < 2 Then
                                                pStart = 0
                                                JK_Redukuj_Pamiec()
                                                Application.DoEvents()
                                            End If
                                            ' pLicznik reaches 51 on the 51st pass. The loop then
                                            ' stops and logs whether the remaining gap is within
                                            ' tolerance.
                                            If pLicznik > 50 Then
                                                If Math.Abs(pNetto - pDodatekZaokraglenie) <= DopusczalnaOdchylka / 100 Then
                                                    Form_Status_Dodaj_Opis("#PRóżnica mieści się w dopuszczalnej odchyłce, a przeprowadzono dopuszczalną ilość przeliczeń, przreywam dalsze przeliczanie.", False, "", False, False)
                                                Else
                                                    Form_Status_Dodaj_Opis("#CRóżnica NIE mieści się w dopuszczalnej odchyłce, a przeprowadzono dopuszczalną ilość przeliczeń, przreywam dalsze przeliczanie.", False, "", False, False)
                                                End If
                                                Exit Do
                                            End If
                                        Loop
                                        Application_FK_WZ_Firma.Save()
                                        JK_Redukuj_Pamiec()
                                    End If
                                    Application.DoEvents()
                                    ' Counts one processed payout towards the licence's item
                                    ' count.
                                    JK_Komunikacja_Zapisz_Zmiany_Licencja_Ile_Pozycji_DEMO(1, 1)
                                    oo()
                                Catch ex As Exception
                                    Form_Status_Dodaj_Opis("#CPracownik " & Pracownik.Kod & " nie ma elementu (" & ComboBox_Dodatek.Text & ") wypłaty, naliczonej wypłaty lub wypłata jest zamknięta!" & vbCrLf & vbCrLf & "Blad! => " & ex.Message, False, "", False, False)
                                End Try
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CPracownika " & pDd.Cells("PRI_Kod").Value & " nie ma w liście płac!" & vbCrLf & vbCrLf & "Blad! => " & ex.Message, False, "", False, False)
                            End Try
                        Else
                            Form_Status_Dodaj_Opis("#SPomijam wypłatę (" & pDd.Cells("Nazwisko").Value & ") ponieważ oczekiwana kwota netto dodatku jest równa dodatkowi.", False, "", False, False)
                        End If
                    Next
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#CBlad! => " & ex.Message, False, "", False, False)
                End Try

                ' Logout, filter removal and refresh run after the loop even when it failed part
                ' way, so the grid shows the saved values.
                Wylogowanie(Nothing, False)
                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, Nothing, False)
                TS_ProgressBar.Visible = False
                TSL_Status.Visible = True
                TSL_Status.Text = "Koniec importu danych."
            End If
            ' Runs whether or not the login succeeded, so the button is always re-enabled.
            Button_Zapisz.Enabled = True
            Form_Status_Dodaj_Opis("Zakonczono przeliczanie elementów.", False, "", False, False)
            JK_Powiedz(False)
        End If
    End Sub

    ''' <summary>
    ''' Binds payroll lists (filtered by the setting, newest first, displayed as "[yyyy-MM-dd]
    ''' number") and the chosen additions, selecting the first item of each. It shows a blocking
    ''' message when either list comes back empty.
    ''' </summary>
    Private Sub wczytaj_listy_plac()
        Dim pDT As DataTable = Tabela_Select("LPL_LplId, '[' + format(LPL_DataDok,'yyyy-MM-dd') + '] ' + LPL_NumerPelny as NumerPelny  ", "CDN.ListyPlac",
                                            Filtr_SQL_ListPlac, "LPL_DataDok desc", False, 0)

        ComboBox_ListyPlac.DisplayMember = "NumerPelny"
        ComboBox_ListyPlac.ValueMember = "LPL_LplId"
        ComboBox_ListyPlac.DataSource = pDT
        If ComboBox_ListyPlac.Items.Count > 0 Then
            ComboBox_ListyPlac.SelectedIndex = 0
        End If

        If Lista_Dodatkow.Trim = "" Then Konfiguruj_Dodatki()
        ' Additions are limited to TWP_RodzajZrodla = 4, active, with a non-empty code, and with
        ' name or code in the quoted list; they are ordered by code.
        pDT = Tabela_Select("TWP_TwpId,  '[' + TWP_Skrot + '] ' + TWP_Nazwa as Dodatek", "CDN.TypWyplata",
                            " TWP_RodzajZrodla = 4 and " & Szukaj_Dodatkow_Po & " in (" & Lista_Dodatkow & ") and not TWP_Skrot is null and TWP_Skrot <>'' and TWP_Nieaktywny = 0 ",
                            "TWP_Skrot", False, 0)

        ComboBox_Dodatek.DisplayMember = "Dodatek"
        ComboBox_Dodatek.ValueMember = "TWP_TwpId"
        ComboBox_Dodatek.DataSource = pDT
        If ComboBox_Dodatek.Items.Count > 0 Then
            ComboBox_Dodatek.SelectedIndex = 0
        End If

        Dim pMsgTXT As String = ""

        If ComboBox_ListyPlac.Items.Count = 0 Then
            pMsgTXT &= "|Brak list płac lub błąd konfiguracji filtra list płac!"
        End If
        If ComboBox_Dodatek.Items.Count = 0 Then
            pMsgTXT &= "|Brak dodatków lub błąd konfiguracji dodatków!"
        End If
        If pMsgTXT.Trim <> "" Then
            JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "",
                    "|" & pMsgTXT & "||Dalsza praca nie jest możliwa.", "",
                    _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the WHERE text and the three addition subqueries for the current combo selections.
    ''' It does not refresh; each caller runs Odswiez_DGV afterwards.
    ''' </summary>
    Private Sub Wczytaj_Wyplaty()

        If _load = True Then Exit Sub

        ustwa_Where()

        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc_Brutto", Nothing, Nothing, Nothing, Nothing,
                                    "ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                    ")), 0)", Nothing, Nothing, False, Nothing, Nothing)

        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc_Netto", Nothing, Nothing, Nothing, Nothing,
                                    "ISNULL ((SELECT SUM(WPE_Netto) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                    ")), 0)", Nothing, Nothing, False, Nothing, Nothing)

        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Nazwa", Nothing, Nothing, Nothing, Nothing,
                                        "ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " &
IIf(IsNothing(ComboBox_Dodatek.SelectedValue), -1, ComboBox_Dodatek.SelectedValue) &
                                        ")), 'Brak dodatku')", Nothing, Nothing, False, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Reloads both combos while odswiezanie holds back their handlers. It restores the previous
    ''' choices by display text and refreshes only once.
    ''' </summary>
    Private Sub Button_OdswiezLP_Click(sender As System.Object, e As System.EventArgs) Handles Button_OdswiezLP.Click
        odswiezanie = True
        Dim pLP As String = ComboBox_ListyPlac.Text
        Dim pDodatek As String = ComboBox_Dodatek.Text
        wczytaj_listy_plac()
        ComboBox_ListyPlac.Text = pLP
        ComboBox_Dodatek.Text = pDodatek
        JKDGV.Odswiez_DGV(True, Nothing, False)
        odswiezanie = False
    End Sub

    Private Sub DGV_Listy_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)

    End Sub

    ''' <summary>
    ''' Ignored during load and during the manual reload.
    ''' </summary>
    Private Sub ComboBox_ListyPlac_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_ListyPlac.SelectedIndexChanged
        If _load = True Or odswiezanie = True Then Exit Sub
        Wczytaj_Wyplaty()
        JKDGV.Odswiez_DGV(True, Nothing, False)
    End Sub

    Private Sub ComboBox_Dodatek_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_Dodatek.SelectedIndexChanged
        If _load = True Or odswiezanie = True Then Exit Sub
        Wczytaj_Wyplaty()
        JKDGV.Odswiez_DGV(True, Nothing, False)
    End Sub

    ''' <summary>
    ''' Clears this session's and user's earlier staging rows, reads the sheet through ACE OLE DB,
    ''' and inserts each row with a nonempty Pracownik and Kwota, tagged with GUID and user. It then
    ''' rebuilds the WHERE text and refreshes. The save button stays disabled until a load
    ''' completes.
    ''' </summary>
    Private Sub Button_WczytajPlik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_WczytajPlik.Click
        Tabela_WykonajPolecenie("delete from dbo.JK_DorreLor4 where JK_DorreLor4_Guid = '" & AppGuidKey & "' or  JK_DorreLor4_Stanowisko = '" & My.User.Name.Replace("'", "''") & "' ", False, 0)
        Button_Zapisz.Enabled = False
        Button_Zapisz.Text = "Rozpocznij import"
        Dim connection As OleDbConnection

        Dim openFD As New OpenFileDialog()

        openFD.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        openFD.FileName = "*.xls"
        openFD.ShowDialog()
        Refresh()
        ' The dialog starts with the pattern as its file name, so an unchanged "*.xls" after
        ' ShowDialog means the user cancelled and the method returns.
        If openFD.FileName = "*.xls" Or openFD.FileName = "*.xlsx" Then Exit Sub
        TS_ProgressBar.Visible = True
        TSL_Status.Visible = True
        TSL_Status.Text = "Wczytywanie danych z pliku..."

        Try
            ' HDR=Yes makes the first sheet row the column names, so the sheet needs the headers
            ' "Pracownik" and "Kwota". IMEX=1 reads mixed-type columns as text.
            Dim ConStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & openFD.FileName & ";Extended Properties=" & Chr(34) & "Excel 12.0;HDR=Yes;IMEX=1" & Chr(34)
            connection = New OleDbConnection(ConStr)
            connection.Open()

            Dim dtTable As New DataTable
            ' The sheet name from settings gets the "$" suffix that OLE DB uses for a worksheet.
            ' The demo version reads only the first 10 rows.
            Dim Polecenie As String = "SELECT " & IIf(_Czy_Wersja_Demo = True, " TOP  10 ", "") & " * FROM [" & Rejestr_Odczytaj("Nazwa arkusza do importu", False).ToString.Trim & "$]   "
            Dim command As OleDbCommand = New OleDbCommand(Polecenie, connection)
            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(command)

            adapter.Fill(dtTable)
            adapter.Dispose()
            command.Dispose()
            connection.Close()
            connection.Dispose()
            Dim cnt As Integer = 0
            Dim cnt_ As Integer = 0
            For i As Integer = 0 To dtTable.Rows.Count - 1
                Dim rw As DataRow = dtTable.Rows(i)


                ' Appending "" turns DBNull into an empty string, so blank cells are skipped
                ' instead of throwing.
                If (rw("Pracownik") & "").ToString.Trim <> "" And ((rw("Kwota") & "").ToString.Trim <> "") Then
                    cnt += 1

                    cnt_ += 1
                    ' The amount has its comma replaced with a dot, is parsed by Val and is
                    ' written in invariant culture, e.g. "12,50" gives 12.5 and the SQL literal
                    ' 12.5. The employee text is trimmed and its apostrophes are doubled.
                    Tabela_Insert("dbo.JK_DorreLor4", "JK_DorreLor4_Pracownik, JK_DorreLor4_Kwota, JK_DorreLor4_Guid, JK_DorreLor4_Stanowisko", "'" & (rw("Pracownik") & "").ToString.Trim.Replace("'", "''") & "'," & Val(rw("Kwota").ToString.Replace(",", ".")).ToString(Globalization.CultureInfo.InvariantCulture) & ",'" & AppGuidKey & "','" & My.User.Name.Replace("'", "''") & "' ", "JK_DorreLor4_ID", "JK_DorreLor4_ID", False, 0)

                    oo()
                End If
                ' cnt counts inserts since the last yield, so DoEvents runs after every 11
                ' inserted rows.
                If cnt > 10 Then
                    Application.DoEvents()
                    cnt = 0
                End If
            Next
            ' WHERE rebuilt and grid filters cleared so the freshly imported rows become visible.
            ustwa_Where()
            JKDGV.Usun_Filtry_DGV()
            JKDGV.Odswiez_DGV(True, Nothing, False)
            Button_Zapisz.Enabled = True
            ' cnt_ is the number of rows written to JK_DorreLor4.
            Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " & cnt_
            TS_ProgressBar.Visible = False
            TSL_Status.Visible = True
            TSL_Status.Text = "Plik został wczytany."

        Catch ex As Exception
            TS_ProgressBar.Visible = False
            TSL_Status.Visible = True
            TSL_Status.Text = "Błąd wczytywania pliku! " & ex.Message
            If Not IsNothing(connection) Then connection.Dispose()
            JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Błąd", ex.Message, "",
                    _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds pWhere from scratch with the current payroll list id (-1 when none) and this
    ''' session's GUID and user, then hands it to JKDGV. Callers refresh afterwards.
    ''' </summary>
    Private Sub ustwa_Where()
        pWhere = ""
        pWhere &= " (WPL_LplId = " & IIf(IsNothing(ComboBox_ListyPlac.SelectedValue), -1, ComboBox_ListyPlac.SelectedValue) & ") "
        pWhere &= " AND (WPL_Archiwalna = 0) "
        pWhere &= " AND (WPL_Zamknieta = 0) "
        pWhere &= " AND (PRI_Typ < 10) "
        pWhere &= " AND ( JK_DorreLor4_Guid is null OR JK_DorreLor4_Guid='' or JK_DorreLor4_Guid = '" & AppGuidKey & "' ) "
        pWhere &= " AND ( JK_DorreLor4_Stanowisko is null or JK_DorreLor4_Stanowisko = '' or JK_DorreLor4_Stanowisko = '" & My.User.Name.Replace("'", "''") & "') "

        JKDGV.DataSource_Where = pWhere
    End Sub


    Private Sub DGV_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV.CellContentClick

    End Sub

    ''' <summary>
    ''' Colours each row while it is painted. All displayed cells turn light green when the net
    ''' equals a nonzero expected amount, and light blue when the gap is nonzero and below
    ''' tolerance. Otherwise missing employee and missing addition cells turn pink, and the expected
    ''' amount turns red when it is below the current net or zero; those columns are made visible if
    ''' hidden. With tolerance 5, expected 100 against net 99.97 is blue, while 99.90 falls to the
    ''' last branch.
    ''' </summary>
    Private Sub DGV_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles DGV.RowPrePaint
        If e.RowIndex > -1 Then
            Dim ZakresPrzeliczen As Double = Math.Abs(DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Value - DGV.Rows(e.RowIndex).Cells("WPE_Wartosc_Netto").Value)
            If ZakresPrzeliczen = 0 And DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Value <> 0 Then
                For Each Komorka As DataGridViewCell In DGV.Rows(e.RowIndex).Cells
                    If Komorka.Displayed = True Then
                        Komorka.Style.BackColor = Color.LightGreen
                        Komorka.Style.SelectionBackColor = Color.LightGreen
                        Komorka.Style.ApplyStyle(Komorka.Style)
                    End If
                Next
            ElseIf ZakresPrzeliczen <> 0 And ZakresPrzeliczen < DopusczalnaOdchylka / 100 And DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Value <> 0 Then
                For Each Komorka As DataGridViewCell In DGV.Rows(e.RowIndex).Cells
                    If Komorka.Displayed = True Then
                        Komorka.Style.BackColor = Color.LightBlue
                        Komorka.Style.SelectionBackColor = Color.LightBlue
                        Komorka.Style.ApplyStyle(Komorka.Style)
                    End If
                Next
            Else
                If (DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Value & "").ToString.Trim = "Brak pracownika w pliku lub NIE wczytany plik!" Then
                    If DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Displayed = False Then JKDGV.Pokaz_Kolumne("JK_DorreLor4_Pracownik")
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Style.BackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Style.SelectionBackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Pracownik").Style)
                End If
                If (DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Value & "").ToString.Trim = "Brak dodatku" Then
                    If DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Displayed = False Then JKDGV.Pokaz_Kolumne("WPE_Nazwa")
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.BackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.SelectionBackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style)
                End If

                If DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Value < DGV.Rows(e.RowIndex).Cells("WPE_Wartosc_Netto").Value Or DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Value = 0 Then
                    If DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Displayed = False Then JKDGV.Pokaz_Kolumne("JK_DorreLor4_Kwota")
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Style.BackColor = Color.Red
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Style.SelectionBackColor = Color.Red
                    DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("JK_DorreLor4_Kwota").Style)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the licence version is above 1. It reconnects to the chosen database with
    ''' integrated or SQL login, recreates the shared command with a 15-second timeout, checks the
    ''' staging table again and reloads the combos. The grid is refreshed unless both combos are
    ''' empty, and saving stays disabled until a file is loaded again.
    ''' </summary>
    Private Sub TSCB_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs)

        If _Licencja_WersjaNr > 1 Then
            Dim pCon As String = "Data Source=" + _Serwer + ";Initial Catalog=" + TSCB_Wielofirmowosc.SelectedItem.value + ";" + IIf(_Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            Try
                ' Close errors are ignored so that a broken connection does not block switching.
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlConnection(pCon)
            Connection_Baza.Open()

            Tabela_WykonajPolecenie_Baza_Command = New SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Tabeal_STAT()
            Tabeal_Komunikaty("")
            If Sprawdz_Tabele_DorreLor4() = False Then End
            wczytaj_listy_plac()

            Dim pMsgTXT As String = ""

            If ComboBox_ListyPlac.Items.Count = 0 Then
                pMsgTXT &= "|Brak list płac lub błąd konfiguracji filtra list płac!"
            End If
            If ComboBox_Dodatek.Items.Count = 0 Then
                pMsgTXT &= "|Brak dodatków lub błąd konfiguracji dodatków!"
            End If
            If pMsgTXT.Trim <> "" Then
                JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "",
                        "|" & pMsgTXT & "||Dalsza praca nie jest możliwa.", "",
                        _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End If

            If ComboBox_ListyPlac.Items.Count = 0 And ComboBox_Dodatek.Items.Count = 0 Then
            Else
                JKDGV.Odswiez_DGV(True, Nothing, False)
            End If
            Button_Zapisz.Text = "Rozpocznij przeliczanie"
            Button_Zapisz.Enabled = False
        End If
    End Sub

    Private Sub Button_Konfiguracja_Dodatków_Click(sender As Object, e As EventArgs) Handles Button_Konfiguracja_Dodatków.Click
        Konfiguruj_Dodatki()
    End Sub

    ''' <summary>
    ''' Lists every eligible addition in a checklist, pre-checking those already in the saved
    ''' setting. On OK it saves the checked values as "A;B" with the trailing semicolon removed,
    ''' rebuilds the quoted IN list the same way Form1_Load does, and reloads the combos.
    ''' </summary>
    Private Sub Konfiguruj_Dodatki()
        Dim pfrm As New JK_Form_CheckedListBox
        pfrm.TSSL_Label_Tytul.Text = "Wybór dodatków / potrąceń"
        pfrm.Pokaz_Przycisk_OK = True

        Lista_Dodatkow = Rejestr_Odczytaj("Lista dodatków do wyświetlenia rozdzielona średnikiem", False).ToString.Trim
        Dim pFiltr() As String = Lista_Dodatkow.Split(";")

        Dim pDT As DataTable = Tabela_Select("TWP_TwpId, TWP_Skrot, TWP_Nazwa,  '[' + TWP_Skrot + '] ' + TWP_Nazwa as Dodatek", "CDN.TypWyplata",
            "TWP_RodzajZrodla = 4 and not TWP_Skrot is null and TWP_Skrot <>'' and TWP_Nieaktywny = 0 ",
            "TWP_Skrot", False, 0)
        Dim pszukaj As String = IIf(Rejestr_Odczytaj("Szukaj w liście dodatków wg:", False).ToString.Trim = "Nazwy", "TWP_Nazwa", "TWP_Skrot")
        For Each pI As DataRow In pDT.Rows
            Dim pListItem As New ListItem
            pListItem.Name = pI("Dodatek")
            ' The stored value is the name or the code, depending on the setting, so it matches
            ' the column held in Szukaj_Dodatkow_Po.
            pListItem.Value = pI(pszukaj)
            pfrm.Item_Add(pListItem, pFiltr.Contains(pI(pszukaj)))
        Next

        If pfrm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim pC As String = ""
            Dim pt As String = ""

            For Each pFolder As ListItem In pfrm.CheckedListBox.CheckedItems
                pC = pC & pFolder.Value.Trim & ";"
            Next

            ' Drops the final semicolon, e.g. "A;B;" becomes "A;B"; with nothing checked the
            ' setting is saved as an empty string.
            If pC <> "" Then pC = Mid(pC, 1, Len(pC) - 1)
            Rejestr_Zapisz("Lista dodatków do wyświetlenia rozdzielona średnikiem", pC, False)
            Lista_Dodatkow = Rejestr_Odczytaj("Lista dodatków do wyświetlenia rozdzielona średnikiem", False).ToString.Trim

            For Each pItem As String In Lista_Dodatkow.Split(";")
                pt &= "'" & pItem.Replace("'", "''") & "',"
            Next
            pt &= "'xxxxxxxxxxxxxxxxxx'"
            Lista_Dodatkow = pt
            wczytaj_listy_plac()
        End If
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged_1(sender As Object, e As EventArgs)
    End Sub
End Class
