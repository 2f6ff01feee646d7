Imports System.Web.UI
Imports _Comunes

<Serializable()> _
Partial Public Class cTablaListaActividades
    Inherits cTablaListaActividades_Comun
    ''' <summary>
    ''' The page is kept for tooltip formatting.
    ''' </summary>
    Public Sub New(ByRef Com As _Apunte.cComunArea,
                   aP As System.Web.UI.Page)
        MyBase.New(Com)
        pPag = aP
    End Sub


    Public Sub InsertarTabla(ByRef Container As HtmlControls.HtmlGenericControl,
                             ConCkeksDeSeleccion As Boolean,
                             ActualizarDatos As Boolean)

        ' Clearing first keeps repeated calls from stacking tables.
        Container.Controls.Clear()
        Dim tabla As WebControls.Table = GenerarTabla(ConCkeksDeSeleccion, False, False, ActualizarDatos)
        If tabla IsNot Nothing Then Container.Controls.Add(tabla)
        Container.Controls.Add(cUtilMisc.fAux_SaltoLinea())
        Container.Controls.Add(cUtilMisc.fAux_SaltoLinea())
    End Sub


    ''' <summary>
    ''' Print rendering has no selection checkboxes and always refreshes the data.
    ''' </summary>
    Public Sub InsertarTablaParaImprimir(ByRef Container As HtmlControls.HtmlGenericControl)
        Container.Controls.Clear()
        Dim tabla As WebControls.Table = GenerarTabla(False, True)
        If tabla IsNot Nothing Then Container.Controls.Add(tabla)
    End Sub


    ''' <summary>
    ''' Same as printing, but images are left out.
    ''' </summary>
    Public Sub InsertarTablaParaExportarAExcel(ByRef Container As HtmlControls.HtmlGenericControl)
        Container.Controls.Clear()
        Dim tabla As WebControls.Table = GenerarTabla(False, True, True)
        If tabla IsNot Nothing Then Container.Controls.Add(tabla)
    End Sub


    Protected Function GenerarTabla(ConCkeksDeSeleccion As Boolean,
                                    ParaImprimir As Boolean,
                                    Optional SinImagenes As Boolean = False,
                                    Optional SeActualizaLaconsultaDeDatos As Boolean = True) As WebControls.Table

        Try
            ' Rebuilt on every rendering, so it only holds the checkboxes of this table.
            ChecksBoxes = New Collection
            Dim LISTAACTIVIDADES_VER_COLUMNA_MARCA As String = MiCom.EsVisible("LISTAACTIVIDADES_VER_COLUMNA_MARCA")
            If SeActualizaLaconsultaDeDatos Then
                If Not Me.ActualizarDatos Then Return Nothing
            End If
            ' Also returns Nothing when the refresh fails or an exception is caught.
            If pSel Is Nothing Then Return Nothing


            'comprobar que el selectedId este en la pagina actual
            Dim tab As New WebControls.Table
            tab.ID = "LISTAACTIVTABLE"
            tab.Attributes("class") = " table table-condensed PWTable"
            tab.BorderWidth = New System.Web.UI.WebControls.Unit("0")
            tab.Style("width") = "100%"
            tab.Style("overflow") = "visible"

            tab.CellPadding = 0
            tab.CellSpacing = 0

            ' The header is row 0; the spacer row below reads its cell count.
            tab.Rows.Add(Me.GenerarCabecera(ConCkeksDeSeleccion, ParaImprimir, LISTAACTIVIDADES_VER_COLUMNA_MARCA))


            ' When paging, the cursor starts at the current page. Printing and unpaged lists
            ' always start from the first record.
            If PaginarResultados And Not (ParaImprimir) Then
                pSel.AbsolutePage = pPaginaActual
            Else
                pSel.MoveFirst()
            End If
            Dim Par As Boolean = False
            Dim FilaSeleccionada As Boolean = False
            ' Rows are de-duplicated by their id value, so a repeated id is drawn once. Without
            ' ColumnaId every record gets the empty id, so only the first one is drawn.
            Dim rowsIds As Collection = New Collection()
            ' Counts only drawn data rows, not skipped duplicates or preview rows.
            NumeroResultados = 0
            Dim SeguridadCredencial As Boolean = MiCom.Habilitado("SEGURIDAD_CREDENCIALES")

            Do While pAuxCondicionBucle(ParaImprimir)

                Dim IdRowAux As String = String.Empty
                If cUtilCadena.IsNotNull(ColumnaId) Then
                    IdRowAux = pSel.Campo(ColumnaId).ToString
                End If
                If rowsIds.Contains(IdRowAux) Then
                    Sel.MoveNext()
                    Continue Do
                Else
                    rowsIds.Add(IdRowAux, IdRowAux)
                End If


                Dim TR As WebControls.TableRow = GenerarTableRow(Sel, Par, IdRowAux, ConCkeksDeSeleccion, ParaImprimir, SinImagenes, LISTAACTIVIDADES_VER_COLUMNA_MARCA)

                ' Par flips only for rows actually drawn, so skipped duplicates and preview rows
                ' do not break the alternating colours.
                Par = Not Par
                tab.Rows.Add(TR)

                'Vista previa de actividades
                If (MiCom.EsVisible("LISTAACTIVIDADES_VISTA_PREVIA")) Then
                    Dim trVistaPrevia As New WebControls.TableRow()
                    Dim tdVistaPrevia As New WebControls.TableCell()
                    ' The preview row spans every cell of its data row and starts hidden. Client
                    ' script finds it by the TRPrevieW/TDPrevieW prefix plus the row id.
                    tdVistaPrevia.ColumnSpan = TR.Cells.Count
                    trVistaPrevia.Cells.Add(tdVistaPrevia)

                    trVistaPrevia.Style("display") = "none"
                    trVistaPrevia.ID = "TRPrevieW" & IdRowAux
                    tdVistaPrevia.ID = "TDPrevieW" & IdRowAux
                    trVistaPrevia.CssClass = " PWPrimerVistazoContainer "
                    If SeguridadCredencial Then
                        ' With credential security enabled, a credential is created for each row's
                        ' preview page URL.
                        MiCom.CrearCredencial("./WFProcesoPrint.aspx?id=" & IdRowAux & "&preview=1", "")
                    End If
                    tab.Rows.Add(trVistaPrevia)
                End If


                NumeroResultados = NumeroResultados + 1

                ' The selected style replaces the alternating row class. It has to run before the
                ' Marca and Visto checks below, because those append to CssClass and would
                ' otherwise be overwritten.
                If cUtilCadena.IsNotNull(ColumnaId) AndAlso SelectedRowId = pSel.Campo(ColumnaId).ToString Then
                    FilaSeleccionada = True
                    TR.CssClass = CSSRowSelected
                End If

                ' A row can carry both " rowmarcado " and " rowdestacado ": Marca "1" adds the
                ' first class and Visto "0" adds the second.
                If Convert.ToString(Sel.CampoSiExiste("Marca", Nothing)) = "1" Then
                    TR.CssClass &= " rowmarcado "
                End If
                If Convert.ToString(Sel.CampoSiExiste("Visto", Nothing)) = "0" Then
                    TR.CssClass &= " rowdestacado "
                End If
                pSel.MoveNext()
            Loop


            'Insertamos una ultima fila vacia para amortiguar los botones flotantes de la vista actividades.
            If tab.Rows.Count > 1 Then
                Dim vacio As New WebControls.TableRow
                Dim td As New WebControls.TableCell
                ' Spans the header's cell count so the spacer covers the full table width.
                td.ColumnSpan = tab.Rows(0).Cells.Count
                td.Text = " "
                vacio.Style("height") = "24px"
                vacio.Style("min-height") = "24px"
                vacio.Cells.Add(td)
                tab.Rows.Add(vacio)
            End If


            ' The selection is cleared when the selected id was not among the rows drawn in this
            ' rendering.
            If Not (FilaSeleccionada) Then
                SelectedRowId = String.Empty
            End If

            Return tab

        Catch ex As Exception
            TrataError(ex, "ActualizarDatos", "", False)
            Return Nothing
        End Try

    End Function


    Public Function GenerarCabecera(ConCkeksDeSeleccion As Boolean,
                                    ParaImprimir As Boolean,
                                    MarcasDeSeguimiento As Boolean) As WebControls.TableHeaderRow
        Dim tr As New WebControls.TableHeaderRow

        tr.TableSection = WebControls.TableRowSection.TableHeader

        tr.CssClass = CSSHead
        If ParaImprimir Then
            tr.Style("background-color") = "#9999cc"
            tr.Style("font-weight") = "bold"
            tr.Style("font-size") = "15px"
            tr.Style("color") = "#ffffff"
            tr.Style("border-right") = "#9999cc 1px solid"
            tr.Style("border-top") = "#9999cc 1px solid"
            tr.Style("border-left") = "#9999cc 1px solid"
            tr.Style("border-bottom") = "#9999cc 1px solid"
            tr.Style("font-family") = "Verdana, Arial"

        End If
        tr.Style("white-space") = "nowrap"

        Dim td As New WebControls.TableHeaderCell
        td.CssClass = IIf(ParaImprimir, " PWTableCell print", " PWTableCellHeader ")

        ' With no columns, the header is a single message cell and no other cells are added.
        If Me.Columnas.Count = 0 Then
            td.Text = "No Hay columnas"
            tr.Cells.Add(td)
            Return tr
        End If

        If Me.EsSeleccionable And Not (ParaImprimir) Then
            td.Width = New WebControls.Unit("1px")
            td.CssClass = " PWTableCellHeader "
            td.Style("display") = "none"
            tr.Cells.Add(td)


            ' These header cells use the same conditions as the leading cells in
            ' GenerarTableRowVacio. Change both together or the columns shift.
            If ConCkeksDeSeleccion Then
                Dim tdChekcksSeleccion As New WebControls.TableHeaderCell
                tdChekcksSeleccion.CssClass = " PWTableCellHeader "
                tr.Cells.Add(tdChekcksSeleccion)
            End If

            If MiCom.Habilitado("CONFIG_BOTON_LISTAACTIVIDADES_ABRIRPROCESO") And Not (EventoSeleccionarAbrirNuevaVentana Is Nothing) Then
                Dim tdAbrirProcesoNuevaVentana As New WebControls.TableHeaderCell
                tdAbrirProcesoNuevaVentana.CssClass = " PWTableCellHeader "
                tr.Cells.Add(tdAbrirProcesoNuevaVentana)
            End If
            'marca
            If MarcasDeSeguimiento Then
                Dim tdMarcar As New WebControls.TableHeaderCell
                tdMarcar.CssClass = " PWTableCellHeader "
                tdMarcar.ToolTip = MiCom.GetWord("¬Marca", Nothing)
                cUtilMisc.faux_Format_tooltip(pPag, tdMarcar, cUtilMisc.TooltipPosition.bottom, "")
                tr.Cells.Add(tdMarcar)

            End If


        End If

        ' Added even when rows are not selectable, matching the preview cell every row gets.
        If MiCom.EsVisible("LISTAACTIVIDADES_VISTA_PREVIA") Then
            Dim tdVistaPrevia As New WebControls.TableCell
            tdVistaPrevia.ToolTip = MiCom.GetWord("¬Vista previa", Nothing)
            cUtilMisc.faux_Format_tooltip(pPag, tdVistaPrevia, cUtilMisc.TooltipPosition.bottom, "")
            tr.Cells.Add(tdVistaPrevia)
        End If

        For Each ColAux As cColumnaListaActividades In Me.Columnas
            tr.Cells.Add(ColAux.GenerarCeldaCabecera(ParaImprimir))
        Next

        Return tr
    End Function

    ''' <summary>
    ''' A row can only be selected, opened or marked when an id column is defined.
    ''' </summary>
    Public ReadOnly Property EsSeleccionable As Boolean
        Get
            Return cUtilCadena.IsNotNull(ColumnaId)
        End Get
    End Property


    Public Function GenerarTableRowVacio(Par As Boolean,
                                         idRowAux As String,
                                         ConCkeksDeSeleccion As Boolean,
                                         ParaImprimir As Boolean,
                                         MarcasDeSeguimiento As Boolean) As WebControls.TableRow
        Dim Tr As New WebControls.TableRow

        If Me.EsSeleccionable And Not (ParaImprimir) Then
            'El check de selección
            If ConCkeksDeSeleccion Then


                Dim td As New WebControls.TableCell
                td.Style("width") = "16px"
                td.Style("vertical-align") = "top"
                td.CssClass = IIf(ParaImprimir, " PWTableCell print", " PWTableCell ")
                Dim chk As New HtmlControls.HtmlInputCheckBox
                ' Control ids embed the row id. ChecksBoxes keeps each checkbox id once, even if a
                ' row is generated again.
                chk.ID = "CHKSELECTEDROW_" & idRowAux
                chk.Attributes("jquerychksearch") = "1"
                chk.Attributes("onchange") = "javascript:Seleccion2HiddenValue();"
                td.Controls.Add(chk)
                td.ID = "ATDCHECK" & idRowAux
                Tr.Cells.Add(td)

                If Not (ChecksBoxes.Contains(chk.ID)) Then
                    ChecksBoxes.Add(chk.ID, chk.ID)
                End If
            End If

            If MiCom.Habilitado("CONFIG_BOTON_LISTAACTIVIDADES_ABRIRPROCESO") And Not (EventoSeleccionarAbrirNuevaVentana Is Nothing) Then


                Dim td As New WebControls.TableCell
                td.Style("width") = "16px"
                Dim btnOpen As New WebControls.ImageButton
                btnOpen.CssClass = " PWicono PWicono_app_celda_tabla "
                btnOpen.ImageUrl = _Apunte.cAppIco.UrlIcoXNombre("open.gif", MiCom)
                btnOpen.ID = "BTNOPENNEWWINDOW_" & idRowAux
                ' ASP.NET fires the Click only if the button is recreated with the same ID on the
                ' postback.
                AddHandler btnOpen.Click, EventoSeleccionarAbrirNuevaVentana
                td.Controls.Add(btnOpen)
                td.ID = "ATDOPENNEWWINDOW" & idRowAux
                Tr.Cells.Add(td)
            End If

            'Si esta habilitado seguimiento, el sel tiene que contener un campo "marca" ¡POR AHORA!
            If MarcasDeSeguimiento Then

                Dim tdMarcar As New WebControls.TableCell
                tdMarcar.Style("width") = "16px"
                tdMarcar.Style("vertical-align") = "top"
                tdMarcar.CssClass = IIf(ParaImprimir, " PWTableCell print", " PWTableCell ")
                Dim imgMarcado As New System.Web.UI.HtmlControls.HtmlImage
                imgMarcado.Attributes("class") = " PWicono PWicono_app_celda_tabla "
                Dim imgDesMarcar As New System.Web.UI.HtmlControls.HtmlImage()
                imgDesMarcar.Attributes("class") = " PWicono PWicono_app_celda_tabla "
                imgMarcado.ID = "MARCESEGUIMIENTOROW_" & idRowAux
                imgMarcado.Style("cursor") = "pointer"
                imgMarcado.Attributes("src") = _Apunte.cAppIco.UrlIcoXNombre("listaactiv_marca.gif", MiCom)
                imgMarcado.Attributes("title") = MiCom.GetWord("¬Añadir marca de seguimiento", Nothing)
                cUtilMisc.faux_Format_tooltip(pPag, imgMarcado, cUtilMisc.TooltipPosition.right, "")
                imgDesMarcar.ID = "MARCESEGUIMIENTOROW__DES_" & idRowAux
                imgDesMarcar.Style("cursor") = "pointer"
                imgDesMarcar.Attributes("src") = _Apunte.cAppIco.UrlIcoXNombre("listaactiv_quitar_marca.gif", MiCom)
                imgDesMarcar.Attributes("title") = MiCom.GetWord("¬Quitar marca de seguimiento", Nothing)

                cUtilMisc.faux_Format_tooltip(pPag, imgDesMarcar, cUtilMisc.TooltipPosition.right, "")

                ' Each image passes the id of its counterpart so the script can swap them; 1 adds
                ' the mark and 0 removes it.
                imgMarcado.Attributes("onclick") = "javascript:MarcaDeSeguimiento(this,1,'" &
                idRowAux &
                "','" & imgDesMarcar.ID & "');"

                imgDesMarcar.Attributes("onclick") = "javascript:MarcaDeSeguimiento(this,0,'" &
                idRowAux &
                "','" & imgMarcado.ID & "');"

                ' A marked row shows the remove icon, an unmarked one shows the add icon.
                If Sel.CampoBoolSiExiste("marca", False, False) Then
                    imgMarcado.Style("display") = "none"
                    imgDesMarcar.Style("display") = "inline"
                Else
                    imgMarcado.Style("display") = "inline"
                    imgDesMarcar.Style("display") = "none"
                End If


                tdMarcar.Controls.Add(imgMarcado)
                tdMarcar.Controls.Add(imgDesMarcar)
                tdMarcar.ID = "ATDMARCA" & idRowAux
                Tr.Cells.Add(tdMarcar)

            End If
        End If

        'Vista previa de actividades
        If (MiCom.EsVisible("LISTAACTIVIDADES_VISTA_PREVIA")) Then
            Dim tdVistaPrevia As New WebControls.TableCell
            Tr.Cells.Add(tdVistaPrevia)
            tdVistaPrevia.Attributes("onclick") = "PreviewAgendaIfr(" & cUtilCadena.Str2JavascriptParametro(idRowAux) & ");"
            tdVistaPrevia.Attributes("class") = " PWTableCell  PWCeldaIcono PWPreviewOpen "
            tdVistaPrevia.ID = "BtnPreview" & idRowAux
            tdVistaPrevia.ToolTip = MiCom.GetWord("¬Vista previa", Nothing)
            cUtilMisc.faux_Format_tooltip(pPag, tdVistaPrevia, cUtilMisc.TooltipPosition.bottom, "")
        End If

        ' Par True picks CSSRow2, False picks CSSRow1.
        Tr.CssClass = IIf(Par, CSSRow2, CSSRow1)
        ' Printed rows drop the row class and use inline black on white.
        If ParaImprimir Then
            Tr.CssClass = ""
            Tr.Style("background-color") = "#ffffff"
            Tr.Style("color") = "#000000"

        End If
        Tr.ID = "TRListaActiv" & idRowAux

        Return Tr
    End Function

    Public Function GenerarTableRow(ByRef Sel As _Comunes.cSelect_,
                                    Par As Boolean,
                                    IdRowAux As String,
                                    ConCkeksDeSeleccion As Boolean,
                                    ParaImprimir As Boolean,
                                    SinImagenes As Boolean,
                                    MarcasDeSeguimiento As Boolean
                                   ) As WebControls.TableRow

        ' 0 unless truncation is enabled and not printing. A non-numeric setting gives Val = 0,
        ' and errors are ignored, leaving 0.
        Dim MAX_LIMIT As Integer = 0
        If Me.MiCom.Habilitado("LISTAACTIVIDADES_TRUNCAR_TEXTOS_LARGOS") And Not ParaImprimir Then
            Try
                MAX_LIMIT = Val(Me.MiCom.Get_ConfigValue2("LISTAACTIVIDADES_TRUNCAR_TEXTOS_LARGOS"))
            Catch ex As Exception
            End Try
        End If

        Dim Tr As WebControls.TableRow = Me.GenerarTableRowVacio(Par, IdRowAux, ConCkeksDeSeleccion, ParaImprimir, MarcasDeSeguimiento)

        For Each ColAux As cColumnaListaActividades In Me.Columnas
            Dim td As WebControls.TableCell = ColAux.GenerarCelda(Me.MiCom, pSel, IdRowAux, Me.MiCom, MAX_LIMIT, ParaImprimir)
            td.CssClass = IIf(ParaImprimir, " PWTableCell print", " PWTableCell ")
            Tr.Cells.Add(td)

            If Not ParaImprimir Then
                ' The id is converted to a JavaScript parameter before being placed inside the
                ' onclick call.
                td.Attributes.Add("onclick", "javascript:primerVistazoSelecionar(" & cUtilCadena.Str2JavascriptParametro(IdRowAux) & ");")
                td.Style("cursor") = "pointer"
            End If
        Next
        If m_Menucontextual IsNot Nothing And Not (ParaImprimir) Then
            Tr.Attributes.Add("context", m_Menucontextual.context)
            ' An attribute named "Attribute_X" takes its value from column X, and is skipped when
            ' the column is missing.
            For Each attr As Object In m_Menucontextual.Attributes
                Dim nombreColumna As String = attr.ToString.Replace("Attribute_", "")
                If Sel.DataTable.Columns.Contains(nombreColumna) Then
                    Tr.Attributes.Add(attr.ToString, CStr(Sel.Campo(nombreColumna)))

                End If
            Next
        End If

        Return Tr
    End Function

    ''' <summary>
    ''' Searches the whole result, not just the current page, and leaves the cursor moved. An id
    ''' that is absent, or any error, gives an empty string.
    ''' </summary>
    Public Function ComprobarSelectedRowId() As String
        Try
            If cUtilCadena.IsNotNull(ColumnaId) Then
                pSel.MoveFirst()
                Do While Not pSel.EOF
                    If pSel.Campo(ColumnaId) = SelectedRowId Then
                        Return SelectedRowId
                    End If
                    pSel.MoveNext()
                Loop
            End If

            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function OrdenaPorColumna(IdColumna As String) As Boolean
        Try
            ' Trimmed, case-insensitive match: the same column flips the direction, while a new
            ' column starts ascending.
            If Not IdColumna.Trim.ToLower = UltimoOrden.Trim.ToLower Then
                UltimoOrden = IdColumna
                UltimoAsc = True
            Else
                UltimoAsc = Not (UltimoAsc)
            End If
            ' Any sort change returns to page 1.
            pPaginaActual = 1

            ' For an unknown column the order state still changes and True is returned, but
            ' SqlOrder stays as it was.
            If Columnas.Contains(IdColumna) Then
                'Ordeno por esa columna
                Dim ColAux As cColumnaListaActividades = Columnas(IdColumna)
                Dim strsql As String = String.Empty
                ' A numeric value is a column position and takes no prefix, e.g. "3" gives "ORDER
                ' BY 3 DESC". Otherwise prefix "A" with "FECHA" gives "ORDER BY A.FECHA ASC".
                If IsNumeric(ColAux.SqlOrderColumn) Then
                    strsql = "ORDER BY " & ColAux.SqlOrderColumn.Trim & " " & IIf(UltimoAsc, "ASC", "DESC")
                Else
                    strsql = "ORDER BY " & IIf(ColAux.PrefijoParaOrderBy = "", "", ColAux.PrefijoParaOrderBy & ".") & ColAux.SqlOrderColumn.Trim & " " & IIf(UltimoAsc, "ASC", "DESC")
                End If

                SqlOrder = strsql
            End If
            Return True
        Catch ex As Exception
            TrataError(ex, "OrdenaPorcolumna", "", False)
            Return False
        End Try
    End Function

End Class
