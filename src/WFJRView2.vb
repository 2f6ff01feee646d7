Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte

''' <summary>
''' WFJRView2.aspx?identif=: the report that the "open report" action left in the session
''' (cAppVSession.WFReportInfo &amp; identif) when the reports are Jasper's (CONFIG_REPORTING_TIPO
''' "jasper reports"), shown by visualize.js, loaded from CONFIG_REPORTING_URL, in a container of
''' its own (cUtilReport_Jasper.RI2ScripVisualizeReport). The page is built in code: register it in
''' web.config system.web/httpHandlers.
''' </summary>
Public Class WFJRView2
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private Const ID_CONTENEDOR As String = "WFJRView2_Informe"

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim Com As cComunArea = WFFormulario.ComunAreaDeLaPagina(Me)
        If Com Is Nothing Then Exit Sub
        WFFormulario.ComprobarCredencial(Me, Com)
        Dim Ri As cReportInfo = TryCast(Session(cAppVSession.WFReportInfo & Request.QueryString("identif")), cReportInfo)
        Dim Mensaje As HtmlGenericControl = Nothing
        Dim FormularioWeb As HtmlForm = WFFormulario.ConstruirMarco(Me, If(Ri Is Nothing, Com.GetWord("¬Informe", Nothing), Ri.Titulo), "FormWFJRView2", "WFJRView2_Mensaje", Mensaje)
        If Ri Is Nothing Then
            Mensaje.InnerText = Com.GetWord("¬En los parametros faltan o están incompletos los datos del report")
            Exit Sub
        End If
        Dim Url As String = Com.Get_ConfigValue2("CONFIG_REPORTING_URL")
        Header.Controls.Add(cUtilMisc.fAux_HeaderScript(Url, "20181128", cUtilReport_Jasper.JASPER_LIB))
        Dim Contenedor As New HtmlGenericControl("div")
        Contenedor.ID = ID_CONTENEDOR
        Contenedor.ClientIDMode = ClientIDMode.Static
        FormularioWeb.Controls.Add(Contenedor)
        FormularioWeb.Controls.Add(cUtilMisc.fAux_Script(cUtilReport_Jasper.RI2ScripVisualizeReport(Com, Ri, ID_CONTENEDOR, Url)))
    End Sub

End Class
