' Builds the rows and cells of a data table rendered from the control's record set (pSel), driven
' by the field definitions of the column form (CampoForm.FomularioParaColumnas). pPrepararColumnas
' decides which columns appear and in what order. pCrearRowDeDatosVacio creates each row with its
' click behaviour and operation cells. pAuxRellenarCelda picks a per-type renderer for each cell
' value, and most renderers end in pRellenarCelda_Generico, which handles embedded HTML, icons,
' translation and column widths. pAuxCondicionBucle tells the row loop when to stop, given paging.
Imports _Comunes
Imports _Apunte
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal


    ''' <summary>
    ''' Returns a row carrying only its operation cells; the record's id is also appended to
    ''' pListaIds. The edit button goes into DivTablaDatos, not into the row itself.
    ''' </summary>
    Public Overridable Function pCrearRowDeDatosVacio(ByVal aStrParaId As String,
                                            ByVal Par As Boolean, ByVal PermitirEditar As Boolean, ByVal PermitirBorrar As Boolean, ByVal PermitirAniadir As Boolean, ByVal VerSeleccion As Boolean, ByVal PermitirSeleccionar As Boolean) As TableRow
        Dim vTR As New TableRow
        Dim pAuxHayAccion As Boolean
        pListaIds.Add(strParaId2Id(aStrParaId))

        ' The row ID joins a prefix, the unique control name and the record id. The asynchronous
        ' branch below uses the same scheme to address its accordion row and cell.
        vTR.ID = CAMPOFORM_TR_ & Me.NombreControlUnico & aStrParaId

        Me.DivTablaDatos.Controls.Add(pCrearBotornDeEditarRow(aStrParaId))

        ' Any non-null SQL action on edit counts as an action. Without one, and with no popup
        ' form, the row gets no click handler.
        pAuxHayAccion = Not cUtilCadena.IsNull(Me.CampoForm.TxtSQLAccionAlEditar)

        ' The click behaviour has three cases. An inert row is used when there is no popup and no
        ' action. Asynchronous HTML loads content into the accordion elements for this id.
        ' Otherwise the row either selects client-side or triggers an asynchronous calculation,
        ' depending on CONFIG_FORM_BOTONES_ASINCRONOS.
        If Me.CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Sin_formulario_emergente And Not pAuxHayAccion Then
            vTR.Attributes("onclick") = ""
            vTR.Style("cursor") = "auto"
        ElseIf Me.Visualizar_HtmlAsincrono Then
            'AQUI LOS FORMULARIOS ASINCRONOS
            vTR.Attributes("onclick") = "javascript:fCampoform_Cargar_contenidoAsincrono" & Me.NombreControlUnico & "( this, " &
                                        cUtilCadena.Str2JavascriptParametro(CAMPOFORM_TRACORDEON_ & Me.NombreControlUnico & aStrParaId, "'") & "," &
                                        cUtilCadena.Str2JavascriptParametro(CAMPOFORM_TDACORDEON_ & Me.NombreControlUnico & aStrParaId, "'") & "," &
                                        cUtilCadena.Str2JavascriptParametro(aStrParaId, "'") & "," &
                                        cUtilCadena.Str2JavascriptParametro(Me.CampoForm.ProcedimientoFormularioAsincrono, "'") & ");"
            vTR.Style("cursor") = "pointer"
        Else
            'AQUI LOS FORMULARIOS SINCRON DE HTML
            If Not MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS") Then
                vTR.Attributes("onclick") = "javascript:SelectRowCampoForm_(this,'" & NombreControlUnico & "');"
            Else
                ' This branch passes the id converted by strParaId2Id, while the other branches
                ' pass the raw aStrParaId.
                vTR.Attributes("onclick") = Me.onclick_jsCode_DisparaCalculoAsincrono(strParaId2Id(aStrParaId))
            End If
            vTR.Style("cursor") = "pointer"
        End If

        ' Rows that cannot be edited get the disabled class regardless of Par. Editable rows
        ' alternate between PWTableRow1 and PWTableRow2 according to Par.
        vTR.CssClass = IIf(PermitirEditar = False, " PWTableRowDisabled ", IIf(Par, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 "))

        pCrearCeldaOperaciones(aStrParaId, vTR, PermitirBorrar, PermitirAniadir, VerSeleccion, PermitirSeleccionar)

        pCrearRowDeDatosVacio = vTR
    End Function
    ''' <summary>
    ''' Adds at most two cells. The first is a delete cell, or an empty placeholder when only adding
    ''' is allowed, so that column exists whenever either operation is allowed. The second is a
    ''' selection cell when verSeleccion is set.
    ''' </summary>
    Protected Sub pCrearCeldaOperaciones(ByVal aStrParaId As String, ByRef TR As TableRow,
        ByVal PermitirBorrar As Boolean, ByVal permitirAniadir As Boolean, ByVal verSeleccion As Boolean, ByVal PermitirSeleccionar As Boolean)
        If PermitirBorrar Or permitirAniadir Then
            If PermitirBorrar Then
                TR.Cells.Add(
                      CrearCeldaBorrar(aStrParaId))
            Else
                TR.Cells.Add(cUtilMisc.NewCell("", "", " PWTableCell "))
            End If
        End If

        If verSeleccion Then
            TR.Cells.Add(CrearCeldaSeleccion(aStrParaId, Me.ModoSeleccion, PermitirSeleccionar))
        End If

    End Sub

    ''' <summary>
    ''' A missing design element is never given a cell. Otherwise its Visible_En_columna flag
    ''' decides.
    ''' </summary>
    Protected Overridable Function pAuxComprobar_Si_IncluirCeldaParaElementodiseno(ByVal Edis As cCatalogFormularioElementoDiseno) As Boolean
        Dim pAux As Boolean
        If Edis Is Nothing Then
            pAux = False
        Else
            pAux = Edis.Visible_En_columna
        End If
        pAuxComprobar_Si_IncluirCeldaParaElementodiseno = pAux
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no record set or when an exception is caught. Otherwise it
    ''' returns an ArrayList whose order drives the table's columns.
    ''' </summary>
    Protected Overridable Function pPrepararColumnas() As ArrayList
        Try
            If pSel Is Nothing Then Return Nothing

            Dim vColOrdenadas As New ArrayList

            ' In HTML mode the order follows the column form's fields and buttons, not the
            ' DataTable. Non-field elements are added as the objects themselves, so the list mixes
            ' DataColumn entries with other element types.
            If VisualizarElementosHTML Then
                Dim pColCamposYBotones As ArrayList
                pColCamposYBotones = Me.CampoForm.FomularioParaColumnas.CamposYBotones(False)
                If Not pColCamposYBotones Is Nothing Then
                    For Each pElementoFormulario As Object In pColCamposYBotones
                        If TypeOf (pElementoFormulario) Is cCatalogProcesoCampo Then
                            Dim Campo As cCatalogProcesoCampo
                            Campo = CType(pElementoFormulario, _Apunte.cCatalogProcesoCampo)
                            If Not Campo.Visible_En_Tabla Then Continue For
                            ' Each visible field is matched to the first DataColumn whose name,
                            ' passed through pAuxGenColumna and then trimmed and lower-cased,
                            ' equals the field's ColumnName. Column index 0 is never matched here.
                            ' A field with no matching column adds nothing.
                            For Each vCol As DataColumn In pSel.DataTable.Columns
                                If Not (pSel.DataTable.Columns.IndexOf(vCol) = 0) Then
                                    Dim pAuxCol As String = pAuxGenColumna(vCol.ColumnName).ToLower.Trim

                                    If pAuxCol = Campo.ColumnName.Trim.ToLower Then
                                        vColOrdenadas.Add(vCol)
                                        Exit For
                                    End If
                                End If
                            Next
                        Else
                            vColOrdenadas.Add(pElementoFormulario)
                        End If
                    Next
                End If
            Else
                pPrepararColumnas_Basica(vColOrdenadas)
            End If

            Return vColOrdenadas
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.pPrepararColumnas[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Used when there is no column form: every DataTable column, including the first, is added in
    ''' table order.
    ''' </summary>
    Protected Overridable Sub pPrepararColumnas_Basica_sinFormularioDecolumnas(ByRef ColOrdenadas As ArrayList)
        Dim pAuxCol As DataColumn
        For Each pAuxCol In pSel.DataTable.Columns
            ColOrdenadas.Add(pAuxCol)
        Next
    End Sub

    ''' <summary>
    ''' A field is shown unless its Visible_En_Tabla is exactly No_visible_en_tabla, so every other
    ''' enum value counts as visible.
    ''' </summary>
    Protected Overridable Function MostrarColumnaXPropiedadesDelCampo(ByVal aCampo As cCatalogProcesoCampo) As Boolean
        MostrarColumnaXPropiedadesDelCampo = (aCampo.Visible_En_Tabla <> eVisibleEnTabla.No_visible_en_tabla)
    End Function

    ''' <summary>
    ''' Keeps the DataTable's own column order. Columns mapped to a form field are filtered by
    ''' MostrarColumnaXPropiedadesDelCampo. Columns without a field are always kept. A null list or
    ''' record set leaves the list untouched.
    ''' </summary>
    Protected Overridable Sub pPrepararColumnas_Basica(ByRef ColOrdenadas As ArrayList)
        Try
            If pSel Is Nothing Or ColOrdenadas Is Nothing Then Return
            If (Me.CampoForm.FomularioParaColumnas Is Nothing) Then
                pPrepararColumnas_Basica_sinFormularioDecolumnas(ColOrdenadas)
            Else
                Dim pAuxCol As DataColumn
                Dim pAuxCampoDeFormularioButtons As cCatalogProcesoCampo

                For Each pAuxCol In pSel.DataTable.Columns
                    pAuxCampoDeFormularioButtons = CampoDelFormularioDeColumnasXColumna(pAuxCol)
                    If Not (pAuxCampoDeFormularioButtons Is Nothing) Then
                        'Add Campo
                        If Me.MostrarColumnaXPropiedadesDelCampo(pAuxCampoDeFormularioButtons) Then
                            ColOrdenadas.Add(pAuxCol)
                        End If
                    Else
                        'Es una columna que no esta en formulario de columnas
                        ColOrdenadas.Add(pAuxCol)
                    End If
                Next
            End If
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "pPrepararColumnas_Basica[" & Me.NombreControl & "]")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the list it was given, whatever the grouping level.
    ''' </summary>
    Protected Function pReordenarColumnasSegunNivelDeAgrupacion(ByVal Columnas As ArrayList, ByVal NivelDeAgrupacion As Integer) As ArrayList
        Try

            Return Columnas
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.pReordenarColumnasSegunNivelDeAgrupacion[" & Me.NombreControl & "]")
            Return Columnas
        End Try
    End Function

    ''' <summary>
    ''' Acts as the row-loop condition. It stops at EOF, and when both NPagina and TamanioDePagina
    ''' are positive it continues only while the record set's AbsolutePage equals NPagina. For
    ''' example, with page 2 of size 20, rows are emitted while AbsolutePage is 2; the first row of
    ''' page 3 ends the loop.
    ''' </summary>
    Protected Function pAuxCondicionBucle() As Boolean
        If pSel.EOF Then
            pAuxCondicionBucle = False
        ElseIf CampoForm.NPagina > 0 AndAlso CampoForm.TamanioDePagina > 0 Then
            pAuxCondicionBucle = pSel.AbsolutePage = CampoForm.NPagina
        Else
            pAuxCondicionBucle = True
        End If

    End Function

#Region "REllenar Celda"

    ''' <summary>
    ''' Sets alignment first and then content. Without a field definition the raw text goes straight
    ''' to the generic renderer with translation enabled, and no alignment is set.
    ''' </summary>
    Protected Overridable Sub pAuxRellenarCelda(ByRef TC As TableCell, ByVal ValColumna As Object,
                            ByRef AuxCampo As cCatalogProcesoCampo,
                            ByVal ID As String, ByVal AuxColumnName As String, Optional ByVal Agrupacion As Boolean = False)
        Dim TextoColumna As String

        ' ToString runs before any null check, so the value must not be Nothing.
        TextoColumna = ValColumna.ToString.Trim

        If AuxCampo Is Nothing Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)
            Exit Sub
        End If

        ' The vertical-tabs style replaces alignment with a CSS class for every type. Otherwise
        ' numbers are right-aligned, yes/no values are centred, and everything else is
        ' left-aligned.
        If CampoForm.FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.TabListado_verticales_comoCabeceras Then
            TC.CssClass = " PWTableCellAgrupadoTab "
        ElseIf AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Numero_Real Or AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Numero_Entero Then
            TC.Style("text-align") = "right"
        ElseIf AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Si_No Then
            TC.Style("text-align") = "center"
        Else
            TC.Style("text-align") = "left"
        End If


        ' Dates and numbers are culture-formatted only when CONFIG_CULTURA is enabled. Otherwise
        ' they fall back to the generic renderer without translation, showing the trimmed text as
        ' stored.
        Select Case AuxCampo.Tipo(False).TipoCampo
            Case eTipoCampoformulario.Archivo
                pRellenarCelda_Archivo(TC, TextoColumna, AuxCampo, ID, AuxColumnName, AuxCampo.MiDatoProceso)
            Case eTipoCampoformulario.Web
                pRellenarCelda_Web(TC, TextoColumna, AuxCampo)
            Case eTipoCampoformulario.eMail
                pRellenarCelda_eMail(TC, TextoColumna, AuxCampo)
            Case eTipoCampoformulario.Si_No
                pRellenarCelda_SiNo(TC, TextoColumna, AuxCampo)
            Case eTipoCampoformulario.Campo_Formulario
                pRellenarCelda_CampoFormulario(TC, TextoColumna, AuxCampo)
            Case eTipoCampoformulario.Hipervinculo, eTipoCampoformulario.Texto, eTipoCampoformulario.Comprobacion_Lista, eTipoCampoformulario.Matriz_Comprobacion
                pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)

            Case eTipoCampoformulario.Fecha_Hora, eTipoCampoformulario.Fecha_Hora_Seg, eTipoCampoformulario.Fecha, eTipoCampoformulario.Hora
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    Dim AuxFormatoCheck As String
                    AuxFormatoCheck = Nothing
                    ' Fecha, Fecha_Hora and Fecha_Hora_Seg each pick their own format. Any other
                    ' date type reaching this Else, which is only Hora, uses FormatoHora.
                    If AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Fecha Then
                        AuxFormatoCheck = MiCom.FormatoFecha
                    ElseIf AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Fecha_Hora Then
                        AuxFormatoCheck = MiCom.FormatoFechaHora
                    ElseIf AuxCampo.Tipo(False).TipoCampo = eTipoCampoformulario.Fecha_Hora_Seg Then
                        AuxFormatoCheck = MiCom.FormatoFechaHoraSegundos
                    Else
                        AuxFormatoCheck = MiCom.FormatoHora
                    End If

                    ' The raw value rather than its text is passed, so cCIBFecha can read an
                    ' actual date value.
                    pRellenarCelda_Fecha_Con_formato(TC, ValColumna, AuxCampo, AuxFormatoCheck)

                Else
                    pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
                End If
            Case eTipoCampoformulario.Numero_Entero
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    pRellenarCelda_NumeroEntero(TC, ValColumna, AuxCampo)
                Else
                    pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
                End If
            Case eTipoCampoformulario.Numero_Real
                If MiCom.Habilitado("CONFIG_CULTURA") Then
                    pRellenarCelda_NumeroDecimal(TC, ValColumna, AuxCampo)
                Else
                    pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
                End If
            Case eTipoCampoformulario.lista
                pRellenarCelda_Lista(TC, TextoColumna, AuxCampo, True)
            Case eTipoCampoformulario.Campo_de_codigo_importado
                pRellenarCelda_EditorDeCodigo(TC, TextoColumna, AuxCampo)
            Case Else
                pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
        End Select

    End Sub

    ''' <summary>
    ''' Renders a grouping cell through the normal per-type path with Agrupacion set. It then forces
    ''' left alignment, overriding the right or centre alignment chosen for numbers and yes/no
    ''' values.
    ''' </summary>
    Protected Overridable Sub pRellenarCeldaAgrupada(ByRef TC As TableCell, ByVal aID As String, ByVal aCol As DataColumn)

        Dim AuxColumnName As String
        Dim TextoColumna As String
        Dim AuxCampo As cCatalogProcesoCampo

        AuxColumnName = pAuxGenColumna(aCol.ColumnName)
        TextoColumna = " " & pSel.Campo(aCol.ColumnName).ToString.Trim
        AuxCampo = CampoDelFormularioDeColumnasXColumna(aCol)

        pAuxRellenarCelda(TC, pSel.Campo(aCol.ColumnName), AuxCampo, aID, AuxColumnName, True)
        TC.Style("text-align") = "left"

    End Sub

    ''' <summary>
    ''' Returns the HTML control that was added to the cell, or Nothing after an exception has been
    ''' passed to AddInfo2Exception.
    ''' </summary>
    Protected Overridable Function pRellenarCelda_Generico(ByRef TC As TableCell, ByVal TextoColumna_ As String, ByRef AuxCampo As cCatalogProcesoCampo, ByVal TraducirIdioma As Boolean) As HtmlControl
        Try
            Dim aIdIco, aTextoCelda As String
            aIdIco = String.Empty
            aTextoCelda = String.Empty

            ' Text whose trimmed form starts with either HTML marker is emitted as raw HTML inside
            ' a div. Every occurrence of the marker is removed and the rest goes through GetWord.
            ' These early returns skip icons, tab labels and all width styling.
            If TextoColumna_.Trim.IndexOf(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_NET) = 0 Then
                aTextoCelda = TextoColumna_.Replace(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_NET, String.Empty)
                aTextoCelda = MiCom.GetWord(aTextoCelda, Nothing)
                Dim HTMLctrl As System.Web.UI.HtmlControls.HtmlGenericControl
                HTMLctrl = New HtmlGenericControl("div")
                TC.Controls.Add(HTMLctrl)
                HTMLctrl.InnerHtml = aTextoCelda
                Return HTMLctrl
            ElseIf TextoColumna_.Trim.IndexOf(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN) = 0 Then
                aTextoCelda = TextoColumna_.Replace(cUtilCaracteresEspeciales.INDICADOR_CODIGOHTML_JPLAN, String.Empty)
                aTextoCelda = MiCom.GetWord(aTextoCelda, Nothing)
                Dim HTMLctrl As System.Web.UI.HtmlControls.HtmlGenericControl
                HTMLctrl = New HtmlGenericControl("div")
                TC.Controls.Add(HTMLctrl)

                HTMLctrl.InnerHtml = aTextoCelda
                Return HTMLctrl

            End If


            Dim pAuxConAgrupacionEnTabs As Boolean
            pAuxConAgrupacionEnTabs = (Me.CampoForm.FomularioParaColumnas.Estilo = cCatalogFormulario.eEstiloTabs.TabListado_verticales_comoCabeceras)
            ' With translation on, Grupo_Icono_Idioma splits the text into an icon id and display
            ' text, and the text is then prepared and passed through GetWord. Otherwise only the
            ' icon id is extracted, and the text is prepared without the GetWord step.
            If TraducirIdioma And Not cUtilCaracteresEspeciales.CorrespondeAUncampoformulario(TextoColumna_) Then
                cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, TextoColumna_, aIdIco, aTextoCelda)
                aTextoCelda = pPrepararTextoColumna_(aTextoCelda, True)
                aTextoCelda = MiCom.GetWord(aTextoCelda, Nothing)
            Else
                aIdIco = cUtilCaracteresEspeciales.IdDeIcono(TextoColumna_, Nothing)
                aTextoCelda = pPrepararTextoColumna_(TextoColumna_, True)
            End If

            ' In the vertical-tabs style each cell carries its own label: a div with the display
            ' text taken from the field's Titulo, placed before the value.
            If pAuxConAgrupacionEnTabs AndAlso AuxCampo IsNot Nothing Then
                Dim aDivTitulo As HtmlGenericControl
                Dim IdImateriales, IdTextoLabel As String
                aDivTitulo = New HtmlGenericControl("div")
                aDivTitulo.Attributes("class") = " PWTableCellAgrupadoTab_Label "
                IdImateriales = String.Empty
                IdTextoLabel = String.Empty
                cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, AuxCampo.Titulo, IdImateriales, IdTextoLabel)
                aDivTitulo.InnerHtml = IdTextoLabel & " "
                TC.Controls.Add(aDivTitulo)
            End If


            Dim span As HtmlGenericControl
            span = New HtmlGenericControl("span")

            ' An icon id produces an image, followed by an optional text span. Without an icon id,
            ' the text is written directly into the span.
            If cUtilCadena.IsNotNull(aIdIco) Then
                Dim img As New HtmlImage
                img.Src = cAppIco.UrlIcoXId(aIdIco, MiCom)
                span.Controls.Add(img)

                If cUtilCadena.IsNotNull(aTextoCelda) Then
                    Dim spanTexto As HtmlGenericControl
                    spanTexto = New HtmlGenericControl("span")
                    spanTexto.InnerHtml = aTextoCelda
                    spanTexto.Style("vertical-align") = "top"

                    Dim AuxAnchoPx As Integer
                    ' Width modes apply only when a field is present; without one the Select falls
                    ' to Case Else. For example, if Ancho2Px gives 120 and the mode is
                    ' "max_width", the cell gets max-width:120px. Any other mode keeps text of at
                    ' most 52 characters on one line.
                    AuxAnchoPx = If(AuxCampo Is Nothing, 0, ConvertDim.Ancho2Px(AuxCampo.Width, MiCom))
                    Select Case If(AuxCampo Is Nothing, String.Empty, Me.ModoAjustarAnchoColumnas)
                        Case "min_width"
                            TC.Style("min-width") = AuxAnchoPx.ToString & "px"
                        Case "max_width"
                            TC.Style("max-width") = AuxAnchoPx.ToString & "px"
                        Case "same_width"
                            TC.Style("width") = AuxAnchoPx.ToString & "px"
                        Case Else
                            If spanTexto.InnerText.Length <= 52 Then
                                spanTexto.Style("white-space") = "nowrap"
                            End If
                    End Select

                    If pAuxConAgrupacionEnTabs Then spanTexto.Attributes("class") = " PWTableCellAgrupadoTab_Texto "
                    span.Controls.Add(spanTexto)
                Else
                    'Ponermos CSS anchura minimo y máximo de la columna.
                    If Not AuxCampo Is Nothing Then
                        Dim AncotoPx_ As Integer
                        AncotoPx_ = ConvertDim.Ancho2Px(AuxCampo.Width, MiCom)
                        Select Case Me.ModoAjustarAnchoColumnas
                            Case "min_width"
                                TC.Style("min-width") = AncotoPx_.ToString & "px"
                            Case "max_width"
                                TC.Style("max-width") = AncotoPx_.ToString & "px"
                            Case "same_width"
                                TC.Style("width") = AncotoPx_.ToString & "px"
                        End Select

                        ' The explicit column limits are applied after the width mode and
                        ' overwrite it. For example, mode "min_width" giving 120px followed by
                        ' MinWidthCol=80 leaves min-width at 80px. This icon-only path applies
                        ' them, but the icon-plus-text path above does not.
                        If AuxCampo.MinWidthCol > 0 Then
                            TC.Style("min-width") = AuxCampo.MinWidthCol.ToString & "px"
                        End If
                        If AuxCampo.MaxWidthCol > 0 Then
                            TC.Style("max-width") = AuxCampo.MaxWidthCol.ToString & "px"
                        End If
                        If AuxCampo.FixWidthCol > 0 Then
                            TC.Style("width") = AuxCampo.FixWidthCol.ToString & "px"
                        End If
                    End If
                End If
            Else
                span.InnerHtml = aTextoCelda
                If pAuxConAgrupacionEnTabs Then span.Attributes("class") = " PWTableCellAgrupadoTab_Texto "
                span.Style("vertical-align") = "top"
                'Ponermos CSS anchura minimo y máximo de la columna.
                If Not AuxCampo Is Nothing Then
                    Dim AncotoPx_ As Integer
                    AncotoPx_ = ConvertDim.Ancho2Px(AuxCampo.Width, MiCom)
                    Select Case Me.ModoAjustarAnchoColumnas
                        Case "min_width"
                            TC.Style("min-width") = AncotoPx_.ToString & "px"
                        Case "max_width"
                            TC.Style("max-width") = AncotoPx_.ToString & "px"
                        Case "same_width"
                            TC.Style("width") = AncotoPx_.ToString & "px"
                        Case Else
                            ' In the text-only path the 52-character nowrap rule is set on the
                            ' cell itself, whereas the icon path sets it on the text span.
                            If aTextoCelda.Length <= 52 Then
                                TC.Style("white-space") = "nowrap"
                            End If
                    End Select
                    If AuxCampo.MinWidthCol > 0 Then
                        TC.Style("min-width") = AuxCampo.MinWidthCol.ToString & "px"
                    End If
                    If AuxCampo.MaxWidthCol > 0 Then
                        TC.Style("max-width") = AuxCampo.MaxWidthCol.ToString & "px"
                    End If
                    If AuxCampo.FixWidthCol > 0 Then
                        TC.Style("width") = AuxCampo.FixWidthCol.ToString & "px"
                    End If

                ElseIf aTextoCelda.Length <= 52 Then
                    TC.Style("white-space") = "nowrap"
                End If
            End If
            TC.Controls.Add(span)
            Return span
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.pRellenarCelda_Generico[" & NombreControl & "]")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Field-type values get no special handling: they go to the generic renderer with translation
    ''' enabled.
    ''' </summary>
    Protected Overridable Sub pRellenarCelda_CampoFormulario(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As cCatalogProcesoCampo)
        pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)
    End Sub
    Protected Overridable Sub pRellenarCelda_SiNo(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As cCatalogProcesoCampo)
        ' When the form uses SQL view fields, the value is shown as text. Otherwise only "0" and
        ' "1" add checkbox classes, and any other value leaves the cell with no content.
        If CampoForm.UsarSqlCamposVista Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, True)
        Else
            Select Case TextoColumna.Trim()
                Case "0"
                    TC.CssClass &= " PWCheckBoxGridSL PWChkUnMark "
                Case "1"
                    TC.CssClass &= " PWCheckBoxGridSL PWChkMark "
            End Select
        End If
    End Sub
    ''' <summary>
    ''' A String value is kept as trimmed text. A numeric value of another type is rounded by CLng
    ''' and formatted with group separators in the employee's culture, for example 1234567 becomes
    ''' "1,234,567" under en-US. An empty value renders an empty generic cell.
    ''' </summary>
    Protected Overridable Sub pRellenarCelda_NumeroEntero(ByRef TC As TableCell, ByVal TextoColumna As Object, ByRef AuxCampo As cCatalogProcesoCampo)
        Dim txtAux As String

        If cUtilCadena.IsNull(TextoColumna.ToString) Then
            pRellenarCelda_Generico(TC, String.Empty, AuxCampo, False)
            Exit Sub
        End If

        txtAux = String.Empty
        If TypeOf (TextoColumna) Is String Then
            txtAux = TextoColumna.ToString.Trim
        Else
            If IsNumeric(TextoColumna) Then
                txtAux = CStr(CLng(TextoColumna).ToString("N0", MiCom.MiEmpleadoObject.CultureInfo))
            Else
                txtAux = TextoColumna.ToString.Trim
            End If
        End If

        pRellenarCelda_Generico(TC, txtAux, AuxCampo, False)
    End Sub
    ''' <summary>
    ''' Uses "N" followed by the field's Decimales as the format. For example, with Decimales=2 and
    ''' the en-US culture, 1234.5 becomes "1,234.50". String values are shown trimmed, unformatted.
    ''' </summary>
    Protected Overridable Sub pRellenarCelda_NumeroDecimal(ByRef TC As TableCell, ByVal TextoColumna As Object, ByRef AuxCampo As cCatalogProcesoCampo)
        Dim txtAux As String
        If cUtilCadena.IsNull(TextoColumna.ToString) Then
            pRellenarCelda_Generico(TC, String.Empty, AuxCampo, False)
            Exit Sub
        End If

        txtAux = String.Empty
        If TypeOf (TextoColumna) Is String Then
            txtAux = TextoColumna.ToString.Trim
        Else
            If IsNumeric(TextoColumna) Then
                txtAux = CDbl(TextoColumna).ToString("N" & AuxCampo.Decimales, MiCom.MiEmpleadoObject.CultureInfo)
            Else
                txtAux = TextoColumna.ToString.Trim
            End If
        End If
        pRellenarCelda_Generico(TC, txtAux, AuxCampo, False)
    End Sub
    ''' <summary>
    ''' Parses the value with the given format and the user's culture, optionally shifts it between
    ''' time zones, and then renders it with the same format string.
    ''' </summary>
    Protected Overridable Sub pRellenarCelda_Fecha_Con_formato(ByRef TC As TableCell, ByVal ValorColumna As Object, ByRef AuxCampo As cCatalogProcesoCampo, ByVal FormatoFecha As String)
        If cUtilCadena.IsNull(ValorColumna.ToString) Then
            pRellenarCelda_Generico(TC, String.Empty, AuxCampo, False)
            Exit Sub
        End If

        Dim CIBFecha_ As New cCIBFecha(ValorColumna, FormatoFecha, MiCom.Cultura)
        If Not AuxCampo Is Nothing Then
            If AuxCampo.Convertir_Fecha_A_ZonaHoraria Then
                'Los campos fecha estan guardados en las bases de datos como si estuvieran en UTC
                'Pasamos UTC a zona horaria LOCAL
                'Y damos el formato local en el que dicha fecha aparecerán en el formulario.

                'Observar que la fecha leída es una función ZONA HORARIA ==> UTC
                Dim AuxUTC As Date
                Dim AuxHorarioLocal As Date
                ' The parsed date is first treated as server-local time and converted to UTC, and
                ' then converted from UTC into the employee's time zone. The reformatted result
                ' therefore depends on both zones.
                AuxUTC = cTimeZoneInfo.LocalTimeZoneInfo().ConvertTimeZoneDateToUTC(CIBFecha_.Fecha)   'Como la base de datos nos da la hora UTC
                'La transformamos a hora local
                AuxHorarioLocal = MiCom.MiEmpleadoObject.TimeZone.ConvertUTCToTimeZoneDate(AuxUTC) 'Convertimos hora UTC a Hora ZONA LOCAL
                CIBFecha_ = New cCIBFecha(AuxHorarioLocal)
            End If
        End If

        pRellenarCelda_Generico(TC, CIBFecha_.ToString(FormatoFecha), AuxCampo, False)

    End Sub

    Protected Overridable Sub pRellenarCelda_Web(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As cCatalogProcesoCampo)
        Dim AuxTexto As String
        If cUtilCadena.IsNull(TextoColumna) Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
        Else
            AuxTexto = pPrepararTextoColumna_(TextoColumna, True)

            Dim HREF As String
            HREF = TextoColumna
            If HREF.ToLower.IndexOf("www.") = 0 Then HREF = "http://" & HREF
            HREF = pAuxHrefNavegable(HREF)

            Dim img As New HtmlImage
            img.Attributes("class") = " PWicono PWicono_app_control_table "
            img.Src = cAppIco.UrlIcoXNombre("Web_link.gif", MiCom)
            img.Style("cursor") = "pointer"
            ' The link target is quoted through Str2JavascriptParametro before being put inside
            ' the window.open call.
            img.Attributes("onclick") = "javascript:window.open(" & cUtilCadena.Str2JavascriptParametro(HREF, "'") & ",'',''); StopEvent(event);"

            Dim span As HtmlGenericControl
            span = New HtmlGenericControl("span")
            span.InnerHtml = " " & AuxTexto
            TC.Style("white-space") = "nowrap"
            TC.Controls.Add(img)
            TC.Controls.Add(span)
        End If


    End Sub
    Private Shared Function pAuxHrefNavegable(ByVal aHref As String) As String
        Dim vUri As Uri = Nothing
        If Uri.TryCreate(aHref, UriKind.Absolute, vUri) AndAlso
           (vUri.Scheme = Uri.UriSchemeHttp OrElse vUri.Scheme = Uri.UriSchemeHttps OrElse vUri.Scheme = Uri.UriSchemeFtp) Then
            Return aHref
        End If
        Dim vDosPuntos As Integer = aHref.IndexOf(":"c)
        Dim vFinEsquema As Integer = aHref.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        If vDosPuntos < 0 OrElse (vFinEsquema >= 0 AndAlso vFinEsquema < vDosPuntos) Then Return aHref
        Return "http://" & aHref
    End Function
    ''' <summary>
    ''' Follows the same layout as the web cell, a clickable icon plus the prepared text. The click
    ''' navigates to "mailto:" followed by the raw column text, quoted for JavaScript. An empty
    ''' value renders an empty generic cell.
    ''' </summary>
    Protected Overridable Sub pRellenarCelda_eMail(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As cCatalogProcesoCampo)
        Dim AuxTexto As String
        If cUtilCadena.IsNull(TextoColumna) Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
        Else
            AuxTexto = pPrepararTextoColumna_(TextoColumna, True)
            Dim img As New HtmlImage
            img.Attributes("class") = " PWicono PWicono_app_control_table "
            img.Src = cAppIco.UrlIcoXNombre("mail.gif", MiCom)
            img.Style("cursor") = "pointer"
            img.Attributes("onclick") = "javascript:location.href=" & cUtilCadena.Str2JavascriptParametro("mailto:" & TextoColumna, "'") & "; StopEvent(event);"

            Dim span As HtmlGenericControl
            span = New HtmlGenericControl("span")
            span.InnerHtml = " " & AuxTexto
            TC.Style("white-space") = "nowrap"
            TC.Controls.Add(img)
            TC.Controls.Add(span)
        End If

    End Sub
#End Region
End Class
