Public Module JK_Struktury
    ''' <summary>
    ''' An item of a combo box or check list: shown by its Name, carrying its Value.
    ''' </summary>
    Public Class ListItem
        Public Property Name As String = ""
        Public Property Value As String = ""
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Module

Public Enum _Tlo
    Zolte
    Pomaranczowe
End Enum

Public Enum _Ikona
    Error1
    Ostrzezenie
End Enum

Public Enum _Button_Ikona
    Brak
    OK
End Enum
