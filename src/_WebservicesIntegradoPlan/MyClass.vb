Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace _WebservicesIntegradoPlan

    ''' <summary>
    ''' The mobile app's API behind Service.asmx: each method gets its parameters and the
    ''' connection string, opens the database through cbasedatos, identifies the user and answers
    ''' JSON as a serialized DataSet: {"Table":[{...},...]} (and "Table1" when there is a second
    ''' table). Login answers the session token in Table(0)("resultado") ("-1" when refused); the
    ''' other methods take that token, or in their ...Sesion form the contract of the session.
    ''' An error answers one row with resultado "-1" and its mensaje.
    ''' Dates go in and out as whole numbers yyyyMMdd and hours as HHmm (-1: no hour).
    ''' Tables: the users, contracts and tokens (SYS_USUARIO, SYS_CONTRATO, SYS_TOKEN), the agenda
    ''' (AGENDA and the tables and views beside it), and MOVIL_DISPOSITIVO, MOVIL_CONSULTA and
    ''' VACACIONES_FORANEOS (db/090_mobile.sql).
    ''' </summary>
    Public Class [MyClass]

        ''' <summary>
        ''' The actions the app can run on an activity (Accion, consultarAccion, Boton).
        ''' </summary>
        Public Enum eAccion
            ''' <summary>
            ''' These numbers are what the app sends as aAccion. pPuedeEjecutar rejects any integer
            ''' that is not one of them, and pBoton lists them in this numeric order. A value added
            ''' here also needs its case in pNombreAccion, pPuedeEjecutar and pEjecAccion. Otherwise
            ''' pNombreAccion gives it the Anular name, and pPuedeEjecutar leaves it refused,
            ''' because its Select has no Case Else.
            ''' </summary>
            Finalizar = 1
            Reabrir = 2
            MarcarSeguimiento = 3
            QuitarSeguimiento = 4
            MarcarInformativa = 5
            MarcarLeida = 6
            MarcarNoLeida = 7
            Asistire = 8
            NoAsistire = 9
            Anular = 10
        End Enum

        ''' <summary>
        ''' One list of activities of the app (Resumen, Lista): its id, its name (a word) and the
        ''' condition on Vw_Tarea_Trabajo_Corta (alias v) that picks its rows for the user.
        ''' </summary>
        Private Class cListaMovil
            ''' <summary>
            ''' The number the app passes as aIdLista or aIdDinamico. pLista and pResumen match it
            ''' by value, not by position in Listas.
            ''' </summary>
            Public ReadOnly Id As Integer
            ''' <summary>
            ''' A key that is passed to Com.GetWord only when an answer is built, so the app gets
            ''' the name in the user's words.
            ''' </summary>
            Public ReadOnly Nombre As String
            Public ReadOnly Condicion As String
            ''' <summary>
            ''' Spliced after ORDER BY by pLista. pResumen only counts, so it never uses it.
            ''' </summary>
            Public ReadOnly Orden As String

            ''' <summary>
            ''' The fields are ReadOnly and set only here, so the shared Listas array cannot be
            ''' changed after the class is loaded.
            ''' </summary>
            Public Sub New(ByVal aId As Integer, ByVal aNombre As String, ByVal aCondicion As String, ByVal aOrden As String)
                Id = aId
                Nombre = aNombre
                Condicion = aCondicion
                Orden = aOrden
            End Sub
        End Class

        ''' <summary>
        ''' Ascending by day. Within a day, activities with no hour come before the timed ones, and
        ''' the id breaks ties so repeated calls list the rows in the same order.
        ''' </summary>
        Private Const ORDEN_FECHA As String = "v.FECHA, v.HORA NULLS FIRST, v.ID"
        ''' <summary>
        ''' The exact reverse of ORDEN_FECHA: newest day first and, within a day, timed rows before
        ''' those without an hour.
        ''' </summary>
        Private Const ORDEN_FECHA_DESC As String = "v.FECHA DESC, v.HORA DESC NULLS LAST, v.ID DESC"

        ''' <summary>
        ''' The lists: pending work overdue, for today and later (ATRASADAHOYPLANIFICADA 0, 1, 2),
        ''' the pending notifications, the activities not read, those followed, and the finished.
        ''' </summary>
        Private Shared ReadOnly Listas As cListaMovil() = {
            New cListaMovil(0, "¬Atrasadas", "v.ESTADO = 0 AND v.MODO <> 1 AND v.ATRASADAHOYPLANIFICADA = 0", ORDEN_FECHA),
            New cListaMovil(1, "¬Hoy", "v.ESTADO = 0 AND v.MODO <> 1 AND v.ATRASADAHOYPLANIFICADA = 1", ORDEN_FECHA),
            New cListaMovil(2, "¬Planificadas", "v.ESTADO = 0 AND v.MODO <> 1 AND v.ATRASADAHOYPLANIFICADA = 2", ORDEN_FECHA),
            New cListaMovil(3, "¬Notificaciones", "v.ESTADO = 0 AND v.MODO = 1", ORDEN_FECHA_DESC),
            New cListaMovil(4, "¬Sin leer", "v.ESTADO <> 3 AND v.VISTO = 0", ORDEN_FECHA_DESC),
            New cListaMovil(5, "¬Seguimiento", "v.ESTADO <> 3 AND v.MARCA <> 0", ORDEN_FECHA),
            New cListaMovil(6, "¬Finalizadas", "v.ESTADO = 1", ORDEN_FECHA_DESC)}

        ''' <summary>
        ''' The tabs of the app, in their order; a tab is shown unless SYS_VISIBILIDAD hides
        ''' MOVIL_PESTANA_&lt;clave&gt; for the user.
        ''' </summary>
        Private Shared ReadOnly Pestanas As String()() = {
            New String() {"1", "RESUMEN", "¬Resumen"},
            New String() {"2", "AGENDA", "¬Agenda"},
            New String() {"3", "LISTAS", "¬Listas"},
            New String() {"4", "CONTACTOS", "¬Contactos"},
            New String() {"5", "CLIENTES", "¬Clientes"},
            New String() {"6", "VACACIONES", "¬Vacaciones de foráneos"}}

        ''' <summary>
        ''' The columns of an activity in the lists, from Vw_Tarea_Trabajo_Corta (alias v) for
        ''' contract @p0.
        ''' </summary>
        Private Const SQL_LISTA As String = "SELECT v.ID AS idagenda, v.TIPO AS tipo, v.NBACTIVIDAD AS nbactividad, v.ASUNTO AS asunto, " _
            & "CAST(to_char(v.FECHA, 'YYYYMMDD') AS integer) AS fecha, " _
            & "CASE WHEN v.HORA IS NULL THEN -1 ELSE CAST(to_char(v.HORA, 'HH24MI') AS integer) END AS hora, " _
            & "v.IDCLIENTE AS idcliente, v.NBCLIENTE AS nbcliente, v.IDPROYECTO AS idproyecto, v.NBPROYECTO AS nbproyecto, v.CONTACTO AS contacto, " _
            & "v.CREADOR AS idcreador, TRIM(COALESCE(v.NBCREADOR, '') || ' ' || COALESCE(v.APELLCREADOR, '')) AS nbcreador, " _
            & "v.MODO AS modo, v.VISTO AS visto, v.MARCA AS marca, v.CONFIRMADO AS confirmado, v.ESTADO AS estado, v.ATRASADAHOYPLANIFICADA AS atrasadahoyplanificada " _
            & "FROM Vw_Tarea_Trabajo_Corta v WHERE v.IDCONTRATO = @p0 "

        ''' <summary>
        ''' Date.TryParseExact tries every pattern with the invariant culture, and a text that
        ''' matches none makes pFechaDeTexto fail. Patterns without a time give midnight of that
        ''' day. The single-letter patterns also accept one-digit days, months and hours.
        ''' </summary>
        Private Shared ReadOnly FormatosFecha As String() = {
            "yyyyMMdd", "yyyy-MM-dd", "dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy",
            "yyyyMMddHHmm", "yyyyMMddHHmmss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm",
            "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "d/M/yyyy H:mm"}

        Private Shared ReadOnly ParametroConNombre As New Regex("(?<![\w@])@([A-Za-z_]\w*)")

        Public Sub New()
        End Sub

#Region " Sign-in "

        ''' <summary>
        ''' Signs in aUsuario (alias, or DNI when option ASPX_DEFAULT_PLAN_ALIAS is off) with
        ''' aPassword and hands out a session token (SYS_TOKEN, until Logout). A device (aUdid) is
        ''' recorded with its push token, name and kind (aTipoDispositivo) for the contract.
        ''' Answers resultado = the token, with idcontrato, nombre and idioma; "-1" and mensaje
        ''' when refused.
        ''' </summary>
        Public Function Login(ByVal aUsuario As String, ByVal aPassword As String, ByVal aTipoDispositivo As Integer, ByVal aTokenDispositivo As String, ByVal aUdid As String, ByVal aNombreDispositivo As String, ByVal aCadCon As String) As String
            ' Login does not go through pEjecutar, because the user is identified here by name and
            ' password rather than by a token or contract. The Finally block closes the area in
            ' every case, since pCerrar is given no session area.
            Dim Com As _Apunte.cComunArea = Nothing
            Try
                Com = pAbrir(aCadCon)
                Dim Usuario As New _Apunte.cUsuario(Com.BaseDatos)
                Dim Encontrado As Boolean
                ' Option ASPX_DEFAULT_PLAN_ALIAS decides whether aUsuario is looked up as an alias
                ' or as a DNI. Either way, the password is then checked against the DNI the user
                ' was loaded with.
                If Com.Habilitado("ASPX_DEFAULT_PLAN_ALIAS") Then
                    Encontrado = Usuario.LoadXAlias(aUsuario)
                Else
                    Encontrado = Usuario.LoadXDNI(aUsuario)
                End If
                ' An unknown user is logged under LOGINERR and answered in the same "-1" shape as
                ' any other refusal, without reaching the password check.
                If Not Encontrado Then
                    Com.Log("Login[" & aUsuario & "] " & Com.GetWord("USUARIO_NO_EXISTE"), "LOGINERR", "Service.asmx", aUsuario)
                    Return pError(Com.GetWord("USUARIO_NO_EXISTE"))
                End If

                Dim Mensaje As String = String.Empty
                ' pPeticion hands the validator the current HTTP request, or Nothing outside one.
                ' When the validator refuses, the Mensaje it filled is answered as it is.
                Dim Validador As New _Apunte.cLogin(Com, pPeticion())
                Validador.Ultimo_Login = aUsuario
                If Not Validador.ValidarLogin_XDNI(Usuario.DNI, aPassword, "PLANMOVIL", "Login:" & aUsuario, "Service.asmx", True, False, Mensaje, "ASPX_DEFAULT") Then
                    Return pError(Mensaje)
                End If

                ' This must run before CrearToken. It fills Com's contract, name and language from
                ' the DNI, and the token, the device row and the answered row all read
                ' Com.MiContratoId afterwards.
                Com.BuscarDatosGenerales_ConPersonalId_(Usuario.DNI)
                ' The token text is what the app must send back as aToken to every token-form
                ' method. pConToken accepts it while cToken reports it valid.
                Dim Token As String = _Apunte.cToken.CrearToken(Com, CInt(Com.MiContratoId).ToString(), _Apunte.cToken.TiposDeAutenticacion.Plan, False, False, 0)
                Com.MiToken = Token
                ' A device is recorded only when aUdid has something besides spaces. Its row
                ' stores this token as CLAVETOKEN, so GiveLogout can later find and delete it.
                If Not String.IsNullOrEmpty(aUdid) AndAlso aUdid.Trim() <> String.Empty Then
                    pGuardarDispositivo(Com, aUdid, aTokenDispositivo, aNombreDispositivo, aTipoDispositivo, Token)
                End If

                ' All columns are text, so idcontrato travels as a string. On success resultado
                ' holds the token itself rather than "1", and the app tells it apart from the "-1"
                ' refusal.
                Dim T As DataTable = pNuevaTabla("resultado", "mensaje", "idcontrato", "nombre", "idioma")
                T.Rows.Add(Token, String.Empty, CInt(Com.MiContratoId).ToString(), Com.MiNombre, Com.Traducir)
                Return pJson(T)
            Catch ex As Exception
                ' Com is Nothing when pAbrir itself failed. In that case the error is answered
                ' without being logged.
                If Com IsNot Nothing Then Com.Log(ex, "MyClass.Login")
                Return pError(ex.Message)
            Finally
                pCerrar(Com, Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Ends the session of token aToken: the token is disabled and the device signed in with
        ''' it forgotten. resultado "1".
        ''' </summary>
        Public Function GiveLogout(ByVal aToken As String, ByVal aCadCon As String) As String
            ' pConToken has already checked the token and loaded its contract before this lambda
            ' runs. The token is loaded again here so that its ClaveToken can select the device
            ' signed in with it.
            Return pConToken(aCadCon, aToken,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Token As New _Apunte.cToken(Com, aToken)
                    Token.DeshabilitarToken()
                    ' Only the devices whose CLAVETOKEN is this token are removed. Other devices
                    ' of the same contract stay recorded.
                    Com.BaseDatos.Ejecutar("DELETE FROM MOVIL_DISPOSITIVO WHERE CLAVETOKEN = @p0", Token.ClaveToken)
                    Com.Log("Logout", "LOGOUT", "Service.asmx")
                    Return pResultado("1", String.Empty)
                End Function)
        End Function

        ''' <summary>
        ''' Ends the mobile sessions of contract aIdContrato: the tokens of its devices are disabled
        ''' and the devices forgotten; the web session that asks (Login14's) ends too, with the
        ''' token it was given and its connection to the database. resultado "1".
        ''' </summary>
        Public Function GiveLogoutSesion(ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            ' The contract is identified through pConContrato, so no token is needed. Every device
            ' token of the contract is disabled one by one before the devices are deleted in a
            ' single statement.
            Return pConContrato(aCadCon, aIdContrato, Nothing,
                Function(Com As _Apunte.cComunArea) As DataSet
                    For Each R As DataRow In Com.BaseDatos.Tabla("SELECT CLAVETOKEN FROM MOVIL_DISPOSITIVO WHERE IDCONTRATO = @p0 AND CLAVETOKEN IS NOT NULL", aIdContrato).Rows
                        Dim Token As New _Apunte.cToken(Com, CStr(R("CLAVETOKEN")))
                        ' Cargado skips stored keys that no longer load a token. Those devices are
                        ' still deleted below.
                        If Token.Cargado Then Token.DeshabilitarToken()
                    Next
                    Com.BaseDatos.Ejecutar("DELETE FROM MOVIL_DISPOSITIVO WHERE IDCONTRATO = @p0", aIdContrato)
                    ' Outside a web request there is no HttpContext, and then only the mobile side
                    ' is ended.
                    Dim Sesion As System.Web.SessionState.HttpSessionState = If(System.Web.HttpContext.Current Is Nothing, Nothing, System.Web.HttpContext.Current.Session)
                    If Sesion IsNot Nothing Then
                        ' Convert.ToString turns a missing session value into an empty key. An
                        ' empty key does not load, so nothing is disabled for it.
                        Dim TokenSesion As New _Apunte.cToken(Com, Convert.ToString(Sesion("tokenWebservice")))
                        If TokenSesion.Cargado Then TokenSesion.DeshabilitarToken()
                        Dim ComSesion As _Apunte.cComunArea = TryCast(Sesion("VariablesGlobales"), _Apunte.cComunArea)
                        ' The session's common area keeps its own database open across requests,
                        ' so it is closed here before Abandon discards the session that holds it.
                        If ComSesion IsNot Nothing Then ComSesion.BaseDatos.Cerrar()
                        Sesion.Abandon()
                    End If
                    Com.Log("Logout", "LOGOUT", "Service.asmx")
                    Return pResultado("1", String.Empty)
                End Function)
        End Function

        ''' <summary>
        ''' The data the app starts with: the user (contract, DNI, alias, names, email, language,
        ''' culture, time zone, area and post) and the server's date and hour.
        ''' </summary>
        Public Function GiveInit(ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, AddressOf pInit)
        End Function

        ''' <summary>
        ''' The ...Sesion form skips the token: the caller names the contract, and pConContrato
        ''' loads it into the common area.
        ''' </summary>
        Public Function GiveInitSesion(ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, AddressOf pInit)
        End Function

        ''' <summary>
        ''' Answers one row per employee record of the contract, joined with SYS_USUARIO by DNI. The
        ''' answer-only columns are then added to every row.
        ''' </summary>
        Private Function pInit(ByVal Com As _Apunte.cComunArea) As DataSet
            Dim T As DataTable = Com.BaseDatos.Tabla("SELECT e.IDCONTRATO AS idcontrato, e.DNI AS dni, e.NBALIAS AS alias, e.NOMBRE AS nombre, e.APELLIDOS AS apellidos, " _
                & "e.EMAIL AS email, u.IDIOMA AS idioma, e.CULTURA AS cultura, e.ZONAHORARIA AS zonahoraria, e.NBAREA AS area, e.NBPUESTO AS puesto " _
                & "FROM VW_EMPLEADO e INNER JOIN SYS_USUARIO u ON u.DNI = e.DNI WHERE e.IDCONTRATO = @p0", CInt(Com.MiContratoId))
            ' Must run before the Columns.Add calls and the row writes below, so that whatever
            ' constraints or read-only flags the filled table carries do not block them.
            pEditable(T)
            ' The date and hour come from the database's clock, not the web server's, so the app's
            ' "today" matches the day the agenda queries treat as today.
            Dim Ahora As Date = Com.BaseDatos.Now()
            T.Columns.Add("superadministrador", GetType(Integer))
            T.Columns.Add("fecha", GetType(Integer))
            T.Columns.Add("hora", GetType(Integer))
            For Each R As DataRow In T.Rows
                R("superadministrador") = If(Com.SUPERADMINISTRADOR, 1, 0)
                ' pEnteroDeFecha and pEnteroDeHora pack the instant as yyyyMMdd and HHmm. At 9:05,
                ' hora is 905, so the app must pad it to four digits itself.
                R("fecha") = pEnteroDeFecha(Ahora)
                R("hora") = pEnteroDeHora(Ahora)
            Next
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' Whether the app's version aVersionYBuild ("1.4.2", "1.4.2 (35)", ...) may be used: it
        ''' must not be older than option MOVIL_VERSION_MINIMA (every version, when the option is
        ''' off or empty). resultado "1" or "0", with versionminima.
        ''' </summary>
        Public Function GiveComprobarVersion(ByVal aVersionYBuild As String, ByVal aCadCon As String) As String
            ' Runs with no user, so the app can check its version before it signs in.
            Return pSinUsuario(aCadCon,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Minima As String = Com.Get_ConfigValue2("MOVIL_VERSION_MINIMA").Trim()
                    ' An empty option accepts every version. Otherwise the numbers are compared
                    ' one by one: "1.10" against a minimum of "1.9" compares 10 with 9 and passes,
                    ' where a text comparison would refuse it.
                    Dim Valida As Boolean = Minima = String.Empty OrElse pCompararVersiones(aVersionYBuild, Minima) >= 0
                    Dim T As DataTable = pNuevaTabla("resultado", "mensaje", "versionminima")
                    ' versionminima is answered even when the version is valid, and the refusal
                    ' message repeats the minimum the app must reach.
                    T.Rows.Add(If(Valida, "1", "0"), If(Valida, String.Empty, Com.GetWord("¬La versión de la aplicación no es válida, actualícela") & " (" & Minima & ")"), Minima)
                    Return pDataSet(T)
                End Function)
        End Function

        ''' <summary>
        ''' Records the push token aTokenDispositivo of device aUdid for the user of the session
        ''' token. resultado "1".
        ''' </summary>
        Public Function GiveTokenDispositivo(ByVal aToken As String, ByVal aTokenDispositivo As String, ByVal aUdid As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken,
                Function(Com As _Apunte.cComunArea) As DataSet
                    ' The token form stores the session token as the device's key, so GiveLogout
                    ' can later delete the device. The ...Sesion form passes Nothing, which keeps
                    ' whatever key the device already had.
                    Return pTokenDispositivo(Com, aTokenDispositivo, aUdid, aToken)
                End Function)
        End Function

        Public Function GiveTokenDispositivoSesion(ByVal aIdContrato As Integer, ByVal aTokenDispositivo As String, ByVal aUdid As String, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Return pTokenDispositivo(Com, aTokenDispositivo, aUdid, Nothing)
                End Function)
        End Function

        Private Function pTokenDispositivo(ByVal Com As _Apunte.cComunArea, ByVal aTokenDispositivo As String, ByVal aUdid As String, ByVal aClaveToken As String) As DataSet
            ' A blank UDID is answered "-1", because the UDID is the key the row is upserted on.
            If String.IsNullOrEmpty(aUdid) OrElse aUdid.Trim() = String.Empty Then
                Return pResultado("-1", Com.GetWord("¬Falta el identificador del dispositivo"))
            End If
            ' Name and kind are passed as Nothing, so a known device keeps them. Only the push
            ' token and, from the token form, the session key can change here.
            pGuardarDispositivo(Com, aUdid, aTokenDispositivo, Nothing, Nothing, aClaveToken)
            Return pResultado("1", String.Empty)
        End Function

        ''' <summary>
        ''' Records device aUdid for the user's contract; what is not given (Nothing or empty)
        ''' keeps the value the device had.
        ''' </summary>
        Private Sub pGuardarDispositivo(ByVal Com As _Apunte.cComunArea, ByVal aUdid As String, ByVal aTokenDispositivo As String, ByVal aNombre As String, ByVal aTipo As Object, ByVal aClaveToken As String)
            ' One row per UDID. A new device is inserted with FALTA and FACT set to now. A known
            ' device is moved to the current contract: each value given replaces the stored one,
            ' while a NULL keeps it, through COALESCE with EXCLUDED. pNuloSiVacio turns blank text
            ' into NULL, so an empty string never erases a stored value. FALTA is written only on
            ' insert.
            Com.BaseDatos.Ejecutar("INSERT INTO MOVIL_DISPOSITIVO (UDID, IDCONTRATO, TOKENDISPOSITIVO, NOMBRE, TIPO, CLAVETOKEN, FALTA, FACT) " _
                & "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, LOCALTIMESTAMP, LOCALTIMESTAMP) " _
                & "ON CONFLICT (UDID) DO UPDATE SET IDCONTRATO = EXCLUDED.IDCONTRATO, " _
                & "TOKENDISPOSITIVO = COALESCE(EXCLUDED.TOKENDISPOSITIVO, MOVIL_DISPOSITIVO.TOKENDISPOSITIVO), " _
                & "NOMBRE = COALESCE(EXCLUDED.NOMBRE, MOVIL_DISPOSITIVO.NOMBRE), TIPO = COALESCE(EXCLUDED.TIPO, MOVIL_DISPOSITIVO.TIPO), " _
                & "CLAVETOKEN = COALESCE(EXCLUDED.CLAVETOKEN, MOVIL_DISPOSITIVO.CLAVETOKEN), FACT = LOCALTIMESTAMP",
                aUdid.Trim(), CInt(Com.MiContratoId), pNuloSiVacio(aTokenDispositivo), pNuloSiVacio(aNombre), aTipo, pNuloSiVacio(aClaveToken))
        End Sub

#End Region

#Region " Agenda reads "

        ''' <summary>
        ''' The summary: for each list (all, or only list aIdDinamico when it is 0 or more) its id,
        ''' name, number of activities and how many of them are not read.
        ''' </summary>
        Public Function GiveResumen(ByVal aToken As String, ByVal aIdDinamico As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pResumen(Com, aIdDinamico))
        End Function

        ''' <summary>
        ''' Same summary for a contract named by the caller instead of a session token.
        ''' </summary>
        Public Function GiveResumenSesion(ByVal aIdContrato As Integer, ByVal aIdDinamico As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pResumen(Com, aIdDinamico))
        End Function

        ''' <summary>
        ''' Runs one count query per list, each adding the list's condition after the contract
        ''' filter. nuevas counts the rows of that list with VISTO = 0.
        ''' </summary>
        Private Function pResumen(ByVal Com As _Apunte.cComunArea, ByVal aIdDinamico As Integer) As DataSet
            Dim T As DataTable = pNuevaTabla("idlista", "nombre", "numero", "nuevas")
            pEnteras(T, "idlista", "numero", "nuevas")
            For Each L As cListaMovil In Listas
                ' A negative aIdDinamico keeps every list. A value of 0 or more keeps only the
                ' list with that id: 4 answers only the unread list, and 9 matches none.
                If aIdDinamico >= 0 AndAlso L.Id <> aIdDinamico Then Continue For
                Dim Cuenta As DataTable = Com.BaseDatos.Tabla("SELECT COUNT(*) AS numero, COUNT(*) FILTER (WHERE v.VISTO = 0) AS nuevas " _
                    & "FROM Vw_Tarea_Trabajo_Corta v WHERE v.IDCONTRATO = @p0 AND " & L.Condicion, CInt(Com.MiContratoId))
                ' COUNT without GROUP BY answers exactly one row even when nothing matches, so
                ' Rows(0) always exists and an empty list shows 0 and 0.
                T.Rows.Add(L.Id, Com.GetWord(L.Nombre), CInt(Cuenta.Rows(0)("numero")), CInt(Cuenta.Rows(0)("nuevas")))
            Next
            ' Each kept list adds a row, so the table is empty only when the filter matched no
            ' list.
            If T.Rows.Count = 0 Then Return pResultado("-1", Com.GetWord("¬La lista no existe") & " (" & aIdDinamico & ")")
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The activities of list aIdLista (see Listas) for the user.
        ''' </summary>
        Public Function GiveLista(ByVal aToken As String, ByVal aIdLista As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pLista(Com, aIdLista))
        End Function

        Public Function GiveListaSesion(ByVal aIdContrato As Integer, ByVal aIdLista As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pLista(Com, aIdLista))
        End Function

        Private Function pLista(ByVal Com As _Apunte.cComunArea, ByVal aIdLista As Integer) As DataSet
            ' The id only selects an entry of Listas, and all the appended SQL comes from that
            ' entry. An unknown id is answered "-1" without any query.
            Dim Lista As cListaMovil = Listas.FirstOrDefault(Function(L) L.Id = aIdLista)
            If Lista Is Nothing Then Return pResultado("-1", Com.GetWord("¬La lista no existe") & " (" & aIdLista & ")")
            ' SQL_LISTA ends with its WHERE on the contract, so the list's condition is joined
            ' with AND and its order follows. pActividades then translates the kind and adds
            ' nbestado from the estado column.
            Return pDataSet(pActividades(Com, Com.BaseDatos.Tabla(SQL_LISTA & "AND " & Lista.Condicion & " ORDER BY " & Lista.Orden, CInt(Com.MiContratoId))))
        End Function

        ''' <summary>
        ''' The calendar from day aFechaIni (yyyyMMdd; 0 or less: today) for a month: each day on
        ''' which the user has activities (not cancelled), with how many, how many pending, and
        ''' whether one is a holiday.
        ''' </summary>
        Public Function GiveAgenda(ByVal aToken As String, ByVal aFechaIni As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pAgenda(Com, aFechaIni))
        End Function

        Public Function GiveAgendaSesion(ByVal aIdContrato As Integer, ByVal aFechaIni As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pAgenda(Com, aFechaIni))
        End Function

        Private Function pAgenda(ByVal Com As _Apunte.cComunArea, ByVal aFechaIni As Integer) As DataSet
            Dim Desde As Date
            ' A value of 0 or less means today by the database's clock. Any other number that is
            ' not a real yyyyMMdd day is answered "-1".
            If Not pFechaDeEntero(Com, aFechaIni, Desde) Then Return pResultado("-1", Com.GetWord("¬La fecha no es correcta") & " (" & aFechaIni & ")")
            ' The window is [Desde, Desde plus one month); from a day 31, AddMonths clamps to the
            ' last day of the next month. Cancelled activities (ESTADO 3) are left out. @p3 is the
            ' holiday kind, so vacaciones is 1 on any day with at least one holiday activity. Days
            ' without activities get no row at all.
            Dim T As DataTable = Com.BaseDatos.Tabla("SELECT CAST(to_char(v.FECHA, 'YYYYMMDD') AS integer) AS fecha, COUNT(*) AS numero, " _
                & "COUNT(*) FILTER (WHERE v.ESTADO = 0) AS pendientes, MAX(CASE WHEN v.TIPO = @p3 THEN 1 ELSE 0 END) AS vacaciones " _
                & "FROM Vw_Tarea_Trabajo_Corta v WHERE v.IDCONTRATO = @p0 AND v.ESTADO <> 3 AND v.FECHA >= @p1 AND v.FECHA < @p2 " _
                & "GROUP BY 1 ORDER BY 1", CInt(Com.MiContratoId), Desde, Desde.AddMonths(1), CInt(_Apunte.eCatalogAgenda.Vacaciones))
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The user's activities of day aFecha (yyyyMMdd; 0 or less: today), by hour.
        ''' </summary>
        Public Function GiveListaAgenda(ByVal aToken As String, ByVal aFecha As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pListaAgenda(Com, aFecha))
        End Function

        Public Function GiveListaAgendaSesion(ByVal aIdContrato As Integer, ByVal aFecha As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pListaAgenda(Com, aFecha))
        End Function

        Private Function pListaAgenda(ByVal Com As _Apunte.cComunArea, ByVal aFecha As Integer) As DataSet
            Dim Dia As Date
            If Not pFechaDeEntero(Com, aFecha, Dia) Then Return pResultado("-1", Com.GetWord("¬La fecha no es correcta") & " (" & aFecha & ")")
            ' One whole day, from its midnight to the next, with the same columns as the lists.
            ' Activities without an hour come first.
            Return pDataSet(pActividades(Com, Com.BaseDatos.Tabla(SQL_LISTA & "AND v.FECHA >= @p1 AND v.FECHA < @p2 ORDER BY " & ORDEN_FECHA,
                CInt(Com.MiContratoId), Dia, Dia.AddDays(1))))
        End Function

        ''' <summary>
        ''' An activity with everything the app shows of it: its data, the user's state, mark,
        ''' seen flag and answer, and how many participants, answers and documents it has. Reading
        ''' it marks it as seen by the user.
        ''' </summary>
        Public Function GiveDetalle(ByVal aToken As String, ByVal aIdElemento As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pDetalle(Com, aIdElemento))
        End Function

        Public Function GiveDetalleSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As String, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pDetalle(Com, aIdElemento))
        End Function

        Private Function pDetalle(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As String) As DataSet
            Dim Mensaje As String = String.Empty
            ' pCargarAgenda both loads the activity and checks that the user may see it. Mensaje
            ' says which of the two failed.
            Dim Agenda As _Apunte.cAgenda = pCargarAgenda(Com, aIdElemento, Mensaje)
            If Agenda Is Nothing Then Return pResultado("-1", Mensaje)

            ' Reads one row for the activity with the names of its kind, client, project, contact
            ' and creator joined in. numdocumentos counts the AGENDA_ARCHIVO rows with TIPOORIGEN
            ' 0 whose IDORIGEN is the activity id as text.
            Dim T As DataTable = Com.BaseDatos.Tabla("SELECT a.IDAGENDA AS idagenda, a.TIPO AS tipo, ca.NOMBRE AS nbactividad, a.ASUNTO AS asunto, a.DESCRIPCION AS descripcion, " _
                & "a.OBJETIVO AS objetivo, a.CLAVES AS etiquetas, a.LUGAR AS lugar, " _
                & "CAST(to_char(a.FECHA, 'YYYYMMDD') AS integer) AS fecha, " _
                & "CASE WHEN a.HORA IS NULL THEN -1 ELSE CAST(to_char(a.HORA, 'HH24MI') AS integer) END AS hora, a.DURACIONESTIMADA AS duracionestimada, " _
                & "a.IDCLIENTE AS idcliente, cl.RAZONSOCIAL AS nbcliente, a.IDPROYECTO AS idproyecto, p.NOMBRE AS nbproyecto, " _
                & "a.IDCONTACTO AS idcontacto, TRIM(COALESCE(co.NOMBRE, '') || ' ' || COALESCE(co.APELLIDOS, '')) AS contacto, co.TELEFONO AS telefonocontacto, co.EMAIL AS emailcontacto, " _
                & "a.IDCREADOR AS idcreador, TRIM(COALESCE(cr.NOMBRE, '') || ' ' || COALESCE(cr.APELLIDOS, '')) AS nbcreador, " _
                & "a.IDAGENDAANTERIOR AS idagendaanterior, a.NBFORMULARIO AS nbformulario, a.ANULADA AS anulada, a.FNEW AS fnew, a.FACT AS fact, " _
                & "(SELECT COUNT(*) FROM AGENDA_TRABAJO t WHERE t.IDAGENDA = a.IDAGENDA) AS numparticipantes, " _
                & "(SELECT COUNT(*) FROM AGENDA_RESPUESTA r WHERE r.IDAGENDA = a.IDAGENDA) AS numrespuestas, " _
                & "(SELECT COUNT(*) FROM AGENDA_ARCHIVO f WHERE f.TIPOORIGEN = 0 AND f.IDORIGEN = CAST(a.IDAGENDA AS varchar)) AS numdocumentos " _
                & "FROM AGENDA a LEFT JOIN CATALOGAGENDA ca ON ca.TIPO = a.TIPO LEFT JOIN CLIENTE cl ON cl.IDCLIENTE = a.IDCLIENTE " _
                & "LEFT JOIN PROYECTO p ON p.IDPROYECTO = a.IDPROYECTO LEFT JOIN CONTACTO co ON co.IDCONTACTO = a.IDCONTACTO " _
                & "LEFT JOIN VW_EMPLEADO cr ON cr.IDCONTRATO = a.IDCREADOR WHERE a.IDAGENDA = @p0", CInt(Agenda.IdAgenda))
            ' Makes the filled table writable, so nbactividad can be replaced by its translation
            ' and the user's columns can be added.
            pEditable(T)

            ' The per-user values come from the current user's participant row. Every answered row
            ' gets the same values, and the query filters on the single IDAGENDA.
            Dim Participante As _Apunte.cAgendaTrabajo = Agenda.ParticipanteActual
            Dim Estado As _Apunte.eEstadoActividad = Agenda.EstadoActividad
            T.Columns.Add("estado", GetType(Integer))
            T.Columns.Add("nbestado")
            T.Columns.Add("participo", GetType(Integer))
            T.Columns.Add("modo", GetType(Integer))
            T.Columns.Add("visto", GetType(Integer))
            T.Columns.Add("marca", GetType(Integer))
            T.Columns.Add("confirmado", GetType(Integer))
            For Each R As DataRow In T.Rows
                R("nbactividad") = Com.GetWord(Convert.ToString(R("nbactividad")))
                R("estado") = CInt(Estado)
                R("nbestado") = Com.GetWord(_Apunte.cAgenda.strXEstadoActividad(Estado))
                ' participo tells whether the user is among the participants, rather than seeing
                ' the activity only as its creator or as a super administrator.
                R("participo") = If(pParticipa(Com, Agenda), 1, 0)
                R("modo") = CInt(Participante.Modo)
                R("visto") = If(Participante.Visto, 1, 0)
                R("marca") = If(Agenda.Marca, 1, 0)
                R("confirmado") = Participante.Confirmado
            Next
            ' The activity is marked as seen only after the row is built, so visto in this answer
            ' still shows whether the user had read it before this call.
            _Apunte.cAgenda.CambiarVisto(Agenda.IdAgenda, Com)
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The data of one record for a screen of the app: aTipoPantalla "agenda" (or "actividad",
        ''' "detalle": as Detalle), "cliente", "proyecto", "contacto" or "empleado" (or
        ''' "participante", "usuario"), and its id.
        ''' </summary>
        Public Function GiveDatos(ByVal aToken As String, ByVal aTipoPantalla As String, ByVal aId As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pDatos(Com, aTipoPantalla, aId))
        End Function

        Public Function GiveDatosSesion(ByVal aIdContrato As Integer, ByVal aTipoPantalla As String, ByVal aId As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pDatos(Com, aTipoPantalla, aId))
        End Function

        Private Function pDatos(ByVal Com As _Apunte.cComunArea, ByVal aTipoPantalla As String, ByVal aId As Integer) As DataSet
            Dim T As DataTable
            ' Matched after trimming and lower-casing, so " Cliente " selects the client query. A
            ' null kind counts as empty and falls to the unknown-kind answer.
            Select Case If(aTipoPantalla, String.Empty).Trim().ToLowerInvariant()
                Case "agenda", "actividad", "detalle"
                    ' Goes through pDetalle, which checks access and marks the activity seen. The
                    ' other kinds only read the record by its id.
                    Return pDetalle(Com, aId.ToString())
                Case "cliente"
                    T = Com.BaseDatos.Tabla("SELECT cl.IDCLIENTE AS idcliente, cl.RAZONSOCIAL AS razonsocial, cl.ACTIVO AS activo, " _
                        & "(SELECT COUNT(*) FROM PROYECTO p WHERE p.IDCLIENTE = cl.IDCLIENTE AND p.ACTIVO <> 0) AS numproyectos, " _
                        & "(SELECT COUNT(*) FROM CONTACTO co WHERE co.IDCLIENTE = cl.IDCLIENTE) AS numcontactos " _
                        & "FROM CLIENTE cl WHERE cl.IDCLIENTE = @p0", aId)
                Case "proyecto"
                    T = Com.BaseDatos.Tabla("SELECT p.IDPROYECTO AS idproyecto, p.NOMBRE AS nombre, p.IDCLIENTE AS idcliente, cl.RAZONSOCIAL AS nbcliente, p.ACTIVO AS activo " _
                        & "FROM PROYECTO p LEFT JOIN CLIENTE cl ON cl.IDCLIENTE = p.IDCLIENTE WHERE p.IDPROYECTO = @p0", aId)
                Case "contacto"
                    T = Com.BaseDatos.Tabla("SELECT co.IDCONTACTO AS idcontacto, co.NOMBRE AS nombre, co.APELLIDOS AS apellidos, co.CARGO AS cargo, co.TELEFONO AS telefono, " _
                        & "co.EMAIL AS email, co.IDCLIENTE AS idcliente, cl.RAZONSOCIAL AS nbcliente " _
                        & "FROM CONTACTO co LEFT JOIN CLIENTE cl ON cl.IDCLIENTE = co.IDCLIENTE WHERE co.IDCONTACTO = @p0", aId)
                Case "empleado", "participante", "usuario"
                    T = Com.BaseDatos.Tabla("SELECT e.IDCONTRATO AS idcontrato, e.NOMBRE AS nombre, e.APELLIDOS AS apellidos, e.NBALIAS AS alias, e.EMAIL AS email, " _
                        & "e.NBAREA AS area, e.NBPUESTO AS puesto, e.ZONAHORARIA AS zonahoraria, e.ACTIVO AS activo " _
                        & "FROM VW_EMPLEADO e WHERE e.IDCONTRATO = @p0", aId)
                Case Else
                    Return pResultado("-1", Com.GetWord("¬Tipo de pantalla desconocido") & " (" & aTipoPantalla & ")")
            End Select
            ' A query that finds no record is answered "-1", naming the kind and id asked for.
            If T.Rows.Count = 0 Then Return pResultado("-1", Com.GetWord("¬No existe") & " (" & aTipoPantalla & " " & aId & ")")
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The table of data of element aIdElemento: the query of MOVIL_CONSULTA for it, run with
        ''' the parameters of aDatosXML (&lt;parametro&gt;&lt;nombre/&gt;&lt;valor/&gt;&lt;/parametro&gt;,
        ''' each written @nombre in the query) and @idcontrato, the user's contract. aCom is the
        ''' session's common area; without it the database of aCadCon is opened for aIdContrato.
        ''' </summary>
        Public Function GiveObtenerTablaDatos(ByVal aCom As _Apunte.cComunArea, ByVal aIdElemento As String, ByVal aDatosXML As String, ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            ' When aCom is given, it is used as the session's area and left open. Without it, a
            ' database is opened on aCadCon for this call and closed afterwards.
            Return pConContrato(aCadCon, aIdContrato, aCom,
                Function(Com As _Apunte.cComunArea) As DataSet
                    ' The stored SQL is looked up by the trimmed element id. When no query is
                    ' stored, the answer is "-1".
                    Dim Consulta As Object = Com.BaseDatos.Escalar("SELECT SQL FROM MOVIL_CONSULTA WHERE IDELEMENTO = @p0", If(aIdElemento, String.Empty).Trim())
                    If Consulta Is Nothing Then Return pResultado("-1", Com.GetWord("¬No existe") & " (" & aIdElemento & ")")

                    ' Names compare without case, so <nombre>Fecha</nombre> feeds @fecha in the
                    ' stored query.
                    Dim Parametros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    If Not String.IsNullOrEmpty(aDatosXML) AndAlso aDatosXML.Trim() <> String.Empty Then
                        Dim Doc As New XmlDocument()
                        ' With no resolver, the document is loaded without fetching any external
                        ' DTD or entity it refers to.
                        Doc.XmlResolver = Nothing
                        Doc.LoadXml(aDatosXML)
                        ' Every parametro element anywhere below the root is read. One without
                        ' nombre is skipped, one without valor gives Nothing, and a name given
                        ' twice keeps the later value.
                        For Each Parametro As XmlElement In Doc.DocumentElement.GetElementsByTagName("parametro")
                            Dim Nombres As XmlNodeList = Parametro.GetElementsByTagName("nombre")
                            Dim Valores As XmlNodeList = Parametro.GetElementsByTagName("valor")
                            If Nombres.Count = 0 Then Continue For
                            Parametros(Nombres(0).InnerText.Trim()) = If(Valores.Count = 0, Nothing, Valores(0).InnerText)
                        Next
                    End If
                    ' Set after the XML is read, so a parametro named idcontrato cannot replace
                    ' the user's own contract.
                    Parametros("idcontrato") = CInt(Com.MiContratoId)

                    Dim Indices As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                    Dim Argumentos As New List(Of Object)
                    ' Each distinct name becomes the next @pN in order of first use. "x = @id AND
                    ' y = @Fecha AND z = @ID" becomes "x = @p0 AND y = @p1 AND z = @p0", with the
                    ' arguments [value of id, value of Fecha]. A name with no value in Parametros
                    ' binds Nothing.
                    Dim Sql As String = ParametroConNombre.Replace(CStr(Consulta),
                        Function(M As Match) As String
                            Dim Nombre As String = M.Groups(1).Value
                            Dim Indice As Integer
                            If Not Indices.TryGetValue(Nombre, Indice) Then
                                Indice = Argumentos.Count
                                Indices(Nombre) = Indice
                                Dim Valor As Object = Nothing
                                Parametros.TryGetValue(Nombre, Valor)
                                Argumentos.Add(Valor)
                            End If
                            Return "@p" & Indice
                        End Function)
                    ' The argument list is in @p0, @p1 ... order, the same positional convention
                    ' every other call to Tabla in this class follows.
                    Return pDataSet(Com.BaseDatos.Tabla(Sql, Argumentos.ToArray()))
                End Function)
        End Function

        ''' <summary>
        ''' The tabs of the app the user sees, in order: id, key and name.
        ''' </summary>
        Public Function GivePestanas(ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, AddressOf pPestanas)
        End Function

        Public Function GivePestanasSesion(ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, AddressOf pPestanas)
        End Function

        ''' <summary>
        ''' Tabs keep the order of Pestanas. The key builds the option name: key CLIENTES checks
        ''' MOVIL_PESTANA_CLIENTES. idpestana is made an integer before any row is added.
        ''' </summary>
        Private Function pPestanas(ByVal Com As _Apunte.cComunArea) As DataSet
            Dim T As DataTable = pNuevaTabla("idpestana", "clave", "nombre")
            pEnteras(T, "idpestana")
            For Each P As String() In Pestanas
                If Com.EsVisible("MOVIL_PESTANA_" & P(1)) Then T.Rows.Add(CInt(P(0)), P(1), Com.GetWord(P(2)))
            Next
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The phases of activity aIdAgenda: the chain of activities that it follows and that
        ''' follow it (IDAGENDAANTERIOR), in order, each with its state (pending while a
        ''' participant who is not notified has not finished it) and which one was asked for.
        ''' </summary>
        Public Function GiveFases(ByVal aIdAgenda As Integer, ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Mensaje As String = String.Empty
                    ' The asked activity must load and be visible to the user. pFases then lists
                    ' the whole chain around it.
                    If pCargarAgenda(Com, aIdAgenda.ToString(), Mensaje) Is Nothing Then Return pResultado("-1", Mensaje)
                    Return pFases(Com, aIdAgenda)
                End Function)
        End Function

        Public Function GiveFasesSesion(ByVal aIdAgenda As Integer, ByVal aCadCon As String) As String
            ' The contract comes from the web session's common area, and 0 is passed when the
            ' session has none. A new database is opened on aCadCon either way.
            Dim ComSesion As _Apunte.cComunArea = TryCast(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
            Return pConContrato(aCadCon, If(ComSesion Is Nothing, 0, CInt(ComSesion.MiContratoId)), Nothing,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Mensaje As String = String.Empty
                    If pCargarAgenda(Com, aIdAgenda.ToString(), Mensaje) Is Nothing Then Return pResultado("-1", Mensaje)
                    Return pFases(Com, aIdAgenda)
                End Function)
        End Function

        Private Function pFases(ByVal Com As _Apunte.cComunArea, ByVal aIdAgenda As Integer) As DataSet
            ' anteriores walks back through IDAGENDAANTERIOR at levels 0, -1, -2 and so on.
            ' siguientes walks forward to the activities that name the current one as previous, at
            ' levels 1, 2 and so on. The ±1000 bounds stop the recursion if the links ever form a
            ' loop, and UNION merges the asked activity, which both walks return at level 0.
            ' Example: C follows B, which follows A, and B is asked for. Then A is at -1, B at 0
            ' and C at 1, giving fases 1, 2, 3 with actual 1 on B. Activities at the same level
            ' are ordered by date, then id.
            Dim T As DataTable = Com.BaseDatos.Tabla("WITH RECURSIVE anteriores (IDAGENDA, IDAGENDAANTERIOR, NIVEL) AS (" _
                & "SELECT IDAGENDA, IDAGENDAANTERIOR, 0 FROM AGENDA WHERE IDAGENDA = @p0 " _
                & "UNION ALL SELECT a.IDAGENDA, a.IDAGENDAANTERIOR, x.NIVEL - 1 FROM AGENDA a INNER JOIN anteriores x ON a.IDAGENDA = x.IDAGENDAANTERIOR WHERE x.NIVEL > -1000), " _
                & "siguientes (IDAGENDA, NIVEL) AS (" _
                & "SELECT IDAGENDA, 0 FROM AGENDA WHERE IDAGENDA = @p0 " _
                & "UNION ALL SELECT a.IDAGENDA, x.NIVEL + 1 FROM AGENDA a INNER JOIN siguientes x ON a.IDAGENDAANTERIOR = x.IDAGENDA WHERE x.NIVEL < 1000), " _
                & "cadena AS (SELECT IDAGENDA, NIVEL FROM anteriores UNION SELECT IDAGENDA, NIVEL FROM siguientes) " _
                & "SELECT CAST(ROW_NUMBER() OVER (ORDER BY c.NIVEL, a.FECHA, a.IDAGENDA) AS integer) AS fase, a.IDAGENDA AS idagenda, a.TIPO AS tipo, ca.NOMBRE AS nbactividad, a.ASUNTO AS asunto, " _
                & "CAST(to_char(a.FECHA, 'YYYYMMDD') AS integer) AS fecha, " _
                & "CASE WHEN a.HORA IS NULL THEN -1 ELSE CAST(to_char(a.HORA, 'HH24MI') AS integer) END AS hora, " _
                & "CASE WHEN a.ANULADA <> 0 THEN 3 " _
                & "WHEN EXISTS (SELECT 1 FROM AGENDA_TRABAJO t WHERE t.IDAGENDA = a.IDAGENDA AND t.MODO <> 1 AND t.MINUTOS <= 0) THEN 0 ELSE 1 END AS estado, " _
                & "CASE WHEN a.IDAGENDA = @p0 THEN 1 ELSE 0 END AS actual " _
                & "FROM cadena c INNER JOIN AGENDA a ON a.IDAGENDA = c.IDAGENDA LEFT JOIN CATALOGAGENDA ca ON ca.TIPO = a.TIPO " _
                & "ORDER BY c.NIVEL, a.FECHA, a.IDAGENDA", aIdAgenda)
            ' An existing activity always yields its own row at level 0, so an empty table means
            ' it was not found.
            If T.Rows.Count = 0 Then Return pResultado("-1", Com.GetWord("¬No existe la actividad") & " (" & aIdAgenda & ")")
            ' estado is computed in the SQL: 3 when ANULADA is set, 0 while any participant with
            ' MODO other than 1 has no minutes, and 1 otherwise. pActividades turns it into
            ' nbestado.
            Return pDataSet(pActividades(Com, T))
        End Function

        ''' <summary>
        ''' The participants of activity aIdElemento, by name: contract, name, mode, state, minutes
        ''' spent, seen flag, answer to a meeting, who added them and whether they created it.
        ''' </summary>
        Public Function GiveParticipantes(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pParticipantes(Com, aIdElemento))
        End Function

        ''' <summary>
        ''' With the caller's session area as aCom, that area is used and left open. Otherwise a
        ''' database is opened on aCadCon for the call.
        ''' </summary>
        Public Function GiveParticipantesSesion(ByVal aCom As _Apunte.cComunArea, ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, aCom, Function(Com As _Apunte.cComunArea) pParticipantes(Com, aIdElemento))
        End Function

        Private Function pParticipantes(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer) As DataSet
            Dim Mensaje As String = String.Empty
            Dim Agenda As _Apunte.cAgenda = pCargarAgenda(Com, aIdElemento.ToString(), Mensaje)
            If Agenda Is Nothing Then Return pResultado("-1", Mensaje)
            Dim T As DataTable = pNuevaTabla("idcontrato", "nombre", "modo", "nbestado", "minutos", "visto", "confirmado", "idquienincorpora", "nbquienincorpora", "creador")
            pEnteras(T, "idcontrato", "modo", "minutos", "visto", "confirmado", "idquienincorpora", "creador")
            ' The creator's contract id is compared as text with each participant's, so creador is
            ' 1 on the creator's own row.
            Dim IdCreador As String = Agenda.Creador.IDContrato
            ' The participants come already ordered by name. idquienincorpora is NULL when no
            ' adder is recorded, while nbquienincorpora is passed as the participant holds it.
            For Each P As _Apunte.cAgendaTrabajo In Agenda.Participantes_OrdenadaXNombre(False).Values
                T.Rows.Add(CInt(P.ContratoId), P.ParticipanteNombreCompleto, CInt(P.Modo), P.ActividadNb, P.Minutos, If(P.Visto, 1, 0), P.Confirmado,
                           If(P.IdContratoQuienIncorpora = String.Empty, CObj(DBNull.Value), CObj(CInt(P.IdContratoQuienIncorpora))), P.QuienIncorporaNombreCompleto, If(P.ContratoId = IdCreador, 1, 0))
            Next
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' What the user sees of activity aIdElemento: whether the activity, and which of its
        ''' sections (participants, answers, documents, phases: options MOVIL_PARTICIPANTES,
        ''' MOVIL_RESPUESTAS, MOVIL_DOCUMENTOS, MOVIL_FASES of SYS_VISIBILIDAD), and whether they
        ''' may answer in it.
        ''' </summary>
        Public Function GiveVisibilidad(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pVisibilidad(Com, aIdElemento))
        End Function

        Public Function GiveVisibilidadSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pVisibilidad(Com, aIdElemento))
        End Function

        Private Function pVisibilidad(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer) As DataSet
            ' Loads without pCargarAgenda, so an activity the user may not see answers visible 0
            ' with every section 0, instead of an error.
            Dim Agenda As New _Apunte.cAgenda(Com)
            If Not Agenda.LoadXId(aIdElemento.ToString()) Then Return pResultado("-1", Agenda.UltimoError)
            Dim Visible As Boolean = pPuedeVer(Com, Agenda)
            ' The activity has phases when it is a process, or when it is linked either way: it
            ' has a previous activity, or some activity names it as previous.
            Dim TieneFases As Boolean = Agenda.EsProceso OrElse
                CInt(Com.BaseDatos.Escalar("SELECT COUNT(*) FROM AGENDA WHERE (IDAGENDA = @p0 AND IDAGENDAANTERIOR IS NOT NULL) OR IDAGENDAANTERIOR = @p0", aIdElemento)) > 0
            Dim T As DataTable = pNuevaTabla("idagenda", "visible", "participantes", "respuestas", "documentos", "fases", "responder")
            pEnteras(T, "idagenda", "visible", "participantes", "respuestas", "documentos", "fases", "responder")
            ' Every section needs the activity itself visible plus its own SYS_VISIBILIDAD option.
            ' responder needs only visibility and a state other than Anulada, and depends on no
            ' option.
            T.Rows.Add(aIdElemento, pUno(Visible),
                       pUno(Visible AndAlso Com.EsVisible("MOVIL_PARTICIPANTES")),
                       pUno(Visible AndAlso Com.EsVisible("MOVIL_RESPUESTAS")),
                       pUno(Visible AndAlso Com.EsVisible("MOVIL_DOCUMENTOS")),
                       pUno(Visible AndAlso TieneFases AndAlso Com.EsVisible("MOVIL_FASES")),
                       pUno(Visible AndAlso Agenda.EstadoActividad <> _Apunte.eEstadoActividad.Anulada))
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The user's notifications: activities not read (numero), requests for an answer waiting
        ''' for them (solicitudes), and both together (total).
        ''' </summary>
        Public Function GiveNumeroNotificaciones(ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, AddressOf pNumeroNotificaciones)
        End Function

        Public Function GiveNumeroNotificacionesSesion(ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, AddressOf pNumeroNotificaciones)
        End Function

        Private Function pNumeroNotificaciones(ByVal Com As _Apunte.cComunArea) As DataSet
            ' Both counts come from one query. solicitudes counts the requests in which the user
            ' is the one asked (IDPERSEGUIDO), on activities not cancelled, and total is their sum
            ' computed in the outer select.
            Return pDataSet(Com.BaseDatos.Tabla("SELECT x.numero, x.solicitudes, x.numero + x.solicitudes AS total FROM (SELECT " _
                & "(SELECT COUNT(*) FROM Vw_Tarea_Trabajo_Corta v WHERE v.IDCONTRATO = @p0 AND v.VISTO = 0 AND v.ESTADO <> 3) AS numero, " _
                & "(SELECT COUNT(*) FROM AGENDA_SOLICITUDRESPUESTA s INNER JOIN AGENDA a ON a.IDAGENDA = s.IDAGENDA WHERE s.IDPERSEGUIDO = @p0 AND a.ANULADA = 0) AS solicitudes) x",
                CInt(Com.MiContratoId)))
        End Function

#End Region

#Region " Agenda actions "

        ''' <summary>
        ''' Runs action aAccion (eAccion) on activity aIdElemento for the user. resultado "1", or
        ''' "0" with the reason when the user may not.
        ''' </summary>
        Public Function EjecAccion(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aAccion As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pEjecAccion(Com, aIdElemento, aAccion))
        End Function

        Public Function EjecAccionSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aAccion As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pEjecAccion(Com, aIdElemento, aAccion))
        End Function

        Private Function pEjecAccion(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer, ByVal aAccion As Integer) As DataSet
            Dim Mensaje As String = String.Empty
            Dim Agenda As New _Apunte.cAgenda(Com)
            ' A failed load answers "-1". A refusal by pPuedeEjecutar answers "0" with the same
            ' reason that GiveConsultarAccion and GiveBoton report, so the app's buttons and the
            ' actions agree.
            If Not Agenda.LoadXId(aIdElemento.ToString()) Then Return pResultado("-1", Agenda.UltimoError)
            If Not pPuedeEjecutar(Com, Agenda, aAccion, Mensaje) Then Return pResultado("0", Mensaje)

            ' pPuedeEjecutar has already required participation for every action except Anular,
            ' and Anular does not use this row.
            Dim Participante As _Apunte.cAgendaTrabajo = Agenda.ParticipanteActual
            Select Case CType(aAccion, eAccion)
                Case eAccion.Finalizar
                    ' Finishing records minutes on the user's participant row: the estimated
                    ' duration, else the kind's predefined minutes, and never less than 1. A
                    ' participant with 0 minutes is what pFases counts as not finished. With an
                    ' estimate of 0 and a predefined 0, 1 minute is still recorded.
                    Dim Minutos As Integer = CInt(Agenda.DuracionEstimada)
                    If Minutos <= 0 Then Minutos = New _Apunte.cCatalogAgenda(Com.BaseDatos).MinutosPredefinidosXtipo(Agenda.Tipo)
                    Participante.Minutos = Math.Max(1, Minutos)
                    Participante.Update()
                Case eAccion.Reabrir
                    ' Reopening clears the minutes, and a notified participant becomes normal, so
                    ' by pFases' rule the activity is pending for them again.
                    Participante.Minutos = 0
                    If Participante.Modo = _Apunte.eModoAgenda.Informado Then Participante.Modo = _Apunte.eModoAgenda.Normal
                    Participante.Update()
                Case eAccion.MarcarSeguimiento, eAccion.QuitarSeguimiento
                    ' The follow mark belongs to the activity and is changed through
                    ' CambiarMarcaSeguimiento. The Boolean is True only for MarcarSeguimiento.
                    _Apunte.cAgenda.CambiarMarcaSeguimiento(Agenda.IdAgenda, aAccion = eAccion.MarcarSeguimiento, Com)
                Case eAccion.MarcarInformativa
                    Participante.Modo = _Apunte.eModoAgenda.Informado
                    Participante.Update()
                Case eAccion.MarcarLeida
                    _Apunte.cAgenda.CambiarVisto(Agenda.IdAgenda, Com)
                Case eAccion.MarcarNoLeida
                    Participante.MarcarcomoVisto(False)
                Case eAccion.Asistire, eAccion.NoAsistire
                    ' The meeting answer is written directly on the user's own AGENDA_TRABAJO row:
                    ' 1 for Asistire, 0 for NoAsistire. Rows created by pCrearAgenda start at -1,
                    ' so both buttons stay open until one is chosen.
                    Com.BaseDatos.Ejecutar("UPDATE AGENDA_TRABAJO SET CONFIRMADO = @p0 WHERE IDAGENDA = @p1 AND IDCONTRATO = @p2",
                        If(aAccion = eAccion.Asistire, 1, 0), CInt(Agenda.IdAgenda), CInt(Com.MiContratoId))
                Case eAccion.Anular
                    ' ANULADA is set with a direct UPDATE rather than through the loaded object.
                    ' pFases reports such an activity as estado 3.
                    Com.BaseDatos.Ejecutar("UPDATE AGENDA SET ANULADA = 1 WHERE IDAGENDA = @p0", CInt(Agenda.IdAgenda))
                    Agenda.CambiarANoVistoRestoDeParticipantes(True, False, True)
            End Select
            ' Only the actions that change the activity or the user's part in it update its
            ' modification date. Follow marks and read marks leave the date as it was.
            Select Case CType(aAccion, eAccion)
                Case eAccion.Finalizar, eAccion.Reabrir, eAccion.MarcarInformativa, eAccion.Asistire, eAccion.NoAsistire, eAccion.Anular
                    Agenda.Actualizar_FechaDeActualizacion()
            End Select
            Return pResultado("1", String.Empty)
        End Function

        ''' <summary>
        ''' Whether the user may run action aAccion on activity aIdElemento: resultado "1", or "0"
        ''' with the reason.
        ''' </summary>
        Public Function GiveConsultarAccion(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aAccion As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pConsultarAccion(Com, aIdElemento, aAccion))
        End Function

        Public Function GiveConsultarAccionSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aAccion As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pConsultarAccion(Com, aIdElemento, aAccion))
        End Function

        ''' <summary>
        ''' Runs the same check as EjecAccion without acting: "1", "0" with the reason, or "-1" when
        ''' the activity does not load.
        ''' </summary>
        Private Function pConsultarAccion(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer, ByVal aAccion As Integer) As DataSet
            Dim Agenda As New _Apunte.cAgenda(Com)
            If Not Agenda.LoadXId(aIdElemento.ToString()) Then Return pResultado("-1", Agenda.UltimoError)
            Dim Mensaje As String = String.Empty
            If pPuedeEjecutar(Com, Agenda, aAccion, Mensaje) Then Return pResultado("1", String.Empty)
            Return pResultado("0", Mensaje)
        End Function

        ''' <summary>
        ''' The buttons of activity aIdElemento: every action with its name, whether the user may
        ''' run it now (habilitado) and why not (mensaje).
        ''' </summary>
        Public Function GiveBoton(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pBoton(Com, aIdElemento))
        End Function

        Public Function GiveBotonSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pBoton(Com, aIdElemento))
        End Function

        Private Function pBoton(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer) As DataSet
            Dim Agenda As New _Apunte.cAgenda(Com)
            If Not Agenda.LoadXId(aIdElemento.ToString()) Then Return pResultado("-1", Agenda.UltimoError)
            ' Answers one row per eAccion value, each with pPuedeEjecutar's verdict and reason,
            ' evaluated against the same loaded activity.
            Dim T As DataTable = pNuevaTabla("idaccion", "nombre", "habilitado", "mensaje")
            pEnteras(T, "idaccion", "habilitado")
            For Each Accion As eAccion In [Enum].GetValues(GetType(eAccion))
                Dim Mensaje As String = String.Empty
                Dim Puede As Boolean = pPuedeEjecutar(Com, Agenda, CInt(Accion), Mensaje)
                T.Rows.Add(CInt(Accion), Com.GetWord(pNombreAccion(Accion)), pUno(Puede), Mensaje)
            Next
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' Case Else gives the Anular name. pBoton passes only values from Enum.GetValues, so in
        ''' practice Else is reached only by Anular.
        ''' </summary>
        Private Shared Function pNombreAccion(ByVal aAccion As eAccion) As String
            Select Case aAccion
                Case eAccion.Finalizar : Return "¬Finalizar"
                Case eAccion.Reabrir : Return "¬Reabrir"
                Case eAccion.MarcarSeguimiento : Return "¬Marcar para seguimiento"
                Case eAccion.QuitarSeguimiento : Return "¬Quitar seguimiento"
                Case eAccion.MarcarInformativa : Return "¬Marcar como informativa"
                Case eAccion.MarcarLeida : Return "¬Marcar como leída"
                Case eAccion.MarcarNoLeida : Return "¬Marcar como no leída"
                Case eAccion.Asistire : Return "¬Asistiré"
                Case eAccion.NoAsistire : Return "¬No asistiré"
                Case Else : Return "¬Anular"
            End Select
        End Function

        ''' <summary>
        ''' Whether the user may run aAccion on aAgenda now; Mensaje says why not. Cancelling is for
        ''' its creator (or a super administrator); every other action for its participants, and
        ''' only those that make sense in the activity's state.
        ''' </summary>
        Private Function pPuedeEjecutar(ByVal Com As _Apunte.cComunArea, ByVal Agenda As _Apunte.cAgenda, ByVal aAccion As Integer, ByRef Mensaje As String) As Boolean
            ' The checks run in this order, and the first failure names the reason: undefined
            ' action, no access, cancelled activity, then Anular's creator rule, then
            ' participation, then the action's own state rule.
            Mensaje = String.Empty
            ' Enum.IsDefined rejects integers outside eAccion, such as 0 or 11, before any cast is
            ' made.
            If Not [Enum].IsDefined(GetType(eAccion), aAccion) Then
                Mensaje = Com.GetWord("¬La acción no existe") & " (" & aAccion & ")"
                Return False
            End If
            If Not pPuedeVer(Com, Agenda) Then
                Mensaje = Com.GetWord("¬No tiene acceso a la actividad")
                Return False
            End If
            Dim Accion As eAccion = CType(aAccion, eAccion)
            Dim Estado As _Apunte.eEstadoActividad = Agenda.EstadoActividad
            If Estado = _Apunte.eEstadoActividad.Anulada Then
                Mensaje = Com.GetWord("¬La actividad está anulada")
                Return False
            End If
            If Accion = eAccion.Anular Then
                ' Anular skips the participation check, so a creator who does not take part may
                ' still cancel. The creator's id is compared as text with the user's contract.
                If Agenda.Creador.IDContrato = CInt(Com.MiContratoId).ToString() OrElse Com.SUPERADMINISTRADOR Then Return True
                Mensaje = Com.GetWord("¬Sólo quien creó la actividad puede anularla")
                Return False
            End If
            If Not pParticipa(Com, Agenda) Then
                Mensaje = Com.GetWord("¬No participa en la actividad")
                Return False
            End If

            Dim P As _Apunte.cAgendaTrabajo = Agenda.ParticipanteActual
            Dim Puede As Boolean
            ' There is no Case Else, so Puede stays False for an action without a rule. Finalizar
            ' opens only from Pendiente, and Reabrir only from Finalizada or Informativa. Each
            ' follow, read or meeting pair is open only in the state its counterpart leaves.
            Select Case Accion
                Case eAccion.Finalizar : Puede = Estado = _Apunte.eEstadoActividad.Pendiente
                Case eAccion.Reabrir : Puede = Estado = _Apunte.eEstadoActividad.Finalizada OrElse Estado = _Apunte.eEstadoActividad.Informativa
                Case eAccion.MarcarSeguimiento : Puede = Not Agenda.Marca
                Case eAccion.QuitarSeguimiento : Puede = Agenda.Marca
                Case eAccion.MarcarInformativa : Puede = P.Modo <> _Apunte.eModoAgenda.Informado AndAlso Agenda.PuedoModificarAlParticipante(P)
                Case eAccion.MarcarLeida : Puede = Not P.Visto
                Case eAccion.MarcarNoLeida : Puede = P.Visto
                ' Meeting answers apply only to activities of kind Reunion. Confirmado -1, meaning
                ' no answer yet, leaves both open.
                Case eAccion.Asistire : Puede = Agenda.Tipo = _Apunte.eCatalogAgenda.Reunion AndAlso P.Confirmado <> 1
                Case eAccion.NoAsistire : Puede = Agenda.Tipo = _Apunte.eCatalogAgenda.Reunion AndAlso P.Confirmado <> 0
            End Select
            If Not Puede Then Mensaje = Com.GetWord("¬La acción no está disponible para la actividad")
            Return Puede
        End Function

        ''' <summary>
        ''' Stores the user's answer aTexto in activity aIdAgenda (new to every other participant;
        ''' the requests for an answer made to the user are answered). aFecha, when the app says
        ''' when it was written (and it is not in the future), is its time. resultado "1".
        ''' </summary>
        Public Function Respuesta(ByVal aToken As String, ByVal aIdAgenda As String, ByVal aFecha As String, ByVal aTexto As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pRespuesta(Com, aIdAgenda, aFecha, aTexto))
        End Function

        Public Function RespuestaSesion(ByVal aIdContrato As Integer, ByVal aIdAgenda As String, ByVal aFecha As String, ByVal aTexto As String, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pRespuesta(Com, aIdAgenda, aFecha, aTexto))
        End Function

        Private Function pRespuesta(ByVal Com As _Apunte.cComunArea, ByVal aIdAgenda As String, ByVal aFecha As String, ByVal aTexto As String) As DataSet
            Dim Mensaje As String = String.Empty
            Dim Agenda As _Apunte.cAgenda = pCargarAgenda(Com, aIdAgenda, Mensaje)
            If Agenda Is Nothing Then Return pResultado("-1", Mensaje)
            ' A cancelled activity and blank text are answered "0" rather than "-1", as refusals
            ' of a request that was well formed.
            If Agenda.EstadoActividad = _Apunte.eEstadoActividad.Anulada Then Return pResultado("0", Com.GetWord("¬La actividad está anulada"))
            If String.IsNullOrEmpty(aTexto) OrElse aTexto.Trim() = String.Empty Then Return pResultado("0", Com.GetWord("¬La respuesta está vacía"))

            Agenda.AddRespuesta(aTexto, True, False)
            Dim Cuando As Date
            ' The stored time is replaced only when aFecha parses with FormatosFecha and is not
            ' after the database's current time. Then the user's newest answer in this activity
            ' (the highest IDRESPUESTA) gets that time. A future or unreadable aFecha is ignored,
            ' and the answer still succeeds.
            If pFechaDeTexto(aFecha, Cuando) AndAlso Cuando <= Com.BaseDatos.Now() Then
                Com.BaseDatos.Ejecutar("UPDATE AGENDA_RESPUESTA SET FECHAHORA = @p0 WHERE IDRESPUESTA = " _
                    & "(SELECT MAX(IDRESPUESTA) FROM AGENDA_RESPUESTA WHERE IDAGENDA = @p1 AND IDCONTRATO = @p2)",
                    Cuando, CInt(Agenda.IdAgenda), CInt(Com.MiContratoId))
            End If
            Return pResultado("1", String.Empty)
        End Function

        ''' <summary>
        ''' The answers of activity aIdAgenda, oldest first: who, when and what, and whether it is
        ''' the user's own.
        ''' </summary>
        Public Function GiveRespuestasAgenda(ByVal aIdAgenda As Integer, ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pRespuestasAgenda(Com, aIdAgenda))
        End Function

        Public Function GiveRespuestasAgendaSesion(ByVal aCom As _Apunte.cComunArea, ByVal aIdAgenda As Integer, ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, aCom, Function(Com As _Apunte.cComunArea) pRespuestasAgenda(Com, aIdAgenda))
        End Function

        Private Function pRespuestasAgenda(ByVal Com As _Apunte.cComunArea, ByVal aIdAgenda As Integer) As DataSet
            Dim Mensaje As String = String.Empty
            If pCargarAgenda(Com, aIdAgenda.ToString(), Mensaje) Is Nothing Then Return pResultado("-1", Mensaje)
            ' @p1 is the user's contract, so propia marks their own answers. Answers with the same
            ' FECHAHORA are ordered by id.
            Return pDataSet(Com.BaseDatos.Tabla("SELECT r.IDRESPUESTA AS idrespuesta, r.IDCONTRATO AS idcontrato, " _
                & "TRIM(COALESCE(e.NOMBRE, '') || ' ' || COALESCE(e.APELLIDOS, '')) AS nombre, r.FECHAHORA AS fechahora, " _
                & "CAST(to_char(r.FECHAHORA, 'YYYYMMDD') AS integer) AS fecha, CAST(to_char(r.FECHAHORA, 'HH24MI') AS integer) AS hora, r.TEXTO AS texto, " _
                & "CASE WHEN r.IDCONTRATO = @p1 THEN 1 ELSE 0 END AS propia " _
                & "FROM AGENDA_RESPUESTA r LEFT JOIN VW_EMPLEADO e ON e.IDCONTRATO = r.IDCONTRATO " _
                & "WHERE r.IDAGENDA = @p0 ORDER BY r.FECHAHORA, r.IDRESPUESTA", aIdAgenda, CInt(Com.MiContratoId)))
        End Function

        ''' <summary>
        ''' Creates an activity of kind aTipo on aFecha (yyyyMMdd) at aHora (HHmm; less than 0: no
        ''' hour), aDuracion long (minutes, or "h:mm"; empty: the kind's predefined minutes), of
        ''' project aProyecto (0: none; it brings its client), about aAsunto, at aLugar, with
        ''' aDescripcion. The user creates it and takes part. With aOrigen (an activity) it follows
        ''' that one, with its client, project and participants. resultado = the new id.
        ''' </summary>
        Public Function GivecrearAgenda(ByVal aFecha As Integer, ByVal aHora As Integer, ByVal aDuracion As String, ByVal aProyecto As Integer, ByVal aToken As String, ByVal aAsunto As String, ByVal aLugar As String, ByVal aDescripcion As String, ByVal aTipo As Integer, ByVal aOrigen As Integer, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pCrearAgenda(Com, aFecha, aHora, aDuracion, aProyecto, aAsunto, aLugar, aDescripcion, aTipo, aOrigen))
        End Function

        Public Function GivecrearAgendaSesion(ByVal aFecha As Integer, ByVal aHora As Integer, ByVal aDuracion As String, ByVal aProyecto As Integer, ByVal aIdContrato As Integer, ByVal aAsunto As String, ByVal aLugar As String, ByVal aDescripcion As String, ByVal aTipo As Integer, ByVal aOrigen As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pCrearAgenda(Com, aFecha, aHora, aDuracion, aProyecto, aAsunto, aLugar, aDescripcion, aTipo, aOrigen))
        End Function

        Private Function pCrearAgenda(ByVal Com As _Apunte.cComunArea, ByVal aFecha As Integer, ByVal aHora As Integer, ByVal aDuracion As String, ByVal aProyecto As Integer, ByVal aAsunto As String, ByVal aLugar As String, ByVal aDescripcion As String, ByVal aTipo As Integer, ByVal aOrigen As Integer) As DataSet
            Dim BD As _Comunes.cbasedatos = Com.BaseDatos
            ' The kind must be a defined eCatalogAgenda value, because it also picks the
            ' predefined minutes below.
            If Not [Enum].IsDefined(GetType(_Apunte.eCatalogAgenda), aTipo) Then Return pResultado("-1", Com.GetWord("¬El tipo de actividad no existe") & " (" & aTipo & ")")
            Dim Tipo As _Apunte.eCatalogAgenda = CType(aTipo, _Apunte.eCatalogAgenda)

            Dim Dia As Date
            ' Unlike in the reads, 0 or less is refused here instead of meaning today, so a new
            ' activity always has an explicit day.
            If aFecha <= 0 OrElse Not pFechaDeEntero(Com, aFecha, Dia) Then Return pResultado("-1", Com.GetWord("¬La fecha no es correcta") & " (" & aFecha & ")")
            Dim ConHora As Boolean = aHora >= 0
            Dim Hora As Date = Dia
            If ConHora Then
                ' aHora is HHmm: 1430 gives 14 h 30 min, while 2400 (hour 24) and 1260 (minute 60)
                ' are refused. Any negative value means no hour, and then Hora stays at the day's
                ' midnight and is not used.
                If aHora \ 100 > 23 OrElse aHora Mod 100 > 59 Then Return pResultado("-1", Com.GetWord("¬La hora no es correcta") & " (" & aHora & ")")
                Hora = Dia.AddHours(aHora \ 100).AddMinutes(aHora Mod 100)
            End If
            Dim Minutos As Integer
            ' aDuracion "1:30" and "90" both give 90 minutes. Empty or 0 falls back to the kind's
            ' predefined minutes.
            If Not pMinutosDeTexto(aDuracion, Minutos) Then Return pResultado("-1", Com.GetWord("¬La duración no es correcta") & " (" & aDuracion & ")")
            If Minutos <= 0 Then Minutos = New _Apunte.cCatalogAgenda(BD).MinutosPredefinidosXtipo(Tipo)

            Dim Proyecto As _Apunte.cProyecto = Nothing
            If aProyecto > 0 Then
                ' A project is accepted only if it is among those available to the user's
                ' contract, looked up by its id as text. Its client comes with it.
                Dim Disponibles As Collection = _Apunte.cProyecto.ListaProyectosDisponibles(Com, CInt(Com.MiContratoId), Nothing)
                If Not Disponibles.Contains(aProyecto.ToString()) Then Return pResultado("-1", Com.GetWord("¬El proyecto no está disponible") & " (" & aProyecto & ")")
                Proyecto = CType(Disponibles.Item(aProyecto.ToString()), _Apunte.cProyecto)
            End If

            Dim NuevoId As Integer
            If aOrigen > 0 Then
                Dim Mensaje As String = String.Empty
                Dim Origen As _Apunte.cAgenda = pCargarAgenda(Com, aOrigen.ToString(), Mensaje)
                If Origen Is Nothing Then Return pResultado("-1", Mensaje)
                ' With an origin, the new activity is made by CrearSiguiente on the activity it
                ' follows, once pCargarAgenda has checked that the user may see that origin. The
                ' fields CrearSiguiente is not given are written by the UPDATE that follows.
                Dim Siguiente As _Apunte.cAgenda = Origen.CrearSiguiente(Tipo, New _Comunes.cCIBFecha(Dia), New _Comunes.cCIBHora(Hora), Minutos, If(aAsunto, String.Empty), True, String.Empty)
                If Siguiente Is Nothing Then Return pResultado("-1", Origen.UltimoError)
                NuevoId = CInt(Siguiente.IdAgenda)
                ' Nothing given for @p4 and @p5 leaves the project and client from CrearSiguiente
                ' as they are, through COALESCE. HORA, DESCRIPCION and LUGAR are always written
                ' from this call's values.
                BD.Ejecutar("UPDATE AGENDA SET HORA = @p1, DESCRIPCION = @p2, LUGAR = @p3, IDPROYECTO = COALESCE(@p4, IDPROYECTO), IDCLIENTE = COALESCE(@p5, IDCLIENTE) WHERE IDAGENDA = @p0",
                    NuevoId, If(ConHora, CObj(Hora), Nothing), pNuloSiVacio(aDescripcion), pNuloSiVacio(aLugar),
                    If(Proyecto Is Nothing, Nothing, CObj(CInt(Proyecto.Id))), If(Proyecto Is Nothing OrElse Proyecto.IdCliente = String.Empty, Nothing, CObj(CInt(Proyecto.IdCliente))))
            Else
                Try
                    ' The activity and its creator's participant row are written in one
                    ' transaction, so a failure leaves neither. The rollback rethrows, and
                    ' pEjecutar then answers the error.
                    BD.begintransaction()
                    ' RETURNING IDAGENDA gives the new id in the same statement as the insert.
                    NuevoId = CInt(BD.Escalar("INSERT INTO AGENDA (TIPO, FECHA, HORA, DURACIONESTIMADA, ASUNTO, DESCRIPCION, LUGAR, IDCREADOR, FNEW, FACT, IDCLIENTE, IDPROYECTO, ANULADA) " _
                        & "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, LOCALTIMESTAMP, LOCALTIMESTAMP, @p8, @p9, 0) RETURNING IDAGENDA",
                        CInt(Tipo), Dia, If(ConHora, CObj(Hora), Nothing), Minutos, pNuloSiVacio(aAsunto), pNuloSiVacio(aDescripcion), pNuloSiVacio(aLugar), CInt(Com.MiContratoId),
                        If(Proyecto Is Nothing OrElse Proyecto.IdCliente = String.Empty, Nothing, CObj(CInt(Proyecto.IdCliente))), If(Proyecto Is Nothing, Nothing, CObj(CInt(Proyecto.Id)))))
                    ' The creator joins as a normal participant who has already seen the activity
                    ' (VISTO 1), with CONFIRMADO -1 and recorded as having added themselves, since
                    ' @p1 is used twice.
                    BD.Ejecutar("INSERT INTO AGENDA_TRABAJO (IDAGENDA, IDCONTRATO, MODO, MINUTOS, VISTO, MARCA, CONFIRMADO, FULTACC, IDCONTRATOINCORPORA, FINCORPORA) " _
                        & "VALUES (@p0, @p1, @p2, 0, 1, 0, -1, LOCALTIMESTAMP, @p1, LOCALTIMESTAMP)",
                        NuevoId, CInt(Com.MiContratoId), CInt(_Apunte.eModoAgenda.Normal))
                    BD.committransaction()
                Catch
                    BD.rollbacktransaction()
                    Throw
                End Try
            End If
            ' resultado carries the new activity's id instead of "1".
            Return pResultado(NuevoId.ToString(), String.Empty)
        End Function

        ''' <summary>
        ''' The documents of activity aIdElemento, oldest first: id, name, description, date, size
        ''' and who added them, for the user of the session that asks.
        ''' </summary>
        Public Function GiveDocumentacionAgenda(ByVal aIdElemento As Integer, ByVal aCadCon As String) As String
            ' Takes the contract from the web session's common area, or 0 when there is none, and
            ' opens its own database on aCadCon.
            Dim ComSesion As _Apunte.cComunArea = TryCast(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
            Return pConContrato(aCadCon, If(ComSesion Is Nothing, 0, CInt(ComSesion.MiContratoId)), Nothing,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Mensaje As String = String.Empty
                    Dim Agenda As _Apunte.cAgenda = pCargarAgenda(Com, aIdElemento.ToString(), Mensaje)
                    If Agenda Is Nothing Then Return pResultado("-1", Mensaje)
                    Dim T As DataTable = pNuevaTabla("idarchivo", "nombre", "descripcion", "fecha", "tamano", "idcontrato", "quienincorpora")
                    pEnteras(T, "idarchivo", "idcontrato")
                    ' Column types are set before any row is added, because DataTable allows
                    ' changing a column's type only while the table holds no data.
                    T.Columns("fecha").DataType = GetType(Date)
                    T.Columns("tamano").DataType = GetType(Double)
                    For Each A As _Apunte.cAgendaArchivo In Agenda.Archivos(False)
                        ' A missing date, or one that holds nothing, is sent as null, and so is an
                        ' adder id of 0.
                        T.Rows.Add(CInt(A.Id), A.Nombre, A.Descripcion, If(A.Fecha Is Nothing OrElse A.Fecha.IsNothing, CObj(DBNull.Value), CObj(A.Fecha.Fecha)),
                                   A.Tamano, If(A.IdContrato = 0, CObj(DBNull.Value), CObj(CInt(A.IdContrato))), A.QuienIncorporaNombrecompleto)
                    Next
                    Return pDataSet(T)
                End Function)
        End Function

        ''' <summary>
        ''' Sets the labels of activity aIdElemento (its keywords, AGENDA.CLAVES, which the lists
        ''' show and search) to aEtiquetas. For its participants and creator. resultado "1".
        ''' </summary>
        Public Function GiveActualizarPrioridadTipo(ByVal aToken As String, ByVal aIdElemento As Integer, ByVal aEtiquetas As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pActualizarPrioridadTipo(Com, aIdElemento, aEtiquetas))
        End Function

        Public Function GiveActualizarPrioridadTipoSesion(ByVal aIdContrato As Integer, ByVal aIdElemento As Integer, ByVal aEtiquetas As String, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pActualizarPrioridadTipo(Com, aIdElemento, aEtiquetas))
        End Function

        Private Function pActualizarPrioridadTipo(ByVal Com As _Apunte.cComunArea, ByVal aIdElemento As Integer, ByVal aEtiquetas As String) As DataSet
            Dim Agenda As New _Apunte.cAgenda(Com)
            If Not Agenda.LoadXId(aIdElemento.ToString()) Then Return pResultado("-1", Agenda.UltimoError)
            ' Only participants and the creator may change the labels. Here a super administrator
            ' is not let through on that ground alone.
            If Not pParticipa(Com, Agenda) AndAlso Agenda.Creador.IDContrato <> CInt(Com.MiContratoId).ToString() Then
                Return pResultado("0", Com.GetWord("¬No participa en la actividad"))
            End If
            ' The labels are stored trimmed. Blank text clears CLAVES to NULL, and the
            ' modification date is updated either way.
            Com.BaseDatos.Ejecutar("UPDATE AGENDA SET CLAVES = @p0 WHERE IDAGENDA = @p1", pNuloSiVacio(If(aEtiquetas, String.Empty).Trim()), CInt(Agenda.IdAgenda))
            Agenda.Actualizar_FechaDeActualizacion()
            Return pResultado("1", String.Empty)
        End Function

#End Region

#Region " Contacts and clients "

        ''' <summary>
        ''' The people of the program: the active employees (tipo "E", their contract) and the
        ''' contacts of the clients (tipo "C"), with post, company, phone and email, by surnames.
        ''' aContactos filters them: one or more texts separated by ";" or "," (a name, a phone, an
        ''' email...); a person is listed when one of them is in their data. Empty: everyone.
        ''' </summary>
        Public Function GiveContactosPlan(ByVal aToken As String, ByVal aContactos As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pContactosPlan(Com, aContactos))
        End Function

        Public Function GiveContactosPlanSesion(ByVal aIdContrato As Integer, ByVal aContactos As String, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pContactosPlan(Com, aContactos))
        End Function

        Private Function pContactosPlan(ByVal Com As _Apunte.cComunArea, ByVal aContactos As String) As DataSet
            ' Employees and contacts are unioned into one shape, so a single WHERE and ORDER BY
            ' apply to both. Employees have no phone and show their area as empresa.
            Dim Sql As String = "SELECT x.* FROM (" _
                & "SELECT 'E' AS tipo, e.IDCONTRATO AS id, e.NOMBRE AS nombre, e.APELLIDOS AS apellidos, e.NBPUESTO AS cargo, e.NBAREA AS empresa, " _
                & "CAST(NULL AS varchar) AS telefono, e.EMAIL AS email FROM VW_EMPLEADO e WHERE e.ACTIVO <> 0 " _
                & "UNION ALL SELECT 'C', co.IDCONTACTO, co.NOMBRE, co.APELLIDOS, co.CARGO, cl.RAZONSOCIAL, co.TELEFONO, co.EMAIL " _
                & "FROM CONTACTO co LEFT JOIN CLIENTE cl ON cl.IDCLIENTE = co.IDCLIENTE) x "
            Dim Valores As New List(Of Object)
            Dim Condiciones As New List(Of String)
            ' Splits on ";", "," and line breaks. Each term adds a text condition and, when it
            ' holds a phone, a phone condition, and all conditions are joined with OR. "ana; (91)
            ' 555-12" adds '%ana%', then '%(91) 555-12%' and the phone '%9155512%'.
            For Each Texto As String In If(aContactos, String.Empty).Split({";"c, ","c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                If Texto.Trim() = String.Empty Then Continue For
                ' Parameter numbers are taken from Valores.Count just before each Add, so every
                ' @pN points at the value added right after it.
                Condiciones.Add("LOWER(COALESCE(x.nombre, '') || ' ' || COALESCE(x.apellidos, '') || ' ' || COALESCE(x.empresa, '') || ' ' || COALESCE(x.email, '')) LIKE @p" & Valores.Count)
                Valores.Add("%" & Texto.Trim().ToLowerInvariant() & "%")
                Dim Telefono As String = pTelefono(Texto)
                ' A term counts as a phone when it still has three digits in a row after
                ' stripping. The stored phone is stripped the same way in SQL, so "555 12 34"
                ' finds "555-1234".
                If Regex.IsMatch(Telefono, "\d{3,}") Then
                    Condiciones.Add("regexp_replace(COALESCE(x.telefono, ''), '[\s\.\-\(\)]', '', 'g') LIKE @p" & Valores.Count)
                    Valores.Add("%" & Telefono & "%")
                End If
            Next
            ' With no terms there is no WHERE, so every active employee and every contact is
            ' listed.
            If Condiciones.Count > 0 Then Sql &= "WHERE " & String.Join(" OR ", Condiciones) & " "
            Sql &= "ORDER BY LOWER(COALESCE(x.apellidos, '')), LOWER(COALESCE(x.nombre, '')), x.tipo, x.id"
            Return pDataSet(Com.BaseDatos.Tabla(Sql, Valores.ToArray()))
        End Function

        ''' <summary>
        ''' The clients to choose from: the active clients (Table) and the active projects
        ''' available to contract aIdContrato (Table1), each with its client.
        ''' </summary>
        Public Function GiveBuscadorClientes(ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing,
                Function(Com As _Apunte.cComunArea) As DataSet
                    Dim Clientes As DataTable = Com.BaseDatos.Tabla("SELECT cl.IDCLIENTE AS idcliente, cl.RAZONSOCIAL AS razonsocial FROM CLIENTE cl " _
                        & "WHERE cl.ACTIVO <> 0 ORDER BY LOWER(cl.RAZONSOCIAL), cl.IDCLIENTE")
                    Dim Proyectos As DataTable = pNuevaTabla("idproyecto", "nombre", "idcliente", "nbcliente")
                    pEnteras(Proyectos, "idproyecto", "idcliente")
                    ' Projects come from the same availability list that pCrearAgenda checks, so
                    ' any project offered here can be used to create an activity.
                    For Each P As _Apunte.cProyecto In _Apunte.cProyecto.ListaProyectosDisponibles(Com, CInt(Com.MiContratoId), Nothing)
                        Proyectos.Rows.Add(CInt(P.Id), P.Nombre, If(P.IdCliente = String.Empty, CObj(DBNull.Value), CObj(CInt(P.IdCliente))), P.NBClienteParaListaRapida)
                    Next
                    ' Two tables: the app reads the clients from Table and the projects from
                    ' Table1.
                    Return pDataSet(Clientes, Proyectos)
                End Function)
        End Function

#End Region

#Region " Holidays of outside staff "

        ''' <summary>
        ''' The holidays of the outside person of phone aTelefono (every outside person's from
        ''' today on, when empty): id, phone, name (of the client contact with that phone), first
        ''' and last day, and who recorded them.
        ''' </summary>
        Public Function ConsultarVacacionesForaneos(ByVal aTelefono As String, ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pConsultarVacaciones(Com, aTelefono))
        End Function

        Public Function ConsultarVacacionesForaneosSesion(ByVal aTelefono As String, ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pConsultarVacaciones(Com, aTelefono))
        End Function

        Private Function pConsultarVacaciones(ByVal Com As _Apunte.cComunArea, ByVal aTelefono As String) As DataSet
            ' The phone is stripped with pTelefono, the form in which pInsertaVacaciones stores
            ' it. The name lookup strips the contacts' phones the same way in SQL and takes the
            ' lowest contact id when several match.
            Dim Telefono As String = pTelefono(aTelefono)
            Dim Sql As String = "SELECT v.ID AS id, v.TELEFONO AS telefono, " _
                & "(SELECT TRIM(COALESCE(co.NOMBRE, '') || ' ' || COALESCE(co.APELLIDOS, '')) FROM CONTACTO co " _
                & "WHERE regexp_replace(COALESCE(co.TELEFONO, ''), '[\s\.\-\(\)]', '', 'g') = v.TELEFONO ORDER BY co.IDCONTACTO LIMIT 1) AS nombre, " _
                & "CAST(to_char(v.FECHAINICIO, 'YYYYMMDD') AS integer) AS fechainicio, CAST(to_char(v.FECHAFIN, 'YYYYMMDD') AS integer) AS fechafin, " _
                & "v.IDCONTRATO AS idcontrato, TRIM(COALESCE(e.NOMBRE, '') || ' ' || COALESCE(e.APELLIDOS, '')) AS nbregistra " _
                & "FROM VACACIONES_FORANEOS v LEFT JOIN VW_EMPLEADO e ON e.IDCONTRATO = v.IDCONTRATO "
            ' An empty phone lists every holiday not yet over (ending today or later), by start. A
            ' given phone lists all of its holidays, past ones included.
            If Telefono = String.Empty Then
                Return pDataSet(Com.BaseDatos.Tabla(Sql & "WHERE v.FECHAFIN >= CURRENT_DATE ORDER BY v.FECHAINICIO, v.TELEFONO, v.ID"))
            End If
            Return pDataSet(Com.BaseDatos.Tabla(Sql & "WHERE v.TELEFONO = @p0 ORDER BY v.FECHAINICIO, v.ID", Telefono))
        End Function

        ''' <summary>
        ''' Records a holiday of the outside person of phone aTelefono from aFechaInicio to
        ''' aFechaFin (yyyyMMdd, yyyy-MM-dd or dd/MM/yyyy), by the user. resultado = its id.
        ''' </summary>
        Public Function InsertaVacacionesForaneos(ByVal aTelefono As String, ByVal aFechaInicio As String, ByVal aFechaFin As String, ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pInsertaVacaciones(Com, aTelefono, aFechaInicio, aFechaFin))
        End Function

        Public Function InsertaVacacionesForaneosSesion(ByVal aTelefono As String, ByVal aFechaInicio As String, ByVal aFechaFin As String, ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pInsertaVacaciones(Com, aTelefono, aFechaInicio, aFechaFin))
        End Function

        Private Function pInsertaVacaciones(ByVal Com As _Apunte.cComunArea, ByVal aTelefono As String, ByVal aFechaInicio As String, ByVal aFechaFin As String) As DataSet
            Dim Telefono As String = pTelefono(aTelefono)
            If Telefono = String.Empty Then Return pResultado("-1", Com.GetWord("¬Falta el teléfono"))
            Dim Inicio, Fin As Date
            If Not pFechaDeTexto(aFechaInicio, Inicio) Then Return pResultado("-1", Com.GetWord("¬La fecha no es correcta") & " (" & aFechaInicio & ")")
            If Not pFechaDeTexto(aFechaFin, Fin) Then Return pResultado("-1", Com.GetWord("¬La fecha no es correcta") & " (" & aFechaFin & ")")
            ' Both days are compared without their time, so a one-day holiday, with the end equal
            ' to the start, is allowed.
            If Fin.Date < Inicio.Date Then Return pResultado("-1", Com.GetWord("¬La fecha de fin es anterior a la de inicio"))
            Dim Id As Object = Com.BaseDatos.Escalar("INSERT INTO VACACIONES_FORANEOS (TELEFONO, FECHAINICIO, FECHAFIN, IDCONTRATO, FALTA) " _
                & "VALUES (@p0, @p1, @p2, @p3, LOCALTIMESTAMP) RETURNING ID", Telefono, Inicio.Date, Fin.Date, CInt(Com.MiContratoId))
            Return pResultado(Convert.ToString(Id), String.Empty)
        End Function

        ''' <summary>
        ''' Removes the holidays of the outside person of phone aTelefono. resultado = how many.
        ''' </summary>
        Public Function EliminarVacacionesForaneos(ByVal aTelefono As String, ByVal aToken As String, ByVal aCadCon As String) As String
            Return pConToken(aCadCon, aToken, Function(Com As _Apunte.cComunArea) pEliminarVacaciones(Com, aTelefono))
        End Function

        Public Function EliminarVacacionesForaneosSesion(ByVal aTelefono As String, ByVal aIdContrato As Integer, ByVal aCadCon As String) As String
            Return pConContrato(aCadCon, aIdContrato, Nothing, Function(Com As _Apunte.cComunArea) pEliminarVacaciones(Com, aTelefono))
        End Function

        Private Function pEliminarVacaciones(ByVal Com As _Apunte.cComunArea, ByVal aTelefono As String) As DataSet
            Dim Telefono As String = pTelefono(aTelefono)
            If Telefono = String.Empty Then Return pResultado("-1", Com.GetWord("¬Falta el teléfono"))
            ' The number of deleted rows is answered as resultado, so a phone with no holidays
            ' answers "0".
            Dim n As Integer = Com.BaseDatos.Ejecutar("DELETE FROM VACACIONES_FORANEOS WHERE TELEFONO = @p0", Telefono)
            Return pResultado(n.ToString(), String.Empty)
        End Function

#End Region

#Region " Database, user and answers "

        ''' <summary>
        ''' The common area on the database of connection string aCadCon, open. The kind of server
        ''' is the application's (appSettings TipoConexion) unless the string names its own.
        ''' </summary>
        Private Shared Function pAbrir(ByVal aCadCon As String) As _Apunte.cComunArea
            ' The kind from appSettings and the default style are handed, with the string, to
            ' Extraer_TipoConexYTipoBd, and what it answers builds the connection. An empty result
            ' means no usable connection string was given.
            Dim TipoConex As String = System.Configuration.ConfigurationManager.AppSettings(_UtilPactiv.cUtilPactiv.CLAVE_TIPOCONEXION)
            Dim TipoBD As String = TipoConex
            Dim Estilo As String = _UtilPactiv.cUtilPactiv.ESTILO_POR_DEFECTO
            Dim Cadena As String = _UtilPactiv.cUtilPactiv.Extraer_TipoConexYTipoBd(aCadCon, TipoConex, TipoBD, Estilo)
            ' Errors here are raised with a "¬" text. pEjecutar has no common area at that point,
            ' so it answers the message with the mark removed.
            If String.IsNullOrEmpty(Cadena) Then Throw New _Apunte.cCIBException("¬No se ha encontrado la cadena de conexión a la base de datos")
            Dim BD As _Comunes.cbasedatos = _Comunes.cbasedatos.GetApropiateBDObject(New _Comunes.cConexionString(Cadena, Estilo, TipoConex, TipoBD))
            If Not BD.Abrir() Then Throw New _Apunte.cCIBException("¬No se ha podido conectar con la base de datos: " & BD.ultimoerror)
            Return New _Apunte.cComunArea(BD)
        End Function

        ''' <summary>
        ''' Closes the database of aCom unless it is the session's (aComSesion).
        ''' </summary>
        Private Shared Sub pCerrar(ByVal aCom As _Apunte.cComunArea, ByVal aComSesion As _Apunte.cComunArea)
            ' The session's common area outlives the call, so it is never closed here. Errors
            ' while closing are swallowed so they cannot replace the answer already produced.
            If aCom Is Nothing OrElse aCom Is aComSesion Then Return
            Try
                aCom.BaseDatos.Cerrar()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs aAccion for the user of session token aToken (a valid token of SYS_TOKEN).
        ''' </summary>
        Private Function pConToken(ByVal aCadCon As String, ByVal aToken As String, ByVal aAccion As Func(Of _Apunte.cComunArea, DataSet)) As String
            ' When the token is not valid, identification fails with the translated TOKEN
            ' INCORRECTO and the action never runs. Otherwise Com is loaded with the token's
            ' contract, and MiToken keeps its key.
            Return pEjecutar(aCadCon, Nothing, aAccion,
                Function(Com As _Apunte.cComunArea) As String
                    Dim Token As New _Apunte.cToken(Com, aToken)
                    If Not Token.EsValido Then Return Com.GetWord("TOKEN INCORRECTO")
                    Com.BuscarDatosGenerales_ConIdContrato(CInt(Token.IdContrato))
                    Com.MiToken = Token.ClaveToken
                    Return String.Empty
                End Function)
        End Function

        ''' <summary>
        ''' Runs aAccion for contract aIdContrato: on the session's common area aComSesion when
        ''' given (its user is that contract), else on the database of aCadCon.
        ''' </summary>
        Private Function pConContrato(ByVal aCadCon As String, ByVal aIdContrato As Integer, ByVal aComSesion As _Apunte.cComunArea, ByVal aAccion As Func(Of _Apunte.cComunArea, DataSet)) As String
            Return pEjecutar(aCadCon, aComSesion, aAccion,
                Function(Com As _Apunte.cComunArea) As String
                    ' The reload is skipped only when the session's area is already set to that
                    ' same positive contract. In every other case
                    ' BuscarDatosGenerales_ConIdContrato loads aIdContrato into Com.
                    If Com Is aComSesion AndAlso CInt(Com.MiContratoId) = aIdContrato AndAlso aIdContrato > 0 Then Return String.Empty
                    Com.BuscarDatosGenerales_ConIdContrato(aIdContrato)
                    Return String.Empty
                End Function)
        End Function

        ''' <summary>
        ''' Runs aAccion with no user.
        ''' </summary>
        Private Function pSinUsuario(ByVal aCadCon As String, ByVal aAccion As Func(Of _Apunte.cComunArea, DataSet)) As String
            ' Identification answers "" at once, so the action runs without any user being loaded.
            Return pEjecutar(aCadCon, Nothing, aAccion, Function(Com As _Apunte.cComunArea) String.Empty)
        End Function

        ''' <summary>
        ''' Opens the database (or takes the session's common area), identifies the user with
        ''' aIdentificar (which answers why not, or ""), runs aAccion and answers its JSON; an error
        ''' is logged and answered as resultado "-1" with its message.
        ''' </summary>
        Private Function pEjecutar(ByVal aCadCon As String, ByVal aComSesion As _Apunte.cComunArea, ByVal aAccion As Func(Of _Apunte.cComunArea, DataSet), ByVal aIdentificar As Func(Of _Apunte.cComunArea, String)) As String
            ' The order matters: open (unless a session area is given), identify, run, serialize.
            ' A non-empty answer from aIdentificar returns before aAccion runs, and the Finally
            ' closes only an area opened here.
            Dim Com As _Apunte.cComunArea = aComSesion
            Try
                If Com Is Nothing Then Com = pAbrir(aCadCon)
                Dim Mensaje As String = aIdentificar(Com)
                If Mensaje <> String.Empty Then Return pError(Mensaje)
                ' Newtonsoft.Json writes a DataSet as an object with one array of rows per table,
                ' keyed by table name. That is why pDataSet names the tables Table, Table1 and so
                ' on.
                Return Newtonsoft.Json.JsonConvert.SerializeObject(aAccion(Com))
            Catch ex As Exception
                ' With a common area, the exception is logged and its message passed through
                ' GetWord. When opening failed there is no area, and only the "¬" mark is removed
                ' from the message.
                If Com IsNot Nothing Then
                    Com.Log(ex, "MyClass")
                    Return pError(Com.GetWord(ex.Message))
                End If
                Return pError(ex.Message.Replace("¬", String.Empty))
            Finally
                pCerrar(Com, aComSesion)
            End Try
        End Function

        ''' <summary>
        ''' Answers Nothing when the code runs outside an HTTP request.
        ''' </summary>
        Private Shared Function pPeticion() As System.Web.HttpRequest
            If System.Web.HttpContext.Current Is Nothing Then Return Nothing
            Return System.Web.HttpContext.Current.Request
        End Function

        ''' <summary>
        ''' Activity aIdAgenda when the user may see it; else Nothing and Mensaje says why.
        ''' </summary>
        Private Function pCargarAgenda(ByVal Com As _Apunte.cComunArea, ByVal aIdAgenda As String, ByRef Mensaje As String) As _Apunte.cAgenda
            ' A failed load reports the loader's own error, and a loaded but hidden activity
            ' reports no access, so the two cases answer different messages.
            Dim Agenda As New _Apunte.cAgenda(Com)
            If Not Agenda.LoadXId(aIdAgenda) Then
                Mensaje = Agenda.UltimoError
                Return Nothing
            End If
            If Not pPuedeVer(Com, Agenda) Then
                Mensaje = Com.GetWord("¬No tiene acceso a la actividad")
                Return Nothing
            End If
            Return Agenda
        End Function

        ''' <summary>
        ''' Participantes(False) is looked up by contract id as text, so the user's contract is
        ''' converted the same way before the lookup.
        ''' </summary>
        Private Shared Function pParticipa(ByVal Com As _Apunte.cComunArea, ByVal Agenda As _Apunte.cAgenda) As Boolean
            Return Agenda.Participantes(False).Contains(CInt(Com.MiContratoId).ToString())
        End Function

        ''' <summary>
        ''' The user sees an activity they take part in or created; a super administrator sees all.
        ''' </summary>
        Private Shared Function pPuedeVer(ByVal Com As _Apunte.cComunArea, ByVal Agenda As _Apunte.cAgenda) As Boolean
            ' Participation and super administrator are checked first, and only then the creator's
            ' id. A creator who does not take part therefore still sees the activity.
            If pParticipa(Com, Agenda) OrElse Com.SUPERADMINISTRADOR Then Return True
            Return Agenda.Creador.IDContrato = CInt(Com.MiContratoId).ToString()
        End Function

        ''' <summary>
        ''' The rows of a list or of the phases, with the kind and the state in the user's words
        ''' (nbactividad, nbestado).
        ''' </summary>
        Private Shared Function pActividades(ByVal Com As _Apunte.cComunArea, ByVal T As DataTable) As DataTable
            ' The table must have nbactividad and an estado that converts to an integer. The
            ' kind's name is replaced in place by its translation, which pEditable makes possible.
            pEditable(T)
            T.Columns.Add("nbestado")
            For Each R As DataRow In T.Rows
                R("nbactividad") = Com.GetWord(Convert.ToString(R("nbactividad")))
                R("nbestado") = Com.GetWord(_Apunte.cAgenda.strXEstadoActividad(CType(CInt(R("estado")), _Apunte.eEstadoActividad)))
            Next
            Return T
        End Function

        ''' <summary>
        ''' Lets the values of a table read from the database be changed and columns be added.
        ''' </summary>
        Private Shared Sub pEditable(ByVal T As DataTable)
            ' The constraints and the key go first. Then every column is made writable, text
            ' columns unlimited in length, and all of them nullable, so translated or added values
            ' never hit a limit the filled table carried.
            T.Constraints.Clear()
            T.PrimaryKey = Nothing
            For Each C As DataColumn In T.Columns
                C.ReadOnly = False
                If C.DataType Is GetType(String) Then C.MaxLength = -1
                C.AllowDBNull = True
            Next
        End Sub

        ''' <summary>
        ''' Makes columns aColumnas of a new table whole numbers.
        ''' </summary>
        Private Shared Sub pEnteras(ByVal T As DataTable, ByVal ParamArray aColumnas() As String)
            ' Works only on a table with no rows yet, which is why every caller runs it right
            ' after pNuevaTabla. Columns not named stay text.
            For Each C As String In aColumnas
                T.Columns(C).DataType = GetType(Integer)
            Next
        End Sub

        Private Shared Function pNuevaTabla(ByVal ParamArray aColumnas() As String) As DataTable
            ' Every column is created as text, and pEnteras later turns the chosen ones into
            ' integers.
            Dim T As New DataTable("Table")
            For Each C As String In aColumnas
                T.Columns.Add(C)
            Next
            Return T
        End Function

        ''' <summary>
        ''' The answer of an action: one row with resultado and mensaje.
        ''' </summary>
        Private Shared Function pResultado(ByVal aResultado As String, ByVal aMensaje As String) As DataSet
            ' Both values are stored as text, so resultado can carry "1", "0", "-1", a token, an
            ' id or a count.
            Dim T As DataTable = pNuevaTabla("resultado", "mensaje")
            T.Rows.Add(aResultado, aMensaje)
            Return pDataSet(T)
        End Function

        ''' <summary>
        ''' The same one-row shape as pResultado, already serialized, for answers given outside an
        ''' action.
        ''' </summary>
        Private Shared Function pError(ByVal aMensaje As String) As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(pResultado("-1", aMensaje))
        End Function

        ''' <summary>
        ''' The tables as the DataSet the app reads: "Table", then "Table1", ...
        ''' </summary>
        Private Shared Function pDataSet(ByVal ParamArray aTablas() As DataTable) As DataSet
            ' Renaming each table fixes its JSON key whatever name it had: the first becomes
            ' Table, the second Table1, and so on.
            Dim Ds As New DataSet("NewDataSet")
            For i As Integer = 0 To aTablas.Length - 1
                aTablas(i).TableName = If(i = 0, "Table", "Table" & i)
                Ds.Tables.Add(aTablas(i))
            Next
            Return Ds
        End Function

        ''' <summary>
        ''' Only Login uses this, because the other methods are serialized inside pEjecutar.
        ''' </summary>
        Private Shared Function pJson(ByVal aTabla As DataTable) As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(pDataSet(aTabla))
        End Function

        Private Shared Function pUno(ByVal aValor As Boolean) As Integer
            Return If(aValor, 1, 0)
        End Function

        ''' <summary>
        ''' Blank or whitespace-only text becomes Nothing, so COALESCE and the optional columns see
        ''' no value. Other text is returned as given, not trimmed.
        ''' </summary>
        Private Shared Function pNuloSiVacio(ByVal aTexto As String) As Object
            If aTexto Is Nothing OrElse aTexto.Trim() = String.Empty Then Return Nothing
            Return aTexto
        End Function

        ''' <summary>
        ''' A phone without spaces, dots, dashes or brackets.
        ''' </summary>
        Private Shared Function pTelefono(ByVal aTexto As String) As String
            ' Removes only whitespace, dots, dashes and round brackets: "(91) 555-12.34" becomes
            ' "915551234", while a leading + or any letters stay. A null text gives "".
            Return Regex.Replace(If(aTexto, String.Empty), "[\s\.\-\(\)]", String.Empty)
        End Function

#End Region

#Region " Dates, hours and versions "

        ''' <summary>
        ''' The day of a number yyyyMMdd; 0 or less is today (the database's clock).
        ''' </summary>
        Private Shared Function pFechaDeEntero(ByVal Com As _Apunte.cComunArea, ByVal aFecha As Integer, ByRef Dia As Date) As Boolean
            ' A value of 0 or less is the database's today at midnight. Otherwise the number is
            ' padded to eight digits and must be a real day, so 7 becomes "00000007", whose month
            ' 00 makes the parse fail.
            If aFecha <= 0 Then
                Dia = Com.BaseDatos.Now().Date
                Return True
            End If
            Return Date.TryParseExact(aFecha.ToString("00000000", CultureInfo.InvariantCulture), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Dia)
        End Function

        ''' <summary>
        ''' The inverse of pFechaDeEntero: year, month and day packed by place value, so day 5 of
        ''' month 3 ends in 0305.
        ''' </summary>
        Private Shared Function pEnteroDeFecha(ByVal aFecha As Date) As Integer
            Return aFecha.Year * 10000 + aFecha.Month * 100 + aFecha.Day
        End Function

        ''' <summary>
        ''' Hours and minutes packed the same way: 14:30 gives 1430 and 0:05 gives 5. Seconds are
        ''' dropped.
        ''' </summary>
        Private Shared Function pEnteroDeHora(ByVal aFecha As Date) As Integer
            Return aFecha.Hour * 100 + aFecha.Minute
        End Function

        ''' <summary>
        ''' A date (and time) written by the app in one of FormatosFecha.
        ''' </summary>
        Private Shared Function pFechaDeTexto(ByVal aTexto As String, ByRef Fecha As Date) As Boolean
            ' A null or empty text is refused. Otherwise the text is trimmed and must match one of
            ' FormatosFecha exactly.
            If String.IsNullOrEmpty(aTexto) Then Return False
            Return Date.TryParseExact(aTexto.Trim(), FormatosFecha, CultureInfo.InvariantCulture, DateTimeStyles.None, Fecha)
        End Function

        ''' <summary>
        ''' Minutes written as a number ("90") or as hours and minutes ("1:30"); empty is 0.
        ''' </summary>
        Private Shared Function pMinutosDeTexto(ByVal aTexto As String, ByRef Minutos As Integer) As Boolean
            ' Minutos stays 0 unless a parse succeeds. "h:mm" allows up to three hour digits and
            ' minutes from 00 to 59, so "2:05" is 125 and "1:75" fails. Otherwise only plain
            ' digits are accepted, so "-5", "1.5" and a number too large for Integer all fail.
            Minutos = 0
            Dim Texto As String = If(aTexto, String.Empty).Trim()
            If Texto = String.Empty Then Return True
            Dim M As Match = Regex.Match(Texto, "^(\d{1,3}):([0-5]\d)$")
            If M.Success Then
                Minutos = CInt(M.Groups(1).Value) * 60 + CInt(M.Groups(2).Value)
                Return True
            End If
            Return Integer.TryParse(Texto, NumberStyles.None, CultureInfo.InvariantCulture, Minutos)
        End Function

        ''' <summary>
        ''' Compares two versions by their numbers in order ("1.4.2 (35)" is 1, 4, 2, 35; what is
        ''' missing counts as 0): less than 0, 0 or more than 0.
        ''' </summary>
        Private Shared Function pCompararVersiones(ByVal aVersion As String, ByVal aOtra As String) As Integer
            ' Compares position by position until two numbers differ. "1.4.2 (35)" against "1.4"
            ' is 1, 4, 2, 35 against 1, 4, 0, 0 and answers more than 0, while "1.4" against
            ' "1.4.0" is equal.
            Dim A As Long() = pNumerosDeVersion(aVersion)
            Dim B As Long() = pNumerosDeVersion(aOtra)
            For i As Integer = 0 To Math.Max(A.Length, B.Length) - 1
                Dim x As Long = If(i < A.Length, A(i), 0)
                Dim y As Long = If(i < B.Length, B(i), 0)
                If x <> y Then Return x.CompareTo(y)
            Next
            Return 0
        End Function

        Private Shared Function pNumerosDeVersion(ByVal aVersion As String) As Long()
            Dim Numeros As New List(Of Long)
            For Each M As Match In Regex.Matches(If(aVersion, String.Empty), "\d+")
                Dim n As Long
                ' A run of digits too long for Long counts as Long.MaxValue, so it compares
                ' greater than any ordinary number. A text with no digits gives an empty array,
                ' which compares as all zeros.
                If Not Long.TryParse(M.Value, n) Then n = Long.MaxValue
                Numeros.Add(n)
            Next
            Return Numeros.ToArray()
        End Function

#End Region

    End Class

End Namespace
