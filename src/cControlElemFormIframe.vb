' Renders a page-design element as an absolutely or responsively sized iframe whose address comes
' from the element's on-load calculation. Calculo2URL runs that calculation and packs its URL,
' credentials and query parameters into an IframeInfo, whose fullUrl merges the parameters into
' the query string. When a user and password are present, AddControls_Generico leaves src empty
' and injects a script that posts with those credentials before pointing the iframe at the URL.
' cControlElementoEmbedApp extends this by adding two hidden inputs, passing their IDs to the
' embedded page as query parameters and reading their posted values back.
Imports System.Web.UI
Imports _Apunte
Imports _Comunes
Public Class cControlElementoIframe
    Inherits cControlElementoDiseno
    Protected pExtensionImagen As String = String.Empty
    ' Botones de selección de imagen
    Protected BtnNav As HtmlControls.HtmlImage = Nothing

    Protected AuthSRC As HtmlControls.HtmlGenericControl = Nothing

    ''' <summary>
    ''' Created once per instance; AddControls_Generico clears its children and reassigns its
    ''' attributes on every render.
    ''' </summary>
    Protected Contenedor As New HtmlControls.HtmlGenericControl("iframe")

    ''' <summary>
    ''' Sends a synchronous POST to the URL with the given user and password, then sets the iframe's
    ''' src to the same URL.
    ''' </summary>
    Public Const fScriptAuthEdIframeFunction As String =
