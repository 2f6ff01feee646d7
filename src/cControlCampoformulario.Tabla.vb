' Builds the grid view of a sub-form field as an ASP.NET table, one row per record of the pSel
' cursor, with grouping levels, paging, an optional accordion edit row, an add link and per-row
' design-element buttons. CrearTabla delegates to CrearTabla_NEW, which resets the shared pRec_
' permission flags and row counters, adds the header row first and then loops over pSel. For each
' record it calls EjecutarAgrupacion, pCrearRowDeDeDatos (which picks the tabs or the normal row
' layout) and, in normal layout, MostrarDatosRow. Row 0 of MiTablaDatos is always the header, and
' its cell count serves as the column span for every appended full-width row.
Imports System.Data
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Imports _Comunes.cUtilCadena

Imports _Apunte.cCatalogFormulario.eEstilotabs
Imports _Apunte.cDatoProceso

Imports cUtilMisc

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal


    'javascript que carga por Ajax el contenido asíncrono de una fila de la tabla.


    Protected Overridable Function CrearTabla_NEW(ByVal SoloLectura As Boolean, ByVal Ctrl As Control, Optional ByVal obtenerSeleccionados As Boolean = True) As Control

        ' Holds one value per grouping level; it is sized once the level count is known and is
        ' then read when building each row's CSS classes.
        Dim CSSVariosNivelesDeUnaTabla() As Integer = Nothing

        Dim ExpandirOcolapsar As Boolean
        Dim nivelDeExpandir As Integer

        Dim aNBControl As String = _Nombre
        Dim aVisible As Boolean = Visible
        Dim ListaDeCamposYaCargado As ArrayList

        ExpandirOcolapsar = ExpandrirColapsarAgrupaciones
        nivelDeExpandir = ExpandrirColapsarAgrupaciones_NivelXDefecto

        pRec_TablaCreada = True

        ' Comparison binds tighter than And, so this is (Not SoloLectura) And PermitidoBorrar; a
        ' read-only call turns off delete, add and edit alike.
        pRec_PermitirBorrar = SoloLectura = False And PermitidoBorrar
        pRec_PermitirAniadir = SoloLectura = False And PermitidoAniadir
        ' Keeps the add permission as computed here, so the warning row near the end depends on
        ' this original value even if pRec_PermitirAniadir changes during the build.
        pRec_EstabaPermitidoAniadir = pRec_PermitirAniadir
        pRec_PermitirEditar = SoloLectura = False And PermitidoEditar

        Dim DivContTabla As Control


        ' Decides whether the scroll-keeping hidden fields and fixed headers are created; the flag
        ' is used for initialisation, for the header and for FijarCabeceras at the end.
        Dim pCrearControlesParaMantenerPosicionScrollEnCampoFormularioTabla As Boolean = Not MiCom.EsExplorer9_O__Menor()


        ' Its text is substituted into the asynchronous loading script at the end, so it is
        ' recreated on every build to avoid carrying text over from a previous one.
        pListaRowsConContenidoAsincrono = New StringBuilder()


        Dim AlgunoConDatos As Boolean = False

        Try
            ' Stays False until the final step succeeds, so both the invisible early return and
            ' any exception leave the table marked as not created.
            pRec_TablaCreada = False

            DivTablaDatos = New HtmlGenericControl("div")


            ' An invisible field returns an empty div with no table, buttons or scripts.
            If Not Visible Then
                DivContTabla = DivTablaDatos
                Return DivContTabla
            End If

            ' True when the parent record has no id yet and its id is not omitted from the SQL
            ' columns; in that case a notice row saying records cannot be added is appended below
            ' the table.
            Dim aPermitirAniadirPorVaciadoDeDatos As Boolean = IsNull(Datoform.IdRegistroDatos) And Not CampoForm.AuxOmitirPadreIdEnSQLColumnas(Datoform.IdRegistroDatos)
            InicializarControlTabla(pCrearControlesParaMantenerPosicionScrollEnCampoFormularioTabla, aPermitirAniadirPorVaciadoDeDatos)


            ComprobarSeleccionados(SoloLectura)

            ' Counts only rows actually rendered on this page; it feeds the "shown / total"
            ' tooltip.
            pContRowsMostrados = 0

            Dim Par As Boolean = False


            If IsNothing(pRec_Columnas) = False Then

                ' Number of grouping levels; it decides how many leading data columns each row
                ' hides and how many group classes each row gets.
                Dim Agrupar As Integer = ComprobarAgrupacion()

                Dim PosicionID As Integer = 0
                Dim NumCols As Integer = 0


                Dim Cabecera As Boolean = False

                Dim TRCabera As TableHeaderRow


                TRCabera = pCrearCabecerasParacolumnas(pRec_PermitirBorrar, pRec_PermitirAniadir, pRec_VerSeleccion, pRec_PermitirSeleccionar, pRec_Columnas, pRec_ColeccionDeCamposUtilizadosParaTabla, Agrupar, PosicionID, Cabecera, NumCols)
                ' Setting TableSection makes ASP.NET render this row inside thead, and it stays at
                ' index 0 for the later column-count reads.
                TRCabera.TableSection = TableRowSection.TableHeader
                MiTablaDatos.Rows.Add(TRCabera)

                Dim campoid As String
                MostrarCabecera(Cabecera, pCrearControlesParaMantenerPosicionScrollEnCampoFormularioTabla, TRCabera)

                ' Name of the pSel column holding each record's id, falling back to "ID" when none
                ' is configured.
                campoid = CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas
                If IsNull(campoid) Then
                    campoid = "ID"
                End If
                'Id en el pSel de la columna que hace referencia al valor que forma los campos en el formulario.
                'ese valor es una tabla o una vista que dexde la BD se le ponde el mismo nomvre que al id del campoform.

                pListaIds = New ArrayList
                ListaDeCamposYaCargado = New ArrayList

                Dim TRActual As Integer
                Dim PrimeraFila As Boolean
                Dim PrimeraAgrupacion As Boolean
                Dim strId As String 'valor del identificador de la fila.
                Dim PalabraFila As String


                TRActual = 1
                PalabraFila = Nothing
                PrimeraFila = True
                PrimeraAgrupacion = True
                ' Paging is prepared before the loop because pAuxCondicionBucle decides when the
                ' loop stops.
                InicializarPaginacion()


                Dim RowDeditandose As Boolean
                RowDeditandose = False

                Dim StrClaseExtra As String
                StrClaseExtra = ""

                ' ReDim Preserve on Nothing just allocates, giving indices 0 to Agrupar; with
                ' Agrupar = 2 the array holds three integers, of which the class loop reads the
                ' first two.
                ReDim Preserve CSSVariosNivelesDeUnaTabla(Agrupar)

                ' Both branches of the body call pSel.MoveNext, so every pass advances the cursor
                ' and the loop cannot stall on one record.
                Do While pAuxCondicionBucle()

                    'Contamos (ejecutamos!!) la tabla caso de ser multiagrupada
                    strId = pSel.Campo(campoid).ToString

                    ' Runs for every record, including one that is then skipped as a duplicate, so
                    ' grouping state sees every record in order.
                    EjecutarAgrupacion(Agrupar, PalabraFila, TRActual, ListaDeCamposYaCargado, PrimeraFila, Par, CSSVariosNivelesDeUnaTabla, SoloLectura, strId, TRCabera, ExpandirOcolapsar, nivelDeExpandir, PrimeraAgrupacion, StrClaseExtra)

                    ' An id already in pListaIds produces no row; only the cursor moves on, and
                    ' Par, the row count and AlgunoConDatos stay unchanged.
                    If pListaIds.Contains(strId) = True Then
                        'Nunca deberíamos llegar aquí. Teóricamente si no existen registros duplicados no llegaremos a este punto.
                        pSel.MoveNext()
                    Else

                        ' The id is converted with Id2strParaId for use in control ids; the
                        ' normal-mode row builder converts it back with strParaId2Id.
                        Dim nuevoTR As TableRow = pCrearRowDeDeDatos(Id2strParaId(strId), Par, pRec_PermitirEditar, pRec_PermitirBorrar, pRec_PermitirAniadir, pRec_VerSeleccion, pRec_PermitirSeleccionar, Agrupar, pRec_Columnas, pRec_ColeccionDeCamposUtilizadosParaTabla, MiControlFormularioContenedor)

                        MiTablaDatos.Rows.Add(nuevoTR)

                        AlgunoConDatos = True

                        'por compatibilidad con css añadimos a la fila las clases de sus niveles de agrupación.
                        Dim StrClaseAgrupar As String = ""
                        Dim iCont As Integer
                        For iCont = 0 To Agrupar - 1
                            ' Each pass appends the accumulated text again plus the new level, so
                            ' levels 5 and 7 give " G5  G5G7", that is classes G5 and G5G7.
                            StrClaseAgrupar = StrClaseAgrupar & " " & StrClaseAgrupar & "G" & CSSVariosNivelesDeUnaTabla(iCont)
                        Next
                        nuevoTR.CssClass &= StrClaseAgrupar & StrClaseExtra

                        If NumCols > 1 Then ' añadimos el icono para expandir.
                            ' The last-cell treatment is applied only when the header reported
                            ' more than one column and RowLastColumn is set.
                            If RowLastColumn Then TratamientoUltimaCelda(nuevoTR, NumCols)
                        End If

                        If Me.Visualizar_Formulario_En_Modo_Acordeon_ Then

                            ' RowDeditandose is passed on every row and tested after the loop to
                            ' decide whether the edit state is kept.
                            ConstruirAcordeon(nuevoTR, RowDeditandose, strId)

                        End If

                        If Visualizar_HtmlAsincrono Then
                            ' The row's cell count is passed so the asynchronous content can be
                            ' sized to the row.
                            ConstruccionHTMLAsincrono(strId, nuevoTR.Cells.Count)
                        End If

                        pContRowsMostrados += 1

                        ' Toggled only for rendered rows, so the even/odd styling keeps
                        ' alternating when a duplicate is skipped.
                        Par = Not Par
                        pSel.MoveNext()
                    End If
                Loop

                ' In accordion mode, if none of the rows on this page is the one being edited, the
                ' edit state is dropped, unless a new record is being edited and adding is allowed.
                If Visualizar_Formulario_En_Modo_Acordeon_ AndAlso Not RowDeditandose AndAlso Not (pRec_PermitirAniadir AndAlso EdicionrowInfo.EditandoUnRegistroNuevo) Then
                    If Not IsNull(EdicionrowInfo.IdRowEditandose) Then
                        EdicionrowInfo.IdRowEditandose = String.Empty ' siempre dejamos de estar editando un registro o dejamos expandido un acoredon al cambiar de de valores en la tabla , de acuerdo con la nueva retabla
                    End If
                End If


                ' More than one row means something besides the header was added; only then does
                ' the header get the record-count tooltip.
                If MiTablaDatos.Rows.Count > 1 Then

                    Dim TRCabeceras As TableRow
                    TRCabeceras = MiTablaDatos.Rows(0)


                    If CampoForm.propiedadesAvanzadas.ItemValueBool("SUBTIPO_CFCONTADORDEREGISTROS_P9", False) Then
                        If pSel.PageCount <= 1 Then
                            ' With a single page only the total is shown, for example "12
                            ' Registros"; with several pages it shows rendered rows over the
                            ' total, for example "20 / 53".
                            fAux_set_tooltip(pPag, TRCabeceras, pSel.Count.ToString & " " & MiCom.GetWord(CampoForm.propiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), cUtilMisc.TooltipPosition.top)
                        Else
                            fAux_set_tooltip(pPag, TRCabeceras, pContRowsMostrados.ToString & " / " & pSel.Count.ToString & " " & MiCom.GetWord(CampoForm.propiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), cUtilMisc.TooltipPosition.top)
                        End If
                    End If

                End If

                If pRec_PermitirAniadir Then

                    If Me.Visualizar_Formulario_En_Modo_Acordeon_ Then

                        ' A hidden full-width row that the accordion expands to show the form for
                        ' a new record; its ids carry the new record's id only while one is being
                        ' edited.
                        Dim RowAcordeonADD As New TableRow()
                        Dim CellAcordeonADD As New TableCell()

                        RowAcordeonADD.Style("display") = "none"

                        RowAcordeonADD.ID = CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & If(EdicionrowInfo.EditandoUnRegistroNuevo, EdicionrowInfo.IdRowEditandose, String.Empty)
                        CellAcordeonADD.ColumnSpan = MiTablaDatos.Rows(0).Cells.Count
                        CellAcordeonADD.ID = CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & If(EdicionrowInfo.EditandoUnRegistroNuevo, EdicionrowInfo.IdRowEditandose, String.Empty)
                        RowAcordeonADD.Cells.Add(CellAcordeonADD)
                        MiTablaDatos.Rows.Add(RowAcordeonADD)


                        ' When no existing row matched but a new record is being edited, the form
                        ' is built for that id and its accordion is opened, so the user does not
                        ' lose the unsaved form.
                        If Not RowDeditandose AndAlso EdicionrowInfo.EditandoUnRegistroNuevo Then
                            Datoform.DatoFormulario.IdRegistroDatos = EdicionrowInfo.IdRowEditandose  'Decimos al campo que es el que recuperamos
                            CrearForm(pSoloLectura, True)
                            ExpandirAcordeon(DivForm, EdicionrowInfo.IdRowEditandose, True)   'Expandimos el primer div que es el que genera la validaicón de campos.
                            RowDeditandose = True
                        End If

                        If Not RowDeditandose Then
                            ' Otherwise any previous edit state is cleared, which collapses
                            ' whatever was open.
                            EdicionrowInfo.Limpiar() ' 'Esto hace minimizar el registro que estuviera en edicion
                        End If

                    End If

                    ' The add link row comes after the accordion row and spans all header columns.
                    MiTablaDatos.Rows.Add(Crear_Link_AniadirEnTabla(MiTablaDatos.Rows(0).Cells.Count))

                End If
                If aPermitirAniadirPorVaciadoDeDatos And pRec_EstabaPermitidoAniadir Then MiTablaDatos.Rows.Add(CrearTableRowAvisoNoSePuedenAniadirRegistros(MiTablaDatos.Rows(0).Cells.Count))

            Else
                ' Without column definitions only a single-cell notice is added, and only when the
                ' parent record has no id.
                If IsNull(Datoform.IdRegistroDatos) Then MiTablaDatos.Rows.Add(CrearTableRowAvisoNoSePuedenAniadirRegistros(1))
            End If

            ' Nesting is DivTablaDatos > DivContenedorTabla > MiTablaDatos; the resize script that
            ' follows is handed the table and container ids.
            DivContenedorTabla.Controls.Add(MiTablaDatos)
            DivTablaDatos.Controls.Add(DivContenedorTabla)

            DivTablaDatos.Controls.Add(fAux_Script("AjustarTamanioCampoFormulario('" & MiTablaDatos.ID & "','" & DivContenedorTabla.ID & "');"))

            If ExpandirOcolapsar Then
                ' The hidden expand/collapse status field and its script exist only when grouping
                ' can be expanded or collapsed.
                pCrea_HiDExpandCollapseStatus()
            End If

            Dim BotonOcultoDeEditar As Button
            BotonOcultoDeEditar = CrearBotonOcultoDeEditar()
            ' The hidden edit button is added only if the page's own control collection does not
            ' already contain it.
            If Not pPag.Controls.Contains(BotonOcultoDeEditar) Then DivTablaDatos.Controls.Add(BotonOcultoDeEditar)
            DivTablaDatos.Controls.Add(CrearBotonOcultoDeOrdenar)

            If pCrearControlesParaMantenerPosicionScrollEnCampoFormularioTabla Then FijarCabeceras()

            Dim AÑadidoMenuDePaginador As Boolean = False
            ' The paging menu is added only when CrearMenuDePaginacion reports it was created; the
            ' flag is passed to DimensionarTabla so the size can allow for it.
            If CrearMenuDePaginacion(AddressOf IrAUnaPagina) Then
                AÑadidoMenuDePaginador = True
                DivTablaDatos.Controls.Add(MiMenuDePaginacion)
            End If

            If pIncluirLabel Then
                If CampoForm.ConContadorDeRegistros And IsNothing(pSel) = False Then
                    ' With 12 records the label reads "  (12 …)" followed by the configured count
                    ' word; with no records the suffix is empty.
                    Dim txtCountReg As String = If(pSel.Count > 0, "  (" & pSel.Count.ToString & " " & MiCom.GetWord(CampoForm.propiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing) & ")", "")
                    fAux_CrearLabel(pPosicionar, pTopBase, pLeftBase, pVisible, txtCountReg)
                Else
                    fAux_CrearLabel(pPosicionar, pTopBase, pLeftBase, pVisible, "")
                End If
                ' The Excel export button appears only when export is enabled and there is at
                ' least one record.
                If CampoForm.ExportarAExcel And IsNothing(pSel) = False AndAlso pSel.Count > 0 Then
                    CrearBotonDeExportarAExcel(L)
                End If
                CrearBoton_DiseniarFormularioDeColumnas(L)
            End If

            If Visualizar_HtmlAsincrono Then
                ' Fills the placeholders of the asynchronous loading template with this control's
                ' unique name, the text collected per row, the container form's name and the tab
                ' id.
                Dim str As String = fCampoform_Cargar_contenidoAsincrono.Replace("[SUSTITUIRNOMBRECONTROL]", NombreControlUnico)
                str = str.Replace("[SUSTITUIRCODIGOOCULTAR]", pListaRowsConContenidoAsincrono.ToString)
                str = str.Replace("[SUSTITUIRIDENTIFFORMULARIO]", MiControlFormularioContenedor.NombreControl)
                str = str.Replace("[SUSTITUIRTAB]", CampoForm.MiTab.Id)
                DivTablaDatos.Controls.Add(fAux_Script(str))
            End If

            ' Marks the container as empty when no data row was rendered, including when every
            ' record was skipped as a duplicate.
            If AlgunoConDatos = False Then DivContenedorTabla.Attributes("class") &= " PWTablaSinDatos "

            pRec_TablaCreada = True

            DimensionarTabla(DivContenedorTabla, AÑadidoMenuDePaginador)

            DivContTabla = DivTablaDatos

        Catch ex As Exception

            ' The exception gets the control's name attached; if AddInfo2Exception returns, the
            ' function then returns Nothing and pRec_TablaCreada stays False.
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearTabla_NEW[" & Me.NombreControl & "]")

            DivContTabla = Nothing  ' devolvemos un control vacio

        End Try

        Return DivContTabla

    End Function

    ''' <summary>
    ''' Overridable entry point that only forwards to CrearTabla_NEW with the same arguments.
    ''' </summary>
    Protected Overridable Function CrearTabla(ByVal SoloLectura As Boolean, ByVal Ctrl As Control, Optional ByVal obtenerSeleccionados As Boolean = True) As Control

        Dim dc As Control = CrearTabla_NEW(SoloLectura, Ctrl, obtenerSeleccionados)

        Return dc

    End Function

    ''' <summary>
    ''' Creates or reuses the hidden field holding expand/collapse state, adds it to Contenedor
    ''' once, and registers one page script per control that rebinds the click handler on
    ''' .collapseChilds elements inside the table div and restores the saved state.
    ''' </summary>
    Protected Overridable Sub pCrea_HiDExpandCollapseStatus()
        If HiDExpandCollapseStatus Is Nothing Then
            HiDExpandCollapseStatus = New HtmlInputHidden
        End If
        ' The id depends only on NombreControlUnico, so a repeated build finds the same field and
        ' its posted value.
        HiDExpandCollapseStatus.ID = "HiDExpandCollapseStatus_" & Me.NombreControlUnico
        HiDExpandCollapseStatus.EnableViewState = True

        Dim ss As String = Me.HiDExpandCollapseStatus.Value
        If Me.Contenedor.FindControl(Me.HiDExpandCollapseStatus.ID) Is Nothing Then
            Me.Contenedor.Controls.Add(HiDExpandCollapseStatus)
        End If

        'añadiendo el código que buscara en los campos el expandir status
        If pPag.FindControl("ScriptCollapseChilds_" & NombreControlUnico) Is Nothing Then
            ' unbind before click keeps a repeated run from attaching the handler twice.
            Dim strScriptDeCollapse As String = "$('#" & Me.DivTablaDatos.ID & "').find('.collapseChilds').unbind('click').click(campoform_expandCollapse);campoform_expandCollapse_status('" & Me.NombreControlUnico & "');"
            pPag.Controls.Add(fAux_Script(strScriptDeCollapse, "ScriptCollapseChilds_" & NombreControlUnico))
        End If

    End Sub

    ''' <summary>
    ''' Always returns True and reads or changes no state.
    ''' </summary>
    Protected Function pAux_ActualizarSeleccionados() As Boolean

        pAux_ActualizarSeleccionados = True

    End Function

    ''' <summary>
    ''' Chooses the row layout from the column form's style: tabs-in-columns rows or normal rows,
    ''' with the same arguments passed through.
    ''' </summary>
    Public Overridable Function pCrearRowDeDeDatos(ByVal aStrParaId As String, ByVal aPar As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal aNivelDeAgrupacion As Integer, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal ControlFormularioContenedor As cControlFormulario) As TableRow

        Dim TR As TableRow

        If CampoForm.FomularioParaColumnas.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabsEnColumnas Then
            TR = pCrearRowDeDeDatos_ModoTabs(aStrParaId, aPar, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, aNivelDeAgrupacion, Columnas, ColeccionDeCamposUtilizadosParaTabla, ControlFormularioContenedor)
        Else
            TR = pCrearRowDeDeDatos_ModoNormal(aStrParaId, aPar, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, aNivelDeAgrupacion, Columnas, ColeccionDeCamposUtilizadosParaTabla, ControlFormularioContenedor)
        End If

        Return TR

    End Function

    ''' <summary>
    ''' Builds the empty row with its selection and action cells first, then appends one cell per
    ''' visible column using the record id converted back from its control-id form.
    ''' </summary>
    Public Overridable Function pCrearRowDeDeDatos_ModoNormal(ByVal aStrParaId As String, ByVal Par As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal NivelDeAgrupacion As Integer, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal ControlFormularioContenedor As cControlFormulario) As TableRow

        Dim aId As String

        Dim TR As TableRow = pCrearRowDatosVacio_Aux(aStrParaId, Par, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)

        aId = strParaId2Id(aStrParaId)

        MostrarDatosRow(Columnas, NivelDeAgrupacion, TR, ColeccionDeCamposUtilizadosParaTabla, aId)

        Return TR

    End Function

    ''' <summary>
    ''' Private forwarder to the overridable pCrearRowDeDatosVacio.
    ''' </summary>
    Private Function pCrearRowDatosVacio_Aux(ByVal aStrParaId As String, ByVal Par As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean) As TableRow
        Return pCrearRowDeDatosVacio(aStrParaId, Par, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)
    End Function

    ''' <summary>
    ''' Walks Columnas, which mixes DataColumn entries and design elements, in display order and
    ''' appends one cell per visible data column or button element to the row.
    ''' </summary>
    Protected Overridable Sub MostrarDatosRow(ByVal Columnas As ArrayList, ByVal NiveldeAgrupacion As Integer, ByRef TR As TableRow, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal aId As String)

        Dim ContColumnas As Integer = 0
        Dim Col As DataColumn
        Dim CampoColumna As _Apunte.cCatalogProcesoCampo
        Dim NombreColumna As String
        Dim Cell As TableCell
        Dim Edis As _Apunte.cCatalogFormularioElementoDiseno

        For Each Elemento As Object In Columnas

            If TypeOf Elemento Is DataColumn Then

                Col = CType(Elemento, DataColumn)

                'la primera columna del pSel es el identificador del registro.
                If pSel.DataTable.Columns.IndexOf(Col) = 0 Then Continue For

                ContColumnas += 1

                'las columnas de agrupación no se muestran en la fila.
                If ContColumnas > NiveldeAgrupacion Then

                    NombreColumna = pAuxGenColumna(Col.ColumnName)

                    Cell = New TableCell
                    Cell.CssClass = " PWTableCell "
                    Cell.VerticalAlign = VerticalAlign.Top
                    TR.Cells.Add(Cell)

                    CampoColumna = Nothing
                    ' A column missing from the collection is filled with CampoColumna left as
                    ' Nothing.
                    If ColeccionDeCamposUtilizadosParaTabla.Contains(NombreColumna) Then
                        CampoColumna = CType(ColeccionDeCamposUtilizadosParaTabla(NombreColumna), _Apunte.cCatalogProcesoCampo)
                    End If

                    pAuxRellenarCelda(Cell, pSel.Campo(Col.ColumnName), CampoColumna, aId, NombreColumna, False)

                End If

            ElseIf TypeOf Elemento Is _Apunte.cCatalogFormularioElementoDiseno Then

                Edis = CType(Elemento, _Apunte.cCatalogFormularioElementoDiseno)
                ' Design elements are not counted in ContColumnas, so a button placed among the
                ' grouping columns is still shown.
                pCrearBotonEncolumnaDeTabla(TR, Edis, aId, Nothing, eModobotonEnCampoForm.En_CampoFormularioClasico)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs only when CONFIG_CAMPOFORMULARIO_MANTENER_SCROLL is enabled; it adds two hidden fields
    ''' for vertical and horizontal scroll and registers the MaintainScrollPosition script once per
    ''' page.
    ''' </summary>
    Public Overridable Sub pCrearControlesParaMantenerLaPosicionddelScroll()

        If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_MANTENER_SCROLL") = False Then
            Exit Sub
        End If

        ' Each id gets the control's unique name, while the class keeps the bare constant, which
        ' lets one class match the fields of every control.
        HdScrollVValue.ID = CAMPOFORM_HIDDENSCRLLV & NombreControlUnico
        HdScrollVValue.Attributes.Item("class") = CAMPOFORM_HIDDENSCRLLV
        HdScrollVValue.EnableViewState = True
        Contenedor.Controls.Add(HdScrollVValue)

        HdScrollHValue.ID = CAMPOFORM_HIDDENSCRLLH & NombreControlUnico
        HdScrollHValue.Attributes.Item("class") = CAMPOFORM_HIDDENSCRLLH
        HdScrollHValue.EnableViewState = True
        Me.Contenedor.Controls.Add(HdScrollHValue)

        ' The script carries a fixed id, so only the first control on the page adds it.
        If MyFindControl(pPag, SRCMAINTAINSCROLLPOSITION_ID, False) Is Nothing Then
            pPag.Controls.Add(fAux_Script("MaintainScrollPosition();", SRCMAINTAINSCROLLPOSITION_ID))
        End If

    End Sub

    ''' <summary>
    ''' Adds a cell for a design element in one row: a clickable label with a hidden postback
    ''' button, or plain HTML. Elements rejected by pAuxComprobar_Si_IncluirCeldaParaElementodiseno
    ''' add no cell at all.
    ''' </summary>
    Protected Overridable Sub pCrearBotonEncolumnaDeTabla(ByRef TR As TableRow, ByVal Edis As _Apunte.cCatalogFormularioElementoDiseno, ByVal aStrId As String, ByVal FEdContenedor As cControlFormularioCampoformularioEditable, ByVal Donde As eModobotonEnCampoForm)

        Dim Cell As TableCell

        If Not pAuxComprobar_Si_IncluirCeldaParaElementodiseno(Edis) Then Exit Sub

        Cell = New TableCell

        ' The classic table cell class is skipped in the tabs-in-columns mode.
        If Donde = eModobotonEnCampoForm.En_CampoFormularioTabsEnColumnas Then
        Else
            Cell.CssClass = " PWTableCell "
        End If

        If Edis.TipoElementoDiseno = _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.BotonEtiquetaOPosibleImagen Then

            Dim vLbtn As New cControlElementoLabel_EnTablaDeComboFormulario(pPag, aStrId, Me.IdTab, Me.NombreControlUnico & "_Edis_" & Edis.Id)

            vLbtn.ElementoDiseno = Edis
            ' The element binds to the editable container when one is given, otherwise to this
            ' control's container form.
            If FEdContenedor Is Nothing Then
                vLbtn.MiControlFormularioContenedor = Me.MiControlFormularioContenedor
            Else
                vLbtn.MiControlFormularioContenedor = FEdContenedor
            End If

            ' Per-element waitscreen setting, defaulting to the CONFIG_LABEL_WAIT configuration.
            Dim BtnWaitScreen As Boolean = Edis.PropiedadesAvanzadas.ItemValueBool("waitscreen", MiCom.Habilitado("CONFIG_LABEL_WAIT"))

            ' The hidden button id combines the row id, the element's control id and this
            ' control's name, so each row and element pair gets its own button.
            Dim IdButtonOculto As String = "HiddenButton_Elementodiseno_" & aStrId & "_" & vLbtn.IdControlUnicoCampoformulariocontnedor & "_" & Me.NombreControlUnico

            If Edis.Calculo_OnClick IsNot Nothing Then
                ' The client click optionally shows the wait screen, then passes this control's
                ' name, the row id with single quotes doubled, and the hidden button's id to
                ' SelectRowCampoFormButton_.
                vLbtn.Onclick = IIf(BtnWaitScreen, "ShowPantallaEnEspera(); ", String.Empty) &
                                "SelectRowCampoFormButton_('" & NombreControlUnico & "','" & aStrId.Replace("'", "''") & "','" & IdButtonOculto & "'); StopEvent(event); "

            End If

            If IsNull(Edis.Msjconfirm) = False AndAlso IsNull(Edis.Msjconfirm) = False Then
                ' A confirmation message wraps the already built onclick, so the row selection
                ' runs only through ConfirmAnGoXEval.
                vLbtn.Onclick = cUtilMisc.ConfirmAnGoXEval(MiCom, Edis.Msjconfirm, Nothing, 0, vLbtn.Onclick, Nothing)
            End If

            vLbtn.CreateControls(False)
            vLbtn.AddControls_Generico(Cell)

            Dim BtnNombreControlUnico As New Button()

            BtnNombreControlUnico.ID = IdButtonOculto

            ' The hidden button carries the row id in its Text and is wired to
            ' BTElementDisCampoform_Click.
            BtnNombreControlUnico.Text = aStrId
            BtnNombreControlUnico.OnClientClick = "return true;"

            BtnNombreControlUnico.Style("display") = "none"
            AddHandler BtnNombreControlUnico.Click, AddressOf BTElementDisCampoform_Click
            ' Clicks anywhere in the cell go through StopEvent.
            Cell.Attributes("onclick") = "javascript:StopEvent(event);"
            Cell.Controls.Add(BtnNombreControlUnico)

        ElseIf Edis.TipoElementoDiseno = _Apunte.cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Html Then

            ' HTML elements get no onclick and no hidden button; they only add their generated
            ' controls to the cell.
            Dim vLbtn As New cControlElementoHTML_EnTablaDeComboFormulario(pPag, aStrId, Me.IdTab, Me.NombreControlUnico & "_Edis_" & Edis.Id)

            vLbtn.ElementoDiseno = Edis
            If FEdContenedor Is Nothing Then
                vLbtn.MiControlFormularioContenedor = Me.MiControlFormularioContenedor
            Else
                vLbtn.MiControlFormularioContenedor = FEdContenedor
            End If

            vLbtn.AddControls_Generico(Cell)

        End If

        TR.Cells.Add(Cell)

    End Sub

End Class
