' Renders an agenda list as an HTML table inside a form field, with optional follow-up mark, type
' icon and hidden preview rows per record, driven by the advanced properties of the field's
' catalog component. CrearTabla walks the data cursor pSel once, grouping rows, building each row
' through pCrearRowDeDeDatos, which gates per-row options on whether the record belongs to the
' current user, and then pCrearRowDeDatosVacio and pCrearCeldaOperaciones. The pRec_ fields hold a
' snapshot of the options taken at the start of CrearTabla, and every row-building method reads
' that snapshot. The header adds one operation cell per enabled option, and every row adds either
' the real cell or an empty placeholder, so column counts line up. Row clicks and the server
' button lead to the OpenAgenda result function, with the record id normalised to an invariant
' integer string.
Imports _Apunte
Imports _Comunes
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class cControlCampoFormularioVistaAgenda
    Inherits cControlCampoformulario

    Sub New(ByRef P As Page)
        MyBase.New(P)

    End Sub

#Region "Propiedades Favorito,visto,vistaprevia"
    ''' <summary>
    ''' Reads the "ag_marca" advanced property, defaulting to True when absent; the CType throws
    ''' InvalidCastException if CampoForm is not a cCatalogComponentePlan, as do the three sibling
    ''' properties.
    ''' </summary>
    Protected overridable ReadOnly Property pFavorito() As Boolean
        Get
            With CType(MyBase.CampoForm, _Apunte.cCatalogComponentePlan)
                Return .PropiedadesAvanzadas.ItemValueBool("ag_marca", True)
            End With
        End Get
    End Property

    ''' <summary>
    ''' Reads "ag_preview", default True; when on, each data row gets a hidden preview row after it
    ''' and a preview header cell.
    ''' </summary>
    Protected overridable ReadOnly Property pVistaPrevia() As Boolean
        Get
            With CType(MyBase.CampoForm, _Apunte.cCatalogComponentePlan)
                Return .PropiedadesAvanzadas.ItemValueBool("ag_preview", True)
            End With
        End Get
    End Property

    ''' <summary>
    ''' Reads "ag_visto", default True; when on, rows owned by the current user are shown bold until
    ''' their XVISTO column is true.
    ''' </summary>
    Protected overridable ReadOnly Property pVisto() As Boolean
        Get
            With CType(MyBase.CampoForm, _Apunte.cCatalogComponentePlan)
                Return .PropiedadesAvanzadas.ItemValueBool("ag_visto", True)
            End With
        End Get
    End Property
    ''' <summary>
    ''' Reads "ag_tipo", default False, so the type icon column is off unless configured.
    ''' </summary>
    Protected overridable ReadOnly Property pTipo() As Boolean
        Get
            With CType(MyBase.CampoForm, _Apunte.cCatalogComponentePlan)
                Return .PropiedadesAvanzadas.ItemValueBool("ag_tipo", False)
            End With
        End Get
    End Property
