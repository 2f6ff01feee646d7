' Renders a form field as a kanban board and handles moving, editing and adding its cards.
' CrearKanban reads the rows in pSel and turns each row into a card. Each card goes into the lane
' named by its grouping column value, or into the "GEN" lane when no lane matches. Hidden server
' buttons take the postbacks. A move either runs the configured actions at once, or opens a
' movement form in a separate view that is saved and then runs the same actions. State shared
' across postbacks sits in hidden fields: HdIdSel holds the selected card id, HDIdGroupSel holds
' the target lane value, and HdModo holds the mode that visibilidadcontrol uses to pick the view.
' KB must be built before any button creator runs, because each button ID uses KB.idKanban.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes
Imports _Apunte
Imports System.Web.UI.HtmlControls
Imports System.Web

''' <summary>
''' Specialises the base form-field control: it overrides control creation, table refresh,
''' visibility, the modal stack handling and default values, so that a board stands where the base
''' control's table would be.
''' </summary>
Public Class cControlCampoFormularioKanban
    Inherits cControlCampoformulario




#Region "Propiedades"
    Public Const KanbanID As String = "KanbanMaster"
    ''' <summary>
    ''' The script path also serves as the control ID looked up in the page header, so the three
    ''' includes are added only once per page.
    ''' </summary>
    Public Const KanbanLIB As String = "./JsLibs/KanbanMaster/dist/kanbanlib.js"
    Public Const KanbanCSSstyle As String = "./JsLibs/KanbanMaster/dist/styles.css"
    Public Const cardStyleCSS As String = "./JsLibs/KanbanMaster/css/cardStyle.css"
    Private Enum ePropiedadCard
        agrupacion = 1
        icono = 2
        titulo = 3
        imagen = 4
        css = 5
        tooltip = 6
    End Enum
    ''' <summary>
    ''' Rebuilt on every CrearKanban call. CrearBTNMover, CrearBTNRefresh, CrearBTNEditar and
    ''' CrearBTNFormMover read KB.idKanban, so they must only run after the board exists.
    ''' </summary>
    Protected KB As KanbanBoard = Nothing
    ''' <summary>
    ''' Lazy caches for the advanced-property names of the card's image, icon, CSS, title and
    ''' tooltip columns. Each one stays empty until its property getter first fills it.
    ''' </summary>
    Protected campoimagen As String = ""
    Protected campoicono As String = ""
    Protected campocss As String = ""
    Protected campotitulo As String = String.Empty

    ''' <summary>
    ''' Set only inside CrearKanban, from the first grouping column, when the field has a grouping
    ''' level above zero. The move handlers and CargarValoresPorDefecto read it on later postbacks.
    ''' </summary>
    Protected campoAgrupacion As String = String.Empty

    Protected campoTooltip As String = String.Empty


    ''' <summary>
    ''' Once built by CamposYElemDescripcion, this list is returned as it is on every later read and
    ''' is never recomputed.
    ''' </summary>
    Protected ElementosAMostrar As System.Collections.ArrayList = Nothing

    Protected PropiedadesCard As Collection = Nothing

#End Region

#Region "Miembros Publicos"


    ''' <summary>
    ''' Unlike the other card properties, this does no lookup: it returns whatever CrearKanban last
    ''' stored, which is empty before that call.
    ''' </summary>
    ReadOnly Property pCampoAgrupacion As String
        Get

            Return campoAgrupacion
        End Get
    End Property

    ''' <summary>
    ''' Reads "kanban_image" on first use. If the advanced property is empty, IsNull stays true, so
    ''' the lookup repeats on every read. The same holds for the icon, tooltip, CSS and title
    ''' properties below.
    ''' </summary>
    ReadOnly Property pCampoImagen As String
        Get
            If cUtilCadena.IsNull(campoimagen) Then
                campoimagen = CType(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("kanban_image")
            End If
            Return campoimagen
        End Get
    End Property

    ReadOnly Property pCampoIcono As String
        Get
            If cUtilCadena.IsNull(campoicono) Then
                campoicono = CType(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("kanban_icon")
            End If
            Return campoicono
        End Get
    End Property
    ReadOnly Property pCampoTooltip As String
        Get
            If cUtilCadena.IsNull(campoTooltip) Then
                campoTooltip = CType(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("kanban_tooltip")
            End If
            Return campoTooltip
        End Get
    End Property
    ReadOnly Property pCampoCss As String
        Get
            If cUtilCadena.IsNull(campocss) Then
                campocss = CType(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("kanban_css")
            End If
            Return campocss
        End Get
    End Property

    ReadOnly Property pCampoTitulo As String
        Get


            If cUtilCadena.IsNull(campotitulo) Then

                campotitulo = CType(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("kanban_title")

            End If
            Return campotitulo
        End Get
    End Property

    ''' <summary>
    ''' Returns the grouping field only when it is a combo. It returns Nothing when there is no
    ''' field, no columns form, no field by that name, or a field of another type.
    ''' </summary>
    ReadOnly Property pComboAgrupacion As cCatalogProcesoCampo_Combo
        Get
            If CampoForm Is Nothing Then Return Nothing
            If CampoForm.FomularioParaColumnas Is Nothing Then Return Nothing
            If Not CampoForm.FomularioParaColumnas.CamposFormulario.Contains(campoAgrupacion) Then Return Nothing
            If Not TypeOf CampoForm.FomularioParaColumnas.CamposFormulario(campoAgrupacion) Is cCatalogProcesoCampo_Combo Then
                Return Nothing
            Else
                Return CType(CampoForm.FomularioParaColumnas.CamposFormulario(campoAgrupacion), cCatalogProcesoCampo_Combo)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Kept on Datoform rather than on this control, so the movement form lives with the data
    ''' object that the save and the cleanup use.
    ''' </summary>
    Public Property pFormularioMovimiento() As cCatalogFormulario
        Get
            Return Datoform.DatoFormularioMovimiento
        End Get
        Set(ByVal value As cCatalogFormulario)
            Datoform.DatoFormularioMovimiento = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)


    End Sub
#End Region

#Region "jscode"

    ''' <summary>
    ''' Builds a client call of the form calculoAsincrono('&lt;unique name&gt;',
    ''' GetForm&lt;container control name&gt;, '&lt;field name&gt;'). For a container named F1 the
    ''' second argument becomes the identifier GetFormF1. CrearKanban stores this string in the
    ''' board div's data-async attribute.
    ''' </summary>
    Public Overrides Function onchanche_jsCode_DispararCalculoAsincrono_() As String
        Return " calculoAsincrono(" & _
                                        cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & "," & _
                                        "GetForm[SUSTITUIR_X_NOMBRECONTROL]".Replace("[SUSTITUIR_X_NOMBRECONTROL]", MiControlFormularioContenedor.NombreControl) & "," & _
                                        cUtilCadena.Str2JavascriptParametro(CampoForm.Nombre, "'") & "); "
    End Function

#End Region

#Region "Accesor a informacion para el kanban"
    ''' <summary>
    ''' Builds the list of fields and design elements to show in the body of each card. It starts
    ''' from the columns form's fields and buttons and removes what the card shows elsewhere or must
    ''' not show.
    ''' </summary>
    Public ReadOnly Property CamposYElemDescripcion() As ArrayList
        Get
            If ElementosAMostrar IsNot Nothing Then
                Return ElementosAMostrar
            Else
                ' When the columns form has no fields or buttons, the result is Nothing and
                ' nothing is cached, so the check runs again on the next read.
                If CampoForm.FomularioParaColumnas.CamposYBotones(False).Count = 0 Then Return Nothing
                ElementosAMostrar = CampoForm.FomularioParaColumnas.CamposYBotones


                ' Design elements (labels or HTML blocks) stay only when at least one of the two
                ' config flags is enabled. Otherwise every one found in CamposYBotones(False) is
                ' removed from the list.
                If Not (MiCom.Get_Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS") _
                    Or MiCom.Get_Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML")) Then
                    Dim oCampoForm_ As Object

                    For Each oCampoForm_ In CampoForm.FomularioParaColumnas.CamposYBotones(False)
                        If TypeOf oCampoForm_ Is cCatalogFormularioElementoDiseno Then
                            ElementosAMostrar.Remove(oCampoForm_)
                        End If
                    Next
                End If


                ' The image, icon, CSS, title and grouping columns feed the card template or the
                ' lane placement rather than the card body, so each is removed. Each removal needs
                ' three things: a configured name, a field by that name, and that field still
                ' present in the list.
                If cUtilCadena.IsNotNull(pCampoImagen) AndAlso
                   CampoForm.FomularioParaColumnas.CamposFormulario.Contains(pCampoImagen) AndAlso
                   ElementosAMostrar.Contains(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoImagen)) Then
                    ElementosAMostrar.Remove(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoImagen))
                End If

                If cUtilCadena.IsNotNull(pCampoIcono) AndAlso
                  CampoForm.FomularioParaColumnas.CamposFormulario.Contains(pCampoIcono) AndAlso
                   ElementosAMostrar.Contains(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoIcono)) Then
                    ElementosAMostrar.Remove(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoIcono))
                End If


                If cUtilCadena.IsNotNull(pCampoCss) AndAlso
                   CampoForm.FomularioParaColumnas.CamposFormulario.Contains(pCampoCss) AndAlso
                   ElementosAMostrar.Contains(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoCss)) Then
                    ElementosAMostrar.Remove(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoCss))
                End If

                If cUtilCadena.IsNotNull(pCampoTitulo) AndAlso
                                     CampoForm.FomularioParaColumnas.CamposFormulario.Contains(pCampoTitulo) AndAlso
                   ElementosAMostrar.Contains(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoTitulo)) Then
                    ElementosAMostrar.Remove(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoTitulo))
                End If

                ' pCampoAgrupacion is only filled by CrearKanban. The grouping field is therefore
                ' removed only if this list is first built after that assignment, as happens
                ' through pPrepararTemplatesYColumnas.
                If cUtilCadena.IsNotNull(pCampoAgrupacion) AndAlso
                                                     CampoForm.FomularioParaColumnas.CamposFormulario.Contains(pCampoAgrupacion) AndAlso
                   ElementosAMostrar.Contains(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoAgrupacion)) Then
                    ElementosAMostrar.Remove(CampoForm.FomularioParaColumnas.CamposFormulario(pCampoAgrupacion))
                End If

                ' Boolean fields are always dropped. Other fields stay only if Visible_En_Tabla is
                ' set; the empty branch keeps the visible ones.
                Dim oCampo As cCatalogProcesoCampo
                For Each oCampo In CampoForm.FomularioParaColumnas.CamposFormulario
                    If CInt(oCampo.Tipo(False).Id) = cFormulario.eTipoCampoFormulario.bool Then 'No mostramos los check en la tabla para Kanban
                        ElementosAMostrar.Remove(oCampo)
                    ElseIf oCampo.Visible_En_Tabla Then

                    Else
                        ElementosAMostrar.Remove(oCampo)
                    End If

                Next

                Return ElementosAMostrar
            End If
        End Get
    End Property
#End Region

#Region "Formulario Modal de movimiento de card"

    ''' <summary>
    ''' Nothing until CrearFormMovimiento has built the movement form control. CrearBTNCancelarMover
    ''' reads its ID, so it is only called after that control is set.
    ''' </summary>
    Public ReadOnly Property FormMov_Ref2HiddenControlTouch() As System.Web.UI.WebControls.HiddenField
        Get
            If pControlFormularioMovimiento Is Nothing Then Return Nothing
            Return pControlFormularioMovimiento.Ref2HiddenControlTouch
        End Get
    End Property
    Protected pControlFormularioMovimiento As cControlFormulario = Nothing
    ''' <summary>
    ''' Holds the target lane value. AniadirDesdeTabla fills it from the lane's add button. The move
    ''' handlers send it as the destination, and CargarValoresPorDefecto copies it into the new
    ''' record and then clears it.
    ''' </summary>
    Protected HDIdGroupSel As New System.Web.UI.WebControls.HiddenField
#End Region

    Protected FormularioMovimientoAbierto As Boolean = False
#Region "Miembros públicos"

    ''' <summary>
    ''' Creates the controls first, then adds the label and the container to the host. With
    ''' positioning, the base offsets are added to the control's own: ControlLeft 100 and LeftBase
    ''' 20 give left "120px". Without it, a line break follows the container. The height always
    ''' comes from CampoForm.Height.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            MiControl = Ctrl
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then
                Ctrl.Controls.Add(L)
            End If
            Ctrl.Controls.Add(Contenedor)
            If Posicionar Then
                Contenedor.Style.Item("position") = "absolute"
                Contenedor.Style.Item("left") = ControlLeft + LeftBase & "px"
                Contenedor.Style.Item("top") = ControlTop + TopBase & "px"
            Else
                Ctrl.Controls.Add(cUtilMisc.fAux_SaltoLinea)
            End If

            Contenedor.Style.Item("height") = CampoForm.Height & "px"


        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises are ignored here. Any other
            ' exception gets context added through AddInfo2Exception.
            If Not p_Es_Excepcion_X_ViewState(ex) Then '#exception#
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.AddControls[" & NombreControl & "]")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds a MultiView whose board view is always at index 0. The modal edit form is added only
    ''' in one of the two modal modes, and the movement form only when a movement-form SQL is set.
    ''' The movement view can therefore sit at index 1 or 2.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            Contenedor.Controls.Clear()

            Contenedor.ID = "CAMPOFORM_CONTAINER" & NombreControlUnico
            ' These data attributes carry the control name, form name and record id to client
            ' script on the page.
            Contenedor.Attributes("class") = " KanbanContainer "
            Contenedor.Attributes("data-ctrl") = NombreControl
            Contenedor.Attributes("data-nbform") = MiFormulario.Nombre
            Contenedor.Attributes("data-idreg") = MiFormulario.IdRegistroDatos


            MultiViewTabOForm = New MultiView


            MultiViewTabOForm.ID = "CAMPOFORM_CONTAINER_MULTIVIEW" & NombreControlUnico


            VistaTab = New View


            VistaTab.ID = "CAMPOFORM_VISTATABLA" & NombreControlUnico



            ' Cleared before CrearKanban so the board is marked as not yet built for this render.
            pRec_TablaCreada = False

            VistaTab.Controls.Add(CrearKanban(pSoloLectura))

            ' Emitted after the board so the client can select the previously selected card again.
            VistaTab.Controls.Add(cUtilMisc.fAux_Script(vbCrLf & "SelectRowSiSeleccionado('" & NombreControlUnico & "');" & vbCrLf))

            MultiViewTabOForm.Views.Add(VistaTab)
            VistaForm = New View

            VistaForm.ID = "CAMPOFORM_VISTAFORM" & NombreControlUnico
            If Visualizar_Formulario_En_Modo_Modal Or Visualizar_Formulario_En_Modo_ModalEnIframe Then
                VistaForm.Controls.Add(CrearForm(pSoloLectura, False))
                MultiViewTabOForm.Views.Add(VistaForm)
            End If

            ViewMov = New View

            ViewMov.ID = "CAMPOFORM_VISTAFORMMOV" & NombreControlUnico
            If cUtilCadena.IsNotNull(CampoForm.TXTSQLFormularioParaMoverCard) Then
                ViewMov.Controls.Add(CrearFormMovimiento())
                MultiViewTabOForm.Views.Add(ViewMov)
            End If

            ' The board view is shown by default; visibilidadcontrol later switches views
            ' according to HdModo.
            MultiViewTabOForm.ActiveViewIndex = 0

            If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()
            Contenedor.Controls.Add(MultiViewTabOForm)

            CambiarModoVisible(EsVisible)
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioKanban.CreateControls[" & NombreControl & "]") '#exception#
        End Try
    End Sub

    ''' <summary>
    ''' Builds the board div with its lanes, cards and script. It also adds the hidden buttons and
    ''' hidden fields to VistaTab and Contenedor, so calling it twice adds those controls again;
    ''' RefrescarTabla clears VistaTab first.
    ''' </summary>
    Protected Function CrearKanban(ByVal sololectura As Boolean) As Control
        Try
            If pPag.Header.FindControl(KanbanLIB) Is Nothing Then

                pPag.Header.Controls.Add(
              cUtilMisc.fAux_HeaderScript(KanbanLIB, "20181128"))
                pPag.Header.Controls.Add(
                cUtilMisc.fAux_HeaderLink(KanbanCSSstyle, "20181020"))
                pPag.Header.Controls.Add(
                cUtilMisc.fAux_HeaderLink(cardStyleCSS, "20181128"))

            End If

            ' Each permission is false in read-only mode. Otherwise it follows the configured
            ' flag, for example sololectura False and PermitidoBorrar True allow deleting.
            pRec_PermitirAniadir = Not sololectura And PermitidoAniadir
            pRec_PermitirBorrar = Not sololectura And PermitidoBorrar
            pRec_PermitirEditar = Not sololectura And PermitidoEditar

            DivContenedorTabla = New HtmlControls.HtmlGenericControl("div")
            ' If a board div with this ID is already on the page, the container is emptied so the
            ' new div does not create a second control with the same ID.
            If pPag.FindControl("CAMPOFORM_DIVCONTENEDORKANBAN" & NombreControlUnico) IsNot Nothing Then
                Contenedor.Controls.Clear()
            End If


            DivContenedorTabla.ID = "CAMPOFORM_DIVCONTENEDORKANBAN" & NombreControlUnico
            DivContenedorTabla.Attributes("class") = " PWCaja PWCajaTabla  DivContenedorTabla kbclass "


            ' A hidden control gets an empty board div before any rows are queried.
            If Not Visible Then Return DivContenedorTabla
            pSel = CampoForm.ObtenerRowsParaMostrarTabla_(Datoform.IdRegistroDatos)
            ' The grouping column is the first prepared column, turned from a column name into a
            ' field name. With no columns or no grouping level, campoAgrupacion stays empty and
            ' every card goes to "GEN".
            If CampoForm.NivelDeAgrupacion > 0 Then
                pRec_Columnas = pPrepararColumnas()
                campoAgrupacion = If(pRec_Columnas.Count > 0, CType(pRec_Columnas(0), DataColumn).ColumnName, String.Empty)
                campoAgrupacion = CampoForm.FomularioParaColumnas.NombreCampoXNombrecolumna(campoAgrupacion)
            End If
            Contenedor.Attributes("data-group") = campoAgrupacion
            ' The grouping field's type is passed so the board can build lanes from it. When the
            ' name is not a field, the board gets Nothing instead.
            If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(campoAgrupacion) Then
                KB = New KanbanBoard(DivContenedorTabla, Me, CType(CampoForm.FomularioParaColumnas.CamposFormulario(campoAgrupacion), cCatalogProcesoCampo).Tipo(False))
            Else
                KB = New KanbanBoard(DivContenedorTabla, Me, Nothing)
            End If


            If Not KB.GenerarLanes Then Return DivContenedorTabla 'la manera de controlar esta siendo por el mensaje log

            ' One hidden add button per lane. Each carries its lane value in the "val" attribute,
            ' which AniadirDesdeTabla reads back.
            If pRec_PermitirAniadir Then
                Dim KBLane As KanbanLane
                For Each KBLane In KB.AllLanes
                    VistaTab.Controls.Add(CrearBTNAnadir(KBLane))
                Next
            End If


            ' Editing adds the edit button, then either the movement-form button (when a
            ' movement-form SQL exists) or the direct-move and refresh buttons (when only a
            ' move-action SQL exists). The three hidden fields are only added in this branch.
            If pRec_PermitirEditar Then
                VistaTab.Controls.Add(CrearBTNEditar)
                If cUtilCadena.IsNotNull(CampoForm.TXTSQLFormularioParaMoverCard) Then

                    VistaTab.Controls.Add(CrearBTNFormMover())

                Else
                    If cUtilCadena.IsNotNull(CampoForm.TxtSQLAccionAlMoverCard) Then
                        VistaTab.Controls.Add(CrearBTNMover())
                        VistaTab.Controls.Add(CrearBTNRefresh())
                    End If

                End If

                HdIdSel.ID = "CAMPOFORM_KANBAN_HIDDENIDSEL_" & KB.idKanban

                HDIdGroupSel.ID = "CAMPOFORM_KANBAN_HIDDENIDGROUPSEL_" & KB.idKanban

                HdModo.ID = "CAMPOFORM_HIDDENMODO" & KB.idKanban
                Contenedor.Controls.Add(HdModo)

                Contenedor.Controls.Add(HdIdSel)

                Contenedor.Controls.Add(HDIdGroupSel)
            End If


            ' Orders the columns and builds the lane and card templates. A Nothing result shows
            ' the cannot-add warning only when there is no parent record id; either way the board
            ' div is returned without cards.
            pRec_Columnas = pPrepararTemplatesYColumnas(pRec_ColeccionDeCamposUtilizadosParaTabla)
            If pRec_Columnas Is Nothing Then
                If cUtilCadena.IsNull(Datoform.IdRegistroDatos) Then
                    DivContenedorTabla.Controls.Add(CrearTableRowAvisoNoSePuedenAniadirRegistros(1))
                End If
                Return DivContenedorTabla
            End If

            Dim CampoID As String = CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
            ' With no id column configured, the rows are read by a column named "Id".
            If CampoID Is Nothing Or CampoID = "" Then CampoID = "Id"

            ' Each row becomes one card. The lane key is the grouping value with spaces removed,
            ' so "En curso" looks up lane "Encurso". A row without the grouping column uses "GEN",
            ' and any key with no lane also falls back to the "GEN" lane.
            pSel.MoveFirst()
            Dim strId As String ' la primera columna debe ser el id
            Dim strAgrupacion As String
            Do While Not pSel.EOF
                strId = pSel.Campo(CampoID).ToString
                strAgrupacion = pSel.CampoSiExiste(campoAgrupacion, "GEN").ToString.Replace(" ", "")
                Dim kbCard As KanbanCard = pCrearKanbanCard(Id2strParaId(strId), pRec_Columnas, pRec_ColeccionDeCamposUtilizadosParaTabla)
                Dim kblane As KanbanLane = KB(strAgrupacion)
                If kblane Is Nothing Then kblane = KB("GEN")
                kblane.add(kbCard)
                pSel.MoveNext()
            Loop
            ' The board script is generated only after every card has been placed. Its script tag
            ' gets an ID based on idKanban.
            Dim kanbanjs As String = KB.KanbanScriptGenerator

            DivContenedorTabla.Controls.Add(cUtilMisc.fAux_Script(kanbanjs, "script" & KB.idKanban))
            Dim onchancheCalAsync As String = onchanche_jsCode_DispararCalculoAsincrono_()
            DivContenedorTabla.Attributes("data-async") = onchancheCalAsync
            Return DivContenedorTabla
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioKanban.CrearKanban[" & NombreControl & "]") '#exception#
            ' On any exception the caller receives Nothing instead of a div.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Hidden server button for a direct move. The client calls PantallaEnEspera before the
    ''' postback, and BTMover_click handles it. It returns Nothing when no move-action SQL is set.
    ''' </summary>
    Protected Overridable Function CrearBTNMover() As Control
        If cUtilCadena.IsNull(CampoForm.TxtSQLAccionAlMoverCard) Then Return Nothing
        Dim BTMover As New Button

        BTMover.Style.Item("display") = "none"

        BTMover.ID = "CAMPOFORM_BTMOVER_" & KB.idKanban

        BTMover.OnClientClick = "javascript:PantallaEnEspera('');"

        AddHandler BTMover.Click, AddressOf BTMover_click
        Return BTMover
    End Function
    ''' <summary>
    ''' Same shape as the move button, with an ID based on idKanban and the click wired to
    ''' BTRefresh_click.
    ''' </summary>
    Protected Overridable Function CrearBTNRefresh() As Control
        If cUtilCadena.IsNull(CampoForm.TxtSQLAccionAlMoverCard) Then Return Nothing
        Dim BTMover As New Button

        BTMover.Style.Item("display") = "none"

        BTMover.ID = "CAMPOFORM_BTREFRESH_" & KB.idKanban

        BTMover.OnClientClick = "javascript:PantallaEnEspera('');"

        AddHandler BTMover.Click, AddressOf BTRefresh_click
        Return BTMover
    End Function

    ''' <summary>
    ''' The edit button is stored in the shared BTEditar field, and its ID is tied to the board so
    ''' it is unique per board.
    ''' </summary>
    Protected Overridable Function CrearBTNEditar() As Control
        If Not pRec_PermitirEditar Then Return Nothing
        BTEditar = New Button
        BTEditar.Style.Item("display") = "none"
        BTEditar.ID = "CAMPOFORM_BTEDITAR_" & KB.idKanban
        BTEditar.OnClientClick = "javascript:PantallaEnEspera('');"
        AddHandler BTEditar.Click, AddressOf BTedit_Click
        Return BTEditar
    End Function

    ''' <summary>
    ''' Hidden button that starts the move through the movement form. It exists only when a
    ''' movement-form SQL is configured.
    ''' </summary>
    Protected Overridable Function CrearBTNFormMover() As Control
        If cUtilCadena.IsNull(CampoForm.TXTSQLFormularioParaMoverCard) Then Return Nothing

        Dim BTAccionMover As New Button
        BTAccionMover.Style.Item("display") = "none"

        BTAccionMover.ID = "CAMPOFORM_BTFORMMOVER_" & KB.idKanban

        BTAccionMover.OnClientClick = "javascript:PantallaEnEspera('');"

        AddHandler BTAccionMover.Click, AddressOf BTNFormMover_click

        Return BTAccionMover
    End Function

    ''' <summary>
    ''' The ID uses the lane id so each lane's button is distinct. Every call overwrites the shared
    ''' BTAniadirDesdeTabla field, so after the lane loop that field holds the last lane's button.
    ''' </summary>
    Protected Overridable Function CrearBTNAnadir(ByVal KBLane As KanbanLane) As Control
        If Not pRec_PermitirAniadir Then Return Nothing
        BTAniadirDesdeTabla = New ImageButton
        BTAniadirDesdeTabla.Style.Item("display") = "none"
        BTAniadirDesdeTabla.ID = "CAMPOFORM_BTANIADIR_" & KBLane.idlane
        BTAniadirDesdeTabla.OnClientClick = "javascript:PantallaEnEspera('');"
        BTAniadirDesdeTabla.Attributes("val") = KBLane.value

        AddHandler BTAniadirDesdeTabla.Click, AddressOf AniadirDesdeTabla
        Return BTAniadirDesdeTabla
    End Function
#End Region

#Region "Gestion de formulario modal"

    ''' <summary>
    ''' Cancels the movement form: mode "10" returns to the board view, the movement record is
    ''' cleared, and the board is rebuilt before visibility is applied.
    ''' </summary>
    Protected Sub BTCancelarMover_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try


            If TypeOf sender Is Button Then
                HdModo.Value = "10"

                Datoform.LimpiarRegistroMovimiento()
                If CampoForm IsNot Nothing Then RefrescarTabla()
                visibilidadcontrol(pSoloLectura)
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTcancelarMover_Click[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub

    ''' <summary>
    ''' Direct move without a form. The form structure must load, otherwise nothing happens. The
    ''' configured move actions then run for the ids in HdIdSel and HDIdGroupSel.
    ''' </summary>
    Protected Sub BTMover_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try


            If TypeOf sender Is Button Then
                Dim IdHdSel As String = HdIdSel.Value
                If Not Datoform.CargarEstructuraFormulario() Then
                    Exit Sub
                End If
                pAccionAlMover(False, sender, e)
                ' The board again, the card in the lane it was moved to.
                If CampoForm IsNot Nothing Then RefrescarTabla()
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTMover_Click[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub

    ''' <summary>
    ''' Starts a move through the movement form. It loads the selected record from the columns form
    ''' and compares its current grouping value with the target lane. Dropping a card on its own
    ''' lane does nothing.
    ''' </summary>
    Protected Sub BTNFormMover_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try


            If TypeOf sender Is Button Then
                Dim IdHdSel As String = HdIdSel.Value
                ' The structure is loaded only when the load state is below CargadoConEstructura,
                ' so a structure that is already loaded is not reloaded.
                If Datoform.DatoFormularioParaColumnas.EstadoDecarga < eEstadodeCargadeEstructura.CargadoConEstructura Then
                    Datoform.DatoFormularioParaColumnas.CargarEstructuraFormulario()
                End If

                Datoform.DatoFormularioParaColumnas.CargarDatosDelformularioXId(IdHdSel)

                Dim strValor As String = CType(Datoform.DatoFormularioParaColumnas.DatosFormulario(campoAgrupacion), cDatoProceso).ObjValor.ToString
                Dim SelValTarget As String = HDIdGroupSel.Value
                If strValor = SelValTarget Then
                    Exit Sub
                End If
                Dim AuxERRORval As String = String.Empty


                ' AbrirFormularioParaMover either returns a form to fill in, or returns Nothing.
                ' When it returns Nothing it may put a message key in AuxERRORval.
                pFormularioMovimiento =
                    CampoForm.AbrirFormularioParaMover(IdHdSel, strValor, SelValTarget,
                                                       Datoform.DatoFormularioParaColumnas, AuxERRORval)
                If pFormularioMovimiento IsNot Nothing Then
                    Dim AuxDivFormMov As Control = CrearFormMovimiento()
                    ' The movement view is replaced only when the new div is not already its
                    ' child, which avoids emptying the view the div belongs to.
                    If AuxDivFormMov IsNot Nothing AndAlso AuxDivFormMov.Parent IsNot ViewMov Then
                        ViewMov.Controls.Clear()
                        ViewMov.Controls.Add(AuxDivFormMov)
                    End If
                    ' Mode "30" makes visibilidadcontrol show the movement view and open it as a
                    ' modal.
                    HdModo.Value = "30"
                    visibilidadcontrol(pSoloLectura)
                Else
                    ' No form and no error means the move needs no extra data, so the after-move
                    ' actions run and the board is rebuilt. An error key is translated and shown
                    ' instead.
                    If cUtilCadena.IsNull(AuxERRORval) Then
                        pAccionesMovimiento()
                        RefrescarTabla()
                    Else
                        cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord(AuxERRORval), MiCom, "cControlCampoFormulario.BTFormMover_Click[" & NombreControl & "]", pPag)
                    End If
                End If


            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTFormMover_Click[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub
    ''' <summary>
    ''' Edits the selected card. The form structure must load before the shared edit helper runs,
    ''' otherwise the click is ignored.
    ''' </summary>
    Protected Overrides Sub BTedit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If TypeOf sender Is Button Then

                Dim IdHdSel As String = HdIdSel.Value
                If Not Datoform.CargarEstructuraFormulario() Then
                    Exit Sub
                End If
                edit_Aux(True, sender, e)
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTEdit_Click[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub

    Protected Sub BTRefresh_click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    ''' <summary>
    ''' Save-and-move from the movement form. A missing selected record stops with an alert. A
    ''' successful save clears the movement record, runs the move actions with EnMovimiento True,
    ''' returns to mode "10" and rebuilds the board.
    ''' </summary>
    Protected Sub BTGuardaryMover_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            If ErrorConHdIdSel(True) Then
                cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬No se ha encontrado el registro"), MiCom, "cControlCampoFormulario.BTguardar_Click[" & NombreControl & "]", pPag)
                Exit Sub
            End If

            If GuardarDatosMovimiento() Then
                Dim a As Boolean = True
                Dim b As String = String.Empty
                Datoform.LimpiarRegistroMovimiento()
                pAccionesMovimiento(a, b)
                HdModo.Value = "10"
                If CampoForm IsNot Nothing Then RefrescarTabla()
            Else
                ' After a failed save the movement form is rebuilt so it can show its errors.
                ' Visibility is applied in both cases.
                CrearFormMovimiento()
            End If
            visibilidadcontrol(pSoloLectura)
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTGuardaryMover_Click[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub

    ''' <summary>
    ''' Runs the move in three stages: AccionesAlMoverCard, then AccionesDespuesDeMover, then the
    ''' result functions of the first stage. A message from either of the first two stages is shown
    ''' and stops the rest. mensaje starts empty, so callers can read it afterwards.
    ''' </summary>
    Protected Sub pAccionesMovimiento(Optional ByRef EnMovimiento As Boolean = False, Optional ByRef mensaje As String = Nothing)
        mensaje = String.Empty

        Dim AusListadoParaMover As cCalculo_EdicionCampoFormularioKanban_MoverCard =
            CampoForm.AccionesAlMoverCard(HdIdSel.Value, HDIdGroupSel.Value, campoAgrupacion, mensaje, EnMovimiento)
        If cUtilCadena.IsNotNull(mensaje) Then
            cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord(mensaje),
                                     MiCom,
                                     "cControlCampoFormulario.BTguardaryMover_Click[" & NombreControl & "] - Acciones al Mover",
                                     pPag)
            Exit Sub
        End If

        CampoForm.AccionesDespuesDeMover(HdIdSel.Value, HDIdGroupSel.Value, campoAgrupacion, AusListadoParaMover,
                                         mensaje)
        If cUtilCadena.IsNotNull(mensaje) Then
            cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord(mensaje),
                                     MiCom,
                                     "cControlCampoFormulario.BTguardaryMover_Click[" & NombreControl &
                                     "] - Acciones despues de Mover",
                                     pPag)
            Exit Sub
        End If

        ' Without a result listing there are no functions to run, so the move ends after the two
        ' action stages.
        If AusListadoParaMover Is Nothing Then Exit Sub
        ' The functions run against the movement form control when one was built, otherwise
        ' against the container's form control.
        Dim functionsEjecutor As New cEjecutorDeFuncionesResultadoAsincrono_ParaUsarEnFormularios(IIf(pControlFormularioMovimiento Is Nothing,
                                                       MiControlFormularioContenedor,
                                                       pControlFormularioMovimiento), pPag)


        Dim Continuar As Boolean = functionsEjecutor.EjecutarFuncionesResultado(AusListadoParaMover.FuncionesResultadoCalculo, mensaje)


        ' An error is reported only when the executor both stops and leaves a message. A message
        ' that comes back with Continuar true is not shown here.
        If Not Continuar And Not cUtilCadena.IsNull(mensaje) Then
            cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord(mensaje),
                                     MiCom,
                                     "cControlCampoFormulario.BTguardaryMover_Click[" & NombreControl &
                                     "] - Ejecutor Funciones despues de mover ",
                                     pPag)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Runs the configured move action for a direct move. The audit entry is written first, even
    ''' when no SQL is configured. Without SQL, continuar is simply set to True.
    ''' </summary>
    Protected Sub pAccionAlMover(Optional ByRef continuar As Boolean = False, Optional ByVal sender As Object = Nothing, Optional ByVal e As System.EventArgs = Nothing)
        _Apunte.cAuditoria.LogAudit_Campoformulario_(MiCom, _Apunte.cAuditoria.eAuditoriaAccion.modificar, CampoForm)
        Dim strSql As String = CampoForm.TxtSQLAccionAlMoverCard
        Dim strERROR As String = String.Empty
        If cUtilCadena.IsNotNull(strSql) Then

            Dim Calculador As cCalculo_EdicionCampoFormularioKanban_MoverCard
            Dim Contin As Boolean = True
            Contin = True
            Do While Contin 'Esto solo puede durar en bucle infinito si se programa mal

                ' The loop repeats while Contin is true; Contin can only change through this call
                ' or through the result executor below. continuar reports the executor's own
                ' Continuar flag to the caller.
                Calculador = CampoForm.AccionesAlMoverCard(HdIdSel.Value, HDIdGroupSel.Value, pCampoAgrupacion, strERROR, Contin)
                If Not Calculador Is Nothing And cUtilCadena.IsNull(strERROR) AndAlso Calculador.ContieneFunciones Then
                    Dim functionsEjecutor As New cEjecutorDeFuncionesResultado_ParaEdicionDeCampoFormulario(MiControlFormularioContenedor, pPag, Me)
                    Contin = functionsEjecutor.EjecutarFuncionesResultado(Calculador.FuncionesResultadoCalculo, strERROR)
                    continuar = functionsEjecutor.Continuar
                End If
            Loop
            ' An error is shown only when the loop ended with a message, and it is logged with the
            ' sender as its source.
            If Not Contin And Not cUtilCadena.IsNull(strERROR) Then
                cUtilMisc.LogErrorYAlert(sender, strERROR, MiCom, "cControlCampoFormulario.pAccionAlMover", pPag)
                Exit Sub
            End If
        Else
            continuar = True
        End If

    End Sub


    ''' <summary>
    ''' Only the board view is rebuilt. The modal and movement views keep their controls, and the
    ''' reselect script is added again after the new board.
    ''' </summary>
    Public Overrides Sub RefrescarTabla(Optional ByVal ModificarDatoProceso As Boolean = True)
        VistaTab.Controls.Clear()
        VistaTab.Controls.Add(CrearKanban(pSoloLectura))

        VistaTab.Controls.Add(cUtilMisc.fAux_Script(vbCrLf & "SelectRowSiSeleccionado('" & NombreControlUnico & "');" & vbCrLf))

    End Sub
#End Region

    ''' <summary>
    ''' Copies the lane value of the clicked add button into HDIdGroupSel before the base add runs.
    ''' CargarValoresPorDefecto then uses it to place the new record in that lane.
    ''' </summary>
    Protected Overrides Sub AniadirDesdeTabla(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            If TypeOf sender Is ImageButton Then
                Dim strlane As String = CType(sender, ImageButton).Attributes("val")
                HDIdGroupSel.Value = strlane
            End If
            MyBase.AniadirDesdeTabla(sender, e)
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, DatoProceso.MiCom, "cControlCampoFormulario.AniadirDesdeTabla[" & NombreControl & "]", pPag) '#exception#
        End Try
    End Sub
    ''' <summary>
    ''' Fills the grouping value of a new record only when a grouping column is known, the record
    ''' has that datum, and the datum is still Nothing. After one use the hidden value is cleared,
    ''' so adding from lane "3" sets the grouping to "3" just once.
    ''' </summary>
    Protected Overrides Sub CargarValoresPorDefecto()
        'cargamos el campo que comunica esta tabla con la info del KB

        If cUtilCadena.IsNotNull(campoAgrupacion) Then

            Dim AusdatoX As cDatoProceso = Nothing
            If Not Datoform.Datos.Contains(campoAgrupacion) Then Exit Sub
            AusdatoX = CType(Datoform.Datos(campoAgrupacion), cDatoProceso)
            If AusdatoX.ObjValor IsNot Nothing Then Exit Sub
            AusdatoX.ObjValor = HDIdGroupSel.Value
            HDIdGroupSel.Value = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Builds one card. It decodes the id, reads the title, CSS and tooltip from the current row
    ''' (an empty string when the column is missing), and adds one cell per data column and one row
    ''' per design element to the card content.
    ''' </summary>
    Public Overridable Function pCrearKanbanCard(ByVal aStrParaId As String, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection) As KanbanCard
        Dim NCol As New cNcol(6)
        Dim AusId As String = strParaId2Id(aStrParaId)



        Dim KBCard As KanbanCard
        Dim strTitulo As String = pSel.CampoSiExiste(pCampoTitulo, String.Empty).ToString
        Dim strCss As String = pSel.CampoSiExiste(pCampoCss, String.Empty).ToString
        Dim strTooltip As String = pSel.CampoSiExiste(pCampoTooltip, String.Empty).ToString
        KBCard = New KanbanCard(AusId)
        KBCard.Title = strTitulo
        KBCard.css = strCss
        KBCard.Tooltip = strTooltip

        Dim elem As Object
        For Each elem In Columnas
            Dim objdatacolumn As DataColumn
            Dim objcampo As cCatalogProcesoCampo
            If TypeOf elem Is DataColumn Then
                objdatacolumn = DirectCast(elem, DataColumn)
                ' Column 0 of the result set is the id column and never becomes a cell.
                If pSel.DataTable.Columns.IndexOf(objdatacolumn) = 0 Then Continue For

                Dim AuxgenColumna As String = pAuxGenColumna(objdatacolumn.ColumnName)
                ' The field is found by the generated column name, which is the key that
                ' pPrepararTemplatesYColumnas used when it filled this collection.
                objcampo = CType(ColeccionDeCamposUtilizadosParaTabla(AuxgenColumna), cCatalogProcesoCampo)


                Dim TC As New TableCell


                pAuxRellenarCelda(TC, pSel.Campo(objdatacolumn.ColumnName), objcampo,
                                   AusId, AuxgenColumna)
                KBCard.content.Controls.Add(TC)
            ElseIf TypeOf elem Is cCatalogFormularioElementoDiseno Then
                Dim automElem As cCatalogFormularioElementoDiseno
                Dim TR As New TableRow
                automElem = DirectCast(elem, cCatalogFormularioElementoDiseno)
                pCrearBotonEncolumnaDeTabla(TR, automElem, AusId, Nothing, cControlCampoformulario.eModobotonEnCampoForm.En_CampoFormularioClasico)
                KBCard.content.Controls.Add(TR)
            End If
        Next
        pCrearKanbanCard = KBCard

    End Function

    ''' <summary>
    ''' Wraps the base cell content between a "Title: " span and an empty paragraph. A field titled
    ''' "Estado" shows "Estado: " followed by its value; a field with no title shows the value
    ''' alone.
    ''' </summary>
    Protected Overrides Sub pAuxRellenarCelda(ByRef TC As TableCell, ByVal ValColumna As Object, ByRef AuxCampo As cCatalogProcesoCampo, ByVal ID As String, ByVal AuxColumnName As String, Optional ByVal Agrupacion As Boolean = False)
        Dim strTitulo As String = If(cUtilCadena.IsNull(AuxCampo.Titulo), String.Empty, AuxCampo.Titulo & ": ")
        Dim htmlEtitulo As New HtmlControls.HtmlGenericControl("span")
        htmlEtitulo.InnerHtml = strTitulo
        TC.Controls.Add(htmlEtitulo)
        MyBase.pAuxRellenarCelda(TC, ValColumna, AuxCampo, ID, AuxColumnName, Agrupacion)
        TC.Controls.Add(New HtmlControls.HtmlGenericControl("p"))

    End Sub

    ''' <summary>
    ''' Matches each shown field to its data column by generated name, trimmed and compared
    ''' case-insensitively, and skips column 0. Design elements keep their place in the order. A
    ''' field with no matching column is left out. If the list is Nothing or a key repeats, the
    ''' exception makes the result Nothing.
    ''' </summary>
    Protected Function pPrepararTemplatesYColumnas(ByRef ColeccionDeCamposParaTabla As Collection) As ArrayList
        Try
            Dim auxElemCampos As ArrayList = CamposYElemDescripcion 'para que me respete los elementos de dieño insertados
            Dim AusRecOrdena As New ArrayList

            ColeccionDeCamposParaTabla = New Collection()
            ' recorremos los campos en el orden que interese (podria venir ordenado en la descripcion)

            For Each elem As Object In auxElemCampos
                If TypeOf elem Is cCatalogProcesoCampo Then
                    Dim objcampo As cCatalogProcesoCampo = CType(elem, cCatalogProcesoCampo)
                    For Each objdatacolumn As DataColumn In pSel.DataTable.Columns
                        If pSel.DataTable.Columns.IndexOf(objdatacolumn) = 0 Then Continue For
                        Dim AusGenColName As String = pAuxGenColumna(objdatacolumn.ColumnName).ToLower.Trim
                        If AusGenColName = objcampo.ColumnName.Trim.ToLower Then
                            AusRecOrdena.Add(objdatacolumn)
                            ColeccionDeCamposParaTabla.Add(objcampo, AusGenColName)
                            Exit For
                        End If
                    Next
                Else
                    AusRecOrdena.Insert(AusRecOrdena.Count, elem)
                End If
            Next
            ' The templates use KB, so this method must only run after CrearKanban has created the
            ' board. The card template receives the count of shown elements, not the count of
            ' matched columns.
            KB.GenerarLaneTemplate(pRec_PermitirAniadir)
            KB.GenerarCardTemplate(pCampoImagen, pCampoTitulo, pCampoIcono, pCampoCss, pCampoTooltip, auxElemCampos.Count, pRec_PermitirBorrar, pRec_PermitirEditar, pSoloLectura)
            pPrepararTemplatesYColumnas = AusRecOrdena
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.pPrepararTemplatesYColumnas[" & NombreControl & "]") '#exception#

            pPrepararTemplatesYColumnas = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Modes "20" and "30" show the movement view as a modal. Mode "10" goes back to the board and
    ''' closes that modal. Any other mode is handled by the base control.
    ''' </summary>
    Public Overrides Sub visibilidadcontrol(ByVal SoloLectura As Boolean)
        Try
            Dim Editable As Boolean = PermitidoEditar And Not pSoloLectura
            Dim auxmodo As String = HdModo.Value
            If auxmodo = "20" OrElse auxmodo = "30" Then


                ' Without a movement form control nothing changes, and the edit permission check
                ' below is skipped.
                If pControlFormularioMovimiento Is Nothing Then Exit Sub

                pControlFormularioMovimiento.MarcarCamposconError()


                BTGuardarYMoverVisible.Style.Item("display") = IIf(pSoloLectura, "none", "inline")
                Dim EsResponsive As Boolean = False
                If Not pFormularioMovimiento Is Nothing Then EsResponsive = pFormularioMovimiento.PA_Responsive

                Me.ExpandirModoModal(DivForm, False, EsResponsive)

                ' The view is found by IndexOf because its position depends on which views
                ' CreateControls added.
                MultiViewTabOForm.ActiveViewIndex = MultiViewTabOForm.Views.IndexOf(ViewMov)
            ElseIf auxmodo = "10" Then 'Desde formulario de edicion
                MultiViewTabOForm.ActiveViewIndex = 0
                If BTGuardarYMoverVisible IsNot Nothing Then BTGuardarYMoverVisible.Style.Item("display") = "none"
                If pControlFormularioMovimiento IsNot Nothing Then pControlFormularioMovimiento.ResetHiddenINFO_TabVisible()
                ContraerModoModalMovimiento()
                If DivForm IsNot Nothing Then DivForm.EnableViewState = False 'nos beneficiamos del false del ViewState para conseguir que sea siempre el ultimo que se ha abierto

            Else

                ' Leaves at once so the base control's visibility rules are not followed by the
                ' edit check below.
                MyBase.visibilidadcontrol(SoloLectura)
                Exit Sub
            End If
            ' Without edit permission, or in read-only mode, the save-and-move icon is hidden
            ' whichever movement mode is active.
            If Not Editable Then
                If BTGuardarYMoverVisible IsNot Nothing Then BTGuardarYMoverVisible.Style.Item("display") = "none"
            End If
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.visibilidadcontrolMoverForm[" & NombreControl & "]") '#exception#
        End Try
    End Sub



    ''' <summary>
    ''' Builds the movement modal: a style tag, then a two-row table holding the form and the
    ''' toolbar. An empty div comes back when there is no movement form. pDynamicStylesform must
    ''' exist before the toolbar is built, because the button creators append their icon rules to
    ''' it.
    ''' </summary>
    Public Overridable Function CrearFormMovimiento() As Control
        If pFormularioMovimiento Is Nothing Then
            Return New HtmlControls.HtmlGenericControl("div")
        End If
        Try
            If DivForm Is Nothing Then DivForm = New HtmlControls.HtmlGenericControl("div")
            DivForm.Controls.Clear()
            DivForm.ID = "CAMPOFORM_DIVFORMMOV" & NombreControlUnico
            pDynamicStylesform = New System.Web.UI.HtmlControls.HtmlGenericControl("style")
            DivForm.Controls.Add(pDynamicStylesform)
            Dim controlformularioyBarra As New HtmlControls.HtmlTable
            controlformularioyBarra.Style.Item("width") = "100%"
            Dim FilaFormy As New HtmlControls.HtmlTableRow
            Dim CeldaForm As New HtmlControls.HtmlTableCell

            controlformularioyBarra.CellPadding = 0
            controlformularioyBarra.CellSpacing = 0


            FilaFormy.Cells.Add(CeldaForm)
            controlformularioyBarra.Rows.Add(FilaFormy)
            Dim FilaPiedeformulario As New HtmlControls.HtmlTableRow
            Dim CeldaPieFormulario As New HtmlControls.HtmlTableCell
            FilaPiedeformulario.Cells.Add(CeldaPieFormulario)
            controlformularioyBarra.Rows.Add(FilaPiedeformulario)

            pControlFormularioMovimiento = cControlFormulario.GetApropiateControlFormulario(pPag, pFormularioMovimiento, Nothing)
            pControlFormularioMovimiento.IncluirControlDeCambiosPropioAlCrearElFormulario = True
            Dim TituloModal As String = MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_TITULO_MODAL")

            ' Setting this control as the container makes the save-and-move button act on this
            ' field rather than on the inner form.
            pControlFormularioMovimiento.CampoContenedor = Me ' la operacion de guardar y mover es de este control y no del Formulario
            pControlFormularioMovimiento.ConstruirControl(,,,,) 'Creamos los controles

            ' The inner form is made at least as tall and as wide as the configured form size,
            ' never smaller than its own size.
            If AltoFormulario > pControlFormularioMovimiento.Altoform_ Then
                pControlFormularioMovimiento.Altoform_ = AltoFormulario
            End If

            If AnchoFormulario > pControlFormularioMovimiento.Anchoform Then
                pControlFormularioMovimiento.Anchoform = AnchoFormulario
            End If
            CeldaForm.Controls.Add(pControlFormularioMovimiento)
            DivForm.Style.Item("overflow") = "auto"


            ' For example, an inner form 400 px tall and 600 px wide makes this control 430 by
            ' 630.
            Me.Altoform = pControlFormularioMovimiento.Altoform_ + 30 'Son 5por cada lado del form
            Me.Anchoform = pControlFormularioMovimiento.Anchoform + 30 'Son 5por cada lado del form

            DimensionaryAniadirFormMovimiento(controlformularioyBarra)


            CeldaPieFormulario.Controls.Add(CrearPanedeControlesFormMovimiento)

            Return DivForm
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.FormularioMovimiento[" & NombreControl & "-" & pFormularioMovimiento.Nombre & "]") '#exception#
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Responsive forms get the responsive class and a column-based layout. Accordion mode sizes
    ''' the div from the form width plus a margin. Any other case uses absolute proportions.
    ''' </summary>
    Protected Overridable Sub DimensionaryAniadirFormMovimiento(ByVal controlformularioyBarra As HtmlControls.HtmlTable)
        If Datoform.DatoFormularioMovimiento.PA_Responsive Then

            controlformularioyBarra.Attributes("class") &= " PWFormularioModalResponsive "
            Dim AusncolEditMov As Integer = Datoform.DatoFormularioMovimiento.ncol
            DimensionarYAniadirForm_Responsive(controlformularioyBarra, AusncolEditMov)


            If Visualizar_Formulario_En_Modo_Acordeon_ Then
                Me.DivForm.Style.Item("width") = "100%"
            End If


        ElseIf Visualizar_Formulario_En_Modo_Acordeon_ Then
            ' The accordion width starts as the inner form width plus the margin, and becomes
            ' "100%" when this control is wider than the form.
            DivForm.Style.Item("width") = "" & (pControlFormularioMovimiento.Anchoform + MARGEN_HORIZONTAL_FORMULARIO_AC).ToString & "px" 'Son 5por cada lado del padding del div
            If Me.ControlWidth > pControlFormularioMovimiento.Anchoform Then Me.DivForm.Style.Item("width") = "100%"
            DivForm.Controls.Add(controlformularioyBarra)
        Else
            'segundo intento
            DimensionarYAniadirForm_ProporcionesAbsolutas(controlformularioyBarra)

        End If

    End Sub


    ''' <summary>
    ''' Builds the toolbar in three cells: save-and-move, then the centred title, then cancel. The
    ''' title setting is split on "|". A first token "externo" takes the title of the data form. A
    ''' second token "id" appends the record id, so "externo|id" with id 57 gives "&lt;title&gt;
    ''' [ID:57]".
    ''' </summary>
    Protected Overridable Function CrearPanedeControlesFormMovimiento(Optional ByVal sololectura As Boolean = False) As Control
        Try

            Dim stID As String = "CAMPOFORM_TABLACONTROLESFORM" & NombreControlUnico
            Dim nDiv As New Table
            nDiv.Style.Item("width") = "100%"
            nDiv.ID = stID
            nDiv.CssClass = " PWcabecera_toolbar "
            Dim FilaControles As TableRow = Nothing

            Dim TCImagenes As TableCell = Nothing
            Dim TCtitulo As TableCell

            FilaControles = New TableRow
            TCImagenes = New TableCell
            TCImagenes.Style.Item("width") = "20px"
            CrearBTNGuardarYMover(TCImagenes)


            FilaControles.Cells.Add(TCImagenes)

            TCtitulo = New TableCell
            TCtitulo.Style.Item("text-align") = "center"


            FilaControles.Cells.Add(TCtitulo)


            Dim strIco As String
            Dim strTitulo As String
            Dim Opts As String = MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_TITULO_MODAL").Trim.ToLower
            Dim Listener() As String = Opts.Split("|")
            strIco = ""
            strTitulo = ""



            ' An empty or unrecognised first token falls back to the field's own title.
            If Listener(0) = "externo" Then
                strTitulo = CType(pCampoFormulario, cCatalogProcesoCampo_Formulario).FormularioParaDatos.Titulo
            Else
                strTitulo = pCampoFormulario.Titulo
            End If
            If Listener.Length > 1 Then
                If Listener(1) = "id" Then
                    strTitulo &= " [ID:" & Datoform.IdRegistroDatos & "]"
                End If
            End If
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, strTitulo, strIco, strTitulo)
            TCtitulo.Text = strTitulo


            TCImagenes = New TableCell
            TCImagenes.Style.Item("width") = "20px"
            CrearBTNCancelarMover(TCImagenes)
            FilaControles.Cells.Add(TCImagenes)

            nDiv.Rows.Add(FilaControles)
            Return nDiv
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearPaneDeControlesFormMovimiento[" & NombreControl & "]") '#exception#
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The hidden server button takes the postback; the visible span only triggers its click from
    ''' the browser.
    ''' </summary>
    Protected BTNGuardarYMoverHD As Button = Nothing
    Protected BTGuardarYMoverVisible As HtmlControls.HtmlGenericControl = Nothing

    ''' <summary>
    ''' The icon's normal and hover images come from CSS rules keyed by the span's ID in
    ''' pDynamicStylesform. Clicking the span clicks the hidden button, which runs
    ''' BTGuardaryMover_click.
    ''' </summary>
    Protected Sub CrearBTNGuardarYMover(ByVal ctrlcontenedor As Control)
        BTGuardarYMoverVisible = New HtmlControls.HtmlGenericControl("span")
        BTNGuardarYMoverHD = New Button
        BTGuardarYMoverVisible.Attributes("class") = " PWicono PWicono_app_toolbar "
        BTGuardarYMoverVisible.ID = "CAMPOFORM_BTGUARDARYMOVERV" & NombreControlUnico
        cUtilMisc.faux_set_tooltip(pPag, BTGuardarYMoverVisible, MiCom.GetWord("¬Guardar"), cUtilMisc.TooltipPosition.bottom)



        pDynamicStylesform.InnerHtml &= " #" & BTGuardarYMoverVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form.gif", MiCom) & "') no-repeat scroll center center; } "
        pDynamicStylesform.InnerHtml &= " #" & BTGuardarYMoverVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form_hover.gif", MiCom) & "') no-repeat scroll center center; } "
        BTNGuardarYMoverHD.Style.Item("display") = "none"
        BTNGuardarYMoverHD.ID = "CAMPOFORM_BTCANCELBTGUARDARYMOVER" & NombreControlUnico

        BTGuardarYMoverVisible.Attributes("onclick") = "document.getElementById('" & BTNGuardarYMoverHD.ID & "').click()"

        AddHandler BTNGuardarYMoverHD.Click, AddressOf BTGuardaryMover_click
        ctrlcontenedor.Controls.Add(BTNGuardarYMoverHD)
        ctrlcontenedor.Controls.Add(BTGuardarYMoverVisible)
    End Sub
    ''' <summary>
    ''' Clicking the cancel icon first calls the client confirmation with the movement form's
    ''' touched-state hidden field, a translated warning and button labels. The hidden cancel
    ''' button, which runs BTCancelarMover_click, is fired by that client call.
    ''' </summary>
    Protected Overridable Sub CrearBTNCancelarMover(ByVal ctrlcontenedor As Control)
        BTCancelVisible = New HtmlControls.HtmlGenericControl("span")
        BTCancelHd = New Button
        BTCancelVisible.Attributes("class") = " PWicono PWicono_app_toolbar "
        BTCancelVisible.ID = "CAMPOFORM_BTCANCELMOVERV" & NombreControlUnico


        cUtilMisc.faux_set_tooltip(pPag, BTCancelVisible, MiCom.GetWord("¬Cancelar"), cUtilMisc.TooltipPosition.bottom)
        pDynamicStylesform.InnerHtml &= " #" & BTCancelVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form.gif", MiCom) & "') no-repeat scroll center center; } "
        pDynamicStylesform.InnerHtml &= " #" & BTCancelVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form_hover.gif", MiCom) & "') no-repeat scroll center center; } "

        BTCancelHd.Style.Item("display") = "none"
        BTCancelHd.ID = "CAMPOFORM_BTCANCEL" & NombreControlUnico
        AddHandler BTCancelHd.Click, AddressOf BTCancelarMover_click

        BTCancelVisible.Attributes("onclick") = "ConfirmarCambiosAntesDeEjecutarXId(" &
                                               cUtilCadena.Str2JavascriptParametro(FormMov_Ref2HiddenControlTouch.ID, "'") & "," &
                                               cUtilCadena.Str2JavascriptParametro(
                                                   cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(
                                                       MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán")),
                                                   "'") & "," &
                                               "null," &
                                               cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar"), "'") & "," &
                                               cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar"), "'") & "," &
                                               "null,'" & BTCancelHd.ID & "');"

        ctrlcontenedor.Controls.Add(BTCancelVisible)
        ctrlcontenedor.Controls.Add(BTCancelHd)
    End Sub


    ''' <summary>
    ''' Reads the modal stack from the page's Hidden_IndicativoModal field. It returns True when
    ''' either this control's movement div or its edit div is anywhere in the stack, and False for
    ''' an empty stack.
    ''' </summary>
    Protected Overrides Function EstaElFormularioEnLaListaDeformulariosEnModoModal() As Boolean
        Dim Hidden_IndicativoModal As HtmlControls.HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")
        Dim AusstackmodoEdit As New cStringStack(Hidden_IndicativoModal.Value)
        If AusstackmodoEdit.ArrayPila Is Nothing Then Return False
        Dim elm As String
        For Each elm In AusstackmodoEdit.ArrayPila
            If elm = "CAMPOFORM_DIVFORMMOV" & NombreControlUnico Then
                Return True
            End If
            If elm = "CAMPOFORM_DIVFORM" & NombreControlUnico Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The edit div goes to the base handling. For the movement div, the page's modal layer copies
    ''' the div's size, and in responsive mode it takes a responsive class and full height.
    ''' </summary>
    Protected Overrides Sub ExpandirModoModal(ByVal DivElementoModal As HtmlControls.HtmlGenericControl, ByVal EnEventoDePagina As Boolean, ByVal Responsive As Boolean)

        If DivElementoModal.ID = "CAMPOFORM_DIVFORM" & NombreControlUnico Then
            MyBase.ExpandirModoModal(DivElementoModal, EnEventoDePagina, Responsive)
            Exit Sub
        End If
        If MiControlFormularioContenedor Is Nothing Then Exit Sub


        Dim Hidden_IndicativoModal As HtmlControls.HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")
        Dim DivCapaModal As HtmlControls.HtmlGenericControl = pPag.FindControl("DivCapaModal")
        DivCapaModal.Style.Item("width") = DivElementoModal.Style.Item("width")
        DivCapaModal.Style.Item("height") = DivElementoModal.Style.Item("height")


        If Responsive Then

            DivCapaModal.Attributes("class") &= " PWResponsive"
            DivCapaModal.Style.Item("height") = "100%"
        End If
        Dim AusstackmodoEdit As New cStringStack(Hidden_IndicativoModal.Value)

        Dim strcimaDeLapila As String = AusstackmodoEdit.Peek.Value 'OJO,AQUI CON EL TOPE DE STRING TENEMOS UNA CONCATENACION DE STACK
        ' The movement div ID is pushed only when it is neither on top nor anywhere else in the
        ' stack, so repeated postbacks do not stack it twice. The stack is then written back to
        ' the hidden field.
        If strcimaDeLapila <> "CAMPOFORM_DIVFORMMOV" & NombreControlUnico Then
            If Not AusstackmodoEdit.contains("CAMPOFORM_DIVFORMMOV" & NombreControlUnico) Then
                AusstackmodoEdit.Push(New cStringStackItem("CAMPOFORM_DIVFORMMOV" & NombreControlUnico))
                Hidden_IndicativoModal.Value = AusstackmodoEdit.ToString
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pops the stack only when the movement div is on top, so a different modal opened above it is
    ''' never removed by mistake.
    ''' </summary>
    Protected Overridable Sub ContraerModoModalMovimiento()
        Dim Hidden_IndicativoModal As HtmlControls.HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")
        Dim AusstackmodoEdit As New cStringStack(Hidden_IndicativoModal.Value)
        Dim strcimaDeLapila As String = AusstackmodoEdit.Peek.Value
        If strcimaDeLapila <> "CAMPOFORM_DIVFORMMOV" & NombreControlUnico Then Exit Sub
        AusstackmodoEdit.Pop()
        Hidden_IndicativoModal.Value = AusstackmodoEdit.ToString

    End Sub

    ''' <summary>
    ''' Saves the movement form. The posted values must bind and the form must be complete,
    ''' otherwise the result is False with an alert. Saving runs the form's after-save actions,
    ''' refreshes the board if asked, clears the touched state, and marks the parent touched when
    ''' fields were changed.
    ''' </summary>
    Protected Overridable Function GuardarDatosMovimiento(Optional ByVal ComprobarSiFormulariocompleto As Boolean = True,
                                                          Optional ByVal RefrescarTablaDespuesDeGuardar As Boolean = True) As Boolean
        Try
            If pControlFormularioMovimiento Is Nothing Then Return False
            If Datoform Is Nothing Then Return False

            Dim strError As String = String.Empty

            Dim StrId As String
            StrId = HdIdSel.Value

            ' A failure to copy the posted values into the form returns False without an alert.
            If Not pControlFormularioMovimiento.Web2Form() Then Return False
            If Not pControlFormularioMovimiento.ComprobarSiFormularioEstaCompleto(strError) Then
                MiAlert(strError)
                Return False
            End If

            Dim nombreform As String = String.Empty, nombreformMovimiento As String = String.Empty
            If Not Datoform.DatoFormulario Is Nothing Then nombreform = Datoform.DatoFormularioMovimiento.FormularioMostrado_Nombre

            Dim HaCambiadoAusFormulariosMovimiento As Boolean = False
            HaCambiadoAusFormulariosMovimiento = Datoform.DatoFormularioMovimiento.check_HaCambiado()
            Dim haCambiadoTocadoCampos As Boolean = pControlFormularioMovimiento.Tocado
            Dim HaCambiado As Boolean = HaCambiadoAusFormulariosMovimiento Or haCambiadoTocadoCampos

            If Datoform.ModificarRegistroMovimiento(StrId, HaSidoTocado, strError) Then
                'Si tiene accion despues de guardar lo ejecutamos, independientemente de si el formulario se ha tocado o no.
                pControlFormularioMovimiento.AccionesDepuesDeGuardarElformulario()
            Else
                MiAlert(strError)
                Return False
            End If
            If RefrescarTablaDespuesDeGuardar Then RefrescarTabla() 'OJO, Esto generará validaciones de condiciones
            NoTocado()
            If haCambiadoTocadoCampos Then PadreTocado()
            Return True

        Catch ex As Exception
            MiAlert("cControlcampoformularioKanban.GuardarDatosMovimiento:" & vbCrLf & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns True when the selected id cannot be matched. An empty id, the record being edited,
    ''' or the current movement record count as valid. A match with the columns form's record is
    ''' also valid and first copies that id into the movement form. Otherwise the check looks for
    ''' the id's row in the data table. Without the movement flag the base check is used.
    ''' </summary>
    Public Function ErrorConHdIdSel(ByVal movimiento As Boolean) As Boolean
        If Not movimiento Then Return MyBase.ErrorConHdIdSel()
        If HdIdSel.Value = "" Then
            Return False
        ElseIf EdicionrowInfo.EditandoUnRegistro And HdIdSel.Value = EdicionrowInfo.IdRowEditandose Then
            Return False
        ElseIf Datoform.DatoFormularioMovimiento.IdRegistroDatos = HdIdSel.Value Then
            Return False
        ElseIf Datoform.DatoFormularioParaColumnas.IdRegistroDatos = HdIdSel.Value Then
            Datoform.DatoFormularioMovimiento.IdRegistroDatos = Datoform.DatoFormularioParaColumnas.IdRegistroDatos
            Return False
        Else
            'Desde tabla que se esta editando
            Return DivTablaDatos.FindControl(CAMPOFORM_TR_ & NombreControlUnico & HdIdSel.Value) Is Nothing

        End If
    End Function

#Region "openmodal"

    ''' <summary>
    ''' The movement form view. It is added to the MultiView only when a movement-form SQL is set,
    ''' and BTNFormMover_click refills it.
    ''' </summary>
    Protected ViewMov As View = Nothing
#End Region

End Class
