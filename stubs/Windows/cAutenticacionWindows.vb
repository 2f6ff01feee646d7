' Stand-in for the Windows authentication of IIS, whose user (DOMAIN\alias) cAutenticador_TALNEREX
' takes from the request (LOGON_USER): an HTTP module (web.config system.web/httpModules) that
' checks the credentials a browser sends (Authorization: Basic, "LOCALHOST\alias" and password)
' against the LDAP directory stand-in (directorio.ldif) and, when they are good, makes that
' Windows user the user of the request. Bad credentials are answered 401, as IIS does; a request
' without credentials goes on with no user.
Imports System.Security.Principal
Imports System.Text
Imports System.Web

Namespace Stubs.Windows

    Public Class cAutenticacionWindows
        Implements IHttpModule

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.AuthenticateRequest, AddressOf AlAutenticar
        End Sub

        Private Sub AlAutenticar(ByVal sender As Object, ByVal e As EventArgs)
            Dim Aplicacion As HttpApplication = CType(sender, HttpApplication)
            ' The stand-ins of outside services (stubs/…) take their own credentials.
            If Aplicacion.Request.Path.StartsWith("/stubs/", StringComparison.OrdinalIgnoreCase) Then Return
            Dim Cabecera As String = Aplicacion.Request.Headers("Authorization")
            If String.IsNullOrEmpty(Cabecera) OrElse Not Cabecera.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return
            Dim Par As String
            Try
                Par = Encoding.UTF8.GetString(Convert.FromBase64String(Cabecera.Substring(6).Trim()))
            Catch ex As FormatException
                Par = String.Empty
            End Try
            Dim DosPuntos As Integer = Par.IndexOf(":"c)
            Dim Nombre As String = If(DosPuntos < 0, Par, Par.Substring(0, DosPuntos))
            Dim Clave As String = If(DosPuntos < 0, String.Empty, Par.Substring(DosPuntos + 1))
            Dim Barra As Integer = Nombre.IndexOf("\"c)
            Dim Existe As Boolean
            If Barra > 0 AndAlso Nombre.Substring(0, Barra).Equals(DominioDelDirectorio(), StringComparison.OrdinalIgnoreCase) AndAlso
               Ldap.cDirectorioLDAP.ComprobarCuenta(Nombre.Substring(Barra + 1), Clave, Existe) IsNot Nothing Then
                Aplicacion.Context.User = New GenericPrincipal(New GenericIdentity(Nombre, "Negotiate"), New String() {})
                Return
            End If
            Aplicacion.Response.StatusCode = 401
            Aplicacion.Response.AddHeader("WWW-Authenticate", "Basic realm=""" & DominioDelDirectorio() & """")
            Aplicacion.CompleteRequest()
        End Sub

        Private Shared Function DominioDelDirectorio() As String
            Return Ldap.cDirectorioLDAP.Dominio().ToUpperInvariant()
        End Function

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
