' Factory and base for access loggers. GetApropiateRegistrador picks a subclass from a key; the
' base RegistrarAcceso records nothing and returns False.
Imports _Comunes
Imports _Apunte

Public Class cRegistradorDeAccesos
    Inherits cClaseBaseConCCom

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    Public Shared Function GetApropiateRegistrador(ByVal CLAVE As String, ByVal aCom As cComunArea) As cRegistradorDeAccesos
        If (CLAVE Is Nothing) Then
            Return Nothing
        Else
            ' Trimming and upper-casing make the match ignore case and spaces. A Nothing or
            ' unrecognised key returns Nothing, which callers must check.
            CLAVE = CLAVE.ToUpper.Trim

            Select Case CLAVE
                Case "BBVATLE" : Return New cRegistradorDeAccesos_BBVATLE(aCom)
                Case Else : Return Nothing
            End Select
        End If


    End Function

    Public Overridable Function RegistrarAcceso(ByRef Mensaje As String, ByVal aP As System.Web.UI.Page, ByVal aUser As String, ByVal nombre As String) As Boolean
        Dim value As Boolean = False


        Return value
    End Function

End Class
