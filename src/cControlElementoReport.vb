' Base class for a design element that displays a report, with a factory that picks the concrete
' renderer from configuration. AddControls_Generico calls CreateControls, which asks the
' subclass's Calculo2ControlReportViewer for a frame control when the element has an onload
' calculation with non-blank text, and stores it in ControlMarco. That frame is then sized,
' positioned, added to the container and given any subclass-specific extras. Subclasses get the
' report definition from ObtenerRIInfo, which reruns the onload calculation and unwraps its report
' result. Here ControlMarco and Calculo2ControlReportViewer both yield Nothing, so only subclasses
' add anything.
Imports System.Web.UI
Imports _Apunte
Imports _Comunes

Public Class cControlElementoReport
    Inherits cControlElementoDiseno

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

    ''' <summary>
    ''' In this class the getter always returns Nothing and the setter discards its value;
    ''' subclasses back it with their own control.
    ''' </summary>
    Public Overridable Property ControlMarco As WebControls.WebControl
        Get
            Return Nothing
        End Get
        Set(value As WebControls.WebControl)

        End Set
    End Property


    Protected Overridable Function Calculo2ControlReportViewer() As System.Web.UI.WebControls.WebControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing without a common area. The setting is lowercased and trimmed, so " Jasper
    ''' Reports " selects the Jasper renderer. Any other value selects the iframe renderer when
    ''' CONFIG_REPORTING_EMBEBIDOSENIFRAME is enabled and the ReportViewer renderer otherwise.
    ''' </summary>
    Public Shared Function getApropiatecControlElementoReport(ByVal Pag As System.Web.UI.Page, ByVal acom As cComunArea) As cControlElementoReport
        If acom Is Nothing Then Return Nothing
        Dim valor As String = acom.Get_ConfigValue2("CONFIG_REPORTING_TIPO").ToLower.Trim
        Select Case valor
            Case "jasper reports"
                Return New cControlElementoReport_JasperReports(Pag)
            Case Else
                'microsoft reporting reporservice (Si es microsoft y está visualizable)
                If acom.Get_Habilitado("CONFIG_REPORTING_EMBEBIDOSENIFRAME") Then Return New cControlElementoReport_conIframe(Pag)

                'RepostViewer (Tb se muestra sin problemas ahora)
                Return New cControlElementoReport_conReportViewer(Pag)
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing, with Mensaje possibly filled by the calculation, when there is no onload
    ''' calculation, its result is not a report result, or it holds no report info. An exception is
    ''' shown as a danger alert and its message is copied into Mensaje.
    ''' </summary>
    Public Overridable Function ObtenerRIInfo(ByRef Mensaje As String) As _Apunte.cReportInfo
        Try
            Dim MiCalculoReport As cCalculo_ParaDefinirUnReport = pElementoDisenoReport.Calculo_Onload
            If MiCalculoReport Is Nothing Then Return Nothing

            'Estamos actualizando en resultado despues del refresco => Se ejecuta mas traza de Calculos
            If TypeOf MiFormulario Is cCatalogFormulario_Proceso Then
                ' Only a process form passes its process catalog to the calculation; the trace
                ' label ends in "[ On Load ]" for debug output.
                MiCalculoReport.ActualizarResultadoCalculo(Nothing, DirectCast(MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, MiFormulario, Mensaje, CDebugItem.eTipoCodigo.Calculo_OnLoad, "" & pElementoDiseno.TrazaParaDebug & "[ On Load ]")
            Else
                MiCalculoReport.ActualizarResultadoCalculo(Nothing, Nothing, MiFormulario, Mensaje, CDebugItem.eTipoCodigo.Calculo_OnLoad, "" & pElementoDiseno.TrazaParaDebug & "[ On Load ]")
            End If

            ' TypeOf on a Nothing result is False, so a calculation that produced no result also
            ' stops here.
            If Not TypeOf MiCalculoReport.Resultado Is cCalculoFormularioResultadoReport Then Return Nothing

            Dim MiFormResultadoReport As cCalculoFormularioResultadoReport = DirectCast(MiCalculoReport.Resultado, cCalculoFormularioResultadoReport)
            If MiFormResultadoReport.miReportInfo Is Nothing Then Return Nothing

            Dim miReportInfo As _Apunte.cReportInfo = MiFormResultadoReport.miReportInfo
            If miReportInfo Is Nothing Then Return Nothing

            Dim xx As String = miReportInfo.RutaInforme
            xx = miReportInfo.ToString
            If miReportInfo.Configuracion IsNot Nothing Then
                xx = miReportInfo.Configuracion.URL
                xx = miReportInfo.Configuracion.Dominio
                xx = miReportInfo.Configuracion.Usuario
                xx = miReportInfo.Configuracion.Password
            End If

            Return miReportInfo
        Catch ex As Exception
            MiAlert(ex.Message, _Apunte.cApunteGen.eTiposDeAlert.danger)
            Mensaje = ex.Message
            Return Nothing
        End Try
    End Function

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            'ANTES DE CREAR EL CONTROL GUARDO EN VARIABLES DE LA INSTACIA LA ULTIMA CONFIGURACION RECIBIDA.
            'DE ESTA FORMA APLICAREMOS LA NUEVA CONFIGURACION AL CONTROL 
            '(ES MUY ÚTIL PARA CAMBIAR ALGUNA PROPEDAD AL CONTROL SIN NECESIDAD DE VOLVER A RECIBIR TODOS LOS PARAMETROS)
            '
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' Sizing runs before the null check, but DimensionarControl_ProporcionesAbsolutas
            ' itself returns early when there is no frame.
            DimensionarControl_ProporcionesAbsolutas()
            ' Stops here when there is no frame, as in this base class or after a subclass's
            ' Calculo2ControlReportViewer returned Nothing.
            If ControlMarco Is Nothing Then Exit Sub

            If Posicionar Then
                ControlMarco.Style.Item("position") = "absolute"
                ' Example: ControlTop 50 plus TopBase 10 gives top:60px.
                ControlMarco.Style.Item("top") = ControlTop + TopBase & "px"
                ControlMarco.Style.Item("left") = ControlLeft + LeftBase & "px"
            End If
            Ctrl.Controls.Add(ControlMarco)

            ' Extras go after the frame, so any script added by a subclass follows the frame in
            ' the container.
            Aniadir_Controles_Adicionales_Segun_Tipo(Ctrl)

            CambiarModoVisible(EsVisible)

        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoReport.AddControls[" & NombreControl & "]")
        End Try
    End Sub

    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        If ControlMarco Is Nothing Then Exit Sub

        ' The frame is one pixel larger than the design size in each direction; 300×200 gives
        ' 301px by 201px.
        ControlMarco.Style.Item("width") = (ControlWidth + 1).ToString & "px"
        ControlMarco.Height = New System.Web.UI.WebControls.Unit((ControlHeight + 1).ToString & "px")

    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        If ControlMarco Is Nothing Then Exit Sub

        ' Responsive layout fills the container's width, while the height stays fixed at
        ' ControlHeight plus one pixel.
        ControlMarco.Style.Item("width") = "100%"
        ControlMarco.Height = New System.Web.UI.WebControls.Unit((ControlHeight + 1).ToString & "px")
    End Sub

    Public Overridable Sub Aniadir_Controles_Adicionales_Segun_Tipo(ByVal Ctrl As System.Web.UI.Control)
        'A utilizar por las clases descendientes
    End Sub

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        If ControlMarco Is Nothing Then Exit Sub
        ' CSS visibility keeps a hidden frame's space in the layout. pVisible is recorded only
        ' when a frame exists.
        ControlMarco.Style.Item("visibility") = IIf(value, "visible", "hidden")
        pVisible = value
    End Sub


    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        If pElementoDiseno.Calculo_Onload IsNot Nothing Then

            Dim Es_Calculo_ParaDefinirUnReport As cCalculo_ParaDefinirUnReport = pElementoDiseno.Calculo_Onload
            If Es_Calculo_ParaDefinirUnReport Is Nothing Then Exit Sub

            ' ControlMarco is replaced only for non-blank calculation text. Otherwise it keeps its
            ' current value, which in subclasses is the control created with the instance.
            If Es_Calculo_ParaDefinirUnReport.StrCalculo.Trim <> "" Then
                ControlMarco = Calculo2ControlReportViewer()
            End If
        End If
        CambiarModoVisible(EsVisible)

    End Sub

    ''' <summary>
    ''' Any exception while checking the type also yields Nothing.
    ''' </summary>
    Protected ReadOnly Property pElementoDisenoReport As cCatalogFormularioElementoDiseno_Report
        Get
            Try
                If pElementoDiseno Is Nothing Then Return Nothing
                If TypeOf pElementoDiseno Is cCatalogFormularioElementoDiseno_Report Then Return pElementoDiseno
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

End Class
