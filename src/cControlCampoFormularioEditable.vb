' Renders a grid of child records as an ASP.NET table in which each record can get its own per-row
' form control, kept in ControlesFormularioPorRow and keyed by record id, with the empty key
' standing for a new row not yet saved. CreateControls sets up the hidden fields and a MultiView
' whose table view comes from CrearTabla. CrearTabla walks the record set pSel and emits grouping
' rows, data rows through pCrearRowDeDeDatos and, when needed, a blank new-record row through
' pCrearRowDeDeAniadorNuevosDatos. pAuxRellenarCelda renders live editors only for cells whose id
' matches pFormularioRowActual. The save paths (ModificarDatoProceso, IrAUnaPagina_ED,
' pGuardarNuevoRegistro_) first copy posted values into the row forms with Web2Form, then validate
' and store them.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports Selsanor.Utilidades
Imports _Apunte.cApunteGen
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Windows.Forms
Imports _Apunte
''' <summary>
''' Marked serializable, so each instance field, including the per-row form collection and the
''' late-bound table object, must itself be serializable for the runtime to serialize an instance.
''' </summary>
<Serializable()> _
Public Class cControlCampoFormularioEditable
    Inherits cControlCampoformulario

    ''' <summary>
    ''' Keyed VB Collection of row forms. Adding a key that is already present throws, which is why
    ''' every Add in this class is guarded by Contains. The empty-string key marks a new record that
    ''' is not yet stored, and EstoyEditandoUnNuevoRegistro checks for it. CrearTabla replaces the
    ''' whole collection on every build.
    ''' </summary>
    Public ControlesFormularioPorRow As New Collection 'Collecion de cControlFormularioCampoformularioEditable
    ''' <summary>
    ''' Row form being built at the moment. pAuxRellenarCelda compares its IdRegistroDatos with each
    ''' cell's id to choose between an editor and plain text. It is reset to Nothing after a save, a
    ''' delete or a page change so the next build creates it again.
    ''' </summary>
    Protected pFormularioRowActual As cControlFormularioCampoformularioEditable = Nothing
    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub
#Region "Internal"
    ''' <summary>
    ''' Object-typed wrapper over _tablaDatos, so every member access through it is resolved by late
    ''' binding at run time.
    ''' </summary>
    Private Property TablaDatos_() As Object
        Get
            TablaDatos_ = _tablaDatos
        End Get
        Set(ByVal value As Object)
            _tablaDatos = value
        End Set
    End Property
    ''' <summary>
    ''' Declared as Object, so CambiarModoConError_ reads and writes Attributes through late
    ''' binding. Whatever is stored here must expose an Attributes indexer, or that access throws at
    ''' run time.
    ''' </summary>
    Private _tablaDatos As Object  'htmlTr
#End Region
#Region "Modo de control Errores"
    ''' <summary>
    ''' Lets the base class apply its error state, then mirrors the error CSS class onto _tablaDatos
    ''' and asks every row form to mark its own fields, so both the grid wrapper and the per-row
    ''' editors show the error.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If Not _tablaDatos Is Nothing Then
            Dim S As String = _tablaDatos.Attributes("class")
            If S Is Nothing Then S = ""
            ' Strips every occurrence of the class name returned by the default indexer for this
            ' level and collapses the double space left behind. For example, "a err b" with class
            ' "err" becomes "a  b" and then "a b". Appending the name again only when ConError is
            ' set means it appears at most once.
            S = S.Replace(Me(NivelError), "").Replace("  ", " ")
            If ConError Then
                S &= " " & Me(NivelError)
            End If
            _tablaDatos.Attributes("class") = S
        End If
        'Indicamos el error a cada control campoForm
        For Each C As cControlFormularioCampoformularioEditable In ControlesFormularioPorRow
            ' Entries are checked for Nothing before the call, so a null slot in the collection
            ' does not stop the remaining rows from being marked.
            If Not C Is Nothing Then
                C.MarcarCamposconError()
            End If
        Next
    End Sub
