''' <summary>
''' Messages to the user: the message window, the status window and the table-update window.
''' </summary>
Public Module JK_Komunikaty

    ''' <summary>
    ''' A message window with the background of pTlo, the icon of pIkona and up to three buttons (shown when their
    ''' icon is not Brak or their caption is given; they return OK, Cancel and No). "|" breaks a line. A modal window
    ''' returns the button clicked; pSekundy above 0 closes it after that time with pWynik. pDomyslny is the index of
    ''' the button that Enter clicks (-1: none). Errors are also appended to Bledy.log when _Bledy_Do_Logu.
    ''' </summary>
    Public Function JK_Komunikat(ByVal pTlo As _Tlo, ByVal pIkona As _Ikona, ByVal pTytul As String, ByVal pTekst As String,
                                 ByVal pPrzycisk1 As String, ByVal pIkona1 As _Button_Ikona, ByVal pPrzycisk2 As String, ByVal pIkona2 As _Button_Ikona,
                                 ByVal pModalny As Boolean, ByVal pSekundy As Integer, ByVal pWynik As DialogResult, ByVal pDomyslny As Integer,
                                 ByVal pPrzycisk3 As String, ByVal pIkona3 As _Button_Ikona, ByVal pWlasciciel As Object) As DialogResult
        Dim pTresc As String = pTekst.Replace("|", vbCrLf)
        If pIkona = _Ikona.Error1 And Form_Pusta._Bledy_Do_Logu Then
            IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "Bledy.log"), Now & " " & pTytul & " " & pTresc & vbCrLf)
        End If
        Dim pFrm As New Form With {.Name = "JK_Komunikat", .Text = IIf(pTytul = "", Application.ProductName, pTytul), .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = IIf(pTlo = _Tlo.Zolte, Color.LightYellow, Color.FromArgb(255, 210, 150))}
        pFrm.Controls.Add(New PictureBox With {.Image = IIf(pIkona = _Ikona.Error1, SystemIcons.Error, SystemIcons.Warning).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
        pFrm.Controls.Add(New Label With {.Name = "Label_Tekst", .Text = pTresc, .Location = New Point(56, 12), .Size = TextRenderer.MeasureText(pTresc, pFrm.Font, New Size(500, 0), TextFormatFlags.WordBreak)})
        pFrm.PerformLayout()
        Dim pX As Integer = 56
        Dim pY As Integer = Math.Max(52, pFrm.Controls("Label_Tekst").Bottom + 16)
        Dim pPrzyciski As New List(Of Button)
        For Each p In {Tuple.Create(pPrzycisk1, pIkona1, DialogResult.OK), Tuple.Create(pPrzycisk2, pIkona2, DialogResult.Cancel), Tuple.Create(pPrzycisk3, pIkona3, DialogResult.No)}
            If p.Item2 = _Button_Ikona.Brak And p.Item1 = "" Then Continue For
            Dim pB As New Button With {.Text = IIf(p.Item1 = "", "OK", p.Item1), .DialogResult = p.Item3, .Location = New Point(pX, pY), .AutoSize = True}
            pFrm.Controls.Add(pB)
            pPrzyciski.Add(pB)
            pX += pB.Width + 8
        Next
        If pDomyslny >= 0 And pDomyslny < pPrzyciski.Count Then pFrm.AcceptButton = pPrzyciski(pDomyslny)
        If pSekundy > 0 Then
            Dim pTimer As New Timer With {.Interval = pSekundy * 1000, .Enabled = True}
            AddHandler pTimer.Tick, Sub()
                                        pTimer.Dispose()
                                        pFrm.DialogResult = pWynik
                                        pFrm.Close()
                                    End Sub
        End If
        If pModalny = False Then
            pFrm.Show(TryCast(pWlasciciel, IWin32Window))
            Return DialogResult.None
        End If
        Return pFrm.ShowDialog(TryCast(pWlasciciel, IWin32Window))
    End Function

    ''' <summary>
    ''' The status window: one coloured line for each step of a long job.
    ''' </summary>
    Public Form_Status As Form
    Private LV_Status As ListView

    Public Sub Form_Status_Kasuj_Poprzedne_Statusy()
        If Form_Status IsNot Nothing Then LV_Status.Items.Clear()
    End Sub

    ''' <summary>
    ''' Adds the text, a line for each of its lines, and shows the window. A leading #C (error), #P (warning),
    ''' #S (skipped) or #N (note) colours it.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal pTekst As String, ByVal pBold As Boolean, ByVal pObraz As String, ByVal pModalny As Boolean, ByVal pZapiszDoLogu As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Form_Status = New Form With {.Name = "Form_Status", .Text = "Status", .Size = New Size(600, 400), .ShowInTaskbar = False}
            LV_Status = New ListView With {.Name = "LV_Status", .Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True}
            LV_Status.Columns.Add("", 2000)
            Form_Status.Controls.Add(LV_Status)
        End If
        Dim pKolor As Color = Color.Black
        Select Case Left(pTekst, 2)
            Case "#C" : pKolor = Color.Red
            Case "#P" : pKolor = Color.DarkOrange
            Case "#S" : pKolor = Color.Gray
            Case "#N" : pKolor = Color.Blue
        End Select
        If pKolor <> Color.Black Then pTekst = Mid(pTekst, 3)
        For Each pLinia As String In pTekst.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            LV_Status.Items.Add(New ListViewItem(pLinia) With {.ForeColor = pKolor}).EnsureVisible()
        Next
        If Not Form_Status.Visible Then Form_Status.Show()
        Application.DoEvents()
    End Sub

End Module

''' <summary>
''' The small window that lists the steps of a table update.
''' </summary>
Public Module JK_Form_Aktualizacja_Tabel_Module
    Public JK_Form_Aktualizacja_Tabel_Form As Form

    Public Sub JK_Form_Aktualizacja_Tabel_AddInfo(ByVal pTekst As String, ByVal pBlad As Boolean)
        If JK_Form_Aktualizacja_Tabel_Form Is Nothing Then
            JK_Form_Aktualizacja_Tabel_Form = New Form With {.Name = "JK_Form_Aktualizacja_Tabel_Form", .Text = "Aktualizacja tabel", .Size = New Size(400, 200),
                .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False}
            JK_Form_Aktualizacja_Tabel_Form.Controls.Add(New ListBox With {.Dock = DockStyle.Fill})
            ' Closed once, forgotten, so the next Close is not called on a disposed window.
            AddHandler JK_Form_Aktualizacja_Tabel_Form.FormClosed, Sub() JK_Form_Aktualizacja_Tabel_Form = Nothing
            JK_Form_Aktualizacja_Tabel_Form.Show()
        End If
        CType(JK_Form_Aktualizacja_Tabel_Form.Controls(0), ListBox).Items.Add(IIf(pBlad, "Błąd! ", "") & pTekst)
        Application.DoEvents()
    End Sub
End Module
