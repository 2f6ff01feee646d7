Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFFormulario.aspx?form=&amp;id=&amp;identif=: shows record id of form form (a new record when
''' there is no id) with the product's form control, and saves it with the form's save button
''' (readonly=1 shows it read-only). The form lives in the session in a cAuxPage_ under identif
''' (by default "WFFormulario_" &amp; form &amp; "_" &amp; id), the key the ajax methods of
''' ajxtool read from the hidden field HiddenCurrentValueFormXPage. The page is built in code:
''' register it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFFormulario
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private pCom As cComunArea
    Private pAux As cAuxPage_
    Private pNombreFormulario As String = String.Empty
    Private pIdRegistro As String = String.Empty
    Private pIdentif As String = String.Empty
    Private pSoloLectura As Boolean
    Private pFormularioWeb As HtmlForm
    Private pMensaje As HtmlGenericControl
    Private pTocado As HiddenField
    Private pControlFormulario As cControlFormulario

    ''' <summary>
    ''' The page's frame and the hidden fields the form's controls look for, so that on a postback
    ''' they hold the posted values (the open modal forms, the changes) before the form is built.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        pCom = ComunAreaDeLaPagina(Me)
        If pCom Is Nothing Then Exit Sub
        pNombreFormulario = If(Request.QueryString("form"), String.Empty).Trim
        pIdRegistro = If(Request.QueryString("id"), String.Empty).Trim
        pIdentif = If(Request.QueryString("identif"), String.Empty).Trim
        If pIdentif = String.Empty Then pIdentif = "WFFormulario_" & pNombreFormulario.Replace(".", "_") & "_" & pIdRegistro
        pSoloLectura = If(Request.QueryString("readonly"), String.Empty).Trim = "1"

        ConstruirEsqueleto()
    End Sub

    ''' <summary>
    ''' The form of the session (read again on a first visit), and its control: built here, as the
    ''' product's pages do, so that the controls it shows on a postback (a subform's modal form)
    ''' are there to take the posted values and the clicks, among them the save button's.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If pCom Is Nothing Then Exit Sub
        ComprobarCredencial(Me, pCom)
        If IsPostBack Then pAux = TryCast(Session(pIdentif), cAuxPage_)
        If pAux Is Nothing OrElse pAux.Formulario Is Nothing Then
            Dim F As New cCatalogFormulario(pCom)
            If Not F.LoadXNombre(pNombreFormulario, Nothing, True, True, pIdRegistro) Then
                pMensaje.InnerText = pCom.GetWord("¬No se puede abrir el formulario") & " [" & pNombreFormulario & "] [" & pIdRegistro & "]"
                Exit Sub
            End If
            pAux = New cAuxPage_
            pAux.Formulario = F
            pAux.vSesionName = pIdentif
        End If
        pAux.pb_Com = pCom
        Session(pIdentif) = pAux
        cLimpiarVariablesDeSesionEnDesuso.Registrar(pIdentif, Me, pCom)
        ConstruirFormulario()
    End Sub

    ''' <summary>
    ''' The page's writer, with no indentation: Mono's writer indents the text of a textarea
    ''' (a multiline field) with tabs, which the browser posts back as part of its value.
    ''' </summary>
    Protected Overrides Function CreateHtmlTextWriter(ByVal aEscritor As IO.TextWriter) As HtmlTextWriter
        Return New HtmlTextWriter(aEscritor, String.Empty)
    End Function


    ''' <summary>
    ''' The frame of a page that shows a form (here and in WFProceso): the document with its title,
    ''' the libraries and the program's script and style (cScriptCliente), the page's form (the
    ''' answer), in it the message (aMensaje) and the controls that the form controls look for in
    ''' the page.
    ''' </summary>
    Friend Shared Function ConstruirMarco(ByVal aPagina As Page, ByVal aTitulo As String, ByVal aIdFormulario As String, ByVal aIdMensaje As String, ByRef aMensaje As HtmlGenericControl) As HtmlForm
        aPagina.Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
        Dim Cabecera As New HtmlHead
        Dim Titulo As New HtmlTitle
        Titulo.Text = aTitulo
        Cabecera.Controls.Add(Titulo)
        Cabecera.Controls.Add(New LiteralControl("<meta charset='utf-8'/>" & vbCrLf))
        Cabecera.Controls.Add(cScriptCliente.Cabecera(aPagina))
        aPagina.Controls.Add(Cabecera)
        aPagina.Controls.Add(New LiteralControl(vbCrLf & "<body id='MyBody'>" & vbCrLf))
        Dim FormularioWeb As New HtmlForm
        FormularioWeb.ID = aIdFormulario
        aPagina.Controls.Add(FormularioWeb)
        aPagina.Controls.Add(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>"))

        aMensaje = New HtmlGenericControl("div")
        aMensaje.ID = aIdMensaje
        aMensaje.ClientIDMode = ClientIDMode.Static
        aMensaje.Attributes("class") = " PWTextError "
        FormularioWeb.Controls.Add(aMensaje)

        Dim Modal As New HtmlInputHidden
        Modal.ID = "Hidden_IndicativoModal"
        FormularioWeb.Controls.Add(Modal)
        Dim Capa As New HtmlGenericControl("div")
        Capa.ID = "DivCapaModal"
        FormularioWeb.Controls.Add(Capa)
        Return FormularioWeb
    End Function

    ''' <summary>
    ''' The signed-in session's common area (cAppVSession.ComunAreaDeLaSesion) of a page that shows
    ''' the user's data, its connection reopened and the request's thread in the user's culture (the
    ''' controls read and write numbers and dates in it); without one the browser goes to the start
    ''' page and the request ends.
    ''' </summary>
    Friend Shared Function ComunAreaDeLaPagina(ByVal aPagina As Page) As cComunArea
        Dim Com As cComunArea = cAppVSession.ComunAreaDeLaSesion(aPagina)
        If Com Is Nothing Then
            aPagina.Response.Redirect(aPagina.Request.ApplicationPath.TrimEnd("/"c) & "/Default.aspx", True)
            Return Nothing
        End If
        Com.Reabrir()
        Threading.Thread.CurrentThread.CurrentCulture = Com.Cultura
        Threading.Thread.CurrentThread.CurrentUICulture = Com.Cultura
        Return Com
    End Function

    ''' <summary>
    ''' The credential of a page that the program opens by an address it issues (this one,
    ''' WFProceso, the report and print pages): on the page's first request, not on its own
    ''' postbacks, the address as the issuer wrote it ("./Page.aspx?…") is checked (cCredencial);
    ''' without a credential the page is refused with the check's message, as a missing session is.
    ''' </summary>
    Friend Shared Sub ComprobarCredencial(ByVal aPagina As Page, ByVal aCom As cComunArea)
        If aPagina.IsPostBack Then Exit Sub
        Dim Consulta As String = aPagina.Request.RawUrl
        Consulta = If(Consulta.Contains("?"), Consulta.Substring(Consulta.IndexOf("?"c)), String.Empty)
        Dim Mensaje As String = String.Empty
        If cCredencial.ComprobarCredencial(aCom, "." & aPagina.Request.AppRelativeCurrentExecutionFilePath.Substring(1) & Consulta, Mensaje) Then Exit Sub
        aPagina.Response.Write(Web.HttpUtility.HtmlEncode(aCom.GetWord(Mensaje)))
        aPagina.Response.End()
    End Sub

    Private Sub ConstruirEsqueleto()
        pFormularioWeb = ConstruirMarco(Me, pCom.GetWord("¬Formulario", Nothing), "FormWFFormulario", "WFFormulario_Mensaje", pMensaje)

        ' The form's scripts look for it in the page.
        Dim Identif As New HiddenField
        Identif.ID = "HiddenCurrentValueFormXPage"
        Identif.ClientIDMode = ClientIDMode.Static
        Identif.Value = pIdentif
        pFormularioWeb.Controls.Add(Identif)
        ' Marked by the fields when the user changes them.
        pTocado = New HiddenField
        pTocado.ID = "WFFormulario_Tocado"
        pFormularioWeb.Controls.Add(pTocado)
    End Sub

    ''' <summary>
    ''' The form control for the session's form, with the save button unless read-only.
    ''' </summary>
    Private Sub ConstruirFormulario()
        Try
            Dim F As cCatalogFormulario = pAux.Formulario
            Page.Title = pCom.GetWord(F.Titulo)
            pControlFormulario = cControlFormulario.GetApropiateControlFormulario(Me, F, pTocado)
            pControlFormulario.ID = "WFFormulario_" & F.Nombre.Replace(".", "_")
            pControlFormulario.MostrarBotonDeGrabar = Not pSoloLectura
            pFormularioWeb.Controls.Add(pControlFormulario)
            pControlFormulario.ConstruirControl(pSoloLectura)
        Catch ex As Exception
            pControlFormulario = Nothing
            pMensaje.InnerText = cClaseBase.TrataErrorSTATIC(ex, pCom, "WFFormulario.ConstruirFormulario", False).MensajeDeErrorAlUsuario
        End Try
    End Sub

End Class
