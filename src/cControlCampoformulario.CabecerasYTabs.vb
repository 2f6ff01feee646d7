' Builds the ASP.NET header row and data rows of the table that lists a form field's records, in
' two layouts. In the normal layout each data column gets its own header cell; in the tab layout,
' adjacent columns and buttons that share a tab id are grouped into one cell holding a nested
' table. Every builder walks the same mixed Columns list of DataColumn and design elements. Each
' one skips position 0 of the selection's DataTable and treats the first NivelDeAgrupacion data
' columns as grouping columns, so header and row cells stay aligned. The header builders fill
' ColeccionDeCamposUtilizadosParaTabla, which the row builder later reads, so headers are built
' before rows. Row ids go through RowIds, from Id2strParaId to strParaId2Id.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports _Apunte
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Apunte.cAppIco
Imports _Apunte.cCatalogFormulario


Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal

    '    Classe cControlCampoformulario
    'PRINCIPAL FUNCIONES DEL CAMPO FORMULARIO
    '- Diseñar el campo formulario
    '- Mostrar y ejecutar el formulario modal con tabs 
    '- Gestionar el formulario si es linkado a tabla



    Public Overridable Function pCrearRowDeDeDatos_ModoTabs(ByVal aStrParaId As String, ByVal Par As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal NivelDeAgrupacion As Integer, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal ControlFormularioContenedor As cControlFormulario) As TableRow
        ' Builds one data row in tab layout. It starts from the empty row that carries the
        ' operation cells, then appends one cell per tab, each holding a nested table with one row
        ' per column or button of that tab. A new tab cell opens only when the tab id differs from
        ' the previous element's, so members of a tab must be adjacent in Columns. For example,
        ' tabs A,A,B give two cells, the first with two rows, while A,B,A gives three cells.
        Dim aId, aIdTab As String
        Dim Cont As Integer
        Dim aIdTabAnterior As String
        Dim CeldaTab As TableCell
        Dim TablaTab As Table
        Dim Tr As TableRow = pCrearRowDeDatosVacio(aStrParaId, Par, aPermitirEditar, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)
        Cont = 0
        aIdTab = ""
        ' The "." sentinel makes the first rendered element open a tab cell, provided no tab id is
        ' "." itself.
        aIdTabAnterior = "."
        ' Converts the HTML-safe row key back to the original record id through RowIds, which
        ' Id2strParaId must already have filled for this key.
        aId = strParaId2Id(aStrParaId)
        CeldaTab = New TableCell
        CeldaTab.CssClass = " PWTableCell "
        TablaTab = New Table
        Dim FilaTab As New TableRow
        TablaTab.Rows.Add(FilaTab)
        Dim Dcol As DataColumn
        Dim Campo As cCatalogProcesoCampo
        Dim NombreColumna As String
        Dim Celda As TableCell
        Dim aValor, ColumnaAgrupada As String
        Dim EDis As cCatalogFormularioElementoDiseno
        For Each Elemento As Object In Columnas
            If TypeOf Elemento Is DataColumn Then
                Dcol = CType(Elemento, DataColumn)
                ' Position 0 of the selection's DataTable is never drawn; the header builders skip
                ' it the same way, which keeps cell positions aligned.
                If pSel.DataTable.Columns.IndexOf(Dcol) = 0 Then
                    Continue For
                End If
                Cont += 1
                ' Cont counts only data columns after the skipped one, and the first
                ' NivelDeAgrupacion of them get no cell. With NivelDeAgrupacion 1 and columns
                ' X,Y,Z, X is the grouping column and only Y and Z are drawn.
                If Cont <= NivelDeAgrupacion Then
                    ColumnaAgrupada = Dcol.ColumnName
                Else
                    aIdTab = pGetIdTab(Dcol)
                    If aIdTabAnterior <> aIdTab Then
                        aIdTabAnterior = aIdTab
                        CeldaTab = New TableCell
                        CeldaTab.CssClass = " PWTableCell PWTableCellTabsAgrupados "
                        Tr.Cells.Add(CeldaTab)
                        TablaTab = New Table
                        TablaTab.Width = New Unit("100%")
                        TablaTab.CellPadding = 0
                        TablaTab.CellSpacing = 0
                        TablaTab.Height = New Unit("100%")
                        CeldaTab.Controls.Add(TablaTab)
                    End If
                    NombreColumna = pAuxGenColumna(Dcol.ColumnName)
                    aValor = " " & pSel.Campo(Dcol.ColumnName).ToString.Trim
                    Campo = Nothing
                    ' The field definition comes from the collection the header builders filled.
                    ' If headers were not built first, Campo stays Nothing and the cell is filled
                    ' without a field definition.
                    If ColeccionDeCamposUtilizadosParaTabla.Contains(NombreColumna) Then
                        Campo = CType(ColeccionDeCamposUtilizadosParaTabla(NombreColumna), cCatalogProcesoCampo)
                    End If
                    FilaTab = New TableRow
                    TablaTab.Rows.Add(FilaTab)
                    Celda = New TableCell
                    Celda.VerticalAlign = VerticalAlign.Top
                    FilaTab.Cells.Add(Celda)
                    pAuxRellenarCelda(Celda, pSel.Campo(Dcol.ColumnName), Campo, aId, NombreColumna, False)
                End If
            ElseIf TypeOf Elemento Is cCatalogFormularioElementoDiseno Then
                EDis = CType(Elemento, cCatalogFormularioElementoDiseno)
                ' A design element gets a row only when the include check passes, and it goes into
                ' the cell of the tab its own element id maps to.
                If pAuxComprobar_Si_IncluirCeldaParaElementodiseno(EDis) Then
                    aIdTab = pGetIdTab(EDis)
                    If aIdTabAnterior <> aIdTab Then
                        aIdTabAnterior = aIdTab
                        CeldaTab = New TableCell
                        CeldaTab.CssClass = " PWTableCell PWTableCellTabsAgrupados "
                        Tr.Cells.Add(CeldaTab)
                        TablaTab = New Table
                        TablaTab.Width = New Unit("100%")
                        TablaTab.CellPadding = 0
                        TablaTab.CellSpacing = 0
                        TablaTab.Height = New Unit("100%")
                        CeldaTab.Controls.Add(TablaTab)
                    End If
                    FilaTab = New TableRow
                    TablaTab.Rows.Add(FilaTab)
                    ' This button mode tells the button builder that it is placed inside a tab
                    ' column, not in a normal column.
                    pCrearBotonEncolumnaDeTabla(FilaTab, EDis, aId, Nothing, eModobotonEnCampoForm.En_CampoFormularioTabsEnColumnas)
                End If
            End If
        Next
        Return Tr
    End Function

    ''' <summary>
    ''' Appends to T a zero-height row with one empty cell for each cell of TH, so the table gets a
    ''' body row whose column count matches the header. Its classes depend on whether editing is
    ''' allowed.
    ''' </summary>
    Public Overridable Sub pCrearCabeceraFlotante(ByVal T As Table, ByVal TH As TableHeaderRow, ByVal PermitirEditar As Boolean)
        Dim Tr As TableRow
        Dim Celda As TableCell
        Dim CeldaCab As TableHeaderCell
        Try
            Tr = New TableRow
            Tr.CssClass = " PWToolHtoFix "
            ' Uses the disabled class when editing is not allowed, and the normal row classes
            ' otherwise.
            Tr.CssClass = Tr.CssClass & IIf(Not PermitirEditar, " PWTableRowDisabled ", " PWTableRow PWTableRow1 ")
            For Each CeldaCab In TH.Cells
                Celda = New TableCell
                Celda.Style("height") = "0"
                Celda.Style("max-height") = "0"
                Celda.CssClass = " PWTableCell "
                Tr.Cells.Add(Celda)
            Next
            T.Rows.Add(Tr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Starts the header row with the operation columns only. There is one cell when deleting or
    ''' adding is allowed: the add cell if adding, or else a blank 50px cell that reserves the
    ''' delete column. A selection cell follows when selection is visible. Field headers are
    ''' appended after these by pCrearCabecerasCampos.
    ''' </summary>
    Protected Function pAuxCrearCabecerasOperaciones(ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean) As TableHeaderRow
        Dim TH As New TableHeaderRow
        TH.TableSection = TableRowSection.TableHeader
        TH.CssClass = " PWTableHeader "
        TH.Style("text-align") = "center"
        ' NombreControlUnico keeps header ids distinct when several field controls share a page.
        TH.ID = "CAMPOFORM_TRCAB_" & NombreControlUnico
        If aPermitirBorrar Or aPermitirAniadir Then
            If aPermitirAniadir Then
                TH.Cells.Add(CrearCeldaAniadir())
            Else
                TH.Cells.Add(cUtilMisc.NewHCell(String.Empty, "50px", " PWTableCellHeader "))
            End If
        End If
        If aVerSeleccion Then
            TH.Cells.Add(pCrearCeldaCabeceraSeleccion(ModoSeleccion, aPermitirSeleccionar))
        End If
        Return TH
    End Function

    ''' <summary>
    ''' Chooses tab or normal headers from the column form's style. The tab path never sets
    ''' IndiceDeUltimacolumnaDeDatos, so in that case the caller's value is kept.
    ''' </summary>
    Protected Sub pCrearCabecerasCampos(ByRef TH As TableHeaderRow, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef IndiceDeUltimacolumnaDeDatos As Integer)
        Cont = 0
        ' Reads FomularioParaColumnas.Estilo without a null check, so the column form must be set
        ' before headers are built.
        If CampoForm.FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.TabsEnColumnas Then
            pCrearCabecerasParacolumnas_ModoTabs(TH, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera)
        Else
            pCrearCabecerasParacolumnas_ModoNormal(TH, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera, IndiceDeUltimacolumnaDeDatos)
        End If
    End Sub

    ''' <summary>
    ''' Public entry point: it builds the operation cells first, then the field headers. Through
    ''' ByRef it reports Cont (data columns counted, grouping ones included), whether to hide the
    ''' header, and possibly the index of the removed last data column.
    ''' </summary>
    Public Overridable Function pCrearCabecerasParacolumnas(ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef IndiceDeUltimacolumnaDeDatos As Integer) As TableHeaderRow
        Dim TH As TableHeaderRow = pAuxCrearCabecerasOperaciones(aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)
        pCrearCabecerasCampos(TH, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera, IndiceDeUltimacolumnaDeDatos)
        Return TH
    End Function

    ''' <summary>
    ''' Normal layout: one header cell per non-grouping data column and one per included design
    ''' element, in Columns order.
    ''' </summary>
    Public Overridable Function pCrearCabecerasParacolumnas_ModoNormal(ByRef TH As TableHeaderRow, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef IndiceDeUltimacolumnaDeDatos As Integer) As TableHeaderRow
        Cont = 0
        Dim NumColumnasDatos As Integer
        Dim UltimaCelda As TableHeaderCell = Nothing
        NumColumnasDatos = 0
        Dim Dcol As DataColumn
        Dim ColumnaAgrupada, Titulo As String
        Dim EDis As cCatalogFormularioElementoDiseno
        For Each Elemento As Object In Columnas
            If TypeOf Elemento Is DataColumn Then
                Dcol = CType(Elemento, DataColumn)
                If pSel.DataTable.Columns.IndexOf(Dcol) = 0 Then
                    Continue For
                End If
                Cont += 1
                If Cont <= NivelDeAgrupacion Then
                    ColumnaAgrupada = Dcol.ColumnName
                Else
                    ' Cont is passed so the header builder can use the column's position in the
                    ' cell id, the sort click and the sort arrow check.
                    UltimaCelda = CType(pCrearCabeceraParaColumna(Cont, Dcol, ColeccionDeCamposUtilizadosParaTabla), TableHeaderCell)
                    TH.Cells.Add(UltimaCelda)
                    NumColumnasDatos += 1
                End If
            ElseIf TypeOf Elemento Is cCatalogFormularioElementoDiseno Then
                EDis = CType(Elemento, cCatalogFormularioElementoDiseno)
                Titulo = EDis.Titulo
                If pAuxComprobar_Si_IncluirCeldaParaElementodiseno(EDis) Then
                    TH.Cells.Add(pCrearCabeceraParaBoton(EDis, ColeccionDeCamposUtilizadosParaTabla))
                End If
            End If
        Next
        ' With RowLastColumn set and more than one data column drawn, the last data header is
        ' removed and its index is reported. For example, with an operation cell plus A,B,C, C's
        ' index 3 is returned and the header keeps the operation cell, A and B. With one data
        ' column, nothing is removed and the index is left as it was.
        If UltimaCelda IsNot Nothing AndAlso NumColumnasDatos > 1 AndAlso RowLastColumn Then
            IndiceDeUltimacolumnaDeDatos = TH.Cells.GetCellIndex(UltimaCelda)
            TH.Cells.Remove(UltimaCelda)
        End If
        ' The header is hidden only when IsNull holds for every cell's text and no cell has child
        ' controls; operation cells count too.
        OcultarCabecera = True
        For i As Integer = 0 To TH.Cells.Count - 1
            If Not IsNull(TH.Cells(i).Text) Or TH.Cells(i).Controls.Count > 0 Then
                OcultarCabecera = False
            End If
        Next
        Return TH
    End Function

    ''' <summary>
    ''' Tab layout: one header cell per tab group, not per column, following the same adjacency rule
    ''' as the row builder so header and row tab cells line up.
    ''' </summary>
    Public Overridable Function pCrearCabecerasParacolumnas_ModoTabs(ByRef TH As TableHeaderRow, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean) As TableHeaderRow
        Cont = 0
        Dim aIdTab As String = String.Empty
        Dim aIdTabAnterior As String = "."
        Dim CeldaCab As New TableHeaderCell
        Dim Campo As cCatalogProcesoCampo
        Dim Dcol As DataColumn
        Dim NombreColumna, ColumnaAgrupada As String
        Dim DcolAjuste As DataColumn
        For Each Elemento As Object In Columnas
            Campo = Nothing
            If TypeOf Elemento Is DataColumn Then
                Dcol = CType(Elemento, DataColumn)
                aIdTab = pGetIdTab(Dcol)
                If pSel.DataTable.Columns.IndexOf(Dcol) = 0 Then
                    Continue For
                End If
                Cont += 1
                If Cont <= NivelDeAgrupacion Then
                    ColumnaAgrupada = Dcol.ColumnName
                    Continue For
                End If
                NombreColumna = pAuxGenColumna(Dcol.ColumnName)
                ' Unlike the normal layout, this looks up the field directly by the generated
                ' column name rather than through NombreCampoXNombrecolumna. The Contains check
                ' avoids a duplicate-key error on Collection.Add.
                If CampoForm.FomularioParaColumnas IsNot Nothing AndAlso CampoForm.FomularioParaColumnas.CamposFormulario.Contains(NombreColumna) Then
                    Campo = CType(CampoForm.FomularioParaColumnas.CamposFormulario(NombreColumna), cCatalogProcesoCampo)
                    If Not ColeccionDeCamposUtilizadosParaTabla.Contains(NombreColumna) Then
                        ColeccionDeCamposUtilizadosParaTabla.Add(Campo, NombreColumna)
                    End If
                End If
            Else
                If Not pAuxComprobar_Si_IncluirCeldaParaElementodiseno(CType(Elemento, cCatalogFormularioElementoDiseno)) Then
                    Continue For
                End If
                aIdTab = pGetIdTab(CType(Elemento, cCatalogFormularioElementoDiseno))
            End If
            ' Cont at the tab's first element goes into the new header cell's id.
            If aIdTab <> aIdTabAnterior Then
                aIdTabAnterior = aIdTab
                CeldaCab = pCrearCabeceraParaColumnas_ModoTab(Cont, aIdTab)
                TH.Cells.Add(CeldaCab)
            End If
            ' Each data column of the tab may raise the tab cell's min-width, so the cell ends up
            ' with the largest minimum among its columns; design elements do not change it.
            If TypeOf Elemento Is DataColumn Then
                DcolAjuste = CType(Elemento, DataColumn)
                pAjustarTamanioColumnaXCampo(CeldaCab, DcolAjuste, Cont, Campo)
            End If
        Next
        OcultarCabecera = True
        For i As Integer = 0 To TH.Cells.Count - 1
            If Not IsNull(TH.Cells(i).Text) Or TH.Cells(i).Controls.Count > 0 Then
                OcultarCabecera = False
            End If
        Next
        Return TH
    End Function

    ''' <summary>
    ''' Any failure while finding the tab or building its title yields a blank header cell, so one
    ''' bad tab id does not break the whole header.
    ''' </summary>
    Public Function pCrearCabeceraParaColumnas_ModoTab(ByRef cont As Integer, ByVal IdTab As String) As TableHeaderCell
        Dim aRes As TableHeaderCell
        Dim Tab As cCatalogFormularioTab
        Dim Celda As TableHeaderCell
        Try
            Tab = CType(CampoForm.FomularioParaColumnas.Tabs(IdTab), cCatalogFormularioTab)
            Celda = cUtilMisc.NewHCell(" " & AuxGenTitulo(Tab.Titulo, Nothing) & " ", "", " PWTableCellHeader ")
            Celda.Style("white-space") = "nowrap"
            Celda.CssClass = " PWTableCellHeader "
            Celda.ID = "CAMPOFORM_TDCAB_" & cont.ToString & "_" & Tab.Id & "_" & NombreControlUnico
            aRes = Celda
        Catch ex As Exception
            aRes = New TableHeaderCell
        End Try
        Return aRes
    End Function

    ''' <summary>
    ''' Raises the cell's min-width only when the column's minimum is larger. For example, with a
    ''' current "120px", a minimum of 150 sets 150px plus its padding, while 100 leaves the cell
    ''' unchanged.
    ''' </summary>
    Public Sub pAjustarTamanioColumnaXCampo(ByRef THcell As TableCell, ByVal aCol As DataColumn, ByVal cont As Integer, ByVal aCampo As cCatalogProcesoCampo)
        Dim aPadding As Integer
        Dim aMinSize As Integer = 0
        aPadding = 0
        AuxGenMinSize(aCol.ColumnName, aMinSize, aPadding)
        Dim aMinSizeActual As Integer = 0
        Dim aPaddingActual As Integer
        aPaddingActual = 0
        ' Style returns Nothing for a missing key, so a cell without min-width counts as 0.
        If THcell.Style("min-width") IsNot Nothing Then
            aMinSizeActual = Str2Int(THcell.Style("min-width").Replace("px", ""), 0)
            aPaddingActual = Str2Int(THcell.Style("_padding-left").Replace("px", ""), 0)
        End If
        If aMinSize > 0 And aMinSizeActual < aMinSize Then
            THcell.Style("min-width") = aMinSize.ToString & "px"
            THcell.Style("_padding-left") = aPadding.ToString & "px"
            THcell.Style("_padding-right") = aPadding.ToString & "px"
            THcell.Style("*padding-left") = aPadding.ToString & "px"
            THcell.Style("*padding-right") = aPadding.ToString & "px"
        End If
        ' Marks the sorted column: the first counted data column has cont 1 and matches when
        ' NColumnOrderNumber is 2. It adds the title text and an up arrow for ascending order, or
        ' a down arrow otherwise.
        If CampoForm.NColumnOrderNumber = cont + 1 Then
            Dim Img As HtmlImage
            Dim SpanTitulo As New HtmlGenericControl("span")
            Img = New HtmlImage
            Img.Src = IIf(CampoForm.NColumnOrderASC, UrlIcoXNombre("miniarrowup.gif", MiCom), UrlIcoXNombre("miniarrowdown.gif", MiCom))
            SpanTitulo.Style("white-space") = "nowrap"
            SpanTitulo.InnerText = " " & AuxGenTitulo(aCol.ColumnName, aCampo) & " "
            THcell.Controls.Add(SpanTitulo)
            THcell.Controls.Add(Img)
        End If
    End Sub

    Protected Overridable Function pGetIdTab(ByVal aDcol As DataColumn) As String
        ' Tab of a data column, looked up by its generated field name.
        Dim aRes As String = CampoForm.FomularioParaColumnas.idTabXCampo(pAuxGenColumna(aDcol.ColumnName))
        Return aRes
    End Function

    Protected Overridable Function pGetIdTab(ByVal aEdis As cCatalogFormularioElementoDiseno) As String
        ' Tab of a design element, looked up by the element's id.
        Dim aRes As String = CampoForm.FomularioParaColumnas.idTabXElemDis(aEdis.Id)
        Return aRes
    End Function

    ''' <summary>
    ''' Maps a column to its field via NombreCampoXNombrecolumna and then CamposFormulario. It
    ''' returns Nothing when there is no column form or no such field.
    ''' </summary>
    Public Overridable Function CampoDelFormularioDeColumnasXColumna(ByVal aCol As DataColumn) As cCatalogProcesoCampo
        Dim NombreColumna As String = pAuxGenColumna(aCol.ColumnName)
        CampoDelFormularioDeColumnasXColumna = Nothing
        If CampoForm.FomularioParaColumnas IsNot Nothing Then
            Dim NombreCampo As String = CampoForm.FomularioParaColumnas.NombreCampoXNombrecolumna(NombreColumna)
            If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(NombreCampo) Then
                Return CType(CampoForm.FomularioParaColumnas.CamposFormulario(NombreCampo), cCatalogProcesoCampo)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is cached in pOrdenarColumnas, so it is worked out once per instance. Sorting is
    ''' off whenever grouping is active; otherwise the form's "cfcolumn_order" property decides,
    ''' with the global setting as its default.
    ''' </summary>
    Protected Overridable Function pComprobar_Si_OrdenarColumnaXCampoFormulario() As Boolean
        If pOrdenarColumnas.HasValue Then
            Return CBool(pOrdenarColumnas)
        End If
        If CampoForm.NivelDeAgrupacion <= 0 Then
            pOrdenarColumnas = CampoForm.PropiedadesAvanzadas.ItemValueBool("cfcolumn_order", MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_ORDENAR_COLUMNAS"))
        Else
            pOrdenarColumnas = False
        End If
        Return pOrdenarColumnas.Value
    End Function

    ''' <summary>
    ''' Cached check of whether the column form has a field named like its id field (upper-cased,
    ''' trimmed). It is returned as the text "True" or "False", and it is always "False" when
    ''' UsarSqlCamposVista is on.
    ''' </summary>
    Protected Overridable ReadOnly Property ExisteUnCampoIgualQueElCampoId() As String
        Get
            Dim aNbCampoId As String
            If pExisteUnCampoIgualQueElCampoId.HasValue Then
                Return CStr(pExisteUnCampoIgualQueElCampoId.Value)
            End If
            If CampoForm.UsarSqlCamposVista Then
                pExisteUnCampoIgualQueElCampoId = False
                Return CStr(False)
            End If
            aNbCampoId = CampoForm.FomularioParaColumnas.NbCampoID.ToUpper.Trim
            pExisteUnCampoIgualQueElCampoId = CampoForm.FomularioParaColumnas.CamposFormulario.Contains(aNbCampoId)
            Return CStr(pExisteUnCampoIgualQueElCampoId.Value)
        End Get
    End Property

    ''' <summary>
    ''' A column is sortable only if the form allows sorting and the field's own "cfcolumn_order"
    ''' property, default True, allows it. With no field it returns True.
    ''' </summary>
    Protected Overridable Function pComprobar_Si_OrdenarColumna(ByVal aCampo As cCatalogProcesoCampo) As Boolean
        If Not pComprobar_Si_OrdenarColumnaXCampoFormulario() Then
            Return False
        End If
        If aCampo IsNot Nothing Then
            Return aCampo.PropiedadesAvanzadas.ItemValueBool("cfcolumn_order", True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the header cell for one data column and registers the column's field in the shared
    ''' collection, so the row builders find it by column name.
    ''' </summary>
    Public Overridable Function pCrearCabeceraParaColumna(ByRef cont As Integer, ByVal aCol As DataColumn, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection) As TableCell
        Dim aRes As TableCell
        Dim Campo As cCatalogProcesoCampo
        Dim NombreColumna As String
        Dim aPadding, aMinSize As Integer
        Dim Celda As TableHeaderCell
        Dim Img As HtmlImage
        Dim SpanTitulo As HtmlGenericControl
        Try
            NombreColumna = pAuxGenColumna(aCol.ColumnName)
            Campo = CampoDelFormularioDeColumnasXColumna(aCol)
            If Campo IsNot Nothing AndAlso Not ColeccionDeCamposUtilizadosParaTabla.Contains(NombreColumna) Then
                ColeccionDeCamposUtilizadosParaTabla.Add(Campo, NombreColumna)
            End If
            Celda = cUtilMisc.NewHCell(" " & AuxGenTitulo(aCol.ColumnName, Campo) & " ", "", " PWTableCellHeader ")
            Celda.CssClass = " PWTableCellHeader "
            Celda.ID = "CAMPOFORM_TDCAB_" & cont.ToString & "_" & NombreControlUnico
            ' The click handler is added only with no grouping, a sortable column and a known
            ' field. It passes the column position and the control name to the client-side
            ' OrderColumnCampoForm.
            If CampoForm.NivelDeAgrupacion <= 0 AndAlso pComprobar_Si_OrdenarColumna(Campo) AndAlso Campo IsNot Nothing Then
                Celda.Attributes("onclick") = "javascript:OrderColumnCampoForm(" & Str2JavascriptParametro(CStr(cont), "'") & ",'" & NombreControlUnico & "');"
                Celda.Style("cursor") = "pointer"
            End If
            aMinSize = 0
            aPadding = 0
            AuxGenMinSize(aCol.ColumnName, aMinSize, aPadding)
            ' Width order: AuxGenMinSize first, then the field's MinWidthCol replaces min-width,
            ' and MaxWidthCol and FixWidthCol add max and fixed widths. Values of zero or below
            ' are ignored. For example, a minimum of 80 with MinWidthCol 120 gives min-width
            ' 120px.
            If aMinSize > 0 Then
                Celda.Style("min-width") = aMinSize.ToString & "px"
                Celda.Style("_padding-left") = aPadding.ToString & "px"
                Celda.Style("_padding-right") = aPadding.ToString & "px"
                Celda.Style("*padding-left") = aPadding.ToString & "px"
                Celda.Style("*padding-right") = aPadding.ToString & "px"
            End If
            If Campo IsNot Nothing Then
                If Campo.MinWidthCol > 0 Then
                    Celda.Style("min-width") = Campo.MinWidthCol.ToString & "px"
                End If
                If Campo.MaxWidthCol > 0 Then
                    Celda.Style("max-width") = Campo.MaxWidthCol.ToString & "px"
                End If
                If Campo.FixWidthCol > 0 Then
                    Celda.Style("width") = Campo.FixWidthCol.ToString & "px"
                End If
            End If
            If CampoForm.NColumnOrderNumber = cont + 1 Then
                SpanTitulo = New HtmlGenericControl("span")
                Img = New HtmlImage
                Img.Src = IIf(CampoForm.NColumnOrderASC, UrlIcoXNombre("miniarrowup.gif", MiCom), UrlIcoXNombre("miniarrowdown.gif", MiCom))
                SpanTitulo.Style("white-space") = "nowrap"
                SpanTitulo.InnerText = " " & AuxGenTitulo(aCol.ColumnName, Campo) & " "
                Celda.Controls.Add(SpanTitulo)
                Celda.Controls.Add(Img)
            End If
            aRes = Celda
        Catch ex As Exception
            aRes = New TableCell
        End Try
        Return aRes
    End Function

    ''' <summary>
    ''' Button columns get an empty, non-wrapping header cell; neither EDis nor the collection is
    ''' read.
    ''' </summary>
    Public Overridable Function pCrearCabeceraParaBoton(ByVal EDis As cCatalogFormularioElementoDiseno, ByVal ColeccionDeCamposUtilizadosParaTabla As Collection) As TableCell
        Dim aRes As TableCell
        Try
            Dim Celda As New TableHeaderCell
            Celda.Style("white-space") = "nowrap"
            Celda.CssClass = " PWTableCellHeader "
            aRes = Celda
        Catch ex As Exception
            aRes = New TableCell
        End Try
        Return aRes
    End Function

    ''' <summary>
    ''' Makes an id usable in HTML. Numeric ids keep their digits with "." to "_" and "-" to "__",
    ''' so "-12.5" becomes "__12_5". Other ids become "H" plus their hash code with the same
    ''' replacements, so a hash of -123 gives "H__123".
    ''' </summary>
    Public Function Id2strParaId(ByVal Id As String) As String
        Dim aRes As String = Id
        If Not IsNull(Id) Then
            If IsNumeric(Id) Then
                aRes = Id.Replace(".", "_").Replace("-", "__")
            Else
                aRes = "H" & Id.GetHashCode.ToString.Replace(".", "_").Replace("-", "__")
            End If
        End If
        ' Stores the original id under the safe key for strParaId2Id. When two ids yield the same
        ' key, only the first mapping is kept.
        If Not RowIds.Contains(aRes) Then
            RowIds.Add(Id, aRes)
        End If
        Return aRes
    End Function

    ''' <summary>
    ''' Reverse lookup: a key never produced by Id2strParaId comes back unchanged.
    ''' </summary>
    Public Function strParaId2Id(ByVal strParaId As String) As String
        Dim aRes As String = strParaId
        If RowIds.Contains(strParaId) Then
            aRes = CStr(RowIds(strParaId))
        End If
        Return aRes
    End Function

End Class