#End Region
#Region "Funciones adicionales"
    ''' <summary>
    ''' Rebuilds the whole control tree. It stores the options, empties the container, gives every
    ''' hidden field an id suffixed with NombreControlUnico so several grids can share a page, and
    ''' builds the table view. It then adds the MultiView and applies visibility last. Any exception
    ''' is annotated through AddInfo2Exception and not rethrown, so the container can be left partly
    ''' built.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            Call GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            ' Clearing first keeps repeated calls from adding a second copy of the hidden fields
            ' and the MultiView.
            Contenedor.Controls.Clear()
            Contenedor.ID = "CAMPOFORM_CONTAINER" & NombreControlUnico
            MultiViewTabOForm = New MultiView
            MultiViewTabOForm.ID = "CAMPOFORM_CONTAINER_MULTIVIEW" & NombreControlUnico 'Agregamos el multiview
            Me.HdModo.ID = "CAMPOFORM_HIDDENMODO" & NombreControlUnico
            Me.HdIdSel.ID = "CAMPOFORM_HIDDENIDSEL" & NombreControlUnico
            Me.HdNumOrder.ID = "CAMPOFORM_HIDDENNUMORDER" & NombreControlUnico
            Me.HdStyleSel.ID = "CAMPOFORM_HIDDENSTYLESEL" & NombreControlUnico
            Me.HdTabVisible.ID = "CAMPOFORM_HIDDENTABVISIBLE" & NombreControlUnico
            Me.HdRowbuttonSelected.ID = CAMPOFORM_HIDDENIDSEL_IDSEL4BUTTON & NombreControlUnico
            Me.HdDefinnedHeight.ID = "CAMPOFORM_HIDDENDEFINEDH" & NombreControlUnico
            ' Client-side height hint, two pixels larger than the control. For example, a
            ' ControlHeight of 300 stores 302.
            Me.HdDefinnedHeight.Value = Me.ControlHeight + 2
            Contenedor.Controls.Add(Me.HdModo)
            Contenedor.Controls.Add(Me.HdIdSel)
            Contenedor.Controls.Add(Me.HdNumOrder)
            Contenedor.Controls.Add(Me.HdStyleSel)
            Contenedor.Controls.Add(Me.HdTabVisible)
            Contenedor.Controls.Add(Me.HdRowbuttonSelected)
            Contenedor.Controls.Add(Me.HdDefinnedHeight)
            AddBtnEjecutarResultadoCalculo()

            Me.HabilitarDragDropFicheros()
            Call pCrearControlesParaMantenerLaPosicionddelScroll()

            Me.VistaTab = New System.Web.UI.WebControls.View
            VistaTab.ID = "CAMPOFORM_VISTATABLA" & NombreControlUnico
            ' The table is built from the stored pSoloLectura field rather than the SoloLectura
            ' argument of this call.
            Me.VistaTab.Controls.Add(Me.CrearTabla(pSoloLectura, Me.MiControl, True))
            ' Emitted right after the table so that the client script can re-highlight the
            ' selected row once the table markup exists.
            Me.VistaTab.Controls.Add(cUtilMisc.fAux_Script( _
                        vbCrLf & "SelectRowSiSeleccionado('" & NombreControlUnico & "');" & vbCrLf _
                        ))
            MultiViewTabOForm.Views.Add(VistaTab)

            Me.VistaForm = New System.Web.UI.WebControls.View
            VistaForm.ID = "CAMPOFORM_VISTAFORM" & NombreControlUnico

            ' Index 0 is the table view, the only view added to the MultiView here, so the grid is
            ' what gets displayed.
            MultiViewTabOForm.ActiveViewIndex = 0

            If Me.ComprobarCambiosAntesDeSalir Then
                Call AniadirControlDeCambios()
            End If

            Contenedor.Controls.Add(MultiViewTabOForm)
            Call Me.CambiarModoVisible(EsVisible)

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioEditable.CreateControls[" & Me.NombreControl & "]")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the whole grid: it works out the permissions, adds the header row, then reads pSel
    ''' record by record. Records whose id is missing from the form catalog, or already shown, are
    ''' skipped. Grouping rows are inserted when a grouping value changes, and each record gets a
    ''' data row with its own row form. The method finishes with the new-record row, the add link,
    ''' the pager, the label and the client scripts. It returns the outer div, or Nothing after
    ''' logging an exception.
    ''' </summary>
    Protected Overrides Function CrearTabla(ByVal SoloLectura As Boolean, ByVal Ctrl As System.Web.UI.Control, Optional ByVal obtenerSeleccionados As Boolean = True) As System.Web.UI.Control
        Dim Id As String
        Dim Nombre As String
        Dim NivelDeAgrupacion As Integer
        Dim NivelDesde As Integer
        Dim IdColumn As String
        Dim scol As String
        Dim ScolAux As String
        Dim MiTrAgrupado As TableRow
        Dim MiCeldaAgrupada As TableCell
        Dim ValoresPapaAgruparAux As New ArrayList
        Dim MiTrExcedido As TableRow
        Dim cont As Integer
        Dim pCatalogProcesoCampo As cCatalogFormulario_ParaTabla
        Dim MiTrCollapse As TableRow
        Dim StrOcultarRowExpandible As String
        Dim TDAcordeon As TableCell
        Dim Str As String
        Dim MiFila As TableHeaderRow

        ' Row forms from any previous build are discarded here; the loop below recreates one per
        ' displayed record.
        Me.ControlesFormularioPorRow = New Collection
        Me.pRec_TablaCreada = True
        Me.pRec_PermitirBorrar = Not SoloLectura And Me.PermitidoBorrar
        Me.pRec_PermitirAniadir = Not SoloLectura And Me.PermitidoAniadir
        Me.pRec_EstabaPermitidoAniadir = Me.pRec_PermitirAniadir
        Me.pRec_PermitirEditar = Not SoloLectura And Me.PermitidoEditar
        ' The condition reduces to Not SoloLectura. When SoloLectura is True, PermitirEditar is
        ' False and both sides are False, so the mode becomes Ninguno. When SoloLectura is False,
        ' one side is always True, so the configured ModoSeleccion is kept.
        Me.pRec_ModoSelecion = IIf(Me.pRec_PermitirEditar Or Not Me.pRec_PermitirEditar And Not SoloLectura, Me.ModoSeleccion, eCampoFormularioModoSeleccion.Ninguno)
        Me.pRec_PermitirSeleccionar = Not (Me.pRec_ModoSelecion = eCampoFormularioModoSeleccion.Ninguno)
        ' Depends only on the configured mode, so a read-only grid still shows the selection
        ' column while PermitirSeleccionar stays False.
        Me.pRec_VerSeleccion = Not (Me.ModoSeleccion = eCampoFormularioModoSeleccion.Ninguno)
        ' The advanced property fix_header wins when present. Otherwise fixed headers default to
        ' the negation of MiCom.EsExplorer9_O__Menor().
        Dim FixHeader As Boolean = Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("fix_header", Not Me.MiCom.EsExplorer9_O__Menor())
        Dim TieneFormularioAsociado As Boolean
        Me.pListaRowsConContenidoAsincrono = New StringBuilder
        TieneFormularioAsociado = False
        Try
            DivTablaDatos = New HtmlGenericControl("div")
            DivTablaDatos.Attributes("FormularioDeColumnas") = CampoForm.MiDatoProcesoFormulario.Nombre
            DivTablaDatos.ID = "CAMPOFORM_DIVTABLADATOS" & Me.NombreControlUnico
            DivContenedorTabla = New HtmlGenericControl("div")
            DivContenedorTabla.ID = "CAMPOFORM_DIVCONTENEDORTABLA" & Me.NombreControlUnico
            DivContenedorTabla.Attributes("class") = " PWCaja PWCajaTabla " 'variable valida para caclular el ancho y alto
            Me.pRec_ColeccionDeCamposUtilizadosParaTabla = New Collection
            ' Removes a table left from an earlier build before a fresh one is created, so the
            ' container never holds two data tables.
            If DivContenedorTabla.Controls.Contains(MiTablaDatos) Then DivContenedorTabla.Controls.Remove(MiTablaDatos)
            MiTablaDatos = New Table
            MiTablaDatos.CssClass = " table table-condensed PWTable" & IIf(FixHeader, " PWHFix ", String.Empty) 'Cabeceras fijas.
            MiTablaDatos.ID = "CAMPOFORM_TABLADATOS" & Me.NombreControlUnico
            MiTablaDatos.CellPadding = 0
            MiTablaDatos.CellSpacing = 0
            ' Adding is blocked when the parent record has no id, unless the field definition says
            ' the parent id may be left out of the column query for that id.
            Dim ImpedirAniadirNuevo As Boolean = (Me.pBaseDeDatos.IsNull(Me.Datoform.IdRegistroDatos)) And Not Me.CampoForm.AuxOmitirPadreIdEnSQLColumnas(Me.Datoform.IdRegistroDatos)
            ' EstabaPermitidoAniadir was captured before this change, which is what later allows
            ' the "cannot add" warning to be shown only when adding was configured but blocked.
            If Me.pRec_PermitirAniadir And ImpedirAniadirNuevo Then Me.pRec_PermitirAniadir = False

            If Me.pRec_PermitirAniadir And Me.pBaseDeDatos.IsNull(Me.Datoform.IdRegistroDatos) Then Me.pRec_PermitirAniadir = False

            Nombre = Me.CampoForm.Nombre
            ' Form catalogs keyed by record id. Any record whose id is not a key here is skipped
            ' in the loop, because its form belongs to a different table.
            Dim pActualizarTablaDeFormularios As Collection = Me.CampoForm.pActualizarTablaDeFormularios(pSel)

            Me.pRec_Columnas = Me.pPrepararColumnas()

            'Se recupeta los seleccionado (relacionada con el formulario)
            If Me.pRec_VerSeleccion Then
                If Me.pAux_ActualizarSeleccionados Then
                    Me.Datoform.Seleccionados = Me.CampoForm.ObtenerSeleccionados(Me.Datoform.IdRegistroDatos)
                End If
            Else
                Me.Datoform.Seleccionados = Nothing
            End If
            Me.pContRowsMostrados = 0
            Dim TrOpar As Boolean = False

            If Not Me.pRec_Columnas Is Nothing Then
                'Creamos la linead e datos
                'pSel es el select genérico creado en de la coleccion de Datos
                'Me.CampoForm.NivelDeAgrupación: El nivel de agrupación en el caso de tablas sobre una tabla.
                'Si es Cero, no hay agrupamiento. Si es mayore que cero, El primer conunto de columnas se agrupa.
                NivelDeAgrupacion = Me.CampoForm.NivelDeAgrupacion 'Obtenemos el nivel de agrupación
                ' Grouping can use at most Count-1 columns. For example, with 3 columns and a
                ' configured level of 5, 3 <= 6 holds and the level becomes 2. With 3 columns and
                ' level 1, 3 <= 2 is false and 1 is kept. With no columns, -1 is clamped to 0.
                If Me.pRec_Columnas.Count <= NivelDeAgrupacion + 1 Then
                    NivelDeAgrupacion = Me.pRec_Columnas.Count - 1
                    If NivelDeAgrupacion < 0 Then NivelDeAgrupacion = 0
                End If
                ' Moves to the first record before the header builder and the loop read from pSel.
                pSel.MoveFirst()
                Dim posRow As Integer = 0
                Dim HaSidoelUltimoId As Boolean = False

                'pCrearCabecerasParacolumnas: crea a partir del nivel de agrupación las cebeceras con los billoes y las columnas reales
                Dim otroAux As Integer = 0
                ' posRow receives the number of data columns counted, and HaSidoelUltimoId
                ' receives the flag that says whether every header cell is empty.
                MiFila = pCrearCabecerasParacolumnas(Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, posRow, HaSidoelUltimoId, otroAux)
                ' Lo mismo pasa si la propiedad mostrar cabecera es igual a false
                MiFila.TableSection = TableRowSection.TableHeader
                MiTablaDatos.Rows.Add(MiFila)
                ' An all-empty header or MostrarCabecera = False hides the header. Fixed headers
                ' are switched off as well, because there is nothing to pin.
                If HaSidoelUltimoId Or Me.CampoForm.MostrarCabecera = False Then
                    MiTablaDatos.CssClass = MiTablaDatos.CssClass.Replace(" PWHFix ".Trim, String.Empty)
                    MiTablaDatos.CssClass = MiTablaDatos.CssClass & " PWTableHeaderOculta "
                    FixHeader = False
                End If
                If FixHeader = True Then
                    Call pCrearCabeceraFlotante(MiTablaDatos, MiFila, pRec_PermitirEditar)
                End If

                IdColumn = Me.CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
                ' Falls back to a column named "Id" when the field definition names none.
                If IdColumn Is Nothing Or IdColumn = "" Then IdColumn = "Id"  'Columna de id por defecto

                ' Filled by pCrearRowDeDatosVacio with every id that already has a row, so that a
                ' repeated id in the record set gets no second row.
                Me.pListaIds = New ArrayList()
                ValoresPapaAgruparAux = New ArrayList
                NivelDesde = 1
                scol = Nothing
                Dim mostrarnuevacolumna As Boolean = True

                ' Paging only runs with a positive page size. A negative page number becomes 1,
                ' and a page past PageCount also becomes 1. For example, page 5 with 3 pages
                ' resets to 1. Page 0 leaves AbsolutePage untouched.
                If Me.CampoForm.TamanioDePagina > 0 Then
                    Me.CampoForm.NPagina = IIf(Me.CampoForm.NPagina < 0, 1, Me.CampoForm.NPagina)
                    If Me.CampoForm.NPagina > Me.pSel.PageCount Then
                        'Si ha borrado registros, el número máximo de páginas disminuye
                        Me.CampoForm.NPagina = 1
                    End If
                    If Me.CampoForm.NPagina > 0 Then
                        Me.pSel.AbsolutePage = Me.CampoForm.NPagina
                    End If
                End If

                Dim AnI1 As Integer
                Dim AnI3 As Integer

                MiTrExcedido = Nothing
                While Me.pAuxCondicionBucle()

                    Id = Me.pSel.Campo(IdColumn).ToString

                    ' MoveNext must come before Continue While; otherwise the loop would test the
                    ' same record again forever.
                    If Not pActualizarTablaDeFormularios.Contains(Id) Then
                        'Si no contiene el campo es que la tabla del formulario es diferente
                        Me.pSel.MoveNext()
                        Continue While
                    End If


                    pCatalogProcesoCampo = DirectCast(pActualizarTablaDeFormularios(Id), cCatalogFormulario_ParaTabla)


                    ' A fresh row form is created for every record read, before the collection is
                    ' checked for the same id.
                    Me.pFormularioRowActual = New cControlFormularioCampoformularioEditable(Me.pPag, pCatalogProcesoCampo, Me, Me.Ref2HiddenControlTouch)

                    'Creamos o nos reasignamos un control formulario del Id
                    'Lo añadimos a lista si no existe
                    pFormularioRowActual.Ref2HiddenControlTouch = Me.Ref2HiddenControlTouch
                    ' When the id is already present, the existing entry is kept, and the new
                    ' instance is held only in pFormularioRowActual.
                    If Not Me.ControlesFormularioPorRow.Contains(Id) Then Me.ControlesFormularioPorRow.Add(pFormularioRowActual, Id)

                    'Agrupacion-------------------------------------
                    If NivelDeAgrupacion > 0 And scol Is Nothing Then
                        NivelDesde = NivelDeAgrupacion
                        scol = Nothing
                        For AnI1 = 1 To NivelDeAgrupacion
                            ValoresPapaAgruparAux.Add(Nothing)
                        Next
                    End If

                    ' Grouping values are read by position from columns 1 to NivelDeAgrupacion,
                    ' column 0 being skipped as in the header. The first level whose value
                    ' changed, or is still unset, becomes NivelDesde, and that level and all
                    ' deeper levels are refreshed. For example, with 2 levels and previous values
                    ' A,X, a record A,Y gives NivelDesde 2, while B,Y gives NivelDesde 1.
                    For AnI3 = 1 To NivelDeAgrupacion
                        If Me.pSel.Campo(AnI3).ToString <> ValoresPapaAgruparAux(AnI3 - 1) Or ValoresPapaAgruparAux(AnI3 - 1) Is Nothing Then
                            mostrarnuevacolumna = True
                            NivelDesde = AnI3
                            scol = Me.pSel.Campo(AnI3).ToString
                            ValoresPapaAgruparAux(NivelDesde - 1) = scol
                            For AnI1 = NivelDesde + 1 To NivelDeAgrupacion
                                ValoresPapaAgruparAux(AnI1 - 1) = Me.pSel.Campo(AnI1).ToString
                            Next
                            Exit For
                        End If
                    Next

                    ScolAux = String.Empty

                    ' One grouping row is emitted per level from NivelDesde down to the deepest.
                    ' Parity is reset so the first data row under a new group always starts with
                    ' the same stripe.
                    If mostrarnuevacolumna Then
                        mostrarnuevacolumna = False
                        TrOpar = False
                        'Creamos row para los datos de las agrupaciones
                        For AnI3 = NivelDesde To NivelDeAgrupacion
                            'Contruimos las columnas utilizadas para la agrupación
                            ScolAux &= "[" & ValoresPapaAgruparAux(AnI3 - 1) & "]"
                            cont = Me.pSel.DataTable.Columns.Count - AnI3
                            MiTrAgrupado = New TableRow
                            MiTablaDatos.Rows.Add(MiTrAgrupado)
                            MiTrAgrupado.CssClass = " PWTableRowAgrupado "

                            MiCeldaAgrupada = New TableCell
                            MiCeldaAgrupada.CssClass = " PWTableCellAgrupada " & " PWTableCellAgrupada" & AnI3.ToString

                            ' The grouping cell spans as many columns as the header row has cells,
                            ' so it covers the full width, including the add, expand and selection
                            ' columns.
                            MiCeldaAgrupada.ColumnSpan = MiFila.Cells.Count
                            Call pRellenarCeldaAgrupada(MiCeldaAgrupada, Id, Me.pSel.DataTable.Columns(AnI3))

                            MiTrAgrupado.Cells.Add(MiCeldaAgrupada)
                        Next
                    End If

                    'Agrupacion final-------------------------------------------
                    If Me.pListaIds.Contains(Id) Then
                        Me.pSel.MoveNext()
                        Continue While
                    End If

                    Dim TR As TableRow = Me.pCrearRowDeDeDatos(Id2strParaId(Id), TrOpar, Me.pRec_PermitirEditar, Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, NivelDeAgrupacion, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, Me.pFormularioRowActual)
                    ' The new record being edited is remembered so it can be appended again after
                    ' the loop, below the other data rows.
                    If Me.EdicionrowInfo.EditandoUnRegistroNuevo And Me.EdicionrowInfo.IdRowEditandose = Id Then
                        MiTrExcedido = TR
                    End If
                    MiTablaDatos.Rows.Add(TR)
                    Me.pContRowsMostrados = Me.pContRowsMostrados + 1
                    TrOpar = Not TrOpar

                    ' In asynchronous mode each data row is followed by a hidden accordion row
                    ' whose single cell spans the data row. Its ids are built from the same
                    ' prefixes that AniadirCeldaExpandir uses in the row click script.
                    If Me.Visualizar_HtmlAsincrono Then
                        'Creamos el row para mostrar el acordeón
                        MiTrCollapse = New TableRow
                        TDAcordeon = New TableCell
                        MiTrCollapse.Style("display") = "none"
                        MiTrCollapse.HorizontalAlign = HorizontalAlign.Center
                        MiTrCollapse.ID = CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & Me.Id2strParaId(Id)
                        TDAcordeon.ColumnSpan = TR.Cells.Count
                        TDAcordeon.HorizontalAlign = HorizontalAlign.Center
                        TDAcordeon.ID = CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & Me.Id2strParaId(Id)
                        MiTrCollapse.Cells.Add(TDAcordeon)
                        MiTablaDatos.Rows.Add(MiTrCollapse)
                        'Ocultamos el row

                        StrOcultarRowExpandible = Me.fCampoform_Ocultar_contenidoAsincronoXRow.Replace("[SUSTITUIRIDROW]", pBaseDeDatos.Str2JavascriptParametro(MiTrCollapse.ID))
                        StrOcultarRowExpandible = StrOcultarRowExpandible.Replace("[SUSTITUIRIDCELL]", pBaseDeDatos.Str2JavascriptParametro(TDAcordeon.ID))
                        pListaRowsConContenidoAsincrono.Append(StrOcultarRowExpandible)
                    End If

                    Me.pSel.MoveNext()

                End While

                ' Also requires the edited id to be in the catalog. It re-adds the remembered row
                ' and swaps the add button handler to save-and-add.
                If MiTrExcedido IsNot Nothing AndAlso pActualizarTablaDeFormularios.Contains(Me.EdicionrowInfo.IdRowEditandose) Then
                    MiTablaDatos.Rows.Add(MiTrExcedido)
                    TrOpar = Not TrOpar
                    EstoyEditandoUnNuevoRegistro_Cambiarcontroles_Ya_Creados()
                End If

                ' Handles a new record that has no row in the record set, such as an unsaved one.
                ' Its row form is created here and a blank input row is built by
                ' pCrearRowDeDeAniadorNuevosDatos.
                If Me.EdicionrowInfo.EditandoUnRegistroNuevo And MiTrExcedido Is Nothing AndAlso pActualizarTablaDeFormularios.Contains(Me.EdicionrowInfo.IdRowEditandose) Then
                    pCatalogProcesoCampo = pActualizarTablaDeFormularios(Me.EdicionrowInfo.IdRowEditandose)

                    Me.pFormularioRowActual = New cControlFormularioCampoformularioEditable(Me.pPag, pCatalogProcesoCampo, Me, Me.Ref2HiddenControlTouch)

                    If Not Me.ControlesFormularioPorRow.Contains(Me.EdicionrowInfo.IdRowEditandose) Then Me.ControlesFormularioPorRow.Add(pFormularioRowActual, Me.EdicionrowInfo.IdRowEditandose)

                    MiTrExcedido = pCrearRowDeDeAniadorNuevosDatos(TrOpar, Me.EdicionrowInfo.IdRowEditandose, Me.pRec_PermitirEditar, Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, NivelDeAgrupacion, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, Me.pFormularioRowActual)
                    MiTablaDatos.Rows.Add(MiTrExcedido)
                    Me.pContRowsMostrados = Me.pContRowsMostrados + 1
                    TrOpar = Not TrOpar
                    EstoyEditandoUnNuevoRegistro_Cambiarcontroles_Ya_Creados()
                End If
                ' Needs more than the header row. On a single page the tooltip shows the total,
                ' for example "57" plus the record word. Across several pages it shows the rows on
                ' this page over the total, for example "10 / 57".
                If MiTablaDatos.Rows.Count > 1 Then
                    Dim RowCabecera As TableRow = MiTablaDatos.Rows(0)
                    If pSel.PageCount <= 1 Then
                        cUtilMisc.faux_set_tooltip(Me.pPag, RowCabecera, pSel.Count.ToString & " " & Me.MiCom.GetWord(Me.CampoForm.PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), cUtilMisc.TooltipPosition.top)
                    Else
                        cUtilMisc.faux_set_tooltip(Me.pPag, RowCabecera, pContRowsMostrados.ToString & " / " & pSel.Count.ToString & " " & Me.MiCom.GetWord(Me.CampoForm.PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), cUtilMisc.TooltipPosition.top)
                    End If
                End If

                ' The add link row spans as many columns as the header row has cells.
                If Me.pRec_PermitirAniadir Then
                    MiTablaDatos.Rows.Add(Me.Crear_Link_AniadirEnTabla(MiTablaDatos.Rows(0).Cells.Count))
                End If

                'Aviso de no se puede añadir un registro
                If ImpedirAniadirNuevo And Me.pRec_EstabaPermitidoAniadir Then
                    MiTablaDatos.Rows.Add(Me.CrearTableRowAvisoNoSePuedenAniadirRegistros(MiTablaDatos.Rows(0).Cells.Count))
                End If


            Else 'No hay columnas
                ' With no columns, only the no-parent warning can appear, in a single column.
                If Me.pBaseDeDatos.IsNull(Me.Datoform.IdRegistroDatos) Then MiTablaDatos.Rows.Add(Me.CrearTableRowAvisoNoSePuedenAniadirRegistros(1))
            End If

            DivContenedorTabla.Controls.Add(MiTablaDatos)
            DivTablaDatos.Controls.Add(DivContenedorTabla)
            ' Client-side sizing needs both the table id and the container id, so it runs after
            ' both are in place.
            DivTablaDatos.Controls.Add(cUtilMisc.fAux_Script( _
                        "AjustarTamanioCampoFormulario('" & MiTablaDatos.ID & "','" & DivContenedorTabla.ID & "');" _
                        ))

            'Fijamos las cabeceras del grid
            If FixHeader = True Then
                Me.FijarCabeceras()
            End If

            'miro si tengo paginador
            Dim paginador As Boolean = False
            ' The pager is added only when CrearMenuDePaginacion reports that there is more than
            ' one page to show. Its result also feeds the sizing of the table.
            If (Me.CrearMenuDePaginacion(AddressOf Me.IrAUnaPagina_ED)) Then
                paginador = True
                DivTablaDatos.Controls.Add(Me.MiMenuDePaginacion)
            End If

            If Me.pIncluirLabel Then
                If Me.CampoForm.ConContadorDeRegistros And Not Me.pSel Is Nothing Then
                    ' The label shows the record count in parentheses, for example "  (57 " plus
                    ' the translated word), and nothing when the record set is empty.
                    Call Me.fAux_CrearLabel(pPosicionar, Me.pTopBase, Me.pLeftBase, Me.pVisible, IIf(Me.pSel.Count > 0, "  (" & Me.pSel.Count.ToString & " " & Me.MiCom.GetWord(Me.CampoForm.PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing) & ")", ""))
                Else
                    Call Me.fAux_CrearLabel(pPosicionar, Me.pTopBase, Me.pLeftBase, Me.pVisible, "")
                End If
                If Me.CampoForm.ExportarAExcel And Not Me.pSel Is Nothing AndAlso Me.pSel.Count > 0 Then
                    Call Me.CrearBotonDeExportarAExcel(Me.L)
                End If
                Call Me.CrearBoton_DiseniarFormularioDeColumnas(Me.L)
            End If 'normal html old mode
            ' The loader script template is filled with the control name, the collected hide code,
            ' the containing form name and the tab id. The cast requires MiTab to be a
            ' cCatalogFormularioElementoGenerico.
            If Me.Visualizar_HtmlAsincrono Then
                Str = Me.fCampoform_Cargar_contenidoAsincrono.Replace("[SUSTITUIRNOMBRECONTROL]", Me.NombreControlUnico)
                Str = Str.Replace("[SUSTITUIRCODIGOOCULTAR]", pListaRowsConContenidoAsincrono.ToString)
                Str = Str.Replace("[SUSTITUIRIDENTIFFORMULARIO]", Me.MiControlFormularioContenedor.NombreControl)
                Str = Str.Replace("[SUSTITUIRTAB]", DirectCast(Me.CampoForm.MiTab, _Apunte.cCatalogFormularioElementoGenerico).Id)
                DivTablaDatos.Controls.Add(cUtilMisc.fAux_Script( _
                        Str _
                        ))
            End If

            ' A grid with no displayed rows gets the PWTablaSinDatos class so that the styles can
            ' size it as empty.
            If Me.pContRowsMostrados > 0 Then TieneFormularioAsociado = True
            'Si no tiene datos redimensiosamos
            If Not TieneFormularioAsociado Then
                DivContenedorTabla.Attributes("class") &= " PWTablaSinDatos "
            End If

            Me.DimensionarTabla(DivContenedorTabla, paginador)

            'añadimos el div para los formularios GET
            Me.CrearDivGetFormNuevo()

            Return DivTablaDatos
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "CrearTabla[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns False and builds nothing when paging is off, there is no record set, or one page
    ''' holds every record. For example, a page size of 20 with 15 records gives no pager. Otherwise
    ''' it builds the menu, sizes it to ControlWidth+2 pixels and wires the page callback.
    ''' </summary>
    Protected Overrides Function CrearMenuDePaginacion(ByVal MetodoAlIrAUnaPagina As cMenuDePaginacion_Base.DelIrAUnaPagina) As Boolean
        Try
            If Me.CampoForm.TamanioDePagina <= 0 Then Return False
            If Me.pSel Is Nothing Then Return False
            If Me.CampoForm.TamanioDePagina >= Me.pSel.Count Then Return False
            Me.MiMenuDePaginacion = New CMenuDePaginacionCampoform(Me)
            Me.MiMenuDePaginacion.Attributes("class") = " pagination pagination-sm "
            Me.MiMenuDePaginacion.ConstruirMenuDePaginacion(Me.pSel, Me.CampoForm.NPagina, Me.CampoForm.PaginarVerTodos, Me.pPag)
            Me.MiMenuDePaginacion.Style("width") = (Me.ControlWidth + 2).ToString & "px"
            Me.MiMenuDePaginacion.MetodoParaIrAUnaPagina = MetodoAlIrAUnaPagina
            Return True
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearMenuDePaginacion[" & Me.NombreControl & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Page-change callback. It first copies posted values into every row form and saves the
    ''' existing rows, then saves the new row if it is complete. Any message stops the change and
    ''' shows an alert. On success it drops all row forms and refreshes the table on the new page.
    ''' Page 0, a hidden grid and read-only grids go straight to IrAUnaPagina without saving.
    ''' </summary>
    Protected Sub IrAUnaPagina_ED(ByVal P As Integer)
        Dim auxValStr As String
        'Comprobamos si el formulario está relleno o no.
        Try
            If P = 0 Then
                Call Me.IrAUnaPagina(P)
                Exit Sub
            End If

            If Not Me.Visible Or pSoloLectura Or Me.ForzarSiempreSoloLectura Then
                Call Me.IrAUnaPagina(P)
                Exit Sub
            End If

            If Me.ControlesFormularioPorRow Is Nothing Then Exit Sub
            auxValStr = ""


            Dim formularioactivo As cControlFormularioCampoformularioEditable = Nothing
            ' The unsaved new row sits under the empty key. It is left out of the first save loop
            ' and handled separately below.
            If Me.ControlesFormularioPorRow.Contains("") Then
                formularioactivo = DirectCast(Me.ControlesFormularioPorRow(""), cControlFormularioCampoformularioEditable)
            End If

            Dim ValidarGridEnCambioDePagina As Boolean = Me.CampoForm.ValidarGridEnCambioDePagina

            For Each controlfomrModificado As cControlFormularioCampoformularioEditable In Me.ControlesFormularioPorRow

                If formularioactivo Is controlfomrModificado Then
                    Continue For
                End If

                ' Each call runs Web2Form on every row form and appends any messages to auxValStr.
                ' The row is saved only when all of them succeed.
                If Me.CampoFormEditable2forms(auxValStr) Then
                    'Hay que compoborar el formulario.
                    controlfomrModificado.Formulario.GuardarValoresDelFormulario_(controlfomrModificado.Formulario.IdRegistroDatos, auxValStr, ValidarGridEnCambioDePagina, False, False, False, True, Me.CampoForm.NombreCampoPadreId, controlfomrModificado.Formulario.IdRegistroDatosPadre, False, False, True)
                Else
                    Continue For
                End If
            Next
            ' Any message stops here, with the row forms still in the collection, so the user's
            ' pending edits survive the alert.
            If Not Me.pBaseDeDatos.IsNull(auxValStr) Then
                cUtilMisc.MensajeAlert(New cCIBException(auxValStr), Me.MiCom, "IrAUnaPagina_ED", eTiposDeAlert.Advertencia, Me.pPag)
                Exit Sub
            End If


            ' The new row is saved only when ComprobarSiFormularioEstaCompleto accepts it. An
            ' incomplete new row is not saved.
            If Me.pBaseDeDatos.IsNull(auxValStr) And Not formularioactivo Is Nothing Then
                If formularioactivo.ComprobarSiFormularioEstaCompleto(auxValStr) Then
                    formularioactivo.Formulario.GuardarValoresDelFormulario_(formularioactivo.Formulario.IdRegistroDatos, auxValStr, False, False, False, False, True, Me.CampoForm.NombreCampoPadreId, formularioactivo.Formulario.IdRegistroDatosPadre, False, False, True)
                End If
            End If

            'guardamos el que esta en disposicion de guardar. Borando la caheé y la lista de modificados para el grid.
            If Not Me.pBaseDeDatos.IsNull(auxValStr) Then
                cUtilMisc.MensajeAlert(New cCIBException(auxValStr), Me.MiCom, "IrAUnaPagina_ED", eTiposDeAlert.Advertencia, Me.pPag)
                Exit Sub
            End If

            'Quitamos de la lista todos los ID, exeptp el nuevo que pongo a vacios
            For Each controlfomrModificado As cControlFormularioCampoformularioEditable In Me.ControlesFormularioPorRow
                Me.CampoForm.QuitarFormularioDeLaLista(controlfomrModificado.Formulario.IdRegistroDatos)
                If Me.ControlesFormularioPorRow.Contains(controlfomrModificado.Formulario.IdRegistroDatos) Then Me.ControlesFormularioPorRow.Remove(controlfomrModificado.Formulario.IdRegistroDatos)
            Next

            'Para que se genere el control después del IrAUnaPagina
            Me.pFormularioRowActual = Nothing

            If Me.CampoFormulario Is Nothing Then Exit Sub

            ' The table is rebuilt only when the page actually changes.
            If Me.CampoForm.NPagina <> P Then
                Me.CampoForm.NPagina = P
                Me.RefrescarTabla(True)
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "IrAUnaPagina_ED [" & Me.NombreControl & "]", Me.pPag)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header row. The leading cells come in the same order that pCrearRowDeDatosVacio
    ''' uses: add or delete, expand, then selection. This keeps header and data columns aligned. The
    ''' data column headers are added by the normal-mode builder.
    ''' </summary>
    Public Overrides Function pCrearCabecerasParacolumnas(ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As System.Collections.ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef NoSeUsa As Integer) As System.Web.UI.WebControls.TableHeaderRow
        Dim MiTH As New TableHeaderRow
        MiTH.TableSection = TableRowSection.TableHeader
        MiTH.CssClass = " PWTableHeader "
        MiTH.Style("text-align") = "center"
        MiTH.ID = "CAMPOFORM_TRCAB_" & Me.NombreControlUnico

        If aPermitirBorrar Or aPermitirAniadir Then
            If aPermitirAniadir Then
                MiTH.Cells.Add(Me.CrearCeldaAniadir())
            Else
                ' When only deleting is allowed, a fixed 50px empty header keeps the delete column
                ' aligned.
                MiTH.Cells.Add(cUtilMisc.NewHCell(String.Empty, "50px", " PWTableCellHeader "))
            End If
        End If

        If Me.Visualizar_HtmlAsincrono Then MiTH.Cells.Add(cUtilMisc.NewHCell(String.Empty, String.Empty, " PWTableCellHeader "))

        If aVerSeleccion Then
            MiTH.Cells.Add(Me.pCrearCeldaCabeceraSeleccion(Me.ModoSeleccion, aPermitirSeleccionar))
        End If

        Cont = 0

        Dim NoSeUsaAux As Integer = 0
        ' The caller's NoSeUsa argument is not forwarded; a local variable is passed in its place.
        Call Me.pCrearCabecerasParacolumnas_ModoNormal(MiTH, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera, NoSeUsaAux)
        Return MiTH
    End Function
    ''' <summary>
    ''' Adds one header cell per data column, skipping column 0 of the data table. Cont numbers the
    ''' data columns from 1. Among the first NivelDeAgrupacion columns, those whose field is
    ''' read-only are omitted because grouping rows show them. Design elements get a header only
    ''' when pAuxComprobar_Si_IncluirCeldaParaElementodiseno allows it. pCrearRowDeDeDatos uses the
    ''' same rules, so its cells line up.
    ''' </summary>
    Public Overrides Function pCrearCabecerasParacolumnas_ModoNormal(ByRef TH As TableHeaderRow, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As System.Collections.ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef NoSeUsa As Integer) As TableHeaderRow
        Dim obj As Object
        Dim Col As DataColumn
        Dim colname As String
        Dim camp As cCatalogProcesoCampo = Nothing
        Dim Titulo As String
        Cont = 0
        For Each obj In Columnas
            If TypeOf (obj) Is DataColumn Then
                Col = DirectCast(obj, DataColumn)
                'comenzamos añadiendo a las cabeceras
                If Me.pSel.DataTable.Columns.IndexOf(Col) = 0 Then
                    Continue For
                End If
                Cont = Cont + 1
                If Cont <= NivelDeAgrupacion Then
                    colname = Me.pAuxGenColumna(Col.ColumnName)
                    If Me.CampoForm.FomularioParaColumnas.CamposFormulario.Contains(colname) Then
                        camp = DirectCast(Me.CampoForm.FomularioParaColumnas.CamposFormulario(colname), cCatalogProcesoCampo)
                        If camp.Sololectura_ Then
                            Continue For
                        End If
                    End If
                End If
                TH.Cells.Add(pCrearCabeceraParaColumna(Cont, Col, ColeccionDeCamposUtilizadosParaTabla))

            ElseIf TypeOf (obj) Is cCatalogFormularioElementoDiseno Then
                Dim elDiseno As cCatalogFormularioElementoDiseno = DirectCast(obj, cCatalogFormularioElementoDiseno)
                Titulo = elDiseno.Titulo
                If Me.pAuxComprobar_Si_IncluirCeldaParaElementodiseno(elDiseno) Then
                    TH.Cells.Add(Me.pCrearCabeceraParaBoton(elDiseno, ColeccionDeCamposUtilizadosParaTabla))
                End If
            End If
        Next
        'Si todas las celdas de la TH están vacías no creamos la fila 
        'de cabecera.
        OcultarCabecera = True
        For i As Integer = 0 To TH.Cells.Count - 1
            If Not (Me.pBaseDeDatos.IsNull(TH.Cells(i).Text)) Or TH.Cells(i).Controls.Count > 0 Then OcultarCabecera = False
        Next
        Return TH
    End Function
    ''' <summary>
    ''' Builds one column header. The catalog field, when it exists, is recorded once in
    ''' ColeccionDeCamposUtilizadosParaTabla. The generic minimum width is applied first and then
    ''' overridden by the field's own min, max or fixed width. A sort arrow is added to the ordered
    ''' column. Any exception returns an empty cell, so the column count stays intact.
    ''' </summary>
    Public Overrides Function pCrearCabeceraParaColumna(ByRef cont As Integer, ByVal aCol As System.Data.DataColumn, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection) As System.Web.UI.WebControls.TableCell
        Try
            Dim MiTC As TableCell
            Dim col As String = Me.pAuxGenColumna(aCol.ColumnName)
            Dim pCatalogProcesoCampo As cCatalogProcesoCampo = Nothing
            If Not Me.CampoForm.FomularioParaColumnas Is Nothing Then
                If Me.CampoForm.FomularioParaColumnas.CamposFormulario.Contains(col) Then
                    pCatalogProcesoCampo = DirectCast(Me.CampoForm.FomularioParaColumnas.CamposFormulario(col), cCatalogProcesoCampo)
                    If Not ColeccionDeCamposUtilizadosParaTabla.Contains(col) Then
                        ColeccionDeCamposUtilizadosParaTabla.Add(pCatalogProcesoCampo, col)
                    End If
                End If
            End If

            MiTC = cUtilMisc.NewHCell(" " & Me.AuxGenTitulo(aCol.ColumnName, pCatalogProcesoCampo) & " ", "", " PWTableCellHeader ")

            MiTC.CssClass = " PWTableCellHeader "
            MiTC.ID = "CAMPOFORM_TDCAB_" & cont.ToString & "_" & Me.NombreControlUnico
            Dim MinSize As Integer = 0
            Dim padding As Integer = 0
            Call Me.AuxGenMinSize(aCol.ColumnName, MinSize, padding)
            ' The underscore and star prefixed padding keys are property-name forms recognised
            ' only by old Internet Explorer versions. Other browsers ignore them.
            If MinSize > 0 Then
                MiTC.Style("min-width") = MinSize.ToString & "px"
                MiTC.Style("_padding-left") = padding.ToString & "px"
                MiTC.Style("_padding-right") = padding.ToString & "px"
                MiTC.Style("*padding-left") = padding.ToString & "px"
                MiTC.Style("*padding-right") = padding.ToString & "px"
            End If
            If Not pCatalogProcesoCampo Is Nothing Then
                'para que sobre escriban al //max-min table
                If pCatalogProcesoCampo.MinWidthCol > 0 Then MiTC.Style("min-width") = pCatalogProcesoCampo.MinWidthCol.ToString & "px"
                If pCatalogProcesoCampo.MaxWidthCol > 0 Then MiTC.Style("max-width") = pCatalogProcesoCampo.MaxWidthCol.ToString & "px"
                If pCatalogProcesoCampo.FixWidthCol > 0 Then MiTC.Style("width") = pCatalogProcesoCampo.FixWidthCol.ToString & "px"
            End If

            'Miramos si el orden lo hacemos por la columna
            If Me.CampoForm.NColumnOrderNumber = cont + 1 Then
                Dim iconoOrder As New HtmlControls.HtmlGenericControl("span")
                Dim imagenOrder As New System.Web.UI.HtmlControls.HtmlImage
                imagenOrder.Src = IIf(Me.CampoForm.NColumnOrderASC, _Apunte.cAppIco.UrlIcoXNombre("miniarrowup.gif", Me.MiCom), _Apunte.cAppIco.UrlIcoXNombre("miniarrowdown.gif", Me.MiCom))
                iconoOrder.Style("white-space") = "nowrap" 'para que retorne juntos el texto y la imagend e orden
                iconoOrder.InnerText = " " & Me.AuxGenTitulo(aCol.ColumnName, pCatalogProcesoCampo) & " "
                MiTC.Controls.Add(iconoOrder)
                MiTC.Controls.Add(imagenOrder)
            End If
            Return MiTC
        Catch ex As Exception
            Return New TableCell
        End Try
    End Function
    ''' <summary>
    ''' Builds the data row for one record: the leading cells first, then one cell per data column
    ''' or design element, following the header skipping rules. It then wires the calculation links
    ''' among the row form's field and design controls, runs the calculations, and adds the calc
    ''' script and the row form itself to Contenedor.
    ''' </summary>
    Public Overrides Function pCrearRowDeDeDatos(ByVal Id As String, ByVal Par As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal NivelDeAgrupacion As Integer, ByVal Columnas As System.Collections.ArrayList, ByVal Nousar_CamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal ControlFormularioContenedor As cControlFormulario) As System.Web.UI.WebControls.TableRow
        ' The value returned by strParaId2Id is used as the key into ControlesFormularioPorRow and
        ' in element ids.
        Dim aStrParaId As String = Me.strParaId2Id(Id)
        Dim TR As TableRow
        Dim MiTC As TableCell
        Dim scolumn As String
        Dim camp As cCatalogProcesoCampo
        Dim col As DataColumn
        Dim ValorMostrado As String
        Dim EnSoloLectura As Boolean
        Dim controlRow As cControlFormularioCampoformularioEditable
        Dim camposGrid As cCatalogProcesoCampo
        Dim elementoDiseno As cCatalogFormularioElementoDiseno
        Dim elementoDisenoFila As cCatalogFormularioElementoDiseno
        Dim obj As Object
        Dim controlcalculo_CampoControlado As cControlCampo
        Dim ControlCampos As cCatalogProcesoCampo
        Dim ControlCalculo_Controlador As cControlCampo
        Dim DisenoControlado As cCatalogFormularioElementoDiseno
        Dim ControlDiseno As cControlElementoDiseno
        Dim DisenoControlador As cCatalogFormularioElementoDiseno
        Dim C As System.Web.UI.Control
        Dim StrID As String
        Dim CC As System.Web.UI.Control
        Dim i As Integer


        TR = Me.pCrearRowDeDatosVacio(aStrParaId, Par, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)
        i = 0
        If Not Me.pFormularioRowActual Is Nothing Then
            ' Starts the client function that collects this row's values into a Bloque object:
            ' page url, form name, record id, the page's session value and the triggering element.
            ' The bracketed tokens are left in place for substitution.
            Me.pFormularioRowActual.GetFormFunction = "function GetForm[SUSTITUIR_X_NOMBRECONTROL](disparador) { var CValue=null;" & vbCrLf _
                & " var Bloque=new Object(); " & vbCrLf _
                & " Bloque.Formulario=new Object(); " & vbCrLf _
                & " Bloque.Formulario['@url']=window.location.href;" & vbCrLf _
                & " Bloque.Formulario['@nbform']='[SUSTITUIR_X_NOMBREFORMULARIO]';" & vbCrLf _
                & " Bloque.Formulario['@idvalue']='[SUSTITUIR_X_ID]';" & vbCrLf _
                & " Bloque.Formulario['@idvsesion']=document.getElementById('HiddenCurrentValueFormXPage').value; " & vbCrLf _
                & " Bloque.Formulario['@disparador']=disparador;" & vbCrLf _
                & " Bloque.Formulario.campo=[]; " & vbCrLf _
                & " Bloque.Formulario.subform=[]; "
        End If
        For Each obj In Columnas
            If TypeOf (obj) Is System.Data.DataColumn Then
                col = DirectCast(obj, DataColumn)
                'comenzamos añadiendo a las cabeceras
                If Me.pSel.DataTable.Columns.IndexOf(col) = 0 Then
                    Continue For
                End If
                i = i + 1
                scolumn = Me.pAuxGenColumna(col.ColumnName)
                If i <= NivelDeAgrupacion Then
                    If Me.CampoForm.FomularioParaColumnas.CamposFormulario.Contains(scolumn) Then
                        camp = DirectCast(Me.CampoForm.FomularioParaColumnas.CamposFormulario(scolumn), cCatalogProcesoCampo)
                        If camp.Sololectura_ Then
                            Continue For
                        End If
                    End If
                End If
                ValorMostrado = " " & Me.pSel.Campo(col.ColumnName).ToString.Trim
                MiTC = New TableCell
                MiTC.CssClass = " PWTableCell "
                MiTC.VerticalAlign = VerticalAlign.Top
                ' The cell is added before the row form is looked up, so columns stay aligned even
                ' when the record has no row form and the cell stays empty.
                TR.Cells.Add(MiTC)
                If Me.ControlesFormularioPorRow.Contains(aStrParaId) Then
                    controlRow = DirectCast(Me.ControlesFormularioPorRow(aStrParaId), cControlFormularioCampoformularioEditable)
                    camposGrid = Nothing
                    If controlRow.Formulario.CamposFormulario.Contains(scolumn) Then
                        camposGrid = DirectCast(controlRow.Formulario.CamposFormulario(scolumn), cCatalogProcesoCampo)
                    End If

                    ' A column missing from the row form is always read-only. A field flagged
                    ' Sololectura_ is not final: ComprobarSiCampoEnSoloLectura decides, and may
                    ' still make it editable.
                    EnSoloLectura = pSoloLectura Or camposGrid Is Nothing
                    If Not EnSoloLectura AndAlso camposGrid.Sololectura_ Then
                        EnSoloLectura = controlRow.Formulario.ComprobarSiCampoEnSoloLectura(camposGrid)
                    End If

                    If EnSoloLectura Then
                        ' MyBase is called directly, so the override's editor branch is skipped
                        ' and the value is rendered as plain text.
                        Call MyBase.pAuxRellenarCelda(MiTC, Me.pSel.Campo(col.ColumnName), camposGrid, aStrParaId, scolumn, False)
                        If Me.Visualizar_HtmlAsincrono Then MiTC.Style("cursor") = "pointer" 'si es asincrono mostramos cursor expandible
                    Else
                        'Modo editable, suprimimos el id y la borrable de la tabla
                        Call Me.pAuxRellenarCelda(MiTC, Me.pSel.Campo(col.ColumnName), camposGrid, aStrParaId, scolumn, False)

                        ' Stops the click from reaching the row's onclick, set by
                        ' AniadirCeldaExpandir, so typing in an editor does not expand the row.
                        If Me.Visualizar_HtmlAsincrono Then MiTC.Attributes("onclick") = "StopEvent(event);"
                    End If

                End If

            ElseIf TypeOf (obj) Is _Apunte.cCatalogFormularioElementoDiseno Then
                If Me.ControlesFormularioPorRow.Contains(aStrParaId) AndAlso Me.pAuxComprobar_Si_IncluirCeldaParaElementodiseno(DirectCast(obj, cCatalogFormularioElementoDiseno)) Then
                    controlRow = DirectCast(Me.ControlesFormularioPorRow(aStrParaId), cControlFormularioCampoformularioEditable)
                    elementoDiseno = DirectCast(obj, cCatalogFormularioElementoDiseno)
                    elementoDisenoFila = Nothing
                    If controlRow.Formulario.ElementosDiseno.Contains(elementoDiseno.Id) Then
                        elementoDisenoFila = DirectCast(controlRow.Formulario.ElementosDiseno(elementoDiseno.Id), cCatalogFormularioElementoDiseno)
                    End If

                    MiTC = New TableCell
                    MiTC.CssClass = " PWTableCell "
                    MiTC.VerticalAlign = VerticalAlign.Top
                    TR.Cells.Add(MiTC)
                    Call controlRow.Ed2Web(elementoDisenoFila, MiTC)
                End If
            End If
        Next
        ' Links each field control to the controls that feed it and to the ones it feeds,
        ' including design elements triggered on click or on load. Fields or elements without a
        ' control are skipped. ModificoA and both design-element lists are cleared before
        ' refilling. The calculations then run with the links in place.
        If Me.ControlesFormularioPorRow.Contains(aStrParaId) Then
            ControlFormularioContenedor = DirectCast(Me.ControlesFormularioPorRow(aStrParaId), cControlFormulario)
            With ControlFormularioContenedor
                Dim CatalogProcesoCampos As cCatalogFormulario_ParaTabla = DirectCast(.Formulario, cCatalogFormulario_ParaTabla)
                For Each cp As cCatalogProcesoCampo In CatalogProcesoCampos.CamposFormulario
                    If Not .ControlesPararaCampos.Contains(cp.Nombre) Then
                        Continue For
                    End If
                    controlcalculo_CampoControlado = DirectCast(.ControlesPararaCampos(cp.Nombre), cControlCampo)
                    For Each ControlCampos In cp.Calculo_SoyModificadoPor
                        If Not .ControlesPararaCampos.Contains(ControlCampos.Nombre) Then
                            Continue For
                        End If
                        ControlCalculo_Controlador = DirectCast(.ControlesPararaCampos(ControlCampos.Nombre), cControlCampo)
                        controlcalculo_CampoControlado.ControlCalculo_SoyModificadoPor.Add(ControlCalculo_Controlador, ControlCalculo_Controlador.NombreControl)
                    Next
                    controlcalculo_CampoControlado.ControlCalculo_ModificoA.Clear()
                    For Each ControlCampos In cp.Calculo_ModificoA
                        If Not .ControlesPararaCampos.Contains(ControlCampos.Nombre) Then
                            Continue For
                        End If
                        ControlCalculo_Controlador = DirectCast(.ControlesPararaCampos(ControlCampos.Nombre), cControlCampo)
                        controlcalculo_CampoControlado.ControlCalculo_ModificoA.Add(ControlCalculo_Controlador, ControlCalculo_Controlador.NombreControl)
                    Next
                    controlcalculo_CampoControlado.ControlCalculo_ModificoAElemDisOnclick.Clear()
                    For Each DisenoControlado In cp.Calculo_CondicionoAElemDisOnClick
                        If Not .ControlesPararaElementosDisenio.Contains(DisenoControlado.Id) Then
                            Continue For
                        End If
                        ControlDiseno = DirectCast(.ControlesPararaElementosDisenio(DisenoControlado.Id), cControlElementoDiseno)
                        ControlDiseno.ControlCalculo_SoyModificadoOnClickPor.Add(controlcalculo_CampoControlado, cp.Nombre)
                        controlcalculo_CampoControlado.ControlCalculo_ModificoAElemDisOnclick.Add(ControlDiseno, DisenoControlado.Id)
                    Next
                    controlcalculo_CampoControlado.ControlCalculo_ModificoAElemDisOnLoad.Clear()
                    For Each DisenoControlador In cp.Calculo_ModificoAElemDisOnload
                        If Not .ControlesPararaElementosDisenio.Contains(DisenoControlador.Id) Then
                            Continue For
                        End If
                        ControlDiseno = DirectCast(.ControlesPararaElementosDisenio(DisenoControlador.Id), cControlElementoDiseno)
                        ControlDiseno.ControlCalculo_SoyModificadoOnLoadPor.Add(controlcalculo_CampoControlado, cp.Nombre)
                        controlcalculo_CampoControlado.ControlCalculo_ModificoAElemDisOnLoad.Add(ControlDiseno, DisenoControlador.Id)
                    Next
                Next
                ControlFormularioContenedor.EjecutarCalculosDelFormulario()

            End With
        End If
        If Me.pFormularioRowActual IsNot Nothing Then
            C = Me.pFormularioRowActual.ScriptSParaCalculosAjax
            Me.Contenedor.Controls.Add(C)
        End If


        ' Any control already in Contenedor with the modal form's id is removed first, so adding
        ' this row form does not repeat the id.
        If Me.pFormularioRowActual IsNot Nothing Then
            Me.pFormularioRowActual.CrearControlParaPosiblesFormulariosModales()
            Me.pFormularioRowActual.Traza = Me.pFormularioRowActual.NombreControl
            StrID = Me.pFormularioRowActual.IDControlFormularioModal

            If Not String.IsNullOrEmpty(StrID) Then
                cUtilMisc.MyFindAndRemovecontrolControl(Contenedor, StrID)
                CC = cUtilMisc.MyFindControl(Contenedor, StrID)
            End If

            pFormularioRowActual.Attributes("cssclass") &= " " & Me.pFormularioRowActual.NombreControl
            Me.Contenedor.Controls.Add(Me.pFormularioRowActual)
        End If

        Return TR
    End Function
    ''' <summary>
    ''' Creates the row shell and records its id in pListaIds. A non-editable grid gets the disabled
    ''' class. Otherwise Par alternates between PWTableRow1 and PWTableRow2. The leading cells
    ''' follow the header order: delete or an empty placeholder, expand, then selection.
    ''' </summary>
    Public Overrides Function pCrearRowDeDatosVacio(ByVal aStrParaId As String, ByVal Par As Boolean, ByVal PermitirEditar As Boolean, ByVal PermitirBorrar As Boolean, ByVal PermitirAniadir As Boolean, ByVal VerSeleccion As Boolean, ByVal PermitirSeleccionar As Boolean) As System.Web.UI.WebControls.TableRow
        Dim MiTR As New TableRow

        Me.pListaIds.Add(Me.strParaId2Id(aStrParaId))

        MiTR.ID = CAMPOFORM_TR_ & Me.NombreControlUnico & aStrParaId
        MiTR.CssClass = IIf(PermitirEditar = False, " PWTableRowDisabled ", IIf(Par, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 "))


        If PermitirBorrar Or PermitirAniadir Then
            If PermitirBorrar Then
                MiTR.Cells.Add(Me.CrearCeldaBorrar(aStrParaId))
            Else
                MiTR.Cells.Add(cUtilMisc.NewCell("", "", " PWTableCell "))
            End If
        End If

        If Me.Visualizar_HtmlAsincrono Then AniadirCeldaExpandir(MiTR, aStrParaId)

        If VerSeleccion Then
            MiTR.Cells.Add(Me.CrearCeldaSeleccion(aStrParaId, Me.ModoSeleccion, PermitirSeleccionar))
        End If
        Return MiTR
    End Function
    ''' <summary>
    ''' Adds the expand icon cell and makes a click anywhere on the row call the control's
    ''' asynchronous loader. The loader receives the accordion row id, the cell id, the record id
    ''' and the procedure name, each escaped with Str2JavascriptParametro. Errors are logged and
    ''' alerted, and the row is left without the cell.
    ''' </summary>
    Protected Sub AniadirCeldaExpandir(ByRef TR As TableRow, ByVal aStrParaId As String)
        Dim TC As New TableCell
        TC.CssClass = " PWTableCell " & " PWTableCellHeaderIcon "
        Try
            Dim Icono As New System.Web.UI.HtmlControls.HtmlImage
            Icono.Attributes("class") = " PWicono PWicono_app_celda_tabla "
            Icono.Src = _Apunte.cAppIco.UrlIcoXNombre("campoform_expandir.gif", Me.MiCom)
            Icono.Style("cursor") = "pointer"
            Icono.ID = "CAMPOFORM_EXPANDIRDESDETAB" & Me.NombreControlUnico & "_" & aStrParaId
            cUtilMisc.faux_set_tooltip(Me.pPag, Icono, Me.MiCom.GetWord("¬Expandir"), cUtilMisc.TooltipPosition.top)
            TC.Controls.Add(Icono)
            TC.HorizontalAlign = HorizontalAlign.Center
            TC.VerticalAlign = VerticalAlign.Top
            TC.Style("cursor") = "pointer"
            TR.Attributes("onclick") = "javascript:fCampoform_Cargar_contenidoAsincrono" & Me.NombreControlUnico & "( this, " _
                    & Me.pBaseDeDatos.Str2JavascriptParametro(CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & aStrParaId) & "," _
                    & Me.pBaseDeDatos.Str2JavascriptParametro(CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & aStrParaId) & "," _
                    & Me.pBaseDeDatos.Str2JavascriptParametro(aStrParaId) & "," _
                    & Me.pBaseDeDatos.Str2JavascriptParametro(Me.CampoForm.ProcedimientoFormularioAsincrono) _
                    & ");"
            TR.Cells.Add(TC)
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "AniadirCeldaExpandir", Me.pPag)
        End Try

    End Sub
    ''' <summary>
    ''' Renders editors only for the record of pFormularioRowActual. When no row is being built, or
    ''' the cell belongs to another record, the base renders plain text. Grouping cells are also
    ''' plain. The editor branch dereferences AuxCampo, so callers reach it only after checking that
    ''' the field exists in the row form.
    ''' </summary>
    Protected Overrides Sub pAuxRellenarCelda(ByRef TC As TableCell, ByVal TextoColumna As Object, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal ID As String, ByVal AuxColumnName As String, Optional ByVal Agrupacion As Boolean = False)
        If Me.pFormularioRowActual Is Nothing Then
            MyBase.pAuxRellenarCelda(TC, TextoColumna, AuxCampo, ID, AuxColumnName, Agrupacion)
        ElseIf Me.pFormularioRowActual.pFormulario.IdRegistroDatos <> ID Then
            MyBase.pAuxRellenarCelda(TC, TextoColumna, AuxCampo, ID, AuxColumnName, Agrupacion)
        Else
            TC.CssClass &= " PWTableCellEditable "
            If Agrupacion Then
                MyBase.pAuxRellenarCelda(TC, TextoColumna, AuxCampo, ID, AuxColumnName, Agrupacion)
            Else
                If AuxCampo.MinWidthCol > 0 Then TC.Style("min-width") = AuxCampo.MinWidthCol.ToString & "px"
                If AuxCampo.MaxWidthCol > 0 Then TC.Style("max-width") = AuxCampo.MaxWidthCol.ToString & "px"
                If AuxCampo.FixWidthCol > 0 Then TC.Style("width") = AuxCampo.FixWidthCol.ToString & "px"
                ' The field type picks the renderer. Text, number, date, file and similar inputs
                ' are drawn by the row form with zero padding. Dropdown-style fields get 25px of
                ' right padding. OnOff drops the editable class. TablaNxN and Link use their own
                ' fillers, and any other type falls back to the generic filler.
                Select Case AuxCampo.Tipo.TipoCampo
                    Case cCatalogProcesoCampo.eTipoCampo.AutoId, _
                        cCatalogProcesoCampo.eTipoCampo.Fecha, _
                        cCatalogProcesoCampo.eTipoCampo.No_Usado, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroCC, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroInt, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroM, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroMID, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroMXS, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroMM, _
                        cCatalogProcesoCampo.eTipoCampo.NumeroMMID, _
                        cCatalogProcesoCampo.eTipoCampo.Script, _
                        cCatalogProcesoCampo.eTipoCampo.DinamicoSemantico, _
                        cCatalogProcesoCampo.eTipoCampo.Textarea, _
                        cCatalogProcesoCampo.eTipoCampo.Text, _
                        cCatalogProcesoCampo.eTipoCampo.Moneda, _
                        cCatalogProcesoCampo.eTipoCampo.Texto_HTML,
                        cCatalogProcesoCampo.eTipoCampo.FileUpload,
                        cCatalogProcesoCampo.eTipoCampo.CampoFormulario
                        Call Me.pFormularioRowActual.Campo2Web(AuxCampo, TC, False)
                        TC.Style("padding") = "0px"
                        TC.Style("margin") = "0px"
                    Case cCatalogProcesoCampo.eTipoCampo.DesplegableSN, _
                            cCatalogProcesoCampo.eTipoCampo.Recuperar, _
                             cCatalogProcesoCampo.eTipoCampo.Desplegable, _
                             cCatalogProcesoCampo.eTipoCampo.TipoMenu_SubMenu
                        Call Me.pFormularioRowActual.Campo2Web(AuxCampo, TC, False)
                        TC.Style("padding-right") = "25px !important"
                        TC.Style("margin") = "0px"
                    Case cCatalogProcesoCampo.eTipoCampo.OnOff
                        Call Me.pFormularioRowActual.Campo2Web(AuxCampo, TC, False)
                        TC.CssClass = TC.CssClass.Replace(" PWTableCellEditable ", "")
                        TC.VerticalAlign = VerticalAlign.Top
                    Case cCatalogProcesoCampo.eTipoCampo.TablaNxN
                        Call Me.pRellenarCelda_CampoFormulario(TC, CStr(TextoColumna), AuxCampo)
                    Case cCatalogProcesoCampo.eTipoCampo.Link
                        Call Me.pRellenarCelda_Generico(TC, CStr(TextoColumna), AuxCampo, True)
                    Case Else
                        Call Me.pRellenarCelda_Generico(TC, CStr(TextoColumna), AuxCampo, False)
                End Select

            End If

        End If
    End Sub
    ''' <summary>
    ''' Builds the input row for a new record. Editable columns get empty editors. Read-only ones
    ''' stay as blank cells rather than showing a value. Design elements are rendered by
    ''' pCrearBotonEncolumnaDeTabla, which requires ControlFormularioContenedor to be a
    ''' cControlFormularioCampoformularioEditable or the cast throws. Only field-to-field
    ''' calculation links are wired before the calculations run, and the calc script is added to
    ''' Contenedor.
    ''' </summary>
    Public Overridable Function pCrearRowDeDeAniadorNuevosDatos(ByVal Par As Boolean, ByVal aIdNEw As String, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal NivelDeAgrupacion As Integer, ByVal Columnas As System.Collections.ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal ControlFormularioContenedor As cControlFormulario) As System.Web.UI.WebControls.TableRow
        Dim obj As Object
        Dim objcolumn As DataColumn
        Dim controlcalculo_CampoControlado As cControlCampo
        Dim ControlCampos As cCatalogProcesoCampo
        Dim i As Integer
        Dim scolumn As String
        Dim TC As TableCell
        Dim controlRow As cControlFormularioCampoformularioEditable
        Dim elementoDiseno As cCatalogFormularioElementoDiseno
        Dim camp As cCatalogProcesoCampo
        Dim aStrParaId As String
        Dim TR As TableRow
        Dim controlcalculo_CampoControlado1 As cControlCampo
        Dim ScriptCalculos As System.Web.UI.Control

        ' The row shell and the lookup key both use the value from strParaId2Id, so they match the
        ' key under which the caller stored the row form.
        TR = Me.pCrearRowDeDatosVacio(Me.strParaId2Id(aIdNEw), Par, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)
        i = 0


        aStrParaId = Me.strParaId2Id(aIdNEw)
        If Not Me.pFormularioRowActual Is Nothing Then
            Me.pFormularioRowActual.GetFormFunction = "function GetForm[SUSTITUIR_X_NOMBRECONTROL](disparador) { var CValue=null;" & vbCrLf _
                & " var Bloque=new Object(); " & vbCrLf _
                & " Bloque.Formulario=new Object(); " & vbCrLf _
                & " Bloque.Formulario['@url']=window.location.href;" & vbCrLf _
                & " Bloque.Formulario['@nbform']='[SUSTITUIR_X_NOMBREFORMULARIO]';" & vbCrLf _
                & " Bloque.Formulario['@idvalue']='[SUSTITUIR_X_ID]';" & vbCrLf _
                & " Bloque.Formulario['@idvsesion']=document.getElementById('HiddenCurrentValueFormXPage').value; " & vbCrLf _
                & " Bloque.Formulario['@disparador']=disparador;" & vbCrLf _
                & " Bloque.Formulario.campo=[]; " & vbCrLf _
                & " Bloque.Formulario.subform=[]; "
        End If
        For Each obj In Columnas
            If TypeOf (obj) Is System.Data.DataColumn Then
                objcolumn = DirectCast(obj, DataColumn)
                'comenzamos añadiendo a las cabeceras
                If Me.pSel.DataTable.Columns.IndexOf(objcolumn) = 0 Then
                    Continue For
                End If
                i = i + 1
                scolumn = Me.pAuxGenColumna(objcolumn.ColumnName)
                If i <= NivelDeAgrupacion AndAlso Me.CampoForm.FomularioParaColumnas.CamposFormulario.Contains(scolumn) Then
                    camp = DirectCast(Me.CampoForm.FomularioParaColumnas.CamposFormulario(scolumn), cCatalogProcesoCampo)
                    If camp.Sololectura_ Then
                        Continue For
                    End If

                End If
                TC = New TableCell
                TC.CssClass = " PWTableCell "
                TC.VerticalAlign = VerticalAlign.Top
                TR.Cells.Add(TC)

                If Me.ControlesFormularioPorRow.Contains(aStrParaId) Then
                    controlRow = DirectCast(Me.ControlesFormularioPorRow(aStrParaId), cControlFormularioCampoformularioEditable)
                    camp = Nothing
                    If controlRow.Formulario.CamposFormulario.Contains(scolumn) Then
                        camp = DirectCast(controlRow.Formulario.CamposFormulario(scolumn), cCatalogProcesoCampo)
                    End If

                    Dim EnSoloLectura As Boolean = pSoloLectura Or camp Is Nothing
                    If Not EnSoloLectura AndAlso camp.Sololectura_ Then
                        EnSoloLectura = controlRow.Formulario.ComprobarSiCampoEnSoloLectura(camp)
                    End If

                    If Not EnSoloLectura Then
                        Call Me.pAuxRellenarCelda(TC, "", camp, aStrParaId, scolumn)
                    End If
                End If
            ElseIf TypeOf (obj) Is _Apunte.cCatalogFormularioElementoDiseno Then
                elementoDiseno = DirectCast(obj, cCatalogFormularioElementoDiseno)
                pCrearBotonEncolumnaDeTabla(TR, elementoDiseno, aStrParaId, DirectCast(ControlFormularioContenedor, cControlFormularioCampoformularioEditable), cControlCampoformulario.eModobotonEnCampoForm.En_CampoFormularioGrid)
            End If
        Next


        If Me.ControlesFormularioPorRow.Contains(aStrParaId) Then
            controlRow = DirectCast(Me.ControlesFormularioPorRow(aStrParaId), cControlFormulario)
            With controlRow
                Dim CatalogProcesoCampos As cCatalogFormulario_ParaTabla = DirectCast(.Formulario, cCatalogFormulario_ParaTabla)
                For Each cp As cCatalogProcesoCampo In CatalogProcesoCampos.CamposFormulario
                    If Not controlRow.ControlesPararaCampos.Contains(cp.Nombre) Then
                        Continue For
                    End If
                    controlcalculo_CampoControlado = DirectCast(controlRow.ControlesPararaCampos(cp.Nombre), cControlCampo)
                    For Each ControlCampos In cp.Calculo_SoyModificadoPor
                        If Not controlRow.ControlesPararaCampos.Contains(ControlCampos.Nombre) Then
                            Continue For
                        End If
                        controlcalculo_CampoControlado1 = DirectCast(controlRow.ControlesPararaCampos(ControlCampos.Nombre), cControlCampo)
                        controlcalculo_CampoControlado.ControlCalculo_SoyModificadoPor.Add(controlcalculo_CampoControlado1, controlcalculo_CampoControlado1.NombreControl)
                    Next
                    controlcalculo_CampoControlado.ControlCalculo_ModificoA.Clear()
                    For Each ControlCampos In cp.Calculo_ModificoA
                        If Not controlRow.ControlesPararaCampos.Contains(ControlCampos.Nombre) Then
                            Continue For
                        End If
                        controlcalculo_CampoControlado1 = DirectCast(controlRow.ControlesPararaCampos(ControlCampos.Nombre), cControlCampo)
                        controlcalculo_CampoControlado.ControlCalculo_ModificoA.Add(controlcalculo_CampoControlado1, controlcalculo_CampoControlado1.NombreControl)
                    Next
                Next
                controlRow.EjecutarCalculosDelFormulario()

            End With
        End If

        If Not Me.pFormularioRowActual Is Nothing Then
            ScriptCalculos = Me.pFormularioRowActual.ScriptSParaCalculosAjax()
            Me.Contenedor.Controls.Add(ScriptCalculos)
        End If
        Return TR

    End Function
    ''' <summary>
    ''' Read-only grids defer to the base. Otherwise every row form pulls its posted values through
    ''' Web2Form. Each distinct message is added once to MensajeGeneral; for example, two rows
    ''' failing with the same text add it a single time. The result is True only when no message was
    ''' produced. A missing collection counts as success.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef MensajeGeneral As String = "") As Boolean
        Try
            If Me.ControlesFormularioPorRow Is Nothing Then Return True
            If Me.pSoloLectura Then
                Return MyBase.ModificarDatoProceso(MensajeGeneral)
            End If


            Dim T As String = String.Empty
            For Each C As cControlFormularioCampoformularioEditable In Me.ControlesFormularioPorRow
                Dim st As String = String.Empty
                If Not C.Web2Form(st) Then
                    If Not T.Contains(st) Then
                        T &= vbCrLf & st
                    End If
                End If
            Next
            MensajeGeneral &= T
            Return pBaseDeDatos.IsNull(T)
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioEditable.ModificarDatoProceso[" & Me.NombreControl & "]")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls the grid-level collector only if it is defined on the page, passing the subform array
    ''' so that each row's values end up in it.
    ''' </summary>
    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Dim st As String = GETCFORM_NAME.Replace("[SUSTITUIR_X_NOMBRECONTROL]", Me.NombreControlUnico)
        Return " if( typeof " & st & " === 'function') {" & st & "(Bloque.Formulario.subform); } "
    End Function
    ''' <summary>
    ''' Generates that collector function. For each row form loaded at least to ConCamposGenerados
    ''' it emits a call such as auxFGetsubForm(GetFormA,arrC). This matches the GetForm name built
    ''' in pCrearRowDeDeDatos, where the token is replaced with the row control name. Row forms not
    ''' yet loaded are left out.
    ''' </summary>
    Public Overrides Function ControlCalculo_JsParaAjax_Campoform() As String
        If Me.ControlesFormularioPorRow Is Nothing Then Return String.Empty
        Dim st As String = GETCFORM_NAME.Replace("[SUSTITUIR_X_NOMBRECONTROL]", Me.NombreControlUnico)
        Dim subsynst As String = String.Empty
        Dim auxSt As New StringBuilder(" function " & st & "(arrC){")
        For Each o As cControlFormulario In ControlesFormularioPorRow
            If o Is Nothing Then
                Continue For
            End If
            If o.Formulario Is Nothing OrElse o.Formulario.EstadoDecarga < _Apunte.cProcesoFormularios.eEstadoDeCarga.ConCamposGenerados Then
                Continue For
            End If
            subsynst = "GetForm[SUSTITUIR_X_NOMBRECONTROL]".Replace("[SUSTITUIR_X_NOMBRECONTROL]", o.NombreControl)
            auxSt.AppendLine(" auxFGetsubForm(" + subsynst + ",arrC); ")
        Next
        auxSt.AppendLine("}")
        Return auxSt.ToString
    End Function
    ''' <summary>
    ''' Starts a new row. In the insert-on-button mode an empty record is stored first, and its new
    ''' id becomes the edited id and HdIdSel. In the other mode the row is edited under the empty
    ''' key until saved. A row form is then created from the insert catalog and the row is built. It
    ''' is placed just before the add-link row, which is removed, rebuilt for the edit state and
    ''' appended again. Errors are logged and alerted.
    ''' </summary>
    Protected Overrides Sub AniadirDesdeTabla(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim Errormsg As String = String.Empty
        Try
            'Añadimos una fila vacia en la base de datos antes de añadir formularios 
            Dim Conf As Boolean = False

            If Me.CampoForm.ModoInsercionNuevosRegistros = eCampoFormularioModoInsercionNuevosRegistros.Al_Pulsar_Botón Then
                Dim MensajeParaGuardar As String = ""
                If Me.Datoform.DatoFormulario IsNot Nothing Then
                    ' The parent id is copied onto the child data before the empty record is
                    ' inserted.
                    Me.Datoform.DatoFormulario.IdRegistroDatosPadre = Me.Datoform.IdRegistroDatos
                End If
                If Not Me.Datoform.InsertarNuevoRegistroVacio(Me.CampoForm, Errormsg) Then
                    MiAlert("Error:cControlCampoFormularioEditable.AniadirDesdeTabla[" & Me.NombreControl & "]" & vbCrLf & Errormsg, eTiposDeAlert.Advertencia)
                    Exit Sub
                End If
                Me.HdIdSel.Value = Me.Datoform.DatoFormulario.IdRegistroDatos.ToString
                Me.EdicionrowInfo.IdRowEditandose = Me.Datoform.DatoFormulario.IdRegistroDatos.ToString()
                Me.EdicionrowInfo.EditandoUnRegistroNuevo = True
                Conf = True
            Else
                Me.HdIdSel.Value = String.Empty
                Me.EdicionrowInfo.IdRowEditandose = String.Empty
                Me.EdicionrowInfo.EditandoUnRegistroNuevo = True
            End If

            Dim pFomularioAcolumnas As cCatalogFormulario_ParaTabla = DirectCast(Me.CampoForm.AniadirFormularioParaInsert(Me.Datoform.DatoFormulario.IdRegistroDatos.ToString, Conf), cCatalogFormulario_ParaTabla)
            If pFomularioAcolumnas Is Nothing Then
                Exit Sub
            End If

            Dim NewControformularioFilaEditable = New cControlFormularioCampoformularioEditable(Me.pPag, pFomularioAcolumnas, Me, Me.Ref2HiddenControlTouch)

            ' Setting this hidden field to "1" marks the page as changed.
            If Not Me.Ref2HiddenControlTouch Is Nothing Then
                Me.Ref2HiddenControlTouch.Value = "1"
            End If

            If Not Me.ControlesFormularioPorRow.Contains(Me.EdicionrowInfo.IdRowEditandose) Then Me.ControlesFormularioPorRow.Add(NewControformularioFilaEditable, Me.EdicionrowInfo.IdRowEditandose)

            Me.pFormularioRowActual = NewControformularioFilaEditable
            Dim NivelDeAgrupacion As Integer = Me.CampoForm.NivelDeAgrupacion 'Obtenemos el nivel de agrupación
            ' Same grouping-level clamp as in CrearTabla, so the new row skips the same grouping
            ' columns as the existing rows.
            If Me.pRec_Columnas.Count <= NivelDeAgrupacion + 1 Then
                NivelDeAgrupacion = Me.pRec_Columnas.Count - 1
                If NivelDeAgrupacion < 0 Then NivelDeAgrupacion = 0
            End If

            Dim TRModificar As TableRow = Nothing


            'Creamos la linead e datos
            TRModificar = pCrearRowDeDeAniadorNuevosDatos(True, Me.EdicionrowInfo.IdRowEditandose, Me.pRec_PermitirEditar, Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, NivelDeAgrupacion, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, Me.pFormularioRowActual)

            Me.MiTablaDatos.Rows.Add(TRModificar)
            Me.MiTablaDatos.Rows.Remove(Me.TRFinal_NuevoRegistro)
            ' The return value is not needed: the method rebuilds TRFinal_NuevoRegistro in place.
            ' Because a new row is now open, the link it builds is the save-and-add variant.
            Me.Crear_Link_AniadirEnTabla(Me.MiTablaDatos.Rows(0).Cells.Count)
            Me.EstoyEditandoUnNuevoRegistro_Cambiarcontroles_Ya_Creados()
            Me.MiTablaDatos.Rows.Add(Me.TRFinal_NuevoRegistro)
            Me.pContRowsMostrados = Me.pContRowsMostrados + 1
            ' Tells the scroll-keeping fields to jump to the bottom, where the new row was placed.
            If Not Me.HdScrollVValue Is Nothing Then Me.HdScrollVValue.Value = "bottom"

            Me.CrearDivGetFormNuevo()

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoFormularioEditable.AniadirDesdeTabla[" & Me.NombreControl & "]", Me.pPag)
        End Try
    End Sub
    ''' <summary>
    ''' Reuses the single TRFinal_NuevoRegistro row, clearing its cells so repeated calls never
    ''' stack cells. While a new row is open the link saves it and starts another; otherwise it only
    ''' starts adding. Both links show the same text but have different ids and handlers.
    ''' </summary>
    Protected Overrides Function Crear_Link_AniadirEnTabla(ByVal colspan As Integer) As System.Web.UI.WebControls.TableRow
        Dim MiTC As New TableCell
        MiTC.ColumnSpan = colspan
        Me.TRFinal_NuevoRegistro.Cells.Clear()
        Me.TRFinal_NuevoRegistro.Cells.Add(MiTC)

        Me.TRFinal_NuevoRegistro.CssClass = " PWTableRowNuevoRegistro "
        If Me.EstoyEditandoUnNuevoRegistro Then
            Dim Boton As New LinkButton
            Boton.Text = Me.MiCom.GetWord("¬Nuevo registro") & "... "
            Boton.CssClass = " text-links PWLink "
            Boton.ID = CAMPOFORM_LBGUARDARYANIADIRNUEVO & Me.NombreControlUnico
            AddHandler Boton.Click, AddressOf Me.BTGuardarNuevoRegistroYAniadirNuevo_Click
            MiTC.Controls.Add(Boton)
        Else
            Dim Boton As New LinkButton
            Boton.Text = Me.MiCom.GetWord("¬Nuevo registro") & "... "
            Boton.CssClass = " text-links PWLink "
            Boton.ID = CAMPOFORM_LBANIADIR & Me.NombreControlUnico
            AddHandler Boton.Click, AddressOf Me.BTaniadirDesdeTabla_Click
            MiTC.Controls.Add(Boton)
        End If

        MiTC.HorizontalAlign = HorizontalAlign.Left


        Return Me.TRFinal_NuevoRegistro
    End Function
    ''' <summary>
    ''' The table is refreshed whether or not the save succeeded, so any alert is shown over a
    ''' rebuilt grid.
    ''' </summary>
    Protected Sub BTGuardarNuevoRegistro_Click(ByVal sender As Object, ByVal e As EventArgs)
        Call pGuardarNuevoRegistro_()
        Me.RefrescarTabla(False)
    End Sub
    Protected Sub BTGuardarNuevoRegistroYAniadirNuevo_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A second new row is opened only after the first was actually stored. The refresh runs
        ' either way.
        If pGuardarNuevoRegistro_() Then
            'Se ha guardado el insert.
            Me.AniadirDesdeTabla(sender, Nothing)
        End If
        Me.RefrescarTabla(False)
    End Sub
    ''' <summary>
    ''' Adapts the image-button click signature to the save-and-add handler.
    ''' </summary>
    Protected Sub BTGuardarNuevoRegistroYAniadirNuevo_Click2(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        BTGuardarNuevoRegistroYAniadirNuevo_Click(sender, Nothing)
    End Sub
    ''' <summary>
    ''' Runs Web2Form on every row form. Because And does not short-circuit, later rows still
    ''' receive their posted values after an earlier one fails. The shared message is appended to
    ''' Msg: an empty Msg becomes the message, and "A" becomes "A", a newline, then the message. It
    ''' returns True only if every row succeeded.
    ''' </summary>
    Protected Function CampoFormEditable2forms(ByRef Msg As String) As Boolean
        Dim auxmsj As String = ""
        Dim aux As Boolean = True
        For Each ControlFomularios As cControlFormularioCampoformularioEditable In Me.ControlesFormularioPorRow
            Dim Id As String = ControlFomularios.Id
            aux = aux And ControlFomularios.Web2Form(auxmsj)
        Next
        Msg = IIf(Me.pBaseDeDatos.IsNull(Msg), auxmsj, Msg & vbCrLf & auxmsj)
        Return aux
    End Function
    ''' <summary>
    ''' Saves the row being edited. An empty edited id maps to the unsaved row under the empty key.
    ''' If no such row form exists, there is nothing to save and it returns True. After a successful
    ''' save it drops the insert catalog and the row form and clears pFormularioRowActual. After a
    ''' failed save the form's id is reset to empty. An alert shows any message, and the result is
    ''' True only when the save went through.
    ''' </summary>
    Protected Function pGuardarNuevoRegistro_() As Boolean
        If Me.ControlesFormularioPorRow Is Nothing Then Return True
        Dim auxMsn As String = String.Empty
        Dim auxIdFormularioEditado As String = String.Empty
        If Me.EdicionrowInfo.EditandoUnRegistro And Not Me.pBaseDeDatos.IsNull(Me.EdicionrowInfo.IdRowEditandose) Then
            auxIdFormularioEditado = Me.EdicionrowInfo.IdRowEditandose
        End If

        If Not Me.ControlesFormularioPorRow.Contains(auxIdFormularioEditado) Then
            Return True
        End If

        Dim cf As cControlFormularioCampoformularioEditable = DirectCast(Me.ControlesFormularioPorRow(auxIdFormularioEditado), cControlFormularioCampoformularioEditable)

        Me.CampoFormEditable2forms(auxMsn)
        Dim Reasignarid As Boolean = False

        ' The new-record flag passed to validation is True exactly when the edited id is empty.
        If cf.ValidarFormulario(auxMsn, False, Me.pBaseDeDatos.IsNull(auxIdFormularioEditado), True) Then
            'Se guarda el formulario.
            Reasignarid = cf.Formulario.GuardarValoresDelFormulario_(auxIdFormularioEditado, auxMsn, False, False, False, False, True, Me.CampoForm.NombreCampoPadreId, cf.Formulario.IdRegistroDatosPadre, False, False, True)

            If Reasignarid Then
                Me.CampoForm.QuitarFormularioParaInsert()
                Me.ControlesFormularioPorRow.Remove(auxIdFormularioEditado)
                'Para que se genere el control después de insertar correctamente
                Me.pFormularioRowActual = Nothing
            Else
                cf.Formulario.IdRegistroDatos = String.Empty
            End If

        End If
        If Not Reasignarid And Not Me.pBaseDeDatos.IsNull(auxMsn) Then
            cUtilMisc.MensajeAlert(New cCIBException(auxMsn), Me.MiCom, "pGuardarNuevoRegistro_", eTiposDeAlert.Advertencia, Me.pPag)
        End If

        Return Reasignarid

    End Function
    ''' <summary>
    ''' The record id is the button id with its prefix removed. For example, the prefix and control
    ''' name followed by "_42" yields "42". An empty id means the unsaved new row: its values are
    ''' pulled, the insert catalog and row form are dropped, and the table is refreshed with nothing
    ''' deleted from storage. Other ids go to the base delete. The sender must be a Button, or the
    ''' cast throws and the error is logged and alerted.
    ''' </summary>
    Protected Overrides Sub Eliminar_DesdeTabla(ByVal sender As Object)
        Try

            Dim sid As String = DirectCast(sender, System.Web.UI.WebControls.Button).ID.Replace("CAMPOFORM_BTELIMINARDESDETAB" & Me.NombreControlUnico & "_", "")
            If Me.pBaseDeDatos.IsNull(sid) Then
                Dim auxMsn As String = String.Empty
                Me.CampoFormEditable2forms(auxMsn)
                Me.CampoForm.QuitarFormularioParaInsert()
                Me.ControlesFormularioPorRow.Remove("")
                'Para que se genere el control después de eliminar la row
                Me.pFormularioRowActual = Nothing
                Me.RefrescarTabla(False)
            Else
                MyBase.Eliminar_DesdeTabla(sender)
            End If
            Exit Sub
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "cControlCampoFormulario.BTeliminar2_Click[" & Me.NombreControl & "]", Me.pPag)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' While a new row is open, the top add button is switched from plain adding to save-and-add.
    ''' Removing a handler that is not attached has no effect, so repeated calls do not fail.
    ''' </summary>
    Protected Sub EstoyEditandoUnNuevoRegistro_Cambiarcontroles_Ya_Creados()
        If EstoyEditandoUnNuevoRegistro Then
            'Si es un nuevo registros cambiamos el click del link inicio
            RemoveHandler Me.BTAniadirDesdeTabla.Click, AddressOf Me.BTaniadirDesdeTabla_Click_img
            AddHandler Me.BTAniadirDesdeTabla.Click, AddressOf Me.BTGuardarNuevoRegistroYAniadirNuevo_Click2
        End If
    End Sub
    ''' <summary>
    ''' True when an unsaved row exists under the empty key, or when the new-record flag is set and
    ''' its row form is still present. Or evaluates both sides.
    ''' </summary>
    Public ReadOnly Property EstoyEditandoUnNuevoRegistro() As Boolean
        Get
            Return Me.ControlesFormularioPorRow.Contains("") Or
            (Me.EdicionrowInfo.EditandoUnRegistroNuevo And Me.ControlesFormularioPorRow.Contains(Me.EdicionrowInfo.IdRowEditandose))
        End Get
    End Property
    ''' <summary>
    ''' A record without a row form is reported as deleted with nothing done. Otherwise ConBajas
    ''' chooses DarDeBajaRegistroDelFormulario over EliminarRegistroDelFormulario.
    ''' </summary>
    Protected Overrides Function pAuxEliminarRegistro(ByVal Idregistro As String, ByRef Mensaje As String) As Boolean
        Dim auxBreturn As Boolean = False
        If Not Me.ControlesFormularioPorRow.Contains(Idregistro) Then
            Return True
        End If
        Dim controlFormulario As cControlFormularioCampoformularioEditable = DirectCast(Me.ControlesFormularioPorRow(Idregistro), cControlFormularioCampoformularioEditable)
        If Me.CampoForm.ConBajas Then
            auxBreturn = controlFormulario.Formulario.DarDeBajaRegistroDelFormulario(Idregistro, Mensaje, True)
        Else
            auxBreturn = controlFormulario.Formulario.EliminarRegistroDelFormulario(Idregistro, Mensaje, True)
        End If
        Return auxBreturn

    End Function
    ''' <summary>
    ''' Any earlier div with the same id is removed before DivGetForm is added again, so repeated
    ''' calls from CrearTabla and AniadirDesdeTabla keep a single div holding the current collector
    ''' script.
    ''' </summary>
    Protected Sub CrearDivGetFormNuevo()
        Dim IdCF As String = "DIVGETFORM_" & Me.NombreControlUnico
        Dim DivB As HtmlGenericControl = DirectCast(cUtilMisc.MyFindControl(Me.DivContenedorTabla, IdCF), HtmlGenericControl)
        If Not DivB Is Nothing Then Me.DivContenedorTabla.Controls.Remove(DivB)
        Me.DivGetForm.ID = IdCF
        Me.DivContenedorTabla.Controls.Add(Me.DivGetForm)
        Me.DivGetForm.Controls.Add(cUtilMisc.fAux_Script(Me.ControlCalculo_JsParaAjax_Campoform))
    End Sub
    Private Sub AddBtnEjecutarResultadoCalculo()
    End Sub


#End Region

End Class
