' Stand-in for the TLS layer of IIS that hands the client certificate of a request to ASP.NET,
' which cAutenticadorCert and cAutenticadorCertValroria read (Request.ClientCertificate). Here
' nginx ends TLS (ssl_verify_client with ca.pem of this folder) and passes the certificate to the
' FastCGI server as the parameter SSL_CLIENT_CERT ($ssl_client_escaped_cert), with CERT_FLAGS and
' HTTPS; Mono's FastCGI server never gives the certificate to its worker request, so this HTTP
' module (web.config system.web/httpModules) does it at the start of each request. A request
' without that parameter is left as it is; a client cannot set it (only nginx sets parameters).
Imports System.Web

Namespace Stubs.Certificados

    Public Class cCertificadoCliente
        Implements IHttpModule

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.BeginRequest, AddressOf AlEmpezar
        End Sub

        Private Sub AlEmpezar(ByVal sender As Object, ByVal e As EventArgs)
            Dim Contexto As HttpContext = CType(sender, HttpApplication).Context
            Dim Trabajador As HttpWorkerRequest = CType(CType(Contexto, IServiceProvider).GetService(GetType(HttpWorkerRequest)), HttpWorkerRequest)
            If Trabajador Is Nothing Then Return
            Dim Pem As String = Trabajador.GetServerVariable("SSL_CLIENT_CERT")
            If String.IsNullOrEmpty(Pem) Then Return
            Dim Poner As Reflection.MethodInfo = Trabajador.GetType().GetMethod("SetClientCertificate")
            If Poner Is Nothing Then Return
            Poner.Invoke(Trabajador, New Object() {cValidadorCertificados.DerDePem(Uri.UnescapeDataString(Pem))})
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
