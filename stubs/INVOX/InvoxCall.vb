' Stand-in for the INVOX telephony service client (_INVOX.InvoxCall): a call from an internal
' extension to an outside number. The request is recorded by InvoxRegistro instead of being sent.
Imports System.Collections.Generic

Namespace _INVOX

    Public Class InvoxCall

        Private ReadOnly pIdConfiguracion As String
        Private ReadOnly pPhoneInterno As String
        Private ReadOnly pPhoneExterno As String
        Private ReadOnly pUsuario As String
        Private ReadOnly pCallmask As String
        Private ReadOnly pDatosExtra As String

        ''' <summary>
        ''' aCom is the program's common area (_Apunte.cComunArea); the stand-in does not use it.
        ''' </summary>
        Public Sub New(ByVal aCom As Object, ByVal aIdConfiguracion As String, ByVal aPhoneInterno As String, ByVal aPhoneExterno As String,
                       ByVal aUsuario As String, ByVal aCallmask As String, ByVal aDatosExtra As String)
            pIdConfiguracion = aIdConfiguracion
            pPhoneInterno = aPhoneInterno
            pPhoneExterno = aPhoneExterno
            pUsuario = aUsuario
            pCallmask = aCallmask
            pDatosExtra = aDatosExtra
        End Sub

        ''' <summary>
        ''' Asks INVOX to place the call; True once the request is recorded.
        ''' </summary>
        Public Function CALL_Realizar() As Boolean
            Dim campos As New Dictionary(Of String, Object)
            campos.Add("IdConfiguracion", pIdConfiguracion)
            campos.Add("Usuario", pUsuario)
            campos.Add("Callmask", pCallmask)
            campos.Add("PhoneInterno", pPhoneInterno)
            campos.Add("PhoneExterno", pPhoneExterno)
            campos.Add("DatosExtra", pDatosExtra)
            InvoxRegistro.Anotar("CALL", campos)
            Return True
        End Function

    End Class

End Namespace
