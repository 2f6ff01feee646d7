' Sizes the container, table divs and embedded form of a table-based form field, and builds the
' rows of its HTML table. In responsive mode the divs get fluid widths (100%, optional min/max)
' and no fixed height; otherwise they get pixel sizes derived from ControlWidth and ControlHeight
' plus small offsets. InicializarControlTabla creates DivContenedorTabla and MiTablaDatos and
' loads pSel and pRec_Columnas; ComprobarAgrupacion, InicializarPaginacion, EjecutarAgrupacion and
' the row helpers read those fields, so it has to run first. Paging builds a menu over pSel, and
' IrAUnaPagina saves any expanded accordion form before it changes page and refreshes the table.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data
Imports _Apunte
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cFechaHora
Imports _Apunte.cDatoProcesoFormulario
Imports _Apunte.cDatoProceso
Imports cUtilMisc
Imports _Comunes.cCorreo


Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal


    ''' <summary>
    ''' Responsive mode makes the container fluid and applies min/max widths from the advanced
    ''' properties "minwidth_px"/"maxwidth_px". Otherwise the container gets a fixed pixel height
    ''' and a width of ControlWidth + 16, or a min-width of that value when horizontal expansion is
    ''' on. For example, ControlWidth 300 gives "316px".
    ''' </summary>
    Public Overrides Sub DimensionarControl()
        If pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive Then
            Dim lMinWidth, lMaxWidth As Integer

            ' The -1 default marks a property that is not set. Only values above zero are written
            ' to the styles below, so zero or negative values leave the width unconstrained.
            lMinWidth = CampoForm.PropiedadesAvanzadas.ItemValueInt("minwidth_px", -1)
            lMaxWidth = CampoForm.PropiedadesAvanzadas.ItemValueInt("maxwidth_px", -1)

            Contenedor.Style("overflow") = "visible"
            Contenedor.Style.Remove("height")
            Contenedor.Style("width") = "100%"
            With (Contenedor.Attributes)
                ' Appending keeps any classes already on the container instead of replacing them.
                .Item("class") &= " RowContenedorTabla "
            End With

            If lMinWidth > 0 Then
                Contenedor.Style("min-width") = lMinWidth & "px"
            End If
            If lMaxWidth > 0 Then
                Contenedor.Style("max-width") = lMaxWidth & "px"
            End If
            ' These divs are created elsewhere (DivContenedorTabla in InicializarControlTabla) and
            ' may not exist yet, so each one is checked before its fixed height is removed.
            If DivTablaDatos IsNot Nothing Then
                DivTablaDatos.Style.Remove("height")
            End If
            If DivContenedorTabla IsNot Nothing Then
                DivContenedorTabla.Style.Remove("height")
                If lMinWidth > 0 Then
                    DivContenedorTabla.Style("min-width") = lMinWidth & "px"
                End If
                If lMaxWidth > 0 Then
                    DivContenedorTabla.Style("max-width") = lMaxWidth & "px"
                End If
            End If
            DimensionarTablaResponsiveXJavascript()
        Else

            Contenedor.Style("overflow") = "visible"
            Contenedor.Style("height") = Me.ControlHeight & "px"

            If CampoForm.ExpandirALoAncho Then
                ' The addition is evaluated before the string concatenation, so ControlWidth 300
                ' yields "316px" rather than "30016px".
                Contenedor.Style("min-width") = Me.ControlWidth + 16 & "px"
            Else
                Contenedor.Style("width") = Me.ControlWidth + 16 & "px"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sets the table div sizes. Responsive mode gives both divs 100% width. In fixed mode, with
    ''' ControlHeight 200 and paging, DivTablaDatos gets 202 + MARGEN_PAGINADOR px and
    ''' DivContenedorTabla gets 200px, as height or min-height. In fixed mode the DivContenedorTabla
    ''' field is styled, not the DivContenedorTablaCreado argument.
    ''' </summary>
    Public Overridable Sub DimensionarTabla(ByVal DivContenedorTablaCreado As HtmlControls.HtmlControl, ByVal ConMenuDePaginacion As Boolean)

        If pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive Then
            DivTablaDatos.Style("width") = "100%"
            DivContenedorTablaCreado.Style("width") = "100%"
        Else

            Dim Pag As Integer = 0
            If ConMenuDePaginacion Then
                Pag = MARGEN_PAGINADOR

            End If
            ' With vertical expansion the heights become minimums, so the divs can grow with their
            ' content.
            Dim StyleExpansionVertical As String = "height"
            If CampoForm.ExpandirALoAlto Then
                StyleExpansionVertical = "min-height"
            End If
            DivTablaDatos.Style("overflow") = "visible"
            DivTablaDatos.Style(StyleExpansionVertical) = CStr(Me.ControlHeight + 2 + Pag) & "px"

            DivContenedorTabla.Style(StyleExpansionVertical) = CStr(Me.ControlHeight) & "px"

            ' Horizontal expansion uses min-widths and scrolls only vertically. Otherwise widths
            ' are fixed and the inner div scrolls both ways. ControlWidth 300 gives 302px for the
            ' data div and 301px for the container.
            If CampoForm.ExpandirALoAncho Then

                DivTablaDatos.Style("min-width") = CStr(Me.ControlWidth + 2) & "px"
                DivContenedorTabla.Style("min-width") = CStr(Me.ControlWidth + 1) & "px"
                DivContenedorTabla.Style("overflow-x") = "visible"
                DivContenedorTabla.Style("overflow-y") = "auto"
            Else
                DivTablaDatos.Style("width") = CStr(Me.ControlWidth + 2) & "px"
                DivContenedorTabla.Style("width") = CStr(Me.ControlWidth + 1) & "px"
                DivContenedorTabla.Style("overflow") = "auto"


            End If
        End If

    End Sub

    ''' <summary>
    ''' Does nothing until the form data exists. Responsive forms are tagged with a CSS class, laid
    ''' out by the responsive helper and returned from early, so none of the pixel logic below
    ''' applies to them. Non-responsive forms are sized here in accordion mode, or delegated to the
    ''' absolute-proportions helper in dialog mode.
    ''' </summary>
    Public Overrides Sub DimensionarYAniadirForm(ByVal ControlFormularioYBarra As HtmlControls.HtmlControl)


        If Datoform.DatoFormulario Is Nothing Then Exit Sub

        If Datoform.DatoFormulario.PA_Responsive Then 'REVISION FORMULARIOS RESPONSIVE

            Dim ncol As Integer
            With (ControlFormularioYBarra.Attributes)
                .Item("class") &= " PWFormularioModalResponsive "
            End With

            ncol = Datoform.DatoFormulario.ncol
            DimensionarYAniadirForm_Responsive(ControlFormularioYBarra, ncol)

            If Visualizar_Formulario_En_Modo_Acordeon_ Then
                ' In accordion mode the responsive form always fills the available width.
                DivForm.Style("width") = "100%"
            End If

            DivForm.Style("overflow") = "visible"
            Exit Sub

        End If



        If Visualizar_Formulario_En_Modo_Acordeon_ Then 'REGION ACORDEON
            ' The leading "" & turns the numeric sum into a string before "px" is added. A form
            ' width of 500 gives (500 + MARGEN_HORIZONTAL_FORMULARIO_AC)px.
            DivForm.Style("width") = "" & pControlFormulario.Anchoform + MARGEN_HORIZONTAL_FORMULARIO_AC & "px"
            ' When the control is wider than the form, the fixed width above is replaced so the
            ' form fills the control.
            If Me.ControlWidth > pControlFormulario.Anchoform Then DivForm.Style("width") = "100%"
            DivForm.Controls.Add(ControlFormularioYBarra)

        Else 'REGION DIALOGO

            DimensionarYAniadirForm_ProporcionesAbsolutas(ControlFormularioYBarra)

        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a menu was actually built, which needs a positive page size, a loaded
    ''' pSel and more rows than fit on one page. With page size 10 and exactly 10 rows it returns
    ''' False, and no menu is created. Exceptions are logged with the control name, and the function
    ''' then returns False.
    ''' </summary>
    Protected Overridable Function CrearMenuDePaginacion(ByVal MetodoAlIrAUnaPagina As CMenuDePaginacion_Base.DelIrAUnaPagina) As Boolean

        Try

            If Me.CampoForm.TamanioDePagina <= 0 Then Return False
            If pSel Is Nothing Then Return False
            If Me.CampoForm.TamanioDePagina >= pSel.Count Then Return False

            MiMenuDePaginacion = New CMenuDePaginacionCampoform(Me)

            MiMenuDePaginacion.ConstruirMenuDePaginacion(pSel, Me.CampoForm.NPagina, Me.CampoForm.PaginarVerTodos, Me.pPag)

            ' The menu gets the same width as the fixed-mode table div (ControlWidth + 2) so the
            ' two line up.
            MiMenuDePaginacion.Style("width") = CStr(Me.ControlWidth + 2) & "px"

            ' The menu keeps the caller's delegate and uses it as the handler for page changes.
            MiMenuDePaginacion.MetodoParaIrAUnaPagina = MetodoAlIrAUnaPagina


            Return True
        Catch ex As Exception
            AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearMenuDePaginacion[" & NombreControl & "]")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Moves to page P only when it differs from the current page. Any expanded accordion form is
    ''' saved first; if that save reports failure, the page number stays the same and the table is
    ''' not refreshed. Errors are logged and shown as an alert.
    ''' </summary>
    Protected Sub IrAUnaPagina(ByVal P As Integer)
        Try


            If Me.CampoFormulario Is Nothing Then Exit Sub

            If Me.CampoForm.NPagina <> P Then
                If GaurdarformularioAcordeonDesplegado(False) = False Then Exit Sub

                Me.CampoForm.NPagina = P
                ' NPagina must be updated before RefrescarTabla, because the refresh reads it to
                ' choose which rows to show.
                RefrescarTabla(True)

            End If

        Catch ex As Exception
            LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTOrder_Click[" & NombreControl & "]", Me.pPag, "Mybody")
        End Try


    End Sub

    ''' <summary>
    ''' Builds a new empty container div and table for a fresh render and loads the rows and columns
    ''' into pSel and pRec_Columnas. The table's CSS gets "PWHFix" when the header is fixed and
    ''' "count" when the group counter is enabled.
    ''' </summary>
    Protected Sub InicializarControlTabla(ByVal FijarCabecera As Boolean, ByRef ObtenerSoloColumnas As Boolean)

        Dim StyleExpansionVertical As String = "height"
        If CampoForm.ExpandirALoAlto Then
            StyleExpansionVertical = "min-height"
        End If
        DivTablaDatos.ID = "CAMPOFORM_DIVTABLADATOS" & NombreControlUnico

        DivContenedorTabla = New HtmlControls.HtmlGenericControl("div")
        DivContenedorTabla.ID = "CAMPOFORM_DIVCONTENEDORTABLA" & Me.NombreControlUnico
        ' DivGetForm is emptied and moved into the new container, together with the default-action
        ' button, so earlier form content does not survive a rebuild.
        DivGetForm.Controls.Clear()
        DivContenedorTabla.Controls.Add(DivGetForm)
        DivContenedorTabla.Controls.Add(CrearBTNAccionPorDefecto())
        DivContenedorTabla.Attributes("class") = " PWCaja PWCajaTabla  DivContenedorTabla "
        pRec_ColeccionDeCamposUtilizadosParaTabla = New Collection()
        MiTablaDatos = New Table

        MiTablaDatos.ID = "CAMPOFORM_TABLADATOS" & Me.NombreControlUnico
        MiTablaDatos.CssClass = " table table-condensed PWTable" & IIf(FijarCabecera, " PWHFix ", String.Empty) & IIf(Me.ExpandrirColapsarAgrupaciones_Contador, " count ", String.Empty)

        MiTablaDatos.CellPadding = 0
        MiTablaDatos.CellSpacing = 0

        ' Adding rows is turned off when only column definitions are loaded or when there is no
        ' parent record id to attach new rows to.
        If pRec_PermitirAniadir And ObtenerSoloColumnas Then pRec_PermitirAniadir = False
        If pRec_PermitirAniadir And IsNull(Datoform.IdRegistroDatos) Then pRec_PermitirAniadir = False

        pSel = CampoForm.ObtenerRowsParaMostrarTabla_(Datoform.IdRegistroDatos, ObtenerSoloColumnas, ptxtSql, 0)

        pRec_Columnas = pPrepararColumnas()

    End Sub

    Protected Sub ComprobarSeleccionados(ByVal Sololectura As Boolean)

        ' The condition reduces to PermitirEditar Or Not Sololectura. When it holds, the control's
        ' own selection mode is used; otherwise PorDefecto is used, which turns selecting off.
        pRec_ModoSelecion = CInt(IIf(pRec_PermitirEditar Or (Not pRec_PermitirEditar And Not Sololectura), Me.ModoSeleccion, eCampoFormularioModoSeleccion.PorDefecto))



        pRec_PermitirSeleccionar = Not pRec_ModoSelecion = eCampoFormularioModoSeleccion.PorDefecto
        ' Viewing depends only on ModoSeleccion, so selections can still be shown when read-only
        ' mode stops the user from changing them.
        pRec_VerSeleccion = Not Me.ModoSeleccion = eCampoFormularioModoSeleccion.PorDefecto

        If pRec_VerSeleccion Then
            ' The selected list is reloaded only when the helper reports that a refresh is needed;
            ' when selection is not shown it is cleared.
            If pAux_ActualizarSeleccionados() Then
                Datoform.Seleccionados = CampoForm.ObtenerSeleccionados(Datoform.IdRegistroDatos)
            End If

        Else
            Datoform.Seleccionados = Nothing
        End If
    End Sub

