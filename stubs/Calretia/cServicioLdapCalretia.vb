' Stand-in for Calretia's LDAP SOAP service (validarUsuarioInternoLdapRequest, ldapService_v02)
' that cAutenticador_Calretia calls at the URL of its setting ASPX_DEFLCALRETIA: served by the
' application itself at the path registered in web.config (stubs/LdapCalretia.ashx). It checks
' idUsuario and password against the LDAP directory stand-in (directorio.ldif): a good pair gets
' the user's data in <ns2:usuarioInterno>; otherwise a SOAP fault (HTTP 500) whose detail has
' <codigoError>: LDP_SER_002 no such user, LDP_SER_004 wrong password.
Imports System.Web
Imports System.Xml

Namespace Stubs.Calretia

    Public Class cServicioLdapCalretia
        Implements IHttpHandler

        Private Const NS As String = "urn:es:calretia:ws:postventa:ldap:ldapService:types:ldapServiceTypes:ldapServiceTypes_v02.0"

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.ContentType = "text/xml;charset=utf-8"
            Dim Usuario As String = String.Empty
            Dim Clave As String = String.Empty
            Try
                Dim Doc As New XmlDocument()
                Doc.XmlResolver = Nothing
                Doc.Load(context.Request.InputStream)
                For Each n As XmlNode In Doc.GetElementsByTagName("idUsuario", NS)
                    Usuario = n.InnerText
                Next
                For Each n As XmlNode In Doc.GetElementsByTagName("password", NS)
                    Clave = n.InnerText
                Next
            Catch ex As XmlException
                Fallo(context, "LDP_SER_001", "Petición no válida")
                Return
            End Try
            Dim Existe As Boolean
            Dim Persona As Ldap.cDirectorioLDAP.cEntrada = Ldap.cDirectorioLDAP.ComprobarCuenta(Usuario, Clave, Existe)
            If Persona Is Nothing Then
                If Existe Then
                    Fallo(context, "LDP_SER_004", "Password incorrecta")
                Else
                    Fallo(context, "LDP_SER_002", "Usuario no existe")
                End If
                Return
            End If
            Dim E As Func(Of String, String) = Function(v) System.Security.SecurityElement.Escape(If(v, String.Empty))
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body>" &
                "<ns2:validarUsuarioInternoLdapResponse xmlns:ns2=""" & NS & """><ns2:usuarioInterno>" &
                "<ns2:idUsuario>" & E(Persona.Valor("sAMAccountName")) & "</ns2:idUsuario>" &
                "<ns2:nombre>" & E(Persona.Valor("displayName")) & "</ns2:nombre>" &
                "<ns2:email>" & E(Persona.Valor("mail")) & "</ns2:email>" &
                "</ns2:usuarioInterno></ns2:validarUsuarioInternoLdapResponse></soapenv:Body></soapenv:Envelope>")
        End Sub

        Private Shared Sub Fallo(ByVal context As HttpContext, ByVal aCodigo As String, ByVal aTexto As String)
            context.Response.StatusCode = 500
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><soapenv:Fault>" &
                "<faultcode>soapenv:Server</faultcode><faultstring>" & aTexto & "</faultstring>" &
                "<detail><errorLdap><codigoError>" & aCodigo & "</codigoError><descripcion>" & aTexto & "</descripcion></errorLdap></detail>" &
                "</soapenv:Fault></soapenv:Body></soapenv:Envelope>")
        End Sub

    End Class

End Namespace
