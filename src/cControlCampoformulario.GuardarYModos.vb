' Saves the embedded form's record, expands and collapses accordion rows in the data table, and
' switches visibility and read-only modes by rebuilding child controls. It also tracks a touched
' flag in a hidden field that propagates to the containing form. GuardarDatos is the central path:
' it pulls web values into the form, validates them, inserts or modifies the record, rebuilds the
' form if its shown form changed, refreshes the table and resets the touched state. HdIdSel and
' EdicionrowInfo are shared by GuardarDatos, the accordion helpers and BTNAccion_Click, so the
' selected row ID and the edit info must stay in step. Page-level scripts are added once per page,
' keyed by control ID. A separate class supplies stored user, password and domain to the report
' viewer.
Imports _Apunte
Imports Microsoft.VisualBasic.Collection
Imports _Comunes.cUtilCadena
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal

    ''' <summary>
    ''' Returns True only when the record was inserted or modified and the follow-up steps ran. Any
    ''' failed step shows a warning or stops silently and returns False. bHacido is set through the
    ''' insert or modify call and is checked in Finally.
    ''' </summary>
    Protected Overridable Function GuardarDatos(ByVal ComprobarSiFormulariocompleto As Boolean, ByVal EjecutarCalculosAntesDeGrabar As Boolean, Optional ByVal OtroIddistintode_HdIdesel_Value As String = Nothing, Optional RefrescarTablaDespuesDeGuardar As Boolean = True) As Boolean
        Dim bHacido As Boolean = False
        Try

            Dim strIDSel As String
            Dim strMsgError As String = String.Empty
            Dim MiNombreFormularioAntes As String
            Dim MiNombreFormularioAhora As String
            Dim bModificado As Boolean
            Dim bModificadoContNumeric As Boolean
            Dim bTocado As Boolean
            Dim bseMuestraOtroRegistroTrasEditar As Boolean = True


            ' The row selected in the table is the default target. An empty value means a new
            ' record is inserted.
            strIDSel = HdIdSel.Value

            ' An explicit ID overrides the selection. For example, with HdIdSel "7" and override
            ' "12", record 12 is saved and HdIdSel is not moved to the inserted record afterwards.
            If OtroIddistintode_HdIdesel_Value IsNot Nothing AndAlso OtroIddistintode_HdIdesel_Value <> strIDSel Then
                strIDSel = OtroIddistintode_HdIdesel_Value
                bseMuestraOtroRegistroTrasEditar = False
            End If

            If pControlFormulario Is Nothing Then Return False

            If EjecutarCalculosAntesDeGrabar Then
                ' Web values are pulled first so the form calculations work on what the user just
                ' typed.
                If Not pControlFormulario.Web2Form() Then
                    Return False
                End If

                pControlFormulario.EjecutarCalculosDelFormulario()
            End If

            If Datoform Is Nothing Then Return False

            ' This pull runs whether or not calculations ran. A False result from any Web2Form
            ' call stops the save before anything is written.
            If Not pControlFormulario.Web2Form() Then Return False

            ' The completeness check runs only when the caller asks for it. strMsgError carries
            ' the reason shown in the alert.
            If ComprobarSiFormulariocompleto AndAlso Not pControlFormulario.ComprobarSiFormularioEstaCompleto(strMsgError) Then
                'Mirar si hay alguno vacío
                MiAlert(strMsgError, cApunteGen.eTiposDeAlert.Warning)
                Return False
            End If

            MiNombreFormularioAntes = String.Empty
            MiNombreFormularioAhora = String.Empty

            'Coger el nombre del formulario mostrado en el dato 
            'pues puede que sea diferente al formulario que se haya definido en el campo del formulario contenedor.

            If Datoform.DatoFormulario IsNot Nothing Then
                ' The shown form name is captured before saving. It is compared after the save to
                ' detect that the record now uses a different form.
                MiNombreFormularioAntes = Datoform.DatoFormulario.FormularioMostrado_Nombre
            End If

            bModificado = False
            bModificadoContNumeric = False
            bTocado = False

            ' Insert path: the data layer creates the row. Its new ID then becomes the selected
            ' row, the row being edited and a new unselected entry in the selection list, when
            ' those exist.
            If strIDSel = String.Empty Then

                'Insertar nuevo Registro
                If Not Datoform.InsertarNuevoRegistro(CampoForm, bHacido, strMsgError) Then
                    MiAlert(strMsgError, cApunteGen.eTiposDeAlert.Warning)

                    Return False
                End If


                If bseMuestraOtroRegistroTrasEditar Then
                    ' Keeps the table on the inserted record. This is skipped when the caller
                    ' supplied a different ID.
                    HdIdSel.Value = Datoform.DatoFormulario.IdRegistroDatos 'evitar que se muestre otro registro
                End If

                If EdicionrowInfo IsNot Nothing Then EdicionrowInfo.IdRowEditandose = Datoform.DatoFormulario.IdRegistroDatos

                If Datoform.Seleccionados IsNot Nothing Then
                    Datoform.Seleccionados.Add(New cSeleccionCampoFormulario.cItemSeleccionado(Datoform.DatoFormulario.IdRegistroDatos, False))

                End If

                bModificado = True
                bModificadoContNumeric = True
                bTocado = True

            Else
                ' Modify path: the record counts as modified when the data reports a change check
                ' or the form control was touched.
                bModificadoContNumeric = Datoform.DatoFormulario.check_HaCambiado

                bTocado = pControlFormulario.Tocado

                ' Comparison binds tighter than Or, so this is (bModificadoContNumeric = True) Or
                ' bTocado.
                bModificado = bModificadoContNumeric = True Or bTocado

                'Modificar Registro
                If Datoform.ModificarRegistro(CampoForm, strIDSel, CType(Me, cControlCampoConFormularioModal).HaSidoTocado, bHacido, strMsgError) Then

                    ' Runs only after a successful modification, not after an insert.
                    pControlFormulario.AccionesDepuesDeGuardarElformulario()

                    If bModificado Then

                        ' Post-modify actions run only when something changed. Their result, if
                        ' any, is handed to the result executor with the form control and page.
                        Dim calcAccRes = Datoform.DatoFormulario.EjecutarAccionDespuesDeModificar(strMsgError)

                        If calcAccRes IsNot Nothing Then
                            Dim miEjecutorFuncionResulado = New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(pControlFormulario, pPag)
                            Dim BienEjecutarFuncionesResultado = miEjecutorFuncionResulado.EjecutarFuncionesResultado(calcAccRes, strMsgError)
                            ' Alerts only when the executor reports failure and IsNull does not
                            ' flag the message.
                            If Not BienEjecutarFuncionesResultado And Not IsNull(strMsgError) Then
                                MiAlert(strMsgError, cApunteGen.eTiposDeAlert.Warning)
                            End If
                        End If

                    End If
                Else
                    MiAlert(strMsgError, cApunteGen.eTiposDeAlert.Warning)
                    Return False
                End If
            End If


            'Coger el nombre del formulario mostrado en el dato 
            'pues puede que sea diferente al formulario que se haya definido en el campo del formulario contenedor.
            'ahora

            If Datoform.DatoFormulario IsNot Nothing Then
                MiNombreFormularioAhora = Datoform.DatoFormulario.FormularioMostrado_Nombre
            End If

            ' If saving changed the shown form, the form is rebuilt and its visibility reapplied.
            ' Otherwise the old layout would stay on screen.
            If MiNombreFormularioAhora <> MiNombreFormularioAntes Then

                CrearForm(pSoloLectura, True)
                visibilidadcontrol(pSoloLectura)
            End If

            If RefrescarTablaDespuesDeGuardar Then
                RefrescarTabla()
            End If

            ' Clears this control's touched flag. The containing form is marked touched only when
            ' this form was touched or a record was inserted.
            NoTocado()
            If bTocado Then
                PadreTocado()
            End If

            If CampoFormulario.ProvocaCalculo Then
                EjecutaCalculo_()
            End If

            Return True
        Catch ex As Exception
            ' Any exception is reported with the method name prefixed, and the save counts as
            ' failed.
            MiAlert("cControlcampoformulario.GuardarDatos:" & vbCrLf & ex.Message, cApunteGen.eTiposDeAlert.Warning)
            Return False
        Finally
            ' Runs on every exit, including early returns and exceptions. The change state is
            ' reset only if the insert or modify call set bHacido.
            If bHacido Then
                Datoform.DatoFormulario.InicializarEstadoCambioa()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Propagates the touched state one level up, to the containing form control, when there is
    ''' one.
    ''' </summary>
    Protected Overridable Sub PadreTocado()
        If MiControlFormularioContenedor IsNot Nothing Then
            MiControlFormularioContenedor.Tocado = True
        End If
    End Sub

    ''' <summary>
    ''' Marks the row as being edited and selects it, then moves Me.DivForm into the first cell of
    ''' that row's accordion row. The row ID is built as CAMPOFORM_TRACORDEON_ &amp;
    ''' NombreControlUnico &amp; the row ID; for row "42" the suffix is NombreControlUnico &amp;
    ''' "42".
    ''' </summary>
    Protected Sub ExpandirAcordeon(ByRef DivForm As HtmlGenericControl, aIdRowAcordeon As String, aEditandoUnNuevoRegistro As Boolean)
        Try
            EdicionrowInfo.IdRowEditandose = aIdRowAcordeon
            EdicionrowInfo.EditandoUnRegistroNuevo = aEditandoUnNuevoRegistro
            HdIdSel.Value = aIdRowAcordeon
            Dim IdFormAexpandir = CAMPOFORM_TRACORDEON_ & NombreControlUnico & aIdRowAcordeon
            Dim MiCelda = ActualizarAcordeon(IdFormAexpandir)
            ' No matching accordion row means there is no cell to host the form, so nothing is
            ' moved.
            If MiCelda Is Nothing Then Exit Sub
            Me.DivForm.Attributes.Item("class") = " PWTableCellFormularioAcordeon "
            MiCelda.Controls.Add(Me.DivForm)

        Catch ex As Exception
            MiAlert("ExpandirAcordeon:" & vbCrLf & ex.Message, cApunteGen.eTiposDeAlert.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the edit info and selection, then passes an ID that no table row carries. The hide
    ''' pass then leaves every accordion row collapsed.
    ''' </summary>
    Protected Sub ContraerAcordeon()
        EdicionrowInfo.Limpiar()
        HdIdSel.Value = String.Empty
        ActualizarAcordeon("+ID_IMPOSIBLE")
    End Sub

    ''' <summary>
    ''' Hides every accordion row and shows every data row, then reveals the requested accordion row
    ''' and returns its first cell. Returns Nothing when no row matched or the table is absent.
    ''' </summary>
    Protected Function ActualizarAcordeon(IDTRExpandir As String) As TableCell
        Try
            If MiTablaDatos Is Nothing Then Return Nothing

            Dim ColrowTR As New Collection
            Dim ColrowAcordeon As New Collection
            'Empiezo a recorrer las filas que encuentro

            'obtengo la colleccion, luego recupero la fila a expandir
            ' y cambio la visiblidad
            Dim rowEXp As TableRow = Nothing
            For Each rowTR As TableRow In MiTablaDatos.Rows
                ' Rows without an ID cannot be classified and are left untouched.
                If rowTR.ID Is Nothing Then Continue For
                If rowTR.ID.StartsWith(CAMPOFORM_TRACORDEON_) Then

                    rowTR.Style.Item("display") = "none"
                    ' Rows are keyed by ID. A duplicate ID makes Add throw, which lands in the
                    ' Catch and returns Nothing.
                    ColrowAcordeon.Add(rowTR, rowTR.ID)
                ElseIf rowTR.ID.StartsWith(CAMPOFORM_TR_) Then
                    rowTR.Style.Remove("display")
                    ColrowTR.Add(rowTR, rowTR.ID)

                End If
            Next


            'ahora buscar la row que hay que mostrar, acordeon o tr

            If ColrowAcordeon.Contains(IDTRExpandir) Then
                DirectCast(ColrowAcordeon(IDTRExpandir), TableRow).Style.Remove("display")
                rowEXp = DirectCast(ColrowAcordeon(IDTRExpandir), TableRow)
            ElseIf EdicionrowInfo.EditandoUnRegistroNuevo Then
                Dim IdFormAexpandir = CAMPOFORM_TRACORDEON_ & NombreControlUnico
                Dim IdRow = IdFormAexpandir & EdicionrowInfo.IdRowEditandose
                If ColrowAcordeon.Contains(IdFormAexpandir) Then
                    DirectCast(ColrowAcordeon(IdFormAexpandir), TableRow).Style.Remove("display")
                    rowEXp = DirectCast(ColrowAcordeon(IdFormAexpandir), TableRow)
                End If
            End If


            If rowEXp Is Nothing Then Return Nothing

            Return rowEXp.Cells(0)

        Catch ex As Exception
            MiAlert("ActualizarAcordeon:" & vbCrLf & ex.Message, cApunteGen.eTiposDeAlert.Warning)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Pushes each field control's value into its data field for every field that has a control
    ''' with the same name. Fields without a control are skipped. Returns False only when an
    ''' exception occurs.
    ''' </summary>
    Protected Function ComprobarValidezDatos() As Boolean
        Dim Dato As _Apunte.cCatalogProcesoCampo
        Dim ControlCamp As cControlCampo
        Try

            For Each Dato In Datoform.Campos(False)
                If ControlCampos.Contains(Dato.Nombre) Then
                    ControlCamp = ControlCampos.Item(Dato.Nombre)
                    ControlCamp.ModificarDatoProceso()
                End If
            Next

            Return True
        Catch ex As Exception
            MiAlert("Error:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the table from scratch. By default it first writes control values into the data.
    ''' The appended script reselects the previously selected row on the client.
    ''' </summary>
    Public Overridable Sub RefrescarTabla(Optional ModificarDatoProceso As Boolean = True)
        VistaTab.Controls.Clear()

        If ModificarDatoProceso Then Me.ModificarDatoProceso(True)

        'Crear Control
        VistaTab.Controls.Add(CrearTabla(pSoloLectura, MiControl, True))

        VistaTab.Controls.Add(cUtilMisc.fAux_Script(vbCrLf & "SelectRowSiSeleccionado('" & NombreControlUnico & "');" & vbCrLf))

    End Sub

    ''' <summary>
    ''' Rebuilds only the form view, leaving the table view as it is.
    ''' </summary>
    Public Sub RefrescarForm()
        VistaForm.Controls.Clear()
        VistaForm.Controls.Add(CrearForm(pSoloLectura))

    End Sub


    ''' <summary>
    ''' String codes for column sizing, compared against the lowercased, trimmed value of
    ''' ModoAjustarAnchoColumnas.
    ''' </summary>
    Protected Class eModoAjustarAnchoColumnas
        Public Const AUTO = "auto"
        Public Const MINWIDTH = "min_width"
        Public Const MAXWIDTH = "max_width"
        Public Const SAMEWIDTH = "same_width"
    End Class

    ''' <summary>
    ''' Form height in pixels, converted with MiCom. Returns 0 when there is no form field
    ''' definition.
    ''' </summary>
    Public ReadOnly Property AltoFormulario As Integer
        Get
            If CampoForm Is Nothing Then
                Return 0
            End If
            Return ConvertDim.Alto2Px(CampoForm.AltoFormulario, MiCom)

        End Get

    End Property

    ''' <summary>
    ''' Width in pixels, converted through the same Alto2Px call used for the height. Returns 0
    ''' without a form field definition.
    ''' </summary>
    Public ReadOnly Property AnchoFormulario As Integer
        Get
            If CampoForm Is Nothing Then
                Return 0
            End If


            Return ConvertDim.Alto2Px(CampoForm.AnchoFormulario, MiCom)

        End Get

    End Property

    ''' <summary>
    ''' Showing a control that was hidden, whose control was created but whose table was not, clears
    ''' the container and recreates the controls. This builds the table content on first display.
    ''' </summary>
    Public Overrides Sub CambiarModoVisible(value As Boolean)
        Dim estabaVisible = Visible
        MyBase.CambiarModoVisible(value)
        If Contenedor Is Nothing Then Return

        Contenedor.Visible = value
        'Cambiar
        If Not estabaVisible And Visible AndAlso Not pRec_TablaCreada And pRec_ControlCreado Then
            Contenedor.Controls.Clear()
            CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, Visible)
        End If



    End Sub

    ''' <summary>
    ''' Read-only changes rebuild the controls only when the mode really changes. A forced read-only
    ''' control ignores requests to become editable. The selection and selected-style hidden fields
    ''' are cleared in both cases once past those checks.
    ''' </summary>
    Public Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)
        If Contenedor Is Nothing Then Return
        If ForzarSiempreSoloLectura AndAlso Not SLvalue Then Exit Sub
        If pCampoFormulario IsNot Nothing Then
            pCampoFormulario.Sololectura_ = SLvalue
        End If

        If pSoloLectura <> SLvalue Then
            Contenedor.Controls.Clear()
            CreateControls(SLvalue, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If

        If HdIdSel IsNot Nothing Then HdIdSel.Value = String.Empty
        If HdStyleSel IsNot Nothing Then HdStyleSel.Value = String.Empty

    End Sub

    ''' <summary>
    ''' The touched state lives in a hidden field so it survives postbacks. "1" means touched, and
    ''' the parent form is marked as well.
    ''' </summary>
    Overrides Sub Tocado()
        If MiPropio_Ref2HiddenControlTouch Is Nothing Then Exit Sub
        ' NO_____________________FUNCIONA.------------------------- No se puede dejar vacío...
        MiPropio_Ref2HiddenControlTouch.Value = "1"
        PadreTocado()
    End Sub

    Overrides Sub NoTocado()
        If MiPropio_Ref2HiddenControlTouch Is Nothing Then Exit Sub
        MiPropio_Ref2HiddenControlTouch.Value = String.Empty
    End Sub

    ''' <summary>
    ''' True only when the hidden field holds exactly "1". A missing field reads as not touched.
    ''' </summary>
    Public Overrides ReadOnly Property HaSidoTocado As Boolean
        Get
            If MiPropio_Ref2HiddenControlTouch IsNot Nothing Then _
                Return MiPropio_Ref2HiddenControlTouch.Value = "1"
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Fixed headers default to on except for Internet Explorer 9 or lower. The script is added
    ''' once per page, detected by its control ID.
    ''' </summary>
    Protected Overridable Sub FijarCabeceras()
        If Not DirectCast(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("fix_header", Not MiCom.EsExplorer9_O__Menor) Then Exit Sub

        If pPag.FindControl("ScrFijarAllCabecerasPlan") IsNot Nothing Then Exit Sub
        pPag.Controls.Add(cUtilMisc.fAux_Script("fijarAllCabecerasPlan();", "ScrFijarAllCabecerasPlan"))
    End Sub


    ''' <summary>
    ''' Applies only to column rendering mode. The script sizes the table once and again on every
    ''' window resize, and is added once per page.
    ''' </summary>
    Protected Overridable Sub DimensionarTablaResponsiveXJavascript()
        If MiFormulario.Modorenderizacion <> cCatalogFormulario.eModoRenderizacion.PorColumnas Then Exit Sub

        If pPag.FindControl("ScrDimensionarResponsive") IsNot Nothing Then Exit Sub
        pPag.Controls.Add(cUtilMisc.fAux_Script("dimensionarTablaResponsive(); $(window).resize(dimensionarTablaResponsive);", "ScrDimensionarResponsive"))

    End Sub

    ''' <summary>
    ''' Returns True at once when no accordion row is being edited. Otherwise it saves the open
    ''' record, when editable and editing is permitted, using the record's own ID. After a
    ''' successful save the record is cleared; a failed save returns False and keeps the record
    ''' data.
    ''' </summary>
    Protected Function GaurdarformularioAcordeonDesplegado(ByVal RefrescarTablaDespuesDeGuardar As Boolean) As Boolean

        If Not Visualizar_Formulario_En_Modo_Acordeon_ Or Not EdicionrowInfo.EditandoUnRegistro Then Return True

        'Guardar el registro editado y cerrar el panel acordeon 
        Dim bSeGrabaOK = True

        If Not pSoloLectura And PermitidoEditar Then
            ' The record ID is passed as the explicit target. If it is empty while a row is
            ' selected, GuardarDatos takes the insert path.
            bSeGrabaOK = GuardarDatos(True, True, Datoform.DatoFormulario.IdRegistroDatos, RefrescarTablaDespuesDeGuardar)
        End If

        'Si la entrada actual es nueva,  el registro se borra y restauran sus datos con los datos anteriormente guardados
        'Si es en acordeón, edicion , si se guarda encima 
        If Not bSeGrabaOK Then Return False
        Datoform.LimpiarRegistro(True)

        Return True
    End Function
    ''' <summary>
    ''' Resolution order: the advanced property "column_size_likeform"; then, if that config key is
    ''' enabled, its config value, falling back to max_width when empty; otherwise auto. The result
    ''' is normalized, so " MAX_WIDTH " becomes "max_width".
    ''' </summary>
    Public ReadOnly Property ModoAjustarAnchoColumnas As String
        Get
            Dim Valor = DirectCast(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("column_size_likeform", String.Empty)
            If IsNull(Valor) Then
                If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA") Then
                    Valor = MiCom.Get_ConfigValue2("CONFIG_CAMPOFORMULARIO_TAMANIOCOLUMNA")
                    If IsNull(Valor) Then
                        Valor = eModoAjustarAnchoColumnas.MAXWIDTH
                    End If
                Else
                    Valor = eModoAjustarAnchoColumnas.AUTO
                End If
            End If
            Return Valor.ToLower.Trim
        End Get
    End Property

    ''' <summary>
    ''' Postback handler of the hidden drag-and-drop button. It rebuilds the form control when a
    ''' form is loaded.
    ''' </summary>
    Protected Sub ButtonRebuild_Click(sender As Object, e As EventArgs)
        If pControlFormulario Is Nothing OrElse pControlFormulario.pFormulario Is Nothing Then Exit Sub

        pControlFormulario.ReConstruirControl(True, True)
    End Sub

    Protected Enum eModobotonEnCampoForm
        En_CampoFormularioClasico = 0
        En_CampoFormularioTabsEnColumnas = 1
        En_CampoFormularioGrid = 2
    End Enum


    Protected Class cAuxParaUploadArchivo
        Public Nombre As String = String.Empty
        Public ID As String = String.Empty
        Public IdControl As String = String.Empty
        Public Dato As cDatoProceso = Nothing
    End Class

    ''' <summary>
    ''' Empty hook for derived controls; nothing is loaded here.
    ''' </summary>
    Protected Overridable Sub CargarValoresPorDefecto()

    End Sub

    ''' <summary>
    ''' File dropping is enabled only when adding is allowed, the control is editable and visible,
    ''' and an upload field is configured. The container gets the drop handlers and data attributes
    ''' naming the control, form and record. A hidden server button is added whose click rebuilds
    ''' the form.
    ''' </summary>
    Protected Overridable Sub HabilitarDragDropFicheros()
        If PermitidoAniadir AndAlso Not pSoloLectura AndAlso IsNotNull(DirectCast(CampoForm, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("uploadfiles_field", String.Empty)) AndAlso Visible Then
            Contenedor.Attributes("class") &= " PWDropFile "
            Contenedor.Attributes.Add("ondragover", "javascript:overDropFile(this,event);")
            Contenedor.Attributes.Add("ondragleave", "javascript:leaveDropFile(this,event);")
            Contenedor.Attributes.Add("ondrop", "javascript:DropFilesForm(this,event);")
            Contenedor.Attributes.Add("data-ctrl", NombreControl)
            Contenedor.Attributes.Add("data-nbform", MiFormulario.Nombre)
            Contenedor.Attributes.Add("data-idreg", MiFormulario.IdRegistroDatos)
            Dim nuevoboototn As New System.Web.UI.WebControls.Button
            nuevoboototn.ID = "BTN_" & NombreControl
            nuevoboototn.Style.Add("display", "none")
            AddHandler nuevoboototn.Click, AddressOf ButtonRebuild_Click

            Contenedor.Controls.Add(nuevoboototn)
        End If

    End Sub
    ''' <summary>
    ''' Default hook that supplies no result actions.
    ''' </summary>
    Protected Overridable Function AccionResultadoPorDefecto(idvalue As String) As _Apunte.cCalculoAccionResultados

        Return Nothing
    End Function

    ''' <summary>
    ''' Always returns a hidden button. It gets an ID and a click handler only when asynchronous
    ''' form buttons are enabled in config; otherwise clicking it does nothing on the server.
    ''' </summary>
    Protected Overridable Function CrearBTNAccionPorDefecto() As Button
        Dim BTNAccion = New Button
        BTNAccion.Style.Add("display", "none")
        If Not MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS") Then Return BTNAccion

        BTNAccion.ID = "BTNAccionForm_" & NombreControlUnico
        AddHandler BTNAccion.Click, AddressOf BTNAccion_Click
        Return BTNAccion
    End Function

    ''' <summary>
    ''' Order matters: an open accordion record is saved first without a table refresh. Then result
    ''' parameters are checked and postback calculations run, and any message is logged and stops
    ''' the action before editing starts.
    ''' </summary>
    Protected Overridable Sub BTNAccion_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If Not GaurdarformularioAcordeonDesplegado(False) Then Exit Sub

            Dim strMsgError As String = String.Empty

            'Comprobar parámetros de resultado
            If Not MiControlFormularioContenedor.ComprobarPArametroResultado() Then Exit Sub


            'Ejecutar funciones resultado (con o sin postbak requerido)

            'Y obtener acciones que hay que ejecutar, antes de dibujar todo el formulario.

            If Not cUtilForm.ContinuarTrasEjecutarCalculoPostback(MiControlFormularioContenedor, pPag, strMsgError) Then Exit Sub

            If IsNotNull(strMsgError) Then
                cUtilMisc.LogErrorYAlert(sender, strMsgError, MiCom, "cControlCampoFormulario.BTedit_Click[" & NombreControl & "]", pPag, "MyBody")
                Exit Sub
            End If


            ' Clicking the row already open in accordion mode acts as cancel, so a second click
            ' collapses the row instead of reopening it.
            If TypeOf sender Is Button Then
                Dim strIDSel = HdIdSel.Value
                If Visualizar_Formulario_En_Modo_Acordeon_ And EdicionrowInfo.EditandoUnRegistro And EdicionrowInfo.IdRowEditandose = strIDSel Then
                    BTcancel_Click_(sender, New ImageClickEventArgs(0, 0))
                    Exit Sub
                End If
            End If

            edit_Aux(False, sender, e)

            ' In accordion mode the table is rebuilt after editing starts so the expanded row
            ' reflects the new state.
            If Visualizar_Formulario_En_Modo_Acordeon_ And EdicionrowInfo.EditandoUnRegistro Then
                RefrescarTabla()
            End If


        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTedit_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

End Class

''' <summary>
''' Serializable credentials for the report viewer: the current Windows identity for impersonation
''' and the stored user, password and domain for network access.
''' </summary>
<Serializable>
Public Class ReportViewerCredentials
    Implements Microsoft.Reporting.WebForms.IReportServerCredentials

    Private _userName As String
    Private _password As String
    Private _domain As String

    Public ReadOnly Property ImpersonationUser() As System.Security.Principal.WindowsIdentity Implements Microsoft.Reporting.WebForms.IReportServerCredentials.ImpersonationUser
        Get
            ' Use default identity.
            Return System.Security.Principal.WindowsIdentity.GetCurrent()
        End Get
    End Property

    Public ReadOnly Property NetworkCredentials() As System.Net.ICredentials Implements Microsoft.Reporting.WebForms.IReportServerCredentials.NetworkCredentials
        Get
            ' A new NetworkCredential is built on each read from the values given to the
            ' constructor.
            Return New System.Net.NetworkCredential(_userName, _password, _domain)
        End Get
    End Property

    Public Sub New(ByVal userName As String, ByVal password As String, ByVal domain As String)

        Me._userName = userName
        Me._password = password
        Me._domain = domain
    End Sub

    ''' <summary>
    ''' Returns False, so forms authentication is not used. The output parameters are still filled
    ''' with the stored values, and the cookie is set to Nothing.
    ''' </summary>
    Public Function GetFormsCredentials(ByRef authCookie As System.Net.Cookie,
                                        ByRef userName As String,
                                        ByRef password As String,
                                        ByRef authority As String) _
                        As Boolean _
                        Implements Microsoft.Reporting.WebForms.IReportServerCredentials.GetFormsCredentials

        ' Do not use forms credentials to authenticate.
        authCookie = Nothing
        userName = _userName
        password = _password
        authority = _domain
        Return False
    End Function
End Class
