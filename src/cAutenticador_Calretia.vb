' Validates a user name and password against a remote SOAP directory service and records why a
' failed attempt failed. Autenticar_ reads the endpoint URL from configuration and hands it to
' ValidarUsuarioInterno, which builds the envelope, posts it, and classifies the raw response
' text. The outcome is returned as a Boolean, and two public fields are left on the instance for
' the caller to read afterwards: a user-facing error code and a trace string.
Imports _Comunes
Imports _Apunte
Imports _UtilWS

Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class cAutenticador_Calretia
    Inherits cAutenticador

    ''' <summary>
    ''' Codes placed in ErrorParaMostrarAlUsuario, each prefixed with "¬" so callers can tell them
    ''' apart from ordinary message text.
    ''' </summary>
    Public Const USUARIO_NO_EXISTE = "¬USUARIO_NO_EXISTE"
    Public Const PASSWORD_INCORRECTA = "¬PASSWORD_INCORRECTA"
    Public Const USUARIO_BLOQUEADO = "¬USUARIO_BLOQUEADO"
    Public Const ERROR_SERVIDOR_REMOTO = "¬ERROR_SERVIDOR_REMOTO"
    Public Const ERROR_INDETERMINADO = "¬ERROR_INDETERMINADO"
    Public Const EXCEPCION_DE_VALIDACION = "¬EXCEPCION_DE_VALIDACION"

    ''' <summary>
    ''' Empty after a successful validation, otherwise one of the constants above; overwritten on
    ''' every call.
    ''' </summary>
    Public ErrorParaMostrarAlUsuario As String = String.Empty
    ''' <summary>
    ''' Holds the raw service response, or the exception message when the call itself failed.
    ''' </summary>
    Public ErrorParaTraza As String = String.Empty

    Public Sub New()
        MyBase.New(Nothing)
        ' The type key is the same string used as the configuration key for the service URL in
        ' Autenticar_.
        pTipo = "ASPX_DEFLCALRETIA"
    End Sub
    Public Overrides Function Autenticar_(ByVal aUsuario As String, ByVal aPassword As String, ByVal acom As cComunArea, ByVal aReqVariables As Collections.Specialized.NameValueCollection, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
        ' MiCom is assigned before the configuration lookup so the instance keeps the area it was
        ' last called with.
        MiCom = acom
        Dim urlServicio As String = acom.Get_ConfigValue2("ASPX_DEFLCALRETIA")
        Return ValidarUsuarioInterno(aUsuario, aPassword, urlServicio)

    End Function


    Private Function ValidarUsuarioInterno(usuario As String, password As String, urlServicio As String) As Boolean

        Try
            Dim AutenticacionOK As Boolean = False
            Dim strParametros As String = String.Empty
            Dim strResponseString As String = String.Empty
            ' SecurityElement.Escape replaces XML special characters, so a password such as a<b is
            ' sent as a&lt;b and cannot break the envelope.
            strParametros = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:urn=""urn:es:calretia:ws:postventa:ldap:ldapService:types:ldapServiceTypes:ldapServiceTypes_v02.0""><soapenv:Header xmlns:wsa=""http://www.w3.org/2005/08/addressing""><wsa:Action>urn:es:calretia:ws:postventa:ldap:services:ldapService:ldapService_v02:LdapServicePortType:validarUsuarioInternoLdapRequest</wsa:Action><wsa:MessageID>uuid:d037f10b-3bda-4ba6-81b1-d383a97a9869</wsa:MessageID></soapenv:Header><soapenv:Body><urn:validarUsuarioInternoLdapRequest><urn:idUsuario>" & System.Security.SecurityElement.Escape(usuario) & "</urn:idUsuario><urn:password>" & System.Security.SecurityElement.Escape(password) & "</urn:password></urn:validarUsuarioInternoLdapRequest></soapenv:Body></soapenv:Envelope>"
            Dim oRequest As HttpWebRequest = HttpWebRequest.Create(urlServicio)
            Dim soapEnvelopeXml As Xml.XmlDocument

            ' validarUsuarioInternoLdapRequest Soap Action
            oRequest.Headers.Add("SOAPAction", "urn:es:calretia:ws:postventa:ldap:services:ldapService:ldapService_v02:LdapServicePortType:validarUsuarioInternoLdapRequest")
            oRequest.ContentType = "text/xml;charset=""utf-8"""
            oRequest.Accept = "gzip,deflate"
            oRequest.Method = "POST"

            soapEnvelopeXml = New XmlDocument()
            ' Parsing the string before sending means a malformed envelope throws here, before any
            ' network traffic, and lands in the outer Catch.
            soapEnvelopeXml.LoadXml(strParametros)

            Using reqStream As Stream = oRequest.GetRequestStream()
                soapEnvelopeXml.Save(reqStream)
            End Using

            Try
                Using response As WebResponse = oRequest.GetResponse()
                    Using rd As New StreamReader(response.GetResponseStream())
                        strResponseString = rd.ReadToEnd
                    End Using
                End Using

            Catch ex As WebException
                ' With no HTTP response (DNS or connection failure) the exception is rethrown to
                ' the outer Catch; an error status that carries a body, such as a SOAP fault, is
                ' read like a normal reply.
                If ex.Response Is Nothing Then Throw
                Using strError As New StreamReader(ex.Response.GetResponseStream)
                    strResponseString = strError.ReadToEnd
                End Using
            End Try

            ErrorParaTraza = strResponseString

            ' In Like, # matches one digit, so any prefix from ns0 to ns99 is accepted; for
            ' example <ns3:usuarioInterno> counts as success.
            Dim responseConUsuarioInterno As Boolean = strResponseString Like "*<ns#:usuarioInterno>*" Or strResponseString Like "*<ns##:usuarioInterno>*" Or strResponseString.Contains("<ns2:usuarioInterno>") Or strResponseString.Contains("<ns4:usuarioInterno>")

            ' Success is checked first, so an error code elsewhere in the text is ignored whenever
            ' the user element is present; any unrecognised reply falls through to
            ' ERROR_INDETERMINADO.
            If responseConUsuarioInterno Then
                AutenticacionOK = True
                ErrorParaMostrarAlUsuario = String.Empty
            ElseIf strResponseString.Contains("<codigoError>LDP_SER_002</codigoError>") Then
                ErrorParaMostrarAlUsuario = USUARIO_NO_EXISTE
            ElseIf strResponseString.Contains("<codigoError>LDP_SER_003</codigoError>") Then
                ErrorParaMostrarAlUsuario = USUARIO_BLOQUEADO
            ElseIf strResponseString.Contains("<codigoError>LDP_SER_004</codigoError>") Then
                ErrorParaMostrarAlUsuario = PASSWORD_INCORRECTA
            ElseIf strResponseString.Contains("<codigoError>LDP_SER_005</codigoError>") Then
                ErrorParaMostrarAlUsuario = ERROR_SERVIDOR_REMOTO
            Else
                ErrorParaMostrarAlUsuario = ERROR_INDETERMINADO
            End If

            Return AutenticacionOK
        Catch ex As Exception
            ErrorParaMostrarAlUsuario = EXCEPCION_DE_VALIDACION
            ErrorParaTraza = ex.Message
            Return False
        End Try

    End Function

End Class
