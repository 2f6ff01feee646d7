' Checks a client certificate in several stages. First the base class check runs, then a remote
' validation service is called. The service URL and optional Basic credentials come from
' configuration options read through MiCom. The certificate is converted to PEM by Binary2Pem,
' wrapped in a small XML document and POSTed. The reply text is searched for a success or error
' tag. Every outcome returns a Boolean and puts the text for the user in the ByRef Mensaje.
Imports _Apunte
Imports _Comunes
Imports System.Web
Imports System.Web.UI

Imports System.Xml

Imports System.Net
Imports System.IO
Imports System.Web.UI.WebControls

Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Public Class cAutenticadorCertValroria
    Inherits cAutenticadorCert


#Region "Constantes"

    Protected Const ERRFormatoCert As String = "¬Error. Los datos del certificado no tienen el formato esperado"
    Protected Const ERRCertRevocado As String = "¬El certificado está revocado"
    Protected Const ERRExcepCertRevocado As String = "¬Excepción comprobando la validez del certificado"
    Protected Const ERRExcepCertFaltaURLValidacion As String = "¬Falta la Url de validación del ceritificado"
    Protected Const ERRExcepCertFaltaUsuarioOPassword As String = "¬Falta usuario o password"
    Protected Const ERRExcepCertRevocadoURL As String = "¬Error invocando al validador del certificado"
    Protected Const ERRErrCertRevocadoRespuesta As String = "¬Error comprobando la validez del certificado. El Certificado no es válido"


    ''' <summary>
    ''' These are instance fields, not constants, holding the option names passed to
    ''' MiCom.GetOpcionValue for the URL, user and password.
    ''' </summary>
    Protected OPCION_DEFCERSENAIN_VALID As String = "VISION_URLVALIDARCERTIFICADO"
    Protected OPCION_DEFCERSENAIN_USUARIO As String = "VISION_USUARIOSERVICIO"
    Protected OPCION_DEFCERSENAIN_PASSWORD As String = "VISION_PASSWORDSERVICIO"

#End Region

#Region "Constructor"

    Public Sub New(ByVal aCom As cComunArea, ByVal aPag As Page)

        MyBase.New(aCom, aPag)

        Me.pTipo = "ASPX_DEFCERTSENAIN"

    End Sub

#End Region

