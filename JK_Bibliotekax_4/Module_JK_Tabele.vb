''' <summary>
''' The company database connection shared by the program and every helper. The company switch replaces
''' both objects, so they are always read from here.
''' </summary>
Public Module Module_JK_Tabele
    ''' <summary>
    ''' This starts as an unopened connection with no connection string. Ustal_Connection puts an
    ''' open one here.
    ''' </summary>
    Public Connection_Baza As New SqlConnection
    ''' <summary>
    ''' Ustal_Connection rebuilds this after each successful connection, bound to the new
    ''' Connection_Baza.
    ''' </summary>
    Public Tabela_WykonajPolecenie_Baza_Command As New SqlCommand

    Private Function Baza() As String
        Return Connection_Baza.Database
    End Function

    ''' <summary>
    ''' Records this start of the program (name, version, user, time) in dbo.JK_STAT.
    ''' </summary>
    Public Sub Tabeal_STAT()
        ' The column definitions are passed along with the table name. A result of -1 skips the
        ' insert.
        If Tabela_Utworz("dbo", Baza, "JK_STAT", "[JK_STAT_ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [JK_STAT_Program] [nvarchar](250), " &
                         "[JK_STAT_Wersja] [nvarchar](50), [JK_STAT_Uzytkownik] [nvarchar](250), [JK_STAT_TS] [datetime]") = -1 Then Exit Sub
        ' The values after the 0 follow the order of @p0 to @p3.
        Polecenie("INSERT INTO dbo.JK_STAT (JK_STAT_Program, JK_STAT_Wersja, JK_STAT_Uzytkownik, JK_STAT_TS) VALUES (@p0, @p1, @p2, @p3)", 0,
                  Application.ProductName, Application.ProductVersion, Environment.UserName, Now).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Records the given text, when it is not empty, in dbo.JK_Komunikaty.
    ''' </summary>
    Public Sub Tabeal_Komunikaty(ByVal pTekst As String)
        If Tabela_Utworz("dbo", Baza, "JK_Komunikaty", "[JK_Komunikaty_ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [JK_Komunikaty_Tekst] [nvarchar](4000), " &
                         "[JK_Komunikaty_Uzytkownik] [nvarchar](250), [JK_Komunikaty_TS] [datetime]") = -1 Then Exit Sub
        ' The table step runs before this test, so Ustal_Connection's call with "" still goes
        ' through Tabela_Utworz and then inserts nothing.
        If pTekst.Trim = "" Then Exit Sub
        Polecenie("INSERT INTO dbo.JK_Komunikaty (JK_Komunikaty_Tekst, JK_Komunikaty_Uzytkownik, JK_Komunikaty_TS) VALUES (@p0, @p1, @p2)", 0,
                  pTekst, Environment.UserName, Now).ExecuteNonQuery()
    End Sub

    Public Function Connection_String() As String
        ' With integrated security, the user and password are left out, so server S and database B
        ' give "Data Source=S;Initial Catalog=B;Integrated Security=True". JK_OPT's Firmy swaps
        ' the database by replacing "Initial Catalog=B;", so the semicolon after the catalog must
        ' stay.
        Return "Data Source=" & Form_Pusta._Serwer & ";Initial Catalog=" & Form_Pusta._Serwer_Baza & ";" &
            IIf(Form_Pusta._Serwer_Integrated_Security, "Integrated Security=True", "user id=" & Form_Pusta._Serwer_User & ";password=" & Form_Pusta._Serwer_Haslo)
    End Function

    ''' <summary>
    ''' Opens Connection_Baza from the saved connection settings. When none are saved or the connection fails,
    ''' the connection form asks for them. pForm.Tag is True when connected, False when the user cancelled.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal pForm As Form, ByVal pPokazBlad As Boolean, ByVal pModuly As String, ByVal pSTAT As Boolean)
        ' Starting False means every early exit, such as a cancelled connection form, leaves the
        ' form marked as not connected.
        pForm.Tag = False
        Form_Pusta._Serwer = Rejestr_Odczytaj("Serwer", False).ToString
        Form_Pusta._Serwer_Baza = Rejestr_Odczytaj("Baza", False).ToString
        Form_Pusta._Serwer_Integrated_Security = (Rejestr_Odczytaj("Zintegrowane", False).ToString = "Tak")
        Form_Pusta._Serwer_User = Rejestr_Odczytaj("Użytkownik", False).ToString
        Form_Pusta._Serwer_Haslo = Rejestr_Odczytaj("Hasło", False).ToString
        ' The form is shown at once only when the server or the database is empty. Otherwise the
        ' saved settings are tried first.
        Dim pPytaj As Boolean = (Form_Pusta._Serwer = "" Or Form_Pusta._Serwer_Baza = "")
        Do
            If pPytaj AndAlso Form_Polaczenie() = False Then Exit Sub
            Try
                ' Each pass builds a new connection from the current shared settings, which the
                ' form may just have changed.
                Connection_Baza = New SqlConnection(Connection_String)
                Connection_Baza.Open()
                Exit Do
            Catch ex As Exception
                If pPokazBlad Then JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Błąd połączenia", ex.Message, "",
                                               _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                ' After a failure, the next pass shows the form filled with the settings that
                ' failed. Without this, the same settings would be retried endlessly.
                pPytaj = True
            End Try
        Loop
        ' The settings are saved only after a connection has opened, so a failed attempt never
        ' overwrites the saved ones.
        Rejestr_Zapisz("Serwer", Form_Pusta._Serwer, False)
        Rejestr_Zapisz("Baza", Form_Pusta._Serwer_Baza, False)
        ' The flag is stored as "Tak" or "Nie", matching the "Tak" test used when it is read back.
        Rejestr_Zapisz("Zintegrowane", IIf(Form_Pusta._Serwer_Integrated_Security, "Tak", "Nie"), False)
        Rejestr_Zapisz("Użytkownik", Form_Pusta._Serwer_User, False)
        Rejestr_Zapisz("Hasło", Form_Pusta._Serwer_Haslo, False)
        ' This must follow the loop, because Connection_Baza has been replaced and the old command
        ' would point at the previous connection.
        Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {.Connection = Connection_Baza, .CommandTimeout = 15, .CommandType = CommandType.Text}
        If pSTAT Then
            Tabeal_STAT()
            Tabeal_Komunikaty("")
        End If
        ' Tag becomes True only after the connection, the saving of the settings and, when pSTAT
        ' is set, the statistics records.
        pForm.Tag = True
    End Sub

    ''' <summary>
    ''' The connection form: server, database, integrated security, user and password. False on Cancel.
    ''' </summary>
    Private Function Form_Polaczenie() As Boolean
        Dim pFrm As New Form With {.Name = "Form_Polaczenie", .Text = "Połączenie z bazą danych", .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(330, 190), .MaximizeBox = False, .MinimizeBox = False}
        Dim pPola() As String = {"Serwer", "Baza", "Użytkownik", "Hasło"}
        Dim pWartosci() As String = {Form_Pusta._Serwer, Form_Pusta._Serwer_Baza, Form_Pusta._Serwer_User, Form_Pusta._Serwer_Haslo}
        ' Row i has its label at y = 13 + 28i and its box at y = 10 + 28i. The last row (i = 3,
        ' Hasło) sits at 94 and masks its text, and the check box follows at 122.
        For i As Integer = 0 To 3
            pFrm.Controls.Add(New Label With {.Text = pPola(i) & ":", .Location = New Point(10, 13 + i * 28), .AutoSize = True})
            pFrm.Controls.Add(New TextBox With {.Name = "TextBox_" & pPola(i), .Text = pWartosci(i), .Location = New Point(110, 10 + i * 28),
                                                .Width = 210, .UseSystemPasswordChar = (i = 3)})
        Next
        Dim pZintegrowane As New CheckBox With {.Name = "CheckBox_Zintegrowane", .Text = "Zabezpieczenia zintegrowane",
            .Checked = Form_Pusta._Serwer_Integrated_Security, .Location = New Point(110, 122), .AutoSize = True}
        Dim pOK As New Button With {.Name = "Button_OK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(164, 155)}
        Dim pAnuluj As New Button With {.Name = "Button_Anuluj", .Text = "Anuluj", .DialogResult = DialogResult.Cancel, .Location = New Point(245, 155)}
        pFrm.Controls.AddRange({pZintegrowane, pOK, pAnuluj})
        pFrm.AcceptButton = pOK
        pFrm.CancelButton = pAnuluj
        ' Cancel or closing the window leaves the shared settings as they were.
        If pFrm.ShowDialog() <> DialogResult.OK Then Return False
        ' The boxes are found by the names built from pPola in the loop, so those names and these
        ' lookups must match.
        Form_Pusta._Serwer = pFrm.Controls("TextBox_Serwer").Text.Trim
        Form_Pusta._Serwer_Baza = pFrm.Controls("TextBox_Baza").Text.Trim
        Form_Pusta._Serwer_User = pFrm.Controls("TextBox_Użytkownik").Text.Trim
        ' The password is not trimmed, so any leading or trailing spaces in it are kept.
        Form_Pusta._Serwer_Haslo = pFrm.Controls("TextBox_Hasło").Text
        Form_Pusta._Serwer_Integrated_Security = pZintegrowane.Checked
        Return True
    End Function

End Module
