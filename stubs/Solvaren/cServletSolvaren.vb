' Stand-in for the SOLVAREN validation servlet (DIRA) that cSOLVARENLoginExt calls through the URL
' template of option SOLVAREN_URL_ISUSERGROUP_EX: served by the application itself at the path
' registered in web.config (stubs/Solvaren.ashx?usuario=[SUSTITUIRXUSUARIO]&password=
' [SUSTITUIRXPASSWORD]). It checks the pair against the LDAP directory stand-in
' (directorio.ldif) and answers the servlet's return code as the whole body: "1" valid, "0" wrong
' password, "6" the user does not exist.
Imports System.Web

Namespace Stubs.Solvaren

    Public Class cServletSolvaren
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.ContentType = "text/plain"
            Dim Existe As Boolean
            Dim Persona As Ldap.cDirectorioLDAP.cEntrada = Ldap.cDirectorioLDAP.ComprobarCuenta(context.Request.QueryString("usuario"), context.Request.QueryString("password"), Existe)
            If Persona IsNot Nothing Then
                context.Response.Write("1")
            ElseIf Existe Then
                context.Response.Write("0")
            Else
                context.Response.Write("6")
            End If
        End Sub

    End Class

End Namespace
