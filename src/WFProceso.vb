Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFProceso.aspx?Id=: opens an activity and, for a process, its workflow: the current phase
''' with its form, the branches the user who holds the control may take (with an answer), the
''' history of phases, the participants, documents and answers. It keeps a cWFProcesoAux_ in the
''' session under "WFProceso" &amp; Id (the key the ajax methods of ajxtool read, given to the
''' page's scripts in the hidden field "identif") and lists the activity among the open ones
''' (COLECCION_DE_PROCESOS_ABIERTOS). The page is built in code: register it in web.config
''' system.web/httpHandlers.
''' </summary>
Public Class WFProceso
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private pCom As cComunArea
    Private pAux As cWFProcesoAux_
    Private pIdAgenda As String = String.Empty
    Private pFormularioWeb As HtmlForm
    Private pMensaje As HtmlGenericControl
    Private pTxtRespuesta As TextBox
    Private pIdArchivo As HiddenField
    Private pControlFormulario As cControlFormulario
    Private pFormularioEditable As Boolean

    Private ReadOnly Property Agenda As cAgenda
        Get
            Return pAux.pAgenda
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        pCom = WFFormulario.ComunAreaDeLaPagina(Me)
        If pCom Is Nothing Then Exit Sub
        pIdAgenda = If(Request.QueryString("Id"), String.Empty).Trim

        ConstruirEsqueleto()
    End Sub

    ''' <summary>
    ''' The activity of the session (read again on a first visit) and the page: built here, once
    ''' the hidden fields hold the posted values, so that the controls the phase's form shows on a
    ''' postback (a subform's modal form) are there to take the posted values and the clicks.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If pCom Is Nothing Then Exit Sub
        WFFormulario.ComprobarCredencial(Me, pCom)
        Dim Clave As String = cWFProcesoAux_.ClaveSesion(pIdAgenda)
        If IsPostBack Then pAux = TryCast(Session(Clave), cWFProcesoAux_)
        If pAux Is Nothing OrElse pAux.pAgenda Is Nothing Then
            Dim A As New cAgenda(pCom)
            If Not A.LoadXId(pIdAgenda) Then
                pMensaje.InnerText = A.UltimoError
                Exit Sub
            End If
            pAux = New cWFProcesoAux_(pCom, A)
        End If
        pAux.pb_Com = pCom
        Session(Clave) = pAux
        cLimpiarVariablesDeSesionEnDesuso.Registrar(Clave, Me, pCom)
        ' The user's preferences the page's ajax methods keep (the pinned menu of branches).
        If Session(cAppVSession.PreferenciasDeUsuario) Is Nothing Then Session(cAppVSession.PreferenciasDeUsuario) = New cPreferenciasDeUsuario(pCom)
        RegistrarProcesoAbierto()
        ConstruirPagina()
        If Not IsPostBack Then
            ' What the last action left for the page to run after its reload (Recargar, AsumirActividad).
            cUtilMisc.AniadirScriptEnOnload(Me, CStr(Session(cAppVSession.UltimoMensaje & pIdAgenda)))
            Session.Remove(cAppVSession.UltimoMensaje & pIdAgenda)
            cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda(pCom, Me, pIdAgenda)
            cAgenda.CambiarVisto(pIdAgenda, pCom)
        End If
    End Sub

    ''' <summary>
    ''' The page's writer, with no indentation (see WFFormulario): the phase form's multiline
    ''' fields would come back with Mono's tabs before their text.
    ''' </summary>
    Protected Overrides Function CreateHtmlTextWriter(ByVal aEscritor As IO.TextWriter) As HtmlTextWriter
        Return New HtmlTextWriter(aEscritor, String.Empty)
    End Function


    ''' <summary>
    ''' Lists the activity among those open in the session ("id|subject" by id).
    ''' </summary>
    Private Sub RegistrarProcesoAbierto()
        Dim Abiertas As Collection = TryCast(Session(cAppVSession.ColeccionDeProcesosAbiertos), Collection)
        If Abiertas Is Nothing Then Abiertas = New Collection
        If Abiertas.Contains(pIdAgenda) Then Abiertas.Remove(pIdAgenda)
        Abiertas.Add(pIdAgenda & "|" & Agenda.Descripcion_, pIdAgenda)
        Session(cAppVSession.ColeccionDeProcesosAbiertos) = Abiertas
    End Sub

    Private Sub ConstruirEsqueleto()
        pFormularioWeb = WFFormulario.ConstruirMarco(Me, pCom.GetWord("¬Actividad", Nothing), "FormProceso", "WFProceso_Mensaje", pMensaje)
    End Sub

    Private Function Seccion(ByVal aId As String, ByVal aTitulo As String) As HtmlGenericControl
        Dim Grupo As New HtmlGenericControl("div")
        Grupo.ID = aId
        Grupo.ClientIDMode = ClientIDMode.Static
        Grupo.Attributes("class") = " PWGrupo "
        Dim T As New HtmlGenericControl("h4")
        T.ID = aId & "_Titulo"
        T.ClientIDMode = ClientIDMode.Static
        T.InnerText = aTitulo
        Grupo.Controls.Add(T)
        pFormularioWeb.Controls.Add(Grupo)
        Dim Contenido As New HtmlGenericControl("div")
        Contenido.ID = aId & "_Contenido"
        Contenido.ClientIDMode = ClientIDMode.Static
        Grupo.Controls.Add(Contenido)
        Return Contenido
    End Function

    Private Sub ConstruirPagina()
        Dim Identif As New HtmlInputHidden
        Identif.ID = "identif"
        Identif.ClientIDMode = ClientIDMode.Static
        Identif.Value = pAux.vSesionName
        pFormularioWeb.Controls.Add(Identif)
        ' The same key, where the scripts of the phase's form look for it (as on WFFormulario.aspx).
        Dim ClaveFormulario As New HiddenField
        ClaveFormulario.ID = "HiddenCurrentValueFormXPage"
        ClaveFormulario.ClientIDMode = ClientIDMode.Static
        ClaveFormulario.Value = pAux.vSesionName
        pFormularioWeb.Controls.Add(ClaveFormulario)

        Dim Titulo As New HtmlGenericControl("h3")
        Titulo.Attributes("class") = " PWTitulo "
        Titulo.InnerText = "[" & pIdAgenda & "] " & Agenda.Descripcion_
        pFormularioWeb.Controls.Add(Titulo)
        ConstruirAcciones()

        Dim Proceso As cProceso = Agenda.Proceso
        Dim Fase As cCatalogProcesoFase = If(Proceso Is Nothing, Nothing, Proceso.CatalogFase(True))
        If Fase IsNot Nothing Then
            Dim Estado As New HtmlGenericControl("div")
            Estado.ID = "WFProceso_Fase"
            Estado.ClientIDMode = ClientIDMode.Static
            Estado.Attributes("class") = " PWFaseActual "
            Estado.InnerText = pCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Proceso.CatalogProceso.Nombre)) & ": " & pCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Fase.Texto)) &
                IIf(Fase.EsFinal, " (" & pCom.GetWord("¬Fin del proceso") & ")", String.Empty)
            pFormularioWeb.Controls.Add(Estado)

            Dim TengoElControl As Boolean = Proceso.ContratosFaseActual(False).Contains(pCom.MiContratoId.ToString)
            ConstruirFormularioDeFase(Fase, TengoElControl)
            If TengoElControl AndAlso Not Fase.EsFinal Then ConstruirBifurcaciones(Fase)
            ConstruirBotones(Proceso)
        End If

        Dim Cont As Control = Seccion("WFProceso_Participantes", pCom.GetWord("¬Participantes"))
        cAuxProceso.CargarListaParticipantes(pCom, Agenda, Cont, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False, pAux.vSesionName)
        If pCom.EsVisible("AGENDA_PARTICIPANTES_HORARIO") And Agenda.Tipo <> eCatalogAgenda.Incidencias Then ConstruirHorario(Cont)
        ConstruirBuscadoresDeParticipantes(Cont.Parent)
        Cont = Seccion("WFProceso_Documentos", pCom.GetWord("¬Documentos"))
        cAuxProceso.CargarListaArchivos(pCom, Agenda, Cont, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False)
        ConstruirSubidaDeArchivos(Cont.Parent)
        ' What the download icon of a document clicks: the document's id and the button that sends it.
        pIdArchivo = New HiddenField
        pIdArchivo.ID = "ButtonDFicheroH"
        pIdArchivo.ClientIDMode = ClientIDMode.Static
        pFormularioWeb.Controls.Add(pIdArchivo)
        Dim Descargar As New Button
        Descargar.ID = "ButtonDFichero"
        Descargar.ClientIDMode = ClientIDMode.Static
        Descargar.Style("display") = "none"
        AddHandler Descargar.Click, AddressOf DescargarArchivo_Click
        pFormularioWeb.Controls.Add(Descargar)
        If Fase IsNot Nothing Then
            Cont = Seccion("WFProceso_Fases", pCom.GetWord("¬Fases"))
            cAuxProceso.CargaHistoricoFases(pCom, Agenda, Fase.ID, Cont, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False, True)
        End If
        Cont = Seccion("WFProceso_Respuestas", pCom.GetWord("¬Respuestas"))
        Cont.Controls.Add(New LiteralControl(cAuxProceso.CargarRespuestas(pAux, String.Empty)))
        ConstruirRespuesta(Cont.Parent)
    End Sub

    ''' <summary>
    ''' The form of the phase for the activity's record, editable by who holds the control.
    ''' </summary>
    Private Sub ConstruirFormularioDeFase(ByVal aFase As cCatalogProcesoFase, ByVal aTengoElControl As Boolean)
        Dim Contenedor As HtmlGenericControl = Seccion("WFProceso_Formulario", pCom.GetWord("¬Formulario"))
        If aFase.Formulario Is Nothing Then
            Contenedor.Parent.Visible = False
            Exit Sub
        End If
        Try
            Dim F As cCatalogFormulario = aFase.Formulario
            F.CargarEstructuraFormulario()
            If Not IsPostBack OrElse pAux.Formulario Is Nothing Then F.CargarDatosDelformularioXId(pIdAgenda)
            pAux.Formulario = F
            pFormularioEditable = aTengoElControl AndAlso Not aFase.EsFinal AndAlso Not aFase.FormularioXParaLaFaseEnSoloLectura
            Dim Tocado As New HiddenField
            Tocado.ID = "WFProceso_Tocado"
            Contenedor.Controls.Add(Tocado)
            pControlFormulario = cControlFormulario.GetApropiateControlFormulario(Me, F, Tocado)
            Contenedor.Controls.Add(pControlFormulario)
            pControlFormulario.ConstruirControl(Not pFormularioEditable)
        Catch ex As Exception
            pControlFormulario = Nothing
            Contenedor.Controls.Add(New LiteralControl("<div class='PWTextError'>" & cUtilCadena.Str2InnerHtmlEncode(ex.Message) & "</div>"))
            cClaseBase.TrataErrorSTATIC(ex, pCom, "WFProceso.ConstruirFormularioDeFase", False)
        End Try
    End Sub

    ''' <summary>
    ''' A button for each branch the user may take, and the answer that goes with it.
    ''' </summary>
    Private Sub ConstruirBifurcaciones(ByVal aFase As cCatalogProcesoFase)
        Dim Contenedor As HtmlGenericControl = Seccion("WFProceso_Bifurcaciones", pCom.GetWord("¬Avanzar proceso"))
        pTxtRespuesta = New TextBox
        pTxtRespuesta.ID = "WFProceso_Respuesta"
        pTxtRespuesta.ClientIDMode = ClientIDMode.Static
        pTxtRespuesta.TextMode = TextBoxMode.MultiLine
        pTxtRespuesta.Rows = 3
        pTxtRespuesta.Attributes("placeholder") = pCom.GetWord("¬Respuesta")
        ' The pin of the menu as the user left it (DesplegarMenuBifurcaciones keeps the preference).
        Dim Fijo As Boolean = CType(Session(cAppVSession.PreferenciasDeUsuario), cPreferenciasDeUsuario).DesplegarBifurcaciones
        Dim Chincheta As New HtmlGenericControl("span")
        Chincheta.ID = "WFProceso_Bifurcaciones_Chincheta"
        Chincheta.ClientIDMode = ClientIDMode.Static
        Chincheta.Attributes("class") = If(Fijo, " PWBifurcaciones_Chincheta fijo ", " PWBifurcaciones_Chincheta ")
        Chincheta.Attributes("style") = "display:inline-block;width:16px;height:16px;cursor:pointer;background-image:url(" & cAppIco.UrlIcoXNombre(If(Fijo, "cabecera_chincheta_fijo.png", "cabecera_chincheta.png"), pCom) & ")"
        Chincheta.Attributes("onclick") = SCRIPT_CHINCHETA.Replace("[IDAGENDA]", CInt(pIdAgenda).ToString)
        Contenedor.Controls.Add(Chincheta)
        Contenedor.Controls.Add(pTxtRespuesta)
        For Each B As cCatalogProcesoRespuesta In aFase.Bifurcaciones_VisiblesLista
            Dim Btn As New Button
            Btn.ID = "WFProceso_Bif_" & B.Id
            Btn.ClientIDMode = ClientIDMode.Static
            Btn.CssClass = " btn btn-default PWButton PWBifurcacion "
            Btn.Text = pCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(B.Texto))
            Btn.CommandArgument = B.Id
            If Not cUtilCadena.IsNull(B.MsjAyuda) Then Btn.ToolTip = pCom.GetWord(B.MsjAyuda)
            If B.ConfirmarAvanceFase Then
                Dim Pregunta As String = If(cUtilCadena.IsNull(B.Msjconfirm), pCom.GetWord("¬¿Avanzar el proceso?"), pCom.GetWord(B.Msjconfirm))
                Btn.OnClientClick = "return confirm(" & cUtilCadena.Str2JavascriptParametro(Pregunta, "'") & ");"
            End If
            AddHandler Btn.Click, AddressOf Bifurcacion_Click
            Contenedor.Controls.Add(Btn)
        Next
    End Sub

    ''' <summary>
    ''' The pin's click: DesplegarMenuBifurcaciones keeps the other state and answers the pin's
    ''' class and icon.
    ''' </summary>
    Private Const SCRIPT_CHINCHETA As String = "var e = this; fetch('ajxtool.asmx/DesplegarMenuBifurcaciones', { method: 'POST', credentials: 'same-origin', headers: { 'Content-Type': 'application/json; charset=utf-8' }, " &
        "body: JSON.stringify({ Value: !/\bfijo\b/.test(e.className), idAgenda: [IDAGENDA] }) }).then(function (r) { return r.json(); }).then(function (r) { e.className = r.d[0]; e.style.backgroundImage = r.d[1]; });"

    ''' <summary>
    ''' The buttons of the process for the current phase (shown as links to their ajax actions).
    ''' </summary>
    Private Sub ConstruirBotones(ByVal aProceso As cProceso)
        If pAux.SListBotones Is Nothing Then Exit Sub
        Dim Barra As New HtmlGenericControl("div")
        Barra.ID = "WFProceso_Botones"
        Barra.ClientIDMode = ClientIDMode.Static
        Barra.Attributes("class") = " PWcabecera_toolbar "
        For Each PorFase As DictionaryEntry In pAux.SListBotones
            For Each PorOrden As DictionaryEntry In CType(PorFase.Value, SortedList)
                For Each B As cCatalogProcesoBoton In CType(PorOrden.Value, ArrayList)
                    If Not B.Visible Then Continue For
                    If B.IdTipo = eCatalogProceso.Proceso_AsumirControlProceso AndAlso Not aProceso.ElUsuarioActualPuedeAsumir(B) Then Continue For
                    Dim Btn As New Button
                    Btn.ID = "WFProceso_Boton_" & B.Id
                    Btn.CssClass = " btn btn-default PWButton "
                    Btn.Text = pCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(B.Texto))
                    Btn.CommandArgument = B.IdTipo.ToString
                    AddHandler Btn.Click, AddressOf Boton_Click
                    Barra.Controls.Add(Btn)
                Next
            Next
        Next
        If Barra.Controls.Count > 0 Then pFormularioWeb.Controls.Add(Barra)
    End Sub

    ''' <summary>
    ''' The page again, by its address; the scripts the action gave the page (a window it opens)
    ''' go with it in the session, as the action's own do.
    ''' </summary>
    Private Sub Recargar()
        Session.Remove(cWFProcesoAux_.ClaveSesion(pIdAgenda))
        Session(cAppVSession.UltimoMensaje & pIdAgenda) = CStr(Session(cAppVSession.UltimoMensaje & pIdAgenda)) & cUtilMisc.ScriptsEnOnload(Me)
        pCom.CrearCredencial("./WFProceso.aspx?Id=" & pIdAgenda, String.Empty)
        Response.Redirect("./WFProceso.aspx?Id=" & pIdAgenda, False)
        Context.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Saves the phase's form (when the user may edit it) and moves the process on through the
    ''' branch of the button.
    ''' </summary>
    Private Sub Bifurcacion_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Mensaje As String = String.Empty
        Try
            If pControlFormulario IsNot Nothing AndAlso pFormularioEditable Then
                If Not pControlFormulario.Web2Form(Mensaje) OrElse Not pControlFormulario.SaveForm_(pIdAgenda, Mensaje) Then
                    pMensaje.InnerText = pCom.GetWord(Mensaje)
                    Exit Sub
                End If
            End If
            Dim IdBifurcacion As String = CType(sender, Button).CommandArgument
            Dim Nueva As cCatalogProcesoFase = Agenda.Proceso.AvanzarProceso(IdBifurcacion, pTxtRespuesta.Text, True, True, True, True, False, Me, Mensaje)
            If Nueva Is Nothing Then
                pMensaje.InnerText = Mensaje
                Exit Sub
            End If
            pAux.CargarBotones()
            Recargar()
        Catch ex As Exception
            pMensaje.InnerText = cClaseBase.TrataErrorSTATIC(ex, pCom, "WFProceso.Bifurcacion_Click", False).MensajeDeErrorAlUsuario
        End Try
    End Sub

    ''' <summary>
    ''' Sends the document of the activity whose id the download icon left in ButtonDFicheroH.
    ''' </summary>
    Private Sub DescargarArchivo_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Agenda.Archivos(False).Contains(pIdArchivo.Value) Then Exit Sub
        Dim Archivo As cAgendaArchivo = CType(Agenda.Archivos(False).Item(pIdArchivo.Value), cAgendaArchivo)
        Dim Ruta As String = pCom.CrearRutaTmpFile
        If Not Archivo.ExtractFichero(Ruta) Then
            pMensaje.InnerText = pCom.GetWord("¬Error al descargar el archivo")
            Exit Sub
        End If
        cUtilMisc.OpenFile(Me, Ruta, Archivo.Nombre)
        IO.File.Delete(Ruta)
    End Sub

    ''' <summary>
    ''' A button of the process: taking over the control, or the button's own action.
    ''' </summary>
    Private Sub Boton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim Mensaje As String = String.Empty
        Try
            Dim IdTipo As Integer = CInt(CType(sender, Button).CommandArgument)
            Dim Boton As cCatalogProcesoBoton = Nothing
            For Each B As cCatalogProcesoBoton In Agenda.Proceso.CatalogProceso.Botones(Agenda.Proceso.CatalogFase(False).ID)
                If B.IdTipo = IdTipo Then Boton = B : Exit For
            Next
            If Boton Is Nothing Then Exit Sub
            If IdTipo = eCatalogProceso.Proceso_AsumirControlProceso Then
                If Agenda.Proceso.ElUsuarioActualPuedeAsumir(Boton) Then
                    Agenda.Proceso.AsumirControlDelProceso(pCom.MiContratoId.ToString, pCom.MiNombre & " [%¬ha asumido el control%]")
                End If
            Else
                Dim Validacion As cCalculo_ValidacionDeEtiqueta = Boton.EjecutarCalculo_ValidarAccion(Agenda, pAux.Formulario, Mensaje)
                If Validacion IsNot Nothing AndAlso Not Validacion.ResultadoValidacion.Valido Then
                    pMensaje.InnerText = pCom.GetWord(Validacion.ResultadoValidacion.MensajeValidador)
                    Exit Sub
                End If
                Dim Accion As cCalculo_ConFuncionesComoResultados = Boton.EvaluarYEjecutaraccion(Agenda, pAux.Formulario, Mensaje)
                If Accion.ContieneFunciones Then
                    Dim Ejecutor As New cEjecutorDeFuncionesResultado_En_WFProceso_Al_AvanzarFase(pCom, Me, Agenda, False)
                    Ejecutor.EjecutarFuncionesResultado(Accion.FuncionesResultadoCalculo, Mensaje)
                End If
                If Not cUtilCadena.IsNull(Mensaje) Then
                    pMensaje.InnerText = pCom.GetWord(Mensaje)
                    Exit Sub
                End If
            End If
            Recargar()
        Catch ex As Exception
            pMensaje.InnerText = cClaseBase.TrataErrorSTATIC(ex, pCom, "WFProceso.Boton_Click", False).MensajeDeErrorAlUsuario
        End Try
    End Sub

End Class
