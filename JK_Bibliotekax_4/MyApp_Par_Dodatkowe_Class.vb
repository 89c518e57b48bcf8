''' <summary>
''' The program's own settings: each is registered with its default, which is written to the registry when absent.
''' </summary>
Public Class MyApp_Par_Dodatkowe_Class

    ''' <summary>
    ''' Describes one setting. Its value is not kept here but is read from the registry by Nazwa
    ''' each time Pokaz builds the panel.
    ''' </summary>
    Public Class Par_Dodatkowy
        Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Wprowadzenie_Tekstu
            Wprowadzenie_Komtola_Lista_Opcji
        End Enum
        Public Nazwa As String
        Public Sekcja As String
        Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
        ''' <summary>
        ''' Holds the choices for a list-type setting. Such a setting needs them, because Pokaz
        ''' passes them to ComboBox.Items.AddRange, which does not accept Nothing.
        ''' </summary>
        Public Opcje() As String
    End Class

    Public Lista As New List(Of Par_Dodatkowy)

    Public Sub AddNew(ByVal pNazwa As String, ByVal pDomyslna As String, ByVal pSekcja As String,
                      Optional ByVal pTyp As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Wprowadzenie_Tekstu,
                      Optional ByVal pOpcje() As String = Nothing)
        ' Registering a name again replaces the old entry, so Nazwa stays unique in Lista. The
        ' entry moves to the end, though, and so appears lower on the panel.
        Lista.RemoveAll(Function(p) p.Nazwa = pNazwa)
        Lista.Add(New Par_Dodatkowy With {.Nazwa = pNazwa, .Sekcja = pSekcja, .Typ = pTyp, .Opcje = pOpcje})
        Rejestr_Odczytaj_DopiszJakNieMa(pNazwa, pDomyslna)
    End Sub

End Class

''' <summary>
''' The settings panel: the registered settings of each section with their values, saved to the registry.
''' </summary>
Public Class Form_Opcje
    Inherits Panel

    Public Sub New()
        BorderStyle = BorderStyle.FixedSingle
        AutoScroll = True
        Size = New Size(600, 185)
        BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Rebuilds all controls on each call. Sections appear in order of first registration, and each
    ''' setting gets a label and an editor 28 pixels below the previous one. The editor's Tag holds
    ''' the setting name, which Zapisz uses to pick what to write.
    ''' </summary>
    Public Sub Pokaz(ByVal pParametry As MyApp_Par_Dodatkowe_Class)
        Controls.Clear()
        Dim pY As Integer = 8
        For Each pSekcja In pParametry.Lista.Select(Function(p) p.Sekcja).Distinct
            Controls.Add(New Label With {.Text = pSekcja, .Font = New Font(Font, FontStyle.Bold), .Location = New Point(8, pY), .AutoSize = True})
            pY += 24
            For Each pPar In pParametry.Lista.Where(Function(p) p.Sekcja = pSekcja)
                Controls.Add(New Label With {.Text = pPar.Nazwa, .Location = New Point(8, pY + 3), .Size = New Size(300, 26)})
                Dim pPole As Control
                If pPar.Typ = MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Wprowadzenie_Komtola_Lista_Opcji Then
                    Dim pCB As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    pCB.Items.AddRange(pPar.Opcje)
                    ' A stored value that is not in Opcje leaves nothing selected, and Zapisz
                    ' would then write an empty text.
                    pCB.SelectedItem = Rejestr_Odczytaj(pPar.Nazwa, False).ToString
                    pPole = pCB
                Else
                    pPole = New TextBox With {.Text = Rejestr_Odczytaj(pPar.Nazwa, False).ToString}
                End If
                pPole.Tag = pPar.Nazwa
                pPole.Location = New Point(312, pY)
                pPole.Width = 230
                Controls.Add(pPole)
                pY += 28
            Next
        Next
        Dim pZapisz As New Button With {.Name = "Button_Zapisz", .Text = "Zapisz", .Location = New Point(312, pY + 4)}
        Dim pAnuluj As New Button With {.Name = "Button_Anuluj", .Text = "Anuluj", .Location = New Point(400, pY + 4)}
        ' Only editors carry a Tag, so labels and buttons are skipped, and each editor's Text is
        ' written, which for a list is the option text. Anuluj just hides the panel, and its
        ' unsaved edits are discarded by the next Pokaz.
        AddHandler pZapisz.Click, Sub()
                                      For Each pPole As Control In Controls
                                          If pPole.Tag IsNot Nothing Then Rejestr_Zapisz(pPole.Tag, pPole.Text, False)
                                      Next
                                      Visible = False
                                  End Sub
        AddHandler pAnuluj.Click, Sub() Visible = False
        Controls.AddRange({pZapisz, pAnuluj})
        Visible = True
        BringToFront()
    End Sub

End Class
