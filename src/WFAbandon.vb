Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte

''' <summary>
''' WFAbandon.aspx: where closing an activity opened by a token sends its window (ajxtool
''' agendaClose): the session ends, and the page says so. The page is built in code: register it
''' in web.config system.web/httpHandlers.
''' </summary>
Public Class WFAbandon
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private Const FINALIZADA As String = "¬La sesión ha finalizado"

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim Com As cComunArea = TryCast(Session(cAppVSession.VariablesGlobales), cComunArea)
        Dim Texto As String = FINALIZADA.Substring(1)
        If Com IsNot Nothing Then
            Com.Reabrir()
            Texto = Com.GetWord(FINALIZADA)
            Com.BaseDatos.Cerrar()
        End If
        Session.Abandon()
        Dim Mensaje As HtmlGenericControl = Nothing
        WFFormulario.ConstruirMarco(Me, Texto, "FormWFAbandon", "WFAbandon_Mensaje", Mensaje)
        Mensaje.InnerText = Texto
    End Sub

End Class
