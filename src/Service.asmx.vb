' Exposes JSON web endpoints that each create a _WebservicesIntegradoPlan.MyClass, call one of its
' methods and write the returned string straight into the HTTP response. The unsuffixed and "13"
' endpoints identify the caller by the token argument and take a connection string from
' Get_CadCon. Most "14" endpoints first read Session("tokenWebservice"). When it holds a value
' other than "-1", they call the matching ...Sesion method, usually passing the contract id and
' connection string of the _Apunte.cComunArea kept in Session("VariablesGlobales"); otherwise they
' fall back to the token call. The login endpoints write those session keys, and pLogin14 is the
' only one that also builds and stores the cComunArea. Login14, Login15 or the automatic login in
' ObtenerDatos must therefore run in the same ASP.NET session before any session path is taken.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel


Imports System.Web.Script.Services
Imports System.Xml

Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilSistema
Imports _Comunes.Extensiones
Imports _Apunte.Utilidades.Formatos
Imports _UtilMiravia.cUtilMiravia

''' <summary>
''' ScriptService lets script clients post JSON to these methods. Every method is a Sub that writes
''' its own output with Context.Response.Write, so the client receives exactly the string MyClass
''' returned, not a serialized return value. EnableSession on the methods ties them to the caller's
''' ASP.NET session cookie.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<System.Web.Script.Services.ScriptService()> _
Public Class Service
    Inherits System.Web.Services.WebService

    'Clase encargada de guardar la conexión a la Bd para el proyecto Servicios para el Integrado con el Contrato "PLAN"
    Private Function Get_CadCon(ByRef Mensaje As String) As String
        Dim cadCon As String = ""

        ' Passes the caller's Mensaje through by reference, so any message
        ' ConexionInicialALaBaseDeDatos sets reaches the caller; the three middle optional
        ' arguments keep their defaults and the result is trimmed.
        cadCon = cUtilMiravia.ConexionInicialALaBaseDeDatos(System.Configuration.ConfigurationManager.AppSettings, , , , Mensaje).Trim()
        Return cadCon
    End Function

    Private Function Get_CadCon() As String
        Dim cadCon As String = ""

        Dim mensaje As String = ""
        ' Overload used by the token-based calls: it fills the middle arguments explicitly with
        ' "", "" and False, and drops the message the helper writes into the local mensaje, so
        ' callers only see the trimmed connection string.
        cadCon = cUtilMiravia.ConexionInicialALaBaseDeDatos(System.Configuration.ConfigurationManager.AppSettings, "", "", False, mensaje).Trim()
        Return cadCon
    End Function

    Private Function Get_CadCon(ByRef Mensaje As String, ByVal App As String) As String
        Dim cadCon As String = ""
        ' Overload used by pLogin14 so that a login can pass an application name to the connection
        ' helper. App becomes "" when cUtilCadena.IsNull reports it null, the third argument is
        ' Nothing and the fourth keeps its default. Unlike the other two overloads, the result is
        ' returned without Trim.
        cadCon = cUtilMiravia.ConexionInicialALaBaseDeDatos(System.Configuration.ConfigurationManager.AppSettings, _
                                                           IIf(cUtilCadena.IsNull(App), "", App), Nothing, , Mensaje)
        Return cadCon
    End Function

    ''' <summary>
    ''' Login without device data: MyClass.Login gets empty strings for the three device fields. The
    ''' returned token is stored in the session, but this method never sets
    ''' Session("VariablesGlobales").
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Login(ByVal parametro1 As String, ByVal parametro2 As String, ByVal parametro3 As Integer)
        'Accedo a las funciones 
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        'llamo a la funcion de Login
        Dim json As String = _clase.Login(parametro1, parametro2, parametro3, "", "", "", Me.Get_CadCon())
        'Devolvemos el resultado (json)
        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        ' The login JSON must look like {"Table":[{"resultado":...}]}; the first row's resultado
        ' becomes Session("tokenWebservice"), which the "14" endpoints later compare with "-1". A
        ' response without that shape makes this indexing throw before anything is written to the
        ' client.
        Dim obj As Object = serializer.DeserializeObject(json)
        'Guardamos la variable de sesión para el chat
        Session("tokenWebservice") = obj("Table")(0)("resultado")

        ' The raw JSON string is echoed unchanged; the deserialized object is only used to extract
        ' the token.
        Context.Response.Write(json)
    End Sub

    ''' <summary>
    ''' Same flow as Login, except that the device token, udid and device name reach MyClass.Login
    ''' instead of empty strings.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Login13(ByVal parametro1 As String, ByVal parametro2 As String, ByVal parametro3 As Integer, ByVal deviceToken As String, ByVal udid As String, ByVal nombreDispositivo As String)
        'Accedo a las funciones 
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        'llamo a la funcion de Login
        Dim json As String = _clase.Login(parametro1, parametro2, parametro3, deviceToken, udid, nombreDispositivo, Me.Get_CadCon())
        'Devolvemos el resultado (json)
        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim obj As Object = serializer.DeserializeObject(json)
        'Guardamos la variable de sesión para el chat
        Session("tokenWebservice") = obj("Table")(0)("resultado")

        Context.Response.Write(json)
    End Sub

    'IOS
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Login14(ByVal parametro1 As String, ByVal parametro2 As String, ByVal parametro3 As Integer, ByVal deviceToken As String, ByVal udid As String, ByVal nombreDispositivo As String)
        ' Login14 passes no App or idioma, so pLogin14 runs with both set to Nothing and
        ' xComunArea.Traducir ends up Nothing.
        pLogin14(parametro1, parametro2, parametro3, deviceToken, udid, nombreDispositivo)
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Login15(ByVal parametro1 As String, ByVal parametro2 As String, ByVal parametro3 As Integer, ByVal deviceToken As String, ByVal udid As String, ByVal nombreDispositivo As String, ByVal app As String, ByVal idioma As String)
        ' Login15 adds the application name, which goes to both Get_CadCon and
        ' Inicializar_ComunAreaYBD_, and the language assigned to xComunArea.Traducir.
        pLogin14(parametro1, parametro2, parametro3, deviceToken, udid, nombreDispositivo, app, idioma)
    End Sub

    ''' <summary>
    ''' Logs in in two steps: first through MyClass.Login for the JSON and token, then by building a
    ''' cComunArea and validating the user against it. Each Return below clears the whole session
    ''' first and writes nothing, so the client gets an empty response and later "14" calls take the
    ''' token branch. The cComunArea is stored in Session("VariablesGlobales") only when validation
    ''' succeeds.
    ''' </summary>
    Protected Sub pLogin14(ByVal parametro1 As String, ByVal parametro2 As String, ByVal parametro3 As Integer, ByVal deviceToken As String, ByVal udid As String, ByVal nombreDispositivo As String, Optional ByVal App As String = Nothing, Optional ByVal idioma As String = Nothing)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        Dim sError As String = String.Empty
        Dim xComunArea As _Apunte.cComunArea = Nothing
        ' The MyClass login runs before any session work and its JSON is held in json. It is
        ' written only at the end, after the validation below has finished without returning. App
        ' is passed as Nothing when IsNull reports it null.
        Dim json As String = _clase.Login(parametro1, parametro2, parametro3, deviceToken, udid, nombreDispositivo, Me.Get_CadCon(sError, IIf(cUtilCadena.IsNull(App), Nothing, App)))

        'Creación de la sesión
        Try
            xComunArea = Nothing
            ' Builds the shared area and its database access from the site's physical path, the
            ' appSettings and the application name; the helper can report problems through sError.
            ' A Nothing result counts as a failed session setup.
            xComunArea = cUtilMisc.Inicializar_ComunAreaYBD_(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath, System.Configuration.ConfigurationManager.AppSettings, sError, IIf(cUtilCadena.IsNull(App), Nothing, App), , , False)

            'Se comprueba que la sesión se haya creado correctamente
            If xComunArea Is Nothing Then
                ' Clear removes the tokenWebservice and VariablesGlobales left by any earlier
                ' login in this session, so the "14" endpoints no longer see an earlier user.
                Me.Session.Clear()
                Return
            End If

            ' Reabrir runs before anything below reads xComunArea.BaseDatos.
            xComunArea.Reabrir()
            ' When called from Login14, idioma is Nothing, so Traducir is set to Nothing.
            xComunArea.Traducir = idioma

            'Realización del login
            Dim sMensaje As String = String.Empty
            Dim sLogin As String = parametro1
            Dim sPass As String = String.Empty

            'Creación de objUsuario y carga por "UserAlias" o "Contrato" dependiendo del Web.config
            Dim oUser As New _Apunte.cUsuario(xComunArea.BaseDatos)
            ' The ASPX_DEFAULT_PLAN_ALIAS flag decides whether parametro1 is looked up as a user
            ' alias or as a DNI. Otherwise the two branches differ only in the fourth argument
            ' passed to ValidarLogin_XDNI and in its sixth argument (False here, True in the DNI
            ' branch).
            If xComunArea.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") = True Then
                If oUser.LoadXAlias(sLogin) = True Then
                    'Login estándar
                    'Els servicis web no s'han preparat amb require password True, per aquest motiu no s´ha d´activar mai.
                    Dim oLogin As New _Apunte.cLogin(xComunArea, System.Web.HttpContext.Current.Request)
                    ' Ultimo_Login receives the text the client typed, not the resolved DNI.
                    oLogin.Ultimo_Login = sLogin
                    ' Validation runs against the DNI read from the loaded user, so an alias login
                    ' is checked as that user's DNI with parametro2 as the password. The fourth
                    ' argument tags the attempt with the alias; alias abc gives "login14:abc".
                    If oLogin.ValidarLogin_XDNI(oUser.DNI, parametro2, "PLANWEB", "login14:" & oUser.UserAlias, "¬DefWSControl", False, False, sPass, "ASPX_DEFAULT") = True Then
                        'Login realizado
                        'Si existe la bbdd, la sesión y los datos generales iniciales se han obtenido correctamente
                        'Se guarda la información de sesión
                        Me.Session.Add("VariablesGlobales", xComunArea)

                        ' General data are loaded by the user's DNI, then configuration and
                        ' visibilities from appSettings. The session-based MyClass calls later use
                        ' this object's MiContratoId and BaseDatos.
                        xComunArea.BuscarDatosGenerales_ConPersonalId_(oUser.DNI)                              'Datos Generales

                        'Obtenemos la configuración del usuario:
                        xComunArea.CargarConfiguracionYVisibilidades(System.Configuration.ConfigurationManager.AppSettings)
                    Else
                        xComunArea.Log("Error al Validar Login", "Error")
                        sError = sError & xComunArea.GetWord("¬No se ha podido identificar al usuario entrante") & " " & sLogin
                        ' Clearing here also drops any earlier login in the session, and returning
                        ' skips the JSON write, so a rejected password produces an empty response.
                        Me.Session.Clear()
                        Return
                    End If
                End If
            Else
                ' In DNI mode, parametro1 itself must be the user's DNI for LoadXDNI to find the
                ' user.
                If oUser.LoadXDNI(sLogin) Then
                    'Login estándar
                    Dim oLogin As New _Apunte.cLogin(xComunArea, System.Web.HttpContext.Current.Request)
                    oLogin.Ultimo_Login = sLogin

                    ' Same validation as in the alias branch, but with the user's DNI in the
                    ' fourth argument and True as the sixth argument.
                    If oLogin.ValidarLogin_XDNI(oUser.DNI, parametro2, "PLANWEB", "login14:" & oUser.DNI, "¬DefWSControl", True, False, sPass, "ASPX_DEFAULT") Then
                        'Login realizado
                        'Si existe la bbdd, la sesión y los datos generales iniciales se han obtenido correctamente
                        'Se guarda la información de sesión
                        Me.Session.Add("VariablesGlobales", xComunArea)

                        xComunArea.BuscarDatosGenerales_ConPersonalId_(oUser.DNI)                              'Datos Generales

                        'Obtenemos la configuración del usuario:
                        xComunArea.CargarConfiguracionYVisibilidades(System.Configuration.ConfigurationManager.AppSettings)
                    Else
                        xComunArea.Log("Error al Validar Login", "Error")
                        sError = sError & xComunArea.GetWord("¬No se ha podido identificar al usuario entrante") & " " & sLogin
                        ' Same failure handling as in the alias branch: log, clear the session and
                        ' return with nothing written.
                        Me.Session.Clear()
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            ' xComunArea is still Nothing when the initialisation itself threw, so logging is
            ' attempted only once the object exists.
            If xComunArea IsNot Nothing Then
                xComunArea.Log("Error al crear la sesión", "Error")
            End If
            Me.Session.Clear()
            Return
        End Try

        Try
            'Devolvemos el resultado (json) almacenando en el servidor
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' Reached only when no Return fired above. The token is stored and the JSON echoed as
            ' in Login. Any exception here is swallowed, which leaves an empty response even
            ' though VariablesGlobales may already be in the session.
            Dim obj As Object = serializer.DeserializeObject(json)
            Session("tokenWebservice") = obj("Table")(0)("resultado")
            Context.Response.Write(json)
        Catch ex As Exception

        End Try
    End Sub

    'Llamada y recogida de datos para la SecciónResumen
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Resumen(ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The unsuffixed version always asks for idDinamico -1; Resumen13 passes the caller's
        ' value instead.
        Context.Response.Write(_clase.GiveResumen(token, -1, Me.Get_CadCon()))
    End Sub

    'Llamada y recogida de datos para la SecciónResumen
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Resumen13(ByVal token As String, ByVal idDinamico As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Same token-based call as Resumen, but with the client's idDinamico.
        Context.Response.Write(_clase.GiveResumen(token, idDinamico, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Resumen14(ByVal token As String, ByVal idDinamico As Integer)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        ' Session returns Object, which is assigned to the typed variable without an explicit
        ' cast; a missing key leaves xComunArea as Nothing.
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        ' The "-1" initializer is always overwritten: token_sesion becomes whatever a login
        ' stored, converted to String, or Nothing if no login ran or the session was cleared.
        token_sesion = Session("tokenWebservice")

        'Obtención del token
        Dim _clase As New _WebservicesIntegradoPlan.MyClass
        'En el caso en que se haya realizado el login con el servicio 14, supondremos que se está accediendo a la aplicación Web de Plan, por lo que se llama a GiveResumenSesion.
        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id of the logged-in cComunArea replaces the token, and
            ' the area's own connection string replaces Get_CadCon. The test above uses And, which
            ' evaluates both sides. For Nothing, Nothing <> "-1" is True because VB treats Nothing
            ' as "", but IsNot Nothing is False, so this line is skipped. A stored "-1" skips it
            ' as well.
            Context.Response.Write(_clase.GiveResumenSesion(xComunArea.MiContratoId, idDinamico, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            ' Token branch, identical to Resumen13; taken when the session holds no login token.
            Context.Response.Write(_clase.GiveResumen(token, idDinamico, Me.Get_CadCon()))
        End If
    End Sub

    'Llamada y recogida de datos para el pintado de las ListasPrincipales
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Lista(ByVal token As String, ByVal idLista As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Writes MyClass.GiveLista for the token and list id; Lista14 below adds the session path.
        Context.Response.Write(_clase.GiveLista(token, idLista, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Lista14(ByVal token As String, ByVal idLista As Integer)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        'Obtención del token
        Dim _clase As New _WebservicesIntegradoPlan.MyClass
        'En el caso en que se haya realizado el login con el servicio 14, supondremos que se está accediendo a la aplicación Web de Plan, por lo que se llama a GiveListaSesion.
        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Same session test as in Resumen14; GiveListaSesion gets the contract id in place of
            ' the token and the list id unchanged.
            Context.Response.Write(_clase.GiveListaSesion(xComunArea.MiContratoId, idLista, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveLista(token, idLista, Me.Get_CadCon()))
        End If
    End Sub

    'Llamada y recogida de datos para el pintado de Detalles
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Detalle(ByVal token As String, ByVal idElem As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Detalle and Detalle13 make the identical call. idElem travels as a string, unlike the
        ' integer ids of Lista and Accion.
        Context.Response.Write(_clase.GiveDetalle(token, idElem, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Detalle13(ByVal token As String, ByVal idElem As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        Context.Response.Write(_clase.GiveDetalle(token, idElem, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Detalle14(ByVal token As String, ByVal idElem As String)
        Dim xComunArea As _Apunte.cComunArea = Nothing

        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        'En el caso en que se haya realizado el login con el servicio 14, supondremos que se está accediendo a la aplicación Web de Plan, por lo que se llama a GiveDetalleSesion.
        Dim _clase As New _WebservicesIntegradoPlan.MyClass
        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id and the session's connection string replace the
            ' token and Get_CadCon; idElem stays a string.
            Context.Response.Write(_clase.GiveDetalleSesion(xComunArea.MiContratoId, idElem, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveDetalle(token, idElem, Me.Get_CadCon()))
        End If
    End Sub

    'Ejecución de una acción
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Accion(ByVal token As String, ByVal idElemento As Integer, ByVal Accion As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Accion forwards the element id and the action number to EjecAccion in that order,
        ' together with the token.
        Context.Response.Write(_clase.EjecAccion(token, idElemento, Accion, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Accion14(ByVal token As String, ByVal idElemento As Integer, ByVal Accion As Integer)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        'Obtención del token

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' The session variant keeps idElemento and Accion in the same positions and swaps only
            ' the token for the contract id and the connection source.
            Context.Response.Write(_clase.EjecAccionSesion(xComunArea.MiContratoId, idElemento, Accion, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.EjecAccion(token, idElemento, Accion, Me.Get_CadCon()))
        End If
    End Sub

    'Ejecución de un "init"
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Init(ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Init sends only the token and the connection string.
        Context.Response.Write(_clase.GiveInit(token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Init14(ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing

        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Init14 sends only the contract id and the connection string, because there is no
            ' other argument to forward.
            Context.Response.Write(_clase.GiveInitSesion(xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveInit(token, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de agenda primaria o secundaria
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Agenda(ByVal token As String, ByVal FechIni As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' FechIni is an Integer passed untouched; no date conversion happens here.
        Context.Response.Write(_clase.GiveAgenda(token, FechIni, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Agenda14(ByVal token As String, ByVal FechIni As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Same session test as in the other "14" endpoints; FechIni is forwarded unchanged to
            ' GiveAgendaSesion.
            Context.Response.Write(_clase.GiveAgendaSesion(xComunArea.MiContratoId, FechIni, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveAgenda(token, FechIni, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de la lista de la agenda
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub AgendaLista(ByVal token As String, ByVal Fecha As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Fecha is forwarded as received to GiveListaAgenda, together with the token.
        Context.Response.Write(_clase.GiveListaAgenda(token, Fecha, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub AgendaLista14(ByVal token As String, ByVal Fecha As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' GiveListaAgendaSesion receives the contract id in place of the token and Fecha
            ' unchanged.
            Context.Response.Write(_clase.GiveListaAgendaSesion(xComunArea.MiContratoId, Fecha, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveListaAgenda(token, Fecha, Me.Get_CadCon()))
        End If
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub crearAgenda(ByVal token As String, ByVal fecha As Integer, ByVal hora As Integer, ByVal duracionEstimada As String, ByVal proyecto As Integer, ByVal asunto As String, ByVal lugar As String, ByVal descripcion As String, ByVal tipo As Integer, ByVal origen As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' GivecrearAgenda expects the token fifth, after fecha, hora, duracionEstimada and
        ' proyecto, not first as in this method's signature; duracionEstimada is passed as a
        ' string.
        Context.Response.Write(_clase.GivecrearAgenda(fecha, hora, duracionEstimada, proyecto, token, asunto, lugar, descripcion, tipo, origen, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub crearAgenda14(ByVal token As String, ByVal fecha As Integer, ByVal hora As Integer, ByVal duracionEstimada As String, ByVal proyecto As Integer, ByVal asunto As String, ByVal lugar As String, ByVal descripcion As String, ByVal tipo As Integer, ByVal origen As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' In the session call, the contract id takes the token's fifth position; every other
            ' argument keeps its order.
            Context.Response.Write(_clase.GivecrearAgendaSesion(fecha, hora, duracionEstimada, proyecto, xComunArea.MiContratoId, asunto, lugar, descripcion, tipo, origen, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GivecrearAgenda(fecha, hora, duracionEstimada, proyecto, token, asunto, lugar, descripcion, tipo, origen, Me.Get_CadCon()))
        End If
    End Sub

    'Envío de una respuesta
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Respuesta(ByVal token As String, ByVal agenda As String, ByVal fecha As String, ByVal texto As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The agenda id and the date both arrive as strings and reach MyClass.Respuesta without
        ' parsing.
        Context.Response.Write(_clase.Respuesta(token, agenda, fecha, texto, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Respuesta14(ByVal token As String, ByVal agenda As String, ByVal fecha As String, ByVal texto As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' RespuestaSesion gets the contract id first, then the same agenda, fecha and texto as
            ' the token variant.
            Context.Response.Write(_clase.RespuestaSesion(xComunArea.MiContratoId, agenda, fecha, texto, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.Respuesta(token, agenda, fecha, texto, Me.Get_CadCon()))
        End If
    End Sub

    '18/01/2011
    'Inserción de vacaciones para el caso de los foráneos
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub InsertaVacacionesForaneos(ByVal token As String, ByVal telefono As String, ByVal fechaInicio As String, ByVal fechaFin As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' MyClass.InsertaVacacionesForaneos takes telefono and the two dates first and the token
        ' fourth; the dates arrive as strings and are not parsed here.
        Context.Response.Write(_clase.InsertaVacacionesForaneos(telefono, fechaInicio, fechaFin, token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub InsertaVacacionesForaneos14(ByVal token As String, ByVal telefono As String, ByVal fechaInicio As String, ByVal fechaFin As String)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()

        ' Unlike the other "14" endpoints, the choice here depends on whether the caller sent a
        ' token, not on Session("tokenWebservice"): a token that IsNull reports null selects the
        ' session path.
        If IsNull(token) Then
            xComunArea = Me.Session("VariablesGlobales")

            ' Without a logged-in cComunArea, or with one that has no employee object, the method
            ' returns with an empty response.
            If xComunArea Is Nothing Then Return
            If xComunArea.MiEmpleadoObject Is Nothing Then Return

            ' The session path still takes its connection from Get_CadCon rather than from
            ' xComunArea.BaseDatos.
            Context.Response.Write(_clase.InsertaVacacionesForaneosSesion(telefono, fechaInicio, fechaFin, xComunArea.MiContratoId, Me.Get_CadCon()))
        Else
            Context.Response.Write(_clase.InsertaVacacionesForaneos(telefono, fechaInicio, fechaFin, token, Me.Get_CadCon()))
        End If
    End Sub

    '18/01/2011
    'eliminar de vacaciones para el caso de los foráneos
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub EliminaVacacionesForaneos(ByVal token As String, ByVal telefono As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The telefono comes before the token in the MyClass call.
        Context.Response.Write(_clase.EliminarVacacionesForaneos(telefono, token, Me.Get_CadCon))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub EliminaVacacionesForaneos14(ByVal token As String, ByVal telefono As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing

        xComunArea = Me.Session("VariablesGlobales")
        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id replaces the token in second position and the
            ' session's connection string replaces Get_CadCon.
            Context.Response.Write(_clase.EliminarVacacionesForaneosSesion(telefono, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.EliminarVacacionesForaneos(telefono, token, Me.Get_CadCon()))
        End If
    End Sub
    '18/01/2011
    'consultar de vacaciones para el caso de los foráneos
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ConsultarVacacionesForaneos(ByVal token As String, ByVal telefono As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Same argument order as the delete call: telefono, token, connection.
        Context.Response.Write(_clase.ConsultarVacacionesForaneos(telefono, token, Me.Get_CadCon))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ConsultarVacacionesForaneos14(ByVal token As String, ByVal telefono As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing

        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch mirroring EliminaVacacionesForaneos14, with the contract id and the
            ' session connection string.
            Context.Response.Write(_clase.ConsultarVacacionesForaneosSesion(telefono, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.ConsultarVacacionesForaneos(telefono, token, Me.Get_CadCon))
        End If
    End Sub

    'Invalidar una sesión
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Logout(ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Logout passes the token and the connection string to GiveLogout.
        Context.Response.Write(_clase.GiveLogout(token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Logout14(ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing

        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' GiveLogoutSesion is given the contract id; this handler itself leaves
            ' Session("tokenWebservice") and VariablesGlobales in place.
            Context.Response.Write(_clase.GiveLogoutSesion(xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveLogout(token, Me.Get_CadCon()))
        End If
    End Sub

    'Comprobación de si el usuario tiene permiso para ejecutar una acción
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub consultarAccion(ByVal token As String, ByVal idElem As Integer, ByVal Accion As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Element id and action number go to GiveConsultarAccion in the same order as for Accion.
        Context.Response.Write(_clase.GiveConsultarAccion(token, idElem, Accion, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub consultarAccion14(ByVal token As String, ByVal idElem As Integer, ByVal Accion As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id replaces the token, and idElem and Accion keep their
            ' positions.
            Context.Response.Write(_clase.GiveConsultarAccionSesion(xComunArea.MiContratoId, idElem, Accion, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveConsultarAccion(token, idElem, Accion, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de la lista de contestaciones de una agenda
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub RespuestaAgendas(ByVal agenda As Integer, ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' RespuestaAgendas takes the agenda id before the token, and MyClass receives them in that
        ' same order.
        Context.Response.Write(_clase.GiveRespuestasAgenda(agenda, token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub RespuestaAgendas14(ByVal agenda As Integer, ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' This session call also receives the whole cComunArea as its first argument,
            ' alongside its contract id and connection string.
            Context.Response.Write(_clase.GiveRespuestasAgendaSesion(xComunArea, agenda, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveRespuestasAgenda(agenda, token, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de la lista las fases
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Fases(ByVal agenda As Integer, ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Fases also takes the agenda id before the token.
        Context.Response.Write(_clase.GiveFases(agenda, token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Fases14(ByVal agenda As Integer, ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' GiveFasesSesion gets no contract id, only the agenda and the session's connection
            ' string; the session login decides here only which connection is used.
            Context.Response.Write(_clase.GiveFasesSesion(agenda, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveFases(agenda, token, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de la lista de contactos de Plan
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ContactosPlan(ByVal token As String, ByVal contactos As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The contactos string is forwarded as received.
        Context.Response.Write(_clase.GiveContactosPlan(token, contactos, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ContactosPlan14(ByVal token As String, ByVal contactos As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id replaces the token, and contactos is passed
            ' unchanged.
            Context.Response.Write(_clase.GiveContactosPlanSesion(xComunArea.MiContratoId, contactos, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveContactosPlan(token, contactos, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de un botón
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Boton(ByVal token As String, ByVal idelemento As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The element id is forwarded with the token to GiveBoton.
        Context.Response.Write(_clase.GiveBoton(token, idelemento, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Boton14(ByVal token As String, ByVal idelemento As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Boton14's session call uses Get_CadCon for the connection instead of
            ' xComunArea.BaseDatos, while still taking the contract id from the session.
            Context.Response.Write(_clase.GiveBotonSesion(xComunArea.MiContratoId, idelemento, Me.Get_CadCon()))
        Else
            Context.Response.Write(_clase.GiveBoton(token, idelemento, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de una visibilidad
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Visibilidad(ByVal token As String, ByVal idelemento As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The element id is forwarded with the token to GiveVisibilidad.
        Context.Response.Write(_clase.GiveVisibilidad(token, idelemento, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Visibilidad14(ByVal token As String, ByVal idelemento As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id and the session's connection string replace the
            ' token and Get_CadCon.
            Context.Response.Write(_clase.GiveVisibilidadSesion(xComunArea.MiContratoId, idelemento, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveVisibilidad(token, idelemento, Me.Get_CadCon()))
        End If
    End Sub

    'Obtención de la lista tabla de participantes de la agenda
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Participantes(ByVal token As String, ByVal idElemento As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The element id is forwarded with the token to GiveParticipantes.
        Context.Response.Write(_clase.GiveParticipantes(token, idElemento, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Participantes14(ByVal token As String, ByVal idElemento As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Like RespuestaAgendas14, the whole cComunArea is passed in addition to its contract
            ' id and connection string.
            Context.Response.Write(_clase.GiveParticipantesSesion(xComunArea, xComunArea.MiContratoId, idElemento, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveParticipantes(token, idElemento, Me.Get_CadCon()))
        End If

    End Sub

    'Obtención de la lista de pestañas
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Pestanas(ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Pestanas needs only the token.
        Context.Response.Write(_clase.GivePestanas(token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Pestanas14(ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' GivePestanasSesion receives only the contract id and the connection string.
            Context.Response.Write(_clase.GivePestanasSesion(xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GivePestanas(token, Me.Get_CadCon()))
        End If
    End Sub

    'Servicio que actualiza el tokenDispositivo para el envio de notificaciones al IPhone
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub TokenDispositivo(ByVal token As String, ByVal tokenDispositivo As String, ByVal udid As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' The client's device token and udid are forwarded as received, keyed by the session token
        ' argument.
        Context.Response.Write(_clase.GiveTokenDispositivo(token, tokenDispositivo, udid, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub TokenDispositivo14(ByVal token As String, ByVal tokenDispositivo As String, ByVal udid As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id replaces the token, and tokenDispositivo and udid
            ' keep their order.
            Context.Response.Write(_clase.GiveTokenDispositivoSesion(xComunArea.MiContratoId, tokenDispositivo, udid, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveTokenDispositivo(token, tokenDispositivo, udid, Me.Get_CadCon()))
        End If
    End Sub

    'Para número de notificaciones
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub NumeroNotificaciones(ByVal token As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' Only the token and the connection string are sent.
        Context.Response.Write(_clase.GiveNumeroNotificaciones(token, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub NumeroNotificaciones14(ByVal token As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' GiveNumeroNotificacionesSesion receives only the contract id and the connection
            ' string.
            Context.Response.Write(_clase.GiveNumeroNotificacionesSesion(xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveNumeroNotificaciones(token, Me.Get_CadCon()))
        End If
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Datos(ByVal token As String, ByVal tipoPantalla As String, ByVal id As Integer)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()
        ' tipoPantalla and id are forwarded untouched; GiveDatos decides what they select.
        Context.Response.Write(_clase.GiveDatos(token, tipoPantalla, id, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub Datos14(ByVal token As String, ByVal tipoPantalla As String, ByVal id As Integer)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")

        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' Session branch: the contract id replaces the token, and tipoPantalla and id keep
            ' their positions.
            Context.Response.Write(_clase.GiveDatosSesion(xComunArea.MiContratoId, tipoPantalla, id, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveDatos(token, tipoPantalla, id, Me.Get_CadCon()))
        End If
    End Sub

    ''' <summary>
    ''' ActualizarPrioridadTipo is the only method here declared without EnableSession, so it has no
    ''' session state and relies entirely on the token.
    ''' </summary>
    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ActualizarPrioridadTipo(ByVal token As String, ByVal idElemento As Integer, ByVal etiquetas As String)
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()

        Context.Response.Write(_clase.GiveActualizarPrioridadTipo(token, idElemento, etiquetas, Me.Get_CadCon()))
    End Sub

    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ActualizarPrioridadTipo14(ByVal token As String, ByVal idElemento As Integer, ByVal etiquetas As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass()

        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            ' etiquetas is forwarded as one string in both branches.
            Context.Response.Write(_clase.GiveActualizarPrioridadTipoSesion(xComunArea.MiContratoId, idElemento, etiquetas, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            Context.Response.Write(_clase.GiveActualizarPrioridadTipo(token, idElemento, etiquetas, Get_CadCon()))
        End If
    End Sub

    'Comprobación de la versión
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ComprobarVersion14(ByVal versionyBuild As String)
        'Se deben sacar los datos de la variable de sesión ["VariablesGlobales"].
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        'Token de sesión:
        Dim token_sesion As String = "-1"
        token_sesion = Session("tokenWebservice")
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        ' The version check runs only for a session that holds a login token; otherwise the
        ' response is an empty string rather than JSON.
        If token_sesion <> "-1" And token_sesion IsNot Nothing Then
            Context.Response.Write(_clase.GiveComprobarVersion(versionyBuild, xComunArea.BaseDatos.ConnectionString.ToString))
        Else
            'Version no Valida
            Context.Response.Write("")
        End If
    End Sub

    '22/01/2013 Obtener la Documentación del elemento permitido en una Agenda.
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub documentacionAgenda(ByVal idElemento As Integer)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        Dim _clase As New _WebservicesIntegradoPlan.MyClass
        xComunArea = Me.Session("VariablesGlobales")

        ' The session is used only as a gate here: without a cComunArea that has its employee
        ' object loaded, the method writes nothing. The call itself sends just idElemento and
        ' Get_CadCon.
        If xComunArea Is Nothing Then Return
        If xComunArea.MiEmpleadoObject Is Nothing Then Return


        Context.Response.Write(_clase.GiveDocumentacionAgenda(idElemento, Me.Get_CadCon()))
    End Sub

    '22/01/2013 Buscador Clientes
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub buscadorClientes()
        Dim xComunArea As _Apunte.cComunArea = Nothing
        Dim _clase As New _WebservicesIntegradoPlan.MyClass

        xComunArea = Me.Session("VariablesGlobales")

        If xComunArea Is Nothing Then Return
        If xComunArea.MiEmpleadoObject Is Nothing Then Return

        ' buscadorClientes takes no arguments; the contract id comes from the session area and the
        ' connection from Get_CadCon.
        Context.Response.Write(_clase.GiveBuscadorClientes(xComunArea.MiContratoId, Me.Get_CadCon()))
    End Sub

    ''' <summary>
    ''' Returns table data for an element id and an XML payload. Ids 1000 and 1033 can log in
    ''' automatically from credentials inside the XML when the session has no cComunArea; any other
    ''' id requires an existing session login.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub ObtenerDatos(ByVal idElemento As String, ByVal datosXML As String)
        Dim xComunArea As _Apunte.cComunArea = Nothing
        xComunArea = Me.Session("VariablesGlobales")

        ' idElemento is a String compared with Integer literals, so VB converts it to a number
        ' first: "1033" and "1033.0" both match, and non-numeric text raises InvalidCastException.
        If idElemento = 1000 Or idElemento = 1033 Then
            If xComunArea Is Nothing Then
                'Realizamos el login automático con el SSO 
                Dim xmlDoc As New XmlDocument
                ' With XmlResolver set to Nothing, LoadXml does not fetch external DTDs or
                ' entities referenced by the payload.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(datosXML)
                Dim rootNode As XmlElement = xmlDoc.DocumentElement

                ' GetElementsByTagName searches every descendant of the root, whatever the root is
                ' named, so parametro elements may sit at any depth.
                Dim parametroNodes As XmlNodeList = rootNode.GetElementsByTagName("parametro")
                Dim nombreX As String
                Dim userAux As String = ""
                Dim passwordX As String = ""
                Dim valorX1 As String = ""
                Dim valorX2 As String = ""
                ' Each parametro needs nombre and valor children, and only the first of each is
                ' read. Names other than usuario, password, app and idioma are ignored, a repeated
                ' name keeps its last value, and absent names stay "". For example,
                ' <parametro><nombre>app</nombre><valor>X</valor></parametro> sets valorX1 to X.
                For Each parametroElement As XmlElement In parametroNodes

                    Dim nombreNodes As XmlNodeList = parametroElement.GetElementsByTagName("nombre")
                    Dim valorNodes As XmlNodeList = parametroElement.GetElementsByTagName("valor")
                    nombreX = nombreNodes(0).InnerText

                    If nombreX = "usuario" Then
                        userAux = valorNodes(0).InnerText
                    ElseIf nombreX = "password" Then
                        passwordX = valorNodes(0).InnerText
                    ElseIf nombreX = "app" Then
                        valorX1 = valorNodes(0).InnerText
                    ElseIf nombreX = "idioma" Then
                        valorX2 = valorNodes(0).InnerText
                    End If

                Next

                ' Runs the full Login15 flow with parametro3 set to 1 and empty device fields,
                ' using app and idioma from the XML. Login15 writes its JSON to the response and,
                ' on success, fills both session keys.
                Me.Login15(userAux, passwordX, 1, "", "", "", valorX1, valorX2)

                'Del login retornado se obtienen el token por si lo necesitamos
                If idElemento = 1033 Then
                    ' For 1033, the login JSON is discarded so that only the table data reach the
                    ' client; for 1000, the response stays the login JSON.
                    Context.Response.Clear()
                    ' Re-read because pLogin14 may just have stored a new cComunArea; after a
                    ' failed login both keys are gone and nothing more is written.
                    xComunArea = Me.Session("VariablesGlobales")

                    'Token de sesión:                
                    Dim token_sesion As String = "-1"
                    token_sesion = Session("tokenWebservice")

                    Dim _clase As New _WebservicesIntegradoPlan.MyClass

                    If token_sesion <> "-1" And token_sesion IsNot Nothing Then
                        ' Same table-data call as the already-logged-in paths below, with the raw
                        ' XML and the session's contract id and connection string.
                        Context.Response.Write(_clase.GiveObtenerTablaDatos(xComunArea, idElemento, datosXML, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
                    End If
                End If

            ElseIf idElemento = 1033 Then
                ' A 1033 request with an existing session skips the XML login and reuses the
                ' stored area; a 1000 request with an existing session writes nothing.
                xComunArea = Me.Session("VariablesGlobales")
                Dim token_sesion As String = "-1"
                token_sesion = Session("tokenWebservice")
                Dim _clase As New _WebservicesIntegradoPlan.MyClass

                If token_sesion <> "-1" And token_sesion IsNot Nothing Then
                    Context.Response.Write(_clase.GiveObtenerTablaDatos(xComunArea, idElemento, datosXML, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
                End If
            End If
        Else
            ' Any other element id needs an existing session login; the XML payload is passed to
            ' GiveObtenerTablaDatos without being parsed here.
            If xComunArea Is Nothing Then Return
            'Token de sesión:
            Dim token_sesion As String = "-1"
            token_sesion = Session("tokenWebservice")
            Dim _clase As New _WebservicesIntegradoPlan.MyClass

            If token_sesion <> "-1" And token_sesion IsNot Nothing Then
                Context.Response.Write(_clase.GiveObtenerTablaDatos(xComunArea, idElemento, datosXML, xComunArea.MiContratoId, xComunArea.BaseDatos.ConnectionString.ToString))
            End If
        End If

    End Sub

End Class
