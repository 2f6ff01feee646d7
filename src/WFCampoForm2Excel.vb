Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' xls/WFCampoForm2Excel.aspx?form=&amp;cform=&amp;id=&amp;pid= (b=1&amp;code= from a subform's
''' Excel button): the rows of subform cform of record id (parent pid) of form form as an Excel
''' workbook, read by cControlCampoformulario2Excel (with the SQL the session keeps under code, if
''' any) and sent as the subform's own Excel button sends it. The page is built in code: register
''' it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFCampoForm2Excel
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim Com As cComunArea = WFFormulario.ComunAreaDeLaPagina(Me)
        If Com Is Nothing Then Exit Sub
        WFFormulario.ComprobarCredencial(Me, Com)
        Dim NbForm As String = If(Request.QueryString("form"), String.Empty).Trim
        Dim NbCampo As String = If(Request.QueryString("cform"), String.Empty).Trim
        Dim Id As String = If(Request.QueryString("id"), String.Empty).Trim
        Dim F As New cCatalogFormulario(Com)
        If F.LoadXNombre(NbForm, Nothing, True, True, Id, If(Request.QueryString("pid"), String.Empty).Trim) AndAlso F.CamposFormulario.Contains(NbCampo) Then
            Dim C As New cControlCampoformulario2Excel(Me, If(TryCast(Session(If(Request.QueryString("code"), String.Empty)), String), String.Empty))
            C.CampoFormulario = F.CamposFormulario(NbCampo)
            C.DatoProceso = F.DatosFormulario(NbCampo)
            C.AddControls_Generico(New WebControls.PlaceHolder, True)
            ' The workbook, sent as the subform's own Excel button sends it; the page then writes nothing.
            C.Exportar()
            If Response.SuppressContent Then Exit Sub
        End If
        Dim Mensaje As HtmlGenericControl = Nothing
        WFFormulario.ConstruirMarco(Me, Com.GetWord("¬Formulario", Nothing), "FormWFCampoForm2Excel", "WFCampoForm2Excel_Mensaje", Mensaje)
        Mensaje.InnerText = Com.GetWord("¬No se puede abrir el formulario") & " [" & NbForm & "] [" & NbCampo & "] [" & Id & "]"
    End Sub

End Class
