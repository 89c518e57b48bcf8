''' <summary>
''' The base form of the program: a top strip with the company list and the settings item, a bottom strip with
''' the status, the settings panel, the connection settings and the licence state.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class Form_Pusta
    Inherits Form

    Public Shared _Bledy_Do_Logu As Boolean = False
    Public Shared _Serwer As String = ""
    Public Shared _Serwer_Baza As String = ""
    Public Shared _Serwer_Integrated_Security As Boolean = False
    Public Shared _Serwer_User As String = ""
    Public Shared _Serwer_Haslo As String = ""

    ' There is no licence here: the demo version, licence number 1, no limit of positions.
    Private p_Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer = 1
    Public _Licencja_Limit_Pozycji As Integer = 0

    Public MyApp_Par_Dodatkowe As New MyApp_Par_Dodatkowe_Class

    Private components As System.ComponentModel.IContainer
    Public WithEvents SS_Gorny As StatusStrip
    Public WithEvents TSCB_Wielofirmowosc As JK_ToolStripComboBox
    Public WithEvents TSB_Ustawienia As ToolStripButton
    Public WithEvents SS_Dolny As StatusStrip
    Public WithEvents TSL_Status As ToolStripStatusLabel
    Public WithEvents TS_ProgressBar As ToolStripProgressBar
    Public WithEvents _Form_Opcje As Form_Opcje

    Public Sub New()
        InitializeComponent()
        MyApp_Par_Dodatkowe.AddNew("Operator programu płacowego", "ADMIN", "Program płacowy")
        MyApp_Par_Dodatkowe.AddNew("Hasło operatora programu płacowego", "", "Program płacowy")
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TSCB_Wielofirmowosc = New JK_ToolStripComboBox With {.Name = "TSCB_Wielofirmowosc", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
        TSB_Ustawienia = New ToolStripButton With {.Name = "TSB_Ustawienia", .Text = "Ustawienia"}
        SS_Gorny = New StatusStrip With {.Name = "SS_Gorny", .Dock = DockStyle.Top, .SizingGrip = False, .Visible = False}
        SS_Gorny.Items.AddRange(New ToolStripItem() {TSCB_Wielofirmowosc, TSB_Ustawienia})
        TSL_Status = New ToolStripStatusLabel With {.Name = "TSL_Status", .Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
        TS_ProgressBar = New ToolStripProgressBar With {.Name = "TS_ProgressBar", .Style = ProgressBarStyle.Marquee, .Visible = False}
        SS_Dolny = New StatusStrip With {.Name = "SS_Dolny", .Visible = False}
        SS_Dolny.Items.AddRange(New ToolStripItem() {TSL_Status, TS_ProgressBar})
        _Form_Opcje = New Form_Opcje With {.Name = "_Form_Opcje", .Visible = False}
        Controls.AddRange(New Control() {_Form_Opcje, SS_Dolny, SS_Gorny})
    End Sub

    ''' <summary>
    ''' Assigning it shows the demo state in the title.
    ''' </summary>
    Public Property _Czy_Wersja_Demo As Boolean
        Get
            Return p_Czy_Wersja_Demo
        End Get
        Set(value As Boolean)
            p_Czy_Wersja_Demo = value
            Text = Text.Replace(" - wersja DEMO", "") & IIf(value, " - wersja DEMO", "")
        End Set
    End Property

    ''' <summary>
    ''' Adds processed positions to the counter kept in the registry.
    ''' </summary>
    Public Sub JK_Komunikacja_Zapisz_Zmiany_Licencja_Ile_Pozycji_DEMO(ByVal pIle As Integer, ByVal pRodzaj As Integer)
        Rejestr_Zapisz(Licznik_Pozycji & pRodzaj, Ile_Pozycji(pRodzaj) + pIle, False)
    End Sub

    Private Const Licznik_Pozycji As String = "Licencja - liczba pozycji "

    Private Function Ile_Pozycji(ByVal pRodzaj As Integer) As Integer
        Return Val(Rejestr_OdczytajPath_DopiszJakNieMa("", Licznik_Pozycji & pRodzaj, "0"))
    End Function

    ''' <summary>
    ''' True when a limited licence has reached its limit of positions; a licence without a limit never has.
    ''' </summary>
    Public Function _Czy_Wersja_Ograniczona_Przekroczona(ByVal pKomunikat As Boolean, ByVal pObiekt As Object) As Boolean
        If _Licencja_Limit_Pozycji <= 0 Then Return False
        If Ile_Pozycji(1) < _Licencja_Limit_Pozycji Then Return False
        If pKomunikat Then JK_Komunikat(_Tlo.Zolte, _Ikona.Ostrzezenie, "Licencja", "Osiągnięto limit pozycji licencji (" & _Licencja_Limit_Pozycji & ").", "",
                                        _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Me)
        Return True
    End Function

    Private Sub TSB_Ustawienia_Click(sender As Object, e As EventArgs) Handles TSB_Ustawienia.Click
        _Form_Opcje.Pokaz(MyApp_Par_Dodatkowe)
    End Sub

End Class

''' <summary>
''' The company list of the top strip; Bez_Zdarzen holds back SelectedIndexChanged while the list is filled.
''' </summary>
Public Class JK_ToolStripComboBox
    Inherits ToolStripComboBox
    Public Bez_Zdarzen As Boolean = False
    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If Not Bez_Zdarzen Then MyBase.OnSelectedIndexChanged(e)
    End Sub
End Class
