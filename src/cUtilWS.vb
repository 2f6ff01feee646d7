' Builds the shared data context (cComunArea) that web service calls work against. It draws on the
' connection settings in AppSettings, user credentials, a token, or the context already held in
' the ASP.NET session. ValidarUsuario and ValidarToken follow the same path: open a database
' object, wrap it in cComunArea and read its options, then authenticate by credentials or by token
' plus a DNI login. PrepararWebService and ComprobarAutenticacionWebService choose between reusing
' the session's "VariablesGlobales" context and validating a token. Every entry point reports
' failure by returning Nothing, with the reason in Mensaje where a message parameter exists.
' UnicodeAString separately unescapes backslash sequences in text.
Imports System.Web
Imports System.Web.Services.Protocols

Imports _Apunte
Imports _Comunes
Imports _UtilWS
Imports _UtilMiravia

Public Class cUtilWS
    ''' <summary>
    ''' Obtiene la cadena de conexión definida como principal en el webconfig
    ''' </summary>
    ''' <returns>Cadena de conexión</returns>
    Public Shared Function Get_CadCon(ByRef Mensaje As String) As String
        Dim CadenaConex As String

        ' Mensaje is passed ByRef so any message from the connection lookup reaches the caller.
        CadenaConex = cUtilMiravia.ConexionInicialALaBaseDeDatos(System.Configuration.ConfigurationManager.AppSettings, "", "", False, Mensaje)

        Return CadenaConex
    End Function
    ''' <summary>
    ''' Obtiene la cadena de conexión definida como principal en el webconfig
    ''' </summary>
    ''' <returns>Cadena de conexión</returns>
    Public Shared Function Get_CadCon() As String
        Dim CadenaConex As String

        ' Unlike the overload above, a literal empty message is passed, so no lookup message is
        ' returned to the caller.
        CadenaConex = cUtilMiravia.ConexionInicialALaBaseDeDatos(System.Configuration.ConfigurationManager.AppSettings, "", "", False, "")

        Return CadenaConex
    End Function
    Public Shared Function Get_CadCon_plusInfo(Optional ByVal App As String = "") As cCadenaConexInfo
        Dim CCI As cCadenaConexInfo

        ' Besides the string, the result carries the style, connection type and database type that
        ' cConexionString needs; App is forwarded as the second argument.
        CCI = cUtilMiravia.ConexionInicialALaBaseDeDatos_plusInfo(System.Configuration.ConfigurationManager.AppSettings, App, "", False, "")

        Return CCI
    End Function
    ''' <summary>
    ''' Credential login: no reason for failure is reported, and any exception inside the Try also
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function ValidarUsuario(ByVal aUsuario As String, ByVal aPassword As String, ByVal strModo As String) As cComunArea
        Try
            Dim BD As cbasedatos
            Dim BDCom As cComunArea
            Dim CCI As cCadenaConexInfo = Get_CadCon_plusInfo()

            ' Nothing can be opened without a configured connection string, so the method stops
            ' early.
            If cUtilCadena.IsNull(CCI.cadenaconex) Then Return Nothing

            Dim StrConexion As cConexionString = New cConexionString(CCI.cadenaconex, CCI.estilo, CCI.tipoConex, CCI.tipoBD_)

            BD = cbasedatos.GetApropiateBDObject(StrConexion)

            BD.Abrir()
            ' The state is checked explicitly because a failed Abrir is not treated here as an
            ' exception.
            If BD.Estado <> ConnectionState.Open Then Return Nothing

            BDCom = New cComunArea(BD)
            ' Records the "Data Source" value of the connection string as the connection's
            ' address.
            BDCom.IPConexion = BD.ConnectionString.GetParametro("Data Source")
            ' Options are read before authenticating because the authenticator receives BDCom.
            BDCom.LeerOpciones()
            '======================================================
            Dim errorautenticador As String = String.Empty
            ' strModo selects the authenticator; the loader's error text lands in
            ' errorautenticador but is not passed back.
            Dim Autenticador As cAutenticador = cAutenticador.GetApropiateAutenticador(strModo, System.Configuration.ConfigurationManager.AppSettings, errorautenticador)
            If Autenticador Is Nothing Then Return Nothing 'Error cargando el autenticador

            ' Reads server variables of the current HTTP request; outside a request
            ' HttpContext.Current is Nothing, and the resulting exception is caught and turned
            ' into Nothing.
            If Not Autenticador.Autenticar_(aUsuario, aPassword, BDCom, System.Web.HttpContext.Current.Request.ServerVariables, "PLANWEB", String.Empty, "¬DefWSControl") Then Return Nothing
            Return BDCom

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Token login: load the token, validate it, load the user of the token's contract, check the
    ''' login by DNI, then load the contract's general data.
    ''' </summary>
    Public Shared Function ValidarToken(ByVal aToken As String, ByVal WSInfo As String, ByRef Mensaje As String, Optional ByVal App As String = "") As cComunArea
        Try
            Dim BD As cbasedatos
            Dim BDCom As cComunArea

            Dim CCI As cCadenaConexInfo = Get_CadCon_plusInfo(App)
            If cUtilCadena.IsNull(CCI.cadenaconex) Then Return Nothing

            Dim StrConexion As cConexionString = New cConexionString(CCI.cadenaconex, CCI.estilo, CCI.tipoConex, CCI.tipoBD_)

            BD = cbasedatos.GetApropiateBDObject(StrConexion)
            BD.Abrir()
            If BD.Estado <> ConnectionState.Open Then Return Nothing

            BDCom = New cComunArea(BD)
            BDCom.IPConexion = BD.ConnectionString.GetParametro("Data Source")
            BDCom.LeerOpciones()

            ' Cleared so stale text is not returned; Load and Validar fill it on failure.
            Mensaje = String.Empty
            Dim Tk As New cTokenWebSeal(BDCom, WSInfo)
            Tk.ClaveToken = aToken

            If Not Tk.Load(Mensaje) Then Return Nothing
            If Not Tk.Validar(Mensaje) Then Return Nothing

            Dim Usua As New cUsuario(BD)
            ' The token's contract is what identifies the user.
            If Not Usua.LoadXContrato(Tk.Contrato) Then
                Mensaje = BDCom.GetWord("¬(WS) Error al cargar los datos de usuario")
                Return Nothing
            End If

            Dim Sesion As New cLogin(BDCom, HttpContext.Current.Request)

            Sesion.Ultimo_Login = Usua.UserAlias

            ' WSInfo goes into both labels; for example WSInfo "PrepararWebService" and alias "u1"
            ' give "WSProceso.PrepararWebService:u1" and "¬DefWSControl.PrepararWebService".
            If Not Sesion.ValidarLogin_XDNI(Usua.DNI, Usua.Password, "PLANWEB", String.Concat("WSProceso.", WSInfo, ":", Usua.UserAlias), String.Concat("¬DefWSControl.", WSInfo), False, False, Mensaje, "ASPX_DEFTOKEN") Then
                ' Replaces whatever message ValidarLogin_XDNI produced.
                Mensaje = BDCom.GetWord("¬El usuario no tiene acceso a la aplicación")
                Return Nothing
            End If

            ' CInt throws if the contract is not numeric; the Catch below then puts the exception
            ' text in Mensaje.
            BDCom.BuscarDatosGenerales_ConIdContrato(CInt(Tk.Contrato))
            ' Kept so ComprobarAutenticacionWebService can recognise later calls carrying the same
            ' token.
            BDCom.MiToken = Tk.ClaveToken

            Return BDCom
        Catch ex As Exception
            Mensaje = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Session-based preparation using the keys "VariablesGlobales" (context) and "tokenWebservice"
    ''' (pending token); fails only when neither is present.
    ''' </summary>
    Public Shared Function PrepararWebService(ByVal WS As System.Web.Services.WebService, ByRef Mensaje As String) As cComunArea
        Dim BDCom As cComunArea
        Dim TK As String

        BDCom = CType(WS.Session("VariablesGlobales"), cComunArea)

        TK = CType(WS.Session("tokenWebservice"), String)

        If BDCom Is Nothing And cUtilCadena.IsNull(TK) Then
            Mensaje = "¬La sesión ha caducado"
            Return Nothing
        End If

        ' No stored context yet: the pending token is validated once and then removed from the
        ' session.
        If BDCom Is Nothing Then
            'es un primer WS que se lanza en la sesión

            BDCom = ValidarToken(TK, "PrepararWebService", Mensaje)

            If BDCom Is Nothing Then Return Nothing

            BDCom.MiToken = TK

            WS.Session("tokenWebservice") = Nothing
        End If

        ' =================================================================================

        If BDCom.MiEmpleadoObject Is Nothing Then
            ' A context without an employee object is treated the same as an expired session.
            Mensaje = "¬La sesión ha caducado"
            Return Nothing
        End If

        ' The session ID is stamped on the context before it is reopened.
        BDCom.MiSesionId = WS.Session.SessionID

        If Not BDCom.Reabrir Then
            Mensaje = "¬La sesión ha caducado"
            Return Nothing
        End If

        Dim mensajeLicencia As String = String.Empty

        ' The licence message is passed through GetWord before being returned.
        If Not BDCom.ComprobarValidezDeLicencia(mensajeLicencia) Then
            Mensaje = BDCom.GetWord(mensajeLicencia)
            Return Nothing
        End If

        If BDCom.Habilitado("SEGURIDAD_CUSTOMICSESSIONID") = True Then
            'Este proceso no se hace por invox ni por Planweb
        End If

        If (BDCom.Habilitado("CONFIG_HTTPRUNTIME_EXECUTIONTIMEOUT") Or BDCom.Habilitado("CONFIG_HTTPRUNTIME_MAXREQUESTLENGTH")) = True Then
            'Se trata de proyectos especiales que se desarrollan dentro de VisualStudio. No a través del PW-online (ni del invox)
        End If

        Return BDCom
    End Function
    ''' <summary>
    ''' Without a token, the session path is used; with a token, the session context is reused only
    ''' when its MiToken matches, otherwise the token is validated afresh for App.
    ''' </summary>
    Public Shared Function ComprobarAutenticacionWebService(ByVal App As String, ByVal WS As System.Web.Services.WebService, ByVal TK As String, ByVal WSInfoParaLog As String, ByRef Mensaje As String) As cComunArea
        If cUtilCadena.IsNull(TK) Then
            '=================================================
            'Procesar la llamada normal de acceso web a partir de la sesion 
            '=================================================
            Return PrepararWebService(WS, Mensaje)
        Else
            Dim BDCom As cComunArea = CType(WS.Session("VariablesGlobales"), cComunArea)

            If BDCom Is Nothing Then
                '=================================================
                'Hay un token y no hay sesion. Está iniciando
                'en el mismo dominio y desde otra ventana sobre la que está iniciado PW-online
                '=================================================
                Return ValidarToken(TK, WSInfoParaLog, Mensaje, App)
            ElseIf BDCom.MiToken = TK Then
                'Está llamando desde íper-link de WEBFORM o desde XML dinámico, pero dentro del contexto de la misma sesion del mismo dominio
                BDCom.Reabrir()
                ' Same token as the session context: it is reopened and returned without
                ' revalidating.
                Return BDCom
            Else
                'El punto anterior. Pero en otra ventana. Generando otro token
                Return ValidarToken(TK, WSInfoParaLog, Mensaje, App)
            End If
        End If
    End Function
    ''' <summary>
    ''' Instance member, unlike the rest; aControlInfo is treated as the token, and Res must not be
    ''' Nothing because both the call and the handler write Res.MensajeError.
    ''' </summary>
    Public Function PrepararWSSinSesion(ByVal aControlInfo As String, ByRef Res As cResultado) As cComunArea
        Try

            'Recuperar la BDComún Y Local a partir del control info
            Dim BDComLocal As cComunArea = ValidarToken(aControlInfo, "WSProceso_XMLFormularioActual", Res.MensajeError)

            'Retornar para continuar los proceso de la consulta
            Return BDComLocal
        Catch ex As Exception
            Res.MensajeError = "(PrepararWSSinSesion)Se ha producido una excepción. " & ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unescapes C-style sequences; strings without a backslash are returned unchanged.
    ''' </summary>
    Public Shared Function UnicodeAString(ByVal cadena As String) As String
        If cadena.Contains("\") Then

            ' Recorded before the replacements; the check is case-sensitive, so only uppercase
            ' "\U" sequences are decoded below.
            Dim iba_U As Boolean = cadena.Contains("\U")

            ' CompareMethod.Text makes these matches case-insensitive, so "\B" or "\N" are
            ' replaced as well.
            cadena = Replace(cadena, "\b", Chr(8), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\t", Chr(9), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\n", Chr(10), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\v", Chr(11), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\f", Chr(12), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\r", Chr(13), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\" & Chr(34), Chr(34), 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\'", "'", 1, -1, CompareMethod.Text)
            cadena = Replace(cadena, "\\", "\", 1, -1, CompareMethod.Text)

            If iba_U Then
                Dim num_Unicode As String
                ' Sequences are processed from the last one backwards, re-searching after each
                ' change.
                Dim iPos As Integer = cadena.LastIndexOf("\U")
                While iPos >= 0
                    ' Expects four characters after each "\U"; Substring throws if fewer remain,
                    ' and that is outside the Try.
                    num_Unicode = cadena.Substring(iPos + 2, 4)

                    'Reemplazar los 0 de la izquierda, para que lo convierta
                    Try
                        ' Example: "a\U00E9b" takes "00E9", trims it to "E9" = 233, and yields
                        ' "aéb"; the six characters of the sequence are replaced.
                        cadena = Left(cadena, iPos) & _
                                 ChrW(Convert.ToInt32((num_Unicode.TrimStart("0"c)), 16)) & _
                                 cadena.Substring(iPos + 6)
                    Catch e As Exception
                        'Si no es hexadecimal, lanza el error
                        cadena = Left(cadena, iPos) & _
                                 "[~?~]" & _
                                 cadena.Substring(iPos + 2)
                    End Try
                    ' An invalid sequence was replaced by the marker "[~?~]", so this search
                    ' cannot find it again and loop forever.
                    iPos = cadena.LastIndexOf("\U")
                End While
                ' Markers become "\U" again, so "\UZZZZ" comes out unchanged.
                cadena = Replace(cadena, "[~?~]", "\U", 1, -1, CompareMethod.Text)

            End If
        End If

        Return cadena
    End Function
End Class
