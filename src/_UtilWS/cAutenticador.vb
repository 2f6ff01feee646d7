Imports System.Collections.Specialized
Imports System.Web
Imports _Apunte
Imports _Comunes

Namespace _UtilWS

    ''' <summary>
    ''' Base of the authenticators: each one proves who is signing in in its own way, and the name
    ''' of its setting (pTipo, "ASPX_DEF…") chooses it (GetApropiateAutenticador). The value of that
    ''' setting carries what it needs (a URL, a list of domains, the parameters of a directory…).
    ''' This class itself serves the program's own sign-in (ASPX_DEFAULT: the alias and password of
    ''' SYS_USUARIO, or the password checked by the directory or service that an ASPX_DEFLDAP*,
    ''' ASPX_DEFUF or ASPX_DEFSOLVAREN setting names; ASPX_DISABLED, the engine's own, is the same). On
    ''' success the common area holds the person's general data (MiContratoId…); on refusal
    ''' CodigoError and MensajeError say why.
    ''' </summary>
    Public Class cAutenticador

        ''' <summary>
        ''' Where an access comes from, for the log.
        ''' </summary>
        Public Class AccesComesFrom
            Public Const UserWeb As String = "PLANWEB"
        End Class

        Public Const ASPX_DEFAULT As String = "ASPX_DEFAULT"
        Public Const ASPX_DISABLED As String = "ASPX_DISABLED"
        Public Const ASPX_DEFTOKEN As String = "ASPX_DEFTOKEN"
        Public Const ASPX_DEFCUSTOM As String = "ASPX_DEFCUSTOM"
        Public Const ASPX_DEFLCALRETIA As String = "ASPX_DEFLCALRETIA"
        Public Const ASPX_DEFBC As String = "ASPX_DEFBC"
        Public Const ASPX_DEFANAVWIN As String = "ASPX_DEFANAVWIN"
        Public Const ASPX_DEFCERT As String = "ASPX_DEFCERT"
        Public Const ASPX_DEFCERTSENAIN As String = "ASPX_DEFCERTSENAIN"
        Public Const ASPX_DEFDALRETRA As String = "ASPX_DEFDALRETRA"
        Public Const ASPX_DEFLDAP As String = "ASPX_DEFLDAP"
        Public Const ASPX_DEFLDAP0 As String = "ASPX_DEFLDAP0"
        Public Const ASPX_DEFLDAP2 As String = "ASPX_DEFLDAP2"
        Public Const ASPX_DEFLDAP3 As String = "ASPX_DEFLDAP3"
        Public Const ASPX_DEFLDAPIRIS As String = "ASPX_DEFLDAPIRIS"
        Public Const ASPX_DEFUF As String = "ASPX_DEFUF"
        Public Const ASPX_DEFSOLVAREN As String = "ASPX_DEFSOLVAREN"

        ''' <summary>
        ''' The authenticators a page can be set to, in the order the settings are looked at: the
        ''' first one that is on is the one in force; none on is ASPX_DEFAULT.
        ''' </summary>
        Public Shared ReadOnly TiposConfigurables As String() = {
            ASPX_DEFCUSTOM, ASPX_DEFLCALRETIA, ASPX_DEFBC, ASPX_DEFANAVWIN, ASPX_DEFCERTSENAIN, ASPX_DEFCERT,
            ASPX_DEFDALRETRA, ASPX_DEFLDAP, ASPX_DEFLDAP0, ASPX_DEFLDAP2, ASPX_DEFLDAP3, ASPX_DEFLDAPIRIS,
            ASPX_DEFUF, ASPX_DEFSOLVAREN}

        ''' <summary>
        ''' The directories and services that can check the password of the program's own sign-in.
        ''' </summary>
        Private Shared ReadOnly ComprobadoresDePassword As String() = {
            ASPX_DEFLDAP, ASPX_DEFLDAP0, ASPX_DEFLDAP2, ASPX_DEFLDAP3, ASPX_DEFLDAPIRIS, ASPX_DEFUF, ASPX_DEFSOLVAREN}

        ''' <summary>
        ''' The ones that prove the person without a name and password typed: the certificate of
        ''' the request, the Windows user, the intranet cookie. Their Autenticar leaves the person's
        ''' alias in their field ValidUser.
        ''' </summary>
        Public Shared ReadOnly TiposSinFormulario As String() = {ASPX_DEFCERT, ASPX_DEFCERTSENAIN, ASPX_DEFANAVWIN, ASPX_DEFDALRETRA}

        Private pMiCom As cComunArea
        Private pTipo_ As String = ASPX_DEFAULT
        Private pCodigoError_ As String = String.Empty
        Private pMensajeError As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea)
            pMiCom = aCom
        End Sub

        ''' <summary>
        ''' The context of the sign-ins of the web service API, for the log.
        ''' </summary>
        Public Shared ReadOnly Property ValidationContext As String
            Get
                Return "API"
            End Get
        End Property

        Public Property MiCom As cComunArea
            Get
                Return pMiCom
            End Get
            Set(ByVal value As cComunArea)
                pMiCom = value
            End Set
        End Property

        ''' <summary>
        ''' The kind of authenticator: the name of its setting.
        ''' </summary>
        Public Property pTipo As String
            Get
                Return pTipo_
            End Get
            Set(ByVal value As String)
                pTipo_ = If(value, String.Empty).Trim().ToUpperInvariant()
            End Set
        End Property

        Public Property pCodigoError As String
            Get
                Return pCodigoError_
            End Get
            Set(ByVal value As String)
                pCodigoError_ = If(value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property TipoAutenticacion_ParaLog As String
            Get
                Return pTipo
            End Get
        End Property

        ''' <summary>
        ''' The code of the last refusal (the text shown to the caller of the web service): this
        ''' class's code, or the error the authenticator kept for the user, in the person's language.
        ''' </summary>
        Public ReadOnly Property CodigoError As String
            Get
                Dim Codigo As String = pCodigoError_
                If Codigo = String.Empty Then Codigo = pCampoPublico("ErrorParaMostrarAlUsuario")
                If Codigo = String.Empty Then Codigo = "¬Error de autenticación"
                If pMiCom IsNot Nothing AndAlso Codigo.Contains(cComunArea.MARCA_TRADUCCION) Then Codigo = pMiCom.GetWord(Codigo)
                Return Codigo
            End Get
        End Property

        ''' <summary>
        ''' The message of the last refusal, in the person's language.
        ''' </summary>
        Public ReadOnly Property MensajeError As String
            Get
                Dim Texto As String = pMensajeError
                If Texto = String.Empty Then Texto = pCampoPublico("ErrorParaMostrarAlUsuario")
                If Texto = String.Empty Then Texto = CodigoError
                If pMiCom IsNot Nothing AndAlso Texto.Contains(cComunArea.MARCA_TRADUCCION) Then Texto = pMiCom.GetWord(Texto)
                Return Texto
            End Get
        End Property

        ''' <summary>
        ''' The authenticator of setting aTipo; with no aTipo, the first of TiposConfigurables that
        ''' aAppSettings turns on (else ASPX_DEFAULT). Those that need the request or the page take
        ''' them from the current request. Nothing, with Mensaje, for an unknown kind.
        ''' </summary>
        Public Shared Function GetApropiateAutenticador(ByVal aTipo As String, ByVal aAppSettings As NameValueCollection, ByRef Mensaje As String) As cAutenticador
            Dim Tipo As String = If(aTipo, String.Empty).Trim().ToUpperInvariant()
            If Tipo = String.Empty Then
                Tipo = ASPX_DEFAULT
                If aAppSettings IsNot Nothing Then
                    For Each Nombre As String In TiposConfigurables
                        Dim Valor As String = aAppSettings(Nombre)
                        If Valor IsNot Nothing AndAlso Not {"", "false", "0", "no", "n"}.Contains(Valor.Trim().ToLowerInvariant()) Then
                            Tipo = Nombre
                            Exit For
                        End If
                    Next
                End If
            End If

            Dim Contexto As HttpContext = HttpContext.Current
            Dim Peticion As HttpRequest = Nothing
            Dim Pagina As System.Web.UI.Page = Nothing
            If Contexto IsNot Nothing Then
                Peticion = Contexto.Request
                Pagina = TryCast(Contexto.Handler, System.Web.UI.Page)
            End If

            Select Case Tipo
                Case ASPX_DEFCUSTOM
                    Dim Reflexion As New cAutenticadorReflection(Peticion)
                    Dim Bin As String = If(Contexto IsNot Nothing, HttpRuntime.BinDirectory, AppDomain.CurrentDomain.BaseDirectory)
                    If Not Bin.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then Bin &= IO.Path.DirectorySeparatorChar
                    Reflexion.RutaDll = Bin
                    Return Reflexion
                Case ASPX_DEFLCALRETIA
                    Return New cAutenticador_Calretia()
                Case ASPX_DEFBC
                    Return New CAutenticadorVelnoLia(Peticion)
                Case ASPX_DEFANAVWIN
                    Dim Windows As New cAutenticador_TALNEREX()
                    If Pagina Is Nothing AndAlso Contexto IsNot Nothing Then
                        ' A web service has no page: its refusals are traced with a page of the request.
                        Pagina = New System.Web.UI.Page()
                        Pagina.ProcessRequest(Contexto)
                    End If
                    Windows.Pag = Pagina
                    If Peticion IsNot Nothing Then Windows.MiUser = pUsuarioWindows(Peticion.ServerVariables)
                    Return Windows
                Case ASPX_DEFCERT
                    Return New cAutenticadorCert(Nothing, Pagina)
                Case ASPX_DEFCERTSENAIN
                    Return New cAutenticadorCertValroria(Nothing, Pagina)
                Case ASPX_DEFDALRETRA
                    Dim Cookie As New cAutenticador_DALRETRA_MELVEVEL()
                    Cookie.pTipo = ASPX_DEFDALRETRA
                    Cookie.Pag = Pagina
                    Return Cookie
                Case ASPX_DEFAULT, ASPX_DISABLED, ASPX_DEFTOKEN, ASPX_DEFLDAP, ASPX_DEFLDAP0, ASPX_DEFLDAP2, ASPX_DEFLDAP3, ASPX_DEFLDAPIRIS, ASPX_DEFUF, ASPX_DEFSOLVAREN
                    Dim Propio As New cAutenticador(Nothing)
                    Propio.pTipo = Tipo
                    Return Propio
                Case Else
                    Mensaje = "¬Tipo de autenticación desconocido: " & aTipo
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' The Windows user of the request (DOMAIN\alias), as the server authenticated it.
        ''' </summary>
        Private Shared Function pUsuarioWindows(ByVal aVariables As NameValueCollection) As String
            For Each Nombre As String In {"LOGON_USER", "AUTH_USER"}
                Dim Valor As String = aVariables(Nombre)
                If Not String.IsNullOrEmpty(Valor) Then Return Valor
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Signs in aUsuario with aPassword (see the class). The authenticators that need no typed
        ''' name (TiposSinFormulario) run their Autenticar and sign in the person it found.
        ''' </summary>
        Public Overridable Function Autenticar_(ByVal aUsuario As String, ByVal aPassword As String, ByVal acom As cComunArea, ByVal aReqServerVariables As NameValueCollection, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
            MiCom = acom
            pCodigoError_ = String.Empty
            pMensajeError = String.Empty
            Try
                If TiposSinFormulario.Contains(pTipo) Then
                    Dim Mensaje As String = String.Empty
                    If Not Autenticar(Mensaje) Then Return pRechazo("NOAUTH", If(Mensaje = String.Empty, "¬Error de autenticación", Mensaje), aUsuario)
                    Return CompletarEntrada(pCampoPublico("ValidUser"), String.Empty, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog)
                End If

                Dim Comprobador As String = String.Empty
                If ComprobadoresDePassword.Contains(pTipo) Then
                    Comprobador = pTipo
                ElseIf pTipo = ASPX_DEFAULT OrElse pTipo = ASPX_DISABLED Then
                    For Each Nombre As String In ComprobadoresDePassword
                        If acom.Habilitado(Nombre) Then
                            Comprobador = Nombre
                            Exit For
                        End If
                    Next
                End If

                If Comprobador = String.Empty Then
                    Return CompletarEntrada(aUsuario, aPassword, False, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog)
                End If
                Dim MensajeExterno As String = String.Empty
                If Not pComprobarPasswordFuera(Comprobador, aUsuario, aPassword, aReqServerVariables, MensajeExterno) Then
                    Return pRechazo("PASSWORD", If(MensajeExterno = String.Empty, "¬Usuario o contraseña incorrectos", MensajeExterno), aUsuario)
                End If
                Return CompletarEntrada(aUsuario, String.Empty, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog)
            Catch ex As Exception
                Return pRechazo("INTERNAL EXCEPTION", ex.Message, aUsuario)
            End Try
        End Function

        ''' <summary>
        ''' Proves the person without a typed name and password (the authenticators of
        ''' TiposSinFormulario override it). This class needs a name and a password, so it refuses.
        ''' </summary>
        Public Overridable Function Autenticar(ByRef Mensaje As String) As Boolean
            Mensaje = "¬Falta el usuario o la contraseña"
            pCodigoError_ = "NOAUTH"
            Return False
        End Function

        ''' <summary>
        ''' Signs in the user aNombre (alias; or DNI when the option ASPX_DEFAULT_PLAN_ALIAS is off
        ''' and the password is checked here) once proved: the access is checked and recorded
        ''' (cLogin) and the common area loads the person's general data and configuration.
        ''' aIdentidadYaValidada: the password was already checked elsewhere.
        ''' </summary>
        Public Function CompletarEntrada(ByVal aNombre As String, ByVal aPassword As String, ByVal aIdentidadYaValidada As Boolean, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
            If String.IsNullOrEmpty(aNombre) OrElse aNombre.Trim() = String.Empty Then
                Return pRechazo("USUARIO", "¬Falta el usuario o la contraseña", aNombre)
            End If
            Dim Usuario As New cUsuario(MiCom.BaseDatos)
            Dim Encontrado As Boolean
            If aIdentidadYaValidada OrElse MiCom.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") Then
                Encontrado = Usuario.LoadXAlias(aNombre)
            Else
                Encontrado = Usuario.LoadXDNI(aNombre)
            End If
            If Not Encontrado Then
                Return pRechazo("USUARIO", If(aIdentidadYaValidada, "¬El usuario no tiene acceso a la aplicación", "¬Usuario o contraseña incorrectos"), aNombre)
            End If

            Dim Peticion As HttpRequest = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Request)
            Dim Sesion As New cLogin(MiCom, Peticion)
            Sesion.Ultimo_Login = aNombre
            Dim Mensaje As String = String.Empty
            If Not Sesion.ValidarLogin_XDNI(Usuario.DNI, aPassword, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog, False, aIdentidadYaValidada, Mensaje, pTipo) Then
                pCodigoError_ = "LOGIN"
                pMensajeError = Mensaje
                Return False
            End If
            MiCom.BuscarDatosGenerales_ConPersonalId_(Usuario.DNI)
            MiCom.CargarConfiguracionYVisibilidades(System.Configuration.ConfigurationManager.AppSettings, False)
            Return True
        End Function

        ''' <summary>
        ''' After Autenticar_ of an authenticator that only proves who it is (an outside service,
        ''' the bank's token, a library of its own) and leaves the common area without a person:
        ''' signs in the person it proved (its ValidUser, else aUsuario). True when aCom already
        ''' holds a person.
        ''' </summary>
        Public Function CompletarEntradaSiFalta(ByVal aCom As cComunArea, ByVal aUsuario As String, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
            If aCom.MiContratoId <> 0 Then Return True
            MiCom = aCom
            Dim Nombre As String = pCampoPublico("ValidUser")
            If Nombre = String.Empty Then Nombre = aUsuario
            Return CompletarEntrada(Nombre, String.Empty, True, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog)
        End Function

        ''' <summary>
        ''' The password checked by the directory (cUtilLoginLDAP*, with the parameters in the
        ''' setting), by the LogonServices service (cUFLogin, setting "Acronimo|Servidor|URL") or by
        ''' the SOLVAREN servlet (cSOLVARENLoginExt, option SOLVAREN_URL_ISUSERGROUP_EX). cUFLogin
        ''' sets the proxy's URL from the setting; its built-in address is never called.
        ''' </summary>
        Private Function pComprobarPasswordFuera(ByVal aComprobador As String, ByVal aUsuario As String, ByVal aPassword As String, ByVal aVariables As NameValueCollection, ByRef Mensaje As String) As Boolean
            Dim Parametros As String = MiCom.Get_ConfigValue2(aComprobador)
            Select Case aComprobador
                Case ASPX_DEFUF
                    Dim Pagina As System.Web.UI.Page = Nothing
                    If HttpContext.Current IsNot Nothing Then Pagina = TryCast(HttpContext.Current.Handler, System.Web.UI.Page)
                    Dim UF As New cUFLogin()
                    UF.InicializaParametros(Pagina, Parametros)
                    ' With no URL in the setting, the service's URL is the appSettings key LOGONSERVICES_URL.
                    If String.IsNullOrEmpty(UF.URL) Then UF.URL = System.Configuration.ConfigurationManager.AppSettings("LOGONSERVICES_URL")
                    Dim IP As String = If(aVariables Is Nothing, String.Empty, aVariables("REMOTE_ADDR"))
                    Dim Ok As Boolean = UF.Logon2(Pagina, aUsuario, aPassword, UF.Servidor, IP) AndAlso UF.Ok
                    If Not Ok Then
                        Mensaje = If(UF.ExcepcionTxt <> String.Empty, UF.ExcepcionTxt, UF.ErrMsg)
                        MiCom.Log("ASPX_DEFUF:" & UF.ErrMsg, "LOGINERR", "", aUsuario)
                    End If
                    Return Ok
                Case ASPX_DEFSOLVAREN
                    Return New cSOLVARENLoginExt(MiCom).Validar(aUsuario, aPassword, Mensaje)
                Case Else
                    Dim Directorio As cUtilLoginLDAP
                    Select Case aComprobador
                        Case ASPX_DEFLDAP0 : Directorio = New cutilLoginLDAP0()
                        Case ASPX_DEFLDAP2 : Directorio = New cUtilLoginLDAP2()
                        Case ASPX_DEFLDAP3 : Directorio = New cUtilLoginLDAP3()
                        Case ASPX_DEFLDAPIRIS : Directorio = New cUtilLoginLDAPIris()
                        Case Else : Directorio = New cUtilLoginLDAP()
                    End Select
                    If Not Directorio.InicializarParametros(Parametros, Mensaje) Then
                        If Mensaje = String.Empty Then Mensaje = "¬Error de configuración del directorio: " & aComprobador
                        Return False
                    End If
                    Dim MensajeLog As String = String.Empty
                    Dim Trazas As String = String.Empty
                    Dim Ok As Boolean = Directorio.ValidarUsuario(aUsuario, aPassword, Mensaje, MensajeLog, Trazas)
                    MiCom.Log(aComprobador & ":" & MensajeLog & " " & Trazas, If(Ok, "TRAZA", "LOGINERR"), "", aUsuario)
                    Return Ok
            End Select
        End Function

        Private Function pRechazo(ByVal aCodigo As String, ByVal aMensaje As String, ByVal aUsuario As String) As Boolean
            pCodigoError_ = aCodigo
            pMensajeError = If(MiCom Is Nothing, aMensaje, MiCom.GetWord(aMensaje))
            If MiCom IsNot Nothing Then MiCom.Log(pTipo & ":" & aCodigo & ":" & pMensajeError, "LOGINERR", "", aUsuario)
            Return False
        End Function

        ''' <summary>
        ''' A public field of the concrete authenticator (ValidUser, ErrorParaMostrarAlUsuario), or
        ''' "" when it has none.
        ''' </summary>
        Private Function pCampoPublico(ByVal aNombre As String) As String
            Dim Campo As Reflection.FieldInfo = Me.GetType().GetField(aNombre)
            If Campo Is Nothing Then Return String.Empty
            Return If(Convert.ToString(Campo.GetValue(Me)), String.Empty)
        End Function

    End Class

End Namespace
