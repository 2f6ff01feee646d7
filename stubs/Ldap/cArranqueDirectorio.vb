' Starts the LDAP directory stand-in (cDirectorioLDAP) with the web application: an HTTP module
' (web.config system.web/httpModules) whose Init opens the directory on 127.0.0.1 at the port of
' the appSettings key STUB_LDAP_PUERTO (3890 when it is missing), once per process.
Imports System.Web

Namespace Stubs.Ldap

    Public Class cArranqueDirectorio
        Implements IHttpModule

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            Dim Puerto As Integer
            If Not Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings("STUB_LDAP_PUERTO"), Puerto) Then Puerto = 3890
            Try
                cDirectorioLDAP.Arrancar(Puerto)
            Catch ex As Net.Sockets.SocketException
                ' Another process of the application already serves the directory on that port.
                System.Diagnostics.Trace.TraceWarning("LDAP stand-in: " & ex.Message)
            End Try
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
