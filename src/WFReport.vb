Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte

''' <summary>
''' xls/WFReport.aspx?identif=: the report that the "open report" action or a report element in an
''' iframe left in the session (cAppVSession.WFReportInfo &amp; identif), shown in a page of its own
''' with ReportViewer (cUtilReport, ModoPresentacionReporte.PaginaNueva). The page is built in code:
''' register it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFReport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim Com As cComunArea = WFFormulario.ComunAreaDeLaPagina(Me)
        If Com Is Nothing Then Exit Sub
        WFFormulario.ComprobarCredencial(Me, Com)
        Dim Ri As cReportInfo = TryCast(Session(cAppVSession.WFReportInfo & Request.QueryString("identif")), cReportInfo)
        Dim Mensaje As HtmlGenericControl = Nothing
        Dim FormularioWeb As HtmlForm = WFFormulario.ConstruirMarco(Me, If(Ri Is Nothing, Com.GetWord("¬Informe", Nothing), Ri.Titulo), "FormWFReport", "WFReport_Mensaje", Mensaje)
        If Ri Is Nothing Then
            Mensaje.InnerText = Com.GetWord("¬En los parametros faltan o están incompletos los datos del report")
            Exit Sub
        End If
        Dim Visor As New Microsoft.Reporting.WebForms.ReportViewer
        Visor.ID = "WFReport_Visor"
        FormularioWeb.Controls.Add(Visor)
        cUtilReport.ContruirReportViewer(Visor, Me, Ri, cUtilReport.ModoPresentacionReporte.PaginaNueva)
    End Sub

End Class
