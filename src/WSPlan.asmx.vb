' Exposes an ASMX web service for logging in, logging out and requesting information, answering in
' SOAP or as JSON written straight to the response. Each request builds the shared common-area
' object MiCom through Inicializar_MiCom, uses it, and then calls Finalizar_MiCom to close its
' database. When sessions are requested, MiCom is stored in the session under "VariablesGlobales",
' and WSPlan_End reads it back from there to disable tokens. Login handles authentication and
' token creation for both login entry points; MiCom must be initialised before any other call uses
' it.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports system.Configuration
Imports _Comunes.cUtilCadena
Imports _Comunes.cHTML5Parser
Imports System.Web.Script.Services
Imports _Comunes.cUtilHTTP

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.ComponentModel.ToolboxItem(False)> _
<ScriptService()> _
Public Class WSPlan
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Per-request common area. It stays Nothing until Inicializar_MiCom, PrepararWebService or
    ''' ValidarToken sets it, and Finalizar_MiCom tolerates that.
    ''' </summary>
    Protected MiCom As _Apunte.cComunArea = Nothing

    ''' <summary>
    ''' Returns False with MensajeError filled if the common area cannot be built. On success it
    ''' reopens the common area, sets the language and, when asked, attaches it to the session.
    ''' </summary>
    Protected Function Inicializar_MiCom(ByRef MensajeError As String, app As String, Idioma As String, UsarSesion As Boolean) As Boolean

        MiCom = Nothing
        ' A null app argument is passed on as Nothing, so the application setting from
        ' configuration is not overridden.
        MiCom = cUtilMisc.Inicializar_ComunAreaYBD_(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath, ConfigurationManager.AppSettings, MensajeError,
                                                    SetAplication:=IIf(IsNull(app), Nothing, app))

        If MiCom Is Nothing Then
            ' Clears any session data left from an earlier request so that a failed initialisation
            ' leaves no stale common area behind.
            Session.Clear()
            Return False
        Else
            MiCom.Reabrir()
            MiCom.Traducir = Idioma
            ' And evaluates both sides. Session is Nothing when the calling web method does not
            ' enable sessions, which skips storing the common area.
            If UsarSesion And Session IsNot Nothing Then
                'Con este cambio correjimos el problema de que las sesiones generadas por el Api no son destruidas
                Session.Add("VariablesGlobales", MiCom)

                ' The value is assigned to Session.Timeout, which ASP.NET counts in minutes. It
                ' defaults to 3 and is replaced by the configured value only when
                ' CONFIG_SESSIONSTATE_TIMEOUTWS is enabled.
                Dim EnSegundos As Integer = 3
                If MiCom.Habilitado("CONFIG_SESSIONSTATE_TIMEOUTWS") Then EnSegundos = MiCom.Get_ConfigValue2LongValue("CONFIG_SESSIONSTATE_TIMEOUTWS", EnSegundos)
                Session.Timeout = EnSegundos

            End If
            Return True
        End If
    End Function

    Protected Sub Finalizar_MiCom()
        If MiCom Is Nothing Then Exit Sub
        If MiCom.BaseDatos Is Nothing Then Exit Sub
        MiCom.BaseDatos.Cerrar()
    End Sub


    ''' <summary>
    ''' Returns a token in strValue on success, or a code or message in MensajeError otherwise. The
    ''' result is returned early, with no token, if the common area cannot be created.
    ''' </summary>
    Protected Function Login(Usr As String, Password As String, UsarSesiones As Boolean, app As String, idioma As String, AdicionalInfo As String) As cResultadoString
        Dim MiResultado As New cResultadoString
        If Not Inicializar_MiCom(MiResultado.MensajeError, app, idioma, UsarSesiones) Then Return MiResultado

        Dim Autenticador As _UtilWS.cAutenticador
        Try

            ' The validation type chosen by the common area decides which authenticator class the
            ' factory returns.
            Dim TipoDeValidacion As String = MiCom.EstablecerTipoValWS()

            Autenticador = _UtilWS.cAutenticador.GetApropiateAutenticador(TipoDeValidacion, ConfigurationManager.AppSettings, MiResultado.MensajeError)
            ' With no authenticator the result is returned without a token.
            If Autenticador Is Nothing Then
            Else
                ' AndAlso means CompletarEntradaSiFalta runs only after authentication succeeds.
                ' Both calls get the context ValidationContext & ".SOAP." & AdicionalInfo, for
                ' example ending in ".SOAP.WSPlan_Login".
                If Autenticador.Autenticar_(Usr, Password, MiCom, Context.Request.ServerVariables, _UtilWS.cAutenticador.AccesComesFrom.UserWeb, String.Empty, _UtilWS.cAutenticador.ValidationContext & ".SOAP." & AdicionalInfo) AndAlso
                   Autenticador.CompletarEntradaSiFalta(MiCom, Usr, _UtilWS.cAutenticador.AccesComesFrom.UserWeb, String.Empty, _UtilWS.cAutenticador.ValidationContext & ".SOAP." & AdicionalInfo) Then
                    ' The two IIf values invert the session flag. With UsarSesiones True they are
                    ' False and 0; without sessions they are True and 1.
                    MiResultado.strValue = _Apunte.cToken.CrearToken(MiCom, MiCom.MiContratoId.ToString,
                                       _Apunte.cToken.TiposDeAutenticacion.Plan, False, IIf(UsarSesiones, False, True), IIf(UsarSesiones, 0, 1))
                Else
                    MiResultado.MensajeError = Autenticador.CodigoError
                End If
            End If
        Catch ex As Exception
            ' MiCom is not Nothing here, because initialisation already succeeded before the Try.
            MiCom.Log("WSPlan.Login Exception:" & ex.Message)
            Session.Clear()
            MiResultado.MensajeError = "WSPlan.Login Exception"
        End Try
        ' Stores the token, or Nothing on failure, on the common area. When sessions are used this
        ' is the object kept in the session, which WSPlan_End reads later.
        MiCom.MiToken = MiResultado.strValue

        Return MiResultado
    End Function

    <WebMethod(EnableSession:=True)>
    Public Sub WSPlan_End(ByVal aControlInfo As String)
        ' This local shadows the field; logout works only with the common area saved in the
        ' session by a session-enabled login.
        Dim MiCom As _Apunte.cComunArea = CType(Session("VariablesGlobales"), _Apunte.cComunArea)
        If MiCom IsNot Nothing Then

            Try

                ' The caller's token is disabled first. Exceptions are swallowed so that the
                ' session token step below still runs.
                If _Comunes.cUtilCadena.IsNotNull(aControlInfo) Then
                    Dim MiToken As New _Apunte.cToken(MiCom, aControlInfo)
                    MiToken.DeshabilitarToken()
                End If
            Catch ex As Exception

            End Try

            Try

                ' Skips the session token when it is the same token just disabled, so the same
                ' token is not disabled twice. And evaluates both operands.
                If Not aControlInfo = MiCom.MiToken And _Comunes.cUtilCadena.IsNotNull(MiCom.MiToken) Then
                    Dim MiToken As New _Apunte.cToken(MiCom, MiCom.MiToken)
                    MiToken.DeshabilitarToken()
                End If
            Catch ex As Exception

            End Try
            MiCom.MiToken = Nothing
        End If
        ' The session is abandoned even when no common area was stored in it.
        Session.Abandon()

    End Sub

    <WebMethod(EnableSession:=True)>
    Public Function WSPlan_Login(parametro1 As String, parametro2 As String, parametro3 As Integer, app As String, idioma As String) As cResultadoString
        ' A parametro3 value of 1 turns sessions on; any other value turns them off. The result is
        ' assigned to the function name so that Finalizar_MiCom still runs before the method
        ' returns.
        WSPlan_Login = Login(parametro1, parametro2, parametro3 = 1, app, idioma, "WSPlan_Login")
        Finalizar_MiCom()
    End Function

    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub WSPlan_JSON_Login(parametro1 As String, parametro2 As String, parametro3 As Integer, app As String, idioma As String)
        Dim MiRes As cResultadoString = Login(parametro1, parametro2, parametro3 = 1, app, idioma, "WSPlan_JSON_Login")
        ' Writes the JSON directly to the response, using the common area that Login left in the
        ' field.
        Context.Response.Write(MiRes.ToJson(MiCom, True, False))
        Finalizar_MiCom()
    End Sub


#Region "WSPLAN INFO Related METHODS"

    <WebMethod(EnableSession:=True)>
    Public Sub WSPlan_GetInfo(ByVal aControlInfo As String, parametro2 As String, parametro3 As Integer, app As String, idioma As String)

        Dim MiResultado As New cResultado
        Dim DatosBILLOBJ() As Byte = Nothing
        Try
            'Hay que validar quien está llamado al método
            If _Comunes.cUtilCadena.IsNull(aControlInfo) Then

                ' Without a token the service is prepared from the current request; with a token
                ' the common area comes from token validation.
                MiCom = cUtilWS.PrepararWebService(Me, MiResultado.MensajeError)

            Else

                MiCom = cUtilWS.ValidarToken(aControlInfo, "WSPlan_GetInfo", MiResultado.MensajeError, "")

            End If

            If MiCom Is Nothing Then
                Context.Response.Write("error de autenticación")
                'Devolver error de autentificación
                Exit Sub
            End If

        Catch ex As Exception

            ' Any exception writes a plain "error" body and then falls through to Finalizar_MiCom.
            Context.Response.Write("error")
        End Try
        Finalizar_MiCom()

    End Sub

#End Region

End Class
