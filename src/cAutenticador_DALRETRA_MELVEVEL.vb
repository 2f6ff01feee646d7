' Authenticates a web request from a signed, '#'-separated intranet cookie by overriding
' Autenticar from cAutenticador. The cookie is either fetched from a configured URL through
' DameFuente or read from the current request, then split into positional fields. Checks switched
' on by option keys compare the session ID, the client IP and a millisecond expiry.
' parseoXMLObtenidoDeCookie then decodes the embedded XML into the public fields and picks
' ValidUser. If signature checking is on, ObtenerClavePublicaLDAP fetches a certificate from LDAP
' and verificacionCookie checks the RSA signature over the cookie text, with the outcome returned
' as a Boolean plus a coded message in Mensaje.
Imports System.IO
Imports System.Web
Imports _Utilidades
Imports _UtilWS
Imports _Comunes.Utilidades
Imports _Comunes.LCAPI

Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Public Class cAutenticador_DALRETRA_MELVEVEL
    Inherits _UtilWS.cAutenticador

    ''' <summary>
    ''' Option keys read through MiCom.GetOpcionValue. Each VERIFICAR key enables its check only
    ''' when its value is exactly "1", and an empty COOKIE_URL value makes Autenticar read the
    ''' cookie from the current request instead of fetching it.
    ''' </summary>
    Public Const DALRETRA_LDAP_CLAVE_URL As String = "DALRETRA_LDAP_CLAVE_URL"
    Public Const DALRETRA_LOGIN_ENCABEZADO_COOKIE As String = "DALRETRA_LOGIN_ENCABEZADO_COOKIE"
    Public Const DALRETRA_LOGIN_VERIFICAR_ID As String = "DALRETRA_LOGIN_VERIFICAR_ID"
    Public Const DALRETRA_LOGIN_VERIFICAR_IP As String = "DALRETRA_LOGIN_VERIFICAR_IP"
    Public Const DALRETRA_LOGIN_VERIFICAR_FIRMA As String = "DALRETRA_LOGIN_VERIFICAR_FIRMA"
    Public Const DALRETRA_LOGIN_VERIFICAR_FC As String = "DALRETRA_LOGIN_VERIFICAR_FC"
    Public Const DALRETRA_COOKIE_URL As String = "DALRETRA_COOKIE_URL"

    ''' <summary>
    ''' Filled by parseoXMLObtenidoDeCookie from the first matching tag inside each &lt;cookie&gt;
    ''' element; a tag absent from the XML leaves the earlier value in place.
    ''' </summary>
    Public definitionName As String = String.Empty
    Public userID As String = String.Empty
    Public aliasName As String = String.Empty
    Public name As String = String.Empty
    Public userCorp As String = String.Empty
    Public localEmitter As String = String.Empty
    ''' <summary>
    ''' Set to userCorp when the cookie's emitter field equals "userCorp", otherwise to userID.
    ''' </summary>
    Public ValidUser As String = String.Empty
    Public Pag As System.Web.UI.Page = Nothing

    Public Function DameFuente(ByRef urlCookie As String, ByRef encCodificacion As System.Text.Encoding) As String
        ' Requests urlCookie with a new, empty CookieContainer, so only cookies set by this one
        ' response are seen. Returns the last cookie named NewUniversalCookie in Cookie.ToString
        ' form, which includes its name. An empty string comes back when no such cookie is set and
        ' Nothing on any exception; Autenticar treats both as failure.
        Try
            Dim request As System.Net.HttpWebRequest
            Dim container As System.Net.CookieContainer
            Dim dataCookie As String
            Dim reader As System.IO.StreamReader

            ' Setup the request
            request = System.Net.WebRequest.Create(urlCookie)
            ' Create a cookie container.
            container = New System.Net.CookieContainer
            request.CookieContainer = container
            request.Accept = "*/*"
            request.UserAgent =
            "Mozilla/5.0 (Windows NT 6.1; rv:27.0) Gecko/20100101 Firefox/27.0"

            ' Make the request
            Dim response As System.Net.HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)

            ' After call request.GetResponse, the
            ' CookieContainer is filled with cookies.
            Dim Missed As System.Net.CookieCollection = container.GetCookies(New System.Uri(urlCookie))
            dataCookie = String.Empty
            For Each missedCookie As System.Net.Cookie In Missed
                Dim dato As String = missedCookie.ToString()

                If missedCookie.Name = "NewUniversalCookie" Then
                    dataCookie = missedCookie.ToString()
                End If

            Next

            Dim encStream As System.IO.Stream = response.GetResponseStream()

            ' Pipe the stream to a higher level stream reader with the required encoding format.
            reader = New System.IO.StreamReader(encStream, encCodificacion) '28591 es el ISO-8859-1

            Dim dato2 As String = reader.ReadToEnd()
            reader.Close()
            Return dataCookie
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function Autenticar(ByRef Mensaje As String) As Boolean
        ' Returns True only when every enabled check passes. Mensaje is "" on success and on an
        ' empty LDAP result; otherwise it ends in a code: 20 session, 30 IP, 40 expiry, 50 XML
        ' result, 70 any exception.
        Try
            Mensaje = ""
            Dim dataCookie As String = Nothing
            Dim urlCookie As String = MiCom.GetOpcionValue(DALRETRA_COOKIE_URL)
            If urlCookie.Length = 0 Then
                dataCookie = cUtilCookies.Leer("NewUniversalCookie")
            Else
                dataCookie = Me.DameFuente(urlCookie, System.Text.Encoding.GetEncoding(28591))
            End If

            ' A VB String compared with = Nothing is also equal when it is empty, so both a
            ' missing and an empty cookie return False with no message.
            If dataCookie = Nothing Then
                Return False
            End If

            Dim textoLoginEncabezadoCookie As String = MiCom.GetOpcionValue(DALRETRA_LOGIN_ENCABEZADO_COOKIE)
            ' Replace removes every occurrence of the configured text, not only a leading one.
            If textoLoginEncabezadoCookie.Length > 0 Then
                dataCookie = dataCookie.Replace(textoLoginEncabezadoCookie, "")
            End If

            ' Needs an active session; if Session is unavailable this line throws and the outer
            ' Catch returns the (70) message.
            Dim th As String = System.Web.HttpContext.Current.Session.SessionID

            Dim ClavePublicaURL As String = MiCom.GetOpcionValue(DALRETRA_LDAP_CLAVE_URL)
            Dim verificarId As String = MiCom.GetOpcionValue(DALRETRA_LOGIN_VERIFICAR_ID)
            Dim verificarIP As String = MiCom.GetOpcionValue(DALRETRA_LOGIN_VERIFICAR_IP)
            Dim verificarFC As String = MiCom.GetOpcionValue(DALRETRA_LOGIN_VERIFICAR_FC)
            Dim verificarFirma As String = MiCom.GetOpcionValue(DALRETRA_LOGIN_VERIFICAR_FIRMA)

            Dim c As Integer = 0
            Dim cabeceraIdSession As String = ""
            Dim ipUsuarioCookie As String = ""
            Dim fechaCaducidad As String = ""
            Dim cabeceraCookie As String = ""
            Dim firmaCookieBase64 As String = ""
            Dim cuerpoBase64 As String = ""
            Dim cuerpoCookie As String = ""
            Dim emisorCookie As String = ""
            Dim ipUsuario As String = ""
            ' These locals shadow the public userID and userCorp fields. The LDAP lookup below
            ' uses the cookie's raw fields 9 and 11, while the public fields get their values from
            ' the XML.
            Dim userID As String = ""
            Dim emisorLocal As String = ""
            Dim userCorp As String = ""
            Dim cuerpoBinario() As Byte = {}

            ' Fields are positional: 0 session ID, 1 client IP, 2 expiry, 6 Base64 XML body, 7
            ' emitter, 9 user ID, 11 corp, 12 Base64 signature. Fields past index 12 are ignored,
            ' and missing ones keep "" or an empty array.
            For Each astr As String In dataCookie.Split("#")
                Select Case c
                    Case 0
                        cabeceraIdSession = astr
                    Case 1
                        ipUsuarioCookie = astr
                    Case 2
                        fechaCaducidad = astr
                    Case 3
                        cabeceraCookie = astr
                    Case 4
                        firmaCookieBase64 = astr
                    Case 5
                        cuerpoBase64 = astr
                    Case 6
                        ' A bad Base64 body only sets Mensaje and leaves cuerpoCookie empty. If
                        ' the expiry step passes, LoadXml then throws on that empty text, and the
                        ' (70) message replaces this one.
                        Try
                            Dim cambiosB64 As Byte()
                            cambiosB64 = Convert.FromBase64String(astr)
                            cuerpoCookie = System.Text.Encoding.ASCII.GetString(cambiosB64)
                        Catch ex As Exception
                            Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation Error (60) = " + ex.Message
                        End Try
                    Case 7
                        emisorCookie = astr
                    Case 8
                        ipUsuario = astr
                    Case 9
                        userID = astr
                    Case 10
                        emisorLocal = astr
                    Case 11
                        userCorp = astr
                    Case 12
                        ' Not guarded, so invalid Base64 here goes straight to the outer Catch and
                        ' the (70) message.
                        cuerpoBinario = Convert.FromBase64String(astr)
                End Select
                c = c + 1
            Next

            If verificarId = "1" Then
                If cabeceraIdSession <> th Then
                    Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation error - (20)"
                    Return False
                End If
            End If

            If verificarIP = "1" Then
                ' REMOTE_ADDR is compared to field 1 as plain text, so any difference in
                ' formatting fails with (30).
                Dim IPActual As String = System.Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
                If ipUsuarioCookie <> IPActual Then
                    Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation error - (30)"
                    Return False
                End If
            End If

            'Fecha de caducidad

            Dim verificacionFCFlag As Boolean = False
            ' The expiry field is read as milliseconds since 1970. For example, "1000" means one
            ' second past that epoch, so any current time fails with (40). An empty or non-numeric
            ' field makes CType throw, giving (70). When the check is off, the flag is simply
            ' True.
            If verificarFC = "1" Then
                Dim fAct As DateTime = DateTime.Now
                Dim f1970 As DateTime = New DateTime(1970, 1, 1)
                'Hay que cogerlo con milisegundos
                Dim fAct_sec As Long = (fAct - f1970).TotalMilliseconds
                If fAct_sec < CType(fechaCaducidad, Long) Then
                    verificacionFCFlag = True
                Else
                    verificacionFCFlag = False
                End If
            Else
                verificacionFCFlag = True
            End If

            'Parseo XML obtenido

            If verificacionFCFlag = True Then
                ' Only this step fills the public fields and ValidUser, and it runs only after the
                ' session, IP and expiry checks.
                Dim parseoXMLCorrecto As Boolean = parseoXMLObtenidoDeCookie(cuerpoCookie, emisorCookie, Mensaje)
                If parseoXMLCorrecto = True Then
                    If verificarFirma = "1" Then
                        Dim certificadoLDAP() As Byte = Nothing

                        ' The search string joins fields 9 and 11; user ID "u1" and corp "c1" give
                        ' "Uid=u1_c1".
                        certificadoLDAP = ObtenerClavePublicaLDAP("Uid=" + userID + "_" + userCorp, ClavePublicaURL)

                        ' An empty array returns False with an empty Mensaje. A Nothing result
                        ' makes .Length throw, which ends in the (70) message.
                        If certificadoLDAP.Length <> 0 Then
                            ' The signed text is everything up to and including the last '#', e.g.
                            ' "a#b#XYZ" gives "a#b#". The signature bytes come from field 12, so
                            ' the two line up only when the cookie has exactly 13 fields.
                            Dim indice As Integer = dataCookie.LastIndexOf("#")
                            Dim cookieSinFirma As String = ""
                            cookieSinFirma = dataCookie.Substring(0, indice + 1)

                            Return Me.verificacionCookie(cookieSinFirma, cuerpoBinario, certificadoLDAP, userCorp)

                        Else
                            Mensaje = ""
                            Return False
                        End If
                    Else
                        Mensaje = ""
                        Return True
                    End If
                Else
                    Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation error - (50)"
                    Return False
                End If

            Else
                Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation error - (40)"
                Return False
            End If
        Catch ex As Exception
            Mensaje = "No se ha podido completar la validación de la cookie generada por la intranet. Por favor, vuelva a acceder a la intranet y tras ello intente de nuevo el acceso a GESTU.\n\nNot able to complete the cookie validation generated by the intranet. Please re-enter to the intranet and after that try again to access GESTU,\n\nError validando la cookie / Cookie validation error - (70) Exception"
            Return False
        End Try
        Return False
    End Function

    Private Function parseoXMLObtenidoDeCookie(XML_string As String, emisorCookie As String, ByRef Mensaje As String) As Boolean
        ' Both branches return True. Empty or malformed XML makes LoadXml throw to the caller
        ' instead of returning False.
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, DTDs or external entities named in the cookie XML are not fetched.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(XML_string)
        Dim list As XmlNodeList = xmlDoc.GetElementsByTagName("cookie")

        Dim c As Integer = 0

        ' GetElementsByTagName searches all descendants, not only direct children. With several
        ' <cookie> elements, later ones overwrite earlier values for each tag they contain.
        For Each miSpanELemento As XmlElement In list
            Dim hijo1List As XmlNodeList = miSpanELemento.GetElementsByTagName("definitionName")
            If hijo1List.Count <> 0 Then
                definitionName = hijo1List(0).InnerText
            End If
            Dim hijo2List As XmlNodeList = miSpanELemento.GetElementsByTagName("userID")
            If hijo2List.Count <> 0 Then
                userID = hijo2List(0).InnerText
            End If
            Dim hijo3List As XmlNodeList = miSpanELemento.GetElementsByTagName("alias")
            If hijo3List.Count <> 0 Then
                aliasName = hijo3List(0).InnerText
            End If
            Dim hijo4List As XmlNodeList = miSpanELemento.GetElementsByTagName("name")
            If hijo4List.Count <> 0 Then
                name = hijo4List(0).InnerText
            End If
            Dim hijo5List As XmlNodeList = miSpanELemento.GetElementsByTagName("userCorp")
            If hijo5List.Count <> 0 Then
                userCorp = hijo5List(0).InnerText
            End If
            Dim hijo6List As XmlNodeList = miSpanELemento.GetElementsByTagName("localEmitter")
            If hijo6List.Count <> 0 Then
                localEmitter = hijo6List(0).InnerText
            End If
        Next

        ' This comparison is case-sensitive; any other emitter value, including "", selects
        ' userID.
        If emisorCookie = "userCorp" Then
            ValidUser = userCorp
            Return True
        Else
            ValidUser = userID
            Return True
        End If

    End Function

    Private Function ObtenerClavePublicaLDAP(cadenaBuscarLDAP As String, urlLDAP As String) As Byte()
        ' Binds anonymously to urlLDAP and asks for the "publicKey;binary" attribute of the entry
        ' matching cadenaBuscarLDAP. It returns the bytes when they are non-empty, and Nothing
        ' when they are empty or on any exception.
        Dim certificadoLDAP() As Byte = Nothing
        Dim nombreAtributoCertificado As String = "publicKey;binary"
        Try
            Dim cLDAPObj = New _UtilLDAP.cLDAPHandler()
            cLDAPObj.ADPath = urlLDAP
            cLDAPObj.ADUsersPath = ""
            cLDAPObj.Domain = ""
            cLDAPObj.TipoAuth = "Anonymous"
            Dim usuarios = ""
            Dim grupos = ""
            Dim iso As String = ""
            Dim clavePublicaBuscada() As Byte = cLDAPObj.BuscarClavePublicaEnLDap(cadenaBuscarLDAP, nombreAtributoCertificado, "", grupos, usuarios)
            ' The Integer Length converts to Boolean here, so any non-zero length counts as True.
            If clavePublicaBuscada.Length Then
                certificadoLDAP = clavePublicaBuscada
                Return certificadoLDAP
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    'https://www.codeproject.com/Articles/8339/Verification-of-RSA-Signed-Binary-Data-Files
    'https://www.codeproject.com/Articles/6115/Verify-RSA-Signature-of-Data-Using-X-Certificate
    'https://www.codeproject.com/Articles/6124/Digital-Certificates-Sign-Verify-From-LDAP
    Private Function verificacionCookie(cookiehastalafirma As String, firma() As Byte, certificadoLDAP() As Byte, tipoFirma As String) As Boolean
        ' Parses certificadoLDAP as an X.509 certificate, hashes the UTF-16 bytes of the signed
        ' text with SHA-1, and checks firma against that hash with the certificate's RSA key. The
        ' algorithm name given to MapNameToOID comes from tipoFirma. Any exception returns False.
        Try
            Dim mump1 As System.Security.Cryptography.Oid = New System.Security.Cryptography.Oid("1.2.840.113549.1.1.1")
            Dim mumaned1 As System.Security.Cryptography.AsnEncodedData = New System.Security.Cryptography.AsnEncodedData(certificadoLDAP)

            Dim mumaned2 As System.Security.Cryptography.AsnEncodedData = New System.Security.Cryptography.AsnEncodedData(New Byte() {})

            Dim mumPO As PublicKey = New PublicKey(mump1, mumaned2, mumaned1)

            'Parseo

            Dim certificadoPublico As System.Security.Cryptography.X509Certificates.X509Certificate2
            certificadoPublico = New X509Certificate2(certificadoLDAP)

            ' This cast throws when the certificate key is not RSA, which the Catch turns into
            ' False.
            Dim lRSA As RSACryptoServiceProvider = certificadoPublico.PublicKey.Key
            Dim lSHA1 As SHA1Managed = New SHA1Managed
            Dim lUnicodeE As UnicodeEncoding = New UnicodeEncoding
            ' UnicodeEncoding produces UTF-16 little-endian bytes, so the signature verifies only
            ' if the signer hashed that same byte form of the text.
            Dim lBytes() As Byte = lUnicodeE.GetBytes(cookiehastalafirma)

            Dim lfirma() As Byte = firma
            Dim lhash() As Byte = lSHA1.ComputeHash(lBytes)
            Return lRSA.VerifyHash(lhash, System.Security.Cryptography.CryptoConfig.MapNameToOID(tipoFirma), lfirma)
        Catch ex As Exception

            Return False
        End Try
        Return False
    End Function

End Class
