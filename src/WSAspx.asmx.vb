' Exposes a web method, returned as JSON to script callers, that checks a user name and password
' against the application's authenticator. Each call builds its own start-up engine from the
' web.config app settings. It authenticates only if that engine reached the initialised state.
' Whatever the outcome, the engine's database object is released in the Finally block.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Configuration
Imports _Comunes
Imports _Apunte


<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WSAspx
    Inherits System.Web.Services.WebService


    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function Auth(ByVal aUsuario As String, ByVal aPassword As String) As cResultadoString
        Dim retorno As New cResultadoString()
        Dim motor As New cMotorDeArranque
        Try

            motor.ArrancarDesdeWebConfig(ConfigurationManager.AppSettings, retorno.MensajeError)

            ' Relies on the order of the engine state values: any state at or past
            ' _2_Inicializado (set once web.config is read) is accepted.
            If motor.Estado >= cMotorDeArranque.eEstadoMotorDeArranque._2_Inicializado Then

                If motor.Autenticador.Autenticar_(aUsuario, aPassword, motor.MiCom, HttpContext.Current.Request.ServerVariables(), "PLANWEB", String.Empty, "API.SOAP.Auth") Then
                    Return retorno
                Else
                    ' A rejected login is reported through strValue, not MensajeError, and holds
                    ' the authenticator's own message.
                    retorno.strValue = motor.Autenticador.MensajeError
                End If
            End If

            Return retorno

        Catch ex As Exception
            retorno.MensajeError = ex.Message
            Return Nothing
        Finally
            ' Runs on every exit path, including after an exception, so BaseDatos.Cerrar is called
            ' even when authentication throws.
            If motor.MiCom IsNot Nothing Then motor.MiCom.BaseDatos.Cerrar()
        End Try

    End Function


End Class
