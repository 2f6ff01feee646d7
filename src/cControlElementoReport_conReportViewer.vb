' Displays a report embedded in the form using a Microsoft ReportViewer control.
' Calculo2ControlReportViewer gets the report definition through ObtenerRIInfo and attaches the
' viewer to the page. It then has cUtilReport.ContruirReportViewer load the report in embedded
' mode, and afterwards sets the ID, width, CSS class and overflow. The viewer it returns becomes
' ControlMarco, which the base class sizes, positions and adds to the page.
Imports System.Web.UI

Public Class cControlElementoReport_conReportViewer
    Inherits cControlElementoReport

    ''' <summary>
    ''' Created with the instance and exposed as ControlMarco, so the base class works on this same
    ''' viewer.
    ''' </summary>
    Public MiReportViewer As New Microsoft.Reporting.WebForms.ReportViewer

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Property ControlMarco As WebControls.WebControl
        Get
            Return MiReportViewer
        End Get
        Set(value As WebControls.WebControl)
            MiReportViewer = value
        End Set
    End Property

    Protected Overrides Function Calculo2ControlReportViewer() As WebControls.WebControl
        Try
            Dim error_msg As String = ""
            Dim miReportInfo As _Apunte.cReportInfo = ObtenerRIInfo(error_msg)

            'Ha habido algun problema con la 
            If miReportInfo Is Nothing Then
                ' When no report info was produced, a non-empty message is logged and alerted, and
                ' an empty Div becomes ControlMarco instead of the viewer.
                If Not _Comunes.cUtilCadena.IsNull(error_msg) Then cUtilMisc.LogErrorYAlert(Me, error_msg, MiCom, "Calculo2ControlReportViewer", pPag, "MyBody")
                Return New System.Web.UI.WebControls.WebControl(System.Web.UI.HtmlTextWriterTag.Div)
            End If


            ' Page and view state are set before ContruirReportViewer runs on the viewer.
            MiReportViewer.Page = pPag
            MiReportViewer.EnableViewState = True

            cUtilReport.ContruirReportViewer(MiReportViewer, pPag, miReportInfo, cUtilReport.ModoPresentacionReporte.EnbebidoEnFormulario, Nothing)
            ' The ID is assigned after the report has been built, from the control's unique name.
            MiReportViewer.ID = "ReportViewer_" & NombreControlUnico
            MiReportViewer.Width = New System.Web.UI.WebControls.Unit("95%")

            'AÑADIMOS LAS PROPIEDADES SOBRE EL ReportViewer
            If _Comunes.cUtilCadena.IsNotNull(ElementoDiseno.CssClass_Actual) Then
                ' The design element's current CSS class takes precedence; " PWReport " is the
                ' fallback when it has none.
                MiReportViewer.Attributes.Item("class") = ElementoDiseno.CssClass_Actual
            Else
                MiReportViewer.Attributes.Item("class") = " PWReport "
            End If

            Dim MiCollAtrs As Collection = miReportInfo.ListaAtributos2Collection
            If MiCollAtrs.Contains("scroll") Then
                Dim scroll As String = MiCollAtrs.Item("scroll").ToString.ToLower.Trim
                If scroll = "0" Or scroll = "false" Then
                    ' Here a scroll value of 0 or false hides overflow through CSS, since the
                    ' viewer has no scrolling attribute.
                    MiReportViewer.Style.Item("overflow") = "hidden"
                End If
            End If


            Return MiReportViewer
        Catch ex As Exception
            cUtilMisc.MensajeAlert(ex, MiCom, "Calculo2ControlReportViewer", _Apunte.cApunteGen.eTiposDeAlert.danger, pPag, "MyBody")
            Return Nothing
        End Try
    End Function
End Class
