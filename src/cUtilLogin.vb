' Login support. A reflection-based authenticator hands credential checking to an external
' assembly named in configuration, and static helpers build request-context strings for login
' traces and look up a user by alias. Autenticar_ reads the ASPX_DEFCUSTOM configuration value as
' pipe-separated DLL, class, method and option name, and fills in defaults for missing parts. It
' wraps user, password, a per-call GUID key and parameter text in XML, encrypts it, and invokes
' the method statically with that one string. The reply is either plain text starting with "1|" or
' text encrypted with the GUID key. Both go to EvaluarRespuestaDesencriptada, which sets
' pCodigoError and Traza on failure.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports _Apunte
Imports _Comunes
Imports _UtilWS


Public Class cAutenticadorReflection
    Inherits cAutenticador

    ''' <summary>
    ''' A directory prefix joined directly to the DLL name, so it must end with its own path
    ''' separator. It must be set before Autenticar_ is called.
    ''' </summary>
    Public RutaDll As String = String.Empty
    ''' <summary>
    ''' Reset at the start of each call. It then holds either the exception message or the third
    ''' field of a failure reply.
    ''' </summary>
    Public Traza As String = String.Empty

    ''' <summary>
    ''' Source of the encryption key for the outgoing XML. Only a 215-character slice starting at
    ''' offset 12 is used, so the constant needs at least 227 characters or Substring throws.
    ''' </summary>
    Private Const StrAux As String = "ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_ENCRYPTION_KEY_PLACEHOLDER_"

    Sub New(ByVal aReq As System.Web.HttpRequest)
        MyBase.New(Nothing)
        ' Fixes the authenticator type tag. The request argument is not passed to the base, which
        ' receives Nothing.
        pTipo = "ASPX_DEFCUSTOM"
    End Sub

    Public Overrides Function Autenticar_(ByVal aUsuario As String, ByVal aPassword As String, ByVal acom As cComunArea, ByVal aReqVariables As System.Collections.Specialized.NameValueCollection, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
        Try
            Traza = String.Empty
            Dim Dll As String = String.Empty
            Dim NameProvider As String = String.Empty
            Dim Metodo As String = String.Empty

            Dim vConfig() As String
            Dim TextoParametros As String = ""


            Dim Declar As String
            ' The option name defaults to ASPX_DEFCUSTOM itself unless the configuration supplies
            ' a fourth field.
            Declar = "ASPX_DEFCUSTOM"
            Dim arOpc() As String = Nothing

            'Dentro del callback el XML de entrada estará codificado de forma que sólo el 
            'Servidor Web pueda leerlo.
            Dim TokenKEY As String
            ' A fresh GUID per call travels inside the encrypted XML and is the key used to
            ' decrypt the reply, so a reply can be read only with the key of the call that
            ' produced it.
            Dim xGuid As Guid = Guid.NewGuid
            TokenKEY = xGuid.ToString

            'Llamar a la DLL que implementa la NETWORK API y que me validará si es correcto el usuario
            Dim vDll As String = acom.Get_ConfigValue2("ASPX_DEFCUSTOM")
            ' "x.dll|Prov|Check|OPT" gives Dll x.dll, class Prov, method Check and option OPT.
            ' "x.dll" alone leaves the other three to the defaults below. A missing configuration
            ' value makes Split throw, which the Catch handles.
            vConfig = vDll.Split("|")
            'Nombre del Fichero DLL
            If vConfig.Length > 0 Then Dll = vConfig(0)
            'Nombre de la Clase que implementa la propiedad con el servicio de Login
            'En los checks de la VBUSUARIO, hay uno recien creado: "Autentificación externa como su Clave CA"
            ', que es el que tengo que usar para que el usuario siga la vía normal.
            If vConfig.Length > 1 Then NameProvider = vConfig(1)
            'El Método que se invoca para que se valide el Login
            If vConfig.Length > 2 Then Metodo = vConfig(2)
            If (vConfig.Length > 3) Then
                'Son los parametros que se le pasan al método
                Declar = vConfig(3)
            End If

            ' The defaults are auth.dll, class cAuth and method ValidarUsuario.
            If cUtilCadena.IsNull(Dll) Then Dll = "auth.dll"
            If cUtilCadena.IsNull(NameProvider) Then NameProvider = "cAuth"
            If cUtilCadena.IsNull(Metodo) Then Metodo = "ValidarUsuario"

            TextoParametros = String.Empty
            ' The parameter text sent to the method is the value of the option named by Declar.
            ' When Declar is empty, no parameters are sent.
            If Not cUtilCadena.IsNull(Declar) Then TextoParametros = acom.GetOpcionValue(Declar)

            ' vDll is reused here as a readable "[path+dll]Class.Method(params)" descriptor, which
            ' only goes to the trace log. The password is not part of it.
            vDll = "[" + Me.RutaDll + Dll + "]" + NameProvider + "." + Metodo + "(" + TextoParametros + ")"

            acom.Log("ValidarASPX_DEFCUSTOM:" + vDll, "TRAZA", "", aUsuario)

            Dim mXMLin As New System.Xml.XmlDocument
            Dim mRootin As System.Xml.XmlElement = mXMLin.CreateElement("auth")
            mXMLin.AppendChild(mRootin)

            mRootin.SetAttribute("us", aUsuario)
            mRootin.SetAttribute("ps", aPassword)
            mRootin.SetAttribute("key", TokenKEY)
            mRootin.SetAttribute("params", TextoParametros)

            'Encriptar
            Dim KEY As String
            KEY = StrAux.Substring(12, 215)

            Dim Entrada As String
            ' The whole XML, password included, is encrypted before it leaves this method.
            Entrada = cUtilCrypto.FastEncrypt(mXMLin.OuterXml, KEY)


            Dim mDll As System.Reflection.Assembly
            Dim myOb As System.Type
            Dim myMeth As System.Reflection.MethodInfo
            'CARGAR LA  DLL
            mDll = System.Reflection.Assembly.LoadFile(Me.RutaDll + Dll)
            'Tipo del Objeto
            myOb = mDll.GetType(NameProvider)
            'Localizar la funcion de Validación del usuario
            myMeth = myOb.GetMethod(Metodo)
            'Invocar el método que validará el usuario
            Dim vParams(0) As Object
            vParams(0) = Entrada
            ' A Nothing target means the method must be Shared and take a single string. Its
            ' result is converted to String.
            Dim RespuestaEncriptada As String = myMeth.Invoke(Nothing, vParams)

            'Si la respuesta empieza por 1 se que no está encriptada porque si se validó, devuelve un XML
            If (RespuestaEncriptada.StartsWith("1|")) Then
                Return EvaluarRespuestaDesencriptada(RespuestaEncriptada, acom, Datos_ParaLog, TipoAutenticacion_ParaLog)
            Else
                ' Any reply not starting with "1|" is decrypted with this call's GUID key before
                ' it is evaluated.
                Dim RespuestaDesencriptada As String = cUtilCrypto.FastDecrypt(RespuestaEncriptada, TokenKEY)
                Return EvaluarRespuestaDesencriptada(RespuestaDesencriptada, acom, Datos_ParaLog, TipoAutenticacion_ParaLog)
            End If
        Catch ex As Exception
            ' Configuration, loading, invocation and decryption errors all end here and return
            ' False. The exception message is kept in Traza.
            Me.pCodigoError = "INTERNAL EXCEPTION"
            Traza = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits the reply on "|" and reads the first field with Str2Bool. On success it returns at
    ''' once and leaves pCodigoError as it was. "0|BADPWD|detail" sets pCodigoError to BADPWD and
    ''' Traza to detail. "0" alone sets the code to "ERROR".
    ''' </summary>
    Protected Function EvaluarRespuestaDesencriptada(ByVal Respuesta As String, ByRef acom As cComunArea, Optional ByVal ServerInfoParaLog As String = "", Optional ByVal TipoAccesoParaLog As String = "PLANWEB") As Boolean
        Dim Partes() As String = Respuesta.Split("|")
        Dim Result As Boolean = cUtilCadena.Str2Bool(Partes(0))

        If Result Then
            Return Result
        Else
            Me.pCodigoError = "ERROR"
            If Partes.Length > 1 Then Me.pCodigoError = Partes(1)
            If Partes.Length > 2 Then Me.Traza = Partes(2)
            Return False
        End If
    End Function

End Class

Public Class cUtilLogin
    ''' <summary>
    ''' Chooses the field layout that GeneraTrazaLogin___ builds.
    ''' </summary>
    Enum eFormatoTraza
        FormatoGeneral
        FormatoDormelix
    End Enum
    ''' <summary>
    ''' Strips the query string, then the page name, from the full request URL, case-insensitively
    ''' and at every occurrence. A URL ending in /app/Login.aspx?a=1 loses "a=1" and then
    ''' "Login.aspx?", which leaves it ending in /app/.
    ''' </summary>
    Public Shared Function UrlBase(ByVal Request As System.Web.HttpRequest, ByVal PagName As String) As String
        Dim Url As String = ""

        If cUtilCadena.IsNull(Request.ServerVariables.Item("QUERY_STRING")) Then
            Url = Request.Url.ToString
        Else
            Url = Replace(Request.Url.ToString, Request.ServerVariables.Item("QUERY_STRING").Trim, "", 1, -1, CompareMethod.Text)
        End If
        Url = Replace(Url, PagName + "?", "", 1, -1, CompareMethod.Text)
        Url = Replace(Url, PagName, "", 1, -1, CompareMethod.Text)

        Return Url
    End Function

    Public Shared Function Info2Session2String(ByVal request As System.Web.HttpRequest) As String
        Dim Txt As String = ""
        ' One CRLF-terminated "NAME:value" line per server variable, with unescaped values.
        Txt &= "REMOTE_HOST:" & request.ServerVariables.Item("REMOTE_HOST") & " " & vbCrLf
        Txt &= "REMOTE_ADDR:" & request.ServerVariables.Item("REMOTE_ADDR") & " " & vbCrLf
        Txt &= "HTTP_USER_AGENT:" & request.ServerVariables.Item("HTTP_USER_AGENT") & " " & vbCrLf
        Txt &= "REMOTE_USER:" & request.ServerVariables.Item("REMOTE_USER") & " " & vbCrLf
        Return Txt
    End Function

    ''' <summary>
    ''' Pipe-separated fields with the raw server values, for the Dormelix trace format.
    ''' </summary>
    Public Shared Function Info2Session2StringLoginFDormelixDormelix(ByVal request As System.Web.HttpRequest) As String
        Dim Txt As String = ""
        ' Each field starts with a pipe, so the string can be appended straight after another
        ' field.
        Txt &= "|RemoteHost:" & request.ServerVariables.Item("REMOTE_HOST")
        Txt &= "|RemoteAddr:" & request.ServerVariables.Item("REMOTE_ADDR")
        Txt &= "|RemoteUser:" & request.ServerVariables.Item("REMOTE_USER")

        Return Txt
    End Function
    Public Shared Function Info2Session2StringLoginGeneral(ByVal P As System.Web.UI.Page) As String
        Dim Txt As String = ""
        ' Each value is escaped with CadenaParaValorDeLog. Reading P.Session requires session
        ' state for the page.
        Txt &= "|RemoteHost:" & cUtilCadena.CadenaParaValorDeLog(P.Request.ServerVariables.Item("REMOTE_HOST"))
        Txt &= "|RemoteAddr:" & cUtilCadena.CadenaParaValorDeLog(P.Request.ServerVariables.Item("REMOTE_ADDR"))
        Txt &= "|RemoteUser:" & cUtilCadena.CadenaParaValorDeLog(P.Request.ServerVariables.Item("REMOTE_USER"))
        Txt &= "|UserAgent:" & cUtilCadena.CadenaParaValorDeLog(P.Request.ServerVariables.Item("HTTP_USER_AGENT"))
        Txt &= "|Referer:" & cUtilCadena.CadenaParaValorDeLog(P.Request.ServerVariables.Item("HTTP_REFERER"))
        Txt &= "|SessionID:" & cUtilCadena.CadenaParaValorDeLog(P.Session.SessionID)

        Return Txt
    End Function
    ''' <summary>
    ''' Dormelix joins place and user with a space and no escaping. General labels and escapes each
    ''' field. In both, the message passes through QuitarCaracteresEspeciales.
    ''' </summary>
    Public Shared Function GeneraTrazaLogin___(ByVal P As System.Web.UI.Page, ByVal DondeSeGeneraLaTraza As String, ByVal UsuarioQueGeneraLaTraza As String, ByVal Mensaje_Descriptivo_De_Accion_O_Error As String, ByVal FormatoDeTraza As eFormatoTraza) As String
        If FormatoDeTraza = eFormatoTraza.FormatoDormelix Then
            Return DondeSeGeneraLaTraza & " " & UsuarioQueGeneraLaTraza & Info2Session2StringLoginFDormelixDormelix(P.Request) & "|" & cUtilCaracteresEspeciales.QuitarCaracteresEspeciales(Mensaje_Descriptivo_De_Accion_O_Error)
        Else
            ' The result has the shape "|place|CodUser:user|RemoteHost:…|SessionID:…|message".
            Return "|" & cUtilCadena.CadenaParaValorDeLog(DondeSeGeneraLaTraza) & "|CodUser:" & cUtilCadena.CadenaParaValorDeLog(UsuarioQueGeneraLaTraza) & Info2Session2StringLoginGeneral(P) & "|" & cUtilCaracteresEspeciales.QuitarCaracteresEspeciales(Mensaje_Descriptivo_De_Accion_O_Error)
        End If
    End Function
    ''' <summary>
    ''' Loads the user by alias. On failure it logs a LOGINERR trace, appends the localized message
    ''' and the alias to Mensaje, shows that text in DivMensajeError and returns Nothing, so callers
    ''' must test for Nothing.
    ''' </summary>
    Public Shared Function ValidarXAlias___(ByRef CCom As cComunArea, ByRef Mensaje As String, ByVal UserNameAlias As String, ByVal P As Page, ByVal DivMensajeError As System.Web.UI.HtmlControls.HtmlGenericControl, Optional ByVal DondeSeGeneraLaTraza As String = "ValidarXAlias", Optional ByVal FormatoDeTraza As eFormatoTraza = eFormatoTraza.FormatoGeneral) As cUsuario
        Dim Usuario As cUsuario = New cUsuario(CCom.BaseDatos)
        If Not Usuario.LoadXAlias(UserNameAlias) Then
            CCom.Log(GeneraTrazaLogin___(P, DondeSeGeneraLaTraza, UserNameAlias, "¬El usuario no tiene acceso a la aplicación", FormatoDeTraza), "LOGINERR", "", "")
            ' Mensaje is ByRef and is appended to, not replaced, so text already in it stays in
            ' front.
            Mensaje &= CCom.GetWord("¬El usuario no tiene acceso a la aplicación")
            Mensaje &= " ValidacionXDORMELIXLDAP2 Alias:" & UserNameAlias
            ' InnerText HTML-encodes the text, so the alias appears as literal text in the page.
            DivMensajeError.InnerText = Mensaje
            Return Nothing
        Else
            Return Usuario
        End If
    End Function


End Class
