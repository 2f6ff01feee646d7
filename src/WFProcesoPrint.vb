Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte

''' <summary>
''' WFProcesoPrint.aspx?id=&amp;print=&amp;mail=&amp;preview=: an activity and its process shown
''' read-only, to print it or to look at it from a list (preview=1): its subject, participants,
''' documents, phases and answers, drawn by cAuxProceso for printing
''' (eModoPresentacionProceso.Impresion; mail=1, in the plain styles of a mail). print=1 also asks
''' the browser to print it. The page is built in code: register it in web.config
''' system.web/httpHandlers.
''' </summary>
Public Class WFProcesoPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private pCom As cComunArea
    Private pFormularioWeb As HtmlForm

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        pCom = WFFormulario.ComunAreaDeLaPagina(Me)
        If pCom Is Nothing Then Exit Sub
        WFFormulario.ComprobarCredencial(Me, pCom)
        Dim IdAgenda As String = If(Request.QueryString("id"), String.Empty).Trim
        Dim Mail As Boolean = Request.QueryString("mail") = "1"
        Dim Mensaje As HtmlGenericControl = Nothing
        pFormularioWeb = WFFormulario.ConstruirMarco(Me, pCom.GetWord("¬Actividad", Nothing), "FormWFProcesoPrint", "WFProcesoPrint_Mensaje", Mensaje)
        Dim A As New cAgenda(pCom)
        If Not A.LoadXId(IdAgenda) Then
            Mensaje.InnerText = A.UltimoError
            Exit Sub
        End If

        Dim Titulo As New HtmlGenericControl("h3")
        Titulo.Attributes("class") = " PWTitulo "
        Titulo.InnerText = "[" & IdAgenda & "] " & A.Descripcion_
        pFormularioWeb.Controls.Add(Titulo)
        Const MODO As cAuxProceso.eModoPresentacionProceso = cAuxProceso.eModoPresentacionProceso.Impresion
        cAuxProceso.CargarListaParticipantes(pCom, A, Seccion("WFProcesoPrint_Participantes", "¬Participantes"), MODO, Mail, String.Empty)
        cAuxProceso.CargarListaArchivos(pCom, A, Seccion("WFProcesoPrint_Documentos", "¬Documentos"), MODO, Mail)
        Dim Fase As cCatalogProcesoFase = If(A.Proceso Is Nothing, Nothing, A.Proceso.CatalogFase(True))
        If Fase IsNot Nothing Then cAuxProceso.CargaHistoricoFases(pCom, A, Fase.ID, Seccion("WFProcesoPrint_Fases", "¬Fases"), MODO, Mail, True)
        Seccion("WFProcesoPrint_Respuestas", "¬Respuestas").Controls.Add(New LiteralControl(cAuxProceso.CargarRespuestas(New cWFProcesoAux_(pCom, A), String.Empty)))
        If Request.QueryString("print") = "1" Then cUtilMisc.AniadirScriptEnOnload(Me, "window.print();")
    End Sub


    ''' <summary>
    ''' A part of the page under its title (aTitulo, a word); answers where its content goes.
    ''' </summary>
    Private Function Seccion(ByVal aId As String, ByVal aTitulo As String) As Control
        Dim T As New HtmlGenericControl("h4")
        T.InnerText = pCom.GetWord(aTitulo)
        pFormularioWeb.Controls.Add(T)
        Dim Contenido As New HtmlGenericControl("div")
        Contenido.ID = aId
        Contenido.ClientIDMode = ClientIDMode.Static
        pFormularioWeb.Controls.Add(Contenido)
        Return Contenido
    End Function

End Class
