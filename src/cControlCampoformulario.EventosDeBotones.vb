' Button handlers for a form field that shows child records in a table and edits one of them in a
' pop-up, modal or accordion form. They cover saving, deleting, sorting columns, editing, adding,
' cancelling, moving to the previous or next record, and firing a design element inside a table
' row. State is shared through hidden fields. HdIdSel holds the selected record id, and an empty
' value means an unsaved new record. HdModo holds the view mode, set to 1 after leaving or
' cancelling, 2 after preparing a new record and 3 while editing. Most handlers end by rebuilding
' the form with CrearForm and then calling visibilidadcontrol so the buttons match the new mode.
' Editing and adding first go through pAccionAlEditar, which can stop the operation, and deletion
' goes through the overridable pAuxEliminarRegistro.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports _Apunte
Imports _Comunes.cUtilCadena
Imports _Apunte.cApunteHistorial
Imports _Apunte.cAgrupacionDatoFormulario
Imports _Apunte.cCatalogFormularioTab


#Region "Clase de detalle"
Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal


#Region "Parte ocultas"
#End Region


    ''' <summary>
    ''' Saves the record and keeps the form open. For a new record it reloads the form with the
    ''' freshly created id, so a second save updates that record instead of inserting another.
    ''' </summary>
    Protected Sub BTguardar_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try
            ' When ErrorConHdIdSel reports a problem, the user is alerted and nothing is saved.
            If ErrorConHdIdSel() Then
                Call cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬No se ha encontrado el registro", Nothing), MiCom, "cControlCampoFormulario.BTguardar_Click[" & NombreControl & "]", pPag, "Mybody")
                Exit Sub
            End If

            Dim IdAnterior As String 'id del registro seleccionado por el usuario
            ' Captured before GuardarDatos runs, because the branch taken after the save depends
            ' on whether the form held a new record (empty HdIdSel) when the user pressed the
            ' button.
            Dim EsMismoId As Boolean = HdIdSel.Value = ""
            If GuardarDatos(True, False, Nothing, True) Then
                If EsMismoId Then
                    'Ha guardado un registro nunevo. Vuelve a cargar el formulario para que no inserte un registro nuevo al volver a guardar
                    IdAnterior = Datoform.DatoFormulario.IdRegistroDatos
                    Datoform.LimpiarRegistro(True, False)


                    HdIdSel.Value = IdAnterior
                    'forzar para que cargue el formulario con el último dato nuevo
                    Datoform.DatoFormulario.IdRegistroDatos = IdAnterior
                    Datoform.DatoFormulario.CargarDatosDelformularioXId(Datoform.DatoFormulario.IdRegistroDatos, False, False, False)

                    ' In the accordion style several tabs can be open at once. TabVisibleAc lists
                    ' their ids, and each numeric one is registered again so the rebuilt form
                    ' reopens them; entries that are not numeric are skipped. Other styles have a
                    ' single TabVisible.
                    If pControlFormulario.Formulario.Estilo = cCatalogFormulario.eEstiloTabs.EntabladoAcordeon Then
                        Dim ListaTabVisible() As String = pControlFormulario.TabVisibleAc

                        For Each TabvId As String In ListaTabVisible
                            If IsNumeric(TabvId) Then
                                cInfoTabsVisiblesParaControlFormulario.AddFtab(pControlFormulario, pPag, CInt(TabvId))
                            End If
                        Next
                    Else
                        cInfoTabsVisiblesParaControlFormulario.AddFtab(pControlFormulario, pPag, pControlFormulario.TabVisible)
                    End If


                    ' False skips pAccionAlEditar, so the audit entry and the edit SQL action are
                    ' not run a second time for a record that was just saved.
                    edit_Aux(False, sender, e)
                Else
                    'la tabla ya tiene los valores calculados, vuelve a cargar el registro
                    Datoform.DatoFormulario.CargarDatosDelformularioXId(Datoform.DatoFormulario.IdRegistroDatos, False, False, False)
                    CrearForm(pSoloLectura, True)
                End If
                'Visibilidad de controles  
                HdModo.Value = 3

            Else
                ' When the save fails, the form is rebuilt so it stays on screen.
                CrearForm(pSoloLectura, True)
            End If

            ' Runs whether or not the save succeeded, so the button visibility always follows the
            ' current HdModo.
            Call visibilidadcontrol(pSoloLectura)

        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTguardar_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the record and leaves edit mode. On success the record data is cleared and HdModo is
    ''' set to 1. On failure the form is rebuilt and stays open.
    ''' </summary>
    Protected Sub BTguardarYSalir_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try
            If ErrorConHdIdSel() Then
                Call cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬No se ha encontrado el registro", Nothing), MiCom, "cControlCampoFormulario.BTguardar_Click[" & NombreControl & "]", pPag, "Mybody")
                Exit Sub
            End If

            If GuardarDatos(True, True, Nothing, True) Then
                Datoform.LimpiarRegistro(True, False)

                'vuelvo a modo lectura
                HdModo.Value = 1
            Else
                CrearForm(pSoloLectura, True)
            End If

            'Visibilidad de controles
            Call visibilidadcontrol(pSoloLectura)

        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTguardarYSalir_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the record currently selected in the form, identified by HdIdSel, through
    ''' pEliminarRegistro.
    ''' </summary>
    Protected Sub BTeliminar_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            If ErrorConHdIdSel() Then
                Call cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬No se ha encontrado el registro", Nothing), MiCom, "cControlCampoFormulario.BTguardar_Click[" & NombreControl & "]", pPag, "Mybody")
                Exit Sub
            End If

            Call pEliminarRegistro(HdIdSel.Value)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTeliminar_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try

    End Sub


    ''' <summary>
    ''' Handler for the delete button drawn in each table row.
    ''' </summary>
    Protected Sub BTeliminar2_Click(sender As Object, e As System.EventArgs)
        Call Eliminar_DesdeTabla(sender)
    End Sub

    'Interceptado por la vwasig para opcion ignorar reemplazo a los no existente
    Protected Overridable Sub Eliminar_DesdeTabla(sender As Object)
        Try
            ' The row button's ID is the prefix, then NombreControlUnico, then "_", then the
            ' encoded row id. For example "CAMPOFORM_BTELIMINARDESDETABHS42_x" becomes "x", which
            ' strParaId2Id turns into the record id. A sender that is not a Button makes
            ' DirectCast throw, and the Catch below logs it.
            Dim strNumOrden As String = DirectCast(sender, System.Web.UI.WebControls.Button).ID.Replace("CAMPOFORM_BTELIMINARDESDETAB" & Me.NombreControlUnico & "_", "")
            strNumOrden = strParaId2Id(strNumOrden)

            If IsNull(strNumOrden) Then Exit Sub
            Call pEliminarRegistro(strNumOrden)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTeliminar2_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the field's cancel action for the record and shows any message it returns as
    ''' information, then clears the record data. An empty id does nothing. In VB, Nothing compares
    ''' equal to "", so the first test already covers a null id.
    ''' </summary>
    Protected Sub pCancelarEdicion(Idregistro As String)
        If Idregistro = "" Or Idregistro Is Nothing Then
            Exit Sub
        End If

        Dim sMsg As String = ""
        CampoForm.EjecutarAccionAlCancelar(Idregistro, sMsg)
        If Not _Comunes.cUtilCadena.IsNull(sMsg) Then MiAlert(MiCom.GetWord(sMsg, Nothing), cApunteGen.eTiposDeAlert.Information)
        Datoform.LimpiarRegistro(True, False)
    End Sub

    ''' <summary>
    ''' Deletes one record and resets the control. The overridable pAuxEliminarRegistro does the
    ''' actual deletion and builds the message. On success the id is removed from the selection, the
    ''' table is refreshed, and the control returns to read mode with nothing selected. On failure a
    ''' generic error line is shown, followed by the detail message.
    ''' </summary>
    Protected Sub pEliminarRegistro(Idregistro As String, Optional OmitirMensaje As Boolean = False)
        If Idregistro = "" Or Idregistro Is Nothing Then
            Exit Sub
        End If

        Dim esOk As Boolean
        Dim sMsg As String = ""
        esOk = pAuxEliminarRegistro(Idregistro, sMsg)


        ' The calculation runs whether or not the deletion succeeded, whenever the field is set to
        ' trigger calculations.
        If CampoFormulario.ProvocaCalculo Then
            EjecutaCalculo_()
        End If

        If esOk Then
            ' OmitirMensaje suppresses only the success message. The error alert in the Else
            ' branch is always shown.
            If Not OmitirMensaje And Not _Comunes.cUtilCadena.IsNull(sMsg) Then MiAlert(MiCom.GetWord(sMsg, Nothing), cApunteGen.eTiposDeAlert.Warning)
            If Not Datoform.Seleccionados Is Nothing Then
                Datoform.Seleccionados.Remove(Idregistro)
            End If

            RefrescarTabla(True)
            HdModo.Value = 1
            ' Clearing HdIdSel together with HdModo 1 leaves no record selected, so a later save
            ' is not tied to the deleted id.
            HdIdSel.Value = ""  'Modo lectura
            visibilidadcontrol(pSoloLectura)
            ' PadreTocado is called after the refresh, once the deletion has gone through.
            PadreTocado()
            Datoform.LimpiarRegistro(True, False)
        Else
            MiAlert(MiCom.GetWord("¬Error al borrar el registro", Nothing) & vbCrLf & MiCom.GetWord(sMsg, Nothing), cApunteGen.eTiposDeAlert.Error)
        End If
    End Sub

    ''' <summary>
    ''' Función delegable por si quiere usuario sobrecragar la eliminación del registro ver: cControlCampoformularioEspecifico.pAuxEliminarRegistro
    ''' </summary>
    ''' <param name="Idregistro"></param>
    ''' <param name="Mensaje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function pAuxEliminarRegistro(Idregistro As String, ByRef Mensaje As String) As Boolean
        ' With ConBajas, EliminarRegistro gets True as its second argument, and the default
        ' success text speaks of the record being given a leave ("baja"); the audit action is
        ' Borrar. Otherwise it gets False, the text speaks of deletion, and the audit action is
        ' Borrado. In both cases the "del_reg_ok" advanced property can replace the default text.
        Dim esOk As Boolean = False

        If CampoForm.ConBajas Then
            esOk = CampoForm.EliminarRegistro(Idregistro, True, Mensaje)

            If esOk Then
                Dim sMsg As String = MiCom.GetWord(CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_ok", "¬El registro se ha dado de baja"), Nothing)
                ' The success text goes first and any message from EliminarRegistro follows on a
                ' new line. For example, a returned "x" gives the success text, then CRLF, then
                ' "x". An empty returned message adds nothing.
                Mensaje = sMsg & IIf(IsNull(Mensaje), String.Empty, vbCrLf & Mensaje)
                cAuditoria.LogAudit_Campoformulario_(MiCom, cAuditoria.eAuditoriaAccion.Borrar, CampoForm)
            End If
        Else
            esOk = CampoForm.EliminarRegistro(Idregistro, False, Mensaje)
            If esOk Then
                Dim sMsg As String = MiCom.GetWord(CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_ok", "¬El registro se ha eliminado"), Nothing)
                Mensaje = sMsg & IIf(IsNull(Mensaje), String.Empty, vbCrLf & Mensaje)
                cAuditoria.LogAudit_Campoformulario_(MiCom, cAuditoria.eAuditoriaAccion.Borrado, CampoForm)
            End If
        End If
        pAuxEliminarRegistro = esOk
    End Function

    ''' <summary>
    ''' Sorts the table by the clicked column. HdNumOrder carries a zero-based column index, while
    ''' NColumnOrderNumber is one-based. For example, HdNumOrder "2" means column 3: if the table is
    ''' already sorted by column 3 the direction flips, otherwise it sorts by column 3 ascending.
    ''' </summary>
    Protected Sub BTOrder_Click(sender As Object, e As System.EventArgs)

        Try
            If IsNull(HdNumOrder.Value) Then Exit Sub 'Para permitir simular llamadas sin id

            ' The containing form's own columns shown inside the main table have no
            ' CampoFormulario, so sorting is not handled here for them.
            If CampoFormulario Is Nothing Then Exit Sub 'Son las columnas del formulario contenedor que se visualizan dentro de la tabla principal

            If Not IsNumeric(HdNumOrder.Value) Then
                Exit Sub
            End If

            If CampoForm.NColumnOrderNumber = CInt(HdNumOrder.Value) + 1 Then
                CampoForm.NColumnOrderASC = Not CampoForm.NColumnOrderASC
            Else
                CampoForm.NColumnOrderNumber = CInt(HdNumOrder.Value) + 1
                CampoForm.NColumnOrderASC = True
            End If

            RefrescarTabla(True)

        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTOrder_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Empty here. Subclasses can override it.
    ''' </summary>
    Protected Overridable Sub BTedit_Async_click(sender As Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Opens a table row for editing. Any accordion form already open is saved first, and a failed
    ''' save stops here. When the sender is a row Button, the row id is taken from its ID. When it
    ''' is not, HdIdSel must already hold the id, as BTAnterior_Click and BTSiguiente_Click set it
    ''' before calling.
    ''' </summary>
    Protected Overridable Sub BTedit_Click(sender As Object, e As System.EventArgs)

        Try
            If Not GaurdarformularioAcordeonDesplegado(False) Then Exit Sub


            If TypeOf sender Is Button Then
                Dim IdComplete = DirectCast(sender, Button).ID
                Dim IdDetalle = IdComplete.Replace(CAMPOFORM_BUTTONROWEDIT & NombreControlUnico, "")
                ' In accordion mode, clicking the edit button of the row that is already being
                ' edited works as a toggle and cancels the edit instead of reopening it.
                If Visualizar_Formulario_En_Modo_Acordeon_ And EdicionrowInfo.EditandoUnRegistro And EdicionrowInfo.IdRowEditandose = strParaId2Id(IdDetalle) Then
                    'Se cancela la edición
                    BTcancel_Click_(sender, New System.Web.UI.ImageClickEventArgs(0, 0))
                    Exit Sub
                Else
                    HdIdSel.Value = strParaId2Id(IdDetalle)
                End If
            End If

            Call edit_Aux(True, sender, e)

            ' In accordion mode the form is drawn inside the table, so the table is redrawn to
            ' show the row now in edit.
            If Visualizar_Formulario_En_Modo_Acordeon_ And EdicionrowInfo.EditandoUnRegistro Then
                Call RefrescarTabla(True)
            End If

        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTedit_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' EjecutarAccionAlEditar: Para decirle si ejecuta o no la acción al editar. Cuando se llama desde BTAnterior_Click y BTSiguiente_Click ya los ha ejecutado
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub edit_Aux(EjecutarAccionAlEditar As Boolean, sender As Object, e As System.EventArgs)
        ' Loads the record in HdIdSel and opens the form in edit mode (HdModo 3). An empty HdIdSel
        ' does nothing. When EjecutarAccionAlEditar is True, pAccionAlEditar can stop the edit
        ' before anything is loaded. With SinFormulario the record is still read, but no form is
        ' built.
        Try
            If IsNull(HdIdSel.Value) Then Exit Sub 'Por si el url actualizar hace el postbck  intenta repetirlo

            If EjecutarAccionAlEditar Then
                Dim Continuar As Boolean = False
                pAccionAlEditar(False, Continuar, sender, e)
                If Not Continuar Then Exit Sub
            End If

            If Datoform.LeerRegistro(HdIdSel.Value) Then '<---- He puesto esta función a contar también las calculadas
                If CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.SinFormulario Then
                    Exit Sub
                End If

                CrearForm(pSoloLectura, True)
                If CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.ModalEnPagina Then
                End If
                HdModo.Value = 3
                Call visibilidadcontrol(pSoloLectura)
            End If
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTedit_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' SOLO PARA CONTROLES DE UN SOLO CAMPO FORMULARIO DENTRO DE FORMULARIOS ASINCRONOS.
    ''' Las tablas son directamente hijau
    ''' </summary>
    Public Overrides ReadOnly Property NombreControlUnico As String
        Get
            ' Builds the id as "HS" plus the hash of the base name, with "-" replaced by "_" so a
            ' negative hash still gives a usable id. For example, a hash of -123 gives "HS_123".
            ' The same base name yields the same id, which lets IDs built with this property be
            ' stripped again in the handlers. As a side effect, the id is stored in
            ' AjaxJSInfoNombreControl.
            Dim sHijoUnico As String = "HS" & MyBase.NombreControlUnico.Normalize.GetHashCode.ToString.Replace("-", "_")
            If CampoFormulario IsNot Nothing Then CampoFormulario.AjaxJSInfoNombreControl = sHijoUnico
            Return sHijoUnico
        End Get

    End Property

    ''' <summary>
    ''' Acciones a realizar al editar. Función delegable
    ''' </summary>
    ''' <param name="EsInsert"></param>
    ''' <remarks></remarks>
    Protected Sub pAccionAlEditar(ByVal EsInsert As Boolean, ByRef Continuar As Boolean, sender As Object, e As System.EventArgs)

        ' An audit entry of type Modificacion is written first, even when EsInsert is True.
        Call cAuditoria.LogAudit_Campoformulario_(MiCom, cAuditoria.eAuditoriaAccion.Modificacion, CampoForm)

        ' Continuar starts at False and is set to True at the end unless an action with result
        ' functions takes over. No SQL text, a null result or a result without functions all let
        ' the operation continue.
        Continuar = False
        Dim sTxtSQL As String = ""
        If EsInsert Then
            sTxtSQL = CampoForm.TxtSQLAccionAntesDeInsertar
        Else
            sTxtSQL = CampoForm.TxtSQLAccionAlEditar
        End If

        If Not _Comunes.cUtilCadena.IsNull(sTxtSQL) Then
            Dim oCalculoAcumulado As cCalculo_EdicionCampoFormulario = Nothing

            If EsInsert Then
                Dim sMsgErrorInterno As String = ""
                'Inserta un registro sin datos
                oCalculoAcumulado = CampoForm.AccionAntesDeDeInsertar(sMsgErrorInterno)

            Else
                ' For an edit, the action runs against the record in HdIdSel, so that field must
                ' be set before this call.
                oCalculoAcumulado = CampoForm.AccionParaEditar(HdIdSel.Value)
            End If

            If oCalculoAcumulado IsNot Nothing Then
                If oCalculoAcumulado.ContieneFunciones Then
                    Dim sMsgUsuario As String = ""
                    'tiene la acción al editar funciones resultado
                    Dim oEjecutor As New cEjecutorDeFuncionesResultado_ParaEdicionDeCampoFormulario(MiControlFormularioContenedor, pPag, Me)
                    ' The executor runs the result functions and its own Continuar flag decides
                    ' whether the edit or insert goes ahead. An error message is shown only when
                    ' execution failed and a message was produced.
                    Dim EjecutadoBien As Boolean = oEjecutor.EjecutarFuncionesResultado(oCalculoAcumulado.FuncionesResultadoCalculo, sMsgUsuario)
                    Continuar = oEjecutor.Continuar

                    If Not EjecutadoBien And Not _Comunes.cUtilCadena.IsNull(sMsgUsuario) Then
                        Call cUtilMisc.LogErrorYAlert(sender, sMsgUsuario, MiCom, "cControlCampoFormulario.pAccionAlEditar", pPag, "Mybody")
                    End If
                    Exit Sub
                End If
            End If
        End If

        Continuar = True
    End Sub

    ''' <summary>
    ''' Image-button and plain-button entry points share AniadirDesdeTabla. Both pass Nothing as the
    ''' event arguments.
    ''' </summary>
    Protected Sub BTaniadirDesdeTabla_Click_img(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Call AniadirDesdeTabla(sender, Nothing)
    End Sub
    Protected Sub BTaniadirDesdeTabla_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Call AniadirDesdeTabla(sender, Nothing)
    End Sub
    ''' <summary>
    ''' Adds a row from the table. The parent record must already be saved, because child rows need
    ''' its id. Any open accordion form is saved first, then the pre-insert action can stop the add.
    ''' After pNuevo(False) the table is redrawn in accordion, asynchronous HTML or insert-on-add
    ''' mode, so the new row shows up there.
    ''' </summary>
    Protected Overridable Sub AniadirDesdeTabla(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try
            If DatoProceso.IdRegistroDatos = "" Then
                MiAlert(MiCom.GetWord("¬No se puede añadir una fila. Antes debe guardar", Nothing), cApunteGen.eTiposDeAlert.Forbidden)
                Exit Sub
            End If

            If Not GaurdarformularioAcordeonDesplegado(False) Then Exit Sub


            Dim Continuar As Boolean = False
            pAccionAlEditar(True, Continuar, sender, e)
            If Not Continuar Then Exit Sub

            Call pNuevo(False)
            If Visualizar_Formulario_En_Modo_Acordeon_ Or Visualizar_HtmlAsincrono Or pInsertarRegistroAlAniadir Then  'Para que actualice el icono 25/04/2016
                Call RefrescarTabla(True)
            End If

        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, DatoProceso.MiCom, "cControlCampoFormulario.AniadirDesdeTabla[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' After rebuilding the container, a hidden button is added and an onload script clicks it, so
    ''' the browser posts back as soon as the page loads. Its click handler is empty, so that
    ''' postback only runs the page lifecycle again.
    ''' </summary>
    Public Sub pForzarPostback()
        Me.MiControlFormularioContenedor.ReConstruirControl(True, True, True)
        Me.BTForzarPostBack = New System.Web.UI.WebControls.Button
        Me.BTForzarPostBack.ID = "CAMPOFORM_BTFORZARPOSTBACK" & Me.NombreControlUnico
        BTForzarPostBack.Style.Item("display") = "none"
        Contenedor.Controls.Add(BTForzarPostBack)
        AddHandler Me.BTForzarPostBack.Click, AddressOf BTforzarPostBack_NoHacerNada

        cUtilMisc.AniadirScriptEnOnload(pPag, " if (document.getElementById('" & Me.BTForzarPostBack.ID & "')) { document.getElementById('" & Me.BTForzarPostBack.ID & "').click();} ")
    End Sub


    Protected Sub BTforzarPostBack_NoHacerNada(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    'Desde el botón de Añadir del formulario
    Protected Sub BTAniadirdesdeForm_Click_Img(sender As Object, e As System.Web.UI.ImageClickEventArgs)

        Try
            Dim ModoRegistroNuevo As Boolean = HdIdSel.Value = ""
            If GuardarDatos(True, True, Nothing, True) Then
                Dim Continuar As Boolean = False
                pAccionAlEditar(True, Continuar, sender, e)
                If Not Continuar Then Exit Sub
                Call pNuevo(True)
            End If
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTAniadirdesdeForm_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try

    End Sub


    ''' <summary>
    ''' Prepares a new record after LimpiarRegistro succeeds. In ConInsertRow mode an empty row is
    ''' inserted at once, so the new record has an id in HdIdSel and is opened through edit_Aux. In
    ''' the other modes HdIdSel stays empty, and the record is created on the first save, which is
    ''' the EsMismoId path in BTguardar_Click. Either way the row is flagged as a new record being
    ''' edited and HdModo becomes 2.
    ''' </summary>
    Private Sub pNuevo(ByVal Aniadir_Y_Siguiente As Boolean)
        Dim sError As String = String.Empty
        Try
            If Datoform.LimpiarRegistro(True, True) Then

                If CampoForm.ModoInsercionNuevosRegistros = eCampoFormularioModoInsercionNuevosRegistros.ConInsertRow Then
                    If Not Datoform.InsertarNuevoRegistroVacio(CampoForm, sError) Then
                        ' If the empty row cannot be inserted, the error is shown and the form is
                        ' neither rebuilt nor switched to mode 2.
                        MiAlert("Error:" & vbCrLf & sError, cApunteGen.eTiposDeAlert.Error)
                        Exit Sub
                    End If
                    HdIdSel.Value = Datoform.DatoFormulario.IdRegistroDatos.ToString
                    Datoform.EdicionRowInfo.IdRowEditandose = Datoform.DatoFormulario.IdRegistroDatos.ToString
                    Datoform.EdicionRowInfo.EditandoUnRegistroNuevo = True
                    If Not IsNull(HdIdSel.Value) Then edit_Aux(False, Nothing, Nothing)
                Else
                    'Preparaer como que si ya hubiese insertado el registro
                    HdIdSel.Value = String.Empty
                    Datoform.EdicionRowInfo.IdRowEditandose = String.Empty
                    Datoform.EdicionRowInfo.EditandoUnRegistroNuevo = True
                End If

                ' When adding from the form (Aniadir_Y_Siguiente True), CrearForm gets False as
                ' its second argument. Adding from the table passes True.
                If Aniadir_Y_Siguiente Then
                    CrearForm(pSoloLectura, False)
                Else
                    CrearForm(pSoloLectura, True) 'El vacío no provoca recalculado
                End If

                HdModo.Value = 2
                visibilidadcontrol(pSoloLectura)

            End If
        Catch ex As Exception
            ' Exceptions here are shown to the user only and are not logged, unlike in the button
            ' handlers.
            MiAlert("Error:" & vbCrLf & ex.Message, cApunteGen.eTiposDeAlert.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel used as a delegate. It cancels the edit of HdIdSel and then always redraws the table.
    ''' </summary>
    Protected Sub BTcancel_Delegado_Click_(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            HdModo.Value = 1 'Editar

            Call pCancelarEdicion(HdIdSel.Value)
            Call RefrescarTabla(True)
            Call visibilidadcontrol(pSoloLectura)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTcancel_Delegado_Click_[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Same as BTcancel_Delegado_Click_, except the table is redrawn only when CampoForm exists.
    ''' BTedit_Click also calls it to close the accordion row when that row is clicked a second
    ''' time.
    ''' </summary>
    Protected Sub BTcancel_Click_(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            HdModo.Value = 1 'Editar

            Call pCancelarEdicion(HdIdSel.Value)
            If Not CampoForm Is Nothing Then 'Son las columnas del formulario contenedor que se visualizan dentro de la tabla principal
                Call RefrescarTabla(True)
            End If

            Call visibilidadcontrol(pSoloLectura)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTcancel_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    Protected Sub BTAnterior_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try
            Dim EsOk As Boolean = True
            ' Changes are saved before moving only when the form is editable. A failed save keeps
            ' the user on the current record, though visibilidadcontrol still runs.
            If Not pSoloLectura And PermitidoEditar Then
                EsOk = GuardarDatos(True, True, Nothing, True)
            End If

            If EsOk Then
                Dim IdAnterior As String = Me.IdAnterior
                ' At the first record there is no previous id, and the handler returns without
                ' changing anything, including button visibility.
                If IdAnterior = "" Then
                    Exit Sub
                End If

                Datoform.LimpiarRegistro(True, False)
                HdIdSel.Value = IdAnterior
                ' The same sender is passed on. When it is not a row Button, BTedit_Click uses the
                ' HdIdSel value set just above.
                Call BTedit_Click(sender, e)
            End If

            Call visibilidadcontrol(pSoloLectura)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTAnterior_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of BTAnterior_Click that moves to IdSiguiente. It saves first when editable, and with
    ''' no next id it returns without any change.
    ''' </summary>
    Protected Sub BTSiguiente_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Try
            Dim EsOk As Boolean = True
            If Not pSoloLectura And PermitidoEditar Then
                EsOk = GuardarDatos(True, True, Nothing, True)
            End If

            If EsOk Then
                Dim IdSiguiente As String = Me.IdSiguiente
                If IdSiguiente = "" Then
                    Exit Sub
                End If

                Datoform.LimpiarRegistro(True, False)
                HdIdSel.Value = IdSiguiente
                Call BTedit_Click(sender, e)
            End If

            Call visibilidadcontrol(pSoloLectura)
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoFormulario.BTSiguiente_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub


    ''' <summary>
    '''  Crea un formulario diseño dentro del formulario del campo, en el div que corresponda
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub BTElementDisCampoform_Click(sender As Object, e As System.EventArgs)
        ' Hidden button IDs have the form
        ' "HiddenButton_Elementodiseno_<row>_edis_<element>_<unique name>". Once the prefix and
        ' suffix are removed, the rest is lowercased and "_edis_" becomes a comma. For example,
        ' "15_EDIS_7" becomes "15,7", giving row "15" and element "7". Anything other than exactly
        ' two parts is ignored.
        Dim IdF As String = DirectCast(sender, System.Web.UI.WebControls.Button).ID
        IdF = IdF.Replace("HiddenButton_Elementodiseno_", "")
        IdF = IdF.Replace("_" & NombreControlUnico, "") 'Me ha puesto el nombre único del control
        IdF = IdF.ToLower.Replace("_edis_", ",")
        Dim strNumLista() As String = IdF.Split(","c)
        If strNumLista.Length <> 2 Then Exit Sub
        Dim IdDato As String = strNumLista(0)
        Dim IdElemDis As String = strNumLista(1)
        ' The structure must be loaded before ElementosDiseno can be checked for the element id.
        If CampoForm.FomularioParaColumnas.EstadoDecarga < cCatalogFormulario.eEstadoCarga.EstructuraCargada Then
            CampoForm.FomularioParaColumnas.CargarEstructuraFormulario(False, Nothing)
        End If

        If Not CampoForm.FomularioParaColumnas.ElementosDiseno.Contains(IdElemDis) Then
            Exit Sub
        End If

        ' The column form is cleared and then loaded with the clicked row, so the calculation and
        ' label below see only that row's data.
        CampoForm.FomularioParaColumnas.LimpiarDatosDelFormulario(True)
        CampoForm.FomularioParaColumnas.IdRegistroDatos = IdDato
        CampoForm.FomularioParaColumnas.CargarDatosDelformularioXId(IdDato, False, False, False)
        Dim ElementoDiseño As cCatalogFormularioElementoDiseno = CampoForm.FomularioParaColumnas.ElementosDiseno(IdElemDis)

        Dim ControlFormularioEditable As New HtmlGenericControl("div")
        If DivForm IsNot Nothing Then
            DivForm.EnableViewState = True
        End If

        ' A separate form control is built on the column form and linked back to this field and to
        ' the parent record id, so its own change tracking and calculations work inside this
        ' field.
        Dim CtrlForm As cControlFormulario = cControlFormulario.GetApropiateControlFormulario(pPag, CampoForm.FomularioParaColumnas, Me.Ref2HiddenControlTouch)

        CtrlForm.IncluirControlDeCambiosPropioAlCrearElFormulario = True

        CampoForm.FomularioParaColumnas.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos

        CtrlForm.CampoContenedor = Me
        CtrlForm.CreadoDesdeBotonDeCampoFormularioNormal = True
        Call CtrlForm.ConstruirControl(True, 0, 0, False, False)
        ' The onload calculation is evaluated for this row, passing the process catalog only when
        ' the owning form is a process form. A null result ends the method early, which also skips
        ' the label processing and the final clearing.
        If Not ElementoDiseño.Calculo_Onload Is Nothing Then
            Dim Calculo As cCalculo_EtiquetaOnLoad = DirectCast(ElementoDiseño.Calculo_Onload, cCalculo_EtiquetaOnLoad)
            If TypeOf CampoForm.MiFormulario Is cCatalogFormulario_Proceso Then
                Calculo.ActualizarResultadoCalculoParaEtiquetaEnTabla(Nothing, DirectCast(CampoForm.MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, CampoForm.MiFormulario, String.Empty, IdDato, ElementoDiseño)
            Else
                Calculo.ActualizarResultadoCalculoParaEtiquetaEnTabla(Nothing, Nothing, CampoForm.MiFormulario, String.Empty, IdDato, ElementoDiseño)
            End If

            If Calculo.Resultado Is Nothing Then Exit Sub
            ElementoDiseño.VisibleCalculo = Calculo.Resultado.Visible <> eVisibilidadResultadoCalculoEnControles.NoVisible
        End If

        ''El mismo control puude lanzar fucniones dentro de si mismo, así que nada mejro que llamar al control dentro donde se está procesando, p.e: Para lanzar reglas de cambios
        If Not CtrlForm.TabsElemDiseno Is Nothing Then
            For Each Pestañas As Microsoft.VisualBasic.Collection In CtrlForm.TabsElemDiseno
                If Pestañas.Contains(IdElemDis) Then
                    Dim CtrlEdit As cControlElementoDiseno = DirectCast(Pestañas(IdElemDis), cControlElementoDiseno)
                    If TypeOf CtrlEdit Is cControlElementoLabel Then
                        DirectCast(CtrlEdit, cControlElementoLabel).ProcesarLabel(Me.MiControlFormularioContenedor)
                        Me.MiControlFormularioContenedor.ReConstruirControl(False, True, True)
                    End If
                End If
            Next
        End If
        ' Clears the column form's data so the clicked row's values do not stay on the shared
        ' catalog form.
        CtrlForm.Formulario.LimpiarDatosDelFormulario(True)
    End Sub

End Class

#End Region
