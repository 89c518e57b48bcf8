Imports Microsoft.Win32

''' <summary>
''' Settings of this program kept in the registry under HKEY_CURRENT_USER\Software\(program name).
''' </summary>
Public Module JK_Rejestry

    ''' <summary>
    ''' CreateSubKey opens the key, or creates it and any missing parents, and returns it writable.
    ''' An empty pPath gives the program's own key. Every caller disposes it through Using.
    ''' </summary>
    Private Function Klucz(ByVal pPath As String) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName & IIf(pPath = "", "", "\" & pPath))
    End Function

    Public Function Rejestr_Odczytaj(ByVal pNazwa As String, ByVal pPokazBlad As Boolean) As Object
        Using pKlucz As RegistryKey = Klucz("")
            ' An absent value comes back as an empty string, so callers can use ToString without a
            ' null check. Unlike Rejestr_OdczytajPath_DopiszJakNieMa, it never writes a default.
            Return pKlucz.GetValue(pNazwa, "")
        End Using
    End Function

    Public Function Rejestr_Odczytaj_DopiszJakNieMa(ByVal pNazwa As String, ByVal pDomyslna As Object) As Object
        Return Rejestr_OdczytajPath_DopiszJakNieMa("", pNazwa, pDomyslna)
    End Function

    ''' <summary>
    ''' Reads a value, writing the default first when the value is absent.
    ''' </summary>
    Public Function Rejestr_OdczytajPath_DopiszJakNieMa(ByVal pPath As String, ByVal pNazwa As String, ByVal pDomyslna As Object) As Object
        Using pKlucz As RegistryKey = Klucz(pPath)
            ' Appending "" stores every value as a string and turns Nothing into "". A default of
            ' 0 is stored as "0" and reads back as text.
            If pKlucz.GetValue(pNazwa) Is Nothing Then pKlucz.SetValue(pNazwa, pDomyslna & "")
            Return pKlucz.GetValue(pNazwa)
        End Using
    End Function

    Public Sub Rejestr_Zapisz(ByVal pNazwa As String, ByVal pWartosc As Object, ByVal pPokazBlad As Boolean)
        Rejestr_ZapiszPath("", pNazwa, pWartosc, pPokazBlad)
    End Sub

    Public Sub Rejestr_ZapiszPath(ByVal pPath As String, ByVal pNazwa As String, ByVal pWartosc As Object, ByVal pPokazBlad As Boolean)
        Using pKlucz As RegistryKey = Klucz(pPath)
            ' Values are written the same way, as strings, with Nothing written as "".
            pKlucz.SetValue(pNazwa, pWartosc & "")
        End Using
    End Sub

End Module