#Region "AGRUPACIONES"
    ''' <summary>
    ''' Clamps the grouping level to at most the column count minus one, and to zero when there are
    ''' no columns. With 3 columns, a level of 5 becomes 2; with 4 columns, a level of 2 is kept. It
    ''' also rewinds pSel to the first row, so row iteration can start straight after this call.
    ''' </summary>
    Protected Function ComprobarAgrupacion() As Integer
        Dim NivelDeAgrupacion As Integer

        NivelDeAgrupacion = Me.CampoForm.NivelDeAgrupacion

        If Not (Me.pRec_Columnas.Count > NivelDeAgrupacion + 1) Then
            NivelDeAgrupacion = pRec_Columnas.Count - 1
            If NivelDeAgrupacion < 0 Then NivelDeAgrupacion = 0
        End If

        Me.pSel.MoveFirst()

        Return NivelDeAgrupacion
    End Function

    Protected Sub EjecutarAgrupacion(ByRef NivelDeAgrupacion As Integer, ByRef ValordeAgrupamientoActual As String, ByRef IndiceAgrupacionActual As Integer, ByRef Agrupaciones As ArrayList, _
                                     ByRef NuevaAgrupacion As Boolean, ByRef Par As Boolean, ByRef ContadorAgrupaciones() As Integer, ByVal SoloLectura As Boolean, ByVal Id As String, _
                                     ByRef TH As TableHeaderRow, ByVal __ExpandCollapse As Boolean, ByVal __ExpandCollapseLevel As Integer, ByVal PrimeraAgrupacionDeLaTabla As Boolean, _
                                     ByRef CssGRHidden As String)

        Dim CssHiddenElements As String
        Dim CssHiddenChilds As String
        Dim CssExpadGroup As String
        Dim I As Integer
        Dim IEl As Integer
        Dim IRel As Integer
        Dim ValorAgrupamiento As String

        Dim IgnorarCeldas As Integer
        Dim TagAgrupacion As String
        Dim Row2 As TableRow
        Dim CellSpan As TableCell
        Dim Span As HtmlControls.HtmlGenericControl
        Dim CssControlPadre As String
        Dim SelectorDeCssDeLosAgrupadosComoPadre As String
        Dim IControlPadre As Integer
        Dim ISelectorDeCssDeLosAgrupadosComoPadre As Integer


        ' On the first call, Agrupaciones gets one Nothing slot per level. That forces a group
        ' change on the first row.
        If NivelDeAgrupacion > 0 And ValordeAgrupamientoActual Is Nothing Then
            'vamos a rellenarla la primera vez
            'pero al no estar ordenada la primera columna agrupará según se muestre

            IndiceAgrupacionActual = NivelDeAgrupacion

            ValordeAgrupamientoActual = Nothing
            For IE As Integer = 1 To NivelDeAgrupacion
                Agrupaciones.Add(Nothing)
            Next
        End If

        For I = 1 To NivelDeAgrupacion 'comprobar el cambio
            If pSel.Campo(I).ToString <> Agrupaciones(I - 1) Or Agrupaciones(I - 1) Is Nothing Then
                NuevaAgrupacion = True
                IndiceAgrupacionActual = I

                ValordeAgrupamientoActual = pSel.Campo(I).ToString
                Agrupaciones(IndiceAgrupacionActual - 1) = ValordeAgrupamientoActual

                ' Deeper levels take the row's current values so the next row is compared against
                ' them.
                For IEl = IndiceAgrupacionActual + 1 To NivelDeAgrupacion
                    'el resto inferior a la agrupación se inicializa
                    Agrupaciones(IEl - 1) = pSel.Campo(IEl).ToString
                Next
                Exit For
            End If
        Next

        CssExpadGroup = String.Empty

        CssHiddenChilds = String.Empty
        CssHiddenElements = String.Empty
        If NuevaAgrupacion Then

            TagAgrupacion = String.Empty


            NuevaAgrupacion = False

            ' Par is set back to False whenever a new group starts.
            Par = False

            'comprobar cuantas agrupaciones nuevas Hay
            'reset preceding contadores
            For IRel = IndiceAgrupacionActual + 1 To NivelDeAgrupacion
                ContadorAgrupaciones(IRel - 1) = 0
            Next

            ' Levels above the changed one that are at or beyond the expand/collapse level
            ' contribute "hiddenEl", so their rows start collapsed.
            For IEl = 1 To IndiceAgrupacionActual - 1
                CssHiddenChilds = CssHiddenChilds & IIf(IEl >= __ExpandCollapseLevel, " hiddenEl ", String.Empty)
            Next

            'pasos, buscar ultimo contador no nulo, incrementar ese contado, crear classes adicionales para ese elemento y para los subelementos y ... crearlos

            For IEl = IndiceAgrupacionActual To NivelDeAgrupacion
                'la idea es que lo inserte DESCONTANDO en número de columnas (IgnorarCeldas)

                'valor de cada una de las columnas agrupadas
                ValorAgrupamiento = "Level=" & IEl

                ' Builds a key such as "Level=2[A][Y]" from every value down to this level. Its
                ' hash becomes data-identifgr, with a minus sign turned into "N" (a hash of -123
                ' gives "GRN123").
                For IRel = 0 To IEl - 1
                    ValorAgrupamiento = ValorAgrupamiento & "[" & Agrupaciones(IRel) & "]"
                Next

                ContadorAgrupaciones(IEl - 1) += 1

                TagAgrupacion = TagAgrupacion & "[" & Agrupaciones(IEl - 1) & "]"


                CssExpadGroup = CssExpadGroup & "G" & IEl

                IgnorarCeldas = pSel.DataTable.Columns.Count - IEl
                Row2 = New TableRow()

                MiTablaDatos.Rows.Add(Row2)

                Row2.CssClass = " PWTableRowAgrupado " & IIf(SoloLectura, " PWTableRowDisabled ", String.Empty) & " collapseChilds expand "
                CellSpan = New TableCell()
                CellSpan.CssClass = " PWTableCellAgrupada  PWTableCellAgrupada" & IEl.ToString
                ' The group header cell spans every column of the header row.
                CellSpan.ColumnSpan = TH.Cells.Count
                Me.pRellenarCeldaAgrupada(CellSpan, Id, pSel.DataTable.Columns(IEl))

                If __ExpandCollapse Then

                    'control padre
                    CssControlPadre = String.Empty
                    For IControlPadre = 0 To IEl - 2
                        CssControlPadre = CssControlPadre & " " & CssControlPadre & "G" & ContadorAgrupaciones(IControlPadre)
                    Next
                    Row2.CssClass &= CssControlPadre & IIf(IEl >= __ExpandCollapseLevel, " hiddenChilds ", String.Empty) & CssHiddenChilds


                    CssHiddenChilds &= IIf(IEl >= __ExpandCollapseLevel, " hiddenEl ", String.Empty)
                    'busqueda



                    SelectorDeCssDeLosAgrupadosComoPadre = String.Empty

                    ' data-controla joins the counters of this level and its parents; counters
                    ' [2,3] at level 2 give "G2G3".
                    For ISelectorDeCssDeLosAgrupadosComoPadre = 0 To IEl - 1
                        SelectorDeCssDeLosAgrupadosComoPadre = SelectorDeCssDeLosAgrupadosComoPadre & "G" & ContadorAgrupaciones(ISelectorDeCssDeLosAgrupadosComoPadre)
                    Next

                    Row2.Attributes("data-controla") = SelectorDeCssDeLosAgrupadosComoPadre
                    Row2.Attributes("data-identifgr") = "GR" & ValorAgrupamiento.GetHashCode.ToString.Replace("-", "N")
                    Row2.Attributes("data-comp") = NombreControlUnico

                    Span = New HtmlControls.HtmlGenericControl("span")
                    Span.Attributes("class") = "pull-left"
                    Span.InnerHtml = "<span class='caret'></span>"

                    CellSpan.Controls.AddAt(0, Span)
                End If

                ' A null grouping value at the first group of the table hides that header row.
                If PrimeraAgrupacionDeLaTabla And IsNull(CStr(Agrupaciones(IEl - 1))) Then
                    'si la primera fila de la tabla viene con valor null: ocultamos el row!
                    Row2.Style("display") = "none"
                End If

                Row2.Cells.Add(CellSpan)


            Next
            PrimeraAgrupacionDeLaTabla = False
            ' Passes the accumulated hidden classes back to the caller, to apply to the data rows
            ' of the new group.
            CssGRHidden = CssHiddenChilds
        Else
            CssGRHidden = CssGRHidden
        End If

    End Sub

    Protected Sub MostrarCabecera(ByVal auxocultarCabecera As Boolean, ByRef FijarCabecera As Boolean, ByRef TH As TableHeaderRow)
        ' A hidden header cannot be fixed, so the "PWHFix" class is removed and the ByRef flag is
        ' cleared for the caller. The floating header is built only when the header is still
        ' fixed.
        If auxocultarCabecera Or Not Me.CampoForm.MostrarCabecera Then
            MiTablaDatos.CssClass = MiTablaDatos.CssClass.Replace(" PWHFix ".Trim, String.Empty)
            MiTablaDatos.CssClass &= " PWTableHeaderOculta "

            FijarCabecera = False
        End If

        If FijarCabecera Then
            Me.pCrearCabeceraFlotante(MiTablaDatos, TH, pRec_PermitirEditar)
        End If

    End Sub

    ''' <summary>
    ''' Only applies when paging is on. A negative page becomes 1, and a page past PageCount falls
    ''' back to 1 (page 7 of 5 becomes 1). Page 0 leaves pSel's current page as it is.
    ''' </summary>
    Protected Sub InicializarPaginacion()
        If Me.CampoForm.TamanioDePagina > 0 Then
            Me.CampoForm.NPagina = IIf(Me.CampoForm.NPagina < 0, 1, Me.CampoForm.NPagina)
            If Me.CampoForm.NPagina > pSel.PageCount Then Me.CampoForm.NPagina = 1
            If Me.CampoForm.NPagina > 0 Then pSel.AbsolutePage = Me.CampoForm.NPagina
        End If
    End Sub

    ''' <summary>
    ''' Moves the last data cell of TR into a new row below it, so long content gets its own
    ''' full-width line. The cell keeps only its text-align style. The new row copies TR's classes
    ''' (plus "extends"), click handler and cursor, and takes an ID derived from TR's ID.
    ''' </summary>
    Protected Sub TratamientoUltimaCelda(ByRef TR As TableRow, ByVal IndiceDeUltimaColumnaDeDatos As Integer)
        Dim Cell As TableCell
        Dim TR2 As TableRow
        Dim Estilo As String


        Cell = TR.Cells(IndiceDeUltimaColumnaDeDatos)

        TR.Cells.Remove(Cell)

        TR2 = New TableRow()

        Estilo = Cell.Style("text-align")


        Cell.Style.Clear()

        Cell.Style("text-align") = Estilo
        ' The span is taken after the removal, so a row of 5 cells gives a span of 4.
        Cell.ColumnSpan = TR.Cells.Count
        TR2.Cells.Add(Cell)

        MiTablaDatos.Rows.Add(TR2)
        TR2.ID = TR.ID.Replace(CAMPOFORM_TR_, "CAMPOFORM_TR2_")

        TR2.CssClass = TR.CssClass & " extends "

        TR2.Attributes("onclick") = TR.Attributes("onclick")
        TR2.Style("cursor") = TR.Style("cursor")

    End Sub

