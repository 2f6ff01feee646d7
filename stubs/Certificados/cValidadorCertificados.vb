' Stand-in for the certificate validation service that cAutenticadorCertValroria calls (option
' VISION_URLVALIDARCERTIFICADO): served by the application itself at the path registered in
' web.config (stubs/ValidarCertificado.ashx). It takes the POST "<request><certificate>PEM
' </certificate></request>" (Basic credentials optional, checked against the appSettings keys
' VISION_USUARIOSERVICIO / VISION_PASSWORDSERVICIO when those are set) and answers
' "<response><success>…</success></response>" for a certificate in force issued by the test CA of
' this folder (ca.pem, inside Stubs.dll), or "<response><error>…</error></response>".
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports System.Xml

Namespace Stubs.Certificados

    Public Class cValidadorCertificados
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The test CA that issues the certificates of the people (agarcia.pem); intruso.pem is not
        ''' issued by it.
        ''' </summary>
        Public Shared Function CA() As X509Certificate2
            Using s As IO.Stream = GetType(cValidadorCertificados).Assembly.GetManifestResourceStream("Stubs.Certificados.ca.pem")
                Using r As New IO.StreamReader(s)
                    Return New X509Certificate2(DerDePem(r.ReadToEnd()))
                End Using
            End Using
        End Function

        Public Shared Function DerDePem(ByVal aPem As String) As Byte()
            Dim b As New StringBuilder()
            For Each l As String In aPem.Replace(vbCr, "").Split(ChrW(10))
                If l.Trim() <> String.Empty AndAlso Not l.StartsWith("-----") Then b.Append(l.Trim())
            Next
            Return Convert.FromBase64String(b.ToString())
        End Function

        ''' <summary>
        ''' Empty when the certificate was signed by the test CA and is in force; otherwise why not.
        ''' </summary>
        Public Shared Function Comprobar(ByVal aCertificado As X509Certificate2) As String
            Dim Raiz As X509Certificate2 = CA()
            If Not String.Equals(aCertificado.Issuer, Raiz.Subject, StringComparison.Ordinal) Then Return "issuer is not the CA"
            If aCertificado.NotBefore > Date.Now OrElse aCertificado.NotAfter < Date.Now Then Return "certificate not in force"
            Dim Cadena As New X509Chain()
            Cadena.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            Cadena.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
            Cadena.ChainPolicy.ExtraStore.Add(Raiz)
            If Not Cadena.Build(aCertificado) Then Return "chain does not build"
            Dim Ultimo As X509Certificate2 = Cadena.ChainElements(Cadena.ChainElements.Count - 1).Certificate
            If Ultimo.Thumbprint <> Raiz.Thumbprint Then Return "not issued by the CA"
            Return String.Empty
        End Function

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.ContentType = "text/xml"
            Dim Usuario As String = System.Configuration.ConfigurationManager.AppSettings("VISION_USUARIOSERVICIO")
            Dim Clave As String = System.Configuration.ConfigurationManager.AppSettings("VISION_PASSWORDSERVICIO")
            If Not String.IsNullOrEmpty(Usuario) Then
                Dim Esperado As String = "Basic " & Convert.ToBase64String(Encoding.Default.GetBytes(Usuario & ":" & Clave))
                If context.Request.Headers("Authorization") <> Esperado Then
                    context.Response.StatusCode = 401
                    Return
                End If
            End If
            Dim Motivo As String
            Try
                Dim Doc As New XmlDocument()
                Doc.XmlResolver = Nothing
                Doc.Load(context.Request.InputStream)
                Dim Nodo As XmlNode = Doc.SelectSingleNode("/request/certificate")
                If Nodo Is Nothing Then
                    Motivo = "no certificate in the request"
                Else
                    Motivo = Comprobar(New X509Certificate2(DerDePem(Nodo.InnerText)))
                End If
            Catch ex As Exception
                Motivo = ex.Message
            End Try
            If Motivo = String.Empty Then
                context.Response.Write("<response><success>certificate valid</success></response>")
            Else
                context.Response.Write("<response><error>" & System.Security.SecurityElement.Escape(Motivo) & "</error></response>")
            End If
        End Sub

    End Class

End Namespace
