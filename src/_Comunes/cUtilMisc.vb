Imports System.Collections.Specialized
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte

Namespace _Comunes

    ''' <summary>
    ''' Page helpers shared by the controls, pages and web services: windows opened through client
    ''' script, scripts run on load, alerts and confirmations, controls rendered to HTML, tooltips,
    ''' exception logging, browser checks, time zones and the start of a session's common area from
    ''' web.config.
    ''' </summary>
    Public Module cUtilMisc

        ''' <summary>
        ''' Where a tooltip is shown, relative to its element.
        ''' </summary>
        Public Enum TooltipPosition
            top
            bottom
            right
        End Enum

        ''' <summary>
        ''' Features of a window without toolbars, menus or address bar ("capada").
        ''' </summary>
        Private Const PROPIEDADES_VENTANA_CAPADA As String = "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1"

        ''' <summary>
        ''' Key of the session that holds the common area (the same key every page uses).
        ''' </summary>
        Private Const SESION_VARIABLESGLOBALES As String = "VariablesGlobales"

        Private Const CONTADOR_SCRIPTS_ONLOAD As String = "cUtilMisc.ScriptsOnload"
        Private Const CODIGO_SCRIPTS_ONLOAD As String = "cUtilMisc.CodigoOnload"
        Private Const DATO_EXCEPCION_DONDE As String = "Donde"
        Private Const ID_IFRAME_DESCARGA As String = "IframeOpenURLfile"
        Private Const ID_LIBRERIA_MASK As String = "JQueryMaskLib"
        Private Const URL_LIBRERIA_MASK As String = "./JsLibs/jQueryMask/jquery.mask.min.js"
        Private Const ID_SCRIPT_TOOLTIPS As String = "cUtilMisc.Tooltips"

#Region " Common area "

        ''' <summary>
        ''' Builds the common area of a session from web.config: reads the connection of the
        ''' application SetAplication, opens the database, and reads the options. Nothing when there
        ''' is no connection or the database does not open; Mensaje then says why. With aSesion the
        ''' common area is also kept in it (as VariablesGlobales); CargarVisibilidades also loads the
        ''' visibilities; CerrarConexion leaves the connection closed (Reabrir opens it again).
        ''' </summary>
        Public Function Inicializar_ComunAreaYBD_(ByVal RutaFisica As String,
                                                  ByVal AppSettings As NameValueCollection,
                                                  Optional ByRef Mensaje As String = "",
                                                  Optional ByVal SetAplication As String = Nothing,
                                                  Optional ByVal aSesion As HttpSessionState = Nothing,
                                                  Optional ByVal CargarVisibilidades As Boolean = False,
                                                  Optional ByVal CerrarConexion As Boolean = False) As cComunArea
            Try
                Dim CadenaConInfo As cCadenaConexInfo = _UtilMiravia.cUtilMiravia.ConexionInicialALaBaseDeDatos_plusInfo(AppSettings, If(SetAplication, String.Empty), "", False, Mensaje)

                If CadenaConInfo Is Nothing OrElse cUtilCadena.IsNull(CadenaConInfo.cadenaconex) Then
                    If cUtilCadena.IsNull(Mensaje) Then Mensaje = "No se ha encontrado la conexión a la base de datos"
                    Return Nothing
                End If

                Dim miConexionString As New cConexionString(CadenaConInfo.cadenaconex, CadenaConInfo.estilo, CadenaConInfo.tipoConex, CadenaConInfo.tipoBD_)
                Dim BaseDatos As cbasedatos = cbasedatos.GetApropiateBDObject(miConexionString)
                BaseDatos.Abrir()
                If BaseDatos.Estado <> ConnectionState.Open Then
                    Mensaje = "No se ha podido abrir la base de datos"
                    If cUtilCadena.IsNotNull(BaseDatos.ultimoerror) Then Mensaje &= ": " & BaseDatos.ultimoerror
                    Return Nothing
                End If

                Dim Com As New cComunArea(BaseDatos)
                Com.IPConexion = BaseDatos.ConnectionString.GetParametro("Data Source")
                Com.LeerOpciones()
                If CargarVisibilidades Then Com.CargarConfiguracionYVisibilidades(AppSettings, False)
                If aSesion IsNot Nothing Then aSesion(SESION_VARIABLESGLOBALES) = Com
                If CerrarConexion Then BaseDatos.Cerrar()
                Return Com
            Catch ex As Exception
                Mensaje = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' On leaving a page or web service: closes the connection of the common area (of the one
        ''' kept in the session when none is given), so that it stays in the session closed.
        ''' </summary>
        Public Sub SalirDeLaPagina(ByVal aCom As cComunArea, ByVal aSesion As HttpSessionState)
            If aCom Is Nothing AndAlso aSesion IsNot Nothing Then aCom = TryCast(aSesion(SESION_VARIABLESGLOBALES), cComunArea)
            If aCom Is Nothing OrElse aCom.BaseDatos Is Nothing Then Return
            aCom.BaseDatos.Cerrar()
        End Sub

        ''' <summary>
        ''' The physical folder of temporary files (with its final separator), created when missing:
        ''' the folder of the common area (CONFIG_RUTA_FICHEROS_TEMPORALES, TmpFiles by default)
        ''' under RutaFisica, or under the application's folder when RutaFisica is not given.
        ''' </summary>
        Public Function GetPhysycalTmpPath(ByVal aCom As cComunArea, Optional ByVal RutaFisica As String = Nothing) As String
            If aCom IsNot Nothing AndAlso cUtilCadena.IsNull(RutaFisica) Then Return aCom.GetPhysycalTmpPath

            Dim Base As String = RutaFisica
            If cUtilCadena.IsNull(Base) Then Base = Hosting.HostingEnvironment.ApplicationPhysicalPath
            If cUtilCadena.IsNull(Base) Then Base = AppDomain.CurrentDomain.BaseDirectory
            Dim Relativa As String = cComunArea.RUTA_TMP_POR_DEFECTO
            If aCom IsNot Nothing Then Relativa = aCom.RutaFicherosTemporales

            Dim Ruta As String = IO.Path.Combine(Base, Relativa.Trim("\"c, "/"c))
            If Not IO.Directory.Exists(Ruta) Then IO.Directory.CreateDirectory(Ruta)
            Return Ruta & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Asynchronous calculations are on for this page (see cComunArea).
        ''' </summary>
        Public Function Habilitado_CalculosAsincronos(ByVal aCom As cComunArea, ByVal aPagina As Page) As Boolean
            If aCom Is Nothing Then Return False
            Return aCom.Habilitado_CalculosAsincronos(aPagina)
        End Function

        ''' <summary>
        ''' True when the type of the file is forbidden (see cComunArea), with Mensaje saying so.
        ''' </summary>
        Public Function ComprobarSiFicheroEsDeUnTipoProhibido(ByVal aCom As cComunArea, ByVal NombreFichero As String, ByRef Mensaje As String) As Boolean
            Return aCom.ComprobarSiFicheroEsDeUnTipoProhibido(NombreFichero, Mensaje)
        End Function

        ''' <summary>
        ''' A credential for a URL that client script is going to open (the asynchronous answers
        ''' have no page to open it on). Always requested, whatever SEGURIDAD_CREDENCIALES says.
        ''' </summary>
        Public Sub CrearCredencial_Asincrono(ByVal aCom As cComunArea, ByVal URL As String)
            aCom.CrearCredencial(URL, String.Empty)
        End Sub

#End Region

#Region " Windows and scripts of a page "

        ''' <summary>
        ''' Script that opens URL: in this window (location.href) when EnLaMismaVentana, otherwise
        ''' with window.open in the window Destino with the features Propiedades.
        ''' </summary>
        Public Function getAbrirVentana_JAVASCRIPT(ByVal URL As String, ByVal Destino As String, ByVal Propiedades As String, ByVal EnLaMismaVentana As Boolean) As String
            If EnLaMismaVentana Then Return "location.href=" & pJs(URL) & ";"
            Return "window.open(" & pJs(URL) & "," & pJs(Destino) & "," & pJs(Propiedades) & ");"
        End Function

        ''' <summary>
        ''' The same, after creating the URL's credential.
        ''' </summary>
        Public Function getAbrirVentana_JAVASCRIPT_ConCredencial(ByVal aCom As cComunArea, ByVal URL As String, ByVal Destino As String, ByVal Propiedades As String, ByVal EnLaMismaVentana As Boolean) As String
            aCom.CrearCredencial(URL, String.Empty)
            Return getAbrirVentana_JAVASCRIPT(URL, Destino, Propiedades, EnLaMismaVentana)
        End Function

        ''' <summary>
        ''' Script that sends the browser to URL after Segundos seconds.
        ''' </summary>
        Public Function getJavascript_Redirect(ByVal URL As String, ByVal Segundos As Integer) As String
            Return "setTimeout(function () { location.href=" & pJs(URL) & "; }, " & (Math.Max(Segundos, 0) * 1000).ToString() & ");"
        End Function

        ''' <summary>
        ''' A window name made only of letters, digits and "_" (what window.open accepts), so that
        ''' the same name always finds the same window.
        ''' </summary>
        Public Function AuxWindowName(ByVal aCom As cComunArea, ByVal Nombre As String) As String
            Return Regex.Replace(If(Nombre, String.Empty), "[^A-Za-z0-9_]", "_")
        End Function

        ''' <summary>
        ''' Opens URL in a window when the page loads.
        ''' </summary>
        Public Sub AbrirVentana_(ByVal aPagina As Page, ByVal URL As String, ByVal Destino As String, ByVal Propiedades As String)
            AniadirScriptEnOnload(aPagina, getAbrirVentana_JAVASCRIPT(URL, Destino, Propiedades, False))
        End Sub

        ''' <summary>
        ''' The same, after creating the URL's credential.
        ''' </summary>
        Public Sub AbrirVentana_ConCredencial(ByVal aCom As cComunArea, ByVal aPagina As Page, ByVal URL As String, ByVal Destino As String, ByVal Propiedades As String)
            aCom.CrearCredencial(URL, String.Empty)
            AbrirVentana_(aPagina, URL, Destino, Propiedades)
        End Sub

        ''' <summary>
        ''' Opens URL, with its credential, in a window without toolbars, menus or address bar.
        ''' </summary>
        Public Sub AbrirVentanaCapada1_ConCredencial(ByVal aCom As cComunArea, ByVal aPagina As Page, ByVal URL As String, ByVal Destino As String)
            AbrirVentana_ConCredencial(aCom, aPagina, URL, Destino, PROPIEDADES_VENTANA_CAPADA)
        End Sub

        ''' <summary>
        ''' The same, with more features (size, status…) that come after, and so prevail over, the
        ''' ones of the window without toolbars.
        ''' </summary>
        Public Sub AbrirVentanaCapada2_Concredencial(ByVal aCom As cComunArea, ByVal aPagina As Page, ByVal URL As String, ByVal Destino As String, ByVal Propiedades As String)
            Dim Todas As String = PROPIEDADES_VENTANA_CAPADA
            If cUtilCadena.IsNotNull(Propiedades) Then Todas &= "," & Propiedades.Trim()
            AbrirVentana_ConCredencial(aCom, aPagina, URL, Destino, Todas)
        End Sub

        ''' <summary>
        ''' Loads URL in a hidden iframe of the page (inside the control MyBody, else the form), so
        ''' that the browser downloads or opens the file without leaving the page.
        ''' </summary>
        Public Sub OpenURLfileInIframe(ByVal aPagina As Page, ByVal URL As String)
            Dim Contenedor As Control = MyFindControl(aPagina, "MyBody")
            If Contenedor Is Nothing Then Contenedor = aPagina.Form
            If Contenedor Is Nothing Then Contenedor = aPagina

            Dim Anterior As Control = MyFindControl(Contenedor, ID_IFRAME_DESCARGA)
            If Anterior IsNot Nothing Then Anterior.Parent.Controls.Remove(Anterior)

            Dim Iframe As New HtmlGenericControl("iframe")
            Iframe.ID = ID_IFRAME_DESCARGA
            Iframe.Attributes("src") = URL
            Iframe.Style("display") = "none"
            Iframe.EnableViewState = False
            Contenedor.Controls.Add(Iframe)
        End Sub

        ''' <summary>
        ''' Sends the file RutaFichero to the browser as a download named NombreFichero. The rest of
        ''' the page is not sent.
        ''' </summary>
        Public Sub OpenFile(ByVal aPagina As Page, ByVal RutaFichero As String, ByVal NombreFichero As String)
            Dim Fichero As New IO.FileInfo(RutaFichero)
            If cUtilCadena.IsNull(NombreFichero) Then NombreFichero = Fichero.Name

            Dim Respuesta As HttpResponse = aPagina.Response
            Respuesta.Clear()
            Respuesta.ContentType = GetContentType(NombreFichero)
            ' The plain name keeps to ASCII; browsers take the whole name from filename*.
            Dim NombreAscii As String = Regex.Replace(NombreFichero, "[^\x20-\x7E]|""", "_")
            Respuesta.AddHeader("Content-Disposition", "attachment; filename=""" & NombreAscii & """; filename*=UTF-8''" & Uri.EscapeDataString(NombreFichero))
            Respuesta.BinaryWrite(IO.File.ReadAllBytes(Fichero.FullName))
            Respuesta.Flush()
            ' What the page renders after this is dropped, and the request ends without the
            ' exception of Response.End.
            Respuesta.SuppressContent = True
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.ApplicationInstance IsNot Nothing Then
                HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If
        End Sub

        ''' <summary>
        ''' The MIME type of a file by its name or extension ("informe.pdf", ".xlsx", "xlsx").
        ''' </summary>
        Public Function GetContentType(ByVal NombreOExtension As String) As String
            If cUtilCadena.IsNull(NombreOExtension) Then Return "application/octet-stream"
            Dim Nombre As String = NombreOExtension.Trim()
            If Not Nombre.Contains(".") Then Nombre = "." & Nombre
            ' Mono's table has no entry for csv, which reports export to.
            If Nombre.ToLowerInvariant().EndsWith(".csv") Then Return "text/csv"
            Return MimeMapping.GetMimeMapping(Nombre)
        End Function

        ''' <summary>
        ''' Runs Codigo when the page has loaded (window load event), as a startup script of the
        ''' page. Each call adds its own script; ScriptsEnOnload gives them all.
        ''' </summary>
        Public Sub AniadirScriptEnOnload(ByVal aPagina As Page, ByVal Codigo As String)
            If aPagina Is Nothing OrElse cUtilCadena.IsNull(Codigo) Then Return
            Dim Numero As Integer = 1
            If aPagina.Items(CONTADOR_SCRIPTS_ONLOAD) IsNot Nothing Then Numero = CInt(aPagina.Items(CONTADOR_SCRIPTS_ONLOAD)) + 1
            aPagina.Items(CONTADOR_SCRIPTS_ONLOAD) = Numero
            aPagina.Items(CODIGO_SCRIPTS_ONLOAD) = CStr(aPagina.Items(CODIGO_SCRIPTS_ONLOAD)) & " " & Codigo
            aPagina.ClientScript.RegisterStartupScript(GetType(cUtilMisc), CONTADOR_SCRIPTS_ONLOAD & Numero.ToString(), pEnOnload(Codigo), True)
        End Sub

        ''' <summary>
        ''' The code AniadirScriptEnOnload gave the page in this request, for a page that goes to
        ''' another address instead of being written (WFProceso keeps it for its reload).
        ''' </summary>
        Public Function ScriptsEnOnload(ByVal aPagina As Page) As String
            Return CStr(aPagina.Items(CODIGO_SCRIPTS_ONLOAD))
        End Function

#End Region

#Region " Alerts and confirmations "

        ''' <summary>
        ''' Script that shows Mensaje to the user in an alert of the kind Tipo (showError,
        ''' showWarning or showInfo of the pages), with Titulo. A text still carrying the translation
        ''' mark (¬) is shown without it.
        ''' </summary>
        Public Function getJavascript_MensajeInfo(ByVal Mensaje As String, ByVal Titulo As String, ByVal Tipo As cApunteGen.eTiposDeAlert) As String
            Dim Texto As String = If(Mensaje, String.Empty).Replace(cComunArea.MARCA_TRADUCCION, "")
            Dim TituloFinal As String = If(Titulo, String.Empty).Replace(cComunArea.MARCA_TRADUCCION, "")
            Return pFuncionAlert(Tipo) & "(" & pJs(Texto) & "," & pJs(TituloFinal) & ");"
        End Function

        ''' <summary>
        ''' Shows Mensaje in an alert when the page loads. The script goes into the control
        ''' IdContenedor of the page when there is one, else among the startup scripts.
        ''' </summary>
        Public Sub sMensajeAlert(ByVal Mensaje As String, ByVal Titulo As String, ByVal Tipo As cApunteGen.eTiposDeAlert, ByVal aPagina As Page, ByVal IdContenedor As String)
            If aPagina Is Nothing Then Return
            Dim Codigo As String = getJavascript_MensajeInfo(Mensaje, Titulo, Tipo)
            Dim Contenedor As Control = Nothing
            If cUtilCadena.IsNotNull(IdContenedor) Then Contenedor = MyFindControl(aPagina, IdContenedor)
            If Contenedor Is Nothing Then
                AniadirScriptEnOnload(aPagina, Codigo)
            Else
                Contenedor.Controls.Add(fAux_Script(pEnOnload(Codigo)))
            End If
        End Sub

        ''' <summary>
        ''' Shows the message of an exception as an alert of the kind Tipo (translated when there is
        ''' a common area). Errors (not warnings or information) are also written to the log, with
        ''' Donde as their origin.
        ''' </summary>
        Public Sub MensajeAlert(ByVal Excepcion As Exception, ByVal aCom As cComunArea, ByVal Donde As String, ByVal Tipo As cApunteGen.eTiposDeAlert, ByVal aPagina As Page, Optional ByVal IdContenedor As String = "MyBody")
            Dim Texto As String = If(Excepcion Is Nothing, String.Empty, Excepcion.Message)
            If aCom IsNot Nothing Then
                If Excepcion IsNot Nothing AndAlso pEsError(Tipo) Then aCom.Log(Excepcion, Donde)
                Texto = aCom.GetWord(Texto)
            End If
            sMensajeAlert(Texto, String.Empty, Tipo, aPagina, IdContenedor)
        End Sub

        ''' <summary>
        ''' Writes an error to the log (type ERROR, origin Donde) and shows it to the user in an
        ''' alert.
        ''' </summary>
        Public Sub LogErrorYAlert(ByVal Remitente As Object, ByVal Mensaje As String, ByVal aCom As cComunArea, ByVal Donde As String, ByVal aPagina As Page, Optional ByVal IdContenedor As String = "MyBody")
            If aCom Is Nothing Then aCom = pComunAreaDe(Remitente)
            If aCom IsNot Nothing Then
                aCom.Log(Mensaje, "ERROR", Donde)
                Mensaje = aCom.GetWord(Mensaje)
            End If
            sMensajeAlert(Mensaje, String.Empty, cApunteGen.eTiposDeAlert.Error, aPagina, IdContenedor)
        End Sub

        ''' <summary>
        ''' For an unexpected exception: notes where it happened (Donde), writes it to the log with
        ''' all its detail, and shows the user what the error mode allows (the message meant for
        ''' the user, or the general one; everything in the advanced mode). The common area is the
        ''' one of Remitente when none is given.
        ''' </summary>
        Public Sub LogExcepcionYAlert(ByVal Remitente As Object, ByVal Excepcion As Exception, ByVal aCom As cComunArea, ByVal Donde As String, ByVal aPagina As Page, Optional ByVal IdContenedor As String = "MyBody")
            pAnotarExcepcion(Excepcion, Donde)
            If aCom Is Nothing Then aCom = pComunAreaDe(Remitente)

            Dim Texto As String
            If aCom Is Nothing Then
                pTrazarExcepcion(Excepcion, Donde)
                Texto = Excepcion.Message
            Else
                aCom.Log(Excepcion, Donde)
                Dim CIBEx As cCIBException = TryCast(Excepcion, cCIBException)
                If CIBEx Is Nothing Then CIBEx = New cCIBException(Excepcion)
                Texto = aCom.GetWord(CIBEx.MensajeDeErrorAlUsuario(aCom.ModoMensajeErrorAvanzado))
            End If
            sMensajeAlert(Texto, String.Empty, cApunteGen.eTiposDeAlert.Excepcion, aPagina, IdContenedor)
        End Sub

        ''' <summary>
        ''' For an exception a control has caught and does not pass on: notes where it happened
        ''' (Donde) and writes it to the log of the control's common area (else to the trace). No
        ''' alert.
        ''' </summary>
        Public Sub AddInfo2Exception(ByVal Remitente As Object, ByVal Excepcion As Exception, ByVal Donde As String)
            If Excepcion Is Nothing Then Return
            pAnotarExcepcion(Excepcion, Donde)
            Dim Com As cComunArea = pComunAreaDe(Remitente)
            If Com Is Nothing Then
                pTrazarExcepcion(Excepcion, Donde)
            Else
                Com.Log(Excepcion, Donde)
            End If
        End Sub

        ''' <summary>
        ''' Writes an error to the log of the common area.
        ''' </summary>
        Public Sub LogError(ByVal aCom As cComunArea, ByVal Mensaje As String)
            aCom.Log(Mensaje, "ERROR")
        End Sub

        ''' <summary>
        ''' Text for a JavaScript string between single quotes (ShowPantallaMensaje('…')): quotes,
        ''' backslashes and line breaks escaped.
        ''' </summary>
        Public Function Cadena2Alert(ByVal Cadena As String) As String
            Dim Literal As String = cUtilCadena.Str2JavascriptParametro(Cadena, "'")
            Return Literal.Substring(1, Literal.Length - 2)
        End Function

        ''' <summary>
        ''' Text for the message screen (HTML): with SustituirSaltosDeLineaXBR its line breaks become
        ''' &lt;br /&gt;.
        ''' </summary>
        Public Function Cadena2PantallaMensaje(ByVal Cadena As String, ByVal SustituirSaltosDeLineaXBR As Boolean) As String
            If Cadena Is Nothing Then Return String.Empty
            If Not SustituirSaltosDeLineaXBR Then Return Cadena
            Return Cadena.Replace(vbCrLf, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />")
        End Function

        ''' <summary>
        ''' onclick that asks Mensaje (translated) and, when accepted, runs CodigoSiAcepta (after
        ''' showing the waiting screen with ConPantallaEnEspera); CodigoSiCancela runs otherwise.
        ''' </summary>
        Public Function ConfirmAnGoXEval(ByVal aCom As cComunArea, ByVal Mensaje As String, Optional ByVal Titulo As String = Nothing,
                                         Optional ByVal Tipo As cApunteGen.eTiposDeAlert = cApunteGen.eTiposDeAlert.Pregunta,
                                         Optional ByVal CodigoSiAcepta As String = "", Optional ByVal CodigoSiCancela As String = Nothing,
                                         Optional ByVal ConPantallaEnEspera As Boolean = False) As String
            Dim Codigo As String = If(CodigoSiAcepta, String.Empty).Replace("javascript:", "")
            If ConPantallaEnEspera Then Codigo = "ShowPantallaEnEspera(); " & Codigo
            Return "confirmAndGoXEval(" & pJs(pTextoConfirmacion(aCom, Mensaje)) & "," &
                                          pJsONull(Titulo) & "," &
                                          pJs(aCom.GetWord("¬Aceptar")) & "," &
                                          pJs(aCom.GetWord("¬Cancelar")) & "," &
                                          pJs(pTipoConfirmacion(Tipo)) & "," &
                                          pJs(Codigo) & "," &
                                          pJsONull(CodigoSiCancela) & ");"
        End Function

        ''' <summary>
        ''' The same, clicking the element IdBoton (a hidden button that posts back) when accepted.
        ''' </summary>
        Public Function ConfirmAnGoXId(ByVal aCom As cComunArea, ByVal Mensaje As String, Optional ByVal Titulo As String = Nothing,
                                       Optional ByVal Tipo As cApunteGen.eTiposDeAlert = cApunteGen.eTiposDeAlert.Pregunta,
                                       Optional ByVal IdBoton As String = "", Optional ByVal CodigoSiCancela As String = Nothing,
                                       Optional ByVal ConPantallaEnEspera As Boolean = False) As String
            Return ConfirmAnGoXEval(aCom, Mensaje, Titulo, Tipo, pClickEnId(IdBoton), CodigoSiCancela, ConPantallaEnEspera)
        End Function

        ''' <summary>
        ''' onclick that clicks IdBoton, asking first (Mensaje) only when the hidden field IdTocado
        ''' says that the page has unsaved changes (ConfirmarCambiosAntesDeEjecutarXEval of the
        ''' pages).
        ''' </summary>
        Public Function ConfirmarCambiosAntesDeEjecutarXId(ByVal aCom As cComunArea, ByVal IdTocado As String, ByVal Mensaje As String, Optional ByVal Titulo As String = Nothing,
                                                           Optional ByVal Tipo As cApunteGen.eTiposDeAlert = cApunteGen.eTiposDeAlert.Advertencia,
                                                           Optional ByVal IdBoton As String = "", Optional ByVal CodigoSiCancela As String = Nothing,
                                                           Optional ByVal ConPantallaEnEspera As Boolean = False) As String
            Return "ConfirmarCambiosAntesDeEjecutarXEval(" & pJs(IdTocado) & "," &
                                                             pJs(pTextoConfirmacion(aCom, Mensaje)) & "," &
                                                             pJsONull(Titulo) & "," &
                                                             pJs(aCom.GetWord("¬Aceptar")) & "," &
                                                             pJs(aCom.GetWord("¬Cancelar")) & "," &
                                                             pJs(pTipoConfirmacion(Tipo)) & "," &
                                                             pJs(pClickEnId(IdBoton)) & "," &
                                                             pJsONull(CodigoSiCancela) & "," &
                                                             IIf(ConPantallaEnEspera, "true", "false") & ");"
        End Function

#End Region

#Region " Controls "

        ''' <summary>
        ''' A script element with Codigo (with the ID Id when given, so that it can be looked for).
        ''' </summary>
        Public Function fAux_Script(ByVal Codigo As String, Optional ByVal Id As String = Nothing) As Control
            Dim Script As New HtmlGenericControl("script")
            Script.Attributes("type") = "text/javascript"
            If cUtilCadena.IsNotNull(Id) Then Script.ID = Id
            Script.InnerHtml = If(Codigo, String.Empty)
            Script.EnableViewState = False
            Return Script
        End Function

        ''' <summary>
        ''' A script element for the page header that loads the library URL, of version Version
        ''' (added to the URL so that a new version is not taken from the cache).
        ''' </summary>
        Public Function fAux_HeaderScript(ByVal URL As String, ByVal Version As String, Optional ByVal Id As String = Nothing) As Control
            Dim Script As New HtmlGenericControl("script")
            Script.Attributes("type") = "text/javascript"
            Script.Attributes("src") = pUrlConVersion(URL, Version)
            If cUtilCadena.IsNotNull(Id) Then Script.ID = Id
            Script.EnableViewState = False
            Return Script
        End Function

        ''' <summary>
        ''' A link element for the page header that loads the style sheet URL, of version Version.
        ''' </summary>
        Public Function fAux_HeaderLink(ByVal URL As String, ByVal Version As String) As Control
            Dim Link As New HtmlLink()
            Link.Href = pUrlConVersion(URL, Version)
            Link.Attributes("rel") = "stylesheet"
            Link.Attributes("type") = "text/css"
            Link.EnableViewState = False
            Return Link
        End Function

        ''' <summary>
        ''' Adds the jQuery Mask library to the page header (once per page).
        ''' </summary>
        Public Sub faux_AddMaskLibrary(ByVal aPagina As Page)
            If aPagina Is Nothing Then Return
            Dim Contenedor As Control = aPagina.Header
            If Contenedor Is Nothing Then Contenedor = aPagina
            If MyFindControl(Contenedor, ID_LIBRERIA_MASK) IsNot Nothing Then Return
            Contenedor.Controls.Add(fAux_HeaderScript(URL_LIBRERIA_MASK, "1", ID_LIBRERIA_MASK))
        End Sub

        ''' <summary>
        ''' A line break.
        ''' </summary>
        Public Function fAux_SaltoLinea() As Control
            Return New LiteralControl("<br />")
        End Function

        ''' <summary>
        ''' The caret of a drop-down list.
        ''' </summary>
        Public Function Util_CrearCaret() As Control
            Dim Caret As New HtmlGenericControl("span")
            Caret.Attributes("class") = "caret"
            Return Caret
        End Function

        ''' <summary>
        ''' A text that may begin with an icon mark: the icon (image) followed by the text, both in
        ''' the user's language.
        ''' </summary>
        Public Function fAuxGrupoTexto_Icono(ByVal aCom As cComunArea, ByVal TextoSinTratar As String) As Control
            Dim Icono As String = String.Empty
            Dim Texto As String = String.Empty
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(aCom, TextoSinTratar, Icono, Texto)

            Dim Grupo As New HtmlGenericControl("span")
            If cUtilCadena.IsNotNull(Icono) Then
                Dim Url As String = cAppIco.UrlIcoXId_html(Icono, aCom)
                If cUtilCadena.IsNotNull(Url) Then
                    Dim Img As New HtmlImage()
                    Img.Attributes("class") = " PWicono "
                    Img.Src = Url
                    Grupo.Controls.Add(Img)
                End If
            End If
            Dim SpanTexto As New HtmlGenericControl("span")
            SpanTexto.InnerText = Texto
            Grupo.Controls.Add(SpanTexto)
            Return Grupo
        End Function

        ''' <summary>
        ''' A button with its text under it (clicking the text clicks the button); the table takes
        ''' the ID Id when given.
        ''' </summary>
        Public Function CreaTablaBoton1(ByVal Boton As ImageButton, ByVal Texto As String, Optional ByVal Id As String = "") As Control
            Dim Tabla As HtmlTable = CrearHtmlTable(2, 1)
            If cUtilCadena.IsNotNull(Id) Then Tabla.ID = Id
            Tabla.Attributes("class") = " PWTablaBoton "
            Tabla.Rows(0).Cells(0).Align = "center"
            Tabla.Rows(0).Cells(0).Controls.Add(Boton)

            Dim SpanTexto As New HtmlGenericControl("span")
            SpanTexto.Attributes("class") = " PWTextoBoton "
            SpanTexto.InnerText = Texto
            SpanTexto.Style("cursor") = "pointer"
            SpanTexto.Attributes("onclick") = "var b = this.parentNode.parentNode.parentNode.getElementsByTagName('input')[0]; if (b) { b.click(); }"
            Tabla.Rows(1).Cells(0).Align = "center"
            Tabla.Rows(1).Cells(0).Controls.Add(SpanTexto)
            Return Tabla
        End Function

        ''' <summary>
        ''' A table of Filas rows of Columnas cells.
        ''' </summary>
        Public Function CrearHtmlTable(ByVal Filas As Integer, ByVal Columnas As Integer) As HtmlTable
            Dim Tabla As New HtmlTable()
            For F As Integer = 1 To Filas
                Dim Fila As New HtmlTableRow()
                For C As Integer = 1 To Columnas
                    Fila.Cells.Add(New HtmlTableCell())
                Next
                Tabla.Rows.Add(Fila)
            Next
            Return Tabla
        End Function

        ''' <summary>
        ''' A cell with the HTML Texto, the width Ancho (when given) and the CSS class Clase.
        ''' </summary>
        Public Function NewCell(ByVal Texto As String, ByVal Ancho As String, ByVal Clase As String) As TableCell
            Dim Celda As New TableCell()
            pPrepararCelda(Celda, Texto, Ancho, Clase)
            Return Celda
        End Function

        ''' <summary>
        ''' The same for a header cell.
        ''' </summary>
        Public Function NewHCell(ByVal Texto As String, ByVal Ancho As String, ByVal Clase As String) As TableHeaderCell
            Dim Celda As New TableHeaderCell()
            pPrepararCelda(Celda, Texto, Ancho, Clase)
            Return Celda
        End Function

        ''' <summary>
        ''' The control of ID Id among Raiz and all the controls under it (only Raiz's naming
        ''' container when not Recursivo); Nothing when there is none. Also callable as
        ''' Raiz.MyFindControl(Id).
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function MyFindControl(ByVal Raiz As Control, ByVal Id As String, Optional ByVal Recursivo As Boolean = True) As Control
            If Raiz Is Nothing OrElse cUtilCadena.IsNull(Id) Then Return Nothing
            Dim Encontrado As Control = Raiz.FindControl(Id)
            If Encontrado IsNot Nothing OrElse Not Recursivo Then Return Encontrado
            Return pBuscarControl(Raiz, Id)
        End Function

        ''' <summary>
        ''' Removes the control of ID Id found under Raiz, if there is one.
        ''' </summary>
        Public Sub MyFindAndRemovecontrolControl(ByVal Raiz As Control, ByVal Id As String)
            Dim Control As Control = MyFindControl(Raiz, Id)
            If Control IsNot Nothing AndAlso Control.Parent IsNot Nothing Then Control.Parent.Controls.Remove(Control)
        End Sub

        ''' <summary>
        ''' The HTML of a control.
        ''' </summary>
        Public Function Control2HTML(ByVal aControl As Control) As String
            If aControl Is Nothing Then Return String.Empty
            Return cUtilHTML.RenderControl(aControl)
        End Function

        Public Function RenderControl(ByVal aControl As HtmlGenericControl) As String
            Return Control2HTML(aControl)
        End Function

        Public Function Html2Str(ByVal aControl As HtmlGenericControl) As String
            Return Control2HTML(aControl)
        End Function

#End Region

#Region " Tooltips "

        ''' <summary>
        ''' Gives the control the tooltip Texto, shown at Posicion.
        ''' </summary>
        Public Sub faux_set_tooltip(ByVal aPagina As Page, ByVal aControl As Object, ByVal Texto As String, ByVal Posicion As TooltipPosition, Optional ByVal Id As String = "")
            Dim Atributos As IAttributeAccessor = TryCast(aControl, IAttributeAccessor)
            If Atributos Is Nothing Then Return
            Atributos.SetAttribute("title", If(Texto, String.Empty))
            faux_Format_tooltip(aPagina, aControl, Posicion, Id)
        End Sub

        ''' <summary>
        ''' Shows the title of the control as a tooltip at Posicion (Bootstrap tooltips, started once
        ''' per page); Id identifies the tooltip.
        ''' </summary>
        Public Sub faux_Format_tooltip(ByVal aPagina As Page, ByVal aControl As Object, ByVal Posicion As TooltipPosition, ByVal Id As String)
            Dim Atributos As IAttributeAccessor = TryCast(aControl, IAttributeAccessor)
            If Atributos Is Nothing Then Return
            Atributos.SetAttribute("data-toggle", "tooltip")
            Atributos.SetAttribute("data-placement", Posicion.ToString())
            If cUtilCadena.IsNotNull(Id) Then Atributos.SetAttribute("data-tooltip-id", Id)

            If aPagina Is Nothing Then Return
            If Not aPagina.ClientScript.IsStartupScriptRegistered(GetType(cUtilMisc), ID_SCRIPT_TOOLTIPS) Then
                aPagina.ClientScript.RegisterStartupScript(GetType(cUtilMisc), ID_SCRIPT_TOOLTIPS,
                    "$(function () { if ($.fn.tooltip) { $('[data-toggle=""tooltip""]').tooltip(); } });", True)
            End If
        End Sub

#End Region

#Region " Browser "

        Public Function EsChrome(ByVal aPagina As Page) As Boolean
            Return pAgenteUsuario(aPagina).Contains("Chrome")
        End Function

        Public Function EsExplorer7_O_Menor(ByVal aPagina As Page) As Boolean
            Return pEsExplorerHasta(aPagina, 7)
        End Function

        Public Function EsExplorer8_O__Menor(ByVal aPagina As Page) As Boolean
            Return pEsExplorerHasta(aPagina, 8)
        End Function

        Public Function EsExplorer9_O__Menor(ByVal aPagina As Page) As Boolean
            Return pEsExplorerHasta(aPagina, 9)
        End Function

        Public Function EsExplorer10_O__Menor(ByVal aPagina As Page) As Boolean
            Return pEsExplorerHasta(aPagina, 10)
        End Function

        ''' <summary>
        ''' Internet Explorer 7 (or a later one in its compatibility view, which calls itself 7).
        ''' </summary>
        Public Function EsLaMierdaDelExplorer7(ByVal aPagina As Page) As Boolean
            Return pVersionExplorer(aPagina) = 7
        End Function

#End Region

#Region " Dates "

        ''' <summary>
        ''' The date format of the common area (FormatoFecha, a .NET format) written as the jQuery UI
        ''' datepicker writes it (dd/MM/yyyy gives dd/mm/yy).
        ''' </summary>
        Public Function CultureInfo2DateformatDatepicker(ByVal aCom As cComunArea) As String
            Dim Formato As String = aCom.FormatoFecha
            Dim Sb As New StringBuilder()
            Dim I As Integer = 0
            While I < Formato.Length
                Dim C As Char = Formato(I)
                Dim N As Integer = 1
                While I + N < Formato.Length AndAlso Formato(I + N) = C
                    N += 1
                End While
                Select Case C
                    Case "d"c
                        Sb.Append(If(N = 1, "d", If(N = 2, "dd", If(N = 3, "D", "DD"))))
                    Case "M"c
                        Sb.Append(If(N = 1, "m", If(N = 2, "mm", If(N = 3, "M", "MM"))))
                    Case "y"c
                        Sb.Append(If(N <= 2, "y", "yy"))
                    Case "'"c, """"c
                        ' A quoted literal is copied between single quotes.
                        Dim Fin As Integer = Formato.IndexOf(C, I + 1)
                        If Fin < 0 Then Fin = Formato.Length
                        Sb.Append("'" & Formato.Substring(I + 1, Fin - I - 1).Replace("'", "''") & "'")
                        N = Fin - I + 1
                    Case "\"c
                        If I + 1 < Formato.Length Then Sb.Append("'" & Formato(I + 1).ToString().Replace("'", "''") & "'")
                        N = 2
                    Case Else
                        Dim Trozo As String = New String(C, N)
                        If Char.IsLetter(C) Then Sb.Append("'" & Trozo & "'") Else Sb.Append(Trozo)
                End Select
                I += N
            End While
            Return Sb.ToString()
        End Function

        ''' <summary>
        ''' Script that turns the input IdControl into a jQuery UI datepicker with the user's date
        ''' format.
        ''' </summary>
        Public Function Script_Para_ActivarDatepicker(ByVal aCom As cComunArea, ByVal IdControl As String) As String
            Return "$(function () { $(" & pJs("#" & IdControl) & ").datepicker({ " &
                   "dateFormat: " & pJs(CultureInfo2DateformatDatepicker(aCom)) & ", " &
                   "firstDay: 1, changeMonth: true, changeYear: true, " &
                   "dayNamesMin: [" & aCom.GetWord("¬""Do"",""Lu"",""Ma"",""Mi"",""Ju"",""Vi"",""Sá""", Nothing) & "] }); });"
        End Function

        ''' <summary>
        ''' A date of the server (its local time) in the time zone of the user; unchanged when
        ''' there is no user or no date.
        ''' </summary>
        Public Function TimezoneSistema_A_TimeZoneUsuario(ByVal Fecha As Object, ByVal aCom As cComunArea) As cCIBFechaHora
            Dim Valor As Date
            If Not pObj2Fecha(Fecha, Valor) Then Return New cCIBFechaHora(Fecha)
            If aCom Is Nothing OrElse aCom.MiEmpleadoObject Is Nothing Then Return New cCIBFechaHora(Valor)
            Dim UTC As Date = cTimeZoneInfo.LocalTimeZoneInfo().ConvertTimeZoneDateToUTC(Valor)
            Return New cCIBFechaHora(aCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(UTC))
        End Function

        ''' <summary>
        ''' A date in the time zone of the user as the server's local time; unchanged when there is
        ''' no user or no date.
        ''' </summary>
        Public Function TimeZoneUsuario_A_TimezoneSistema(ByVal Fecha As Object, ByVal aCom As cComunArea) As cCIBFechaHora
            Dim Valor As Date
            If Not pObj2Fecha(Fecha, Valor) Then Return New cCIBFechaHora(Fecha)
            If aCom Is Nothing OrElse aCom.MiEmpleadoObject Is Nothing Then Return New cCIBFechaHora(Valor)
            Dim UTC As Date = aCom.MiEmpleadoObject.TimeZone.ConvertTimeZoneDateToUTC(Valor)
            Return New cCIBFechaHora(cTimeZoneInfo.LocalTimeZoneInfo().ConvertUTCToTimeZoneDate(UTC))
        End Function

#End Region

#Region " Texts "

        ''' <summary>
        ''' The text of a tree node: whole when it fits in MaxCaracteres; otherwise, when the node
        ''' is expanded, broken (at spaces) into lines of MaxCaracteres with &lt;br /&gt;, and when
        ''' it is not, cut with "...".
        ''' </summary>
        Public Function pAuxPreparaTextoArbol(ByVal Texto As String, ByVal MaxCaracteres As Integer, ByVal Expandido As Boolean) As String
            If Texto Is Nothing Then Return String.Empty
            If MaxCaracteres <= 0 OrElse Texto.Length <= MaxCaracteres Then Return Texto
            If Not Expandido Then Return Texto.Substring(0, Math.Max(MaxCaracteres - 3, 1)).TrimEnd() & "..."

            Dim Lineas As New List(Of String)
            Dim Linea As New StringBuilder()
            For Each Palabra As String In Texto.Split(" "c)
                While Palabra.Length > MaxCaracteres
                    If Linea.Length > 0 Then Lineas.Add(Linea.ToString()) : Linea.Clear()
                    Lineas.Add(Palabra.Substring(0, MaxCaracteres))
                    Palabra = Palabra.Substring(MaxCaracteres)
                End While
                If Linea.Length > 0 AndAlso Linea.Length + 1 + Palabra.Length > MaxCaracteres Then
                    Lineas.Add(Linea.ToString())
                    Linea.Clear()
                End If
                If Linea.Length > 0 Then Linea.Append(" ")
                Linea.Append(Palabra)
            Next
            If Linea.Length > 0 Then Lineas.Add(Linea.ToString())
            Return String.Join("<br />", Lineas)
        End Function

        ''' <summary>
        ''' A value for a URL parameter, encoded in full.
        ''' </summary>
        Public Function SaniticeParametro(ByVal Valor As String) As String
            Return cUtilCadena.Str2URLParam(Valor)
        End Function

#End Region

#Region " Private "

        Private Function pJs(ByVal Texto As String) As String
            Return cUtilCadena.Str2JavascriptParametro(If(Texto, String.Empty), "'")
        End Function

        Private Function pJsONull(ByVal Texto As String) As String
            If cUtilCadena.IsNull(Texto) Then Return "null"
            Return pJs(Texto)
        End Function

        Private Function pEnOnload(ByVal Codigo As String) As String
            Return "(function (f) { if (window.addEventListener) { window.addEventListener('load', f, false); } else { window.attachEvent('onload', f); } })(function () { " & Codigo & " });"
        End Function

        Private Function pClickEnId(ByVal Id As String) As String
            Return "var b = document.getElementById(" & pJs(Id) & "); if (b) { b.click(); }"
        End Function

        Private Function pTextoConfirmacion(ByVal aCom As cComunArea, ByVal Mensaje As String) As String
            Return cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(aCom.GetWord(Mensaje))
        End Function

        Private Function pEsError(ByVal Tipo As cApunteGen.eTiposDeAlert) As Boolean
            Select Case Tipo
                Case cApunteGen.eTiposDeAlert.Bad, cApunteGen.eTiposDeAlert.Danger, cApunteGen.eTiposDeAlert.Forbidden,
                     cApunteGen.eTiposDeAlert.Error, cApunteGen.eTiposDeAlert.tError, cApunteGen.eTiposDeAlert.Errores,
                     cApunteGen.eTiposDeAlert.ErrorAlGuardar_y_Alert, cApunteGen.eTiposDeAlert.Excepcion, cApunteGen.eTiposDeAlert.grave
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Function pEsAdvertencia(ByVal Tipo As cApunteGen.eTiposDeAlert) As Boolean
            Return Tipo = cApunteGen.eTiposDeAlert.Advertencia OrElse Tipo = cApunteGen.eTiposDeAlert.Warning
        End Function

        ''' <summary>
        ''' The alert function of the pages for a kind of alert.
        ''' </summary>
        Private Function pFuncionAlert(ByVal Tipo As cApunteGen.eTiposDeAlert) As String
            If pEsError(Tipo) Then Return "showError"
            If pEsAdvertencia(Tipo) Then Return "showWarning"
            Return "showInfo"
        End Function

        ''' <summary>
        ''' The kind of a confirmation dialog: confirm, info, warning or error.
        ''' </summary>
        Private Function pTipoConfirmacion(ByVal Tipo As cApunteGen.eTiposDeAlert) As String
            If pEsError(Tipo) Then Return "error"
            If pEsAdvertencia(Tipo) Then Return "warning"
            Select Case Tipo
                Case cApunteGen.eTiposDeAlert.INFO, cApunteGen.eTiposDeAlert.Informacion, cApunteGen.eTiposDeAlert.Information
                    Return "info"
                Case Else
                    Return "confirm"
            End Select
        End Function

        Private Sub pPrepararCelda(ByVal Celda As TableCell, ByVal Texto As String, ByVal Ancho As String, ByVal Clase As String)
            Celda.Text = If(Texto, String.Empty)
            If cUtilCadena.IsNotNull(Ancho) Then Celda.Width = Unit.Parse(Ancho.Trim(), System.Globalization.CultureInfo.InvariantCulture)
            If cUtilCadena.IsNotNull(Clase) Then Celda.CssClass = Clase
        End Sub

        Private Function pUrlConVersion(ByVal URL As String, ByVal Version As String) As String
            If cUtilCadena.IsNull(Version) Then Return URL
            Return URL & If(URL.Contains("?"), "&", "?") & "v=" & Uri.EscapeDataString(Version)
        End Function

        Private Function pBuscarControl(ByVal Raiz As Control, ByVal Id As String) As Control
            For Each Hijo As Control In Raiz.Controls
                If String.Equals(Hijo.ID, Id, StringComparison.Ordinal) Then Return Hijo
                Dim Encontrado As Control = pBuscarControl(Hijo, Id)
                If Encontrado IsNot Nothing Then Return Encontrado
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Notes in the exception where it went through: its Data "Donde" (newest last) and, for a
        ''' cCIBException without one, its Procedimiento.
        ''' </summary>
        Private Sub pAnotarExcepcion(ByVal Excepcion As Exception, ByVal Donde As String)
            If Excepcion Is Nothing OrElse cUtilCadena.IsNull(Donde) Then Return
            Dim Anterior As Object = Excepcion.Data(DATO_EXCEPCION_DONDE)
            Excepcion.Data(DATO_EXCEPCION_DONDE) = If(Anterior Is Nothing, Donde, CStr(Anterior) & " > " & Donde)
            Dim CIBEx As cCIBException = TryCast(Excepcion, cCIBException)
            If CIBEx IsNot Nothing AndAlso cUtilCadena.IsNull(CIBEx.Procedimiento) Then CIBEx.Procedimiento = Donde
        End Sub

        Private Sub pTrazarExcepcion(ByVal Excepcion As Exception, ByVal Donde As String)
            Diagnostics.Trace.TraceError(Donde & ": " & Excepcion.ToString())
        End Sub

        ''' <summary>
        ''' The common area of the control (or form) that reports an error; Nothing when it has none.
        ''' </summary>
        Private Function pComunAreaDe(ByVal Remitente As Object) As cComunArea
            Try
                If TypeOf Remitente Is cControlCampo Then Return DirectCast(Remitente, cControlCampo).MiCom
                If TypeOf Remitente Is cControlElementoFormulario Then Return DirectCast(Remitente, cControlElementoFormulario).MiCom
                If TypeOf Remitente Is cControlFormulario Then Return DirectCast(Remitente, cControlFormulario).MiCom
                If TypeOf Remitente Is cControlReglaCondicion Then Return DirectCast(Remitente, cControlReglaCondicion).MiCom
            Catch ex As Exception
                ' A control that is not fully built yet may fail to answer its common area.
            End Try
            Return Nothing
        End Function

        Private Function pAgenteUsuario(ByVal aPagina As Page) As String
            Dim Peticion As HttpRequest = Nothing
            If aPagina IsNot Nothing Then
                Peticion = aPagina.Request
            ElseIf HttpContext.Current IsNot Nothing Then
                Peticion = HttpContext.Current.Request
            End If
            If Peticion Is Nothing Then Return String.Empty
            Return If(Peticion.UserAgent, String.Empty)
        End Function

        ''' <summary>
        ''' The version of Internet Explorer of the request (11 for Trident without MSIE), 0 for
        ''' other browsers.
        ''' </summary>
        Private Function pVersionExplorer(ByVal aPagina As Page) As Integer
            Dim Agente As String = pAgenteUsuario(aPagina)
            Dim M As Match = Regex.Match(Agente, "MSIE (\d+)")
            If M.Success Then Return CInt(M.Groups(1).Value)
            If Agente.Contains("Trident/") Then Return 11
            Return 0
        End Function

        ''' <summary>
        ''' Internet Explorer of version Maxima or earlier.
        ''' </summary>
        Private Function pEsExplorerHasta(ByVal aPagina As Page, ByVal Maxima As Integer) As Boolean
            Dim Version As Integer = pVersionExplorer(aPagina)
            Return Version > 0 AndAlso Version <= Maxima
        End Function

        ''' <summary>
        ''' The date of a value: a Date, a text, or a date object of the program (cCIBFecha,
        ''' cCIBFechaHora…, through its Fecha unless IsNothing). False when there is none.
        ''' </summary>
        Private Function pObj2Fecha(ByVal Valor As Object, ByRef Fecha As Date) As Boolean
            If Valor Is Nothing OrElse IsDBNull(Valor) Then Return False
            If TypeOf Valor Is Date Then
                Fecha = CDate(Valor)
                Return True
            End If
            If TypeOf Valor Is String Then Return Date.TryParse(CStr(Valor), Fecha)
            Dim ObjFecha As Object = Valor
            If ObjFecha.IsNothing Then Return False
            Dim Interna As Object = ObjFecha.Fecha
            If Interna Is Nothing OrElse Not TypeOf Interna Is Date Then Return False
            Fecha = CDate(Interna)
            Return True
        End Function

#End Region

    End Module

End Namespace
