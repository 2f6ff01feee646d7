Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes
Imports _UtilWS

''' <summary>
''' The start page (Default.aspx, registered in web.config): it brings up the common area from
''' web.config (cMotorDeArranque), checks the licence (cCheckLc; nothing goes on without it), and
''' signs the person in through the authenticator the settings put in force (the first ASPX_DEF…
''' setting that is on, else the program's own alias and password): with the form (name, password
''' and, with option SEGURIDAD_CAPTCHA, the captcha) or, for the certificate, the Windows user, the
''' intranet cookie and the bank's token, straight away. A token in the address (tk=…) signs in its
''' contract and runs its action (cTokenW). The signed-in session keeps the common area
''' (VariablesGlobales) and goes to the home page (option CONFIG_PAGINA_DE_INICIO).
''' </summary>
Public Class [Default]
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Aux As New cDefaultAux_
    Protected Formulario As HtmlForm
    Protected PanelEntrada As Panel
    Protected LblUsuario As Label
    Protected TxtUsuario As TextBox
    Protected LblPassword As Label
    Protected TxtPassword As TextBox
    Protected DivCaptcha As HtmlGenericControl
    Protected TxtCaptcha As TextBox
    Protected BtnEntrar As Button
    Protected DivMensajeError As HtmlGenericControl
    Protected PanelBienvenida As Panel
    Protected LblBienvenida As Label
    Protected Captcha As cCaptcha = Nothing

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html><head><meta charset=""utf-8""/><title>PLAN</title>"))
        Controls.Add(cScriptCliente.Cabecera(Me))
        Controls.Add(New LiteralControl("</head><body id=""MyBody"">"))
        Formulario = New HtmlForm() With {.ID = "FormDefault"}
        Controls.Add(Formulario)
        Controls.Add(New LiteralControl("</body></html>"))

        DivMensajeError = New HtmlGenericControl("div") With {.ID = "DivMensajeError"}
        DivMensajeError.Attributes("class") = "PWMensajeError"
        Formulario.Controls.Add(DivMensajeError)

        PanelEntrada = New Panel() With {.ID = "PanelEntrada"}
        Formulario.Controls.Add(PanelEntrada)
        LblUsuario = New Label() With {.ID = "LblUsuario", .AssociatedControlID = "TxtUsuario"}
        TxtUsuario = New TextBox() With {.ID = "TxtUsuario"}
        LblPassword = New Label() With {.ID = "LblPassword", .AssociatedControlID = "TxtPassword"}
        TxtPassword = New TextBox() With {.ID = "TxtPassword", .TextMode = TextBoxMode.Password}
        DivCaptcha = New HtmlGenericControl("div") With {.ID = "PWDefault_Captcha", .Visible = False}
        TxtCaptcha = New TextBox() With {.ID = "TxtCaptcha"}
        DivCaptcha.Controls.Add(TxtCaptcha)
        BtnEntrar = New Button() With {.ID = "BtnEntrar"}
        AddHandler BtnEntrar.Click, AddressOf BtnEntrar_Click
        For Each c As Control In New Control() {LblUsuario, TxtUsuario, New LiteralControl("<br/>"), LblPassword, TxtPassword, New LiteralControl("<br/>"), DivCaptcha, BtnEntrar}
            PanelEntrada.Controls.Add(c)
        Next

        PanelBienvenida = New Panel() With {.ID = "PanelBienvenida", .Visible = False}
        LblBienvenida = New Label() With {.ID = "LblBienvenida"}
        PanelBienvenida.Controls.Add(LblBienvenida)
        Formulario.Controls.Add(PanelBienvenida)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Aux.App = If(Request.QueryString("app"), String.Empty)

        Dim Mensaje As String = String.Empty
        Dim Motor As New cMotorDeArranque()
        Aux.pb_Com = Motor.ArrancarDesdeWebConfig(ConfigurationManager.AppSettings, Mensaje)
        If Aux.pb_Com Is Nothing Then
            PanelEntrada.Visible = False
            MostrarError(If(String.IsNullOrEmpty(Mensaje), "No se ha podido abrir la base de datos", Mensaje))
            Return
        End If
        Dim Com As cComunArea = Aux.pb_Com
        Com.MiSesionId = Session.SessionID

        ' The licence comes first: without it nothing of the program is offered.
        If Not LicenciaValida() Then
            PanelEntrada.Visible = False
            MostrarError("¬La licencia de la aplicación no es válida")
            Return
        End If

        LblUsuario.Text = Com.GetWord("¬Usuario")
        LblPassword.Text = Com.GetWord("¬Contraseña")
        BtnEntrar.Text = Com.GetWord("¬Entrar")
        If Com.Habilitado("SEGURIDAD_CAPTCHA") Then
            DivCaptcha.Visible = True
            Captcha = New cCaptcha()
            For Each Script As String In {"js/jquery.plugin.min.js", "js/jquery.realperson.min.js"}
                ClientScript.RegisterClientScriptInclude(Script, Script)
            Next
            ClientScript.RegisterStartupScript(Me.GetType(), "PWCaptcha", Captcha(Com.GetWord("¬Otra imagen"), TxtCaptcha.ClientID), True)
        End If

        Dim Token As String = Request.QueryString("tk")
        If Not IsPostBack AndAlso Not String.IsNullOrEmpty(Token) Then
            If EntrarConToken(Token) Then Return
        End If

        Dim Tipo As String = TipoConfigurado()
        If cAutenticador.TiposSinFormulario.Contains(Tipo) OrElse Tipo = cAutenticador.ASPX_DEFBC Then
            PanelEntrada.Visible = False
            If Not IsPostBack Then Entrar(Tipo, String.Empty, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The licence check of the program (cCheckLc). Any failure of the check is a refusal.
    ''' </summary>
    Protected Function LicenciaValida() As Boolean
        Try
            Dim Lc As New cCheckLc()
            Return Lc.Check(Aux.pb_Com, Me)
        Catch ex As Exception
            Aux.pb_Com.Log("Licencia: " & ex.Message, "ERROR", "Default.aspx")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The authenticator in force: the first of cAutenticador.TiposConfigurables that is on
    ''' (options and appSettings), else the program's own (ASPX_DEFAULT).
    ''' </summary>
    Protected Function TipoConfigurado() As String
        For Each Tipo As String In cAutenticador.TiposConfigurables
            If Aux.pb_Com.Habilitado(Tipo) Then Return Tipo
        Next
        Return cAutenticador.ASPX_DEFAULT
    End Function

    Protected Sub BtnEntrar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Aux.pb_Com Is Nothing Then Return
        If Captcha IsNot Nothing Then
            Captcha.HashValue = Request.Form(TxtCaptcha.UniqueID & "Cap")
            If Not Captcha.ValidarCaptcha(TxtCaptcha.Text) Then
                MostrarError("¬El texto de la imagen no es correcto")
                Return
            End If
        End If
        Entrar(TipoConfigurado(), TxtUsuario.Text.Trim(), TxtPassword.Text)
    End Sub

    ''' <summary>
    ''' Signs the person in through the authenticator of kind aTipo.
    ''' </summary>
    Protected Function Entrar(ByVal aTipo As String, ByVal aUsuario As String, ByVal aPassword As String) As Boolean
        Dim Com As cComunArea = Aux.pb_Com
        Dim Mensaje As String = String.Empty
        Dim Autenticador As cAutenticador = cAutenticador.GetApropiateAutenticador(aTipo, ConfigurationManager.AppSettings, Mensaje)
        If Autenticador Is Nothing Then
            MostrarError(Mensaje)
            Return False
        End If
        Dim Desde As String = cAutenticador.AccesComesFrom.UserWeb
        Dim Datos As String = "Default.aspx:" & aUsuario
        Const Lugar As String = "¬Default"

        If TypeOf Autenticador Is cAutenticador_TALNEREX Then
            ' The Windows user: proved, created or brought up to date as the settings ask
            ' (ASPX_DEFAUTOALTA, ASPX_DEFAUTOACT) and signed in.
            Dim Windows As cAutenticador_TALNEREX = CType(Autenticador, cAutenticador_TALNEREX)
            Windows.MiCom = Com
            Windows.Pag = Me
            If Not Windows.Autenticar(Mensaje) OrElse Not Windows.CrearUsuario(Mensaje) Then
                MostrarError(Mensaje)
                Return False
            End If
            If Not Windows.CompletarEntrada(Windows.ValidUser, String.Empty, True, Desde, Datos, Lugar) Then
                MostrarError(Windows.MensajeError)
                Return False
            End If
            If Not Windows.ActualizarUsuario(Mensaje) Then
                MostrarError(Mensaje)
                Return False
            End If
        Else
            Autenticador.MiCom = Com
            If Not Autenticador.Autenticar_(aUsuario, aPassword, Com, Request.ServerVariables, Desde, Datos, Lugar) Then
                MostrarError(Autenticador.MensajeError)
                Return False
            End If
            ' The authenticators that only prove who it is (an outside service, the bank's token)
            ' leave the person to be signed in here.
            If Not Autenticador.CompletarEntradaSiFalta(Com, aUsuario, Desde, Datos, Lugar) Then
                MostrarError(Autenticador.MensajeError)
                Return False
            End If
        End If

        Aux.Log = New cLogin(Com, Request)
        Aux.Log.Ultimo_Login = If(String.IsNullOrEmpty(aUsuario), Com.MiNombre, aUsuario)
        Dim Modo As cToken.TiposDeAutenticacion = If(aTipo = cAutenticador.ASPX_DEFANAVWIN, cToken.TiposDeAutenticacion.Login_Windows, cToken.TiposDeAutenticacion.Login_Manual)
        Com.MiToken = cToken.CrearToken(Com, CInt(Com.MiContratoId).ToString(), Modo, True, False, 0)
        SesionIniciada(Aux.Log.Ultimo_Login)
        Return True
    End Function

    ''' <summary>
    ''' A token in the address: one to sign in with (Login_Manual, Login_Windows) only brings the
    ''' person to the form; the others sign in their contract and run what they carry. False when
    ''' the page is to go on with the form.
    ''' </summary>
    Protected Function EntrarConToken(ByVal aClave As String) As Boolean
        Dim Com As cComunArea = Aux.pb_Com
        Dim Tk As New cTokenW(Com, aClave)
        If Not Tk.EsValido Then
            MostrarError("¬El token no es válido o ha caducado")
            Return False
        End If
        If Tk.Autenticar = cToken.TiposDeAutenticacion.Login_Manual OrElse Tk.Autenticar = cToken.TiposDeAutenticacion.Login_Windows Then Return False

        Com.BuscarDatosGenerales_ConIdContrato(CInt(Tk.IdContrato))
        Com.CargarConfiguracionYVisibilidades(ConfigurationManager.AppSettings, False)
        Com.MiToken = Tk.ClaveToken
        Aux.pToken = Tk
        GuardarSesion()
        Com.Log("Token " & Tk.Autenticar.ToString(), "LOGIN", "Default.aspx")
        Dim Mensaje As String = String.Empty
        If Not Tk.EjecutarAccionToken(Mensaje, Me) Then
            If String.IsNullOrEmpty(Mensaje) Then
                SesionIniciada(Com.MiNombre)
            Else
                MostrarError(Mensaje)
            End If
        End If
        PanelEntrada.Visible = False
        Return True
    End Function

    ''' <summary>
    ''' The session keeps the signed-in common area; the access is recorded by the register of
    ''' option REGACCESOS (cRegistradorDeAccesos), and the person goes to the home page.
    ''' </summary>
    Protected Sub SesionIniciada(ByVal aUsuario As String)
        Dim Com As cComunArea = Aux.pb_Com
        GuardarSesion()
        Dim Registrador As cRegistradorDeAccesos = cRegistradorDeAccesos.GetApropiateRegistrador(Com.Get_ConfigValue2("REGACCESOS"), Com)
        If Registrador IsNot Nothing Then
            Dim Mensaje As String = String.Empty
            If Not Registrador.RegistrarAcceso(Mensaje, Me, aUsuario, Com.MiNombre) Then Com.Log("Registro de accesos: " & Mensaje, "ERROR", "Default.aspx", aUsuario)
        End If

        DivMensajeError.InnerText = String.Empty
        PanelEntrada.Visible = False
        Dim Inicio As String = Com.Get_ConfigValue2("CONFIG_PAGINA_DE_INICIO")
        If Not String.IsNullOrEmpty(Inicio) Then
            Com.AniadirURLHabitualParaControlDeCredenciales(Inicio)
            Response.Redirect(Inicio, False)
            Return
        End If
        PanelBienvenida.Visible = True
        LblBienvenida.Text = Com.GetWord("¬Bienvenido") & ", " & Com.MiNombre
    End Sub

    ''' <summary>
    ''' The session of a sign-in: the variables of an earlier one go, the signed-in common area is
    ''' kept (and handed to what stays), with the cleaner of the variables the pages keep and, with
    ''' option SEGURIDAD_CUSTOMICSESSIONID, the cookie the pages ask for (cUtilAdCookie).
    ''' </summary>
    Protected Sub GuardarSesion()
        Dim Com As cComunArea = Aux.pb_Com
        cAppVSession.LimpiarTodasLasVariablesDeSesion(Me)
        cAppVSession.RefrescarTodosLosCcomEnLasVariablesDeSesion(Me, Com)
        Session(cAppVSession.Cleaner) = New cLimpiarVariablesDeSesionEnDesuso(cLimpiarVariablesDeSesionEnDesuso.ExtractTimeOut(Com))
        Dim Mensaje As String = String.Empty
        If Com.Habilitado("SEGURIDAD_CUSTOMICSESSIONID") AndAlso Not cUtilAdCookie.Create(Com, Me, cAutenticador.AccesComesFrom.UserWeb, Mensaje) Then Com.Log("Cookie de sesión: " & Mensaje, "ERROR", "Default.aspx")
    End Sub

    Protected Sub MostrarError(ByVal aMensaje As String)
        Dim Texto As String = If(aMensaje, String.Empty)
        If Aux.pb_Com IsNot Nothing Then Texto = Aux.pb_Com.GetWord(Texto)
        DivMensajeError.InnerText = Texto
    End Sub

End Class
