Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' The controls of WFProceso.aspx for what the activity's ajax methods of ajxtool serve and
''' cAuxProceso does not render: its state, follow-up mark and closing, its client and project, the
''' search of participants, delegates and projects, the answer and the upload of documents. Each
''' calls its method through the program's client script (cScriptCliente.Proceso.vb), which
''' refreshes the part of the page the answer names.
''' </summary>
Partial Public Class WFProceso

    Private Shared Function Boton(ByVal aId As String, ByVal aTexto As String, ByVal aOnClick As String) As HtmlInputButton
        Dim B As New HtmlInputButton
        B.ID = aId
        B.ClientIDMode = ClientIDMode.Static
        B.Value = aTexto
        B.Attributes("class") = " btn btn-default PWButton "
        B.Attributes("onclick") = aOnClick
        Return B
    End Function

    Private Shared Function Campo(ByVal aControl As HtmlControl, ByVal aId As String, ByVal aTitulo As String) As HtmlControl
        aControl.ID = aId
        aControl.ClientIDMode = ClientIDMode.Static
        aControl.Attributes("class") = " form-control PWTextBox "
        aControl.Attributes("placeholder") = aTitulo
        aControl.Attributes("title") = aTitulo
        Return aControl
    End Function

    ''' <summary>
    ''' The activity: its state (and those the user may set), mark, close, client and project.
    ''' </summary>
    Private Sub ConstruirAcciones()
        Dim Cont As HtmlGenericControl = Seccion("WFProceso_Acciones", pCom.GetWord("¬Actividad"))
        Dim Estado As New HtmlGenericControl("span")
        Estado.ID = "WFProceso_Estado"
        Estado.ClientIDMode = ClientIDMode.Static
        Estado.InnerText = pCom.GetWord(cAgenda.strXEstadoActividad(Agenda.EstadoActividad))
        Cont.Controls.Add(Estado)
        Dim Estados As New HtmlGenericControl("div")
        Estados.ID = "WFProceso_Estados"
        Estados.ClientIDMode = ClientIDMode.Static
        Estados.InnerHtml = cAuxProceso.CargarLista_EstadosActividad(Agenda)
        Cont.Controls.Add(Estados)
        Cont.Controls.Add(Boton("WFProceso_Marca", pCom.GetWord(If(Agenda.Marca, "¬Quitar marca de seguimiento", "¬Añadir marca de seguimiento")), "WFProceso_Marcar(this);"))
        Cont.Controls.Add(Boton("WFProceso_BtnCerrar", pCom.GetWord("¬Cerrar"), "WFProceso_Cerrar();"))

        ' The client (those of the projects the user may choose), its projects, and the search of projects.
        Dim Clientes As New HtmlSelect, Proyectos As New HtmlSelect
        Campo(Clientes, "WFProceso_Cliente", pCom.GetWord("¬Cliente"))
        Campo(Proyectos, "WFProceso_ProyectoLista", pCom.GetWord("¬Proyecto"))
        Clientes.Items.Add(New WebControls.ListItem(String.Empty, String.Empty))
        Proyectos.Items.Add(New WebControls.ListItem(pCom.GetWord("¬Proyecto"), String.Empty))
        For Each P As cProyecto In cProyecto.ListaProyectosDisponibles(pCom, pCom.MiContratoId, String.Empty)
            If P.IdCliente <> String.Empty AndAlso Clientes.Items.FindByValue(P.IdCliente) Is Nothing Then Clientes.Items.Add(New WebControls.ListItem(P.NBClienteParaListaRapida, P.IdCliente))
        Next
        If Agenda.IdProyecto <> String.Empty Then Proyectos.Items.Add(New WebControls.ListItem("[" & Agenda.IdProyecto & "] " & pCom.GetWord(Agenda.NBProyecto), Agenda.IdProyecto))
        Clientes.Value = Agenda.IdCliente
        Proyectos.Value = Agenda.IdProyecto
        Clientes.Attributes("onchange") = "WFProceso_CambiarCliente(this,'" & pIdAgenda & "');"
        Proyectos.Attributes("onchange") = "WFProceso_CambiarProyecto(this,'" & pIdAgenda & "');"
        Cont.Controls.Add(Clientes)
        Cont.Controls.Add(Proyectos)
        Dim Proyecto As New HtmlGenericControl("span")
        Proyecto.ID = "WFProceso_Proyecto"
        Proyecto.ClientIDMode = ClientIDMode.Static
        Cont.Controls.Add(Campo(New HtmlInputText, "WFProceso_BuscarProyecto", pCom.GetWord("¬Buscar proyecto")))
        Cont.Controls.Add(Proyecto)
    End Sub

    ''' <summary>
    ''' Under the participants: the search that adds one and, for a process whose control the user
    ''' may hand over or share, the search of a delegate.
    ''' </summary>
    Private Sub ConstruirBuscadoresDeParticipantes(ByVal aGrupo As Control)
        aGrupo.Controls.Add(Campo(New HtmlInputText, "WFProceso_BuscarParticipante", pCom.GetWord("¬Añadir participante")))
        If Not Agenda.EsProceso Then Exit Sub
        Dim Modo As New HtmlSelect
        Campo(Modo, "WFProceso_ModoDelegado", pCom.GetWord("¬Delegar"))
        If Agenda.Proceso.ElUsuarioActualPuedeDelegar Then Modo.Items.Add(New WebControls.ListItem(pCom.GetWord("¬Delegar"), "D"))
        If Agenda.Proceso.ElUsuarioActualPuedeAniadirDelegado Then Modo.Items.Add(New WebControls.ListItem(pCom.GetWord("¬Añadir delegado"), "A"))
        If Modo.Items.Count = 0 Then Exit Sub
        aGrupo.Controls.Add(Modo)
        aGrupo.Controls.Add(Campo(New HtmlInputText, "WFProceso_BuscarDelegado", pCom.GetWord("¬Buscar delegado")))
    End Sub

    ''' <summary>
    ''' The participants' timetable (as ReloadParticipante renders it), with the activity's time (as
    ''' the user sees it) and length that CargarHorarioParticipantes takes with each day asked for.
    ''' </summary>
    Private Sub ConstruirHorario(ByVal aContenido As Control)
        cAuxProceso.CargarHorarioParticipantes_(pCom, Agenda, aContenido, Me, pAux.Fecha_Horario)
        Dim Duracion As TimeSpan = TimeSpan.FromMinutes(Agenda.DuracionEstimada)
        For Each Valor As String() In {New String() {"WFProceso_Hora", If(Agenda.Hora.IsNothing, String.Empty, TimezoneSistema_A_TimeZoneUsuario(Agenda.Fecha.Fecha.Add(Agenda.Hora.Fecha.TimeOfDay), pCom).ToString("HH:mm"))},
                                       New String() {"WFProceso_Duracion", CInt(Math.Floor(Duracion.TotalHours)).ToString("00") & ":" & Duracion.Minutes.ToString("00")}}
            Dim H As New HtmlInputHidden
            H.ID = Valor(0)
            H.ClientIDMode = ClientIDMode.Static
            H.Value = Valor(1)
            aContenido.Parent.Controls.Add(H)
        Next
    End Sub

    ''' <summary>Under the documents: the files to add and the button that uploads them.</summary>
    Private Sub ConstruirSubidaDeArchivos(ByVal aGrupo As Control)
        Dim Archivos As New HtmlInputFile
        Archivos.ID = "WFProceso_Archivos"
        Archivos.ClientIDMode = ClientIDMode.Static
        Archivos.Attributes("multiple") = "multiple"
        aGrupo.Controls.Add(Archivos)
        aGrupo.Controls.Add(Boton("WFProceso_Subir", pCom.GetWord("¬Añadir documento"), "WFProceso_SubirArchivos();"))
    End Sub

    ''' <summary>Under the answers: the answer to write, to all or not, and whether it concludes the user's part.</summary>
    Private Sub ConstruirRespuesta(ByVal aGrupo As Control)
        Dim Texto As New HtmlTextArea
        Campo(Texto, "WFProceso_TxtRespuesta", pCom.GetWord("¬Respuesta"))
        aGrupo.Controls.Add(Texto)
        For Each Opcion As String() In {New String() {"WFProceso_RespATodos", "¬A todos"}, New String() {"WFProceso_RespConcluir", "¬Concluir"}}
            Dim Marca As New HtmlInputCheckBox
            Marca.ID = Opcion(0)
            Marca.ClientIDMode = ClientIDMode.Static
            aGrupo.Controls.Add(Marca)
            aGrupo.Controls.Add(New LiteralControl("<label for='" & Opcion(0) & "'>" & cUtilCadena.Str2InnerHtmlEncode(pCom.GetWord(Opcion(1))) & "</label> "))
        Next
        aGrupo.Controls.Add(Boton("WFProceso_BtnResponder", pCom.GetWord("¬Responder"), "WFProceso_Responder();"))
    End Sub

End Class
