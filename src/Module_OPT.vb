' Shares one CDNBase.Application, created on first use of the module, plus session and login
' holders left unset here.
Imports System.Reflection
Imports System.Net.Mail
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Module Module_OPT
#Region "Deklaracje zmiennych"
    Public JK_OPT_Application As New CDNBase.Application
    ''' <summary>
    ''' Typed Object, so calls on these holders bind late, at run time.
    ''' </summary>
    Public JK_OPT_Sesja As Object
    Public JK_OPT_Login As Object

    Public JK_OPT_Nieokreslony As Object = Nothing
#End Region

End Module
