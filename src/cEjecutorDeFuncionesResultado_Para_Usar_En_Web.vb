Imports Microsoft.VisualBasic
Imports _Comunes
Imports _Apunte

Imports System.Web


Public Class cEjecutorDeFuncionesResultado_Para_Usar_En_Web
    Inherits cEjecutorDeFuncionesResultado

    ''' <summary>
    ''' Page that receives the server-side helpers' scripts, alerts, iframes and session entries;
    ''' the constructor sets it once. Paths that read Request, Session or FindControl from it
    ''' dereference it directly, so those actions need a live page here and fail with Nothing.
    ''' </summary>
    Public MiPagina As System.Web.UI.Page = Nothing

    ''' <summary>
    ''' Window feature list for a 1000 by 800 popup without toolbar, menu or location bar. It is
    ''' passed by getJavascript_pAccionOpenUrl and, when a new window is chosen, by
    ''' pAUX_AccionOpenForm_NewWindow_JAVASCRIPT. The server-side helpers spell out their own
    ''' shorter "status=0,width=1000,height=800 " string instead.
    ''' </summary>
    Const parametros As String = "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,status=0,width=1000,height=800"

    Sub New(ByVal acom As _Apunte.cComunArea,
                       ByVal Pagina As System.Web.UI.Page,
                       ByVal EsquemaXML As cSys_EsquemaXMLBase)
        ' The base executor receives the physical temporary path that cUtilMisc.GetPhysycalTmpPath
        ' computes from the same common area, together with the XML schema.
        MyBase.New(acom, cUtilMisc.GetPhysycalTmpPath(acom), EsquemaXML)
        MiPagina = Pagina
    End Sub


    ''' <summary>
    ''' Client-side dispatcher. It returns a JavaScript string for the action, or an empty string
    ''' when nothing has to run in the browser, and sets continuar to say whether later actions
    ''' should still be processed. url is the address of the page that raised the action; only the
    ''' agenda and macro case reads it, as the origin page for choosing between a new tab and the
    ''' current one. Any exception is logged through TrataError and turned into an empty script,
    ''' leaving continuar at whatever the case had already assigned.
    ''' </summary>
    Overrides Function EjecutarFuncionResultadoAsincrona(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef aMensaje As String, ByRef continuar As Boolean, ByVal url As String) As String
        Dim Ejecutado As String = String.Empty
        Try


            ' aMensaje is reset before the null check, so a Nothing action returns an empty script
            ' with an empty message and continuar untouched.
            aMensaje = String.Empty
            If aResultadoAccion Is Nothing Then Return String.Empty

            Select Case aResultadoAccion.TiPoFuncion

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_openurl
                    Ejecutado = getJavascript_pAccionOpenUrl(aResultadoAccion, aMensaje)
                    continuar = True


                Case cAccionResultadoCalculo.eTipoFuncion.DoNothing
                    ' The returned script throws when it runs, which stops the client script it is
                    ' executed in. continuar is False, so no further actions are turned into
                    ' script.
                    Ejecutado = " throw 'fin'; "
                    continuar = False


                Case cAccionResultadoCalculo.eTipoFuncion.Accion_continue

                    ' Accion_continue yields no script and stops the chain here, whereas the
                    ' server-side dispatcher sets Continuar True for the same type.
                    Ejecutado = String.Empty
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_info
                    Ejecutado = getJavascript_pAccionInfo(aResultadoAccion, aMensaje)
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_url
                    Ejecutado = getJavascript_pAccionUrl(aResultadoAccion, aMensaje)
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda, cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro
                    ' Agenda and macro actions share one builder, which compares the target with
                    ' the origin url given to this method.
                    Ejecutado = getJavascript_pAUX_AccionOpenUrl(aResultadoAccion, aMensaje, url)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Upload_OpenPreview
                    Ejecutado = getJavascript_pAccionUploadOpenPreview(aResultadoAccion, aMensaje)
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttribute, cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttributeFolder, cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttributeSearch
                    ' The three attribute types share one builder that navigates the current
                    ' window (_self), so the chain ends.
                    Ejecutado = getJavascript_pAccionAttribute(aResultadoAccion, aMensaje)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Download_File
                    ' File download, sub-repository, Be4Web and the three Invox types produce no
                    ' script in this dispatcher; only their continuar values differ. Their
                    ' server-side work lives in EjecutarFuncionResultado.
                    Ejecutado = String.Empty
                    continuar = False


                Case cAccionResultadoCalculo.eTipoFuncion.Accion_DownloadFileFromURL
                    Ejecutado = getJavascript_pAccionDownloadFileFromURL(aResultadoAccion, aMensaje)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenRepositorio
                    Ejecutado = getJavascript_pAccionOpenRepositorio(aResultadoAccion, aMensaje)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenSubRepositorio
                    Ejecutado = String.Empty
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenForm
                    Ejecutado = getJavascript_AccionOpenForm(aResultadoAccion, aMensaje)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenExcel, cAccionResultadoCalculo.eTipoFuncion.Accion_OpenExceln
                    Ejecutado = getJavascript_pAccionOpenExcel(aResultadoAccion, aMensaje)
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenReport
                    Ejecutado = getJavascript_pAccionOpenReport(aResultadoAccion, aMensaje)
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenBe4Web
                    Ejecutado = String.Empty
                    continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Upload_FileFromReport
                    ' The report upload is executed on the server even on this path, with its
                    ' boolean result discarded, so it contributes no script while the chain
                    ' continues.
                    pAccionUploadFileFromReport(aResultadoAccion, aMensaje)
                    Ejecutado = String.Empty
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Inbox_Call
                    Ejecutado = String.Empty
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Inbox_SMS
                    Ejecutado = String.Empty
                    continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Invox_Contact
                    Ejecutado = String.Empty
                    continuar = True

                Case Else
                    ' Types not listed above, such as Accion_DownloadDBFile, are resolved by the
                    ' base class with the same arguments.
                    Return MyBase.EjecutarFuncionResultadoAsincrona(aResultadoAccion, aMensaje, continuar, url)
            End Select


        Catch ex As Exception
            TrataError(ex, "EjecutarFuncionesResultadoAsincronas", "", False)
            Ejecutado = String.Empty
        End Try

        Return Ejecutado

    End Function



    ''' <summary>
    ''' Server-side dispatcher. It performs the action on the current request, returns its success
    ''' flag and sets Continuar to whether later actions should run. Some branches return at once,
    ''' while others only assign the function's return variable and leave through the final Return;
    ''' both give the helper's result. An exception returns False, and a Nothing action counts as
    ''' success with Continuar True.
    ''' </summary>
    Overrides Function EjecutarFuncionResultado(ByRef aResultadoAccion As cAccionResultadoCalculo,
                                       ByRef Continuar As Boolean,
                                       ByRef aMensaje As String) As Boolean
        Try

            ' Continuar starts as True, so any branch that does not assign it, and the early
            ' return for a Nothing action, let the chain go on.
            Continuar = True

            aMensaje = String.Empty
            If aResultadoAccion Is Nothing Then Return True

            Select Case aResultadoAccion.TiPoFuncion


                Case cAccionResultadoCalculo.eTipoFuncion.DoNothing
                    Continuar = False
                    Return True


                Case cAccionResultadoCalculo.eTipoFuncion.Accion_continue
                    Continuar = True
                    Return True


                Case cAccionResultadoCalculo.eTipoFuncion.Accion_info
                    EjecutarFuncionResultado = pAccionInfo(aResultadoAccion, aMensaje)
                    Continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_openurl
                    EjecutarFuncionResultado = pAccionOpenUrl(aResultadoAccion, aMensaje)
                    Continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_url
                    EjecutarFuncionResultado = pAccionUrl(aResultadoAccion, aMensaje)
                    Continuar = True

                ' Agenda actions go through pAccionOpenAgenda, which delegates to
                ' pAUX_AccionOpenUrl. Macros, in the next case, use pAccionExeMacro with its own
                ' URL and window rules.
                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda
                    EjecutarFuncionResultado = pAccionOpenAgenda(aResultadoAccion, aMensaje)
                    Continuar = False
                    Return EjecutarFuncionResultado

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro
                    EjecutarFuncionResultado = pAccionExeMacro(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Upload_OpenPreview
                    EjecutarFuncionResultado = pAccionUploadOpenPreview(aResultadoAccion, aMensaje)
                    Continuar = True
                    Return EjecutarFuncionResultado

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttribute
                    EjecutarFuncionResultado = pAccionOpenAttribute(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttributeFolder
                    EjecutarFuncionResultado = pAccionOpenFolder(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAttributeSearch
                    EjecutarFuncionResultado = pAccionOpenSearch(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Download_File
                    EjecutarFuncionResultado = pAccionOpenFile(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_DownloadFileFromURL
                    EjecutarFuncionResultado = pAccionDownloadFileFromURL(aResultadoAccion, aMensaje)
                    Continuar = False


                ' Database file download is handled only in this dispatcher; the client-side one
                ' leaves it to the base class. The chain keeps running after the file is sent.
                Case cAccionResultadoCalculo.eTipoFuncion.Accion_DownloadDBFile
                    EjecutarFuncionResultado = pAccionOpenDBFile(aResultadoAccion, aMensaje)
                    Continuar = True

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenRepositorio
                    EjecutarFuncionResultado = pAccionOpenRepositorio(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenSubRepositorio
                    EjecutarFuncionResultado = pAccionOpenSubRepositorio(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenForm
                    EjecutarFuncionResultado = pAccionOpenForm(aResultadoAccion, aMensaje)
                    Continuar = False

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenExcel, cAccionResultadoCalculo.eTipoFuncion.Accion_OpenExceln
                    EjecutarFuncionResultado = pAccionOpenExcel(aResultadoAccion, aMensaje)
                    Continuar = False
                    Return EjecutarFuncionResultado

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenReport
                    ' The report helpers set Continuar themselves: False for Reporting Services
                    ' and for Jasper views, True when a Jasper report is exported to file.
                    Return pAccionOpenReport(aResultadoAccion, aMensaje, False, Continuar)


                Case cAccionResultadoCalculo.eTipoFuncion.Accion_OpenBe4Web
                    EjecutarFuncionResultado = pAccionOpenBe4Web(aResultadoAccion, aMensaje, False)
                    Continuar = False
                    Return EjecutarFuncionResultado

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Upload_FileFromReport
                    EjecutarFuncionResultado = pAccionUploadFileFromReport(aResultadoAccion, aMensaje)
                    Continuar = True
                    Return EjecutarFuncionResultado

                ' ______________________________________________________________________________________________ INVOX 

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Inbox_Call
                    ' The three Invox actions go through _INVOX service objects and always keep
                    ' the chain running. Their result is the service call's own success flag.
                    Dim respuesta As Boolean = pAccionInvoxCall(aResultadoAccion, aMensaje)
                    Continuar = True
                    Return respuesta

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Inbox_SMS
                    Dim respuesta As Boolean = pAccionInvoxSMS(aResultadoAccion, aMensaje)
                    Continuar = True
                    Return respuesta

                Case cAccionResultadoCalculo.eTipoFuncion.Accion_Invox_Contact
                    Dim respuesta As Boolean = pAccionInvoxContact(aResultadoAccion, aMensaje)
                    Continuar = True
                    Return respuesta


                Case Else
                    Return MyBase.EjecutarFuncionResultado(aResultadoAccion, Continuar, aMensaje)
            End Select


        Catch ex As Exception
            TrataError(ex, "EjecutarFuncionesResultado", "", False)
            Return False
        End Try
        ' Reached only by branches that assigned EjecutarFuncionResultado without returning.
        Return EjecutarFuncionResultado
    End Function


    '******************************
    Protected Overridable Function pAccionUploadFileFromReport(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                               Optional ByRef MensajeError As String = "") As Boolean
        ' Renders a report and exports it into a file field of a form. Parametros needs at least
        ' seven entries: 0 the form catalogue name, 1 the file field that receives the output and
        ' 2 the value stored as IdRegistroDatos. Then come 3 title (translated), 4 report path, 5
        ' report parameters and 6 attributes, the open-report layout shifted by three. Each
        ' validation failure sets MensajeError, logs it and returns False. Once the viewer stage
        ' is reached the method returns True, even when building the viewer throws; in that case
        ' the message is set and logged.
        Dim viewer As Microsoft.Reporting.WebForms.ReportViewer
        Dim niFieldArchivo As cDatoProcesoArchivo


        Dim ReportInfo As New cReportInfo(MiCom)
        Dim NombreCampoFileSubida, NombreCampoFileContenidoXml As String
        Dim NombreCatFormulario As String
        Dim niFormulario As cCatalogFormulario

        If aFuncResultadoCalculo.Parametros.Length < 7 Then
            MensajeError = MiCom.GetWord("¬En los parametros faltan o están incompletos los datos del report", Nothing)
            Return False
        End If

        NombreCatFormulario = aFuncResultadoCalculo.Parametros(0).Trim
        NombreCampoFileContenidoXml = aFuncResultadoCalculo.Parametros(1).Trim
        NombreCampoFileSubida = aFuncResultadoCalculo.Parametros(2).Trim

        ' Parameters 0 to 2 must each be non-empty after trimming; the report values 3 to 6 are
        ' assigned as given.
        If cUtilCadena.IsNull(NombreCatFormulario) Or cUtilCadena.IsNull(NombreCampoFileContenidoXml) Or cUtilCadena.IsNull(NombreCampoFileSubida) Then
            MensajeError = "pAccionUploadFileFromReport:Error. Falta parametro obligatorio"
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        End If

        '***  CARGAR CAMPO CLAVES
        niFormulario = New _Apunte.cCatalogFormulario(MiCom)
        niFieldArchivo = Nothing
        If niFormulario.LoadXNombre(NombreCatFormulario, Nothing, True, False, "", "", True) = False Then
            MensajeError = "pAccionUploadFileFromReport:Error al abrir el formulario " + NombreCatFormulario
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        End If

        ' Parameter 2 is stored as the form's IdRegistroDatos before the field lookup below.
        niFormulario.IdRegistroDatos = NombreCampoFileSubida

        If Not niFormulario.DatosFormulario.Contains(NombreCampoFileContenidoXml) Then
            MensajeError = "pAccionUploadFileFromReport:Error. Falta campo " + NombreCampoFileContenidoXml + " en el formulario " + NombreCatFormulario
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        End If

        ' TypeOf ... Is gives False for Nothing, so a field entry that exists but holds Nothing is
        ' reported here as not being a file field.
        If Not TypeOf (niFormulario.DatosFormulario.Item(NombreCampoFileContenidoXml)) Is cDatoProcesoArchivo Then
            MensajeError = "pAccionUploadFileFromReport:Error. campo " + NombreCampoFileContenidoXml + " No es un campo archivo"
            MiCom.Log(MensajeError, "ERROR", "", "")
            Return False
        Else
            niFieldArchivo = DirectCast(niFormulario.DatosFormulario.Item(NombreCampoFileContenidoXml), cDatoProcesoArchivo)
            If niFieldArchivo Is Nothing Then
                MensajeError = "pAccionUploadFileFromReport:Error. campo " + NombreCampoFileContenidoXml + " No se ha podido cargar"
                MiCom.Log(MensajeError, "ERROR", "", "")
                Return False
            End If
        End If

        '***  Parametros
        If aFuncResultadoCalculo.Parametros.Length > 3 Then ReportInfo.Titulo = MiCom.GetWord(aFuncResultadoCalculo.Parametros(3).Trim, Nothing)
        If aFuncResultadoCalculo.Parametros.Length > 4 Then ReportInfo.RutaInforme = aFuncResultadoCalculo.Parametros(4).Trim
        If aFuncResultadoCalculo.Parametros.Length > 5 Then ReportInfo.SetParametros = aFuncResultadoCalculo.Parametros(5).Trim
        If aFuncResultadoCalculo.Parametros.Length > 6 Then ReportInfo.SetAtributos = aFuncResultadoCalculo.Parametros(6).Trim
        ' When the attributes leave ExportarAFichero off, an entry pairing "PDF" with "format" is
        ' added to strAtributos. The viewer is built in ExportarFichero mode either way.
        If Not ReportInfo.ExportarAFichero Then ReportInfo.strAtributos.Add("PDF", "format")

        '***Contruir Report
        viewer = New Microsoft.Reporting.WebForms.ReportViewer

        Try
            ' ExportarFichero mode receives niFieldArchivo as its target, and cUtilReport builds
            ' the viewer against MiPagina.
            cUtilReport.ContruirReportViewer(viewer, MiPagina, ReportInfo, cUtilReport.ModoPresentacionReporte.ExportarFichero, niFieldArchivo)
        Catch ex As Exception
            MensajeError = "pAccionUploadFileFromReport: No se pudo construir Report Viewer: " & vbNewLine & ex.Message
            MiCom.Log(MensajeError, "ERROR", "", "")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Client-side report opener. Parametros 0 to 3 are optional: title (translated through
    ''' GetWord), report path, report parameters and attributes. CONFIG_REPORTING_TIPO is lowercased
    ''' and trimmed, with "reporting services" as default, and selects the viewer page. Only the
    ''' exact value "jasper reports" leads to WFJRView2.aspx; any other value uses Reporting
    ''' Services.
    ''' </summary>
    Protected Overridable Function getJavascript_pAccionOpenReport(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            ByRef MensajeError As String) As String
        Dim URLIniciar As String = String.Empty
        Dim ReportInfo As New cReportInfo(MiCom)

        If aFuncResultadoCalculo.Parametros.Length > 0 Then ReportInfo.Titulo = MiCom.GetWord(aFuncResultadoCalculo.Parametros(0).Trim, Nothing)
        If aFuncResultadoCalculo.Parametros.Length > 1 Then ReportInfo.RutaInforme = aFuncResultadoCalculo.Parametros(1).Trim
        If aFuncResultadoCalculo.Parametros.Length > 2 Then ReportInfo.SetParametros = aFuncResultadoCalculo.Parametros(2).Trim
        If aFuncResultadoCalculo.Parametros.Length > 3 Then ReportInfo.SetAtributos = aFuncResultadoCalculo.Parametros(3).Trim

        Dim tipoReporting As String = MiCom.Get_ConfigValue2String("CONFIG_REPORTING_TIPO", "reporting services").ToLower.Trim

        If tipoReporting = "jasper reports" Then
            URLIniciar = "./WFJRView2.aspx?identif=" & ReportInfo.Identif
        Else
            ' An export-to-file report is handed to ContruirReportViewer right away, and the
            ' method returns an empty script without storing ReportInfo in the session or creating
            ' a credential.
            If ReportInfo.ExportarAFichero Then
                Dim viewer As New Microsoft.Reporting.WebForms.ReportViewer
                cUtilReport.ContruirReportViewer(viewer, MiPagina, ReportInfo, cUtilReport.ModoPresentacionReporte.ExportarFichero, Nothing)
                Return URLIniciar
            Else
                URLIniciar = "./xls/WFReport.aspx?identif=" & ReportInfo.Identif
            End If
        End If


        ' The session key is built from the same Identif that the URL carries as identif. The
        ' credential is registered before the script that opens the URL is built.
        HttpContext.Current.Session("WFReportInfo" & ReportInfo.Identif) = ReportInfo
        cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)

        Return cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, String.Empty, String.Empty, False)

    End Function


    ''' <summary>
    ''' Same CONFIG_REPORTING_TIPO rule as the client-side opener: only "jasper reports", after
    ''' lowercasing and trimming, picks the Jasper variant.
    ''' </summary>
    Protected Overridable Function pAccionOpenReport(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                     ByRef MensajeError As String,
                                                     ByRef ForzarSiempreEnLaMismaVentana As Boolean,
                                                     ByRef Continuar As Boolean) As Boolean
        Dim tipoReporting As String = MiCom.Get_ConfigValue2String("CONFIG_REPORTING_TIPO", "reporting services").ToLower.Trim

        If tipoReporting = "jasper reports" Then
            Return pAccionOpenReport_JasperReports(aFuncResultadoCalculo, MensajeError, ForzarSiempreEnLaMismaVentana, Continuar)
        Else
            Return pAccionOpenReport_ReportingServices(aFuncResultadoCalculo, MensajeError, ForzarSiempreEnLaMismaVentana, Continuar)
        End If
    End Function

    ''' <summary>
    ''' Reporting Services variant; it always sets Continuar False and returns True. Export-to-file
    ''' reports go to cUtilReport.ContruirReportViewer in ExportarFichero mode. Other reports get a
    ''' ReportInfo session entry and open ./xls/WFReport.aspx in one of two ways. With
    ''' ForzarSiempreEnLaMismaVentana set, the same window is used through
    ''' ComprobarAntesDeCambiarDePagina; otherwise a layered 1000 by 800 window opens. The
    ''' dispatcher always passes False for that flag.
    ''' </summary>
    Protected Overridable Function pAccionOpenReport_ReportingServices(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            ByRef MensajeError As String,
                                            ByRef ForzarSiempreEnLaMismaVentana As Boolean,
                                            ByRef Continuar As Boolean) As Boolean

        Continuar = False

        Dim URLIniciar As String

        Dim ReportInfo As New cReportInfo(MiCom)

        If aFuncResultadoCalculo.Parametros.Length > 0 Then ReportInfo.Titulo = MiCom.GetWord(aFuncResultadoCalculo.Parametros(0).Trim, Nothing)
        If aFuncResultadoCalculo.Parametros.Length > 1 Then ReportInfo.RutaInforme = aFuncResultadoCalculo.Parametros(1).Trim
        If aFuncResultadoCalculo.Parametros.Length > 2 Then ReportInfo.SetParametros = aFuncResultadoCalculo.Parametros(2).Trim
        If aFuncResultadoCalculo.Parametros.Length > 3 Then ReportInfo.SetAtributos = aFuncResultadoCalculo.Parametros(3).Trim

        If ReportInfo.ExportarAFichero Then
            Dim viewer As New Microsoft.Reporting.WebForms.ReportViewer
            cUtilReport.ContruirReportViewer(viewer, MiPagina, ReportInfo, cUtilReport.ModoPresentacionReporte.ExportarFichero, Nothing)
        Else
            URLIniciar = "./xls/WFReport.aspx?identif=" & ReportInfo.Identif

            MiPagina.Session("WFReportInfo" & ReportInfo.Identif) = ReportInfo

            If ForzarSiempreEnLaMismaVentana Then
                MiCom.CrearCredencial(URLIniciar, "")
                ' The onload script passes 'INFO_Tocado', the target URL and the translated
                ' unsaved-changes warning to the page's ComprobarAntesDeCambiarDePagina. The URL
                ' is placed between literal single quotes as it stands.
                cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado','" & URLIniciar & "','" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")
            Else
                Try
                    ' Failures to open the window are swallowed, so the method still reports
                    ' success.
                    cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URLIniciar, "", "status=0,width=1000,height=800 ")
                Catch ex As Exception

                End Try

            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Jasper variant. The report always goes to ./WFJRView2.aspx, with its ReportInfo stored in
    ''' the session and a credential created before the branch. Export-to-file reports load through
    ''' an iframe inside the MyBody control and keep the chain running (Continuar True). Other
    ''' reports stop the chain and open either in the same window or through AbrirVentana_.
    ''' </summary>
    Protected Overridable Function pAccionOpenReport_JasperReports(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            ByRef MensajeError As String,
                                            ByRef ForzarSiempreEnLaMismaVentana As Boolean,
                                            ByRef Continuar As Boolean) As Boolean

        Dim URLIniciar As String
        Dim ReportInfo As New cReportInfo(MiCom)

        If aFuncResultadoCalculo.Parametros.Length > 0 Then ReportInfo.Titulo = MiCom.GetWord(aFuncResultadoCalculo.Parametros(0).Trim, Nothing)
        If aFuncResultadoCalculo.Parametros.Length > 1 Then ReportInfo.RutaInforme = aFuncResultadoCalculo.Parametros(1).Trim
        If aFuncResultadoCalculo.Parametros.Length > 2 Then ReportInfo.SetParametros = aFuncResultadoCalculo.Parametros(2).Trim
        If aFuncResultadoCalculo.Parametros.Length > 3 Then ReportInfo.SetAtributos = aFuncResultadoCalculo.Parametros(3).Trim

        URLIniciar = "./WFJRView2.aspx?identif=" & ReportInfo.Identif
        MiPagina.Session("WFReportInfo" & ReportInfo.Identif) = ReportInfo


        MiCom.CrearCredencial(URLIniciar, "")

        If ReportInfo.ExportarAFichero Then
            Continuar = True
            Dim FieldId As String = "WFReportInfo" & ReportInfo.Identif

            ' MyBody must exist on the page. If FindControl returns Nothing, the next line throws,
            ' and the dispatcher's handler turns that into a False result.
            Dim MyIframeContainer As System.Web.UI.Control = MiPagina.FindControl("MyBody")

            ' The iframe ID equals the session key, so a second run with the same Identif replaces
            ' the earlier iframe rather than adding another control with the same ID.
            If Not MyIframeContainer.FindControl(FieldId) Is Nothing Then
                MyIframeContainer.Controls.Remove(MyIframeContainer.FindControl(FieldId))
            End If

            Dim newiframe As New System.Web.UI.HtmlControls.HtmlGenericControl("iframe")
            newiframe.ID = FieldId
            newiframe.Attributes("src") = URLIniciar
            MyIframeContainer.Controls.Add(newiframe)

        Else
            Continuar = False

            If ForzarSiempreEnLaMismaVentana Then
                cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado','" & URLIniciar & "','" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")
            Else
                Try
                    cUtilMisc.AbrirVentana_(MiPagina, URLIniciar, "", "")
                Catch ex As Exception

                End Try

            End If
        End If
        Return True
    End Function


    '******************************
    Protected Overridable Function pAccionOpenBe4Web(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            Optional ByRef MensajeError As String = "",
                                            Optional ByRef ForzarSiempreEnLaMismaVentana As Boolean = False
                                            ) As Boolean

        Dim Informe As String = Nothing
        Dim Servidor As String = Nothing
        Dim Base As String = Nothing
        Dim Usuario As String = Nothing
        Dim Password As String = Nothing


        If aFuncResultadoCalculo.Parametros.Length > 0 Then Informe = aFuncResultadoCalculo.Parametros(0).Trim
        If aFuncResultadoCalculo.Parametros.Length > 1 Then Servidor = aFuncResultadoCalculo.Parametros(1).Trim
        If aFuncResultadoCalculo.Parametros.Length > 2 Then Base = aFuncResultadoCalculo.Parametros(2).Trim
        If aFuncResultadoCalculo.Parametros.Length > 3 Then Usuario = aFuncResultadoCalculo.Parametros(3).Trim
        If aFuncResultadoCalculo.Parametros.Length > 4 Then Password = aFuncResultadoCalculo.Parametros(3).Trim


        Return False
    End Function


    '******************************
    Protected Overridable Function getJavascript_pAccionOpenUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String) As String
        ' Client-side open-url. Parameter 0 is the URL, trimmed. With Parametros Nothing the URL
        ' stays empty, and a script for an empty URL is still returned. The window gets the 1000
        ' by 800 feature list in parametros and no target name.
        Dim URLIniciar As String = String.Empty
        Dim js As String

        If Not aFuncResultadoCalculo.Parametros Is Nothing Then
            URLIniciar = aFuncResultadoCalculo.Parametros(0).Trim
        End If

        cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)
        js = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, String.Empty, parametros, False)
        Return js

    End Function

    ''' <summary>
    ''' Server-side open-url; parameter 0 is the URL, and the method always returns True.
    ''' </summary>
    Protected Overridable Function pAccionOpenUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "",
                                        Optional ByVal aToken As cToken = Nothing) As Boolean
        Dim URLIniciar As String = String.Empty

        If Not aFuncResultadoCalculo.Parametros Is Nothing Then
            URLIniciar = aFuncResultadoCalculo.Parametros(0).Trim

        End If

        ' Without a token the URL opens in a layered 1000 by 800 window. With a token, the current
        ' page navigates to it after the unsaved-changes check. The dispatcher passes no token, so
        ' from there the layered window is always used.
        Dim IsClickEnFormulario = True

        If Not aToken Is Nothing Then
            IsClickEnFormulario = False
        End If

        If IsClickEnFormulario Then
            cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URLIniciar, "", "status=0,width=1000,height=800 ")
        Else

            MiCom.CrearCredencial(URLIniciar, "")
            ' The URL goes through Str2JavascriptParametro with a single-quote delimiter. Its
            ' result sits in the argument list without quotes of its own, unlike the report and
            ' macro scripts that splice the URL between literal quotes.
            cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado'," & _Comunes.cUtilCadena.Str2JavascriptParametro(URLIniciar, "'") & ",'" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")

        End If


        Return True

    End Function

    '******************************
    Protected Overridable Function getJavascript_pAccionUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String) As String
        ' Client-side url action. Parametros are 0 the URL, 1 the target, 2 a modal flag, and 3
        ' onward window features, which are rejoined with commas. Example:
        ' ["./a.aspx","_blank","0","width=500","height=300"] gives propiedades
        ' "width=500,height=300". An empty joined result becomes Nothing.
        Dim URLIniciar As String = String.Empty
        Dim js As String
        Dim usar_target_id As Boolean

        Dim cTarget = String.Empty
        Dim propiedades As String = Nothing
        Dim esModal As Boolean = False

        'ABRIR_EN_TAB = abrir=_tab|[,propiedades=x]
        'ABRIR_EN_IFRAME = abrir=_iframe[,target=x][,propiedades=x]
        'ABRIR_EN_ID = abrir=id|[target=x][,propiedades=x]
        'ABRIR_EN_VENTANAPOPUP = abrir=popup[,propiedades=x]
        'ABRIR_EN_VENTANAMODAL = abrir=modal[,propiedades=x]

        If Not aFuncResultadoCalculo.Parametros Is Nothing Then
            URLIniciar = aFuncResultadoCalculo.Parametros(0).Trim
            If aFuncResultadoCalculo.Parametros.Length > 1 Then
                cTarget = aFuncResultadoCalculo.Parametros(1)
                If cUtilCadena.IsNull(cTarget) Then
                    cTarget = String.Empty
                ElseIf cTarget.ToLower.Trim = "_tab" Then
                    esModal = True
                End If
            End If
            If aFuncResultadoCalculo.Parametros.Length > 2 Then
                esModal = cUtilCadena.Str2Bool(aFuncResultadoCalculo.Parametros(2), False)
            End If
            If aFuncResultadoCalculo.Parametros.Length > 3 Then
                propiedades = aFuncResultadoCalculo.Parametros(3)
                For contParam As Integer = 4 To aFuncResultadoCalculo.Parametros.Length - 1
                    propiedades &= "," & aFuncResultadoCalculo.Parametros(contParam)
                Next
                If cUtilCadena.IsNull(propiedades) Then propiedades = Nothing
            End If
            ' A modal open with no features gets the default toolbar-free list, which, unlike
            ' parametros, carries no width or height.
            If esModal And cUtilCadena.IsNull(propiedades) Then
                propiedades = "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1"
            End If
        End If

        ' Only a "_self" target (any case, trimmed) navigates the current window. Every other
        ' target, including an empty one, opens through window script after an asynchronous
        ' credential. Example: target "_SELF " gives usar_target_id False.
        usar_target_id = IIf(cTarget.ToLower.Trim = "_self", False, True)

        If usar_target_id Then
            MiCom.Log("Window.Open URL=" & URLIniciar & vbCrLf & " TARGET=" & cTarget & vbCrLf, "TRAZA", "", "")
            cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)
            js = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, cTarget, propiedades, False)
        Else
            ' Same-window navigation creates the credential only when SEGURIDAD_CREDENCIALES is
            ' enabled. The emitted script performs the open only when the client function
            ' SalirSinGrabar, given 'INFO_Tocado' and the warning, returns a true value.
            If MiCom.Habilitado("SEGURIDAD_CREDENCIALES") Then MiCom.CrearCredencial(URLIniciar, "")
            MiCom.Log(" URL=" & URLIniciar & vbCrLf & " TARGET=" & cTarget & vbCrLf, "TRAZA", "", "")
            js = "if (SalirSinGrabar('INFO_Tocado','" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "')) { " & cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, cTarget, propiedades, True) & " }"
        End If

        Return js

    End Function

    '******************************
    Protected Overridable Function pAccionUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "",
                                        Optional ByVal aToken As cToken = Nothing) As Boolean
        ' Server-side url action with the same parameter layout as getJavascript_pAccionUrl: 0 the
        ' URL, 1 the target, 2 a modal flag, 3 onward features joined with commas. A "_tab" target
        ' also sets esTab, which keeps the default popup features off a tab even when parameter 2
        ' asks for modal.
        Dim URLIniciar As String = String.Empty
        Dim cTarget = String.Empty
        Dim propiedades As String = Nothing
        Dim esModal As Boolean = False
        Dim esTab As Boolean = False

        If Not aFuncResultadoCalculo.Parametros Is Nothing Then
            'accion=openurl,url= [,target=x][,propiedades=y]
            URLIniciar = aFuncResultadoCalculo.Parametros(0).Trim
            If aFuncResultadoCalculo.Parametros.Length > 1 Then
                cTarget = aFuncResultadoCalculo.Parametros(1)
                If cUtilCadena.IsNull(cTarget) Then
                    cTarget = String.Empty
                ElseIf cTarget.ToLower.Trim = "_tab" Then
                    esTab = True : esModal = True
                End If
            End If
            If aFuncResultadoCalculo.Parametros.Length > 2 Then
                esModal = cUtilCadena.Str2Bool(aFuncResultadoCalculo.Parametros(2), False)
            End If
            If aFuncResultadoCalculo.Parametros.Length > 3 Then
                propiedades = aFuncResultadoCalculo.Parametros(3)
                For contParam As Integer = 4 To aFuncResultadoCalculo.Parametros.Length - 1
                    propiedades &= "," & aFuncResultadoCalculo.Parametros(contParam)
                Next
                If cUtilCadena.IsNull(propiedades) Then propiedades = Nothing
            End If
            If esModal And Not esTab And cUtilCadena.IsNull(propiedades) Then
                propiedades = "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1"
            End If
        End If

        ' A new window opens unless the target is "_self", or a token is present and the target is
        ' empty. Trace: a token with target "" navigates through location.href; a token with
        ' target "_blank" opens a window; no token with "_self" runs the unsaved-changes check.
        Dim IsClickEnFormulario = True

        If Not aToken Is Nothing Then
            If cUtilCadena.IsNull(cTarget) Then
                IsClickEnFormulario = False
            End If
        End If

        If cTarget.ToLower.Trim = "_self" Then
            IsClickEnFormulario = False
        End If

        If IsClickEnFormulario Then
            MiCom.Log("Window.Open URL=" & URLIniciar & vbCrLf & " TARGET=" & cTarget & vbCrLf & "Token=" & IIf(aToken Is Nothing, "NO", "SI"), "TRAZA")
            'Si es vacio o _blank
            cUtilMisc.AbrirVentana_ConCredencial(MiCom, MiPagina, URLIniciar, cTarget, propiedades)


        Else

            If MiCom.Habilitado("SEGURIDAD_CREDENCIALES") Then
                MiCom.CrearCredencial(URLIniciar, "")
            End If

            ' Without a token, the navigation goes through ComprobarAntesDeCambiarDePagina. With a
            ' token, the page jumps directly with location.href and no unsaved-changes prompt.
            If aToken Is Nothing Then
                MiCom.Log("URL=" & URLIniciar & vbCrLf & " TARGET=" & cTarget & vbCrLf & "Token=" & IIf(aToken Is Nothing, "NO", "SI"), "TRAZA")
                cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado'," & _Comunes.cUtilCadena.Str2JavascriptParametro(URLIniciar, "'") & ",'" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")
            Else
                MiCom.Log("Location.href URL=" & URLIniciar & vbCrLf & " TARGET=" & cTarget & vbCrLf & "Token=" & IIf(aToken Is Nothing, "NO", "SI"), "TRAZA")
                cUtilMisc.AniadirScriptEnOnload(MiPagina, "location.href=" & _Comunes.cUtilCadena.Str2JavascriptParametro(URLIniciar, "'"))
            End If

        End If


        Return True

    End Function


    '******************************
    Protected Overridable Function getJavascript_pAccionUploadOpenPreview(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                    ByRef MensajeError As String) As String
        ' Parameter 0, the data id, is required: an empty or Nothing Parametros makes the indexing
        ' throw, and the dispatcher returns an empty script. Parameter 1 is the print flag.
        ' Example: ["45"] gives "./WFProcesoPrint.aspx?id=45&print=0". Unlike the server-side
        ' version there is no mail option and no window name.
        Dim IdDato As String = aFuncResultadoCalculo.Parametros(0).Trim
        Dim URL2open As String
        Dim Print As Boolean = False

        If aFuncResultadoCalculo.Parametros.Length > 1 Then
            Print = cUtilCadena.Str2Bool(aFuncResultadoCalculo.Parametros(1), False)
        End If

        URL2open = "./WFProcesoPrint.aspx?id=" & IdDato & "&print=" & IIf(Print, "1", "0")

        cUtilMisc.CrearCredencial_Asincrono(MiCom, URL2open)
        Return cUtilMisc.getAbrirVentana_JAVASCRIPT(URL2open, String.Empty, String.Empty, False)
    End Function

    ''' <summary>
    ''' Server-side preview. Without a token, the preview opens in a window whose target name is
    ''' "Preview" plus the id, so each id gets its own name. With a token, the current page
    ''' navigates to it after the unsaved-changes check, and the credential is created only when
    ''' SEGURIDAD_CREDENCIALES is enabled.
    ''' </summary>
    Protected Overridable Function pAccionUploadOpenPreview(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                    Optional ByRef MensajeError As String = "",
                                    Optional ByVal aToken As cToken = Nothing) As Boolean
        Dim abrirSoloPlantilla = True

        If Not aToken Is Nothing Then
            abrirSoloPlantilla = False
        End If

        Dim IdDato As String = aFuncResultadoCalculo.Parametros(0).Trim
        Dim URL2open As String
        Dim Print As Boolean = False
        Dim Mail As Boolean = False
        If aFuncResultadoCalculo.Parametros.Length > 1 Then
            ' Parameter 1 is lowercased and read twice: Str2Bool decides print, and the literal
            ' "2" or "mail" adds &mail=1. Example: ["45","mail"] yields "...?id=45&print=" plus
            ' Str2Bool("mail") as 1 or 0, followed by "&mail=1".
            Dim p As String = aFuncResultadoCalculo.Parametros(1).Trim.ToLower

            Print = cUtilCadena.Str2Bool(p, False)
            If p = "2" Or p = "mail" Then
                Mail = True
            End If

        End If

        URL2open = "./WFProcesoPrint.aspx?id=" & IdDato & "&print=" & IIf(Print, "1", "0") & IIf(Mail, "&mail=1", String.Empty)

        If abrirSoloPlantilla Then
            cUtilMisc.AbrirVentana_ConCredencial(MiCom, MiPagina, URL2open, "Preview" & IdDato, "")
        Else
            If MiCom.Habilitado("SEGURIDAD_CREDENCIALES") Then
                MiCom.CrearCredencial(URL2open, "")
            End If

            cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado'," & _Comunes.cUtilCadena.Str2JavascriptParametro(URL2open, "'") & ",'" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")
        End If


        Return True
    End Function

    '******************************
    Protected Function pNuevaVentana(ByVal aURL As String, ByVal Navigate As String, ByVal ParamNuevaVentana As String, ByVal aToken As cToken) As Boolean

        ' Decides whether a macro opens in a new window; callers pass aURL and ParamNuevaVentana
        ' lowercased, and a token always means the current window. On pages outside the list
        ' below, a new window is the default, and only "_self" keeps the current one. On the
        ' listed pages, an empty override follows CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA, "0" or
        ' "_self" force the current window, and "1", "_blank" or "_tab" force a new one. Any other
        ' value keeps the configuration value assigned first.
        If Not aToken Is Nothing Then
            Return False
        End If

        Dim config As Boolean

        config = MiCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA")

        pNuevaVentana = config


        ' Example: aURL "/app/wfcalendario.aspx" with override "" and the key off gives False;
        ' aURL "/app/wfother.aspx" with the same override gives True regardless of the key.
        If Not (aURL.Contains("wfinicioform.aspx") Or
            aURL.Contains("wfrepositorioform.aspx") Or
            aURL.Contains("wfprimervistazoform.aspx") Or
            aURL.Contains("wforganigrama.aspx") Or
            aURL.Contains("wfprimervistazoform.aspx") Or
            aURL.Contains("wfnuevoseleccion.aspx") Or
            aURL.Contains("wfcalendario.aspx") Or
            (aURL.Contains("wfproceso.aspx") And Navigate = "1")) Then

            If ParamNuevaVentana = "_self" Then
                ' SI SOLO ES DE ESTE TIPO
                pNuevaVentana = False
            Else
                pNuevaVentana = True
            End If

        Else
            If cUtilCadena.IsNull(ParamNuevaVentana) Then
                '---SI SOLO ES DE ESTE TIPO
                pNuevaVentana = MiCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA")
            ElseIf ParamNuevaVentana = "0" Or ParamNuevaVentana = "_self" Then
                pNuevaVentana = False 'prevalece lo hardcodeado
            ElseIf ParamNuevaVentana = "1" Or ParamNuevaVentana = "_blank" Or ParamNuevaVentana = "_tab" Then
                pNuevaVentana = True 'prevalece lo hardcodeado
            End If
        End If
    End Function

    '******************************
    Protected Overridable Function pAccionExeMacro(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "",
                                        Optional ByVal aToken As cToken = Nothing) As Boolean
        ' Opens the process page for the action's macro. It returns False when the action is
        ' Nothing, has no Macro or is not Accion_exeMacro, or when anything throws (the message
        ' goes to MensajeError); otherwise it returns True. Parameter 1 is the per-action window
        ' override, passed to pNuevaVentana with the current path and its navigate query value.
        Try


            If aFuncResultadoCalculo Is Nothing Then Return False
            If aFuncResultadoCalculo.Macro Is Nothing Then Return False
            If aFuncResultadoCalculo.TiPoFuncion <> cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then Return False

            Dim URL2open As String = String.Empty

            ' Calendar macros also carry the macro's process as TP. Example: process 3 and macro
            ' 12 give "./WFProceso.aspx?Id=0&TA=<CALENDARIO value>&TP=3&macro=12". Other types
            ' send only TA and macro.
            If aFuncResultadoCalculo.Macro.Tipo = eCatalogAgenda.CALENDARIO Then
                URL2open = "./WFProceso.aspx?Id=0&TA=" & eCatalogAgenda.CALENDARIO & "&TP=" & aFuncResultadoCalculo.Macro.WF_Proceso & "&macro=" & aFuncResultadoCalculo.Macro.Id
            Else
                URL2open = "./WFProceso.aspx?Id=0&TA=" & aFuncResultadoCalculo.Macro.Tipo & "&macro=" & aFuncResultadoCalculo.Macro.Id
            End If


            Dim ConParam As String = String.Empty
            Dim ConNuevaVentana As String = String.Empty
            ' The request's local path, lowercased, is what pNuevaVentana matches against its page
            ' list. navigate comes from the current query string and becomes "" when absent.
            Dim aURL As String = MiPagina.Request.Url.LocalPath.ToString.Trim.ToLower
            Dim Navigate As String = MiPagina.Request.QueryString.Item("navigate")

            Navigate = IIf(cUtilCadena.IsNull(Navigate), String.Empty, Navigate)

            Dim pNuevaVentanaSINOFORZADO As String
            pNuevaVentanaSINOFORZADO = String.Empty

            If aFuncResultadoCalculo.Parametros.Length > 1 Then pNuevaVentanaSINOFORZADO = aFuncResultadoCalculo.Parametros(1).ToLower.Trim

            Dim abrirEnNuevaPagina As Boolean = pNuevaVentana(aURL, Navigate, pNuevaVentanaSINOFORZADO, aToken)

            If abrirEnNuevaPagina Then

                ' The same configuration key, read as a string, picks the opener: "_tab" uses
                ' AbrirVentana_ConCredencial, and any other value uses the layered 1000 by 800
                ' window. pNuevaVentana can choose a new window while the key is off, and then the
                ' layered window is the one used.
                Dim plantillaOpenAgenda As String = MiCom.Get_ConfigValue2String("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA", String.Empty).ToLower.Trim 'false, _blank, _tab

                If plantillaOpenAgenda = "_tab" Then
                    cUtilMisc.AbrirVentana_ConCredencial(MiCom, MiPagina, URL2open, "", "")
                Else
                    cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URL2open, "", "status=0,width=1000,height=800 ")
                End If

            Else

                ' In the current window, a token adds navigate=1 only for full access, plus tk
                ' with its key. Example with AccesoCompleto False and ClaveToken "abc":
                ' "...&macro=12&tk=abc". Without a token navigate=1 is always added.
                If Not aToken Is Nothing Then
                    URL2open &= IIf(aToken.AccesoCompleto, "&navigate=1", "") & "&tk=" & aToken.ClaveToken
                Else
                    URL2open &= "&navigate=1"
                End If

                MiCom.CrearCredencial(URL2open, "")
                cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado','" & URL2open & "','" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")


                ' Only token-less opens record the macro id as origin through
                ' cUtilcomportamientoAlCerrarAgenda; opens with a token skip it.
                If aToken Is Nothing Then
                    Dim IdOrigen As String = aFuncResultadoCalculo.Macro.Id
                    cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda(MiCom, MiPagina, IdOrigen)
                End If

            End If

            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            Return False
        End Try
    End Function


    '******************************
    Protected Overridable Function getJavascript_pAccionOpenExcel(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                ByRef MensajeError As String) As String
        ' Builds ./xls/WFCampoForm2Excel.aspx from parameters 0 to 3 as form, cform, id and pid,
        ' and opens it in _blank; a missing parameter 0 yields an empty script. Example:
        ' ["F1","C2","7"] gives "./xls/WFCampoForm2Excel.aspx?form=F1&cform=C2&id=7". Values are
        ' trimmed and concatenated as given.
        Dim URLIniciar As String = String.Empty
        Dim js As String

        If aFuncResultadoCalculo.Parametro(0, Nothing) Is Nothing Then
            Return String.Empty
        Else
            URLIniciar = "./xls/WFCampoForm2Excel.aspx"

            If aFuncResultadoCalculo.Parametros.Length > 0 Then
                URLIniciar &= "?form=" & aFuncResultadoCalculo.Parametros(0).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 1 Then
                URLIniciar &= "&cform=" & aFuncResultadoCalculo.Parametros(1).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 2 Then
                URLIniciar &= "&id=" & aFuncResultadoCalculo.Parametros(2).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 3 Then
                URLIniciar &= "&pid=" & aFuncResultadoCalculo.Parametros(3).Trim
            End If

            cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)
            js = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, "_blank", String.Empty, False)

            Return js

        End If

    End Function

    ''' <summary>
    ''' Builds the same URL as getJavascript_pAccionOpenExcel, and a missing parameter 0 returns
    ''' False. CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA chooses a layered window; otherwise the
    ''' URL is handed to OpenURLfileInIframe on MiPagina.
    ''' </summary>
    Protected Overridable Function pAccionOpenExcel(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "",
                                                Optional ByVal aToken As cToken = Nothing) As Boolean
        Dim URLIniciar As String = String.Empty

        If aFuncResultadoCalculo.Parametro(0, Nothing) Is Nothing Then
            Return False
        Else
            URLIniciar = "./xls/WFCampoForm2Excel.aspx"

            If aFuncResultadoCalculo.Parametros.Length > 0 Then
                URLIniciar &= "?form=" & aFuncResultadoCalculo.Parametros(0).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 1 Then
                URLIniciar &= "&cform=" & aFuncResultadoCalculo.Parametros(1).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 2 Then
                URLIniciar &= "&id=" & aFuncResultadoCalculo.Parametros(2).Trim
            End If

            If aFuncResultadoCalculo.Parametros.Length > 3 Then
                URLIniciar &= "&pid=" & aFuncResultadoCalculo.Parametros(3).Trim
            End If

            If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA") Then
                cUtilMisc.AbrirVentanaCapada1_ConCredencial(MiCom, MiPagina, URLIniciar, "")
            Else
                cUtilMisc.OpenURLfileInIframe(MiPagina, URLIniciar)
            End If

            Return True

        End If
    End Function

    ''' <summary>
    ''' Agenda opening shares pAUX_AccionOpenUrl with macro handling. The dispatcher passes no
    ''' token, so that helper's token branches are reached only from callers that pass one.
    ''' </summary>
    Protected Overridable Function pAccionOpenAgenda(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            Optional ByRef MensajeError As String = "",
                                                Optional ByVal aToken As cToken = Nothing) As Boolean
        Return pAUX_AccionOpenUrl(aFuncResultadoCalculo, MensajeError, aToken)
    End Function


    '******************************
    Protected Overridable Function getJavascript_pAccionInfo(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String) As String
        ' Parameter 0 is the message text, held in URLIniciar, translated through GetWord and
        ' wrapped as an INFO alert script. A missing or empty value gives an empty script.
        Dim URLIniciar As String = String.Empty

        URLIniciar = aFuncResultadoCalculo.Parametro(0, Nothing)

        If cUtilCadena.IsNotNull(URLIniciar) Then
            URLIniciar = MiCom.GetWord(URLIniciar, Nothing)
            Return cUtilMisc.getJavascript_MensajeInfo(URLIniciar, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.INFO)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Server-side counterpart: the translated text is shown as an INFO alert inside the MyBody
    ''' container of MiPagina. Success is reported even when there is nothing to show.
    ''' </summary>
    Protected Overridable Function pAccionInfo(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "") As Boolean
        Dim URLIniciar As String = String.Empty

        URLIniciar = aFuncResultadoCalculo.Parametro(0, Nothing)

        If Not cUtilCadena.IsNull(URLIniciar) Then
            URLIniciar = MiCom.GetWord(URLIniciar, Nothing)
            cUtilMisc.sMensajeAlert(URLIniciar, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.INFO, MiPagina, "MyBody")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Overload taking the text directly; passing a cAccionResultadoCalculo selects the other
    ''' overload by type. aMensaje is ByRef and comes back translated.
    ''' </summary>
    Protected Overridable Function pAccionInfo(ByRef aMensaje As String,
                                        Optional ByRef MensajeError As String = "") As Boolean

        If Not cUtilCadena.IsNull(aMensaje) Then
            aMensaje = MiCom.GetWord(aMensaje, Nothing)
            cUtilMisc.sMensajeAlert(aMensaje, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.INFO, MiPagina, "MyBody")
        End If

        Return True
    End Function




    '******************************
    Protected Overridable Function pAUX_AccionOpenForm_NewWindow_JAVASCRIPT(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String,
                                        ByVal aToken As cToken) As String
        ' Builds the open-form script. The URL comes from
        ' CalculoElementodisenoResultado2Url_OpenForm. The window name is parameters 0 and 1
        ' joined by "__" with dots replaced by underscores; for example, ["Cat.Form","Reg.1"]
        ' gives "Cat_Form__Reg_1", so the same pair always yields the same name.
        Dim js As String
        Dim URLIniciar As String
        Dim URLTitulo As String
        Dim abrirPestaniaNueva As Boolean
        Dim aUrl As String


        URLIniciar = cUtil_ElemtForm.CalculoElementodisenoResultado2Url_OpenForm(aFuncResultadoCalculo)
        URLTitulo = String.Empty
        If aFuncResultadoCalculo.Parametros.Length >= 2 Then
            URLTitulo = aFuncResultadoCalculo.Parametros(0) & "__" & aFuncResultadoCalculo.Parametros(1)
            URLTitulo = URLTitulo.Replace(".", "_")
        End If

        'CALCULO SI ABRIMOS EN UNA NUEVA PESTANIA O NO
        abrirPestaniaNueva = MiCom.Habilitado("CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA")
        ' A new window is forced by CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA or by any width, w,
        ' height or h query key in the lowercased URL. Example: "./F.aspx?id=3&W=500" lowercases
        ' to contain "&w=" and opens a new window, while "?wide=1" matches none of the keys. The
        ' original, not the lowercased, URL is what gets opened.
        aUrl = URLIniciar.ToLower.Trim
        If aUrl.Contains("?width=") Or aUrl.Contains("&width=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?w=") Or aUrl.Contains("&w=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?height=") Or aUrl.Contains("&height=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?h=") Or aUrl.Contains("&h=") Then abrirPestaniaNueva = True


        cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)

        If abrirPestaniaNueva Then
            js = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, URLTitulo, parametros, False)  'parametros para gestionar el fullscreen
        Else
            js = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, URLTitulo, String.Empty, True)  ' no ponemos parametros porque prevalecerá el documento javascript
        End If

        Return js

    End Function

    ''' <summary>
    ''' Server-side twin of the script builder, with the same title and new-window rules. A new
    ''' window uses the layered 1000 by 800 opener; otherwise AbrirVentana_ConCredencial runs with
    ''' the title as target. It always returns True, and exceptions reach the dispatcher's handler.
    ''' </summary>
    Protected Overridable Function pAUX_AccionOpenForm_NewWindow(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "",
                                        Optional ByVal aToken As cToken = Nothing) As Boolean
        Dim URLIniciar As String
        Dim URLTitulo As String
        Dim abrirPestaniaNueva As Boolean
        Dim aUrl As String

        URLIniciar = cUtil_ElemtForm.CalculoElementodisenoResultado2Url_OpenForm(aFuncResultadoCalculo)
        URLTitulo = String.Empty
        If aFuncResultadoCalculo.Parametros.Length >= 2 Then
            URLTitulo = aFuncResultadoCalculo.Parametros(0) & "__" & aFuncResultadoCalculo.Parametros(1)
            URLTitulo = URLTitulo.Replace(".", "_")
        End If


        'CALCULO SI ABRIMOS EN UNA NUEVA PESTANIA O NO
        abrirPestaniaNueva = MiCom.Habilitado("CONFIG_ABRIR_FORMULARIO_EN_NUEVA_VENTANA")
        aUrl = URLIniciar.ToLower.Trim
        If aUrl.Contains("?width=") Or aUrl.Contains("&width=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?w=") Or aUrl.Contains("&w=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?height=") Or aUrl.Contains("&height=") Then abrirPestaniaNueva = True
        If aUrl.Contains("?h=") Or aUrl.Contains("&h=") Then abrirPestaniaNueva = True


        If abrirPestaniaNueva Then
            cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URLIniciar, URLTitulo, "status=0,width=1000,height=800 ")
        Else
            cUtilMisc.AbrirVentana_ConCredencial(MiCom, MiPagina, URLIniciar, URLTitulo, "")
        End If


        Return True
    End Function


    ''' <summary>
    ''' Client-side agenda and macro opener; the dispatcher routes only Accion_OpenAgenda and
    ''' Accion_exeMacro here. It starts from CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA and revises that
    ''' choice with parameter 1 and the lowercased origin URL. It returns the script, or an empty
    ''' string when the URL or the origin id is missing.
    ''' </summary>
    Protected Overridable Function getJavascript_pAUX_AccionOpenUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String, urlOrigen As String) As String
        Dim URLIniciar As String = cUtil_ElemtForm.CalculoElementodisenoResultado2Url(aFuncResultadoCalculo)
        Dim abrirPestaniaNueva = MiCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA")


        Dim parmsNuevaPestania, targetNuevaPestania, aMensaje As String
        parmsNuevaPestania = String.Empty : targetNuevaPestania = String.Empty : aMensaje = String.Empty


        urlOrigen = urlOrigen.Trim.ToLower

        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro, cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda
                If cUtilCadena.IsNull(URLIniciar) Then
                    Return aMensaje
                End If

                ' With the key off, a new tab is used only when parameter 1 is "1"; Nothing
                ' compares as "" and does not match. Otherwise the current page is replaced. On
                ' the listed origin pages, or wfproceso.aspx with &navigate=1 in the origin,
                ' &navigate=1 is also appended to the target. Example: origin
                ' "./wfcalendario.aspx?id=2" with parameter 1 empty gives URLIniciar plus
                ' "&navigate=1".
                If Not abrirPestaniaNueva Then

                    'No sobreescribimos con lo que nos manden el abrir en nueva página (que dependerá de la parametrizacion de la tarea)
                    If aFuncResultadoCalculo.Parametro(1, Nothing) <> "1" Then
                        '***REGLA A CUMPLIR SI SE PIERDEN DATOS: 
                        If (urlOrigen.Contains("wfinicioform.aspx") Or
                            urlOrigen.Contains("wfrepositorioform.aspx") Or
                            urlOrigen.Contains("wfprimervistazoform.aspx") Or
                            urlOrigen.Contains("wforganigrama.aspx") Or
                            urlOrigen.Contains("wfprimervistazoform.aspx") Or
                            urlOrigen.Contains("wfnuevoseleccion.aspx") Or
                            urlOrigen.Contains("wfcalendario.aspx") Or
                            (urlOrigen.Contains("wfproceso.aspx") And urlOrigen.Contains("&navigate=1"))) Then 'Cambiamos a la pagina actual

                            'Si queremos abirir un proceso abierto la marcam envia en el parametro 
                            'existe limitacion de no puede poner dos procesos de edicion a la vez. Respecto 

                            URLIniciar &= "&navigate=1"
                            abrirPestaniaNueva = False

                        End If
                    Else
                        abrirPestaniaNueva = True
                    End If

                Else

                    'OJO: A DIFERENCIA DE WINDOWS NO DEJAMOS QUE SOBREESCRBA PORQUE CUANDO SE ABRE UN PROCESO YA ABIERTO DA UVA CON EL WEBFORMUALRIO ANIDADO, asi que
                    'NO DEJAMOS QUE SOBREESCRIBA

                    If urlOrigen.Contains("wfproceso.aspx") And URLIniciar.ToLower.Contains("wfproceso.aspx") Then
                        ' With the key on, reopening the same process stays in the current page.
                        ' This happens when both URLs contain wfproceso.aspx and both contain
                        ' "id=" plus parameter 0. Example: with parameter 0 "17", origin
                        ' ".../wfproceso.aspx?id=17" and a target containing "id=17" give
                        ' abrirPestaniaNueva False. The test is a substring match, so "id=17" also
                        ' matches "id=170".
                        If urlOrigen.Contains("id=" & aFuncResultadoCalculo.Parametro(0, Nothing)) And _
                            URLIniciar.ToLower.Contains("id=" & aFuncResultadoCalculo.Parametro(0, Nothing)) Then
                            'En este caso estamos abriendo una peticion de edicion elkn una tarea que esta realimentada la misma tarea en proceso de creacion o
                            'de edicion
                            abrirPestaniaNueva = False
                        End If
                    End If
                End If

        End Select

        If abrirPestaniaNueva Then
            'Abrimos en una pestaña nueva
            If URLIniciar.ToLower.Trim.IndexOf("http") = 0 Then
                ' Addresses starting with "http" are routed through ./WFRedirect.aspx?url= with
                ' the address appended.
                URLIniciar = String.Concat("./WFRedirect.aspx?url=", URLIniciar)
            End If
            targetNuevaPestania = "_tab"

            If aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda Or aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then
                ' For agenda and macro, the target name becomes the configuration string plus
                ' parameter 0, and the next step appends parameter 0 again. Example: configuration
                ' "_tab" and parameter 0 "17" turn "_tab" into "_tab17", then "_tab1717".
                targetNuevaPestania = MiCom.Get_ConfigValue2String("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA", String.Empty).ToLower.Trim & aFuncResultadoCalculo.Parametro(0, Nothing).ToString
            End If

            targetNuevaPestania &= aFuncResultadoCalculo.Parametro(0, Nothing)

            cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)
            aMensaje = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, targetNuevaPestania, String.Empty, False)
        Else
            'CErramos ventana y reabrimos en nuevo proceso
            Dim IdOrigenMacro As String

            'Copiar si se pierden datos
            'Cerramos el proceso (si se marca en la configuracion )
            'Obtenemos datos del proceso padre
            IdOrigenMacro = String.Empty
            ' Replacing the page needs an origin id: parameter 0 for an agenda, Macro.Id for a
            ' macro. Without it, or without MiCom, an empty script is returned and nothing is
            ' opened.
            If aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda Then
                IdOrigenMacro = aFuncResultadoCalculo.Parametro(0, Nothing)
            ElseIf aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then
                IdOrigenMacro = aFuncResultadoCalculo.Macro.Id
            End If

            '-----Control para saber cuando se ha de cerrar la pestana del origen
            If Me.MiCom Is Nothing Or cUtilCadena.IsNull(IdOrigenMacro) Then
                Return aMensaje
            End If

            ' The origin is recorded asynchronously, together with the origin URL, before the
            ' _self script is built; the last argument True goes with the same-page target.
            cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda_ASINCRONO(Me.MiCom, IdOrigenMacro, urlOrigen)

            cUtilMisc.CrearCredencial_Asincrono(MiCom, URLIniciar)
            aMensaje = cUtilMisc.getAbrirVentana_JAVASCRIPT(URLIniciar, "_self", String.Empty, True) 'en finOrigen uso: location.href=' 

        End If

        Return aMensaje

    End Function

    ''' <summary>
    ''' Server-side agenda and macro opener. Without a token the default is a new window; with a
    ''' token it is the current page. An empty URL does nothing and still returns True, and
    ''' exceptions return False with the message. For agenda and macro the default is revised from
    ''' CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA, parameter 1 and the current request, reading the
    ''' page's own URL rather than a supplied origin.
    ''' </summary>
    Protected Overridable Function pAUX_AccionOpenUrl(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "", Optional ByVal aToken As cToken = Nothing) As Boolean
        Try


            Dim URLIniciar As String = cUtil_ElemtForm.CalculoElementodisenoResultado2Url(aFuncResultadoCalculo)

            Dim abrirPestaniaNueva As Boolean = IIf(aToken Is Nothing, True, False)

            Dim parmsNuevaPestania, targetNuevaPestania As String
            parmsNuevaPestania = String.Empty : targetNuevaPestania = String.Empty

            If Not cUtilCadena.IsNull(URLIniciar) Then

                If aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda Or aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then

                    'DETERMINAMOS SI ABRIMOS EN NUEVA PESTAÑA
                    Dim aURL As String = MiPagina.Request.Url.LocalPath.ToString.Trim.ToLower
                    Dim Navigate As String = MiPagina.Request.QueryString.Item("navigate")

                    Navigate = IIf(cUtilCadena.IsNull(Navigate), "", Navigate)

                    Dim configAbrirEnNuevaVentana = MiCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA")

                    ' With the key off and parameter 1 not "1", both branches keep the current
                    ' page; only the listed pages, or wfproceso.aspx with navigate=1, add
                    ' &navigate=1. Parameter 1 equal to "1" leaves the token-based default, so a
                    ' token still forces the current page.
                    If Not configAbrirEnNuevaVentana Then

                        'No sobreescribimos con lo que nos manden el abrir en nueva página (que dependerá de la parametrizacion de la tarea)
                        If aFuncResultadoCalculo.Parametro(1, Nothing) <> "1" Then

                            'Nos mandan que no abramos en una pestaña nueva:
                            ' 1. SI LO ESTAMOS abriendo en un wfinicio o formularios simples => Tenemos que abrirlo en la misma pestania
                            ' 2. Si estamos abriendo un proceso en el caso de navegando desde un proceso  TEMPORAL HASTA QUE ARREGLEMOS LO DE GUARDAR antes de saltar a la tarea

                            If (aURL.Contains("wfinicioform.aspx") Or
                                aURL.Contains("wfrepositorioform.aspx") Or
                                aURL.Contains("wfprimervistazoform.aspx") Or
                                aURL.Contains("wforganigrama.aspx") Or
                                aURL.Contains("wfprimervistazoform.aspx") Or
                                aURL.Contains("wfnuevoseleccion.aspx") Or
                                aURL.Contains("wfcalendario.aspx") Or
                                (aURL.Contains("wfproceso.aspx") And Navigate = "1")) Then

                                'REGLA PARA PODER ABRIR PROCESOS SIN GUARDAAR datos:
                                URLIniciar &= "&navigate=1"

                                abrirPestaniaNueva = False
                            Else
                                'NO gestionaremos si cerrar la ventana
                                abrirPestaniaNueva = False
                            End If
                        End If
                    Else
                        ' The full URL, including its query, is used here because the id test
                        ' needs the query string, which LocalPath lacks.
                        Dim urlActual As String = MiPagina.Request.Url.ToString.Trim.ToLower
                        If urlActual.Contains("wfproceso.aspx") And URLIniciar.ToLower.Contains("wfproceso.aspx") Then
                            If urlActual.Contains("id=" & aFuncResultadoCalculo.Parametro(0, Nothing)) And _
                                URLIniciar.ToLower.Contains("id=" & aFuncResultadoCalculo.Parametro(0, Nothing)) Then
                                'En este caso estamos abriendo una peticion de edicion elkn una tarea que esta realimentada la misma tarea en proceso de creacion o
                                'de edicion
                                abrirPestaniaNueva = False
                            End If
                        End If
                    End If
                End If

                If abrirPestaniaNueva Then
                    'Abrimos en una pestaña nueva
                    If URLIniciar.ToLower.Trim.IndexOf("http") = 0 Then
                        URLIniciar = String.Concat("./WFRedirect.aspx?url=", URLIniciar)
                    End If
                    targetNuevaPestania = String.Empty

                    If aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda Or aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then
                        targetNuevaPestania = MiCom.Get_ConfigValue2String("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA", String.Empty).ToLower.Trim
                    End If

                    ' Only the configuration string "_tab" chooses AbrirVentana_ConCredencial. Any
                    ' other value, and every non-agenda type (whose target stays empty), uses the
                    ' layered 1000 by 800 window.
                    If targetNuevaPestania = "_tab" Then
                        cUtilMisc.AbrirVentana_ConCredencial(MiCom, MiPagina, URLIniciar, "", "")
                    Else
                        cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URLIniciar, "", "status=0,width=1000,height=800 ")
                    End If


                Else
                    'CErramos ventana y reabrimos en nuevo proceso

                    If Not aToken Is Nothing Then
                        ' A token adds navigate=1 only for full access, then tk with the token
                        ' key. Without a token the URL is used as built.
                        URLIniciar &= IIf(aToken.AccesoCompleto, "&navigate=1", "") & "&tk=" & aToken.ClaveToken
                    End If

                    MiCom.CrearCredencial(URLIniciar, "")
                    cUtilMisc.AniadirScriptEnOnload(MiPagina, " if (ComprobarAntesDeCambiarDePagina) { ComprobarAntesDeCambiarDePagina('INFO_Tocado','" & URLIniciar & "','" & MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing) & "');}")

                    ' Only token-less opens record the origin. For types other than agenda and
                    ' macro, IdOrigenMacro stays empty when it is passed on.
                    If aToken Is Nothing Then

                        'Copiar si se pierden datos
                        'Cerramos el proceso (si se marca en la configuracion )
                        'Obtenemos datos del proceso padre
                        Dim IdOrigenMacro As String
                        IdOrigenMacro = String.Empty
                        If aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenAgenda Then
                            IdOrigenMacro = aFuncResultadoCalculo.Parametro(0, Nothing)
                        ElseIf aFuncResultadoCalculo.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_exeMacro Then
                            IdOrigenMacro = aFuncResultadoCalculo.Macro.Id
                        End If

                        cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda(MiCom, MiPagina, IdOrigenMacro)

                    End If

                End If
            End If

            Return True

        Catch ex As Exception
            MensajeError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both form openers delegate to the shared new-window helpers with a Nothing token.
    ''' </summary>
    Protected Overridable Function getJavascript_AccionOpenForm(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                              ByRef aMensaje As String) As String

        Return pAUX_AccionOpenForm_NewWindow_JAVASCRIPT(aFuncResultadoCalculo, aMensaje, Nothing)

    End Function

    Protected Overridable Function pAccionOpenForm(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                              Optional ByRef MensajeError As String = "") As Boolean

        Return pAUX_AccionOpenForm_NewWindow(aFuncResultadoCalculo, MensajeError, Nothing)


    End Function


    ''' <summary>
    ''' Client-side repository opener. Parameter 0 is the repository id. A missing id, an unknown
    ''' repository, or a WIKI or NOTICIAS repository yields an empty script. The repository type
    ''' selects the page and the remaining parameters become query values. The script replaces the
    ''' current page unless the new-window flag is set, in which case the window is named after
    ''' Metodo.
    ''' </summary>
    Protected Overridable Function getJavascript_pAccionOpenRepositorio(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            ByRef MensajeError As String) As String

        '***************    
        '0- Id Repositorio
        '1- Catalogo sistema de landig page ??
        '1- Esquema sistemas de landing page

        '-Dos posiblidades
        '2- elsys campo
        '3- elsys valor campo

        '      4 - Explorador de proceso o Metodo nueva ventana
        '3-Tarea origen asociada a la llamada ??
        '*********************************************************
        Dim ConNuevaVentana As Boolean
        Dim Metodo As String

        If (aFuncResultadoCalculo.Parametro(0, Nothing) Is Nothing) Then
            Return String.Empty
        End If
        Dim ParId As String = aFuncResultadoCalculo.Parametro(0, Nothing)
        Dim aRepositorio As cRepositorio = Nothing

        ' With a development schema, the id gets a "DEV" prefix when it lacks one and is looked up
        ' among the development repositories; "12" becomes "DEV12" while "DEV12" is kept. The
        ' prefixed id is also what the URL carries.
        If Me.MiEsquemaXML.Desarrollo Then
            'Aboirt solo en un repostiorio de desarrollo
            If Not ParId.StartsWith("DEV") Then
                ParId = "DEV" & ParId
            End If
            aRepositorio = MiCom.RepositorioXId(ParId, MiCom.RepositoriosDeDesarrollo)
        Else
            aRepositorio = MiCom.RepositorioXId(ParId, Nothing)
        End If


        ConNuevaVentana = False
        Metodo = String.Empty

        If Not aRepositorio Is Nothing Then

            Dim parms As String = "?id=" & ParId
            Dim URLWeb As String = ""

            If aRepositorio.Tipo = cRepositorio.eTipo.WIKI Then
                Return String.Empty
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.NOTICIAS Then
                Return String.Empty
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.BUSCADOR Then
                ' BUSCADOR repositories take parameter 1, encoded, as the value query. CALENDARIO
                ' and RECURSOS share WFCalendario.aspx.
                URLWeb = "./WFInicioform.aspx" & parms
                If aFuncResultadoCalculo.Parametros.Length >= 2 Then
                    URLWeb &= "&value=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(1))
                End If
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.CALENDARIO Then
                URLWeb = "./WFCalendario.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.DIAGRAMA Then
                URLWeb = "./WFGantt.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.RECURSOS Then
                URLWeb = "./WFCalendario.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.Documental Then
                URLWeb = "./WFgesus.aspx" & parms

            Else
                'Aqui tenemos el repositorio de tareas:
                'Localizamos los campos de filtradas pasdas como parametros
                If aFuncResultadoCalculo.Parametros.Length >= 3 Then
                    'mando los 3 campos del repositorio pero adicionalmente busco el campo de la tarea y el vallor y creo un link por campos internos
                    'hasta que tenga la tarea
                    ' el enlace programado tengo que comprobar que siga funcionando
                    ' repositoro tarea 2 => para la mia ==> pasar campo => para m1a tareainterno 3
                    'busco los datos de mi repositorio y con ellos busco el campo de la tarea destino
                    'busco el campo la tarea destino y se va a buscar el interno
                    parms = parms & "&els=" &
                        _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(1)) &
                         "&elsv=" &
                        _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(2))

                    ' Other repository types open WFRepositorioForm.aspx. Parameters 1 and 2
                    ' become els and elsv only when at least three are given, and 3 becomes n. A
                    ' non-empty 4 starts the window name with "R" plus the repository id, and adds
                    ' nv=1 and a new window when its Str2Bool value compares equal to "1".
                    ' Parameter 5 adds eli and "E" plus its value to the name. Parameters 6 onward
                    ' are appended raw as p1, p2 and so on, and added to the name as "P<n>_" plus
                    ' the value with "=" removed.
                    If aFuncResultadoCalculo.Parametros.Length >= 4 Then
                        parms = parms & "&n=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(3))

                        If aFuncResultadoCalculo.Parametros.Length >= 5 Then
                            If Not cUtilCadena.IsNull(aFuncResultadoCalculo.Parametros(4)) Then
                                If _Comunes.cUtilCadena.Str2Bool(aFuncResultadoCalculo.Parametros(4), False) = "1" Then
                                    parms = parms & "&nv=1"
                                    ConNuevaVentana = True
                                End If
                                Metodo = "R" & aRepositorio.Id
                            End If
                            If aFuncResultadoCalculo.Parametros.Length >= 6 Then
                                Metodo = Metodo & "E" & aFuncResultadoCalculo.Parametros(5)
                                parms &= "&eli=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(5))
                                If aFuncResultadoCalculo.Parametros.Length >= 6 Then 'Metemos los parametros directamente sin ser amigable
                                    ' Example: repository id 8, with parameter 4 "1", 5 "3" and 6
                                    ' "a=b", gives the name "R8E3P1_ab" and a query ending
                                    ' "&p1=a=b". The query value is trimmed but not encoded. With
                                    ' parameter 4 empty, the name loses its "R8" start and becomes
                                    ' "E3P1_ab".
                                    For cont As Integer = 6 To aFuncResultadoCalculo.Parametros.Length - 1
                                        parms &= "&p" & cont - 5 & "=" & aFuncResultadoCalculo.Parametros(cont).Trim
                                        Metodo = Metodo & "P" & cont - 5 & "_" & aFuncResultadoCalculo.Parametros(cont).Replace("=", String.Empty)
                                    Next

                                End If
                            End If
                        End If
                    End If


                End If

                URLWeb = "./WFRepositorioForm.aspx" & parms
            End If

            cUtilMisc.CrearCredencial_Asincrono(MiCom, URLWeb)

            ' The new-window case uses Metodo as target and passes False as the last argument.
            ' Otherwise the target is "_self" with True, the same pair the other same-page openers
            ' use.
            Return cUtilMisc.getAbrirVentana_JAVASCRIPT(URLWeb, IIf(ConNuevaVentana, Metodo, "_self"), String.Empty, Not ConNuevaVentana)

        End If

        Return String.Empty

    End Function


    '******************************
    Protected Overridable Function pAccionOpenRepositorio(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "", Optional ByVal Disenio As Boolean = False) As Boolean

        ' Server-side repository opener that builds the same URL as
        ' getJavascript_pAccionOpenRepositorio. A missing id or an unknown repository returns True
        ' without acting, and WIKI or NOTICIAS return False. A new window uses the layered 1000 by
        ' 800 opener named Metodo. Otherwise the page shows its waiting screen and navigates
        ' through location.href.
        If (aFuncResultadoCalculo.Parametro(0, Nothing) Is Nothing) Then
            Return True
        End If

        Dim ParId As String = aFuncResultadoCalculo.Parametro(0, Nothing)
        Dim aRepositorio As cRepositorio

        If Me.MiEsquemaXML.Desarrollo Then
            'Aboirt solo en un repostiorio de desarrollo
            If Not ParId.StartsWith("DEV") Then
                ParId = "DEV" & ParId
            End If
            aRepositorio = MiCom.RepositorioXId(ParId, MiCom.RepositoriosDeDesarrollo)
        Else
            aRepositorio = MiCom.RepositorioXId(ParId, Nothing)
        End If


        Dim ConNuevaVentana As Boolean = False
        Dim Metodo As String = String.Empty

        If Not aRepositorio Is Nothing Then

            Dim parms As String = "?id=" & ParId
            Dim URLWeb As String = ""

            If aRepositorio.Tipo = cRepositorio.eTipo.WIKI Then
                Return False
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.NOTICIAS Then
                Return False
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.BUSCADOR Then
                URLWeb = "./WFInicioform.aspx" & parms
                If aFuncResultadoCalculo.Parametros.Length >= 2 Then
                    URLWeb &= "&value=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(1))
                End If
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.CALENDARIO Then
                URLWeb = "./WFCalendario.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.DIAGRAMA Then
                URLWeb = "./WFGantt.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.RECURSOS Then
                URLWeb = "./WFCalendario.aspx" & parms
            ElseIf aRepositorio.Tipo = cRepositorio.eTipo.Documental Then
                URLWeb = "./WFgesus.aspx" & parms

            Else
                'Aqui tenemos el repositorio de tareas:
                'Localizamos los campos de filtradas pasdas como parametros
                If aFuncResultadoCalculo.Parametros.Length >= 3 Then
                    'mando los 3 campos del repositorio pero adicionalmente busco el campo de la tarea y el vallor y creo un link por campos internos
                    'hasta que tenga la tarea
                    ' el enlace programado tengo que comprobar que siga funcionando
                    ' repositoro tarea 2 => para la mia ==> pasar campo => para m1a tareainterno 3
                    'busco los datos de mi repositorio y con ellos busco el campo de la tarea destino
                    'busco el campo la tarea destino y se va a buscar el interno
                    parms = parms & "&els=" &
                        _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(1)) &
                         "&elsv=" &
                        _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(2))

                    If aFuncResultadoCalculo.Parametros.Length >= 4 Then
                        parms = parms & "&n=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(3))

                        If aFuncResultadoCalculo.Parametros.Length >= 5 Then
                            If Not cUtilCadena.IsNull(aFuncResultadoCalculo.Parametros(4)) Then
                                If _Comunes.cUtilCadena.Str2Bool(aFuncResultadoCalculo.Parametros(4), False) = "1" Then
                                    parms = parms & "&nv=1"
                                    ConNuevaVentana = True
                                End If
                                Metodo = "R" & aRepositorio.Id
                            End If
                            If aFuncResultadoCalculo.Parametros.Length >= 6 Then
                                Metodo = Metodo & "E" & aFuncResultadoCalculo.Parametros(5)
                                parms &= "&eli=" & _Comunes.cUtilCadena.Str2URLParam(aFuncResultadoCalculo.Parametros(5))
                                If aFuncResultadoCalculo.Parametros.Length >= 6 Then 'Metemos los parametros directamente sin ser amigable
                                    For cont As Integer = 6 To aFuncResultadoCalculo.Parametros.Length - 1
                                        parms &= "&p" & cont - 5 & "=" & aFuncResultadoCalculo.Parametros(cont).Trim
                                        Metodo = Metodo & "P" & cont - 5 & "_" & aFuncResultadoCalculo.Parametros(cont).Replace("=", String.Empty)
                                    Next

                                End If
                            End If
                        End If
                    End If


                End If

                URLWeb = "./WFRepositorioForm.aspx" & parms
            End If

            If ConNuevaVentana Then
                cUtilMisc.AbrirVentanaCapada2_Concredencial(MiCom, MiPagina, URLWeb, Metodo, "status=0,width=1000,height=800 ")
            Else
                MiCom.CrearCredencial(URLWeb, "")
                cUtilMisc.AniadirScriptEnOnload(MiPagina, "javascript:ShowPantallaEnEspera(); location.href='" & URLWeb & "';")
                ' This sets the class member Continuar, not the dispatcher's ByRef argument; the
                ' dispatcher assigns its own Continuar False after this call.
                Continuar = False
            End If

        End If
        Return True

    End Function

    '******************************
    Protected Overridable Function pAccionOpenSubRepositorio(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "") As Boolean
        Return False
    End Function


    '******************************
    Protected Overridable Function pAccionOpenDBFile(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "") As Boolean
        ' Reads a blob from the database into a temporary file and sends it to the browser.
        ' Parameters: 0 table, 1 blob field, 2 the value passed as campoId, 3 download file name.
        ' It returns True whether or not the read succeeds, and also when sending throws; other
        ' exceptions go to TrataError and return False.
        Try

            Dim PathTmp As String

            ' TmpFiles lives under the application root, with a backslash added only when the
            ' physical path lacks one.
            PathTmp = MiPagina.Request.PhysicalApplicationPath & IIf(MiPagina.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") & "TmpFiles\"

            ' Old files are purged on every download, with the age limit taken from
            ' CONFIG_FILE_TIME_TMP_FILES.
            cUtilTmpFiles.BorrarFicherosAntiguos(PathTmp,
                        MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")

            Dim tabla As String = aFuncResultadoCalculo.Parametro(0, Nothing)
            Dim campoBlob As String = aFuncResultadoCalculo.Parametro(1, Nothing)
            Dim campoId As String = aFuncResultadoCalculo.Parametro(2, Nothing)
            Dim NombreFichero As String = aFuncResultadoCalculo.Parametro(3, Nothing)
            Dim tmpFileName As String
            Dim normalizar_nombre_fichero As Boolean = MiCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE")

            NombreFichero = cUtilCadena.NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(NombreFichero, normalizar_nombre_fichero)

            ' The temporary name is the local time in yyyyMMddhhmmss_ form (12-hour hh), ten
            ' random characters and the hash of the normalized file name, with no extension. The
            ' name the user sees is given separately to OpenFile.
            tmpFileName = PathTmp & DateTime.Now.ToString("yyyyMMddhhmmss_") & cUtilCadena.RamdomString(10) & NombreFichero.GetHashCode.ToString

            If Me.BaseDatos.LeerArchivo(tabla, campoBlob, campoId, tmpFileName, -1) Then
                Try
                    cUtilMisc.OpenFile(MiPagina, tmpFileName, NombreFichero)
                Catch ex As Exception
                    Return True
                End Try

            End If

            Return True
        Catch ex As Exception
            TrataError(ex, "pAUX_AccionOpenDbFile", "", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Parameters 0 table, 1 field and 2 value are read in that order but passed to
    ''' DownloadFileFromCampo as table, value, field. Exceptions are logged and return False.
    ''' </summary>
    Protected Overridable Function pAccionOpenFile(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            Optional ByRef MensajeError As String = "") As Boolean
        Try
            'Obtenemos el fichero de la base de datos
            'mandamos el id del regsitro
            'el campo
            Dim tabla As String = aFuncResultadoCalculo.Parametro(0, Nothing)
            Dim campo As String = aFuncResultadoCalculo.Parametro(1, Nothing)
            Dim valor As String = aFuncResultadoCalculo.Parametro(2, Nothing)

            Return cUtilForm.DownloadFileFromCampo(MiCom, MiPagina, tabla, valor, campo)
        Catch ex As Exception
            TrataError(ex, "pAUX_AccionOpenDbFile", "", False)
            Return False
        End Try
    End Function


    '******************************
    Protected Overridable Function getJavascript_pAccionDownloadFileFromURL(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            ByRef MensajeError As String) As String
        ' Script variant: parameter 0 opens in _blank after an asynchronous credential. A Nothing
        ' Parametros or any exception gives an empty script, with the exception text in
        ' MensajeError.
        Try

            If Not aFuncResultadoCalculo.Parametros Is Nothing Then

                Dim url As String = aFuncResultadoCalculo.Parametros(0).Trim

                cUtilMisc.CrearCredencial_Asincrono(MiCom, url)
                Return cUtilMisc.getAbrirVentana_JAVASCRIPT(url, "_blank", String.Empty, False)

            End If

        Catch ex As Exception
            MensajeError = ex.Message
        End Try
        Return String.Empty

    End Function


    Protected Overridable Function pAccionDownloadFileFromURL(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                            Optional ByRef MensajeError As String = "") As Boolean
        Try

            If Not aFuncResultadoCalculo.Parametros Is Nothing Then

                ' Server-side download: the URL is loaded by a hidden 1 by 1 pixel iframe appended
                ' to the page's controls, so the current page is not replaced, and view state is
                ' disabled for the iframe. A Nothing Parametros counts as success with nothing
                ' done.
                Dim URLIniciar As String = aFuncResultadoCalculo.Parametros(0).Trim


                MiCom.CrearCredencial(URLIniciar, "")


                Dim Div1 As New System.Web.UI.HtmlControls.HtmlGenericControl("iframe")
                Div1.EnableViewState = False
                Div1.Style("display") = "none"
                Div1.Style("width") = "1px"
                Div1.Style("height") = "1px"
                Div1.Attributes("src") = URLIniciar
                MiPagina.Controls.Add(Div1)

                Return True
            Else

                Return True
            End If

        Catch ex As Exception
            TrataError(ex, "pAUX_AccionOpenDbFile", "", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Open attribute, folder and search all delegate to pAUX_AccionAttribute. The URL builder
    ''' receives the whole action, so the type is available to it.
    ''' </summary>
    Protected Overridable Function pAccionOpenAttribute(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "") As Boolean

        Return pAUX_AccionAttribute(aFuncResultadoCalculo, MensajeError)
    End Function

    Protected Overridable Function pAccionOpenFolder(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "") As Boolean

        Return pAUX_AccionAttribute(aFuncResultadoCalculo, MensajeError)
    End Function

    Protected Overridable Function pAccionOpenSearch(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "") As Boolean
        'Mandamos una url para buscar en la maquina 
        'http://msdn.microsoft.com/en-us/library/windows/desktop/cc144088(v=vs.85).aspx
        Return pAUX_AccionAttribute(aFuncResultadoCalculo, MensajeError)
    End Function


    ''' <summary>
    ''' Script variant of the attribute opener. Unlike most script builders here, it creates the
    ''' credential synchronously, then navigates the current window.
    ''' </summary>
    Protected Function getJavascript_pAccionAttribute(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        ByRef MensajeError As String) As String
        Dim url As String = cUtil_ElemtForm.CalculoElementodisenoResultado2Url(aFuncResultadoCalculo)
        MiCom.CrearCredencial(url, "")
        Return cUtilMisc.getAbrirVentana_JAVASCRIPT(url, "_self", String.Empty, True)
    End Function

    ''' <summary>
    ''' Server-side attribute opener: it shows the waiting screen, navigates the current page and
    ''' sets the class member Continuar False. Any exception returns False with its message.
    ''' </summary>
    Protected Function pAUX_AccionAttribute(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo,
                                        Optional ByRef MensajeError As String = "") As Boolean
        Try
            Dim url As String = cUtil_ElemtForm.CalculoElementodisenoResultado2Url(aFuncResultadoCalculo)

            MiCom.CrearCredencial(url, "")
            cUtilMisc.AniadirScriptEnOnload(MiPagina, "javascript:ShowPantallaEnEspera(); location.href='" & url & "';")
            Continuar = False

            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Running a button's calculation uses a fresh executor on the same common area and page, built
    ''' with a Nothing schema. It returns the result of running all of the calculation's result
    ''' functions through EjecutarFuncionesResultado.
    ''' </summary>
    Protected Overrides Function pAccionExecButton_EjecutarCalculo(ByVal Calc As cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
        Dim ejecRes As cEjecutorDeFuncionesResultado_Para_Usar_En_Web
        ejecRes = New cEjecutorDeFuncionesResultado_Para_Usar_En_Web(MiCom, MiPagina, Nothing)
        Return ejecRes.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)

    End Function


    '*************** INVOX ******************   

    Protected Overridable Function pAccionInvoxCall(ByRef aResultadoAccion As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "") As Boolean
        ' Places a call through _INVOX.InvoxCall. Parameters: 0 configuration id, 1 user, 2 call
        ' mask, 3 internal phone (callfrom), 4 external phone (callto), optional 5 extra data. A
        ' short list and empty required values are reported through TrataError, but the method
        ' does not return at those checks. The result is CALL_Realizar's, or False with the
        ' exception text when anything throws.
        Try
            If aResultadoAccion.Parametros.Length < 5 Then
                TrataError("InboxCall. Faltan parámetros", "pAccionInboxCall", "", False)
            End If

            Dim id_configuracion As String = aResultadoAccion.Parametro(0, Nothing)
            Dim usuario As String = aResultadoAccion.Parametro(1, Nothing)
            Dim callmask As String = aResultadoAccion.Parametro(2, Nothing)
            Dim phoneInterno As String = aResultadoAccion.Parametro(3, Nothing)
            Dim phoneExterno As String = aResultadoAccion.Parametro(4, Nothing)
            Dim datos_extra As String = String.Empty
            If aResultadoAccion.Parametros.Length > 5 Then
                datos_extra = aResultadoAccion.Parametro(5, Nothing)
            End If


            If cUtilCadena.IsNull(id_configuracion) Then
                TrataError("InboxCall. Faltan parámetros: Id Configuracion", "pAccionInboxCall", "", False)
            End If


            If cUtilCadena.IsNull(phoneInterno) Then
                TrataError("InboxCall. Faltan parámetros: callfrom", "pAccionInboxCall", "", False)
            End If

            If cUtilCadena.IsNull(phoneExterno) Then
                TrataError("InboxCall. Faltan parámetros: callto", "pAccionInboxCall", "", False)
            End If


            Dim InvoxCall As New _INVOX.InvoxCall(MiCom, id_configuracion, phoneInterno, phoneExterno, usuario, callmask, datos_extra)

            Return InvoxCall.CALL_Realizar()

        Catch ex As Exception
            MensajeError = ex.Message
            TrataError(ex, "pAccionInboxCall", "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends an SMS through _INVOX.InvoxSMS. Parameters: 0 configuration id, 1 user, 2 SMS id, 3
    ''' phone, 4 sender, 5 date, 6 message. Required-value checks report through TrataError without
    ''' returning, and the result is SMS_Enviar's.
    ''' </summary>
    Protected Overridable Function pAccionInvoxSMS(ByRef aResultadoAccion As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "") As Boolean
        Try

            If aResultadoAccion.Parametros.Length < 7 Then
                TrataError("InboxSMS. Faltan parámetros", "pAccionInboxSMS", "", False)
            End If

            Dim id_configuracion As String = aResultadoAccion.Parametro(0, Nothing)
            Dim usuario As String = aResultadoAccion.Parametro(1, Nothing)
            Dim SmsId As String = aResultadoAccion.Parametro(2, Nothing)
            Dim SmsPhone As String = aResultadoAccion.Parametro(3, Nothing)
            Dim SmsFrom As String = aResultadoAccion.Parametro(4, Nothing)
            Dim SmsFecha As String = aResultadoAccion.Parametro(5, Nothing)
            Dim SmsMessage As String = aResultadoAccion.Parametro(6, Nothing)


            ' The date defaults to the database's current time. A non-empty parameter 5 must parse
            ' as dd/MM/yyyy; otherwise the method returns False before anything is sent.
            Dim fechaSMS As DateTime = MiCom.BaseDatos.Now

            If Not _Comunes.cUtilCadena.IsNull(SmsFecha) Then
                Dim dtTmp = New _Comunes.cCIBFecha(SmsFecha, "dd/MM/yyyy", Nothing)
                If cCIBFechaBase.IsNothingOrNull(dtTmp) Then
                    TrataError("¬Error: La fecha no es válida", "pAccionInboxSMS", "", False)
                    Return False
                Else
                    fechaSMS = dtTmp.Fecha
                End If
            End If


            If cUtilCadena.IsNull(id_configuracion) Then
                TrataError("InboxSMS. Faltan parámetros: Id Configuracion", "pAccionInboxSMS", "", False)
            End If

            If cUtilCadena.IsNull(SmsPhone) Then
                TrataError("InboxSMS. Faltan parámetros: smsPhone", "pAccionInboxSMS", "", False)
            End If

            If cUtilCadena.IsNull(SmsFrom) Then
                TrataError("InboxSMS. Faltan parámetros: smsFrom", "pAccionInboxSMS", "", False)
            End If

            If cUtilCadena.IsNull(SmsMessage) Then
                TrataError("InboxSMS. Faltan parámetros: smsMessage", "pAccionInboxSMS", "", False)
            End If

            Dim InvoxSMS As New _INVOX.InvoxSMS(MiCom, id_configuracion, SmsPhone, SmsFrom, SmsMessage, fechaSMS, usuario, SmsId)

            Return InvoxSMS.SMS_Enviar()

        Catch ex As Exception
            MensajeError = ex.Message
            TrataError(ex, "pAccionInboxSMS", "", False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Registers a contact through _INVOX.InvoxContact and returns Contact_Enviar's result. Unlike
    ''' the call and SMS actions, fewer than seven parameters return False at once. Parameters: 0
    ''' configuration id, 1 user, 2 call mask, 3 phone, 4 Contact_ServicioAutomarcacion, 5 extra
    ''' data, 6 contact id, then optional 7 priority and 8 to 10 start, expiry and maximum dates in
    ''' dd/MM/yyyy. Every value is trimmed, so a Nothing parameter throws and the method returns
    ''' False.
    ''' </summary>
    Protected Overridable Function pAccionInvoxContact(ByRef aResultadoAccion As cAccionResultadoCalculo,
                                                Optional ByRef MensajeError As String = "") As Boolean
        Try
            If aResultadoAccion.Parametros.Length < 7 Then
                TrataError("InboxContact. Faltan parámetros", "pAccionInvoxContact", "", False)
                Return False
            End If


            Dim id_configuracion As String = aResultadoAccion.Parametro(0, Nothing).Trim
            Dim usuario As String = aResultadoAccion.Parametro(1, Nothing).Trim
            Dim Callmask As String = aResultadoAccion.Parametro(2, Nothing).Trim
            Dim Contact_Phone As String = aResultadoAccion.Parametro(3, Nothing).Trim
            Dim Contact_ServicioAutomarcacion As String = aResultadoAccion.Parametro(4, Nothing).Trim

            Dim DatosExtra As String = String.Empty
            If aResultadoAccion.Parametros.Length > 5 Then
                DatosExtra = aResultadoAccion.Parametro(5, Nothing).Trim
            End If

            Dim Contact_Id As String = String.Empty
            If aResultadoAccion.Parametros.Length > 6 Then
                Contact_Id = aResultadoAccion.Parametro(6, Nothing).Trim
            End If

            Dim Contact_Prioridad As Integer = 0
            If aResultadoAccion.Parametros.Length > 7 Then
                Dim ptmpContact_Prioridad = aResultadoAccion.Parametro(7, Nothing).Trim
                ' The priority stays 0 unless the text is numeric. For example, "12" gives 12 and
                ' "abc" keeps 0.
                If IsNumeric(ptmpContact_Prioridad) Then Contact_Prioridad = CInt(Val(ptmpContact_Prioridad))
            End If

            Dim Contact_FechaInicio As New DateTime
            If aResultadoAccion.Parametros.Length > 8 Then
                ' Dates that are missing or fail to parse leave New DateTime, the minimum DateTime
                ' value, in place.
                Dim dtTmp = New _Comunes.cCIBFecha(aResultadoAccion.Parametro(8, Nothing).Trim, "dd/MM/yyyy", Nothing)
                If Not cCIBFechaBase.IsNothingOrNull(dtTmp) Then Contact_FechaInicio = dtTmp.Fecha
            End If


            Dim Contact_FechaExpiracion As New DateTime
            If aResultadoAccion.Parametros.Length > 9 Then
                Dim dtTmp = New _Comunes.cCIBFecha(aResultadoAccion.Parametro(9, Nothing).Trim, "dd/MM/yyyy", Nothing)
                If Not cCIBFechaBase.IsNothingOrNull(dtTmp) Then Contact_FechaExpiracion = dtTmp.Fecha
            End If

            Dim Contact_FechaMaxima As New DateTime
            If aResultadoAccion.Parametros.Length > 10 Then
                Dim dtTmp = New _Comunes.cCIBFecha(aResultadoAccion.Parametro(10, Nothing).Trim, "dd/MM/yyyy", Nothing)
                If Not cCIBFechaBase.IsNothingOrNull(dtTmp) Then Contact_FechaMaxima = dtTmp.Fecha
            End If

            If cUtilCadena.IsNull(id_configuracion) Then
                TrataError("InboxContact. Faltan parámetros: Id Configuracion", "pAccionInvoxContact", "", False)
            End If

            If cUtilCadena.IsNull(Contact_Phone) Then
                TrataError("InboxContact. Faltan parámetros: Contact_Phone", "pAccionInvoxContact", "", False)
            End If

            If cUtilCadena.IsNull(Contact_ServicioAutomarcacion) Then
                TrataError("InboxContact. Faltan parámetros: Contact_ServicioAutomarcacion", "pAccionInvoxContact", "", False)
            End If

            If cUtilCadena.IsNull(Contact_Id) Then
                TrataError("InboxContact. Faltan parámetros: Contact_Id", "pAccionInvoxContact", "", False)
            End If

            Dim InvoxContact As New _INVOX.InvoxContact(MiCom, id_configuracion, Contact_Phone, Contact_ServicioAutomarcacion,
                                                        DatosExtra,
                                                        Contact_Id, Contact_Prioridad,
                                                        Contact_FechaInicio, Contact_FechaExpiracion, Contact_FechaMaxima, usuario, Callmask)

            Return InvoxContact.Contact_Enviar()

        Catch ex As Exception
            TrataError(ex, "pAccionInboxSMS", "", False)
            Return False
        End Try
    End Function



End Class
