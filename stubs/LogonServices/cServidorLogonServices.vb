' Stand-in for the LogonServices SOAP server (namespace ws.ocsc.guf.es, SOAP rpc/encoded) that
' src/LogonServicesService.vb calls for cUFLogin: served by the application itself at the path
' registered in web.config (stubs/LogonServices.ashx), and set as the URL of the setting that
' cUFLogin reads ("Acronimo|Servidor|URL"). authenticationService checks the account and password
' against the LDAP directory stand-in (directorio.ldif) and answers a ticket; a refusal is a SOAP
' fault "es.bradavel.ocsc.ws.LogonServicesException: …", as the real service raises it. The
' other operations answer a fault: nothing in the program calls them.
Imports System.Web
Imports System.Xml

Namespace Stubs.LogonServices

    Public Class cServidorLogonServices
        Implements IHttpHandler

        Private Const NS As String = "ws.ocsc.guf.es"

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim Sobre As New XmlDocument()
            Sobre.XmlResolver = Nothing
            Try
                Sobre.Load(context.Request.InputStream)
            Catch ex As XmlException
                Fallo(context, "soap:Client", "Bad SOAP request: " & ex.Message)
                Return
            End Try
            Dim Cuerpo As XmlElement = Nothing
            For Each n As XmlNode In Sobre.DocumentElement.ChildNodes
                If TypeOf n Is XmlElement AndAlso n.LocalName = "Body" Then Cuerpo = CType(n, XmlElement)
            Next
            Dim Operacion As XmlElement = Nothing
            If Cuerpo IsNot Nothing Then
                For Each n As XmlNode In Cuerpo.ChildNodes
                    If TypeOf n Is XmlElement Then
                        Operacion = CType(n, XmlElement)
                        Exit For
                    End If
                Next
            End If
            If Operacion Is Nothing Then
                Fallo(context, "soap:Client", "No operation in the SOAP body")
                Return
            End If

            Select Case Operacion.LocalName
                Case "authenticationService"
                    Dim Usuario As String = Parte(Operacion, "szUsuario")
                    Dim Clave As String = Parte(Operacion, "szPassword")
                    Dim Existe As Boolean
                    Dim Persona As Ldap.cDirectorioLDAP.cEntrada = Ldap.cDirectorioLDAP.ComprobarCuenta(Usuario, Clave, Existe)
                    If Persona Is Nothing Then
                        Fallo(context, "soap:Server", "es.bradavel.ocsc.ws.LogonServicesException: " & If(Existe, "Invalid credentials", "No such user") & " [" & Usuario & "]")
                        Return
                    End If
                    Dim Ticket As String = Guid.NewGuid().ToString("N")
                    Respuesta(context, "authenticationService", "authenticationServiceReturn", Ticket)
                Case Else
                    Fallo(context, "soap:Server", "es.bradavel.ocsc.ws.LogonServicesException: operation " & Operacion.LocalName & " is not served by this stand-in")
            End Select
        End Sub

        Private Shared Function Parte(ByVal aOperacion As XmlElement, ByVal aNombre As String) As String
            For Each n As XmlNode In aOperacion.ChildNodes
                If TypeOf n Is XmlElement AndAlso n.LocalName = aNombre Then Return n.InnerText
            Next
            Return String.Empty
        End Function

        Private Shared Sub Respuesta(ByVal context As HttpContext, ByVal aOperacion As String, ByVal aParte As String, ByVal aValor As String)
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" &
                "<soapenv:Body soapenv:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" &
                "<ns1:" & aOperacion & "Response xmlns:ns1=""" & NS & """>" &
                "<" & aParte & " xsi:type=""xsd:string"">" & SecurityElementEscape(aValor) & "</" & aParte & ">" &
                "</ns1:" & aOperacion & "Response></soapenv:Body></soapenv:Envelope>")
        End Sub

        Private Shared Sub Fallo(ByVal context As HttpContext, ByVal aCodigo As String, ByVal aTexto As String)
            context.Response.StatusCode = 500
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault>" &
                "<faultcode>" & aCodigo & "</faultcode><faultstring>" & SecurityElementEscape(aTexto) & "</faultstring>" &
                "</soap:Fault></soap:Body></soap:Envelope>")
        End Sub

        Private Shared Function SecurityElementEscape(ByVal aTexto As String) As String
            Return System.Security.SecurityElement.Escape(If(aTexto, String.Empty))
        End Function

    End Class

End Namespace