#Region "Métodos públicos y privados"

    ''' <summary>
    ''' Validación del certificado del servidor: sólo se acepta si no hay errores de política SSL
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AcceptAllCertifications(ByVal sender As Object, _
                               ByVal certification As  _
                                  System.Security.Cryptography. _
                                      X509Certificates.X509Certificate, _
                               ByVal chain As  _
                                  System.Security.Cryptography. _
                                      X509Certificates.X509Chain, _
                               ByVal sslPolicyErrors As  _
                                  System.Net.Security.SslPolicyErrors  _
                              ) As Boolean
        ' Accepts the server certificate only when SslPolicyErrors is None, so a name mismatch, a
        ' chain error or a missing certificate rejects the HTTPS connection.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Comprueba que el certificado siga siendo válido
    ''' </summary>
    ''' <param name="Cert"></param>
    ''' <param name="Mensaje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function ComprobarSiElCertificadoEsValido(ByVal Cert As System.Web.HttpClientCertificate, ByRef Mensaje As String) As Boolean
        '--
        Try
            ' The base check runs first; if it fails, its Mensaje is returned unchanged and no
            ' remote call is made.
            If Not MyBase.ComprobarSiElCertificadoEsValido(Cert, Mensaje) Then Return False

            Dim iRespuesta As String

            Dim iRequest As HttpWebRequest
            Dim iResponse As HttpWebResponse

            Dim MyURL As String = MiCom.GetOpcionValue(OPCION_DEFCERSENAIN_VALID)
            '--Si no hay información no se comprueba si el certificado está revocado
            If cUtilCadena.IsNull(MyURL) Then
                ' An empty URL option rejects the certificate. Only the literal text "omitir", in
                ' any case and with surrounding spaces trimmed, skips the remote check.
                Mensaje = cAutenticadorCertValroria.ERRExcepCertFaltaURLValidacion
                Return False
            End If

            '-Si se pone la palabra OMITIR no se ejecuta el componente que comprueba si el certificado está revocado
            If MyURL.ToLower.Trim = "omitir" Then Return True

            '
            '-Lo vuelco a log para comprobar que no hay error de URL
            MiCom.Log("ComprobarSiElCertificadoEstaRevocado.URL:" & MyURL, "TRAZA", "", "")

            '--Objeto de salida (configurar)
            iRequest = WebRequest.Create(MyURL)
            '--Si se controla el error es probable que haya un proxy mal configurado, en cuyo caso la aplicación correría el riesgo de no funcionar
            If iRequest Is Nothing Then
                ' Fails before anything is sent when no request object could be created for the
                ' URL.
                Mensaje = cAutenticadorCertValroria.ERRExcepCertRevocadoURL
                Call MiCom.Log("ComprobarSiElCertificadoEstaRevocado:" & MensajeError & " URL:" & MyURL, "ERROR", "", "")
                Return False
            End If

            '--VALRORIA especifica un formato concreto, rodeado de etiquetas XML
            Dim iCertificadoPemFormatoSoap As String = Binary2Pem(Cert.Certificate)
            ' Base64 text and the PEM header lines contain no XML-special characters, so the PEM
            ' is inserted without escaping.
            Dim iCertXML As String = "<request><certificate>" & iCertificadoPemFormatoSoap & "</certificate></request>"
            '--
            MiCom.Log("ComprobarSiElCertificadoEstaRevocado.certificado:" & iCertXML, "TRAZA", "", "")
            '--
            Dim iData() As Byte = System.Text.Encoding.Default.GetBytes(iCertXML)

            ' The timeout is 120000 ms (two minutes). ContentLength must equal the byte count
            ' written to the request stream below, so it is taken from iData, which is encoded
            ' with the system default code page.
            iRequest.Timeout = 120000
            iRequest.KeepAlive = False
            iRequest.Method = "POST"
            iRequest.ContentType = "text/xml"
            iRequest.MediaType = "text/xml"
            iRequest.ContentLength = iData.Length

            ' There are three cases. With both user and password set, a Basic Authorization header
            ' is added. With neither set, the request goes out without credentials. With only one
            ' set, the check fails before any request is made.
            Dim strCredential As String = MiCom.GetOpcionValue(OPCION_DEFCERSENAIN_USUARIO).Trim
            Dim strPass As String = MiCom.GetOpcionValue(OPCION_DEFCERSENAIN_PASSWORD).Trim

            Dim base64String As String

            '-Si se pide el usuario el password también es obligatorio y viceversa
            If Not cUtilCadena.IsNull(strCredential) And Not cUtilCadena.IsNull(strPass) Then
                '--
                Dim iCredencialMonada As String = strCredential & ":" & strPass
                '--
                MiCom.Log("ComprobarSiElCertificadoEstaRevocado.Credencial:" & strCredential, "TRAZA", "", "")
                '--
                base64String = Convert.ToBase64String(Encoding.Default.GetBytes(iCredencialMonada))

                ' The header is "Basic " plus base64 of "user:password". For example, user "a" and
                ' password "b" give "a:b", which becomes "Basic YTpi".
                iRequest.Headers("Authorization") = "Basic " & base64String
            ElseIf (cUtilCadena.IsNull(strCredential) And Not cUtilCadena.IsNull(strPass)) Or (Not cUtilCadena.IsNull(strCredential) And cUtilCadena.IsNull(strPass)) Then
                '-Si le falta usuario o password
                Mensaje = cAutenticadorCertValroria.ERRExcepCertFaltaUsuarioOPassword
                '--
                MiCom.Log("ComprobarSiElCertificadoEstaRevocado:" & MensajeError & " USUARIO=" & strCredential & " PASS=" & IIf(cUtilCadena.IsNull(strPass), "", "*****"), "ERROR")
                ' Rejects the certificate when exactly one of the two credentials is configured.
                Return False
            End If
            '--



            Dim itraceStream As System.IO.Stream = iRequest.GetRequestStream()
            ' Finally disposes the request stream even if Write throws. The body must be complete
            ' and the stream closed before GetResponse is called.
            Try
                itraceStream.Write(iData, 0, iData.Length)
            Finally
                If itraceStream IsNot Nothing Then
                    itraceStream.Dispose()
                End If
            End Try

            ' ServicePointManager is process-wide, so this callback applies to every later HTTPS
            ' request in the application domain, not only to this one.
            ServicePointManager.ServerCertificateValidationCallback = _
                    AddressOf AcceptAllCertifications
            ' GetResponse throws WebException for non-success HTTP statuses and for timeouts; the
            ' outer Catch turns that into a False result.
            iResponse = iRequest.GetResponse()


            ' The body is read as plain text, with no XML parsing.
            iRespuesta = New StreamReader(iResponse.GetResponseStream).ReadToEnd()
            iResponse.Close()

            ' This is a plain substring test. Success is checked first, so a reply containing both
            ' tags is treated as valid.
            If iRespuesta.Contains("<success>") Then
                Mensaje = System.String.Empty
                Call MiCom.Log("ComprobarSiElCertificadoEstaRevocado:SUCCESS XML:" & iRespuesta, "TRAZA", "", "")
                Return True

            ElseIf iRespuesta.Contains("<error>") Then
                Mensaje = cAutenticadorCertValroria.ERRErrCertRevocadoRespuesta
                '--
                Call MiCom.Log("ComprobarSiElCertificadoEstaRevocado:¬Excepción comprobando la validez del certificado XML:" & iRespuesta, "ERROR", "", "")
                Return False

            Else
                ' Any reply with neither tag is also a rejection, with the same message as an
                ' explicit error.
                Mensaje = cAutenticadorCertValroria.ERRErrCertRevocadoRespuesta
                '--
                Call MiCom.Log("ComprobarSiElCertificadoEstaRevocado:¬Error comprobando la validez del certificado. El Certificado no es válido XML:" & iRespuesta, "ERROR", "", "")
                Return False
            End If


        Catch ex As Exception

            ' Any exception in the method, including one from the base check or the network,
            ' yields the translated message followed by the exception text.
            Mensaje = MiCom.GetWord(cAutenticadorCertValroria.ERRExcepCertRevocado, Nothing) & vbCrLf & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds PEM text: the DER bytes are base64-encoded and split into 64-character lines between
    ''' the BEGIN and END CERTIFICATE markers.
    ''' </summary>
    Public Function Binary2Pem(ByVal CertBin() As Byte) As String
        Dim iCert As String = Convert.ToBase64String(CertBin)
        '---
        Dim iCuantasLineas As Integer = Math.Truncate(iCert.Length / 64)
        '--
        Dim iRe As New StringBuilder

        '---
        iRe.AppendLine("-----BEGIN CERTIFICATE-----")
        '---
        For iI As Integer = 0 To iCuantasLineas
            ' The last pass takes the remainder. For 100 base64 characters, iCuantasLineas is 1,
            ' giving lines of 64 and 36. For 128 characters it is 2, and the third pass takes
            ' Substring(128, 0), which appends an empty line before the footer.
            If iI = iCuantasLineas Then
                iRe.AppendLine(iCert.Substring(iI * 64, iCert.Length - (iI * 64)))
            Else
                iRe.AppendLine(iCert.Substring(iI * 64, 64))
            End If
        Next
        '---
        iRe.AppendLine("-----END CERTIFICATE-----")
        '---
        Return iRe.ToString()

    End Function

#End Region
End Class
