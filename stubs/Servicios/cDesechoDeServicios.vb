' Stands in for what ASP.NET's handler of the script (JSON) calls to a web service does and Mono's
' does not: dispose the service once its method has run, so that its Disposed handlers close what
' the call opened. A service asks for it (DesecharAlAcabar) and this HTTP module (web.config
' system.web/httpModules) disposes it when the request's handler has run, while the session is
' still there.
Imports System.Web

Namespace Stubs.Servicios

    Public Class cDesechoDeServicios
        Implements IHttpModule

        Private Const CLAVE As String = "Stubs.Servicios.ADesechar"

        Public Shared Sub DesecharAlAcabar(ByVal aServicio As IDisposable)
            Dim Contexto As HttpContext = HttpContext.Current
            If Contexto Is Nothing Then Exit Sub
            Dim Lista As List(Of IDisposable) = TryCast(Contexto.Items(CLAVE), List(Of IDisposable))
            If Lista Is Nothing Then
                Lista = New List(Of IDisposable)
                Contexto.Items(CLAVE) = Lista
            End If
            Lista.Add(aServicio)
        End Sub

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.PostRequestHandlerExecute, AddressOf Desechar
        End Sub

        Private Sub Desechar(ByVal sender As Object, ByVal e As EventArgs)
            Dim Lista As List(Of IDisposable) = TryCast(CType(sender, HttpApplication).Context.Items(CLAVE), List(Of IDisposable))
            If Lista Is Nothing Then Exit Sub
            For Each Servicio As IDisposable In Lista
                Servicio.Dispose()
            Next
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
