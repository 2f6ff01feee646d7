Imports System.Collections.Specialized
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace _Apunte

    ''' <summary>
    ''' The common area of a session: the open database (BaseDatos), the options (SYS_OPCION, with
    ''' the appSettings of web.config over them), the words of the user's language (SYS_PALABRA),
    ''' the visibilities (SYS_VISIBILIDAD), the log (SYS_LOG) and the general data of the signed-in
    ''' user (SYS_CONTRATO and SYS_USUARIO).
    ''' </summary>
    Public Class cComunArea

        Public Enum eLogTipo
            TRAZA
        End Enum

        ''' <summary>
        ''' Options read through Opcion; each is the option of the same name.
        ''' </summary>
        Public Enum EnumOpciones
            BuscadoresListaActividades
            LCS_Estados
        End Enum

        ''' <summary>
        ''' Names of the tables of the data model that callers build their queries on.
        ''' </summary>
        Public Class cDataModel
            Public ReadOnly Property WF_HISTORIALPROCESO_REGLA As String = "WF_HISTORIALPROCESO_REGLA"
            Public ReadOnly Property WF_CATALOGFASE As String = "WF_CATALOGFASE"
        End Class

        ''' <summary>
        ''' One option: whether it is on, and its value.
        ''' </summary>
        Private Class cOpcion
            Public ReadOnly Habilitado As Boolean
            Public ReadOnly Valor As String

            Public Sub New(ByVal aHabilitado As Boolean, ByVal aValor As String)
                Habilitado = aHabilitado
                Valor = If(aValor, String.Empty)
            End Sub
        End Class

        Public Const IDIOMA_POR_DEFECTO As String = "es"
        Public Const CULTURA_POR_DEFECTO As String = "es-ES"
        Public Const RUTA_TMP_POR_DEFECTO As String = "TmpFiles"
        Public Const MARCA_TRADUCCION As Char = "¬"c

        ''' <summary>
        ''' Authenticators that a web service login may use, in the order they are looked for among
        ''' the options (see EstablecerTipoValWS).
        ''' </summary>
        Private Shared ReadOnly TIPOS_VALIDACION_WS As String() = {"ASPX_DEFCUSTOM", "ASPX_DEFLCALRETIA", "ASPX_DEFBC", "ASPX_DEFANAVWIN"}
        Private Const TIPO_VALIDACION_WS_POR_DEFECTO As String = "ASPX_DEFAULT"

        Private Shared ReadOnly SegmentoATraducir As New Regex("\[%¬(.*?)%\]", RegexOptions.Singleline)

        Private ReadOnly pBaseDatos As _Comunes.cbasedatos
        Private ReadOnly pDataModel As New cDataModel()
        Private ReadOnly pSessionAppPath As String

        Private pOpciones As Dictionary(Of String, cOpcion) = Nothing
        Private pVisibilidades As Dictionary(Of String, Boolean) = Nothing
        Private ReadOnly pPalabras As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Private pTraducir As String = String.Empty
        Private pIdiomaUsuario As String = String.Empty
        Private pCulturaUsuario As String = String.Empty
        Private pCultura As CultureInfo = Nothing

        Private pMiContratoId As Double = 0
        Private pMiDNI As String = String.Empty
        Private pMiAlias As String = String.Empty
        Private pMiNombre As String = String.Empty
        Private pIdEmpresa As String = String.Empty
        Private pSuperAdministrador As Boolean = False
        Private pMiEmpleado As cEmpleadoBase = Nothing
        Private pMensajeErrorUsuario As String = String.Empty
        Private pCatalogAgenda As cCatalogAgenda = Nothing
        Private pTimeZonesUtilizadas As Dictionary(Of String, cTimeZoneInfo) = Nothing

        Public Sub New(ByVal aBaseDatos As _Comunes.cbasedatos)
            pBaseDatos = aBaseDatos
            pSessionAppPath = System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath
            If String.IsNullOrEmpty(pSessionAppPath) Then pSessionAppPath = AppDomain.CurrentDomain.BaseDirectory
        End Sub

#Region " Database and session "

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return pBaseDatos
            End Get
        End Property

        ''' <summary>
        ''' The catalogue of kinds of activity, read once for the session.
        ''' </summary>
        Public ReadOnly Property CatalogAgenda As cCatalogAgenda
            Get
                If pCatalogAgenda Is Nothing Then pCatalogAgenda = New cCatalogAgenda(pBaseDatos)
                Return pCatalogAgenda
            End Get
        End Property

        Public ReadOnly Property DataModel As cDataModel
            Get
                Return pDataModel
            End Get
        End Property

        ''' <summary>
        ''' Opens the connection again (it is closed at the end of each request). True when it is
        ''' open.
        ''' </summary>
        Public Function Reabrir() As Boolean
            pBaseDatos.ReAbrir()
            Return pBaseDatos.Estado = ConnectionState.Open
        End Function

        ''' <summary>
        ''' The server of the database, as the connection string names it.
        ''' </summary>
        Public Property IPConexion As String = String.Empty
        Public Property MiSesionId As String = String.Empty
        Public Property MiToken As String = String.Empty
        Public Property AdicionalSessionId As String = String.Empty

        ''' <summary>
        ''' The physical folder of the application (with its final separator).
        ''' </summary>
        Public ReadOnly Property SessionAppPath As String
            Get
                Return pSessionAppPath
            End Get
        End Property

        ''' <summary>
        ''' The folder of temporary files, relative to the application: option
        ''' CONFIG_RUTA_FICHEROS_TEMPORALES, TmpFiles by default.
        ''' </summary>
        Public ReadOnly Property RutaFicherosTemporales As String
            Get
                Return Get_ConfigValue2String("CONFIG_RUTA_FICHEROS_TEMPORALES", RUTA_TMP_POR_DEFECTO)
            End Get
        End Property

        ''' <summary>
        ''' The physical folder of temporary files (with its final separator); it is created when
        ''' missing.
        ''' </summary>
        Public ReadOnly Property GetPhysycalTmpPath As String
            Get
                Dim Ruta As String = IO.Path.Combine(pSessionAppPath, RutaFicherosTemporales.Trim("\"c, "/"c))
                If Not IO.Directory.Exists(Ruta) Then IO.Directory.CreateDirectory(Ruta)
                Return Ruta & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        ''' <summary>
        ''' A new, unused file name in the folder of temporary files.
        ''' </summary>
        Public ReadOnly Property CrearRutaTmpFile As String
            Get
                Return GetPhysycalTmpPath & Guid.NewGuid().ToString("N") & ".tmp"
            End Get
        End Property

#End Region

#Region " Options and visibilities "

        ''' <summary>
        ''' Reads the options of SYS_OPCION, and then the appSettings of web.config, which replace
        ''' the options of the same name (an appSettings value "", "false", "0" or "no" is an option
        ''' that is off).
        ''' </summary>
        Public Sub LeerOpciones()
            Dim Opciones As New Dictionary(Of String, cOpcion)(StringComparer.OrdinalIgnoreCase)
            For Each R As DataRow In pBaseDatos.Tabla("SELECT CLAVE, HABILITADO, VALOR FROM SYS_OPCION").Rows
                Opciones(CStr(R("CLAVE")).Trim()) = New cOpcion(Not IsDBNull(R("HABILITADO")) AndAlso CBool(R("HABILITADO")), pTexto(R("VALOR")))
            Next
            pOpciones = Opciones
            pAplicarAppSettings(System.Configuration.ConfigurationManager.AppSettings)
        End Sub

        ''' <summary>
        ''' Loads the configuration of the signed-in user: the options again when LeerOpcionesDeNuevo
        ''' (from SYS_OPCION), the given appSettings over them, and the user's visibilities.
        ''' </summary>
        Public Sub CargarConfiguracionYVisibilidades(ByVal AppSettings As NameValueCollection, Optional ByVal LeerOpcionesDeNuevo As Boolean = True)
            If LeerOpcionesDeNuevo OrElse pOpciones Is Nothing Then LeerOpciones()
            pAplicarAppSettings(AppSettings)
            pLeerVisibilidades()
        End Sub

        Private Sub pAplicarAppSettings(ByVal AppSettings As NameValueCollection)
            If AppSettings Is Nothing Then Return
            For Each Clave As String In AppSettings.AllKeys
                If String.IsNullOrEmpty(Clave) Then Continue For
                Dim Valor As String = If(AppSettings(Clave), String.Empty)
                Dim Apagada As Boolean = Valor.Trim() = String.Empty OrElse
                                         {"false", "0", "no", "n"}.Contains(Valor.Trim().ToLowerInvariant())
                pOpciones(Clave.Trim()) = New cOpcion(Not Apagada, Valor)
            Next
        End Sub

        Private Function pOpcion(ByVal Clave As String) As cOpcion
            If pOpciones Is Nothing Then LeerOpciones()
            Dim O As cOpcion = Nothing
            If Clave IsNot Nothing AndAlso pOpciones.TryGetValue(Clave.Trim(), O) Then Return O
            Return Nothing
        End Function

        ''' <summary>
        ''' True when the option exists and is on.
        ''' </summary>
        Public Function Habilitado(ByVal Clave As String) As Boolean
            Dim O As cOpcion = pOpcion(Clave)
            Return O IsNot Nothing AndAlso O.Habilitado
        End Function

        Public Function Get_Habilitado(ByVal Clave As String) As Boolean
            Return Habilitado(Clave)
        End Function

        ''' <summary>
        ''' The value of an option that is on; "" when it is off or missing.
        ''' </summary>
        Public Function Get_ConfigValue2(ByVal Clave As String) As String
            Dim O As cOpcion = pOpcion(Clave)
            If O Is Nothing OrElse Not O.Habilitado Then Return String.Empty
            Return O.Valor
        End Function

        Public Function get_Get_ConfigValue2(ByVal Clave As String) As String
            Return Get_ConfigValue2(Clave)
        End Function

        Public Function GetOpcionValue(ByVal Clave As String) As String
            Return Get_ConfigValue2(Clave)
        End Function

        ''' <summary>
        ''' The value of the option, or PorDefecto when it is off or empty.
        ''' </summary>
        Public Function Get_ConfigValue2String(ByVal Clave As String, Optional ByVal PorDefecto As String = "") As String
            Dim Valor As String = Get_ConfigValue2(Clave)
            If String.IsNullOrEmpty(Valor) Then Return If(PorDefecto, String.Empty)
            Return Valor
        End Function

        ''' <summary>
        ''' The value of the option as a number (with "." or "," as decimal separator), or
        ''' PorDefecto when it is off or not a number.
        ''' </summary>
        Public Function Get_ConfigValue2DoubleValue(ByVal Clave As String, ByVal PorDefecto As Double) As Double
            Dim Valor As Double
            If Double.TryParse(Get_ConfigValue2(Clave).Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, Valor) Then Return Valor
            Return PorDefecto
        End Function

        ''' <summary>
        ''' The value of the option as a whole number, or PorDefecto when it is off or not one.
        ''' </summary>
        Public Function Get_ConfigValue2LongValue(ByVal Clave As String, ByVal PorDefecto As Long) As Long
            Dim Valor As Long
            If Long.TryParse(Get_ConfigValue2(Clave).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Valor) Then Return Valor
            Return PorDefecto
        End Function

        ''' <summary>
        ''' The value of an option named after EnumOpciones; Nothing when it is off.
        ''' </summary>
        Public Function Opcion(ByVal aOpcion As EnumOpciones) As Object
            Dim Clave As String = aOpcion.ToString()
            If Not Habilitado(Clave) Then Return Nothing
            Return Get_ConfigValue2(Clave)
        End Function

        ''' <summary>
        ''' Whether an element of the interface is shown: the row of SYS_VISIBILIDAD for the user's
        ''' contract, else the general row (no contract), else shown.
        ''' </summary>
        Public Function EsVisible(ByVal Clave As String) As Boolean
            If pVisibilidades Is Nothing Then pLeerVisibilidades()
            Dim Visible As Boolean
            If Clave IsNot Nothing AndAlso pVisibilidades.TryGetValue(Clave.Trim(), Visible) Then Return Visible
            Return True
        End Function

        Private Sub pLeerVisibilidades()
            Dim Visibilidades As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            ' The general rows come first, so that the rows of the contract replace them.
            Dim Sql As String = "SELECT CLAVE, VISIBLE FROM SYS_VISIBILIDAD WHERE IDCONTRATO IS NULL OR IDCONTRATO = @p0 ORDER BY CASE WHEN IDCONTRATO IS NULL THEN 0 ELSE 1 END"
            For Each R As DataRow In pBaseDatos.Tabla(Sql, CInt(pMiContratoId)).Rows
                Visibilidades(CStr(R("CLAVE")).Trim()) = Not IsDBNull(R("VISIBLE")) AndAlso CBool(R("VISIBLE"))
            Next
            pVisibilidades = Visibilidades
        End Sub

        Public ReadOnly Property ComprobarDatosArchivo As Boolean
            Get
                Return Habilitado("CONFIG_COMPROBAR_DATOS_ARCHIVO")
            End Get
        End Property

        ''' <summary>
        ''' Developer tools in forms: option CONFIG_DESARROLLO_VISIBLE, for superadministrators.
        ''' </summary>
        Public ReadOnly Property DesarrolloVisible As Boolean
            Get
                Return SUPERADMINISTRADOR AndAlso Habilitado("CONFIG_DESARROLLO_VISIBLE")
            End Get
        End Property

        Public ReadOnly Property ResaltarBloques As Boolean
            Get
                Return Habilitado("CONFIG_RESALTAR_BLOQUES")
            End Get
        End Property

        ''' <summary>
        ''' Whether errors show their whole detail to the user (option
        ''' CONFIG_MENSAJE_ERROR_AVANZADO).
        ''' </summary>
        Public ReadOnly Property ModoMensajeErrorAvanzado As Boolean
            Get
                Return Habilitado("CONFIG_MENSAJE_ERROR_AVANZADO")
            End Get
        End Property

        ''' <summary>
        ''' Minutes between the hours offered by hour selectors (option CONFIG_SELECTORHORA_LAPSO,
        ''' 15 by default).
        ''' </summary>
        Public ReadOnly Property Modo_SelectorHora_lapso As Integer
            Get
                Return CInt(Get_ConfigValue2LongValue("CONFIG_SELECTORHORA_LAPSO", 15))
            End Get
        End Property

        ''' <summary>
        ''' Calculations run asynchronously on pages (option CONFIG_CALCULOS_ASINCRONOS) when there
        ''' is a page to run them on.
        ''' </summary>
        Public Function Habilitado_CalculosAsincronos(ByVal aPag As System.Web.UI.Page) As Boolean
            Return aPag IsNot Nothing AndAlso Habilitado("CONFIG_CALCULOS_ASINCRONOS")
        End Function

        ''' <summary>
        ''' The authenticator of web service logins: the first of ASPX_DEFCUSTOM, ASPX_DEFLCALRETIA,
        ''' ASPX_DEFBC and ASPX_DEFANAVWIN that is on, else ASPX_DEFAULT.
        ''' </summary>
        Public Function EstablecerTipoValWS() As String
            For Each Tipo As String In TIPOS_VALIDACION_WS
                If Habilitado(Tipo) Then Return Tipo
            Next
            Return TIPO_VALIDACION_WS_POR_DEFECTO
        End Function

        ''' <summary>
        ''' True when the extension of the file is in the option
        ''' SEGURIDAD_TIPOS_FICHERO_PROHIBIDOS (extensions separated by ";" or ","), with Mensaje
        ''' saying so.
        ''' </summary>
        Public Function ComprobarSiFicheroEsDeUnTipoProhibido(ByVal NombreFichero As String, ByRef Mensaje As String) As Boolean
            Dim Lista As String = Get_ConfigValue2("SEGURIDAD_TIPOS_FICHERO_PROHIBIDOS")
            If String.IsNullOrEmpty(Lista) OrElse String.IsNullOrEmpty(NombreFichero) Then Return False
            Dim Extension As String = IO.Path.GetExtension(NombreFichero).TrimStart("."c).ToLowerInvariant()
            For Each Prohibida As String In Lista.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If Prohibida.Trim().TrimStart("."c).ToLowerInvariant() = Extension Then
                    Mensaje = GetWord("¬Tipo de fichero no permitido") & " (" & NombreFichero & ")"
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The licence check of the program (cCheckLc.CheckLc). When it refuses without saying why,
        ''' Mensaje gets a general text.
        ''' </summary>
        Public Function ComprobarValidezDeLicencia(ByRef Mensaje As String) As Boolean
            Dim Lc As New cCheckLc()
            Dim Com As cComunArea = Me
            If Lc.CheckLc(Com, Mensaje) Then Return True
            If String.IsNullOrEmpty(Mensaje) Then Mensaje = "¬La licencia de la aplicación no es válida"
            Return False
        End Function

#End Region

#Region " Words "

        ''' <summary>
        ''' The language of the words: the one set here, else the user's, else option
        ''' CONFIG_IDIOMA, else "es".
        ''' </summary>
        Public Property Traducir As String
            Get
                If Not String.IsNullOrEmpty(pTraducir) Then Return pTraducir
                If Not String.IsNullOrEmpty(pIdiomaUsuario) Then Return pIdiomaUsuario
                Return Get_ConfigValue2String("CONFIG_IDIOMA", IDIOMA_POR_DEFECTO)
            End Get
            Set(ByVal value As String)
                pTraducir = If(value, String.Empty).Trim()
            End Set
        End Property

        ''' <summary>
        ''' The text in the current language (or in Idioma). A text with "¬" keeps what comes before
        ''' the mark and translates what follows it ("WS2000|¬Error" gives "WS2000|" and the word of
        ''' "Error"); in a text with "[%¬...%]" parts (messages kept to be shown later) each part is
        ''' translated on its own, and other "[%...%]" stay as they are. A word missing from
        ''' SYS_PALABRA is answered as its key.
        ''' </summary>
        Public Function GetWord(ByVal Texto As String, Optional ByVal Idioma As String = Nothing) As String
            If Texto Is Nothing Then Return String.Empty
            If Texto.Contains("[%" & MARCA_TRADUCCION) Then
                Dim Lengua As String = Idioma
                Return SegmentoATraducir.Replace(Texto, Function(M As Match) GetWord(MARCA_TRADUCCION & M.Groups(1).Value, Lengua))
            End If
            Dim Prefijo As String = String.Empty
            Dim Clave As String = Texto
            Dim Marca As Integer = Texto.IndexOf(MARCA_TRADUCCION)
            If Marca >= 0 Then
                Prefijo = Texto.Substring(0, Marca)
                Clave = Texto.Substring(Marca + 1)
            End If
            If Clave.Length = 0 Then Return Prefijo
            If String.IsNullOrEmpty(Idioma) Then
                Try
                    Idioma = Traducir
                Catch ex As Exception
                    ' The options could not be read (no database): the default language.
                    Idioma = IDIOMA_POR_DEFECTO
                End Try
            End If
            Return Prefijo & pPalabra(Clave, Idioma)
        End Function

        Private Function pPalabra(ByVal Clave As String, ByVal Idioma As String) As String
            Dim Palabras As Dictionary(Of String, String) = Nothing
            If Not pPalabras.TryGetValue(Idioma, Palabras) Then
                Try
                    Palabras = New Dictionary(Of String, String)()
                    For Each R As DataRow In pBaseDatos.Tabla("SELECT CLAVE, TEXTO FROM SYS_PALABRA WHERE IDIOMA = @p0", Idioma).Rows
                        Palabras(CStr(R("CLAVE"))) = pTexto(R("TEXTO"))
                    Next
                    pPalabras(Idioma) = Palabras
                Catch ex As Exception
                    ' Without the database the text is answered untranslated; the words are read
                    ' again on the next call.
                    Return Clave
                End Try
            End If
            Dim Palabra As String = Nothing
            If Palabras.TryGetValue(Clave, Palabra) Then Return Palabra
            Return Clave
        End Function

#End Region

#Region " Culture and formats "

        ''' <summary>
        ''' The culture of the user (SYS_USUARIO.CULTURA), else the value of option CONFIG_CULTURA,
        ''' else es-ES.
        ''' </summary>
        Public ReadOnly Property Cultura As CultureInfo
            Get
                Dim Nombre As String = pCulturaUsuario
                If String.IsNullOrEmpty(Nombre) Then Nombre = Get_ConfigValue2String("CONFIG_CULTURA", CULTURA_POR_DEFECTO)
                If pCultura Is Nothing OrElse Not String.Equals(pCultura.Name, Nombre, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        pCultura = CultureInfo.GetCultureInfo(Nombre)
                    Catch ex As CultureNotFoundException
                        pCultura = CultureInfo.GetCultureInfo(CULTURA_POR_DEFECTO)
                    End Try
                End If
                Return pCultura
            End Get
        End Property

        Public ReadOnly Property SeparadorDecimales As String
            Get
                Return Cultura.NumberFormat.NumberDecimalSeparator
            End Get
        End Property

        ''' <summary>
        ''' The date format: the short date of the culture when CONFIG_CULTURA is on, else
        ''' dd/MM/yyyy.
        ''' </summary>
        Public ReadOnly Property FormatoFecha As String
            Get
                If Habilitado("CONFIG_CULTURA") Then Return Cultura.DateTimeFormat.ShortDatePattern
                Return "dd/MM/yyyy"
            End Get
        End Property

        Public ReadOnly Property FormatoHora As String
            Get
                Return "HH:mm"
            End Get
        End Property

        Public ReadOnly Property FormatoHoraSegundos As String
            Get
                Return "HH:mm:ss"
            End Get
        End Property

        Public ReadOnly Property FormatoFechaHora As String
            Get
                Return FormatoFecha & " " & FormatoHora
            End Get
        End Property

        Public ReadOnly Property FormatoFechaHoraSegundos As String
            Get
                Return FormatoFecha & " " & FormatoHoraSegundos
            End Get
        End Property

        ''' <summary>
        ''' Excel's number format (mso-number-format) for whole numbers with thousands.
        ''' </summary>
        Public ReadOnly Property msoNumberFormat_Entero As String
            Get
                Return "\#\,\#\#0"
            End Get
        End Property

        ''' <summary>
        ''' Excel's number format for numbers with Decimales decimals.
        ''' </summary>
        Public Function msoNumberFormat_Decimal(ByVal Decimales As Integer) As String
            If Decimales <= 0 Then Return msoNumberFormat_Entero
            Return msoNumberFormat_Entero & "\." & New String("0"c, Decimales)
        End Function

        ''' <summary>
        ''' Excel's number format for dates, from FormatoFecha (dd/MM/yyyy gives dd\/mm\/yyyy).
        ''' </summary>
        Public ReadOnly Property msoNumberFormat_DateFormat As String
            Get
                Return FormatoFecha.Replace("M", "m").Replace("/", "\/").Replace("-", "\-").Replace(".", "\.")
            End Get
        End Property

        ''' <summary>
        ''' The time zones of the people in the program (the zones of the active employees,
        ''' VW_EMPLEADO.ZONAHORARIA), by their id; read once for the session.
        ''' </summary>
        Public ReadOnly Property Get_TimeZonesUtilizadas As Dictionary(Of String, cTimeZoneInfo)
            Get
                If pTimeZonesUtilizadas Is Nothing Then
                    Dim Zonas As New Dictionary(Of String, cTimeZoneInfo)(StringComparer.OrdinalIgnoreCase)
                    For Each R As DataRow In pBaseDatos.Tabla("SELECT DISTINCT ZONAHORARIA FROM VW_EMPLEADO WHERE ACTIVO = 1 AND ZONAHORARIA IS NOT NULL").Rows
                        Dim Zona As New cTimeZoneInfo(CStr(R("ZONAHORARIA")))
                        If Not Zonas.ContainsKey(Zona.Id) Then Zonas.Add(Zona.Id, Zona)
                    Next
                    pTimeZonesUtilizadas = Zonas
                End If
                Return pTimeZonesUtilizadas
            End Get
        End Property

#End Region

#Region " Browser "

        Private Shared Function pAgenteUsuario() As String
            Dim Ctx As System.Web.HttpContext = System.Web.HttpContext.Current
            If Ctx Is Nothing OrElse Ctx.Request Is Nothing Then Return String.Empty
            Return If(Ctx.Request.UserAgent, String.Empty)
        End Function

        ''' <summary>
        ''' The browser of the current request is Internet Explorer.
        ''' </summary>
        Public ReadOnly Property EsExplorer As Boolean
            Get
                Dim Agente As String = pAgenteUsuario()
                Return Agente.Contains("MSIE ") OrElse Agente.Contains("Trident/")
            End Get
        End Property

        ''' <summary>
        ''' The browser of the current request is Internet Explorer 9 or older.
        ''' </summary>
        Public Function EsExplorer9_O__Menor() As Boolean
            Dim M As Match = Regex.Match(pAgenteUsuario(), "MSIE (\d+)")
            Return M.Success AndAlso CInt(M.Groups(1).Value) <= 9
        End Function

#End Region

#Region " User "

        ''' <summary>
        ''' Loads the general data of the user of a contract (SYS_CONTRATO with its SYS_USUARIO) and
        ''' the user's employee. Throws when the contract does not exist.
        ''' </summary>
        Public Sub BuscarDatosGenerales_ConIdContrato(ByVal IdContrato As Integer)
            Dim Dt As DataTable = pBaseDatos.Tabla(SQL_DATOS_GENERALES & " WHERE C.IDCONTRATO = @p0", IdContrato)
            If Dt.Rows.Count = 0 Then Throw New cCIBException(GetWord("¬No existe el contrato") & " " & IdContrato.ToString())
            pCargarDatosGenerales(Dt.Rows(0))
        End Sub

        ''' <summary>
        ''' The same for the current contract of a person (DNI): active and not ended, the most
        ''' recent first. Throws when the person has none.
        ''' </summary>
        Public Sub BuscarDatosGenerales_ConPersonalId_(ByVal DNI As String)
            Dim Dt As DataTable = pBaseDatos.Tabla(SQL_DATOS_GENERALES &
                " WHERE C.DNI = @p0 AND C.ACTIVO AND (C.FECHABAJA IS NULL OR C.FECHABAJA >= CURRENT_DATE)" &
                " ORDER BY C.FECHAALTA DESC, C.IDCONTRATO DESC", DNI)
            If Dt.Rows.Count = 0 Then Throw New cCIBException(GetWord("¬No existe un contrato en vigor para") & " " & DNI)
            pCargarDatosGenerales(Dt.Rows(0))
        End Sub

        Private Const SQL_DATOS_GENERALES As String =
            "SELECT C.IDCONTRATO, C.DNI, C.IDEMPRESA, C.SUPERADMINISTRADOR, U.ALIAS, U.NOMBRE, U.APELLIDOS, U.IDIOMA, U.CULTURA" &
            " FROM SYS_CONTRATO C INNER JOIN SYS_USUARIO U ON U.DNI = C.DNI"

        Private Sub pCargarDatosGenerales(ByVal R As DataRow)
            pMiContratoId = CDbl(R("IDCONTRATO"))
            pMiDNI = pTexto(R("DNI"))
            pMiAlias = pTexto(R("ALIAS"))
            pMiNombre = CadenaNombre_(R("NOMBRE"), R("APELLIDOS"))
            pIdEmpresa = pTexto(R("IDEMPRESA"))
            pSuperAdministrador = Not IsDBNull(R("SUPERADMINISTRADOR")) AndAlso CBool(R("SUPERADMINISTRADOR"))
            pIdiomaUsuario = pTexto(R("IDIOMA")).Trim()
            pCulturaUsuario = pTexto(R("CULTURA")).Trim()
            pVisibilidades = Nothing

            ' The employee of the contract.
            pMiEmpleado = Nothing
            Dim Empleado As New cEmpleado(Me)
            If Empleado.LoadXContrato(CInt(pMiContratoId).ToString()) Then pMiEmpleado = Empleado
        End Sub

        Public ReadOnly Property MiContratoId As Double
            Get
                Return pMiContratoId
            End Get
        End Property

        Public ReadOnly Property MiDNI As String
            Get
                Return pMiDNI
            End Get
        End Property

        ''' <summary>
        ''' Name and surnames of the user.
        ''' </summary>
        Public ReadOnly Property MiNombre As String
            Get
                Return pMiNombre
            End Get
        End Property

        Public ReadOnly Property IdEmpresa As String
            Get
                Return pIdEmpresa
            End Get
        End Property

        Public ReadOnly Property SUPERADMINISTRADOR As Boolean
            Get
                Return pSuperAdministrador
            End Get
        End Property

        ''' <summary>
        ''' The employee of the signed-in user; Nothing before BuscarDatosGenerales_* (the session
        ''' has then no user).
        ''' </summary>
        Public ReadOnly Property MiEmpleadoObject As cEmpleadoBase
            Get
                Return pMiEmpleado
            End Get
        End Property

        ''' <summary>
        ''' The case file of the current request (query string IdExpediente), "" when none.
        ''' </summary>
        Public ReadOnly Property IdExpediente As String
            Get
                Return pParametroDePeticion("IdExpediente")
            End Get
        End Property

        ''' <summary>
        ''' The web task of the current request (query string IdTareaWEB), "" when none.
        ''' </summary>
        Public ReadOnly Property IdTareaWEB As String
            Get
                Return pParametroDePeticion("IdTareaWEB")
            End Get
        End Property

        Private Shared Function pParametroDePeticion(ByVal Nombre As String) As String
            Dim Ctx As System.Web.HttpContext = System.Web.HttpContext.Current
            If Ctx Is Nothing Then Return String.Empty
            Return If(Ctx.Request.QueryString(Nombre), String.Empty)
        End Function

        ''' <summary>
        ''' Name and surnames joined by a space, leaving out the empty ones.
        ''' </summary>
        Public Function CadenaNombre_(ByVal Nombre As Object, ByVal Apellidos As Object) As String
            Dim N As String = pTexto(Nombre).Trim()
            Dim A As String = pTexto(Apellidos).Trim()
            If N.Length = 0 Then Return A
            If A.Length = 0 Then Return N
            Return N & " " & A
        End Function

#End Region

#Region " Credentials "

        ''' <summary>
        ''' A credential for the URL for the user's contract (see cCredencial).
        ''' </summary>
        Public Sub CrearCredencial(ByVal URL As String, ByRef Mensaje As String)
            cCredencial.CrearCredencial(Me, URL, Mensaje)
        End Sub

        ''' <summary>
        ''' The pages the user usually goes to get their credential too.
        ''' </summary>
        Public Sub AniadirURLHabitualParaControlDeCredenciales(ByVal URL As String)
            If String.IsNullOrEmpty(URL) Then Return
            CrearCredencial(URL, String.Empty)
        End Sub

#End Region

#Region " Forms and repositories "

        ''' <summary>
        ''' The XML schema the program works with: its version (option CONFIG_VERSIONESQUEMAXML,
        ''' 1 when off), not in design (a form in design has its own).
        ''' </summary>
        Public ReadOnly Property MiEsquemaXML As cSys_EsquemaXMLBase
            Get
                Return New cSys_EsquemaXMLBase(CType(Get_ConfigValue2LongValue("CONFIG_VERSIONESQUEMAXML", 1), cSys_EsquemaXMLBase.eVersionEsquemaXML), False)
            End Get
        End Property

        Public Sub GenerarEsquemaXMLV1(ByVal NombreFormulario As String)
            cEsquemaXMLGenerador.GenerarEsquemaXML_FormularioSimple(Me, NombreFormulario, cSys_EsquemaXMLBase.eVersionEsquemaXML.V1)
        End Sub

        ''' <summary>
        ''' The development repositories, with their children.
        ''' </summary>
        Public ReadOnly Property RepositoriosDeDesarrollo As List(Of cRepositorio)
            Get
                Return cRepositorio.Repositorios(Me, True)
            End Get
        End Property

        ''' <summary>
        ''' The repository aId: searched in aLista (and its children) when one is given, else read
        ''' from the database. Nothing when there is none.
        ''' </summary>
        Public Function RepositorioXId(ByVal aId As String, ByVal aLista As List(Of cRepositorio)) As cRepositorio
            If aLista Is Nothing Then Return cRepositorio.Cargar(Me, aId)
            For Each Rep As cRepositorio In aLista
                If String.Equals(Rep.Id, aId, StringComparison.OrdinalIgnoreCase) Then Return Rep
                Dim Hijo As cRepositorio = RepositorioXId(aId, Rep.Hijos)
                If Hijo IsNot Nothing Then Return Hijo
            Next
            Return Nothing
        End Function

#End Region

#Region " Log and errors "

        ''' <summary>
        ''' Writes a line to SYS_LOG: its text, type (TRAZA, ERROR, LOGIN…), origin and user (the
        ''' signed-in user when not given). A failure to write is not passed on.
        ''' </summary>
        Public Sub Log(ByVal Texto As String, Optional ByVal Tipo As String = "TRAZA", Optional ByVal Origen As String = "", Optional ByVal Usuario As String = "")
            Try
                If String.IsNullOrEmpty(Tipo) Then Tipo = eLogTipo.TRAZA.ToString()
                If String.IsNullOrEmpty(Usuario) Then Usuario = If(String.IsNullOrEmpty(pMiAlias), pMiDNI, pMiAlias)
                Dim Contrato As Object = Nothing
                If pMiContratoId > 0 Then Contrato = CInt(pMiContratoId)
                pBaseDatos.Ejecutar("INSERT INTO SYS_LOG (FECHA, TIPO, TEXTO, ORIGEN, USUARIO, IDCONTRATO) VALUES (CURRENT_TIMESTAMP, @p0, @p1, @p2, @p3, @p4)",
                                    Tipo, If(Texto, String.Empty), If(Origen, String.Empty), If(Usuario, String.Empty), Contrato)
            Catch ex As Exception
                System.Diagnostics.Trace.TraceError("SYS_LOG: " & ex.Message & " - " & Texto)
            End Try
        End Sub

        Public Sub Log(ByVal Texto As String, ByVal Tipo As eLogTipo, Optional ByVal Origen As String = "", Optional ByVal Usuario As String = "")
            Log(Texto, Tipo.ToString(), Origen, Usuario)
        End Sub

        ''' <summary>
        ''' Logs an exception as an ERROR, with its whole detail.
        ''' </summary>
        Public Sub Log(ByVal Excepcion As Exception, Optional ByVal Origen As String = "")
            Dim CIBEx As cCIBException = TryCast(Excepcion, cCIBException)
            If CIBEx Is Nothing Then CIBEx = New cCIBException(Excepcion)
            If String.IsNullOrEmpty(Origen) Then Origen = CIBEx.Procedimiento
            Log(CIBEx.MensajeCompleto(True), "ERROR", Origen)
        End Sub

        ''' <summary>
        ''' Logs an error (type ERROR, origin Procedimiento, InfoAdicional after the text). With
        ''' ParaElUsuario the text is also kept as MensajeErrorUsuario.
        ''' </summary>
        Public Sub TrataError(ByVal Mensaje As String, ByVal Procedimiento As String, ByVal InfoAdicional As String, ByVal ParaElUsuario As Boolean)
            Dim Texto As String = If(Mensaje, String.Empty)
            If Not String.IsNullOrEmpty(InfoAdicional) Then Texto &= " [" & InfoAdicional & "]"
            Log(Texto, "ERROR", Procedimiento)
            If ParaElUsuario Then pMensajeErrorUsuario = GetWord(Mensaje)
        End Sub

        ''' <summary>
        ''' The last error kept for the user by TrataError; "" when none.
        ''' </summary>
        Public ReadOnly Property MensajeErrorUsuario As String
            Get
                Return pMensajeErrorUsuario
            End Get
        End Property

#End Region

        Private Shared Function pTexto(ByVal Valor As Object) As String
            If Valor Is Nothing OrElse IsDBNull(Valor) Then Return String.Empty
            Return CStr(Valor)
        End Function

    End Class

End Namespace
