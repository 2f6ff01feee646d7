' Tests sign-in and session handling end to end: the token sign-in web services are called over
' HTTP, while the start page's authenticators, the cookies and the session helpers run in this
' process through cPeticion and Pagina. cPeticion stands in for the server's request and drops
' whatever the program answers. Each test gets its own instance, so Com opens a database
' connection per test and Dispose closes it. Options in SYS_OPCION are switched with
' ConAutenticador and ConOpcion, which put the old values back in a Finally. Every in-process run
' leaves HttpContext.Current set, so tests clear it before the next run or when they finish.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

''' <summary>
''' Sign-in and session: the token sign-in service (WSPlan, WSAspx.Auth, cTokenW), the
''' authenticators chosen by setting, the captcha, and the cookies and variables of a session.
''' The authenticator in force is the option ASPX_DEF… that is on (read from the database on each
''' request); a test that turns one on puts the options back as it found them.
''' </summary>
Public Class AccesoTests
    Implements IDisposable

    ''' <summary>
    ''' The program's own connection to the database, to set up and read what a test needs.
    ''' </summary>
    Private ReadOnly Com As _Apunte.cComunArea = Bd()

    ''' <summary>
    ''' Five levels up from the test output directory, the certificates and keys in
    ''' stubs/Certificados that Certificado reads.
    ''' </summary>
    Private Shared ReadOnly Certificados As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "Certificados")

#Region " J4 token sign-in service "

    ''' <summary>
    ''' A token made with aSesion 1 belongs to contract 1, is enabled and does not expire (NOT
    ''' CADUCA). GetInfo accepts it until WSPlan_End disables it.
    ''' </summary>
    <Fact>
    Public Sub J4_WSPlan_hands_a_token_that_GetInfo_takes_and_End_disables()
        ' The same cookie container carries the session of the sign-in into the WSPlan_End call.
        Dim cookies As New CookieContainer()
        Dim token As String = ClaveDe(Entrar("admin", "admin", 1, cookies))
        Assert.Equal(1, CInt(Com.BaseDatos.Escalar("SELECT IDCONTRATO FROM SYS_TOKEN WHERE CLAVE = @p0 AND HABILITADO AND NOT CADUCA", token)))
        Assert.DoesNotContain("error", Info(token))

        ' The token disabled here is the one in this session's sign-in, so End must run in that
        ' session.
        Post("/WSPlan.asmx/WSPlan_End", "{""aControlInfo"":""" & token & """}", True, cookies)
        ' End leaves the SYS_TOKEN row in place and only clears HABILITADO.
        Assert.False(CBool(Com.BaseDatos.Escalar("SELECT HABILITADO FROM SYS_TOKEN WHERE CLAVE = @p0", token)))
        Assert.Contains("error de autenticación", Info(token))
    End Sub

    ''' <summary>
    ''' Auth answers JSON with strValue empty for a good password, and with the refusal text in
    ''' strValue for a bad one.
    ''' </summary>
    <Fact>
    Public Sub J4_WSAspx_Auth_answers_empty_for_a_good_password_and_the_reason_for_a_bad_one()
        Assert.Contains("""strValue"":"""",""MensajeError"":""""", Auth("admin", "admin"))
        Assert.Contains("""strValue"":""Usuario o contraseña incorrectos""", Auth("admin", "mala"))
    End Sub

    ''' <summary>
    ''' A token made without a session (aSesion 0) expires (CADUCA) about an hour after it is made.
    ''' </summary>
    <Fact>
    Public Sub J4_a_token_past_its_expiry_or_unknown_is_refused()
        Dim token As String = ClaveDe(Entrar("agarcia", "agarcia"))
        ' A window from 59 to 61 minutes absorbs the time between the insert and this query.
        Assert.True(CBool(Com.BaseDatos.Escalar("SELECT FECHACADUCIDAD BETWEEN LOCALTIMESTAMP + INTERVAL '59 minutes' AND LOCALTIMESTAMP + INTERVAL '61 minutes' FROM SYS_TOKEN WHERE CLAVE = @p0 AND CADUCA", token)))
        Assert.DoesNotContain("error", Info(token))
        ' Moving the expiry a minute into the past must make GetInfo refuse a token it accepted a
        ' moment ago.
        Com.BaseDatos.Ejecutar("UPDATE SYS_TOKEN SET FECHACADUCIDAD = LOCALTIMESTAMP - INTERVAL '1 minute' WHERE CLAVE = @p0", token)
        Assert.Contains("error de autenticación", Info(token))
        ' Dropping the first character and adding "0" keeps the 64-character shape but gives a key
        ' that is not in SYS_TOKEN.
        Assert.Contains("error de autenticación", Info(token.Substring(1) & "0"))
    End Sub

    ''' <summary>
    ''' Two refusals with different codes: LOGIN for the first user, whose contract has ended, and
    ''' USUARIO for a name the program does not know.
    ''' </summary>
    <Fact>
    Public Sub J4_WSPlan_refuses_a_person_whose_contract_has_ended()
        Assert.Contains("""MensajeError"":""LOGIN""", Entrar("mruiz", "mruiz"))
        Assert.Contains("""MensajeError"":""USUARIO""", Entrar("nadie", "nadie"))
    End Sub

    ''' <summary>
    ''' The form-encoded post reaches the XML variant of the login. The token is taken from its
    ''' strValue element and must belong to contract 1.
    ''' </summary>
    <Fact>
    Public Sub J4_the_SOAP_sign_in_answers_the_token_in_its_XML()
        Dim xml As String = Post("/WSPlan.asmx/WSPlan_Login", "parametro1=admin&parametro2=admin&parametro3=0&app=&idioma=es", False)
        Dim clave As String = RegularExpressions.Regex.Match(xml, "<strValue>([0-9a-f]{64})</strValue>").Groups(1).Value
        Assert.Equal(1, CInt(Com.BaseDatos.Escalar("SELECT IDCONTRATO FROM SYS_TOKEN WHERE CLAVE = @p0", clave)))
    End Sub

    ''' <summary>
    ''' With the directory authenticator on, Auth checks the password against the directory (the
    ''' ".ldap" password) and no longer against the program's own.
    ''' </summary>
    <Fact>
    Public Sub J4_WSAspx_Auth_checks_the_password_with_the_directory_in_force()
        ConAutenticador("ASPX_DEFLDAP",
            Sub()
                Assert.Contains("""strValue"":"""",""MensajeError"":""""", Auth("agarcia", "agarcia.ldap"))
                Assert.Contains("Credenciales_No_Validas", Auth("agarcia", "agarcia"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Counts the connections to the test database in the PostgreSQL activity view. The three calls
    ''' run once before the count so that connections opened only the first time are already
    ''' counted.
    ''' </summary>
    <Fact>
    Public Sub J4_the_sign_in_service_gives_its_database_connection_back()
        Const CONEXIONES As String = "SELECT COUNT(*) FROM pg_stat_activity WHERE datname = current_database()"
        Auth("admin", "admin")
        Info(ClaveDe(Entrar("admin", "admin")))
        Dim antes As Integer = CInt(Com.BaseDatos.Escalar(CONEXIONES))
        For i As Integer = 1 To 10
            Auth("admin", "admin")
            Info(ClaveDe(Entrar("admin", "admin")))
            Post("/WSPlan.asmx/WSPlan_Login", "parametro1=admin&parametro2=admin&parametro3=0&app=&idioma=es", False)
        Next
        ' Thirty more service calls may leave at most three extra connections, so each call must
        ' hand its connection back.
        Assert.True(CInt(Com.BaseDatos.Escalar(CONEXIONES)) <= antes + 3)
    End Sub

    ''' <summary>
    ''' The token is made directly with cToken.CrearToken for contract "2", with no sign-in step
    ''' before it.
    ''' </summary>
    <Fact>
    Public Sub J4_a_token_that_opens_a_form_sends_the_person_to_it_read_only()
        Dim clave As String = _Apunte.cToken.CrearToken(Com, "2", _Apunte.cToken.TiposDeAutenticacion.Token_TrasLogin, False, False, 0)
        ' The page request carries the action in its query: openform, the form, and the record id.
        Dim pag As UI.Page = Pagina(New cPeticion(aConsulta:="action=openform&form=Clientes.Ficha&id=7"))
        Try
            Dim mensaje As String = String.Empty
            Assert.True(New cTokenW(Com, clave).EjecutarAccionToken(mensaje, pag), mensaje)
            ' In the redirect, identif is the form name with "." turned into "_", then "__" and
            ' the id: Clientes.Ficha and 7 give Clientes_Ficha__7. The form opens read-only with
            ' save=0, and the token travels in tk.
            Assert.Equal("/WFFormulario.aspx?identif=Clientes_Ficha__7&form=Clientes.Ficha&id=7&padreid=&readonly=1&noredim=1&cab=0&modo=page&noresize=1&save=0&tk=" & clave, pag.Response.RedirectLocation)
        Finally
            ' Pagina made this context current on the test thread; clearing it keeps it out of
            ' later tests.
            HttpContext.Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The Windows user comes from a domain the authenticator refuses. The refusal must be written
    ''' to SYS_LOG as LOGINERR with the request's details.
    ''' </summary>
    <Fact>
    Public Sub J4_cUtilLogin_traces_a_refused_Windows_user_with_the_request_it_came_in()
        ConAutenticador("ASPX_DEFANAVWIN",
            Sub()
                ' Log rows are looked for only above the highest id as it stands now, so older
                ' refusals do not match.
                Dim desde As Long = UltimoLog()
                Dim sesion As HttpSessionStateContainer = NuevaSesion()
                Dim aut As _UtilWS.cAutenticador = Nothing
                ' MiContratoId 0 is the refusal; the ByRef aut returns the authenticator so that
                ' its message can be checked.
                Assert.Equal(0, CInt(EntrarDesdeLaPagina("ASPX_DEFANAVWIN", New cPeticion(), aut, sesion, aUsuarioWindows:="OTRO\agarcia").MiContratoId))
                Assert.Equal("Error: El usuario pertenece a un dominio no autorizado", aut.MensajeError)
                Dim traza As String = CStr(Com.BaseDatos.Escalar("SELECT TEXTO FROM SYS_LOG WHERE ID > @p0 AND TIPO = 'LOGINERR' AND TEXTO LIKE '|ASPX_DEFANAVWIN|%' ORDER BY ID LIMIT 1", desde))
                Assert.StartsWith("|ASPX_DEFANAVWIN|CodUser:OTRO\agarcia|RemoteHost:127.0.0.1|RemoteAddr:127.0.0.1|", traza)
                ' The trace ends with the id of the session given to the page, then the refusal
                ' message.
                Assert.EndsWith("|SessionID:" & sesion.SessionID & "|Error: El usuario pertenece a un dominio no autorizado", traza)
            End Sub)
    End Sub

#End Region

#Region " J5 authenticators chosen by setting "

    <Theory>
    <InlineData("ASPX_DEFLDAP")>
    <InlineData("ASPX_DEFLDAP0")>
    <InlineData("ASPX_DEFLDAP2")>
    <InlineData("ASPX_DEFLDAP3")>
    <InlineData("ASPX_DEFLDAPIRIS")>
    <InlineData("ASPX_DEFUF")>
    <InlineData("ASPX_DEFSOLVAREN")>
    <InlineData("ASPX_DEFLCALRETIA")>
    Public Sub J5_the_directory_or_service_in_force_signs_in_a_good_user_and_refuses_a_bad_one(ByVal aClave As String)
        ConAutenticador(aClave,
            Sub()
                ' ContratoDe reads the contract from the token in the answer, so a refused sign-in
                ' fails here because ClaveDe finds no token.
                Assert.Equal(2, ContratoDe(Entrar("agarcia", "agarcia.ldap")))
                Assert.Contains("""EsError"":true", Entrar("agarcia", "agarcia"))
                ' The second user is accepted by the directory but unknown to the program, so the
                ' refusal is USUARIO.
                Assert.Contains("""MensajeError"":""USUARIO""", Entrar("pperez", "pperez.ldap"))
                ' For a name nobody knows, the answer must still carry no "¬"-marked text.
                Assert.DoesNotContain("¬", Entrar("nadie", "nadie"))
            End Sub)
    End Sub

    ''' <summary>
    ''' The ASPX_DEFBC option's value holds a connection string naming the database app. For the
    ''' test it is pointed at the test database, and the old value is written back afterwards.
    ''' </summary>
    <Fact>
    Public Sub J5_the_bank_token_signs_in_the_person_it_was_issued_to()
        ConAutenticador("ASPX_DEFBC",
            Sub()
                Dim valor As String = CStr(Com.BaseDatos.Escalar("SELECT VALOR FROM SYS_OPCION WHERE CLAVE = 'ASPX_DEFBC'"))
                ' Only "Database=app;" is replaced; BaseDeDatos reads the test database's name
                ' from the ConexionBD setting.
                Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET VALOR = @p0 WHERE CLAVE = 'ASPX_DEFBC'", valor.Replace("Database=app;", "Database=" & BaseDeDatos() & ";"))
                Try
                    ' No name or password is typed: the bank token in tokenbc alone names the
                    ' person, and it gives contract 2.
                    Assert.Equal(2, ContratoDe(Post("/WSPlan.asmx/WSPlan_JSON_Login", "parametro1=&parametro2=&parametro3=0&app=&idioma=es&tokenbc=BC-agarcia-0001", False)))
                    Assert.Contains("""EsError"":true", Post("/WSPlan.asmx/WSPlan_JSON_Login", "parametro1=&parametro2=&parametro3=0&app=&idioma=es&tokenbc=BC-agarcia-caducado", False))
                Finally
                    Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET VALOR = @p0 WHERE CLAVE = 'ASPX_DEFBC'", valor)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' With the Windows authenticator on, the person is the Windows account that the browser sends,
    ''' and a typed name cannot sign in.
    ''' </summary>
    <Fact>
    Public Sub J5_the_Windows_user_of_the_request_is_signed_in()
        ConAutenticador("ASPX_DEFANAVWIN",
            Sub()
                ' The account "LOCALHOST\" plus an alias with its directory password signs in
                ' contract 2.
                Assert.Equal(2, ContratoDe(EntrarComoWindows("LOCALHOST\agarcia", "agarcia.ldap")))
                Assert.Contains("""MensajeError"":""USUARIO""", EntrarComoWindows("LOCALHOST\pperez", "pperez.ldap"))
                ' EntrarComoWindows answers the status code when the server refuses, so "401"
                ' means the credentials were rejected before the login ran.
                Assert.Equal("401", EntrarComoWindows("LOCALHOST\agarcia", "mala"))
                ' A typed name and password are an error while the Windows authenticator is on.
                Assert.Contains("""EsError"":true", Entrar("admin", "admin"))
                ' The option's value lists the accepted domains separated by "|". LOCALHOST is not
                ' among them, so the same good account is now refused with NOAUTH and a LOGINERR
                ' trace.
                ConOpcion("ASPX_DEFANAVWIN", "CORP|OTRA",
                    Sub()
                        Dim desde As Long = UltimoLog()
                        Assert.Contains("""MensajeError"":""NOAUTH""", EntrarComoWindows("LOCALHOST\agarcia", "agarcia.ldap"))
                        Assert.EndsWith("|Error: El usuario pertenece a un dominio no autorizado", CStr(Com.BaseDatos.Escalar("SELECT TEXTO FROM SYS_LOG WHERE ID > @p0 AND TIPO = 'LOGINERR' AND TEXTO LIKE '|ASPX_DEFANAVWIN|%'", desde)))
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' The client certificate, with CERT_FLAGS 1, names the person; a certificate the program does
    ''' not accept, with flags 3, is refused with the message checked below.
    ''' </summary>
    <Fact>
    Public Sub J5_the_client_certificate_signs_in_the_person_it_names()
        ConAutenticador("ASPX_DEFCERT",
            Sub()
                ' EntrarDesdeLaPagina returns the common area that the authenticator filled in,
                ' where MiContratoId 0 would be a refusal.
                Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFCERT", New cPeticion(Certificado("agarcia"), "1")).MiContratoId))
                Dim aut As _UtilWS.cAutenticador = Nothing
                Assert.Equal(0, CInt(EntrarDesdeLaPagina("ASPX_DEFCERT", New cPeticion(Certificado("intruso"), "3"), aut).MiContratoId))
                Assert.Equal("El Certificado no es válido", aut.MensajeError.Trim())
            End Sub)
    End Sub

    ''' <summary>
    ''' With the validation service in force, a certificate with flags 1 (present) is still refused
    ''' when the service rejects it. The good one is tried again afterwards to show that the refusal
    ''' does not block the next sign-in.
    ''' </summary>
    <Fact>
    Public Sub J5_the_certificate_validation_service_has_the_last_word()
        ConAutenticador("ASPX_DEFCERTSENAIN",
            Sub()
                Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFCERTSENAIN", New cPeticion(Certificado("agarcia"), "1")).MiContratoId))
                Dim aut As _UtilWS.cAutenticador = Nothing
                Assert.Equal(0, CInt(EntrarDesdeLaPagina("ASPX_DEFCERTSENAIN", New cPeticion(Certificado("intruso"), "1"), aut).MiContratoId))
                Assert.Equal("Error comprobando la validez del certificado. El Certificado no es válido", aut.MensajeError)
                Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFCERTSENAIN", New cPeticion(Certificado("agarcia"), "1")).MiContratoId))
            End Sub)
    End Sub

    ''' <summary>
    ''' The NewUniversalCookie of the intranet signs in the user of its body. Without the cookie
    ''' nobody is signed in. The second cookie carries another issuer, so the person is read from
    ''' its corporate user.
    ''' </summary>
    <Fact>
    Public Sub J5_the_intranet_cookie_signs_in_the_person_it_carries()
        ConAutenticador("ASPX_DEFDALRETRA",
            Sub()
                ' The cookie is checked here without its signature, because the signature option
                ' is left as it was.
                Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFDALRETRA", New cPeticion(), aCookies:={CookieDeLaIntranet("agarcia")}).MiContratoId))
                Assert.Equal(0, CInt(EntrarDesdeLaPagina("ASPX_DEFDALRETRA", New cPeticion()).MiContratoId))
                ' A cookie of the corporate emitter carries the person as its corporate user.
                Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFDALRETRA", New cPeticion(), aCookies:={CookieDeLaIntranet("x123", "userCorp", "agarcia")}).MiContratoId))
            End Sub)
    End Sub

    ''' <summary>
    ''' With DALRETRA_LOGIN_VERIFICAR_FIRMA on, a cookie whose body names another user still carries
    ''' the fixed signature. The signed text no longer matches that signature, so the sign-in must
    ''' be refused.
    ''' </summary>
    <Fact>
    Public Sub J5_with_its_signature_checked_the_intranet_cookie_must_be_signed_by_the_key_of_its_person()
        ConAutenticador("ASPX_DEFDALRETRA",
            Sub()
                ConOpcion("DALRETRA_LOGIN_VERIFICAR_FIRMA", "1",
                    Sub()
                        Assert.Equal(2, CInt(EntrarDesdeLaPagina("ASPX_DEFDALRETRA", New cPeticion(), aCookies:={CookieDeLaIntranet("agarcia")}).MiContratoId))
                        Assert.Equal(0, CInt(EntrarDesdeLaPagina("ASPX_DEFDALRETRA", New cPeticion(), aCookies:={CookieDeLaIntranet("admin")}).MiContratoId))
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' ASPX_DEFCUSTOM makes the program call the class that its setting names in App.dll. That
    ''' class signs in no one, so the answer is INTERNAL EXCEPTION, and exactly one TRAZA row naming
    ''' cMELVEMEXPrueba.UnaPrueba must be logged.
    ''' </summary>
    <Fact>
    Public Sub J5_the_own_library_of_the_setting_is_asked_and_the_test_class_signs_in_no_one()
        ConAutenticador("ASPX_DEFCUSTOM",
            Sub()
                Dim desde As Long = UltimoLog()
                Assert.Contains("""MensajeError"":""INTERNAL EXCEPTION""", Entrar("agarcia", "agarcia"))
                Assert.Equal(1, CInt(Com.BaseDatos.Escalar("SELECT COUNT(*) FROM SYS_LOG WHERE ID > @p0 AND TIPO = 'TRAZA' AND TEXTO LIKE '%App.dll]cMELVEMEXPrueba.UnaPrueba(%'", desde)))
            End Sub)
    End Sub

#End Region

#Region " J6 captcha "

    ''' <summary>
    ''' ajxtool's ValidarCaptcha answers the hash of the text inside "d", where ASP.NET's JSON web
    ''' services place a method's result; lower-case input gives the same hash as upper case.
    ''' </summary>
    <Fact>
    Public Sub J6_ValidarCaptcha_answers_the_hash_the_captcha_plugin_gives_the_text()
        ' The hash of the jQuery realperson plugin ((hash << 5) + hash + code, from 5381) of the
        ' text in capitals: "AB3XY" 213667468, "ZZZZZZZZ" -2360260651 (worked out in JavaScript).
        Assert.Equal("{""d"":""213667468""}", Post("/ajxtool.asmx/ValidarCaptcha", "{""strCapture"":""ab3xy""}"))
        ' A negative hash must come back with its sign, as the plugin computes it.
        Assert.Equal("{""d"":""-2360260651""}", Post("/ajxtool.asmx/ValidarCaptcha", "{""strCapture"":""zzzzzzzz""}"))
    End Sub

    ''' <summary>
    ''' HashValue plays the hidden field the plugin fills in; ValidarCaptcha compares it with the
    ''' hash of the typed text in capitals.
    ''' </summary>
    <Fact>
    Public Sub J6_the_captcha_takes_the_text_of_its_image_and_nothing_else()
        Dim captcha As New cCaptcha()
        captcha.HashValue = "213667468"
        ' Lower-case text passes, because the hash is taken over the text in capitals.
        Assert.True(captcha.ValidarCaptcha("ab3xy"))
        Assert.False(captcha.ValidarCaptcha("AB3XZ"))
        ' An empty text, and an empty HashValue, are both refused.
        Assert.False(captcha.ValidarCaptcha(String.Empty))
        captcha.HashValue = String.Empty
        Assert.False(captcha.ValidarCaptcha("ab3xy"))
    End Sub

#End Region

#Region " J7 cookies and session upkeep "

    ''' <summary>
    ''' cUtilAdCookie.Create writes a cookie tied to this session. Valida accepts it only in the
    ''' same session and with the value that Create wrote.
    ''' </summary>
    <Fact>
    Public Sub J7_the_session_cookie_proves_the_session_it_was_made_for()
        Dim sesion As HttpSessionStateContainer = NuevaSesion()
        Dim mensaje As String = String.Empty
        Dim pag As UI.Page = Pagina(New cPeticion(), sesion)
        ' The cookie's name is CustomCookieName followed by Com's AdicionalSessionId.
        Assert.True(cUtilAdCookie.Create(Com, pag, "PLAN", mensaje), mensaje)
        Dim cookie As HttpCookie = pag.Response.Cookies(cAppVSession.CustomCookieName & Com.AdicionalSessionId)
        HttpContext.Current = Nothing

        Assert.True(cUtilAdCookie.Valida(Com, Pagina(New cPeticion(), sesion, {cookie}), "PLAN", mensaje), mensaje)
        ' The same cookie in a new session is taken as an expired session.
        Assert.False(cUtilAdCookie.Valida(Com, Pagina(New cPeticion(), NuevaSesion(), {cookie}), "PLAN", mensaje))
        Assert.Equal("¬La sesión ha caducado", mensaje)
        ' The right name with a wrong value is an invalid session id.
        Assert.False(cUtilAdCookie.Valida(Com, Pagina(New cPeticion(), sesion, {New HttpCookie(cookie.Name, "otro")}), "PLAN", mensaje))
        Assert.Equal("¬El identificador de sesión no es válido", mensaje)
        HttpContext.Current = Nothing
    End Sub

    ''' <summary>
    ''' Writing one subkey must keep the subkeys that came with the request's cookie.
    ''' </summary>
    <Fact>
    Public Sub J7_writing_a_subkey_keeps_the_other_subkeys_the_browser_sent()
        Dim enviada As New HttpCookie("preferencias")
        enviada.Values("idioma") = "es"
        Dim pag As UI.Page = Pagina(New cPeticion(), aCookies:={enviada})
        Try
            ' cUtilCookies reads the current context, which Pagina left set to this page.
            Assert.Equal("es", cUtilCookies.Leer("preferencias", "idioma"))
            cUtilCookies.Escribir("preferencias", "tema", "oscuro")
            Dim escrita As HttpCookie = pag.Response.Cookies("preferencias")
            Assert.Equal("es", escrita.Values("idioma"))
            Assert.Equal("oscuro", escrita.Values("tema"))
            ' Writing a cookie that already has subkeys without naming a subkey throws. xUnit's
            ' Assert.Throws needs the exact type, so it must be a plain Exception.
            Assert.Throws(Of Exception)(Sub() cUtilCookies.Escribir("preferencias", "simple"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Refreshing points every object in the session that holds a common area at Com. Clearing
    ''' keeps only the sign-in cookie and the global variables.
    ''' </summary>
    <Fact>
    Public Sub J7_session_upkeep_keeps_the_sign_in_and_drops_the_rest()
        Dim sesion As HttpSessionStateContainer = NuevaSesion()
        Dim pag As UI.Page = Pagina(New cPeticion(), sesion)
        Try
            ' The token starts with no common area (Nothing), so Assert.Same proves that the
            ' refresh set it.
            Dim token As New _Apunte.cToken(Nothing, "x")
            pag.Session(cAppVSession.VariablesGlobales) = Com
            pag.Session(cAppVSession.CustomCookie) = "123"
            pag.Session("token") = token
            pag.Session(cAppVSession.TmpVSession) = "temporal"
            cAppVSession.RefrescarTodosLosCcomEnLasVariablesDeSesion(pag, Com)
            Assert.Same(Com, token.MiCom)

            cAppVSession.LimpiarTodasLasVariablesDeSesion(pag)
            ' The keys are sorted ordinally, so the check does not depend on the session's own
            ' order; the expected array is written in that order.
            Assert.Equal({cAppVSession.CustomCookie, cAppVSession.VariablesGlobales}, pag.Session.Keys.Cast(Of String)().OrderBy(Function(k) k, StringComparer.Ordinal).ToArray())
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The cleaner drops tracked variables older than the timeout that ExtractTimeOut reads from
    ''' the settings, and it drops them when another variable is registered.
    ''' </summary>
    <Fact>
    Public Sub J7_the_cleaner_removes_the_session_variables_past_their_time()
        Dim sesion As HttpSessionStateContainer = NuevaSesion()
        Dim pag As UI.Page = Pagina(New cPeticion(), sesion)
        Try
            ' The cleaner is used on its own, so registering is what runs the clean-up here.
            Dim limpiador As New cLimpiarVariablesDeSesionEnDesuso(cLimpiarVariablesDeSesionEnDesuso.ExtractTimeOut(Com))
            For Each clave As String In {"vieja1", "vieja2", "nueva"}
                pag.Session(clave) = clave
            Next
            limpiador.RegistraVariableDeSesion("vieja1", pag)
            limpiador.RegistraVariableDeSesion("vieja2", pag)
            For Each clave As String In {"vieja1", "vieja2"}
                ' Each entry's DT is its last use; 26 minutes back puts both past the timeout.
                CType(limpiador.VariablesDeSesion(clave), cLimpiarVariablesDeSesionEnDesuso.cItem).DT = Date.Now.AddMinutes(-26)
            Next
            ' Registering "nueva" clears both old entries from the session and from the cleaner,
            ' leaving one tracked key.
            limpiador.RegistraVariableDeSesion("nueva", pag)
            Assert.Equal({"nueva"}, pag.Session.Keys.Cast(Of String)().ToArray())
            Assert.Equal(1, limpiador.VariablesDeSesion.Count)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Inserting SEGURIDAD_CUSTOMICSESSIONID makes the form page require the session cookie. A
    ''' session that lacks it gets the sign-in page (FormDefault); once the option is deleted, the
    ''' same request shows the form.
    ''' </summary>
    <Fact>
    Public Sub J7_with_the_session_cookie_required_a_page_sends_a_session_without_it_to_sign_in()
        Com.BaseDatos.Ejecutar("INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR) VALUES ('SEGURIDAD_CUSTOMICSESSIONID', true, '')")
        Try
            ' Sesion gives a signed-in session that does not have the custom cookie.
            Assert.Contains("id=""FormDefault""", [Get]("/WFFormulario.aspx?form=ej_ficha.ficha&id=1", Sesion()))
        Finally
            Com.BaseDatos.Ejecutar("DELETE FROM SYS_OPCION WHERE CLAVE = 'SEGURIDAD_CUSTOMICSESSIONID'")
        End Try
        Assert.Contains("id=""FormWFFormulario""", [Get]("/WFFormulario.aspx?form=ej_ficha.ficha&id=1", Sesion()))
    End Sub

    ''' <summary>
    ''' The form page registers its form with the session's cleaner and embeds a keep-alive frame;
    ''' loading that frame renews the form's time.
    ''' </summary>
    <Fact>
    Public Sub J7_a_form_page_puts_its_form_in_the_cleaners_care_and_its_keep_alive_renews_it()
        ' The key is "WFFormulario_", then the form with "." turned into "_", then "_" and the id:
        ' ej_ficha.ficha and 1 give WFFormulario_ej_ficha_ficha_1.
        Const CLAVE As String = "WFFormulario_ej_ficha_ficha_1"
        Dim sesion As HttpSessionStateContainer = NuevaSesion()
        Dim limpiador As New cLimpiarVariablesDeSesionEnDesuso(cLimpiarVariablesDeSesionEnDesuso.ExtractTimeOut(Com))
        Try
            Dim previa As UI.Page = Pagina(New cPeticion(), sesion)
            ' The first run only stores Com and the cleaner in the session that the form page will
            ' find there.
            previa.Session(cAppVSession.VariablesGlobales) = Com
            previa.Session(cAppVSession.Cleaner) = limpiador
            HttpContext.Current = Nothing
            Dim pag As UI.Page = Pagina(New cPeticion(aConsulta:="form=ej_ficha.ficha&id=1"), sesion, aPagina:=New WFFormulario())
            ' The iframe sits inside a div of the form, which is why the search looks two levels
            ' below the form.
            Dim marco As UI.HtmlControls.HtmlGenericControl = pag.Form.Controls.OfType(Of UI.HtmlControls.HtmlGenericControl)().SelectMany(Function(d) d.Controls.OfType(Of UI.HtmlControls.HtmlGenericControl)()).Single(Function(f) f.TagName = "iframe")
            Assert.Equal("./WFKeepThisAlive.aspx?check=" & CLAVE, marco.Attributes("src"))
            ' Moving the time 20 minutes back shows that the keep-alive sets it anew rather than
            ' leaving it.
            CType(limpiador.VariablesDeSesion(CLAVE), cLimpiarVariablesDeSesionEnDesuso.cItem).DT = Date.Now.AddMinutes(-20)
            HttpContext.Current = Nothing

            Pagina(New cPeticion(aConsulta:="check=" & CLAVE), sesion, aPagina:=New WFKeepThisAlive())
            ' After the keep-alive page, the entry's time is within the last minute.
            Assert.True(CType(limpiador.VariablesDeSesion(CLAVE), cLimpiarVariablesDeSesionEnDesuso.cItem).DT > Date.Now.AddMinutes(-1))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ten rounds of a signed-in form page plus a refused sign-in may leave at most three more
    ''' connections than before.
    ''' </summary>
    <Fact>
    Public Sub J7_signed_in_sessions_keep_no_database_connection_between_their_requests()
        Const CONEXIONES As String = "SELECT COUNT(*) FROM pg_stat_activity WHERE datname = current_database()"
        Dim antes As Integer = CInt(Com.BaseDatos.Escalar(CONEXIONES))
        For i As Integer = 1 To 10
            ' Each round signs in a new session, and the page must show the form's name field.
            Assert.Contains("TXT_ej_ficha_ficha__nombre", [Get]("/WFFormulario.aspx?form=ej_ficha.ficha&id=1", Sesion()))
            ' a refused sign-in leaves no connection either
            Assert.Throws(Of InvalidOperationException)(Function() Sesion("admin", "mala"))
        Next
        Assert.True(CInt(Com.BaseDatos.Escalar(CONEXIONES)) <= antes + 3)
        Sesion()
    End Sub

#End Region

    ''' <summary>
    ''' xUnit disposes each test's instance, so the connection that Com opened for the test is
    ''' closed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Com.BaseDatos.Cerrar()
    End Sub

    ''' <summary>
    ''' The appSettings of App.config, read from the file: once System.Web's runtime has started in
    ''' this process, Mono answers ConfigurationManager.AppSettings from its web configuration,
    ''' which has none.
    ''' </summary>
    Private Shared ReadOnly Ajustes As Specialized.NameValueCollection = LeerAjustes()

    ''' <summary>
    ''' Reads the add elements of appSettings straight from the test's configuration file; when a
    ''' key is repeated, the last one wins.
    ''' </summary>
    Private Shared Function LeerAjustes() As Specialized.NameValueCollection
        Dim doc As New System.Xml.XmlDocument()
        doc.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        Dim res As New Specialized.NameValueCollection()
        For Each n As System.Xml.XmlElement In doc.SelectNodes("/configuration/appSettings/add")
            res(n.GetAttribute("key")) = n.GetAttribute("value")
        Next
        Return res
    End Function

    ''' <summary>
    ''' Each call starts the program's engine from the settings and opens a new common area; a
    ''' failed start throws with the engine's message.
    ''' </summary>
    Private Shared Function Bd() As _Apunte.cComunArea
        Dim mensaje As String = String.Empty
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes, mensaje)
        If com Is Nothing Then Throw New InvalidOperationException(mensaje)
        Return com
    End Function

    ''' <summary>
    ''' WSPlan_JSON_Login: aSesion 1 keeps the sign-in in the session of aCookies.
    ''' </summary>
    Private Shared Function Entrar(ByVal aUsuario As String, ByVal aPassword As String, Optional ByVal aSesion As Integer = 0, Optional ByVal aCookies As CookieContainer = Nothing) As String
        ' The JSON is built by concatenation, and parametro3 carries aSesion. The True argument
        ' sends it as JSON, where the SOAP call at 548 passes False with a form body.
        Return Post("/WSPlan.asmx/WSPlan_JSON_Login", "{""parametro1"":""" & aUsuario & """,""parametro2"":""" & aPassword & """,""parametro3"":" & aSesion & ",""app"":"""",""idioma"":""es""}", True, aCookies)
    End Function

    ''' <summary>
    ''' The token is 64 lower-case hex characters in strValue. With no match the test fails, showing
    ''' the whole answer.
    ''' </summary>
    Private Shared Function ClaveDe(ByVal aRespuesta As String) As String
        Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(aRespuesta, """strValue"":""([0-9a-f]{64})""")
        Assert.True(m.Success, aRespuesta)
        Return m.Groups(1).Value
    End Function

    Private Shared Function Info(ByVal aToken As String) As String
        Return Post("/WSPlan.asmx/WSPlan_GetInfo", "{""aControlInfo"":""" & aToken & """,""parametro2"":"""",""parametro3"":0,""app"":"""",""idioma"":""es""}")
    End Function

    Private Shared Function Auth(ByVal aUsuario As String, ByVal aPassword As String) As String
        Return Post("/WSAspx.asmx/Auth", "{""aUsuario"":""" & aUsuario & """,""aPassword"":""" & aPassword & """}")
    End Function

    ''' <summary>
    ''' Runs aPrueba with only the authenticator aClave on (Nothing: none), and puts the options
    ''' ASPX_DEF… back as they were.
    ''' </summary>
    Private Sub ConAutenticador(ByVal aClave As String, ByVal aPrueba As Action)
        ' The condition catches every ASPX_DEF option except ASPX_DEFAULT_PLAN_ALIAS, which shares
        ' the prefix but is not an authenticator.
        Const DE_AUTENTICADOR As String = "CLAVE LIKE 'ASPX_DEF%' AND CLAVE <> 'ASPX_DEFAULT_PLAN_ALIAS'"
        ' The enabled flag of each option is saved before any change, so that the Finally can
        ' write back each one.
        Dim antes As Data.DataTable = Com.BaseDatos.Tabla("SELECT CLAVE, HABILITADO FROM SYS_OPCION WHERE " & DE_AUTENTICADOR)
        ' HABILITADO becomes the comparison itself: true only for the option aClave. With Nothing
        ' the empty string matches no key, so all are turned off.
        Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = (CLAVE = @p0) WHERE " & DE_AUTENTICADOR, If(aClave, String.Empty))
        Try
            aPrueba()
        Finally
            For Each r As Data.DataRow In antes.Rows
                Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = @p0 WHERE CLAVE = @p1", r("HABILITADO"), r("CLAVE"))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Runs aPrueba with the option aClave on and worth aValor, and puts it back as it was.
    ''' </summary>
    Private Sub ConOpcion(ByVal aClave As String, ByVal aValor As String, ByVal aPrueba As Action)
        ' The option's row must already exist: the update would change nothing otherwise, and the
        ' restore reads the first saved row.
        Dim antes As Data.DataTable = Com.BaseDatos.Tabla("SELECT HABILITADO, VALOR FROM SYS_OPCION WHERE CLAVE = @p0", aClave)
        Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = true, VALOR = @p0 WHERE CLAVE = @p1", aValor, aClave)
        Try
            aPrueba()
        Finally
            Com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = @p0, VALOR = @p1 WHERE CLAVE = @p2", antes.Rows(0)("HABILITADO"), antes.Rows(0)("VALOR"), aClave)
        End Try
    End Sub

    ''' <summary>
    ''' The signature, with the key of agarcia (stubs/Certificados/agarcia.key: RSA, SHA-1 of the
    ''' UTF-16 text), of the cookie that CookieDeLaIntranet("agarcia") makes up to its last "#".
    ''' </summary>
    Private Const FIRMA_AGARCIA As String = "RlH2rXpQ0eQH35tcgiw5VxBYe0DVLrhoIFobJp27KNHXYItzUIWM7mQWtdXyDDg2p95vmub+G7Z5N0E9fB0BC4UqatnEmYR33WonAOOWAks0UDXJCptTQMg8tbD+mxiyXMpyhr0N/Yabe1IStBrDGt74yk9MDmj+dxTO//B1qg3nGkwBJDCDuWH83eoCluGUdwmdHIRNYMiSNJEaxio9IpAg8bXqSCv2tgCz3TNzFOCNtbOYnEbOuMhDpcLgDboDyXh5hHGmgGEQhKnUIpciVi9BbILYzn0PDqvmGGx6VCb/2sVTTPaqW6cV/iAxePGWgqZTJJBo0sh7tT3EZGh4iQ=="

    ''' <summary>
    ''' The cookie NewUniversalCookie that the intranet gives agarcia (fields separated by "#": its
    ''' session, address, expiry, header, body, issuer, address, user, issuer, company and
    ''' signature), with aUsuarioDelCuerpo as the user of its body.
    ''' </summary>
    Private Shared Function CookieDeLaIntranet(ByVal aUsuarioDelCuerpo As String, Optional ByVal aEmisor As String = "INTRANET", Optional ByVal aUsuarioCorp As String = "EMPRESA") As HttpCookie
        ' The body is the user XML in Base64, and its user and alias are both aUsuarioDelCuerpo.
        ' The constant signature matches only the text made with the defaults and "agarcia", so
        ' any other argument gives a cookie whose signature does not fit.
        Dim cuerpo As String = Convert.ToBase64String(Encoding.ASCII.GetBytes("<cookie><definitionName>NewUniversalCookie</definitionName><userID>" & aUsuarioDelCuerpo & "</userID><alias>" & aUsuarioDelCuerpo & "</alias><name>Ana Garcia Lopez</name><userCorp>" & aUsuarioCorp & "</userCorp><localEmitter>INTRANET</localEmitter></cookie>"))
        ' The body appears twice, as the header and the body fields; aEmisor fills the issuer
        ' field that follows them.
        Dim campos As String() = {"-", "127.0.0.1", "4102444800000", "NUC1", "-", cuerpo, cuerpo, aEmisor, "127.0.0.1", "agarcia", "INTRANET", "EMPRESA"}
        ' The signature follows the last "#", after the signed text.
        Return New HttpCookie("NewUniversalCookie", String.Join("#", campos) & "#" & FIRMA_AGARCIA)
    End Function

    ''' <summary>
    ''' The contract that the token of a WSPlan answer signs in.
    ''' </summary>
    Private Function ContratoDe(ByVal aRespuesta As String) As Integer
        ' Fails in ClaveDe when the answer carries no token.
        Return CInt(Com.BaseDatos.Escalar("SELECT IDCONTRATO FROM SYS_TOKEN WHERE CLAVE = @p0", ClaveDe(aRespuesta)))
    End Function

    ''' <summary>
    ''' The highest log id, or 0 on an empty log. Queries then look only at rows above it.
    ''' </summary>
    Private Function UltimoLog() As Long
        Return CLng(Com.BaseDatos.Escalar("SELECT COALESCE(MAX(ID), 0) FROM SYS_LOG"))
    End Function

    ''' <summary>
    ''' Empty when ConexionBD names no Database.
    ''' </summary>
    Private Shared Function BaseDeDatos() As String
        Return RegularExpressions.Regex.Match(Ajustes("ConexionBD"), "Database=([^;]+)").Groups(1).Value
    End Function

    ''' <summary>
    ''' WSPlan_JSON_Login with no name typed, from a browser that sends the Windows credentials
    ''' (aCuenta: DOMINIO\alias) as the server asks; a refusal of the server is its status code.
    ''' </summary>
    Private Shared Function EntrarComoWindows(ByVal aCuenta As String, ByVal aPassword As String) As String
        ' Redirects are not followed, so a redirect's status code comes back to the caller instead
        ' of the page it points to.
        Dim req As HttpWebRequest = CType(WebRequest.Create(Host & "/WSPlan.asmx/WSPlan_JSON_Login"), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/json; charset=utf-8"
        req.AllowAutoRedirect = False
        ' The Basic header goes with the first request, with no challenge first, standing in for
        ' the Windows credentials.
        req.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(aCuenta & ":" & aPassword))
        Dim datos As Byte() = Encoding.UTF8.GetBytes("{""parametro1"":"""",""parametro2"":"""",""parametro3"":0,""app"":"""",""idioma"":""es""}")
        Using s As Stream = req.GetRequestStream()
            s.Write(datos, 0, datos.Length)
        End Using
        Try
            Using r As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), lector As New StreamReader(r.GetResponseStream())
                ' Any success other than 200 is also answered as its status code.
                Return If(r.StatusCode = HttpStatusCode.OK, lector.ReadToEnd(), CInt(r.StatusCode).ToString())
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' A refusal throws WebException; its response carries the status code, which is
            ' answered as text.
            Using r As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Return CInt(r.StatusCode).ToString()
            End Using
        End Try
    End Function

    ''' <summary>
    ''' The sign-in of the start page with no name typed (Default.aspx: GetApropiateAutenticador
    ''' of the kind in force, then Autenticar_), on a request of its own in this process; the
    ''' common area it leaves (MiContratoId 0: refused, with aAutenticador saying why).
    ''' </summary>
    Private Shared Function EntrarDesdeLaPagina(ByVal aTipo As String, ByVal aPeticion As cPeticion, Optional ByRef aAutenticador As _UtilWS.cAutenticador = Nothing, Optional ByVal aSesion As HttpSessionStateContainer = Nothing, Optional ByVal aCookies As HttpCookie() = Nothing, Optional ByVal aUsuarioWindows As String = Nothing) As _Apunte.cComunArea
        ' Uses a common area of its own, separate from Com, so the refusal or the contract it
        ' leaves can be read alone.
        Dim com As _Apunte.cComunArea = Bd()
        Try
            Dim pag As UI.Page = Pagina(aPeticion, aSesion, aCookies, aUsuarioWindows)
            Dim mensaje As String = String.Empty
            ' The authenticator is the one for aTipo. It gets this common area before it
            ' authenticates into it.
            aAutenticador = _UtilWS.cAutenticador.GetApropiateAutenticador(aTipo, Nothing, mensaje)
            aAutenticador.MiCom = com
            ' Empty name and password, so the authenticator reads the person from the request, its
            ' server variables, cookies or user.
            aAutenticador.Autenticar_(String.Empty, String.Empty, com, pag.Request.ServerVariables, "PLANWEB", "Default.aspx:", "¬Default")
            Return com
        Finally
            ' Runs even when the sign-in throws, so the context and the connection never leak;
            ' MiContratoId stays readable after the close.
            HttpContext.Current = Nothing
            com.BaseDatos.Cerrar()
        End Try
    End Function

    ''' <summary>
    ''' A request to the program in this process, as the server hands it over (HttpWorkerRequest):
    ''' Default.aspx from 127.0.0.1, with the client certificate (DER) and CERT_FLAGS that IIS gives
    ''' (1 present, 3 present but not issued by a trusted authority). What the program answers is
    ''' dropped.
    ''' </summary>
    Private Class cPeticion
        Inherits HttpWorkerRequest

        ''' <summary>
        ''' The certificate, the CERT_FLAGS text and the query of this request, all fixed at
        ''' construction.
        ''' </summary>
        Private ReadOnly pCertificado As X509Certificate2
        Private ReadOnly pBanderas As String
        Private ReadOnly pConsulta As String

        Public Sub New(Optional ByVal aCertificado As X509Certificate2 = Nothing, Optional ByVal aBanderas As String = "0", Optional ByVal aConsulta As String = "")
            pCertificado = aCertificado
            pBanderas = aBanderas
            pConsulta = aConsulta
        End Sub

        ''' <summary>
        ''' Answers only the three certificate variables; every other server variable is Nothing.
        ''' </summary>
        Public Overrides Function GetServerVariable(ByVal name As String) As String
            Select Case name
                Case "CERT_FLAGS" : Return pBanderas
                Case "CERT_SUBJECT" : Return If(pCertificado Is Nothing, String.Empty, pCertificado.Subject)
                Case "CERT_ISSUER" : Return If(pCertificado Is Nothing, String.Empty, pCertificado.Issuer)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' With no certificate the bytes are empty, not Nothing.
        ''' </summary>
        Public Overrides Function GetClientCertificate() As Byte()
            Return If(pCertificado Is Nothing, New Byte() {}, pCertificado.RawData)
        End Function

        ''' <summary>
        ''' Taken from the certificate given to the constructor, so a request made without one must
        ''' not be asked for it.
        ''' </summary>
        Public Overrides Function GetClientCertificateValidFrom() As Date
            Return pCertificado.NotBefore
        End Function

        Public Overrides Function GetClientCertificateValidUntil() As Date
            Return pCertificado.NotAfter
        End Function

        Public Overrides Function GetUriPath() As String
            Return "/Default.aspx"
        End Function

        Public Overrides Function GetFilePath() As String
            Return "/Default.aspx"
        End Function

        Public Overrides Function GetAppPath() As String
            Return "/"
        End Function

        ''' <summary>
        ''' Maps a virtual path onto the test output directory, where the application is rooted.
        ''' </summary>
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function

        Public Overrides Function GetQueryString() As String
            Return pConsulta
        End Function

        ''' <summary>
        ''' The path is always /Default.aspx; the query is added only when there is one.
        ''' </summary>
        Public Overrides Function GetRawUrl() As String
            Return "/Default.aspx" & If(pConsulta = String.Empty, String.Empty, "?" & pConsulta)
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return "GET"
        End Function

        Public Overrides Function GetHttpVersion() As String
            Return "HTTP/1.1"
        End Function

        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function

        Public Overrides Function GetRemotePort() As Integer
            Return 50000
        End Function

        Public Overrides Function GetLocalAddress() As String
            Return "127.0.0.1"
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function

        ''' <summary>
        ''' The status, headers and body the program sends are all discarded here.
        ''' </summary>
        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        End Sub

        Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        End Sub

        Public Overrides Sub EndOfRequest()
        End Sub

    End Class

    ''' <summary>
    ''' A new in-process session that uses cookies: 24 characters of a new GUID as its id, a
    ''' 20-minute timeout, marked new and writable.
    ''' </summary>
    Private Shared Function NuevaSesion() As HttpSessionStateContainer
        Return New HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
    End Function

    ''' <summary>
    ''' The page of aPeticion as the server runs it (aPagina, an empty one when Nothing), current
    ''' in this thread, with the session aSesion (a new one when Nothing), the cookies aCookies the
    ''' browser sends and the Windows user (DOMINIO\alias) the server authenticated.
    ''' </summary>
    Private Shared Function Pagina(ByVal aPeticion As cPeticion, Optional ByVal aSesion As HttpSessionStateContainer = Nothing, Optional ByVal aCookies As HttpCookie() = Nothing, Optional ByVal aUsuarioWindows As String = Nothing, Optional ByVal aPagina As UI.Page = Nothing) As UI.Page
        ' The application of the requests: the root of a site here, without a web.config.
        If HttpRuntime.AppDomainAppVirtualPath Is Nothing Then
            ' HttpRuntime reads the application's virtual and physical paths from these AppDomain
            ' values. They are set once, as the root mapped onto the output directory.
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        End If
        Dim ctx As New HttpContext(aPeticion)
        ' Cookies are added to the request, as if the browser had sent them.
        For Each c As HttpCookie In If(aCookies, New HttpCookie() {})
            ctx.Request.Cookies.Add(c)
        Next
        SessionStateUtility.AddHttpSessionStateToContext(ctx, If(aSesion, NuevaSesion()))
        ' A Negotiate identity makes the request look authenticated by Windows as aUsuarioWindows.
        If aUsuarioWindows IsNot Nothing Then ctx.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(aUsuarioWindows, "Negotiate"), New String() {})
        Dim pag As UI.Page = If(aPagina, New UI.Page())
        ctx.Handler = pag
        HttpContext.Current = ctx
        ' Runs the page's whole lifecycle at once. The context stays current afterwards, so
        ' callers read the response and then clear it.
        pag.ProcessRequest(ctx)
        Return pag
    End Function

    ''' <summary>
    ''' Loads the named certificate's PEM file from stubs/Certificados.
    ''' </summary>
    Private Shared Function Certificado(ByVal aNombre As String) As X509Certificate2
        Return New X509Certificate2(File.ReadAllBytes(Path.Combine(Certificados, aNombre & ".pem")))
    End Function

End Class
