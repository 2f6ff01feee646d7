' Stand-in for the INVOX telephony service client (_INVOX.InvoxSMS): an SMS to send at a given
' date. The request is recorded by InvoxRegistro instead of being sent.
Imports System.Collections.Generic

Namespace _INVOX

    Public Class InvoxSMS

        Private ReadOnly pIdConfiguracion As String
        Private ReadOnly pSmsPhone As String
        Private ReadOnly pSmsFrom As String
        Private ReadOnly pSmsMessage As String
        Private ReadOnly pSmsFecha As Date
        Private ReadOnly pUsuario As String
        Private ReadOnly pSmsId As String

        ''' <summary>
        ''' aCom is the program's common area (_Apunte.cComunArea); the stand-in does not use it.
        ''' </summary>
        Public Sub New(ByVal aCom As Object, ByVal aIdConfiguracion As String, ByVal aSmsPhone As String, ByVal aSmsFrom As String,
                       ByVal aSmsMessage As String, ByVal aSmsFecha As Date, ByVal aUsuario As String, ByVal aSmsId As String)
            pIdConfiguracion = aIdConfiguracion
            pSmsPhone = aSmsPhone
            pSmsFrom = aSmsFrom
            pSmsMessage = aSmsMessage
            pSmsFecha = aSmsFecha
            pUsuario = aUsuario
            pSmsId = aSmsId
        End Sub

        ''' <summary>
        ''' Asks INVOX to send the SMS; True once the request is recorded.
        ''' </summary>
        Public Function SMS_Enviar() As Boolean
            Dim campos As New Dictionary(Of String, Object)
            campos.Add("IdConfiguracion", pIdConfiguracion)
            campos.Add("Usuario", pUsuario)
            campos.Add("SmsId", pSmsId)
            campos.Add("SmsPhone", pSmsPhone)
            campos.Add("SmsFrom", pSmsFrom)
            campos.Add("SmsFecha", InvoxRegistro.Fecha(pSmsFecha))
            campos.Add("SmsMessage", pSmsMessage)
            InvoxRegistro.Anotar("SMS", campos)
            Return True
        End Function

    End Class

End Namespace
