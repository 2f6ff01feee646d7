Imports System.Web.UI
Imports _Apunte

''' <summary>
''' WFKeepThisAlive.aspx?check=: the keep-alive that cLimpiarVariablesDeSesionEnDesuso.CreateControl
''' puts in a page (a hidden iframe). While the page is open it renews the page's session variable
''' (check) with the session's cleaner, and asks again every ExtractTimeOut minutes, before the
''' cleaner would take it. Registered in web.config system.web/httpHandlers.
''' </summary>
Public Class WFKeepThisAlive
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim Com As cComunArea = cAppVSession.ComunAreaDeLaSesion(Me)
        Dim Limpiador As cLimpiarVariablesDeSesionEnDesuso = TryCast(Session(cAppVSession.Cleaner), cLimpiarVariablesDeSesionEnDesuso)
        Dim Clave As String = If(Request.QueryString("check"), String.Empty)
        If Com Is Nothing OrElse Limpiador Is Nothing OrElse Session(Clave) Is Nothing Then Exit Sub
        Limpiador.RegistraVariableDeSesion(Clave, Me)
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html><head><meta http-equiv='refresh' content='" & cLimpiarVariablesDeSesionEnDesuso.ExtractTimeOut(Com) * 60 & "'/></head><body></body></html>"))
    End Sub

End Class
