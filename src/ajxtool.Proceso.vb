' Provides script-callable JSON web methods for a workflow process page. They cover delegating
' process control, choosing and listing projects for autocomplete, creating a follow-up activity,
' assuming control, and editing the nodes of a process diagram field. Most methods first reload
' per-page state with getProcesoAux or getCComunAux, keyed by the identifier the page sends, and
' only then read cCom, Agenda, Proceso and BD, so that call has to come first. The project methods
' instead take the page object straight from session under IdVsesion and reopen its own data
' access. Failures come back as text in the result, and the database or common area is closed in
' Finally blocks.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services

Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Apunte.cComunArea
Imports _Apunte
Imports _Apunte.cFasesSessionPrefix
Imports _Comunes.cWebServicesBase

Partial Public Class ajxtool
    Inherits WebService

    ''' <summary>
    ''' Page helper read by WFDiagram_Comun once getCComunAux has succeeded; its Formulario is the
    ''' base form searched for the diagram sub-form.
    ''' </summary>
    Dim pAux As cAuxPage_


    ''' <summary>
    ''' Applies an employee picked in the delegation autocomplete to the current process. rs(0)
    ''' carries error text and rs(1) becomes "ok" on success, so the client must check both slots.
    ''' </summary>
    <WebMethod(enableSession:=True), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)> _
    Public Function autocompleteDelegUiSelected(ByVal value As String _
        , ByVal Mode As String _
        , ByVal Name As String _
        , ByVal nbForm As String _
        , ByVal IdValue As String _
        , ByVal IdVsesion As String _
        , ByVal nbcampo As String) As String()
        ' Two slots: index 0 holds the error message and index 1 holds the success flag.
        Dim rs(1) As String

        Dim pError As String = String.Empty
        ' Returns before the Try when session state cannot be loaded, so the Finally that closes
        ' cCom does not run on this path.
        If Not getProcesoAux(IdVsesion, pError) Then
            rs(0) = pError
            TrataErropAux(rs(0), "autocompleteDelegUiSelected")
            Return rs
        End If

        Try
            ' Delegation only makes sense on an agenda entry that is a process; any other agenda
            ' is reported as a missing resource.
            If Not Agenda.EsProceso Then
                rs(0) = cCom.GetWord("¬Error el recurso al que intenta acceder no se encuentra", Nothing)
                TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                Return rs
            End If
            Dim Empleado As New _Apunte.cEmpleado(cCom)
            ' value is treated as the chosen employee's contract id, and an id that does not load
            ' is reported as a missing resource.
            If Not Empleado.LoadXContrato(value) Then
                rs(0) = cCom.GetWord("¬Error el recurso al que intenta acceder no se encuentra", Nothing)
                TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                Return rs
            End If

            Dim Mensaje As String = String.Empty
            ' Mode "D" hands control of the process to the chosen employee; any other value adds
            ' that employee as an extra delegate. Each branch checks its own permission first.
            Select Case Mode
                Case "D"
                    'DELEGAR PROCESO
                    If Not Agenda.Proceso.ElUsuarioActualPuedeDelegar Then
                        rs(0) = cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                        TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                        Return rs
                    End If
                    ' The current user's contract id is passed as the giver. On refusal, Mensaje
                    ' holds the text that GetWord resolves for display.
                    If Not Proceso.DelegarControlDelProceso(cCom.MiContratoId.ToString(), Empleado.IDContrato, Mensaje) Then
                        rs(0) = cCom.GetWord(Mensaje)
                        TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                        Return rs
                    End If
                Case Else
                    If Not Agenda.Proceso.ElUsuarioActualPuedeAniadirDelegado Then
                        rs(0) = cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                        TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                        Return rs
                    End If
                    If Not Proceso.AniadirDelegadoControlDelProceso(cCom.MiContratoId.ToString(), Empleado.IDContrato, Mensaje) Then
                        rs(0) = cCom.GetWord(Mensaje)
                        TrataErropAux(rs(0), "autocompleteDelegUiSelected")
                        Return rs
                    End If
            End Select
            ' Reached only when the selected branch's permission check and operation both
            ' succeeded.
            rs(1) = "ok"

        Catch ex As Exception
            rs(0) = ex.Message
            TrataErropAux(rs(0), "autocompleteDelegUiSelected")
            Return rs
        Finally
            ' Runs on every return inside the Try, including the early error returns, so cCom is
            ' closed once per call.
            Cerrar(cCom)
        End Try
        Return rs
    End Function


    ''' <summary>
    ''' Resolves a project id typed or picked in the project autocomplete. rs(0) is the error text,
    ''' rs(1) the project id and rs(2) the client-and-project display name. On success the id is
    ''' also written into the agenda held by the session page object, where later calls can read it.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json), _
     WebMethod(enableSession:=True)> _
    Public Function autocompleteProyecto_Select(ByVal proy As String _
                                              , ByVal IdValue As String _
                                              , ByVal IdVsesion As String) As String()

        Dim ValosGlob As cComunArea = HttpContext.Current.Session.Item("VariablesGlobales")

        Dim rs(2) As String

        Dim lstAuto As New List(Of cAutocomplete_Item)
        ' The page object is stored in session under the identifier the client sends, so a stale
        ' or wrong identifier yields the session error.
        Dim pAuxPage As cWFProcesoAux_ = HttpContext.Current.Session.Item(IdVsesion)
        If pAuxPage Is Nothing Then
            rs(0) = "Error al cargar los datos de sesión"
            Return rs
        Else
            Dim pCom As cComunArea = pAuxPage.pb_Com
            Dim BD As _Comunes.cbasedatos = pCom.BaseDatos
            ' The debug flag is copied from the global session variables before reopening, so this
            ' call traces like the rest of the session.
            BD.debug = ValosGlob.BaseDatos.debug
            pCom.Reabrir()
            Dim pDebug = BD.debug
            Try


                Dim NewProyecto As New cProyecto(pCom)
                If Not NewProyecto.LoadXId(proy) Then
                    rs(0) = "¬No existe"
                    Return rs
                End If

                ' Mutates the agenda on the session object itself; autocompleteUiProyectList later
                ' compares its IdProyecto against the available list.
                pAuxPage.pAgenda.IdProyecto = NewProyecto.Id
                rs(1) = NewProyecto.Id
                rs(2) = NewProyecto.NombreClienteYProyecto

            Catch ex As Exception
                rs(0) = ex.Message
                TrataErropAux(rs(0), "autocompleteProyecto_Select")
            Finally
                BD.Cerrar()
            End Try
        End If
        Return rs


    End Function


    ''' <summary>
    ''' Builds the JSON list for the project autocomplete. It keeps the available projects that
    ''' match every search token, then makes sure the agenda's current project also appears when it
    ''' is not one of them. The result is a serialized list of label/value/active items, or an empty
    ''' string after an error.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json), _
     WebMethod(enableSession:=True)> _
    Public Function autocompleteUiProyectList(ByVal buscar As String _
                                            , ByVal nbForm As String _
                                            , ByVal IdValue As String _
                                            , ByVal IdVsesion As String _
                                            , ByVal nbcampo As String) As String

        Dim ValosGlob As cComunArea = HttpContext.Current.Session.Item("VariablesGlobales")

        Dim lstAuto As New List(Of cAutocomplete_Item)
        Dim pAuxPage As cWFProcesoAux_ = HttpContext.Current.Session.Item(IdVsesion)
        If pAuxPage Is Nothing Then Return "Error: al cargar los datos de sesión"

        ' An empty search becomes "*", which turns into the pattern "***" and matches every name.
        If IsNull(buscar) Then buscar = "*"

        ' Splits the search text into normalized tokens; pProyectLikePattenr requires every token
        ' to match.
        Dim BuscarArr() As String = pStr2PattenrArr(buscar)

        Dim pCom As cComunArea = pAuxPage.pb_Com
        Dim BD As _Comunes.cbasedatos = pCom.BaseDatos
        BD.debug = ValosGlob.BaseDatos.debug

        If BD Is Nothing Then Return CBool(False)

        pCom.Reabrir()
        Dim pDebug = BD.debug
        Try
            ' A Nothing result is replaced by an empty collection so that Contains and the loop
            ' still work.
            Dim Proyectos As Collection = cProyecto.ListaProyectosDisponibles(pCom, pCom.MiContratoId, String.Empty)
            If Proyectos Is Nothing Then Proyectos = New Collection

            Dim UltCliente As String = String.Empty
            Dim IdxCliente As String = String.Empty
            ' Collection.Contains tests keys, so this relies on the collection being keyed by
            ' project id. When the current project is missing, IdxCliente holds its normalized
            ' label for placement below.
            If Not Proyectos.Contains(pAuxPage.pAgenda.IdProyecto) Then
                IdxCliente = NormalizarCadenaParaComparaciones("<b>" & pAuxPage.pAgenda.NbCliente & "</b> [" & pAuxPage.pAgenda.IdProyecto & "] " & pAuxPage.pAgenda.NBProyecto)
            End If

            For Each TmpPP As cProyecto In Proyectos
                If Not pProyectLikePattenr(BuscarArr, TmpPP) Then Continue For
                Dim newItem As New cAutocomplete_Item
                newItem.label = "<b>" & TmpPP.NBClienteParaListaRapida & "</b> [" & TmpPP.Id & "] " & TmpPP.Nombre
                newItem.value = TmpPP.Id
                newItem.active = True
                lstAuto.Add(newItem)
                ' Inserts the current project after the first listed item whose normalized label
                ' sorts at or above IdxCliente and above the previous label. Example: with labels
                ' normalizing to "a..." and "c..." and IdxCliente "b...", item "a" fails and sets
                ' UltCliente, then "c" passes and the extra entry follows it. Clearing IdxCliente
                ' afterwards stops a second insertion.
                If Not IsNull(IdxCliente) AndAlso IdxCliente <= NormalizarCadenaParaComparaciones(newItem.label) And IdxCliente > UltCliente Then
                    Dim newCliente As New cAutocomplete_Item
                    newCliente.label = pAuxPage.pAgenda.NbCliente
                    newCliente.value = pAuxPage.pAgenda.IdProyecto
                    newCliente.active = True
                    lstAuto.Add(newCliente)
                    IdxCliente = String.Empty
                Else
                    UltCliente = NormalizarCadenaParaComparaciones(newItem.label)
                End If
            Next
            ' If no listed item qualified, for instance because the filter removed them all, the
            ' current project is appended at the end, using its normalized label as text.
            If Not IsNull(IdxCliente) Then
                Dim newItem As New cAutocomplete_Item
                newItem.label = IdxCliente
                newItem.value = pAuxPage.pAgenda.IdProyecto
                newItem.active = True
                lstAuto.Add(newItem)
            End If
            Dim serializer As String
            ' Serializes label, value and active as a JSON array string, which the script method
            ' then wraps as a string result.
            serializer = (New Script.Serialization.JavaScriptSerializer).Serialize(lstAuto)
            Return serializer
        Catch ex As Exception
            If pCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, pCom, "WFProceso.autocompleteUiProyectList", False)
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
        ' Reached only after an exception, once the error handler has run and the connection is
        ' closed.
        Return String.Empty


    End Function


    ''' <summary>
    ''' Turns raw search text into tokens. Example: " Obra  Norte% " is lowercased, trimmed, has
    ''' runs of two or three spaces collapsed and "%" turned into "*", giving "obra norte*", then is
    ''' split into "obra" and "norte*" and each token is normalized.
    ''' </summary>
    Protected Shared Function pStr2PattenrArr(ByVal Pattern As String) As String()
        Dim strArr() As String
        ' Only three- and two-space runs are collapsed, so longer runs still leave empty tokens
        ' after Split.
        Dim limpiar As String = Pattern.ToLower.Trim.Replace("   ", " ").Replace("  ", " ").Replace("%", "*")
        strArr = limpiar.Split(" ")
        For i As Integer = 0 To strArr.Length - 1
            strArr(i) = NormalizarCadenaParaComparaciones(strArr(i))
        Next
        Return strArr

    End Function
    ''' <summary>
    ''' Returns True only when every non-empty token matches the project, or when there are no
    ''' tokens. Example: tokens "12" and "obra" accept project 12 named "Obra norte", but reject
    ''' project 40 named "Obra sur" with client 7 unless one of its names contains "12".
    ''' </summary>
    Protected Shared Function pProyectLikePattenr(ByVal Patterns() As String _
                                            , ByVal P As _Apunte.cProyecto) As Boolean
        Dim patron As String = String.Empty
        Dim res As Boolean = False
        For i As Integer = 0 To Patterns.Length - 1
            If isNull(Patterns(i)) Then Continue For
            Dim OK As Boolean = False
            ' A numeric token also matches on exact client id or project id, besides the name
            ' checks below.
            If IsNumeric(Patterns(i)) Then
                If P.IdCliente = Patterns(i) Then OK = True
                If P.Id = Patterns(i) Then OK = True
            End If
            ' Wrapping in "*" makes the token a substring test under VB Like, so a user's "*" or
            ' "%" acts as a wildcard inside it.
            patron = "*" & Patterns(i) & "*"
            If NormalizarCadenaParaComparaciones(P.NBClienteParaListaRapida) Like patron Then OK = True
            If NormalizarCadenaParaComparaciones(P.Nombre) Like patron Then OK = True
            ' A token that matched nothing rejects the project at once, which gives AND semantics
            ' across tokens.
            If Not OK Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Creates the follow-up activity of the current agenda entry after validating date, type and
    ''' duration. rsp(0) is the error text. rsp(1) is a JavaScript statement the client runs to open
    ''' the new activity, either in a new window or tab or by navigating in place.
    ''' </summary>
    <WebMethod(enableSession:=True), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)> _
    Public Function NuevaActividadSiguiente(ByVal aIdentif As String _
                                                          , ByVal nw As Boolean _
                                                          , ByVal aFecha As String _
                                                          , ByVal aHora As String _
                                                          , ByVal aDur As String _
                                                          , ByVal aTpAg As String _
                                                          , ByVal aTpPr As String _
                                                          , ByVal aAsunto As String _
                                                          , ByVal CopyP As Boolean) As String()
        Dim rsp(1) As String


        ' getProcesoAux writes any load error straight into rsp(0).
        If Not getProcesoAux(aIdentif, rsp(0)) Then
            TrataErropAux(rsp(0), "NuevaActividadSiguiente")
            Return rsp
        End If

        Try


            ' Stops when the user cannot see the add-next-activity option; rsp(0) is returned as
            ' it stands.
            If Not cCom.EsVisible("AGENDA_ANIADIRPROXIMA") OrElse rsp(0) = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado" Then
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If

            'formateamos la fecha
            Dim Fecha As New cCIBFechaHora(aFecha)
            Dim FHora As New cCIBHora(aHora)
            Fecha.Hora = FHora.Hora : Fecha.Minuto = FHora.Minuto
            ' Date and typed hour/minute are combined and then converted from the user's time zone
            ' to the system's. Only the date part of the result is used below, while
            ' CrearSiguiente receives FHora as typed.
            Fecha = cUtilMisc.TimeZoneUsuario_A_TimezoneSistema(New cCIBFechaHoraSegundos(Fecha), Me.cCom)

            If Fecha.IsNothing Then
                rsp(0) = "¬Falta la fecha de la próxima actividad"
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If


            'Comprobamos que la fecha sea posterior a la de la actividad
            Dim FechaAhora As New _Comunes.cCIBFecha(BD.Now())
            ' Compares dates only, so a follow-up on the same day as the current activity is
            ' accepted.
            If Fecha.Fecha < Agenda.Fecha.Fecha Then
                rsp(0) = "¬La fecha es incorrecta. Tiene que ser posterior a la fecha de la actividad"
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If
            If IsNull(aTpAg) Then
                rsp(0) = "¬Falta el tipo de actividad"
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If
            ' Activity type "5" additionally requires a process type in aTpPr.
            If aTpAg = "5" And IsNull(aTpPr) Then
                rsp(0) = "¬Falta el tipo de proceso"
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If
            ' Appending ":00" lets an hours:minutes duration parse as a TimeSpan. Example: "1:30"
            ' becomes "1:30:00", which is 90 minutes.
            Dim StrDur As String = String.Concat(aDur, ":00")
            Dim Dur As TimeSpan
            If Not TimeSpan.TryParse(StrDur, Dur) Then
                rsp(0) = "¬Error: La duración no es válida"
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If
            ' TotalMinutes is converted to Integer; whole-minute inputs such as the example above
            ' convert exactly.
            Dim Min As Integer = Dur.TotalMinutes
            Dim pag As String
            'creamos la nueva actividad
            Dim oAgProxima As cAgenda = Agenda.CrearSiguiente(CType(aTpAg, eCatalogAgenda), New _Comunes.cCIBFecha(Fecha.Fecha), FHora, Min, aAsunto, CopyP, aTpPr)
            If oAgProxima Is Nothing Then
                rsp(0) = cCom.GetWord("¬No se ha podido crear la actividad")
                TrataErropAux(rsp(0), "NuevaActividadSiguiente")
                Return rsp
            End If


            ' The new activity opens on the process page, identified by its agenda id.
            pag = "./WFProceso.aspx?Id=" & oAgProxima.IdAgenda
            rsp(1) = String.Empty
            ' A new window is used when the caller asks for it or the configuration option is
            ' enabled.
            If nw Or cCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA") Then
                Dim Config As String = cCom.Get_ConfigValue2String("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA", String.Empty).ToLower.Trim
                ' A configured value of "_tab" gives an empty features string, which lets the
                ' browser open a tab. Otherwise a fixed-size popup is requested.
                Dim VentanaProps As String = IIf(Config = "_tab", String.Empty, "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,width=1000,height=800")

                ' The window name "Proceso_<id>" is per activity, so opening the same activity
                ' again targets the same window.
                rsp(1) = " window.open(" _
                        & cUtilCadena.Str2JavascriptParametro(pag, "'") _
                        & ",'Proceso_" & oAgProxima.IdAgenda & "'," _
                        & cUtilCadena.Str2JavascriptParametro(VentanaProps, "'") _
                        & ");"
            Else
                ' The in-place branch adds "&navigate=1" before the credential is created below,
                ' so the credential gets the same string the script navigates to.
                pag = pag & "&navigate=1"
                rsp(1) = "location.href=" & cUtilCadena.Str2JavascriptParametro(pag, "'") & ";"
            End If
            cCom.CrearCredencial(pag, "")
            Return rsp

        Catch ex As Exception
            rsp(0) = ex.Message
            TrataErropAux(rsp(0), "NuevaActividadSiguiente")
            Return rsp
        Finally
            Cerrar(BD)
        End Try
    End Function

    ''' <summary>
    ''' Finds the first process button whose IdTipo equals aIdTipo. It walks the two nested sorted
    ''' lists and their button lists in key order, and returns Nothing when the helper, its list or
    ''' a match is absent.
    ''' </summary>
    Protected Function pAuxBuscar_botonXTipo(ByVal aIdTipo As Integer) As _Apunte.cCatalogProcesoBoton
        If pAuxAg Is Nothing Then Return Nothing
        If pAuxAg.SListBotones Is Nothing Then Return Nothing
        ' Enumerating a SortedList yields DictionaryEntry values, hence the casts before reading
        ' each Value.
        For Each DcF In pAuxAg.SListBotones
            Dim EntradaF As DictionaryEntry = DcF
            Dim SlF As SortedList = EntradaF.Value
            For Each DcB In SlF
                Dim EntradaB As DictionaryEntry = DcB
                Dim alB As ArrayList = EntradaB.Value
                For Each itm As _Apunte.cCatalogProcesoBoton In alB
                    If itm.IdTipo = aIdTipo Then Return itm
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lets the current user take control of the process. It returns "ok" on success, an empty
    ''' string when the agenda is not a process, the user is not allowed or the change is refused,
    ''' and error text otherwise.
    ''' </summary>
    <WebMethod(enableSession:=True), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)> _
    Public Function AsumirActividad(ByVal aIdentif As String) As String
        Dim rsp As String = String.Empty
        If Not getProcesoAux(aIdentif, rsp) Then
            TrataErropAux(rsp, "AsumirActividad")
            Return rsp
        End If
        Try

            ' These silent empty returns give no message, so the client cannot tell a refusal from
            ' a non-process agenda.
            If Not Agenda.EsProceso Then Return String.Empty
            ' Permission depends on whether the assume-control button is configured, which is
            ' looked up among the helper's buttons.
            Dim BotonDisponible As cCatalogProcesoBoton = pAuxBuscar_botonXTipo(eCatalogProceso.Proceso_AsumirControlProceso)
            If Not Proceso.ElUsuarioActualPuedeAsumir(BotonDisponible) Then Return String.Empty

            Dim tf As String = String.Empty
            Dim ti As String = String.Empty
            Dim ig As String = String.Empty

            ' Resolves the phase text into a translated text (tf) and the ig value used in the
            ' history message.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(cCom, Proceso.CatalogFase.Texto, ti, tf, ig)

            ' The history message embeds the user's name plus bracketed markers around the
            ' translatable phrase and ig.
            Dim NewMsg As String = cCom.MiNombre & " [%" & "¬ha asumido el control%] [[%" & ig & "%]]"
            If Not Proceso.AsumirControlDelProceso(cCom.MiContratoId.ToString(), NewMsg) Then Return String.Empty

            ' An optional custom notice is built from the configured template, with the current
            ' employee as the one who assumes and tf as the phase name.
            If cCom.EsVisible("CONFIG_PROCESO_AVISO_ASUMIR") Then
                Dim MensajeAsumir As String = String.Empty
                pProcesarAvisoAsumirDelegarPersonalizado(cCom.Get_ConfigValue2("CONFIG_PROCESO_AVISO_ASUMIR"), MensajeAsumir, cCom.MiEmpleadoObject, Nothing, tf)
                ' Stored in session under a per-agenda key as a ShowPantallaMensaje call, with the
                ' text passed through Cadena2Alert before it goes inside single quotes.
                If IsNotNull(MensajeAsumir) Then Me.Session.Item("UltimoMensaje" & Agenda.IdAgenda) = " ShowPantallaMensaje('" & cUtilMisc.Cadena2Alert(MensajeAsumir) & "');"
            End If

            Return "ok"

        Catch ex As Exception
            rsp = ex.Message
            TrataErropAux(rsp, "AsumirActividad")
            Return rsp
        Finally
            Cerrar(BD)
        End Try
    End Function

    ''' <summary>
    ''' Fills the placeholders of a notice template with the assuming and delegating employees' full
    ''' names and the phase name. It writes the translated result into MensajeXDefecto, and leaves
    ''' that argument unchanged when the template is empty.
    ''' </summary>
    Protected Sub pProcesarAvisoAsumirDelegarPersonalizado(ByVal PlantillaMensaje As String _
                                                         , ByRef MensajeXDefecto As String _
                                                         , ByVal EmpleadoAsume As _Apunte.cEmpleado _
                                                         , ByVal EmpleadoDelega As _Apunte.cEmpleado _
                                                         , ByVal NombreDeFaseTraducido As String)
        ' Without a template the caller's default message is kept.
        If IsNull(PlantillaMensaje) Then Exit Sub

        ' Placeholders for an employee passed as Nothing stay in the text as they are.
        If EmpleadoAsume IsNot Nothing Then PlantillaMensaje = _Comunes.cUtilCadena.Reemplazar(PlantillaMensaje, "[%nombreusuarioasume%]", EmpleadoAsume.NombreCompleto, True)
        If EmpleadoDelega IsNot Nothing Then PlantillaMensaje = _Comunes.cUtilCadena.Reemplazar(PlantillaMensaje, "[%nombreusuariodelega%]", EmpleadoDelega.NombreCompleto, True)

        PlantillaMensaje = _Comunes.cUtilCadena.Reemplazar(PlantillaMensaje, "[%nombrefase%]", NombreDeFaseTraducido, True)

        If Not IsNull(PlantillaMensaje) Then MensajeXDefecto = cCom.GetWord(PlantillaMensaje)

    End Sub

    ''' <summary>
    ''' Shared checks for the diagram web methods. It loads common state, finds the sub-form
    ''' fCont/cpCont within the base form and checks that field cCont exists and is a process
    ''' diagram field. On success CampoDiag holds that field; on failure MensajeError explains why
    ''' and False is returned.
    ''' </summary>
    Public Function WFDiagram_Comun(ByVal fCont As String _
                            , ByVal cpCont As String _
                            , ByVal idVsesion As String _
                            , ByVal cCont As String _
                            , ByRef MensajeError As String _
                            , ByRef Formulario As _Apunte.cCatalogFormulario _
                            , ByRef CampoDiag As cCatalogProcesoCampo_DiagramaProceso) As Boolean

        If Not getCComunAux(idVsesion, MensajeError) Then
            If IsNull(MensajeError) Then MensajeError = "¬Se ha producido un error no determinado"
            Return False
        End If

        ' Needs pAux to be filled by getCComunAux, so it has to follow that call.
        Dim pF As cCatalogFormulario = pAux.Formulario
        If pF Is Nothing Then
            MensajeError = "Error: no formulario base"
            Return False

        End If

        ' Searches the base form for the sub-form identified by fCont and cpCont.
        Formulario = pF.BuscarFormulario(fCont, cpCont, Nothing, True)
        If Formulario Is Nothing Then
            MensajeError = "Error: formulario no encontrado [" & fCont & "]"
            Return False
        End If
        Dim pDebug = BD.debug
        If Not Formulario.CamposFormulario.Contains(cCont) Then
            BD.Cerrar()
            MensajeError = "Error: no se encuentra el campo disparador del cálculo"
            Return False
        End If
        If Not Formulario.CamposFormulario.Contains(cCont) Then
            BD.Cerrar()
            MensajeError = "Error: no se encuentra el campo disparador del cálculo"
            Return False
        End If
        Dim pCmp As cCatalogProcesoCampo = Formulario.CamposFormulario.Item(cCont)
        ' The field has to be a process diagram field, because callers use its node-editing
        ' operations.
        If Not (TypeOf pCmp Is cCatalogProcesoCampo_DiagramaProceso) Then
            BD.Cerrar()
            MensajeError = "Error: no se encuentra el diagrama de proceso [" & fCont & "." & cCont & "]"
            Return False
        End If

        CampoDiag = pCmp

        Return True
    End Function

    ''' <summary>
    ''' Updates one diagram node from the client's node data. It returns an empty string on success
    ''' and the error text when the shared checks fail.
    ''' </summary>
    <WebMethod(enableSession:=True), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)> _
    Public Function WFDiagram_updateNode(ByVal fCont As String _
                                , ByVal cpCont As String _
                                , ByVal idVsesion As String _
                                , ByVal cCont As String _
                                , ByVal node As String) As String
        Dim MensajeError As String = String.Empty
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim CampoDiag As cCatalogProcesoCampo_DiagramaProceso = Nothing


        If Not WFDiagram_Comun(fCont, cpCont, idVsesion, cCont, MensajeError, Formulario, CampoDiag) Then Return MensajeError


        CampoDiag.Actualiza_NodoXGrafico(node)

        Return MensajeError

    End Function

    ''' <summary>
    ''' Adds a node to the diagram and returns its graphic structure as JSON. tipo "fs" creates a
    ''' phase from origen; any other value creates a branch from origen to destino.
    ''' </summary>
    <WebMethod(enableSession:=True), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)> _
    Public Function WFDiagram_createNode(ByVal fCont As String _
                                , ByVal cpCont As String _
                                , ByVal idVsesion As String _
                                , ByVal cCont As String _
                                , ByVal tipo As String _
                                , ByVal origen As String _
                                , ByVal destino As String) As String

        Dim MensajeError As String = String.Empty
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim CampoDiag As cCatalogProcesoCampo_DiagramaProceso = Nothing

        If Not WFDiagram_Comun(fCont, cpCont, idVsesion, cCont, MensajeError, Formulario, CampoDiag) Then Return MensajeError

        Dim serializer As New Script.Serialization.JavaScriptSerializer
        ' Only "fs" selects a phase; every other tipo falls through to branch creation.
        If tipo = "fs" Then
            Dim NewFase As cCatalogProcesoFase = CampoDiag.CrearNuevaFase(origen, MensajeError)
            Dim NewNode = NewFase.GeneraEstrucutraParaGrafico
            Return serializer.Serialize(NewNode)
        End If
        Dim NewBif As cCatalogProcesoRespuesta = CampoDiag.CrearNuevaBifurcacion(origen, destino, MensajeError)
        Dim NewBifNode = NewBif.GeneraEstrucutraParaGrafico
        Return serializer.Serialize(NewBifNode)

    End Function
    ''' <summary>
    ''' Deletes a phase when tipo is "fs", otherwise a branch, by id. It returns an empty string on
    ''' success, or the error or exception message otherwise.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json), _
     WebMethod(enableSession:=True)> _
    Public Function WFDiagram_deleteNode(ByVal fCont As String _
                            , ByVal cpCont As String _
                            , ByVal idVsesion As String _
                            , ByVal cCont As String _
                            , ByVal tipo As String _
                            , ByVal id As String) As String
        Dim MensajeError As String = String.Empty
        Dim Formulario As _Apunte.cCatalogFormulario = Nothing
        Dim CampoDiag As cCatalogProcesoCampo_DiagramaProceso = Nothing

        If Not WFDiagram_Comun(fCont, cpCont, idVsesion, cCont, MensajeError, Formulario, CampoDiag) Then Return MensajeError


        Try
            ' Each delete operation reports its refusal reason through MensajeError, which is
            ' returned to the client as it stands.
            If tipo = "fs" Then
                If Not CampoDiag.BorrarFase(id, MensajeError) Then Return MensajeError
            Else
                If Not CampoDiag.BorrarBifurcacion(id, MensajeError) Then Return MensajeError
            End If
        Catch ex As Exception
            Return ex.Message
        End Try

        Return String.Empty

    End Function

End Class
