' Records, in session state, which page to return to when an agenda (process) window is closed,
' and works out that URL when it closes. The setting CONFIG_AGENDA_VOLVER_AL_CERRAR picks the
' strategy. In MantenerVentana mode, the origin URL is saved per agenda id in a Collection under
' MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS when the agenda opens and is read back when it closes. In
' UltimaPaginaPrincipal mode, a single session value keeps the last main page visited. URLs are
' reduced to relative "./page.aspx?..." form, and SalirDeLaPagina_EnModoVentanaUnica_GetNewURL
' falls back to CONFIG_PAGINA_DE_INICIO and then to ./WFInicioForm.aspx.
Imports System.Web.HttpContext
Imports System.Collections.Specialized


Imports _Apunte
Imports _Apunte.cSysConfiguracionWeb
Imports _Comunes
Imports System.Web.UI.ScriptManager
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI

Public Class cUtilcomportamientoAlCerrarAgenda
    ''' <summary>
    ''' Variant that takes the return URL explicitly and reaches the session through
    ''' HttpContext.Current. It does nothing when the URL is empty or the mode is not
    ''' MantenerVentana. The URL is lowercased before conversion so that the page-name search
    ''' matches.
    ''' </summary>
    Public Shared Sub COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda_ASINCRONO(ByVal acom As _Apunte.cComunArea, ByVal aIdAgenda As String, ByVal UrLVuelta As String)
        If acom Is Nothing Or cUtilCadena.IsNull(aIdAgenda) Then Exit Sub
        If MododoDeVolverAlCerrarAgenda.Str2eMododoDeVolverAlCerrarAgenda(acom.Get_ConfigValue2("CONFIG_AGENDA_VOLVER_AL_CERRAR")) <> MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.MantenerVentana Then Exit Sub
        If cUtilCadena.IsNull(UrLVuelta) Then Exit Sub

        Dim ColOrigenes As Collection

        ColOrigenes = HttpContext.Current.Session("MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS")
        UrLVuelta = pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(UrLVuelta.ToLower)
        If ColOrigenes Is Nothing Then ColOrigenes = New Collection
        ' Collection.Add throws on a duplicate key, so any earlier origin is removed first and the
        ' latest opening of an agenda wins.
        If ColOrigenes.Contains(aIdAgenda) Then ColOrigenes.Remove(aIdAgenda)
        ColOrigenes.Add(UrLVuelta, aIdAgenda)
        ' Writing the collection back to the session stores it when it was newly created.
        HttpContext.Current.Session("MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS") = ColOrigenes

    End Sub

    ''' <summary>
    ''' Same storage as the variant above, but the origin is the URL of the current page request.
    ''' </summary>
    Public Shared Sub COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda(ByVal acom As _Apunte.cComunArea, ByVal aPag As System.Web.UI.Page, ByVal aIdAgenda As String)
        If acom Is Nothing Or aPag Is Nothing Or cUtilCadena.IsNull(aIdAgenda) Then Exit Sub
        If MododoDeVolverAlCerrarAgenda.Str2eMododoDeVolverAlCerrarAgenda(acom.Get_ConfigValue2("CONFIG_AGENDA_VOLVER_AL_CERRAR")) <> MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.MantenerVentana Then Exit Sub

        Dim ColOrigenes As Collection
        Dim UrlOrigen As String

        ColOrigenes = aPag.Session("MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS")
        UrlOrigen = pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(aPag.Request)
        If ColOrigenes Is Nothing Then ColOrigenes = New Collection
        If ColOrigenes.Contains(aIdAgenda) Then ColOrigenes.Remove(aIdAgenda)
        ColOrigenes.Add(UrlOrigen, aIdAgenda)
        aPag.Session("MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS") = ColOrigenes


    End Sub

    ''' <summary>
    ''' Returns an empty string when an argument is missing, when the mode is not MantenerVentana,
    ''' or when the id was never stored. A found entry stays in the collection.
    ''' </summary>
    Public Shared Function COMPORTAMIENTO_ALCERRAR_ORIGEN_ExtraerMemoriaDeOrigenAlAbrirUnaAgenda(ByVal acom As _Apunte.cComunArea, ByVal Session As System.Web.SessionState.HttpSessionState, ByVal aIdAgenda As String) As String

        Dim ColOrigenes As Collection
        Dim Resultado As String

        If acom Is Nothing Or Session Is Nothing Or cUtilCadena.IsNull(aIdAgenda) Then
            Resultado = String.Empty
        ElseIf MododoDeVolverAlCerrarAgenda.Str2eMododoDeVolverAlCerrarAgenda(acom.Get_ConfigValue2("CONFIG_AGENDA_VOLVER_AL_CERRAR")) <> MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.MantenerVentana Then
            Resultado = ""
        Else
            ColOrigenes = Session("MEMORIA_DE_ORIGEN_DE_PROCESOS_ABIERTOS")
            If ColOrigenes Is Nothing Then
                Resultado = String.Empty
            ElseIf Not ColOrigenes.Contains(aIdAgenda) Then
                Resultado = String.Empty
            Else
                Dim R As String
                R = ColOrigenes.Item(aIdAgenda)
                Resultado = R
            End If
        End If

        Return Resultado

    End Function

    ''' <summary>
    ''' The lowercased URL is needed because the page-name lookups compare against lowercase names
    ''' and are case-sensitive.
    ''' </summary>
    Public Shared Function pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(ByVal aReq As System.Web.HttpRequest) As String
        Dim UrLActual As String = aReq.Url.ToString.ToLower

        Dim Res As String = pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(UrLActual)
        Return Res
    End Function


    Public Shared Function pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(ByVal aURL As String) As String

        Dim quer As Uri = New Uri(aURL)
        Dim queryParams As NameValueCollection = System.Web.HttpUtility.ParseQueryString(quer.Query)

        Dim Ind As Integer
        Dim Res As String

        Ind = aURL.IndexOf("wfrepositorioform.aspx")
        If Ind < 0 Then Ind = aURL.IndexOf("wfinicioform.aspx")
        If Ind < 0 Then Ind = aURL.IndexOf("wfprimervistazoform.aspx")
        If Ind < 0 Then Ind = aURL.IndexOf("wforganigramaform.aspx")
        If Ind < 0 Then
            ' An activity-list URL is never returned as it stands; it is swapped for the
            ' first-look page, carrying its IdRep value over as Id when one exists.
            Ind = aURL.ToLower.IndexOf("wflistaactividades.aspx")
            If Ind > 0 Then
                'Si la sesión ha sido cerrada aurrante el proceso y despues repodceamos porque queremos que pase a historico
                'nos acordamos de donde estabamos (el id del rep) y llevamos al usuario a primer vistazo
                'Util cuando repocedeamos el rol de los procesos en ejecuión
                aURL = "./WFPrimerVistazoForm.aspx"
                If Not cUtilCadena.IsNull(queryParams("IdRep")) Then aURL = aURL & "?Id=" + queryParams("IdRep")
                Res = aURL
                Return Res
            End If
        End If
        If Ind > 0 Then

            ' Keeps everything from the page name on, including the query string.
            aURL = "./" + aURL.Substring(Ind, aURL.Length - Ind)
            Res = aURL
        Else
            Res = String.Empty
        End If

        Return Res

    End Function


    'regularmente guarda la URL del último FORM de repositorio o agenda como historico
    Public Shared Sub COMPORTAMIENTO_ALCERRAR_ANTERIOR_RegistrarPaginaenHistorico(ByVal aCom As _Apunte.cComunArea, ByVal aPag As System.Web.UI.Page)
        ' Only one entry is kept: each recorded page overwrites the previous one. Nothing is
        ' recorded unless the history mode applies.
        If Not pAux_COMPORTAMIENTO_ALCERRAR_ANTERIOR_UsarHistorico(aCom, aPag.Session) Then Exit Sub
        aPag.Session("HISTORIAL_ULTIMAS_PAGINAS_VISITADAS") = pAux_COMPORTAMIENTO_ALCERRAR_ConvertirEnURLRelativa_MemoriaOrigen(aPag.Request)

    End Sub

    Public Shared Function COMPORTAMIENTO_ALCERRAR_ANTERIOR_UltimaPaginaEnHistorico(ByVal aCom As _Apunte.cComunArea, ByVal Session As System.Web.SessionState.HttpSessionState) As String
        If Not pAux_COMPORTAMIENTO_ALCERRAR_ANTERIOR_UsarHistorico(aCom, Session) Then Return String.Empty

        ' May return Nothing when no page has been recorded in this session.
        Return Session("HISTORIAL_ULTIMAS_PAGINAS_VISITADAS")

    End Function

    Protected Shared Function pAux_COMPORTAMIENTO_ALCERRAR_ANTERIOR_UsarHistorico(ByVal aCom As _Apunte.cComunArea, ByVal Session As System.Web.SessionState.HttpSessionState) As Boolean

        If aCom Is Nothing Or Session Is Nothing Then Return False

        ' When processes open in a separate window, navigation in the main window is not tracked
        ' as history.
        If aCom.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA") Then Return False '   Si esta habilitadoi significa que se aviera otra VENTANA, P.E. los procesos en documentum. A priori por su carácter no permite usar la VENTANA principal para ir navegando por lo tanto no se devolverá como ULTIMA VISITA

        If MododoDeVolverAlCerrarAgenda.Str2eMododoDeVolverAlCerrarAgenda(aCom.Get_ConfigValue2("CONFIG_AGENDA_VOLVER_AL_CERRAR")) <> MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.UltimaPaginaPrincipal Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Always returns some URL. The mode-specific lookup is tried first, then
    ''' CONFIG_PAGINA_DE_INICIO, then ./WFInicioForm.aspx.
    ''' </summary>
    Public Shared Function SalirDeLaPagina_EnModoVentanaUnica_GetNewURL(ByVal cCom As _Apunte.cComunArea, ByVal IdAgenda As String, ByVal Session As System.Web.SessionState.HttpSessionState) As String

        Dim NewURL As String
        NewURL = String.Empty
        Select Case MododoDeVolverAlCerrarAgenda.Str2eMododoDeVolverAlCerrarAgenda(cCom.Get_ConfigValue2("CONFIG_AGENDA_VOLVER_AL_CERRAR"))
            Case MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.MantenerVentana
                NewURL = COMPORTAMIENTO_ALCERRAR_ORIGEN_ExtraerMemoriaDeOrigenAlAbrirUnaAgenda(cCom, Session, IdAgenda)
                If cUtilCadena.IsNull(NewURL) Then NewURL = cCom.Get_ConfigValue2("CONFIG_PAGINA_DE_INICIO")
            Case MododoDeVolverAlCerrarAgenda.eMododoDeVolverAlCerrarAgenda.UltimaPaginaPrincipal
                NewURL = COMPORTAMIENTO_ALCERRAR_ANTERIOR_UltimaPaginaEnHistorico(cCom, Session)
                If cUtilCadena.IsNull(NewURL) Then NewURL = cCom.Get_ConfigValue2("CONFIG_PAGINA_DE_INICIO")
            ' In any other mode, NewURL is still empty here, so the configured start page is used
            ' directly.
            Case Else
                If cUtilCadena.IsNull(NewURL) Then NewURL = cCom.Get_ConfigValue2("CONFIG_PAGINA_DE_INICIO")
        End Select
        If cUtilCadena.IsNull(NewURL) Then NewURL = "./WFInicioForm.aspx"

        Return NewURL

    End Function


    ''' <summary>
    ''' Removes the agenda's process object and its entry in COLECCION_DE_PROCESOS_ABIERTOS; the
    ''' origin memory for the same id is not touched.
    ''' </summary>
    Public Shared Sub LimpiarSesion(ByVal aIdAgenda As String, ByVal Session As System.Web.SessionState.HttpSessionState)

        Dim mAgendaLine As String
        Dim ArrAgendaLine() As String
        Session("WFProceso" & aIdAgenda) = New Global.cWFProcesoAux_
        Session.Remove("WFProceso" & aIdAgenda)

        Dim ColAgendas As Collection
        ColAgendas = Session("COLECCION_DE_PROCESOS_ABIERTOS")
        mAgendaLine = String.Empty
        If Not ColAgendas Is Nothing Then
            If ColAgendas.Contains(aIdAgenda) Then
                mAgendaLine = ColAgendas.Item(aIdAgenda)
                ArrAgendaLine = mAgendaLine.Split("|".ToCharArray)
                ColAgendas.Remove(aIdAgenda)
            End If
        End If

    End Sub

End Class