"
 function loadIframe(iframeID,iframeURL,U,P){ 
  var req = new XMLHttpRequest(); 
  req.open('POST',iframeURL, false,U,P); 
  req.send(null); 
  var iFrameWin = document.getElementById(iframeID);
  iFrameWin.src = iframeURL;
}"
    ''' <summary>
    ''' The bracketed placeholders are replaced in AddControls_Generico with JavaScript-escaped
    ''' literals for the iframe ID, URL, user and password.
    ''' </summary>
    Public Const fScriptAuthEdIframeCall As String = "loadIframe([SUSTITUIRXIFRAMEID],[SUSTITUIRXIFRAMEURL],[SUSTITUIRXUSUARIO],[SUSTITUIRXPASSWORD]); "


    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control,
                                          Optional ByVal SoloLectura As Boolean = False,
                                          Optional ByVal Posicionar As Boolean = True,
                                          Optional ByVal IncluirLabel As Boolean = True,
                                          Optional ByVal TopBase As Integer = 0,
                                          Optional ByVal Topleft As Integer = 0,
                                          Optional ByVal EsVisible As Boolean = True)
        Dim InfoURL As IframeInfo
        Dim Script As String
        Dim ScriptParamLlamada As String
        Try
            Contenedor.Controls.Clear()
            If Posicionar Then
                Contenedor.Style("position") = "absolute"
                Contenedor.Style("top") = CStr(ControlTop + TopBase) & "px"
                Contenedor.Style("left") = CStr(ControlLeft + Topleft) & "px"
            End If
            DimensionarControl_ProporcionesAbsolutas()
            ' The same NombreControlUnico suffix also names the per-control call script, keeping
            ' several iframes on one page apart.
            Contenedor.ID = "DisIfrm_" & NombreControlUnico
            ElementoDiseno.AjaxJSInfoNombreControl = Contenedor.ID
            Contenedor.Attributes("name") = Contenedor.ID

            ' Nothing means there is no on-load calculation, it produced no result, or it failed;
            ' the control then renders as an empty logo box.
            InfoURL = Calculo2URL()

            If InfoURL IsNot Nothing Then
                Contenedor.Attributes("class") = " PWCajaElementoIframe " & CStr(IIf(cUtilCadena.IsNull(ElementoDiseno.CssClass_Actual), String.Empty, " " & ElementoDiseno.CssClass_Actual))
                MiCom.CrearCredencial(InfoURL.fullUrl, "")
                If InfoURL.UsarCredenciales Then
                    Contenedor.Attributes("src") = String.Empty
                    ' The shared function script has a fixed ID, so it is added only once per page
                    ' however many iframes use credentials.
                    If pPag.FindControl("fScriptAuthEdIframeFunction") Is Nothing Then
                        pPag.Controls.Add(cUtilMisc.fAux_Script(fScriptAuthEdIframeFunction, "fScriptAuthEdIframeFunction"))
                    End If
                    ScriptParamLlamada = fScriptAuthEdIframeCall.Replace("[SUSTITUIRXIFRAMEID]", cUtilCadena.Str2JavascriptParametro(Contenedor.ID))
                    ScriptParamLlamada = ScriptParamLlamada.Replace("[SUSTITUIRXIFRAMEURL]", cUtilCadena.Str2JavascriptParametro(InfoURL.fullUrl))
                    ScriptParamLlamada = ScriptParamLlamada.Replace("[SUSTITUIRXUSUARIO]", cUtilCadena.Str2JavascriptParametro(InfoURL.DomainAndUser))
                    ScriptParamLlamada = ScriptParamLlamada.Replace("[SUSTITUIRXPASSWORD]", cUtilCadena.Str2JavascriptParametro(InfoURL.Cred_Pass))

                    ' Any earlier call script for this control is removed before adding the new
                    ' one, so repeated renders leave a single loadIframe call.
                    If pPag.FindControl("fScriptAuthEdIframeFunction_" & NombreControlUnico) IsNot Nothing Then
                        pPag.Controls.Remove(pPag.FindControl("fScriptAuthEdIframeFunction_" & NombreControlUnico))
                    End If

                    pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptParamLlamada, "fScriptAuthEdIframeFunction_" & NombreControlUnico))
                Else
                    Contenedor.Attributes("src") = InfoURL.fullUrl
                End If
            Else
                Contenedor.Attributes("class") = " PWCajaLogoVacio PWCajaCampoImagen "
                BtnNav = Nothing

            End If
            If cUtilCadena.IsNotNull(ElementoDiseno.CssClass) Then
                Contenedor.Attributes("class") = Contenedor.Attributes("class") & " " & ElementoDiseno.CssClass_Actual
            End If
            Ctrl.Controls.Add(Contenedor)
            ' DirectCast throws if the element is not that type; the exception is then handled by
            ' the Catch below.
            If DirectCast(ElementoDiseno, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("ajustariframe", False) Then
                ' Each placeholder becomes the iframe ID, so resizeIframe receives that ID as both
                ' of its arguments whenever the frame finishes loading.
                Script = " addEvent(document.getElementById('[*SUSTITUIRXID*]'), 'load', function(){ resizeIframe('[*SUSTITUIRXID*]','[*SUSTITUIRXID*]'); }, false);".Replace("[*SUSTITUIRXID*]", Contenedor.ID)
                Ctrl.Controls.Add(cUtilMisc.fAux_Script(Script))
            End If
            If BtnNav IsNot Nothing Then Ctrl.Controls.Add(BtnNav)
            CambiarModoVisible(EsVisible)
        Catch ex As Exception
            ' Exceptions recognised by p_Es_Excepcion_X_ViewState are swallowed silently; others
            ' get context added with the control name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoIframe.AddControls[" & NombreControl & "]")
        End Try

    End Sub
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        Contenedor.Style("width") = CStr(ControlWidth) & "px"
        Contenedor.Style("height") = CStr(ControlHeight) & "px"
    End Sub
    ''' <summary>
    ''' Width follows the container while height keeps the configured pixel value.
    ''' </summary>
    Public Overrides Sub DimensionarControl_Responsive()
        Contenedor.Style("width") = "100%"
        Contenedor.Style("height") = CStr(ControlHeight) & "px"
    End Sub
    ''' <summary>
    ''' Carries the data needed to build and authenticate the iframe address.
    ''' </summary>
    Protected Class IframeInfo
        Public Url As String = String.Empty
        Public Cred_domain As String = String.Empty
        Public Cred_User As String = String.Empty
        Public Cred_Pass As String = String.Empty
        Public Parameters As New Dictionary(Of String, String)
        Public PasarParametrosConToken As Boolean = False

        Public ReadOnly Property fullUrl As String
            Get
                Dim URLBuil As System.UriBuilder
                Dim QueryParam As String
                Dim QueryParamInit As String
                Dim keyParam As String

                ' URLs starting with "." are returned unchanged, without parameters, because
                ' UriBuilder cannot parse a relative path.
                If (Url.StartsWith(".")) Then
                    Return Url
                End If

                URLBuil = New System.UriBuilder(Url)
                If (Me.Parameters IsNot Nothing) AndAlso (Me.Parameters.Count > 0) Then
                    QueryParamInit = String.Empty
                    ' QueryParamInit starts as "&" only when the URL already has a query, so new
                    ' pairs are appended rather than replacing it.
                    If cUtilCadena.IsNotNull(URLBuil.Query) Then
                        QueryParamInit = "&"
                    End If
                    QueryParam = String.Empty

                    For Each keyParam In Me.Parameters.Keys
                        QueryParam = QueryParam & QueryParamInit & cUtilCadena.Str2URLEncode(keyParam) & "=" & cUtilCadena.Str2URLEncode(Me.Parameters(keyParam))
                        QueryParamInit = "&"
                    Next

                    If cUtilCadena.IsNotNull(URLBuil.Query) Then
                        URLBuil.Query = URLBuil.Query.Substring(1) & QueryParam
                    Else
                        URLBuil.Query = QueryParam
                    End If
                End If
                Return URLBuil.ToString
            End Get
        End Property

        Public ReadOnly Property UsarCredenciales As Boolean
            Get
                ' Credentials are used only when both user and password are non-empty; a domain
                ' alone has no effect.
                Return (cUtilCadena.IsNotNull(Cred_User)) And (cUtilCadena.IsNotNull(Cred_Pass))
            End Get
        End Property

        Public ReadOnly Property DomainAndUser As String
            Get
                ' With domain "dom" and user "u" the result is "dom/u"; without a domain it is
                ' just "u".
                If cUtilCadena.IsNull(Cred_domain) Then Return Cred_User
                Return Cred_domain & "/" & Cred_User
            End Get
        End Property
    End Class
    Protected Overridable Function Calculo2URL() As IframeInfo
        Dim RetornoDatosPos As cCalculoFormularioResultadoIframe
        Dim RetornoInfoIframe As IframeInfo
        Try
            If pElementoDiseno.Calculo_Onload Is Nothing Then Return Nothing
            ' Runs the calculation so that Resultado is current before it is read; a wrong element
            ' type throws and is caught below.
            Call DirectCast(pElementoDiseno, cCatalogFormularioElementoDiseno_Iframe).Ejecuta_Calculo_OnLoad_ParaIframe()
            If Not DirectCast(pElementoDiseno.Calculo_Onload, cCalculo).Resultado Is Nothing Then
                RetornoInfoIframe = New IframeInfo
                RetornoDatosPos = DirectCast(DirectCast(pElementoDiseno.Calculo_Onload, cCalculo).Resultado, cCalculoFormularioResultadoIframe)

                RetornoInfoIframe.Url = RetornoDatosPos.URL
                RetornoInfoIframe.Cred_domain = RetornoDatosPos.Domain
                RetornoInfoIframe.Cred_User = RetornoDatosPos.User
                RetornoInfoIframe.Cred_Pass = RetornoDatosPos.password
                ' Parameters becomes the same dictionary instance the calculation result holds,
                ' not a copy.
                RetornoInfoIframe.Parameters = RetornoDatosPos.Parameters

                Return RetornoInfoIframe
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoIframe.Calculo2URL[" & NombreControl & "]")
            Return Nothing
        End Try

    End Function
    Public Overrides Sub CambiarModoVisible(value As Boolean)
        If Contenedor Is Nothing Then Exit Sub
        ' visibility: hidden keeps the iframe's layout space, unlike display: none.
        Contenedor.Style("visibility") = IIf(value, "visible", "hidden")
        pVisible = value
    End Sub

End Class
''' <summary>
''' An iframe for embedded applications that exchange values with the page through two hidden
''' inputs.
''' </summary>
Public Class cControlElementoEmbedApp
    Inherits cControlElementoIframe

    Private HidJson As New HtmlControls.HtmlInputHidden
    Private HidAlert As New HtmlControls.HtmlInputHidden
    Protected ContenedorOcultos As New HtmlControls.HtmlGenericControl("div")

    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal Topleft As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, Topleft, EsVisible)

        ' The hidden controls are recreated on each render; their IDs must match the values
        ' Calculo2URL sends as HidJson and HidAlert.
        ContenedorOcultos = New HtmlControls.HtmlGenericControl("div")
        HidJson = New HtmlControls.HtmlInputHidden
        HidAlert = New HtmlControls.HtmlInputHidden
        HidJson.ID = "HidJson_" & NombreControlUnico
        HidAlert.ID = "HidAlert_" & NombreControlUnico
        ContenedorOcultos.Controls.Add(HidJson)
        ContenedorOcultos.Controls.Add(HidAlert)
        Ctrl.Controls.Add(ContenedorOcultos)
    End Sub

    Protected Overrides Function Calculo2URL() As IframeInfo
        Dim RetornoIframeInfo As IframeInfo
        RetornoIframeInfo = MyBase.Calculo2URL()
        If RetornoIframeInfo Is Nothing Then Return Nothing
        ' The base AddControls_Generico calls this override, so the embedded page is told the
        ' hidden-field IDs through the query string.
        RetornoIframeInfo.Parameters.Add("HidJson", "HidJson_" & NombreControlUnico)
        RetornoIframeInfo.Parameters.Add("HidAlert", "HidAlert_" & NombreControlUnico)
        RetornoIframeInfo.PasarParametrosConToken = True
        Return RetornoIframeInfo
    End Function

    ''' <summary>
    ''' Mensaje receives the alert text posted by the embedded page; the result is True only when
    ''' there is no alert.
    ''' </summary>
    Public Overridable Function ModificarValor(ByRef Mensaje As String) As Boolean
        Dim ValorJson As String = HidJson.Value
        Mensaje = HidAlert.Value
        Return cUtilCadena.IsNull(Mensaje)
    End Function

End Class
