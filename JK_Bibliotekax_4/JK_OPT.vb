''' <summary>
''' Login to and logout from the payroll host's API, and its list of companies (configuration database).
''' </summary>
Public Module JK_OPT

    Private OPT_Application As Object

    ''' <summary>
    ''' The companies from the host's configuration database: Firma (name) and Baza (database).
    ''' </summary>
    Private Function Firmy() As DataTable
        Dim pDT As New DataTable
        Dim pCon As String = Connection_String().Replace("Initial Catalog=" & Form_Pusta._Serwer_Baza & ";", "Initial Catalog=CDN_KNF_Konfiguracja;")
        Using pDA As New SqlDataAdapter("SELECT BAZ_Nazwa AS Firma, BAZ_NazwaBazy AS Baza FROM CDN.Bazy ORDER BY BAZ_Nazwa", pCon)
            pDA.Fill(pDT)
        End Using
        Return pDT
    End Function

    ''' <summary>
    ''' Fills the company list of the top strip and shows the current company without raising SelectedIndexChanged.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal pForm As Form_Pusta, ByVal pPokazBlad As Boolean)
        Dim pTSCB As JK_ToolStripComboBox = pForm.TSCB_Wielofirmowosc
        pTSCB.Bez_Zdarzen = True
        Try
            pTSCB.Items.Clear()
            For Each pR As DataRow In Firmy.Rows
                Dim pItem As New ListItem With {.Name = pR("Firma"), .Value = pR("Baza")}
                pTSCB.Items.Add(pItem)
                If pItem.Value.ToUpper = Connection_Baza.Database.ToUpper Then pTSCB.SelectedItem = pItem
            Next
        Catch ex As Exception
            If pPokazBlad Then JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Lista firm", ex.Message, "",
                                           _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, pForm)
        Finally
            pTSCB.Bez_Zdarzen = False
        End Try
    End Sub

    ''' <summary>
    ''' Logs the operator from the settings into the company selected on the top strip, else the one whose
    ''' database is Connection_Baza's. False, with a message, when it fails.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal pModuly As String, ByVal pTSCB As ToolStripComboBox, ByVal pApplication As Object, ByRef pLogin As Object,
                                         ByVal pBezKomunikatu As Boolean, ByVal pObiekt As Object, ByVal pPokazFormularz As Boolean) As Boolean
        Try
            Dim pFirma As String
            If pTSCB.SelectedItem IsNot Nothing Then
                pFirma = pTSCB.SelectedItem.Name
            Else
                pFirma = Firmy.Select().First(Function(r) r("Baza").ToString.ToUpper = Connection_Baza.Database.ToUpper)("Firma")
            End If
            pLogin = pApplication.Login(Rejestr_Odczytaj("Operator programu płacowego", False).ToString, Rejestr_Odczytaj("Hasło operatora programu płacowego", False).ToString, pFirma)
            OPT_Application = pApplication
            Return True
        Catch ex As Exception
            If Not pBezKomunikatu Then JK_Komunikat(_Tlo.Zolte, _Ikona.Error1, "Logowanie", "Nie udało się zalogować!||" & ex.Message, "",
                                                    _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(ByVal pObiekt As Object, ByVal pBezKomunikatu As Boolean)
        If OPT_Application Is Nothing Then Exit Sub
        OPT_Application.Logout()
        OPT_Application = Nothing
    End Sub

End Module
