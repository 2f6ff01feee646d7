' Exposes a shared method that client script can call through the Ajax library, returning a fixed
' greeting, beside an enum of position-change operations.
Imports System.Web
Imports System.Web.Services
Imports Ajax

Public Class cAjaxAux
    Private Const Separator As String = "-"

    Public Enum EnumChangePositionOperation

        REFRESH = 0
        LGCHANGE = 10
        LGCHANGEFIX = 11
    End Enum

    ''' <summary>
    ''' The attribute grants the call read-only session access.
    ''' </summary>
    <Ajax.AjaxMethod(Ajax.HttpSessionStateRequirement.Read)>
    Public Shared Function HolaMundo() As String

        Dim resultado As String = "Hola mundo"

        Return resultado

    End Function

End Class
