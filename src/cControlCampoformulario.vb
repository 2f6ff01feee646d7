' Renders a sub-form field as a data table, with an optional editing view, on an ASP.NET page.
' CreateControls fills the container with hidden fields for mode, selected id, order, style and
' tab visibility, then adds a MultiView. The MultiView's first view holds the table from
' CrearTabla; a second view with the form from CrearForm is added only in the two modal modes.
' AddControls_Generico calls CreateControls, sizes the control and places it on the host control,
' while RefreshControls and EjecutaCalculo_ both end by rebuilding the table through
' RefrescarTabla. Record navigation walks the ordered id list pListaIds relative to the record
' being edited, and several members build JavaScript by replacing bracketed placeholders in
' constant templates.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports _Apunte
Imports _Comunes
Imports _Comunes.cHTMLButton

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal

    Protected ControlCampos As New Collection
    Protected pSel As cSelectPaginacionManual_ = Nothing
    Protected ptxtSql As String = String.Empty
    ''' <summary>
    ''' Ordered ids read by IdPrimero, IdAnterior and IdSiguiente; when the list is empty all three
    ''' return an empty string.
    ''' </summary>
    Protected pListaIds As New ArrayList

    Protected pContRowsMostrados As Integer = 0

    Protected pDatosParaUploadArchivo As New Collection

    ''' <summary>
    ''' Unlike the Permitido* properties, this reads CampoForm with no Nothing check, so it needs
    ''' the field definition to be set.
    ''' </summary>
    Public ReadOnly Property _Nombre() As String
        Get
            Return CampoForm.Nombre
        End Get
    End Property


    Protected pInsertarRegistroAlAniadir As Boolean = False

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub
    Protected Const ESTADO_TABLA As String = "" 'solo se pinta la tabla
    Protected Const ESTADO_EDITANDO As String = "1" 'Si se ha pinchado en un elemento de la tabla para hacer "preview"
    Protected Const ESTADO_NUEVO As String = "2" 'Es cuando se ha pulsado en el + para añadir
    Protected Const ESTADO_BORRANDO As String = "3" 'Borrar registro

    Protected MiControl As Control = Nothing
    Protected MultiViewTabOForm As MultiView
    Protected VistaTab As View
    Protected VistaForm As View
    Public DivTablaDatos As HtmlGenericControl = Nothing
    Protected DivContenedorTabla As HtmlGenericControl = Nothing
    Protected DivGetForm As New HtmlGenericControl("div")
    Protected DivContenedorTablaYPaginacion As HtmlGenericControl = Nothing
    Protected MiMenuDePaginacion As CMenuDePaginacionCampoform = Nothing
    Protected MiTablaDatos As Table = Nothing
    Protected TRFinal_NuevoRegistro As New TableRow
    Protected HiDExpandCollapseStatus As HtmlInputHidden = Nothing
    Protected BTEditar As Button
    Protected BTOrdenar As Button
    Protected BtEliminarHd As Button
    Protected BtEliminarVisible As HtmlGenericControl
    Protected BTCancelHd As Button
    Protected BTCancelVisible As HtmlGenericControl
    Protected BTGuardar As ImageButton
    Protected BTGuardarYSalir As ImageButton
    Protected BTAniadirDesdeTabla As New ImageButton
    Protected pDynamicStylesform As New HtmlGenericControl("style")
    Protected HdIdSel As New HiddenField
    Protected HdNumOrder As New HiddenField
    Protected HdStyleSel As New HiddenField
    Public HdDefinnedHeight As New HiddenField
    Protected HdRowbuttonSelected As New HiddenField
    Protected HdScrollVValue As New HtmlInputHidden
    Protected HdScrollHValue As New HtmlInputHidden
    Protected BTAniadirDesdeForm As ImageButton
    Protected BTSiguiente As ImageButton
    Protected BTAnterior As ImageButton
    Protected BTForzarPostBack As New Button
    Protected RowIds As New Collection

    Private _esVisible As Boolean
    Private _tdFinal_NuevoRegistro As Object

    Public ReadOnly Property Datoform() As _Apunte.cDatoProcesoFormulario
        Get
            Return DatoProceso
        End Get
    End Property

    Public ReadOnly Property CampoForm() As _Apunte.cCatalogProcesoCampo_Formulario
        Get
            Return CampoFormulario
        End Get
    End Property


    ''' <summary>
    ''' With no field definition this defaults to allowing edits; PermitidoAniadir and
    ''' PermitidoBorrar use the same permissive default, and ModoSeleccion falls back to Check.
    ''' </summary>
    Public ReadOnly Property PermitidoEditar() As Boolean
        Get
            If Me.CampoForm Is Nothing Then Return True
            Return Me.CampoForm.PermitidoEditar
        End Get
    End Property

    Public ReadOnly Property VisualizarElementosHTML() As Boolean
        Get
            ' Or is not short-circuiting, so both configuration switches are always looked up;
            ' either one being enabled is enough.
            Return MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARETIQUETAS") Or MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MOSTRARELEMENTOSHTML")
        End Get
    End Property


    Public ReadOnly Property Visualizar_Formulario_En_Modo_Acordeon_() As Boolean
        Get
            Return CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Acordeon
        End Get
    End Property

    Public ReadOnly Property ExpandrirColapsarAgrupaciones() As Boolean
        Get
            ' Expand/collapse applies only when there is at least one grouping level and the form
            ' is not in accordion mode; otherwise the advanced property "expandgroups" decides,
            ' with the global configuration switch as its default.
            If CampoForm.NivelDeAgrupacion <= 0 Then Return False
            If (Visualizar_Formulario_En_Modo_Acordeon_()) Then Return False
            Return CampoForm.PropiedadesAvanzadas.ItemValueBool("expandgroups", MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_EXPANDGROUPS"))
        End Get
    End Property
    Public ReadOnly Property ExpandrirColapsarAgrupaciones_NivelXDefecto() As Integer
        Get
            ' Integer.MaxValue is returned when expand/collapse is off. Otherwise the level comes
            ' from "expandgroups_level", defaulting to the configured value with 3 as its
            ' fallback.
            If Not ExpandrirColapsarAgrupaciones Then Return Integer.MaxValue
            Dim mValue As Integer = CampoForm.PropiedadesAvanzadas.ItemValueInt("expandgroups_level", MiCom.Get_ConfigValue2LongValue("CONFIG_CAMPOFORMULARIO_EXPANDGROUPS", 3))
            ' Values at or below 1 are raised to 1: 0 or -2 give 1, while 4 stays 4.
            Return IIf(mValue <= 1, 1, mValue)
        End Get
    End Property
    Public ReadOnly Property ExpandrirColapsarAgrupaciones_Contador() As Boolean
        Get
            If Not ExpandrirColapsarAgrupaciones Then Return False
            ' The group counter is shown by default whenever expand/collapse is active.
            Return CampoForm.PropiedadesAvanzadas.ItemValueBool("expandgroups_count", True)
        End Get
    End Property


    Public ReadOnly Property Visualizar_HtmlAsincrono() As Boolean
        Get
            Return CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.CargarHtmlAsincrono
        End Get
    End Property

    Public ReadOnly Property Visualizar_Formulario_En_Modo_Modal() As Boolean
        Get
            Return CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Modal
        End Get
    End Property
    Public ReadOnly Property Visualizar_Formulario_En_Modo_ModalEnIframe() As Boolean
        Get
            Return CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.ModalEnIframe
        End Get
    End Property


    Public ReadOnly Property EdicionrowInfo() As cDatoProcesoFormulario.cRowEditandose_
        Get
            ' Without a Datoform, each call returns a new, unstored row-editing object, so callers
            ' such as ModificarDatoProceso can read EditandoUnRegistro without a Nothing check.
            If Not Me.Datoform Is Nothing Then
                Return Me.Datoform.EdicionRowInfo
            Else
                Return New cDatoProcesoFormulario.cRowEditandose_
            End If
        End Get
    End Property


    Public ReadOnly Property PermitidoAniadir() As Boolean
        Get
            If Me.CampoForm Is Nothing Then Return True
            Return Me.CampoForm.PermitidoAniadir
        End Get
    End Property

    Public ReadOnly Property PermitidoBorrar() As Boolean
        Get
            If Me.CampoForm Is Nothing Then Return True
            Return Me.CampoForm.PermitidoBorrar
        End Get
    End Property

    Public ReadOnly Property ModoSeleccion() As eCampoFormularioModoSeleccion
        Get
            If Me.CampoForm Is Nothing Then Return eCampoFormularioModoSeleccion.Check
            Return Me.CampoForm.ModoSeleccion
        End Get
    End Property
    Public ReadOnly Property Seleccionados(Optional ByVal ForzarRefersco As Boolean = False) As cSeleccionCampoFormulario
        Get
            Seleccionados = Me.Datoform.Seleccionados
        End Get
    End Property

    Private Property TdFinal_NuevoRegistro() As Object
        Get
            Return _tdFinal_NuevoRegistro
        End Get
        Set(ByVal value As Object)
            _tdFinal_NuevoRegistro = value
        End Set
    End Property

    Private Property EsVisible() As Boolean
        Get
            Return _esVisible
        End Get
        Set(ByVal value As Boolean)
            _esVisible = value
        End Set
    End Property

    Protected Const MARGEN_HORIZONTAL_FORMULARIO_AC As Integer = 5
    Protected Const MARGEN_HORIZONTAL_FORMULARIO As Integer = 30
    Protected Const MARGEN_VERTICAL_FORMULARIO As Integer = 30
    Protected Const MARGEN_PAGINADOR As Integer = 30


    ''' <summary>
    ''' The cell holds a non-breaking space so it renders with content instead of as an empty cell.
    ''' </summary>
    Public Overrides Function TableCellCampoForm() As System.Web.UI.WebControls.TableCell
        Dim mtc As New TableCell
        mtc.Text = "&nbsp;"
        Return mtc
    End Function

    Public Overrides Function ToString() As String
        Return String.Empty
    End Function
    Public ReadOnly Property IdSiguiente() As String
        Get
            ' With no current record id there is no "next" record, so the result is empty before
            ' the list is searched.
            If cUtilCadena.IsNull(Datoform.DatoFormulario.IdRegistroDatos) Then Return String.Empty
            Dim i As Integer
            Dim idr As String

            ' The comparison is string equality against each list item. With the list
            ' {"7","9","12"}, the current id "9" gives "12", the last id "12" gives an empty
            ' string, and an id not in the list such as "5" falls through to IdPrimero, giving
            ' "7".
            For i = 0 To pListaIds.Count - 1
                idr = pListaIds.Item(i)

                If Datoform.DatoFormulario.IdRegistroDatos = idr Then
                    If i = pListaIds.Count - 1 Then
                        Return String.Empty
                    Else
                        Return pListaIds.Item(i + 1)
                    End If
                End If
            Next
            Return IdPrimero
        End Get
    End Property
    Public ReadOnly Property IdPrimero() As String
        Get
            If pListaIds.Count > 0 Then
                Return pListaIds.Item(0)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property IdAnterior() As String
        Get

            If cUtilCadena.IsNull(Datoform.DatoFormulario.IdRegistroDatos) Then Return String.Empty
            Dim i As Integer
            Dim idr As String

            ' This mirrors IdSiguiente: with {"7","9","12"}, "9" gives "7", the first id "7" gives
            ' an empty string, and an id not found gives the first id.
            For i = 0 To pListaIds.Count - 1
                idr = pListaIds.Item(i)

                If Datoform.DatoFormulario.IdRegistroDatos = idr Then
                    If i = 0 Then
                        Return String.Empty
                    Else
                        Return pListaIds.Item(i - 1)
                    End If
                End If
            Next
            Return IdPrimero

        End Get
    End Property

    Public Overridable ReadOnly Property RowLastColumn() As Boolean
        Get
            Dim ReturnValue As Boolean = True
            ' Vertical, accordion, task-file and icon tab styles never use a last-column row.
            ' Every other style takes the advanced property "row_last_column", which defaults to
            ' False.
            Select Case Me.CampoForm.FomularioParaColumnas.Estilo
                Case cCatalogFormulario.eEstiloTabs.VerticalParaColumnas,
                     cCatalogFormulario.eEstiloTabs.acordeon,
                     cCatalogFormulario.eEstiloTabs.FicheroTareas,
                     cCatalogFormulario.eEstiloTabs.SoloIconosConLabels,
                     cCatalogFormulario.eEstiloTabs.soloiconos
                    Return False
                Case Else
                    ReturnValue = Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("row_last_column", False)
            End Select
            Return ReturnValue
        End Get
    End Property

    Public Overrides ReadOnly Property LabelTop() As Integer
        Get
            If pCampoFormulario Is Nothing Then Return 0
            ' The label's Y position is converted through ConvertDim.Alto2Px and then moved up by
            ' 4; with no field definition the result is 0.
            Return ConvertDim.Alto2Px(pCampoFormulario.YLabel, MiCom) - 4
        End Get
    End Property

    Public Overridable ReadOnly Property onclick_jsCode_DisparaCalculoAsincrono(ByVal idsel As String) As String
        Get
            ' The GetForm function name of the containing form control is concatenated without
            ' quotes, so it is passed as a JavaScript identifier. The field name, row id and
            ' unique control name are passed as quoted strings.
            Return " CampoFormOnClickAsincrono('" & Me.CampoForm.Nombre & "','" & idsel & "',GetForm" & Me.MiControlFormularioContenedor.NombreControl() & ", '" & Me.NombreControlUnico & "'); "
        End Get
    End Property

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Try
            ' The nested form's web values are pushed into its data only in accordion mode while a
            ' row is being edited, and only when the field is visible and not read-only. In every
            ' other case the method reports success without touching the nested form.
            If Me.Visualizar_Formulario_En_Modo_Acordeon_ And Me.EdicionrowInfo.EditandoUnRegistro Then
                If Me.CampoForm.Visible_ And Not Me.Campoform.Sololectura_ Then
                    ' If Web2Form fails, the method returns False and leaves in Mensaje whatever
                    ' Web2Form wrote there.
                    If Not pControlFormulario Is Nothing AndAlso Not pControlFormulario.Web2Form(Mensaje) Then
                        Return False
                    End If
                End If
            End If
            ModificarDatoProceso = True
        Catch ex As Exception
            ' Any exception is annotated with the control name and turned into a False result
            ' instead of propagating.
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.ModificarDatoProceso[" & NombreControl & "]")
            ModificarDatoProceso = False
        End Try
    End Function


    ''' <summary>
    ''' The placeholder is replaced by NombreControlUnico to give a per-instance JavaScript function
    ''' name; a unique name "X1" yields "GetCFormX1".
    ''' </summary>
    Protected Const GETCFORM_NAME As String = "GetCForm[SUSTITUIR_X_NOMBRECONTROL]"

    ''' <summary>
    ''' la funcion simplemente CONSTRUYE el script que llamará asincronicamente a la probable funcion del formulario
    ''' </summary>
    Public Overrides Function ControlCalculo_JsParaAjax() As String
        If Me.Visualizar_Formulario_En_Modo_Acordeon_ Then
            Dim mFname As String = GETCFORM_NAME.Replace("[SUSTITUIR_X_NOMBRECONTROL]", Me.NombreControlUnico)
            ' The call is guarded by a typeof check, so the emitted code does nothing when
            ' ControlCalculo_JsParaAjax_Campoform has not defined the function on the page.
            Return " if( typeof " & mFname & " === 'function') {" & mFname & "(Bloque.Formulario.subform); } "
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines the function that ControlCalculo_JsParaAjax calls. It forwards its argument array,
    ''' together with the nested form's GetForm function, to auxFGetsubForm.
    ''' </summary>
    Public Overridable Function ControlCalculo_JsParaAjax_Campoform() As String
        If Not Me.Visualizar_Formulario_En_Modo_Acordeon_ Then Return String.Empty
        If Me.pControlFormulario Is Nothing Then Return String.Empty
        If Me.pControlFormulario.Formulario Is Nothing Then Return String.Empty
        ' This relies on the ordering of eEstadoDeCarga: any load state before DatosIniciale
        ' produces no script.
        If Not Me.pControlFormulario.Formulario.EstadoDecarga >= eEstadoDeCarga.DatosIniciale Then Return String.Empty
        Dim mFname As String = GETCFORM_NAME.Replace("[SUSTITUIR_X_NOMBRECONTROL]", Me.NombreControlUnico)
        ' The GetForm name uses the nested form control's NombreControl, not this control's unique
        ' name.
        Dim mCSubF As String = "GetForm[SUSTITUIR_X_NOMBRECONTROL]".Replace("[SUSTITUIR_X_NOMBRECONTROL]", Me.pControlFormulario.NombreControl)

        Return " function " & mFname & "(arrC){ auxFGetsubForm(" & mCSubF & ",arrC); }"

    End Function

    Public Overrides Function EjecutaCalculo_(ByRef ControlAntiBucles As Collection, ByRef ControlDeElementosActualizados As Collection, ByRef ControlesARefrescarAlfinalizarLASecuenciaRecursiva As Collection) As Boolean
        ' The base calculation runs first; the table is then rebuilt, and True is returned
        ' whatever the base call produced.
        MyBase.EjecutaCalculo_(ControlAntiBucles, ControlDeElementosActualizados, ControlesARefrescarAlfinalizarLASecuenciaRecursiva)
        RefrescarTabla(True)
        Return True
    End Function

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Dim mForm As String
        Dim mCount As String
        Dim mScript As HtmlGenericControl
        Dim mTexto As String
        Try
            ' The host is stored before CreateControls runs, because CreateControls passes
            ' MiControl to CrearTabla.
            MiControl = Ctrl
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            DimensionarControl()
            If IncluirLabel Then
                Ctrl.Controls.Add(L)
            End If
            Ctrl.Controls.Add(Contenedor)
            If Posicionar Then
                ' The container is placed at the control's offsets plus the base offsets:
                ' ControlLeft 120 with LeftBase 10 gives left "130px". Without positioning, a line
                ' break follows the container instead.
                Contenedor.Style("position") = "absolute"
                Contenedor.Style("left") = CStr(ControlLeft + LeftBase) & "px"
                Contenedor.Style("top") = CStr(ControlTop + TopBase) & "px"
            Else
                Ctrl.Controls.Add(cUtilMisc.fAux_SaltoLinea())
            End If
            ' Surrounding spaces keep the modifier class separate from any classes already in the
            ' attribute.
            Contenedor.Attributes("class") &= " " & CampoFormulario.cssClass_Modif & " "
            ' When the owning tab's "cont_campoform" property names this field's column in lower
            ' case, a script writes the row count into the elements whose data-form attribute
            ' matches. The script also sets their title from "count_reg_txt", falling back to the
            ' field title.
            If Not CampoForm.MiTab Is Nothing AndAlso CampoForm.MiTab.PropiedadesAvanzadas.ItemValueSTR("cont_campoform", String.Empty) = CampoForm.ColumnName.ToLower() Then
                mForm = CampoForm.ColumnName.ToLower()
                mScript = pPag.FindControl("SCRCONTTAB_" & CampoForm.Nombre)
                mCount = pSel.Count.ToString()
                ' Any earlier script with the same id is removed first, so repeated calls leave
                ' only one count script on the page.
                If Not mScript Is Nothing Then
                    pPag.Controls.Remove(mScript)
                End If
                mTexto = CampoForm.PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", CampoForm.Titulo)
                pPag.Controls.Add(cUtilMisc.fAux_Script("$(""[data-form='" & mForm & "']"").attr('title','" & mTexto & "');$(""[data-form='" & mForm & "']"").text(" & mCount & ");$('.PWContTab').show();", "SCRCONTTAB_" & CampoForm.Nombre))
            End If
        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises are dropped without
            ' annotation; all others get the control name added.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.AddControls[" & NombreControl & "]")
            End If
        End Try
    End Sub

    Public Overrides Sub RefreshControls(ByVal RecargarDatos As Boolean)
        Try
            ' Only when a selection object already exists is it updated in place with the
            ' selection reloaded from the field definition for the current record id.
            If Not Datoform.Seleccionados Is Nothing Then
                Dim mSel As cSeleccionCampoFormulario = CampoForm.ObtenerSeleccionados(Datoform.IdRegistroDatos)
                Datoform.Seleccionados.ActualizaSeleccion(mSel)
            End If
            RefrescarTabla(True)
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampo.RefreshControls[" & NombreControl & "]")
            End If
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Dim mDatos As Collection
        Try
            GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            pRec_ControlCreado = True
            ' Each read overwrites the previous one, and a failure in any of them is ignored so
            ' that control creation continues.
            Try
                mDatos = Datoform.DatoFormulario.DatosFormulario
                mDatos = CampoForm.FomularioParaColumnas.DatosFormulario
                mDatos = CampoForm.FormularioParaDatos.DatosFormulario
            Catch exDatos As Exception
            End Try
            ' Clearing first lets a repeated call rebuild the control instead of stacking
            ' duplicate children.
            Contenedor.Controls.Clear()
            ' Ids are suffixed with NombreControlUnico so that several instances on one page get
            ' distinct ids.
            Contenedor.ID = "CAMPOFORM_CONTAINER" & NombreControlUnico
            MultiViewTabOForm = New MultiView
            MultiViewTabOForm.ID = "CAMPOFORM_CONTAINER_MULTIVIEW" & NombreControlUnico
            HdModo.ID = "CAMPOFORM_HIDDENMODO" & NombreControlUnico
            HdIdSel.ID = "CAMPOFORM_HIDDENIDSEL" & NombreControlUnico
            HdNumOrder.ID = "CAMPOFORM_HIDDENNUMORDER" & NombreControlUnico
            HdStyleSel.ID = "CAMPOFORM_HIDDENSTYLESEL" & NombreControlUnico
            HdTabVisible.ID = "CAMPOFORM_HIDDENTABVISIBLE" & NombreControlUnico
            HdRowbuttonSelected.ID = CAMPOFORM_HIDDENIDSEL_IDSEL4BUTTON & NombreControlUnico
            HdDefinnedHeight.ID = "CAMPOFORM_HIDDENDEFINEDH" & NombreControlUnico
            ' The stored height is two more than ControlHeight: a height of 300 is written as
            ' "302".
            HdDefinnedHeight.Value = (ControlHeight + 2).ToString()
            Contenedor.Controls.Add(HdModo)
            Contenedor.Controls.Add(HdIdSel)
            Contenedor.Controls.Add(HdNumOrder)
            Contenedor.Controls.Add(HdStyleSel)
            Contenedor.Controls.Add(HdTabVisible)
            Contenedor.Controls.Add(HdRowbuttonSelected)
            Contenedor.Controls.Add(HdDefinnedHeight)
            HabilitarDragDropFicheros()
            pCrearControlesParaMantenerLaPosicionddelScroll()
            VistaTab = New View
            VistaTab.ID = "CAMPOFORM_VISTATABLA" & NombreControlUnico
            ' The table-created flag is reset just before CrearTabla builds the table again.
            pRec_TablaCreada = False
            VistaTab.Controls.Add(CrearTabla(pSoloLectura, MiControl, True))
            ' Runs after the table markup so that SelectRowSiSeleccionado finds the rows of this
            ' instance.
            VistaTab.Controls.Add(cUtilMisc.fAux_Script(vbCrLf & "SelectRowSiSeleccionado('" & NombreControlUnico & "');" & vbCrLf))
            MultiViewTabOForm.Views.Add(VistaTab)
            VistaForm = New View
            VistaForm.ID = "CAMPOFORM_VISTAFORM" & NombreControlUnico
            ' Accordion and asynchronous-HTML modes get only the table view; the form view exists
            ' only in the two modal modes.
            If Visualizar_Formulario_En_Modo_Modal Or Visualizar_Formulario_En_Modo_ModalEnIframe Then
                VistaForm.Controls.Add(CrearForm(pSoloLectura, False))
                MultiViewTabOForm.Views.Add(VistaForm)
            End If
            ' View 0 is always the table, so the control starts by showing it.
            MultiViewTabOForm.ActiveViewIndex = 0
            If ComprobarCambiosAntesDeSalir Then
                AniadirControlDeCambios()
            End If
            Contenedor.Controls.Add(MultiViewTabOForm)
            ' Visibility is applied last, once the container holds all of its children.
            CambiarModoVisible(EsVisible)
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CreateControls[" & NombreControl & "]")
        End Try
    End Sub

    Protected Const CAMPOFORM_CHKSELEC As String = "CAMPOFORM_CHKSELEC"
    Protected Const CAMPOFORM_CHKBORRAR As String = "CAMPOFORM_CHKBORRAR"
    Protected Const CAMPOFORM_BTCHKBORRAR As String = "CAMPOFORM_BTCHKBORRAR"
    Protected Const CAMPOFORM_TRCAB As String = "CAMPOFORM_TRCAB"
    Protected Const CAMPOFORM_TDCAB As String = "CAMPOFORM_TDCAB"
    Protected Const CAMPOFORM_HIDDENIDSEL_IDSEL4BUTTON As String = "CAMPOFORM_HIDDENIDSEL_IDSEL4BUTTON"
    Protected Const CAMPOFORM_HIDDENSCRLLH As String = "CAMPOFORM_HIDDENSCRLLH"
    Protected Const CAMPOFORM_HIDDENSCRLLV As String = "CAMPOFORM_HIDDENSCRLLV"
    Protected Const CAMPOFORM_BUTTONROWEDIT As String = "CAMPOFORM_BUTTONROWINFO"
    Protected Const CAMPOFORM_BUTTONLABELROWEDIT As String = "HiddenButton_Elementodiseno"
    Protected Const CAMPOFORM_TR_ As String = "CAMPOFORM_TR_"

    Protected Const CAMPOFORM_TRACORDEON_ As String = "CAMPOFORM_TRACORDEON_"
    Protected Const CAMPOFORM_TDACORDEON_ As String = "CAMPOFORM_TDACORDEON_"
    Protected Const CAMPOFORM_LBANIADIR As String = "CAMPOFORM_LBANIADIR"
    Protected Const CAMPOFORM_LBGUARDARNUEVO As String = "CAMPOFORM_LBGUARDARNUEVO"
    Protected Const CAMPOFORM_LBGUARDARYANIADIRNUEVO As String = "CAMPOFORM_LBGUARDARYANIADIRNUEVO"

    Protected Const CAMPOFORM_FRMODALFORM As String = "CAMPOFORM_FRMODALFORM"

    Protected pOrdenarColumnas As Boolean?
    Protected pExisteUnCampoIgualQueElCampoId As Boolean?

    Protected pColumnaRenombradaAntes As String = Nothing
    Protected pColumnaRenombradaDespues As String = Nothing
    Protected pRec_PermitirBorrar As Boolean
    Protected pRec_PermitirAniadir As Boolean
    Protected pRec_EstabaPermitidoAniadir As Boolean
    Protected pRec_PermitirEditar As Boolean
    ''' <summary>
    ''' Assigning Nothing to an enum gives its zero value, just as Nothing gives False for the
    ''' Boolean flags below.
    ''' </summary>
    Protected pRec_ModoSelecion As eCampoFormularioModoSeleccion = Nothing
    Protected pRec_PermitirSeleccionar As Boolean
    Protected pRec_VerSeleccion As Boolean
    Protected pRec_TablaCreada As Boolean = Nothing
    Protected pRec_ControlCreado As Boolean = Nothing


    Protected pRec_Columnas As ArrayList
    Protected pRec_ColeccionDeCamposUtilizadosParaTabla As Collection

    Protected Const fixedHeaderTable As String = "fixedHeaderTable"
    Protected Const SRCMAINTAINSCROLLPOSITION_ID As String = "ScrMaintainScrollPosition"

    ''' <summary>
    ''' The row and cell placeholders are inserted verbatim into getElementById, so the replacement
    ''' text must itself be a valid JavaScript expression, for example a quoted id.
    ''' </summary>
    Protected Const fCampoform_Ocultar_contenidoAsincronoXRow As String = " document.getElementById([SUSTITUIRIDROW]).style.display='none'; " & vbCrLf &
                                                                          " document.getElementById([SUSTITUIRIDCELL]).innerHTML=''; " & vbCrLf

    Protected pListaRowsConContenidoAsincrono As New System.Text.StringBuilder

    ''' <summary>
    ''' Display is read before the substituted hide code runs, and only a row that was hidden
    ''' beforehand is loaded through Ajax_ContenidoHTMLAsincrono and shown. If that hide code hides
    ''' this row too, clicking an open row closes it, while clicking a closed one reloads and opens
    ''' it. The tab-adjust function is called on every click.
    ''' </summary>
    Protected Const fCampoform_Cargar_contenidoAsincrono As String = "function fCampoform_Cargar_contenidoAsincrono[SUSTITUIRNOMBRECONTROL](RoW1,IdRow2,IdCell2,Idr,nbProc) { " & vbCrLf &
                                                        " var Row2 = document.getElementById(IdRow2); " & vbCrLf &
                                                        " var Cell2 = document.getElementById(IdCell2); " & vbCrLf &
                                                        " var Display = Row2.style.display; " & vbCrLf &
                                                        " [SUSTITUIRCODIGOOCULTAR] " & vbCrLf &
                                                        " if (Display=='none') { " & vbCrLf &
                                                        "    var result=Ajax_ContenidoHTMLAsincrono(Idr,nbProc); " & vbCrLf &
                                                        "    Row2.style.display='';  " & vbCrLf &
                                                        "    Cell2.innerHTML=result.value;" & vbCrLf &
                                                        "  }" & vbCrLf &
                                                        "  fAjustarTabExpandible_TB[SUSTITUIRTAB]_[SUSTITUIRIDENTIFFORMULARIO](); " & vbCrLf &
                                                        " } "

End Class