#End Region
    Protected Proceso As String = String.Empty
    ''' <summary>
    ''' Snapshot fields filled at the start of CrearTabla from the properties above; row and cell
    ''' builders read these rather than the properties, so all rows of one render use the same
    ''' settings.
    ''' </summary>
    Protected pRec_VistaPrevia As Boolean = False
    Protected pRec_Marca As Boolean = False
    Protected pRec_Visto As Boolean = False
    Protected pRec_SoloLectura As Boolean = False
    Protected pRec_tipo As Boolean = False
#Region "Creación de la tabla"
    ''' <summary>
    ''' Builds the whole table in one pass over pSel: header row, one data row per distinct id,
    ''' optional preview rows, count tooltip, pagination, label and buttons. Returns the outer div,
    ''' an empty div when the control is hidden, or Nothing if any exception is raised.
    ''' </summary>
    Protected Overrides Function CrearTabla(SoloLectura As Boolean,
                                            Ctrl As System.Web.UI.Control,
                                            Optional ByVal obtenerSeleccionados As Boolean = True) As Control
        Dim ValoresDeAgrupaciones() As Integer
        Dim Expandir_Colapsar As Boolean
        Dim Expandir_Colapsar_N_XDefecto As Integer
        Dim PNC As Boolean

        Dim MiId As String = Me._Nombre
        Dim Visible As Boolean = Me.Visible
        Expandir_Colapsar = Me.ExpandrirColapsarAgrupaciones
        Expandir_Colapsar_N_XDefecto = Me.ExpandrirColapsarAgrupaciones_NivelXDefecto
        ' Delete and add are switched off for agenda lists, and editing needs both a writable call
        ' and PermitidoEditar.
        pRec_SoloLectura = SoloLectura
        pRec_TablaCreada = True
        Me.pRec_PermitirBorrar = False
        Me.pRec_PermitirAniadir = False
        Me.pRec_EstabaPermitidoAniadir = False
        Me.pRec_PermitirEditar = Not SoloLectura And Me.PermitidoEditar
        ' Option snapshot must be taken before pCrearCabecerasParacolumnas and the row loop, which
        ' both read these fields to decide which cells exist.
        pRec_Marca = Me.pFavorito
        pRec_Visto = Me.pVisto
        pRec_VistaPrevia = Me.pVistaPrevia
        pRec_tipo = Me.pTipo
        ' Header display is the negation of MiCom.EsExplorer9_O__Menor and is reused for
        ' InicializarControlTabla, MostrarCabecera and FijarCabeceras below.
        Dim MostrarCabeceras As Boolean = Not Me.MiCom.EsExplorer9_O__Menor()
        ' Collects row ids that need asynchronous content; it is recreated on every build so ids
        ' from an earlier render are not carried over.
        pListaRowsConContenidoAsincrono = New System.Text.StringBuilder
        Dim HayRegistrosQueMostrar As Boolean = False
        Try


            ' Stays False while building and is only set True again just before the successful
            ' return, so a hidden control or an exception leaves it False.
            pRec_TablaCreada = False
            ' DivTablaDatos must exist before any row is built, because pCrearRowDeDatosVacio adds
            ' each row's hidden edit button to it.
            Me.DivTablaDatos = New HtmlControls.HtmlGenericControl("div")
            If Not Visible Then Return DivTablaDatos
            ' PNC is True when the process record has no id yet and the component does not omit
            ' the parent id from its SQL columns; it is passed on to table initialisation.
            PNC = cUtilCadena.IsNull(CType(Me.Datoform, _Apunte.cDatoProceso).IdRegistroDatos) And Not Me.CampoForm.AuxOmitirPadreIdEnSQLColumnas(CType(Me.Datoform, _Apunte.cDatoProceso).IdRegistroDatos)
            Me.InicializarControlTabla(MostrarCabeceras, PNC)
            Me.ComprobarSeleccionados(SoloLectura)

            Me.pContRowsMostrados = 0
            Dim Par As Boolean = False

            If Me.pRec_Columnas IsNot Nothing Then

                ' Number of grouping levels; it sizes ValoresDeAgrupaciones and the per-row group
                ' CSS loop.
                Dim Niveles As Integer = ComprobarAgrupacion()
                Dim Cont As Integer = 0
                Dim pRec_IndiceUltimacolumnaDeDatos As Integer = 0
                Dim hayQueMostrarLinks As Boolean = False
                Dim TRCabecera As TableHeaderRow = pCrearCabecerasParacolumnas(Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, Niveles, Cont, hayQueMostrarLinks, pRec_IndiceUltimacolumnaDeDatos)
                MiTablaDatos.Rows.Add(TRCabecera)
                MostrarCabecera(hayQueMostrarLinks, MostrarCabeceras, TRCabecera)

                Dim NombreCampoSQLIdRow As String = Me.CampoForm.NombreIdColumnSQLObtenerDatosParaColumnas

                ' Falls back to the AGENDA column as row identifier when the component names none.
                If cUtilCadena.IsNull(NombreCampoSQLIdRow) Then NombreCampoSQLIdRow = "AGENDA"

                ' Ids are added by pCrearRowDeDatosVacio as rows are created and checked below, so
                ' a repeated id in the result set yields only one row.
                Me.pListaIds = New Collections.ArrayList
                Dim ValoresAgrupacionAnterior As New Collections.ArrayList
                Dim ContRowPadre As Integer = 1
                Dim ValorbusquedaAgrupacionAnterior As String = Nothing
                Dim PrimercicloWhile As Boolean = True
                Dim primerciclodeagrupacion As Boolean = True 'Indica que es la primera vez del grupo actual.
                Dim css As String = String.Empty
                Me.InicializarPaginacion()
                Dim EstabaEditando As Boolean = False
                ' Gives indices 0 to Niveles; the CSS loop reads only 0 to Niveles-1.
                ReDim Preserve ValoresDeAgrupaciones(Niveles)
                While pAuxCondicionBucle()
                    Dim XTipoAgenda As Integer = CType(Me.pSel, _Comunes.cSelect_).CampoNumSiExiste("XCONTRATO", -1)
                    Dim vistaprevia As Boolean = pVistaPrevia
                    Dim IdRowAux As String = CType(Me.pSel, _Comunes.cSelect_).Campo(NombreCampoSQLIdRow).ToString
                    ' Grouping runs before the duplicate check, so group header rows and the css
                    ' value are updated for every record read, shown or not.
                    EjecutarAgrupacion(Niveles, ValorbusquedaAgrupacionAnterior, ContRowPadre, ValoresAgrupacionAnterior, PrimercicloWhile, Par, ValoresDeAgrupaciones, Me.pRec_SoloLectura, IdRowAux, TRCabecera, Expandir_Colapsar, Expandir_Colapsar_N_XDefecto, primerciclodeagrupacion, css)
                    ' An id already in pListaIds produces no second row; the cursor just moves to
                    ' the next record.
                    If pListaIds.Contains(IdRowAux) Then
                        'Estoy en una agrupación
                        'actualizo el id de la row padre y el contador
                        'me salto a la siguiente row
                        CType(Me.pSel, _Comunes.cSelect_).MoveNext()
                    Else
                        Dim TR As TableRow = pCrearRowDeDeDatos(Id2strParaId(IdRowAux), Par, Me.pRec_PermitirEditar, _
                                                               Me.pRec_PermitirBorrar, Me.pRec_PermitirAniadir, _
                                                               Me.pRec_VerSeleccion, Me.pRec_PermitirSeleccionar, _
                                                               Niveles, Me.pRec_Columnas, Me.pRec_ColeccionDeCamposUtilizadosParaTabla, _
                                Me.MiControlFormularioContenedor)

                        Me.MiTablaDatos.Rows.Add(TR)
                        'Hay datos que mostrar
                        HayRegistrosQueMostrar = True

                        'Si tenemos habilitada la muestra de primer vistazo, forzamos a que se pinte siempre

                        If Me.pRec_VistaPrevia Then Me.MiTablaDatos.Rows.Add(Me.CrearRowPreview(TR, Id2strParaId(IdRowAux)))

                        Dim CssAgrupacion As String = String.Empty
                        ' Builds a class per grouping level from the group values, e.g. one level
                        ' with value 3 gives " G3"; two levels with 3 and 5 give " G3  G3G5".
                        For nivel As Integer = 0 To Niveles - 1
                            CssAgrupacion = CssAgrupacion & " " & CssAgrupacion & "G" & CStr(ValoresDeAgrupaciones(nivel))
                        Next
                        TR.CssClass = TR.CssClass & CssAgrupacion & css

                        ' Last-cell treatment applies only when the last data column index is
                        ' above 1 and RowLastColumn is set.
                        If pRec_IndiceUltimacolumnaDeDatos > 1 AndAlso Me.RowLastColumn Then
                            Me.TratamientoUltimaCelda(TR, pRec_IndiceUltimacolumnaDeDatos)
                        End If
                    End If
                End While
                If Not EstabaEditando AndAlso Not cUtilCadena.IsNull(Me.EdicionrowInfo.IdRowEditandose) Then Me.EdicionrowInfo.IdRowEditandose = String.Empty

                ' More than one row means the header plus at least one data row; the record count
                ' tooltip is attached to the header row at index 0.
                If MiTablaDatos.Rows.Count > 1 Then


                    Dim PosicionId As Integer = 0
                    Dim TRdatos As TableRow = MiTablaDatos.Rows(PosicionId)
                    ' With a single page the tooltip shows the total, e.g. "57 Registros"; with
                    ' several pages it shows shown over total, e.g. "20 / 57 Registros", the word
                    ' coming from GetWord on "count_reg_txt".
                    If Me.pSel.PageCount <= 1 Then
                        _Comunes.cUtilMisc.faux_set_tooltip(pPag, _
                                                            TRdatos, _
                                                            Me.pSel.Count.ToString & " " & _
                                                            Me.MiCom.GetWord(CType(Me.CampoForm, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), _
                                                            _Comunes.cUtilMisc.TooltipPosition.top, _
                                                            "")
                    Else
                        _Comunes.cUtilMisc.faux_set_tooltip(pPag, _
                                                            TRdatos, _
                                                            Me.pContRowsMostrados.ToString & " / " & Me.pSel.Count.ToString & " " & _
                                                            Me.MiCom.GetWord(CType(Me.CampoForm, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing), _
                                                            _Comunes.cUtilMisc.TooltipPosition.top, _
                                                            "")
                    End If
                End If
                If Me.pRec_PermitirAniadir Then
                    ' The add link spans the header row's cell count, so it covers every column.
                    Me.MiTablaDatos.Rows.Add(Me.Crear_Link_AniadirEnTabla(MiTablaDatos.Rows(0).Cells.Count))
                End If
            End If

            Me.DivContenedorTabla.Controls.Add(Me.MiTablaDatos)
            Me.DivTablaDatos.Controls.Add(Me.DivContenedorTabla)
            ' Client script sizes the table to its container using both control IDs, so those IDs
            ' must be set before this point.
            Me.DivTablaDatos.Controls.Add(cUtilMisc.fAux_Script("AjustarTamanioCampoFormulario('" & Me.MiTablaDatos.ID & "','" & Me.DivContenedorTabla.ID & "');"))

            ' The hidden expand/collapse status field is needed only when groups can be expanded
            ' or collapsed.
            If Expandir_Colapsar Then Me.pCrea_HiDExpandCollapseStatus()

            Me.DivTablaDatos.Controls.Add(Me.CrearBotonOcultoDeOrdenar)

            If MostrarCabeceras Then
                Me.FijarCabeceras()
            End If
            Dim MostrarPaginacion As Boolean = False
            ' The pagination menu is added only when CrearMenuDePaginacion reports it was built;
            ' IrAUnaPagina handles page changes, and the flag is passed to DimensionarTabla.
            If Me.CrearMenuDePaginacion(AddressOf IrAUnaPagina) Then
                MostrarPaginacion = True
                Me.DivTablaDatos.Controls.Add(MiMenuDePaginacion)
            End If

            If Me.pIncluirLabel Then
                If CampoForm.ConContadorDeRegistros And pSel IsNot Nothing Then
                    ' IIf evaluates both branches, but both are plain string building; with 57
                    ' records the label suffix is "  (57 Registros)", with zero records it is
                    ' empty.
                    Dim aux As String = IIf(pSel.Count > 0, "  (" & pSel.Count.ToString & " " & Me.MiCom.GetWord(CType(Me.CampoForm, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("count_reg_txt", "¬Registros"), Nothing) & ")", "")
                    Me.fAux_CrearLabel(pPosicionar, pTopBase, pLeftBase, pVisible, aux)
                Else
                    Me.fAux_CrearLabel(pPosicionar, pTopBase, pLeftBase, pVisible, "")
                End If
                ' Excel export needs the component option and at least one record; AndAlso stops
                ' the Count call when pSel is Nothing.
                If Me.CampoForm.ExportarAExcel And pSel IsNot Nothing AndAlso pSel.Count > 0 Then
                    Me.CrearBotonDeExportarAExcel(Me.L)
                End If
                Me.CrearBoton_DiseniarFormularioDeColumnas(Me.L)
            End If

            If Not HayRegistrosQueMostrar Then
                ' Marks the container with PWTablaSinDatos when no data row was added, including
                ' when there are no columns at all.
                Me.DivContenedorTabla.Attributes("class") = Me.DivContenedorTabla.Attributes("class") & " PWTablaSinDatos "


            End If

            pRec_TablaCreada = True
            Me.DimensionarTabla(Me.DivContenedorTabla, MostrarPaginacion)
            Return Me.DivTablaDatos

        Catch ex As Exception
            ' Adds the control name to the exception and returns Nothing instead of the div, so
            ' callers must handle a Nothing result.
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormularioAgenda.CrearTabla[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the hidden row placed under a data row; its single cell spans all cells of that row,
    ''' so TRDatos must already hold all its cells.
    ''' </summary>
    Protected Function CrearRowPreview(ByVal TRDatos As TableRow, ByVal IdRowAux As String) As TableRow
        'Nada más crear el componente pediremos la información adicional pertinente para mostrar el preview
        Dim TRPrevieW As New TableRow
        Dim TDContenedordePreview As New TableCell
        TDContenedordePreview.ColumnSpan = TRDatos.Cells.Count
        TRPrevieW.Cells.Add(TDContenedordePreview)
        TRPrevieW.Style("display") = "none"
        TRPrevieW.Attributes("class") = " PWTRCampoForm "
        ' Row and cell IDs combine the control's unique name with the row id so each preview
        ' target is distinct within the page.
        TRPrevieW.ID = "TRPrevieW_" & Me.NombreControlUnico & IdRowAux
        TDContenedordePreview.ID = "TDPrevieW_" & Me.NombreControlUnico & IdRowAux
        TRPrevieW.CssClass = " PWPrimerVistazoContainer "

        Return TRPrevieW
    End Function
#End Region
    ''' <summary>
    ''' Creates one header cell for an extra operation column, with the standard header icon
    ''' formatting applied by InicializarIconoCabecera.
    ''' </summary>
    Protected Overridable Function pCrearCeldaOperacion(ByVal tipoOpcion As eOpcionAgenda) As TableHeaderCell
        Dim TH As New TableHeaderCell
        Me.InicializarIconoCabecera(TH)
        Select Case tipoOpcion
            Case eOpcionAgenda.Marca
            Case eOpcionAgenda.Preview
        End Select
        Return TH
    End Function
#Region "Cabeceras de tabla"
    ''' <summary>
    ''' Header cells for mark, preview and type are added only when the matching snapshot flag is
    ''' on, after the base operation cells and before the field columns.
    ''' </summary>
    Public Overrides Function pCrearCabecerasParacolumnas(ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal NivelDeAgrupacion As Integer, ByRef Cont As Integer, ByRef OcultarCabecera As Boolean, ByRef IndiceDeUltimacolumnaDeDatos As Integer) As TableHeaderRow
        'Esta función está sobreescrita por que la accion perform-footer del grid del plan, no admite header 

        Dim TRCabecera As TableHeaderRow = Me.pAuxCrearCabecerasOperaciones(aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar)

        If Me.pRec_Marca Then
            TRCabecera.Cells.Add(Me.pCrearCeldaOperacion(eOpcionAgenda.Marca))
        End If
        If Me.pRec_VistaPrevia Then
            TRCabecera.Cells.Add(Me.pCrearCeldaOperacion(eOpcionAgenda.Preview))
        End If
        If Me.pRec_tipo Then
            TRCabecera.Cells.Add(Me.pCrearCeldaOperacion(eOpcionAgenda.Tipo))
        End If

        pCrearCabecerasCampos(TRCabecera, aPermitirBorrar, aPermitirAniadir, aVerSeleccion, aPermitirSeleccionar, Columnas, ColeccionDeCamposUtilizadosParaTabla, NivelDeAgrupacion, Cont, OcultarCabecera, IndiceDeUltimacolumnaDeDatos)
        ' Marks the row as header section so it renders in the table head, which FijarCabeceras
        ' relies on to fix the headers.
        TRCabecera.TableSection = TableRowSection.TableHeader

        Return TRCabecera

    End Function

#End Region
#Region "Creación de filas"
    ''' <summary>
    ''' Mark, seen and preview are allowed only when the row's XCONTRATO equals the current user's
    ''' MiContratoId; a missing column yields -1, which matches only a -1 user id. E.g. user 12 on a
    ''' row of user 7 gets placeholder cells and normal weight. Type is not gated by ownership.
    ''' </summary>
    Public Overrides Function pCrearRowDeDeDatos(ByVal aStrParaId As String, ByVal aPar As Boolean, ByVal aPermitirEditar As Boolean, ByVal aPermitirBorrar As Boolean, ByVal aPermitirAniadir As Boolean, ByVal aVerSeleccion As Boolean, ByVal aPermitirSeleccionar As Boolean, ByVal aNivelDeAgrupacion As Integer, ByVal Columnas As ArrayList, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal ControlFormularioContenedor As cControlFormulario) As TableRow

        Dim IdUsuario As Integer = Me.MiCom.MiContratoId
        Dim esusuarioactivo As Boolean = (IdUsuario = CType(Me.pSel, _Comunes.cSelect_).CampoNumSiExiste("XCONTRATO", -1))
        Dim aPermitirMarca As Boolean = pRec_Marca And esusuarioactivo
        Dim aPermitirVisto As Boolean = pRec_Visto And esusuarioactivo
        Dim aPermitirPreview As Boolean = pRec_VistaPrevia And esusuarioactivo
        Return pCrearRowDeDeDatos_ModoNormal(aStrParaId, aPar, aPermitirEditar, aPermitirBorrar, aPermitirAniadir,aVerSeleccion, aPermitirSeleccionar, aPermitirMarca, aPermitirVisto,pRec_tipo, aPermitirPreview, aNivelDeAgrupacion, Columnas,ColeccionDeCamposUtilizadosParaTabla, ControlFormularioContenedor)

    End Function
    ''' <summary>
    ''' Builds the row shell with its operation cells first, then the field cells from the record.
    ''' </summary>
    Public Function pCrearRowDeDeDatos_ModoNormal(ByVal aStrParaId As String, ByVal Par As Boolean, _
                                          ByVal aPermitirEditar As Boolean, _
                                          ByVal aPermitirBorrar As Boolean, _
                                          ByVal aPermitirAniadir As Boolean, _
                                          ByVal aVerSeleccion As Boolean, _
                                          ByVal aPermitirSeleccionar As Boolean, _
                                          ByVal aPermitirMarca As Boolean, _
                                          ByVal aPermitirVisto As Boolean, _
                                          ByVal aPermitirTipo As Boolean, _
                                          ByVal aPermitirPreview As Boolean, _
                                          ByVal NivelDeAgrupacion As Integer, _
                                          ByVal Columnas As ArrayList, _
                                          ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, _
                                          ByVal ControlFormularioContenedor As cControlFormulario) As TableRow

        Dim TR As TableRow = pCrearRowDeDatosVacio(aStrParaId, Par, aPermitirEditar, _
                                                   aPermitirBorrar, aPermitirAniadir, _
                                                   aVerSeleccion, aPermitirSeleccionar, _
                                                   aPermitirMarca, aPermitirVisto, aPermitirTipo, aPermitirPreview)

        ' MostrarDatosRow takes the raw record id, so the id-safe form is converted back.
        Dim astrId As String = strParaId2Id(aStrParaId)

        MostrarDatosRow(Columnas, NivelDeAgrupacion, TR, ColeccionDeCamposUtilizadosParaTabla, astrId)
        Return TR
    End Function

    ''' <summary>
    ''' Creates a data row with its ID, click handler, CSS and operation cells but no field cells.
    ''' It also registers the id in pListaIds, which drives the duplicate check in CrearTabla, and
    ''' adds the row's hidden edit button to DivTablaDatos.
    ''' </summary>
    Public Function pCrearRowDeDatosVacio(ByVal aStrParaId As String, ByVal Par As Boolean, _
                                                       ByVal PermitirEditar As Boolean, _
                                                       ByVal PermitirBorrar As Boolean, _
                                                       ByVal PermitirAniadir As Boolean, _
                                                       ByVal VerSeleccion As Boolean, _
                                                       ByVal PermitirSeleccionar As Boolean, _
                                                       ByVal aPermitirMarca As Boolean, _
                                                       ByVal aPermitirVisto As Boolean, _
                                                       ByVal aPermitirTipo As Boolean, _
                                                       ByVal aPermitirPreview As Boolean) As TableRow

        Dim TR As New TableRow

        Me.pListaIds.Add(strParaId2Id(aStrParaId))
        Me.DivTablaDatos.Controls.Add(pCrearBotornDeEditarRow(aStrParaId))
        TR.ID = CAMPOFORM_TR_ & Me.NombreControlUnico & aStrParaId
        Dim EsEditable As Boolean = cUtilCadena.IsNotNull(Me.CampoForm.TxtSQLAccionAlEditar)
        ' The row is clickable only when the popup form mode is enabled or the component has edit
        ' SQL; otherwise it gets an empty handler and the default cursor.
        If Me.CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.Deshabilitado And Not esEditable Then
            TR.Attributes("onclick") = ""
            TR.Style("cursor") = "auto"
        Else
            TR.Attributes("onclick") = Me.get_onclick_jsCode_DisparaCalculoAsincrono(aStrParaId)
            TR.Style("cursor") = "pointer"
        End If
        ' Non-editable rows get PWTableRowDisabled; otherwise Par picks between the two
        ' alternating row classes. Every data row also gets PWTRDatosAgenda.
        TR.CssClass = IIf(Not PermitirEditar, " PWTableRowDisabled ", IIf(Par, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 ")) & " PWTRDatosAgenda "
        pCrearCeldaOperaciones(aStrParaId, TR, PermitirBorrar, PermitirAniadir, VerSeleccion, PermitirSeleccionar, aPermitirMarca, aPermitirVisto, aPermitirTipo, aPermitirPreview)

        Return TR
    End Function
#End Region
    ''' <summary>
    ''' Adds the base operation cells, then mark, type and preview cells. When an option is enabled
    ''' but not allowed for this row, an empty cell is added instead, so each row has as many cells
    ''' as the header.
    ''' </summary>
    Protected Sub pCrearCeldaOperaciones(ByVal aStrParaId As String, ByRef TR As TableRow, ByVal PermitirBorrar As Boolean, ByVal permitirAniadir As Boolean, ByVal verSeleccion As Boolean, ByVal PermitirSeleccionar As Boolean, ByVal aPermitirMarca As Boolean, ByVal aPermitirVisto As Boolean, ByVal aPermitirTipo As Boolean, ByVal aPermitirPreview As Boolean)
        MyBase.pCrearCeldaOperaciones(aStrParaId, TR, PermitirBorrar, permitirAniadir, verSeleccion, PermitirSeleccionar)
        If aPermitirMarca Then
            TR.Cells.Add(CrearCeldaMarca(aStrParaId))
        Else
            Dim TDNoVisto As New TableCell
            TDNoVisto.CssClass = " PWTableCell  PWTableCellHeaderIcon "
            If pRec_Marca Then
                TR.Cells.Add(TDNoVisto)
            End If
        End If
        If aPermitirVisto Then
            ' Bold marks unseen records: XVISTO false or missing gives bold text, true gives
            ' normal weight.
            TR.Font.Bold = Not CType(pSel, cSelect_).CampoBoolSiExiste("XVISTO", False, False)
        End If
        ' CrearCeldaTipo returns Nothing when the record has no XTIPO, so a placeholder is used
        ' then as well.
        Dim TDTipoDatos As TableCell = If(aPermitirTipo, CrearCeldaTipo(aStrParaId), Nothing)
        If TDTipoDatos IsNot Nothing Then
            TR.Cells.Add(TDTipoDatos)
        Else
            Dim TDTipo As New TableCell
            TDTipo.CssClass = " PWTableCell  PWTableCellHeaderIcon "
            If pRec_tipo Then
                TR.Cells.Add(TDTipo)
            End If
        End If

        If aPermitirPreview Then
            'La cela donde se introduce el contenido que previsualiza el plan
            TR.Cells.Add(CrearCeldaPreview(aStrParaId, TR.ID))
        Else
            Dim TDNoVisto As New TableCell
            TDNoVisto.CssClass = " PWTableCell  PWTableCellHeaderIcon "
            If pRec_VistaPrevia Then
                TR.Cells.Add(TDNoVisto)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Preview trigger cell; stopPropagation keeps the click from also firing the row's onclick
    ''' handler.
    ''' </summary>
    Protected Function CrearCeldaPreview(ByVal aStrParaId As String, ByVal idTR As String) As TableCell
        Dim TDNoVisto As New TableCell
        Dim idValueAux As String = strParaId2Id(aStrParaId)
        TDNoVisto.Attributes("class") = " PWTableCell  PWCeldaIcono PWPreviewOpen "
        TDNoVisto.Attributes("onclick") = "javascript:PreviewAgendaIfrCampoform('" & Me.NombreControlUnico & "','" & idValueAux & "'); event.stopPropagation();"
        TDNoVisto.ID = "CAMPOFORM_BTNPREVIEW" & Me.NombreControlUnico & "_" & idValueAux
        TDNoVisto.ToolTip = Me.MiCom.GetWord("¬Vista previa", Nothing)

        Return TDNoVisto
    End Function
    ''' <summary>
    ''' Both mark and unmark icons are rendered and only one is displayed, chosen from XMARCA, so
    ''' the client script can toggle them. Element IDs use the id-safe form, while the script call
    ''' receives the raw id.
    ''' </summary>
    Protected Function CrearCeldaMarca(ByVal astrParaId As String) As TableCell
        Dim TDfavorito As New TableCell
        TDfavorito.CssClass = " PWTableCell  PWTableCellHeaderIcon "
        Dim idValueAux As String = strParaId2Id(astrParaId)


        'como los posibles tengo que crearlos todos antes, los creo una vez y cargo el valor, (para el motrarDatosRow modificado

        Dim ImgMarcar As New HtmlControls.HtmlImage
        Dim ImgDesmarcar As New HtmlControls.HtmlImage

        ImgMarcar.ID = "CAMPOFORM_BTMARCA" & Me.NombreControlUnico & "_" & astrParaId
        ImgMarcar.Attributes("class") = " PWicono PWicono_app_celda_tabla "
        ImgMarcar.Style("cursor") = "pointer"
        ImgMarcar.Src = _Apunte.cAppIco.UrlIcoXNombre("listaactiv_marca.gif", Me.MiCom)
        ImgMarcar.Attributes("title") = Me.MiCom.GetWord("¬Añadir marca de seguimiento", Nothing)
        ImgMarcar.Attributes("onclick") = "javascript:MarcaDeSeguimientoCampoForm('" & Me.NombreControlUnico & "'," & idValueAux & ",true); event.stopPropagation();"
        cUtilMisc.faux_Format_tooltip(Me.pPag, ImgMarcar, cUtilMisc.TooltipPosition.right, "")


        ImgDesmarcar.ID = "CAMPOFORM_BTDESMARCA" & Me.NombreControlUnico & "_" & astrParaId
        ImgDesmarcar.Attributes("class") = " PWicono PWicono_app_celda_tabla "
        ImgDesmarcar.Style("cursor") = "pointer"
        ImgDesmarcar.Src = _Apunte.cAppIco.UrlIcoXNombre("listaactiv_quitar_marca.gif", Me.MiCom)
        ImgDesmarcar.Attributes("title") = Me.MiCom.GetWord("¬Quitar marca de seguimiento", Nothing)
        ImgDesmarcar.Attributes("onclick") = "javascript:MarcaDeSeguimientoCampoForm('" & Me.NombreControlUnico & "'," & idValueAux & ",false); event.stopPropagation();"
        cUtilMisc.faux_Format_tooltip(Me.pPag, ImgDesmarcar, cUtilMisc.TooltipPosition.right, "")

        ' A marked record shows only the unmark icon; an unmarked or missing XMARCA shows only the
        ' mark icon.
        If CType(pSel, cSelect_).CampoBoolSiExiste("XMARCA", False, False) Then
            ImgMarcar.Style("display") = "none"
            ImgDesmarcar.Style("display") = "inline"
        Else
            ImgMarcar.Style("display") = "inline"
            ImgDesmarcar.Style("display") = "none"
        End If

        TDfavorito.Controls.Add(ImgMarcar)
        TDfavorito.Controls.Add(ImgDesmarcar)
        TDfavorito.ID = "CAMPOFORM_ATDMARCA" & Me.NombreControlUnico & "_" & astrParaId
        Return TDfavorito
    End Function
    ''' <summary>
    ''' Returns Nothing when XTIPO is missing (-1); otherwise an icon whose URL and alt text come
    ''' from the agenda catalog for that type.
    ''' </summary>
    Protected Function CrearCeldaTipo(ByVal astrParaId As String) As TableCell
        Dim TDtipo As TableCell
        Dim xtipo As Integer = CType(pSel, cSelect_).CampoNumSiExiste("XTIPO", -1)
        If xtipo = -1 Then Return Nothing

        TDtipo = New TableCell
        TDtipo.CssClass = " PWTableCell  PWTableCellHeaderIcon "

        Dim Imgtipo As New HtmlControls.HtmlImage

        Imgtipo.ID = "CAMPOFORM_IMGTIPO" & Me.NombreControlUnico & "_" & astrParaId
        Imgtipo.Attributes("class") = " PWicono PWicono_app_celda_tabla "
        Imgtipo.Src = Me.MiCom.CatalogAgenda.UrlIconoXTipo(xtipo, Me.MiCom)
        Imgtipo.Alt = Me.MiCom.GetWord(Me.MiCom.CatalogAgenda.Nombre(xtipo), Nothing)

        TDtipo.Controls.Add(Imgtipo)
        TDtipo.ID = "CAMPOFORM_ATIPOIMG" & Me.NombreControlUnico & "_" & astrParaId
        Return TDtipo
    End Function
    ''' <summary>
    ''' Delegates directly to the base implementation, leaving an override point for agenda-specific
    ''' field rendering.
    ''' </summary>
    Protected Overrides Sub MostrarDatosRow(ByVal Columnas As System.Collections.ArrayList, ByVal NiveldeAgrupacion As Integer, ByRef TR As System.Web.UI.WebControls.TableRow, ByVal ColeccionDeCamposUtilizadosParaTabla As Microsoft.VisualBasic.Collection, ByVal aId As String)
        MyBase.MostrarDatosRow(Columnas, NiveldeAgrupacion, TR, ColeccionDeCamposUtilizadosParaTabla, aId)
    End Sub
    ''' <summary>
    ''' Normalises an id to an invariant integer string: "42" stays "42", " +007 " becomes "7", and
    ''' "abc" or an empty value becomes an empty string.
    ''' </summary>
    Private Shared Function IdAgendaParaAccion(ByVal idvalue As String) As String
        Dim Numero As Long
        If Long.TryParse(idvalue, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, Numero) Then
            Return Numero.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds the OpenAgenda result expression with 0 as second argument for the non-asynchronous
    ''' path used by BTNAccion_Click.
    ''' </summary>
    Protected Overrides Function AccionResultadoPorDefecto(idvalue As String) As _Apunte.cCalculoAccionResultados
        Return New _Apunte.cCalculoAccionResultados(Me.MiCom.BaseDatos, "[@PGSFunc!OpenAgenda(" & IdAgendaParaAccion(idvalue) & ", 0)]")
    End Function
    ''' <summary>
    ''' Builds the same expression with 1 and runs it at once against the current request URL,
    ''' returning the executor's output, or a showError call when the executor reports an error.
    ''' </summary>
    Protected Function AccionResultadoPorDefectoAsincrono(ByVal idvalue As String) As String
        Dim Accion As New _Apunte.cCalculoAccionResultados(Me.MiCom.BaseDatos, "[@PGSFunc!OpenAgenda(" & IdAgendaParaAccion(idvalue) & ", 1)]")


        Dim EjecutorP As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(Me.MiCom, Me.MiFormulario)
        Dim ErrorAlEjecutarFuncioneResultado As String = String.Empty
        Dim Retorno As String = String.Empty
        Retorno = EjecutorP.EjecutarFuncionesResultadoAsincronas(Accion, ErrorAlEjecutarFuncioneResultado, System.Web.HttpContext.Current.Request.Url.AbsoluteUri)


        If cUtilCadena.IsNotNull(ErrorAlEjecutarFuncioneResultado) Then
            ' JavaScriptStringEncode with True adds the surrounding quotes, so both messages are
            ' quoted string literals in the showError call.
            Return "showError(" & System.Web.HttpUtility.JavaScriptStringEncode(ErrorAlEjecutarFuncioneResultado, True) & "," & System.Web.HttpUtility.JavaScriptStringEncode(Me.MiCom.GetWord("¬No se ha podido realizar la operación", Nothing), True) & "); "
        Else
            Return Retorno
        End If
    End Function
    Protected Overrides Sub BTNAccion_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The action is stored in session before the container runs the result calculation, and
        ' the hidden selected id is cleared so a later postback does not reuse it.
        System.Web.HttpContext.Current.Session("ParametroResultado") = Me.AccionResultadoPorDefecto(Me.HdIdSel.Value)
        Me.HdIdSel.Value = String.Empty
        Me.MiControlFormularioContenedor.EjecutarResultadoCalculo(sender, e)
    End Sub
    ''' <summary>
    ''' Identifies the extra operation columns passed to pCrearCeldaOperacion when building header
    ''' cells.
    ''' </summary>
    Protected Enum eOpcionAgenda
        Marca
        Visto
        Tipo
        Preview
    End Enum

End Class