#End Region

    ''' <summary>
    ''' Adds a hidden full-width row below the data row for the accordion form. When the
    ''' configuration allows it and nothing is being edited, the first row is chosen for editing by
    ''' default. If this row is the one being edited, the form is built into it, expanded and
    ''' followed by the script for ajax calculations.
    ''' </summary>
    Protected Overridable Sub ConstruirAcordeon(ByRef TR As TableRow, ByRef Se_Ha_Expandido_El_Acordeon As Boolean, ByVal Id As String)
        Dim TRAcordeon As TableRow
        Dim TDAcordeon As TableCell

        TRAcordeon = New TableRow()
        TDAcordeon = New TableCell()

        TRAcordeon.Style("display") = "none"
        TRAcordeon.Style("clear") = "both"
        TRAcordeon.Attributes("class") = " PWformularioAC_Row "
        TRAcordeon.ID = CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & Id2strParaId(Id)
        TDAcordeon.ColumnSpan = TR.Cells.Count
        TDAcordeon.ID = CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & Id2strParaId(Id)

        TRAcordeon.Cells.Add(TDAcordeon)
        MiTablaDatos.Rows.Add(TRAcordeon)
        ' Default expansion needs no parent record id, no row already being edited, no new record
        ' being edited, the first-record flag still set and the configuration key enabled.
        ' Clearing the flag limits this to the first row that reaches this point.
        If IsNull(Datoform.DatoFormulario.IdRegistroDatos) _
                AndAlso IsNull(EdicionrowInfo.IdRowEditandose) _
                AndAlso EdicionrowInfo.EditarPrimerRegistroPorDefecto _
                AndAlso Not EdicionrowInfo.EditandoUnRegistroNuevo _
                AndAlso Me.MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_ACORDEONDEPLEGARXDEFECTO") Then

            'pendiente no conocer hasta aquí si debe estar desplegado por defecto hasta probar primero que tenga registros
            EdicionrowInfo.EditarPrimerRegistroPorDefecto = False
            EdicionrowInfo.IdRowEditandose = Id
            Me.HdIdSel.Value = strParaId2Id(Id)

            If Visualizar_Formulario_En_Modo_Acordeon_ Then
                'cargar datos del formulario de campoform
                Datoform.DatoFormulario.IdRegistroDatos = Id

                ' If the record fails to load, the editing state is cleared so the check below
                ' does not expand a row that has no data.
                If Not Datoform.DatoFormulario.CargarDatosDelformularioXId(HdIdSel.Value, False, False, False) Then
                    EdicionrowInfo.IdRowEditandose = String.Empty
                    Me.HdIdSel.Value = String.Empty
                    Datoform.DatoFormulario.IdRegistroDatos = String.Empty
                End If
            End If
        End If
        If Id = EdicionrowInfo.IdRowEditandose Then
            Dim StrCodigoJavascriptResperarAjax As String
            Dim NombreControlAntiguo As String

            NombreControlAntiguo = NombreControl

            Datoform.DatoFormulario.IdRegistroDatos = EdicionrowInfo.IdRowEditandose

            CrearForm(pSoloLectura, True)

            'ExpandirAcordeon
            ExpandirAcordeon(DivForm, Id, False)

            Se_Ha_Expandido_El_Acordeon = True
            StrCodigoJavascriptResperarAjax = Me.ControlCalculo_JsParaAjax_Campoform()

            DivGetForm.Controls.Add(cUtilMisc.fAux_Script(StrCodigoJavascriptResperarAjax))

        End If
    End Sub


    ''' <summary>
    ''' Adds a hidden, centred placeholder row whose content is filled later. Its row and cell IDs
    ''' are substituted into the hiding script template, and the result is appended to
    ''' pListaRowsConContenidoAsincrono.
    ''' </summary>
    Protected Overridable Sub ConstruccionHTMLAsincrono(ByVal id As String, ByVal NumCeldas As Integer)
        Dim TRAcordeon As TableRow
        Dim TDAcordeon As TableCell

        TRAcordeon = New TableRow()
        TDAcordeon = New TableCell()

        TRAcordeon.Style("display") = "none"
        TRAcordeon.HorizontalAlign = HorizontalAlign.Center
        TRAcordeon.ID = CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & Id2strParaId(id)
        TDAcordeon.ColumnSpan = NumCeldas
        TDAcordeon.HorizontalAlign = HorizontalAlign.Center
        TDAcordeon.ID = CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & Id2strParaId(id)

        TRAcordeon.Cells.Add(TDAcordeon)
        MiTablaDatos.Rows.Add(TRAcordeon)

        Dim KeyJsOcultacion As String

        ' The IDs are escaped as single-quoted JavaScript string parameters before they replace
        ' the placeholders.
        KeyJsOcultacion = fCampoform_Ocultar_contenidoAsincronoXRow.Replace("[SUSTITUIRIDROW]", cUtilCadena.Str2JavascriptParametro(TRAcordeon.ID, "'"))
        KeyJsOcultacion = KeyJsOcultacion.Replace("[SUSTITUIRIDCELL]", cUtilCadena.Str2JavascriptParametro(TDAcordeon.ID, "'"))
        pListaRowsConContenidoAsincrono.Append(KeyJsOcultacion)

    End Sub

End Class
