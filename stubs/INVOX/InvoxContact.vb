' Stand-in for the INVOX telephony service client (_INVOX.InvoxContact): a contact handed to an
' automatic-dialling service. The request is recorded by InvoxRegistro instead of being sent.
Imports System.Collections.Generic

Namespace _INVOX

    Public Class InvoxContact

        Private ReadOnly pIdConfiguracion As String
        Private ReadOnly pContactPhone As String
        Private ReadOnly pServicioAutomarcacion As String
        Private ReadOnly pDatosExtra As String
        Private ReadOnly pContactId As String
        Private ReadOnly pPrioridad As Integer
        Private ReadOnly pFechaInicio As Date
        Private ReadOnly pFechaExpiracion As Date
        Private ReadOnly pFechaMaxima As Date
        Private ReadOnly pUsuario As String
        Private ReadOnly pCallmask As String

        ''' <summary>
        ''' aCom is the program's common area (_Apunte.cComunArea); the stand-in does not use it.
        ''' Dates not given are DateTime.MinValue.
        ''' </summary>
        Public Sub New(ByVal aCom As Object, ByVal aIdConfiguracion As String, ByVal aContactPhone As String, ByVal aServicioAutomarcacion As String,
                       ByVal aDatosExtra As String, ByVal aContactId As String, ByVal aPrioridad As Integer,
                       ByVal aFechaInicio As Date, ByVal aFechaExpiracion As Date, ByVal aFechaMaxima As Date,
                       ByVal aUsuario As String, ByVal aCallmask As String)
            pIdConfiguracion = aIdConfiguracion
            pContactPhone = aContactPhone
            pServicioAutomarcacion = aServicioAutomarcacion
            pDatosExtra = aDatosExtra
            pContactId = aContactId
            pPrioridad = aPrioridad
            pFechaInicio = aFechaInicio
            pFechaExpiracion = aFechaExpiracion
            pFechaMaxima = aFechaMaxima
            pUsuario = aUsuario
            pCallmask = aCallmask
        End Sub

        ''' <summary>
        ''' Asks INVOX to queue the contact for dialling; True once the request is recorded.
        ''' </summary>
        Public Function Contact_Enviar() As Boolean
            Dim campos As New Dictionary(Of String, Object)
            campos.Add("IdConfiguracion", pIdConfiguracion)
            campos.Add("Usuario", pUsuario)
            campos.Add("Callmask", pCallmask)
            campos.Add("ContactPhone", pContactPhone)
            campos.Add("ServicioAutomarcacion", pServicioAutomarcacion)
            campos.Add("DatosExtra", pDatosExtra)
            campos.Add("ContactId", pContactId)
            campos.Add("Prioridad", pPrioridad)
            campos.Add("FechaInicio", InvoxRegistro.Fecha(pFechaInicio))
            campos.Add("FechaExpiracion", InvoxRegistro.Fecha(pFechaExpiracion))
            campos.Add("FechaMaxima", InvoxRegistro.Fecha(pFechaMaxima))
            InvoxRegistro.Anotar("CONTACT", campos)
            Return True
        End Function

    End Class

End Namespace
