' Builds the toolbar buttons of a form field's edit panel, then decides which of them show. Each
' Crear function combines the caller's permission flag with an advanced property of CampoForm, and
' a missing property counts as True. Each new control is kept in a field of the class. Each Crear
' function also appends per-ID CSS rules to pDynamicStylesform, so the icon and its hover image
' come from a CSS background rather than from ImageUrl. Save, save-and-exit and add-new return the
' button, or Nothing, for the caller to place; delete and cancel add a visible span and a hidden
' server Button to the given container themselves, and the span's script clicks the hidden button
' by ID. visibilidadcontrol runs once the buttons exist and uses HdModo and the read-only flag to
' show or hide them and to expand or collapse the modal or accordion view.
Imports _PWResources.cWordsCache
Imports _Apunte
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _PWResources
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports _Comunes.cFuncJson
Imports Newtonsoft

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal


    ''' <summary>
    ''' The button is created and stored in BTGuardarYSalir even when it is not allowed, so
    ''' visibilidadcontrol can still restyle it; only the return value tells the caller whether to
    ''' place it.
    ''' </summary>
    Protected Function CrearBTGuardarYSalir(ByVal AuxPermitirEditar As Boolean) As ImageButton

        Dim PermitirGuardarYSalir As Boolean
        ' Both conditions must hold: for example, editing allowed but showform_btn_save_and_exit
        ' set to false gives False.
        PermitirGuardarYSalir = (AuxPermitirEditar) And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_exit", True)

        Me.BTGuardarYSalir = New ImageButton
        Me.BTGuardarYSalir.ID = "CAMPOFORM_BTGUARDARYSALIR" & Me.NombreControlUnico
        Me.BTGuardarYSalir.CssClass = " PWicono PWicono_app_toolbar "

        ' ImageUrl points to the empty placeholder icon; the visible icon is the CSS background
        ' added next, which lets the :hover rule swap it.
        Me.BTGuardarYSalir.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)

        ' The rules are keyed by the control ID, which includes NombreControlUnico, so several
        ' instances of this control on one page do not overwrite each other's icons.
        Me.pDynamicStylesform.InnerHtml &= _
            " #" & Me.BTGuardarYSalir.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BTGuardarYSalir.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "

        cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTGuardarYSalir, MiCom.GetWord("¬Guardar y salir"), cUtilMisc.TooltipPosition.bottom)

        If PermitirGuardarYSalir Then
            ' No server Click handler is attached in this branch; the click is forwarded to the
            ' WFDebug_Limpiar element of the iframe's document, errors go to oldAlert, and the
            ' trailing return false stops the outer page from posting back.
            If Visualizar_Formulario_En_Modo_ModalEnIframe Then
                'EN EL CASO DEL IFRAME, DEBO TRATAR A TRAVES DEL IFRAME.
                ' EL GUARDADO Y SALIDA SE GESTIONA DE DENTRO A FUERA
                Me.BTGuardarYSalir.OnClientClick = " try {" & vbNewLine &
                    " var WFdebug_Limpiar=$('#" & Me.CAMPOFORM_FRMODALFORM & Me.NombreControlUnico & "').contents().find('#WFDebug_Limpiar'); " & vbNewLine &
                    " if (WFdebug_Limpiar) { WFdebug_Limpiar.click(); }" & vbNewLine &
                    " } catch(exxx) { oldAlert(exxx.message); }" & vbNewLine &
" return false;"
            Else
                ' Outside the iframe the client shows the wait screen, and the postback then
                ' reaches BTguardarYSalir_Click on the server.
                Me.BTGuardarYSalir.OnClientClick = "javascript:PantallaEnEspera('');"
                AddHandler Me.BTGuardarYSalir.Click, AddressOf Me.BTguardarYSalir_Click
            End If
            Me.BTGuardarYSalir.Style.Item("display") = "inline"
            Return Me.BTGuardarYSalir
        Else
            ' Returning Nothing tells the caller not to place the button; it stays hidden in its
            ' field for later restyling.
            Me.BTGuardarYSalir.Style.Item("display") = "none"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same pattern as save-and-exit, driven by showform_btn_save; there is no iframe branch, so an
    ''' allowed click always posts back to BTguardar_Click.
    ''' </summary>
    Protected Function CrearBTGuardar(ByVal AuxPermitirEditar As Boolean) As ImageButton
        Dim PermitirGuardar As Boolean
        PermitirGuardar = (AuxPermitirEditar) And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save", True)


        Me.BTGuardar = New ImageButton
        Me.BTGuardar.ID = "CAMPOFORM_BTGUARDAR" & Me.NombreControlUnico
        Me.BTGuardar.CssClass = " PWicono PWicono_app_toolbar "

        Me.BTGuardar.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)

        Me.pDynamicStylesform.InnerHtml &= _
            " #" & Me.BTGuardar.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardar_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BTGuardar.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardar_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "

        cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTGuardar, MiCom.GetWord("¬Guardar"), cUtilMisc.TooltipPosition.bottom)

        If PermitirGuardar Then
            Me.BTGuardar.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BTGuardar.Click, AddressOf Me.BTguardar_Click
            Me.BTGuardar.Style.Item("display") = "inline"
            Return Me.BTGuardar
        Else
            Me.BTGuardar.Style.Item("display") = "none"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the save-and-prepare-new button; it is gated by the add permission rather than the
    ''' edit permission, together with showform_btn_save_and_new.
    ''' </summary>
    Protected Function CrearBTAniadirDesdeForm(ByVal AuxPermitirAniadir As Boolean) As ImageButton
        Dim PermitirNuevoDesdeForm As Boolean
        PermitirNuevoDesdeForm = (AuxPermitirAniadir) And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_new", True)

        Me.BTAniadirDesdeForm = New ImageButton
        Me.BTAniadirDesdeForm.ID = "CAMPOFORM_BTNEWDESDEFORM" & Me.NombreControlUnico
        Me.BTAniadirDesdeForm.CssClass = " PWicono PWicono_app_toolbar "
        Me.BTAniadirDesdeForm.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
        Me.pDynamicStylesform.InnerHtml &= _
            " #" & Me.BTAniadirDesdeForm.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_nuevo_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BTAniadirDesdeForm.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_nuevo_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
        cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTAniadirDesdeForm, MiCom.GetWord("¬Guarda y prepara para nuevo"), cUtilMisc.TooltipPosition.bottom)
        If PermitirNuevoDesdeForm Then
            Me.BTAniadirDesdeForm.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BTAniadirDesdeForm.Click, AddressOf Me.BTAniadirdesdeForm_Click_Img
            Me.BTAniadirDesdeForm.Style.Item("display") = "inline"
            Return Me.BTAniadirDesdeForm
        Else
            Me.BTAniadirDesdeForm.Style.Item("display") = "none"
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike the image buttons, this returns a Boolean and adds the controls to Controlcontenedor
    ''' itself, and only when deletion is allowed. The hidden Button carries the server Click, while
    ''' the span is what the user sees and clicks.
    ''' </summary>
    Protected Function CrearBtEliminar(ByVal Controlcontenedor As Control, ByVal AuxPermitirBorrar As Boolean) As Boolean
        Dim PermitirEliminarForm As Boolean
        Dim Txt As String
        Dim TxtConfirm As String
        PermitirEliminarForm = (AuxPermitirBorrar) And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_delete", True)


        ' The hidden button is never displayed; it exists so the confirmation script can click it
        ' by ID and trigger BTeliminar_Click.
        Me.BtEliminarHd = New Button
        Me.BtEliminarHd.ID = "CAMPOFORM_BTELIMINAR" & Me.NombreControlUnico
        Me.BtEliminarHd.CssClass = " PWicono PWicono_app_toolbar "
        Me.BtEliminarHd.Text = "X"
        Me.BtEliminarHd.Style.Item("display") = "none"

        Me.BtEliminarVisible = New HtmlControls.HtmlGenericControl("span")
        Me.BtEliminarVisible.ID = "CAMPOFORM_BTELIMINARV" & Me.NombreControlUnico
        Me.BtEliminarVisible.Attributes.Item("class") = " PWicono PWicono_app_toolbar "

        ' When CampoForm.ConBajas is set, the icon, the tooltip and the default confirmation text
        ' all switch to the "Dar de baja" variants instead of the delete ones.
        If Me.CampoForm.ConBajas Then
            Me.pDynamicStylesform.InnerHtml &= " #" & Me.BtEliminarVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_dar_de_baja_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BtEliminarVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_dar_de_baja_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
        Else
            Me.pDynamicStylesform.InnerHtml &= " #" & Me.BtEliminarVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_borrar_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BtEliminarVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_borrar_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
        End If
        Txt = IIf(Me.CampoForm.ConBajas, Me.MiCom.GetWord("¬Dar de baja"), Me.MiCom.GetWord("¬Eliminar"))
        cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtEliminarVisible, Txt, cUtilMisc.TooltipPosition.bottom)

        If PermitirEliminarForm Then
            ' The default text depends on ConBajas; the advanced property del_reg_txt_confirm,
            ' when present, replaces it.
            TxtConfirm = IIf(Me.CampoForm.ConBajas, "¬Se va a dar de baja el registro. Esta operación no podra deshacerse.", "¬Se va a eliminar el registro. Esta operación no podra deshacerse.")
            'PONERLE UN TEXTO ALTERNATIVO AL CAMPO SI LA CONDICIÓN, O EL TEXTO SE MODIFICA.

            TxtConfirm = Me.CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_txt_confirm", TxtConfirm)

            ' The span's onclick shows a confirmation built by ConfirmAnGoXId with grave severity,
            ' and passes the hidden button's ID so that accepting clicks it and posts back.
            Me.BtEliminarVisible.Attributes.Item("onclick") = cUtilMisc.ConfirmAnGoXId(MiCom, TxtConfirm, Nothing, cApunteGen.eTiposDeAlert.grave, Me.BtEliminarHd.ID, Nothing, True)
            AddHandler Me.BtEliminarHd.Click, AddressOf Me.BTeliminar_Click
            Me.BtEliminarVisible.Style.Remove("display")

            Controlcontenedor.Controls.Add(Me.BtEliminarVisible)
            Controlcontenedor.Controls.Add(Me.BtEliminarHd)
            Return True
        Else
            ' Neither control is added to the container here, yet both remain in their fields, so
            ' visibilidadcontrol can still restyle them.
            Me.BtEliminarVisible.Style.Item("display") = "none"
            Return False
        End If
    End Function


    ''' <summary>
    ''' Shown only when IdAnterior has a value and showform_btn_save_and_go is not false. Otherwise
    ''' an empty Literal is returned instead of Nothing, so the caller can add the result
    ''' unconditionally; BTAnterior is not assigned by this call in that case.
    ''' </summary>
    Protected Function CrearBTAnterior() As Control


        Dim PermitirIrAlAnterior As Boolean
        PermitirIrAlAnterior = (Not cUtilCadena.IsNull(Me.IdAnterior)) _
                                        And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_go", True)

        If PermitirIrAlAnterior Then
            Me.BTAnterior = New ImageButton
            Me.BTAnterior.ID = "CAMPOFORM_BTANTERIOR" & Me.NombreControlUnico
            Me.BTAnterior.CssClass = " PWicono PWicono_app_toolbar "
            Me.BTAnterior.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
            Me.pDynamicStylesform.InnerHtml &= _
                " #" & Me.BTAnterior.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_anterior.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
                " #" & Me.BTAnterior.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_anterior_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            ' In read-only mode the button only navigates, so the tooltip leaves out the save
            ' part.
            If Me.pSoloLectura Then
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTAnterior, MiCom.GetWord("¬Ir al anterior"), cUtilMisc.TooltipPosition.bottom)
            Else
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTAnterior, MiCom.GetWord("¬Guardar e ir al anterior"), cUtilMisc.TooltipPosition.bottom)
            End If
            Me.BTAnterior.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BTAnterior.Click, AddressOf Me.BTAnterior_Click

            Return Me.BTAnterior
        Else
            Return New Literal
        End If
    End Function

    ''' <summary>
    ''' Mirror of CrearBTAnterior for IdSiguiente; both use showform_btn_save_and_go, so turning
    ''' that property off hides both arrows.
    ''' </summary>
    Protected Function CrearBTSiguiente() As Control
        Dim PermitirIrAlSiguiente As Boolean
        PermitirIrAlSiguiente = (Not cUtilCadena.IsNull(Me.IdSiguiente)) _
                                        And Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_go", True)

        If PermitirIrAlSiguiente Then
            Me.BTSiguiente = New ImageButton
            Me.BTSiguiente.ID = "CAMPOFORM_BTSIGUIENTE" & Me.NombreControlUnico
            Me.BTSiguiente.CssClass = " PWicono PWicono_app_toolbar "

            Me.BTSiguiente.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
            Me.pDynamicStylesform.InnerHtml &= _
                " #" & Me.BTSiguiente.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_siguiente.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
                " #" & Me.BTSiguiente.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_siguiente_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            If Me.pSoloLectura Then
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTSiguiente, MiCom.GetWord("¬Ir al siguiente"), cUtilMisc.TooltipPosition.bottom)
            Else
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTSiguiente, MiCom.GetWord("¬Guardar e ir al siguiente"), cUtilMisc.TooltipPosition.bottom)
            End If
            Me.BTSiguiente.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BTSiguiente.Click, AddressOf Me.BTSiguiente_Click
            Return Me.BTSiguiente
        Else
            Return New Literal
        End If
    End Function
    ''' <summary>
    ''' Both cancel controls are created before the property check, so the fields are never Nothing
    ''' afterwards. When showform_btn_cancel is false, the early exit leaves them unconfigured and
    ''' out of the container.
    ''' </summary>
    Protected Sub CrearBTCancel(ByVal Controlcontenedor As Control)
        Me.BTCancelVisible = New HtmlControls.HtmlGenericControl("span")
        Me.BTCancelHd = New Button
        If Not Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_cancel", True) Then
            Exit Sub
        End If

        Me.BTCancelVisible.Attributes.Item("class") = " PWicono PWicono_app_toolbar "

        Me.BTCancelVisible.ID = "CAMPOFORM_BTCANCELV" & Me.NombreControlUnico
        cUtilMisc.faux_set_tooltip(Me.pPag, Me.BTCancelVisible, MiCom.GetWord("¬Cancelar"), cUtilMisc.TooltipPosition.bottom)
        ' In accordion mode only the normal icon rule is written, so there is no hover swap.
        If Me.Visualizar_Formulario_En_Modo_Acordeon_ Then
            Me.pDynamicStylesform.InnerHtml &= " #" & Me.BTCancelVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } "
        Else
            Me.pDynamicStylesform.InnerHtml &=
            " #" & Me.BTCancelVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } " & _
            " #" & Me.BTCancelVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
        End If
        Me.BTCancelHd.Style.Item("display") = "none"
        Me.BTCancelHd.ID = "CAMPOFORM_BTCANCEL" & Me.NombreControlUnico

        AddHandler Me.BTCancelHd.Click, AddressOf Me.BTcancel_Click_

        ' In iframe mode the hidden button is clicked straight away, without the unsaved-changes
        ' confirmation used in the other branch.
        If Me.Visualizar_Formulario_En_Modo_ModalEnIframe Then
            'EN EL CASO DEL IFRAME, DEBO TRATAR A TRAVES DEL IFRAME.
            Me.BTCancelVisible.Attributes.Item("onclick") = "$('#" & Me.BTCancelHd.ID & "').click();"

        Else
            ' The arguments are the hidden touch control's ID, the warning text escaped for an
            ' alert, null, the Aceptar and Cancelar labels, null, and the hidden cancel button's
            ' ID; stopPropagation keeps the click from reaching enclosing elements.
            Me.BTCancelVisible.Attributes.Item("onclick") = "ConfirmarCambiosAntesDeEjecutarXId(" & _
                _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiPropio_Ref2HiddenControlTouch.ID, "'") & "," & _
                 cUtilCadena.Str2JavascriptParametro(cUtilCadena.CambiarCaracteresEspecialesHTMLAlert(Me.MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán"))) & "," & _
                 "null," & _
                 cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Aceptar")) & "," & _
                 cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Cancelar")) & "," & _
                 "null,'" & _
                 Me.BTCancelHd.ID & "');event.stopPropagation();"

            ' Outside iframe mode, closing the window from pControlFormulario runs
            ' BTcancel_Delegado_Click_ in this class.
            Me.pControlFormulario.DelegadoParaCerrarVentana = AddressOf Me.BTcancel_Delegado_Click_


        End If
        Controlcontenedor.Controls.Add(Me.BTCancelVisible)
        Controlcontenedor.Controls.Add(Me.BTCancelHd)
    End Sub

    ''' <summary>
    ''' Runs the base visibility first, then sets this control's toolbar from HdModo: "2" and "3"
    ''' open the form view, and "1" returns to the table view. The permission flags are applied
    ''' last, so they override whatever the mode branch showed.
    ''' </summary>
    Public Overrides Sub visibilidadcontrol(ByVal SoloLectura As Boolean)
        MyBase.visibilidadcontrol(SoloLectura)
        Try
            Dim AuxPermitirBorrar As Boolean
            Dim AuxPermitirAniadir As Boolean
            Dim AuxPermitirEditar As Boolean


            ' Each Aux flag is the form's permission masked by read-only mode; for example,
            ' SoloLectura=True makes all three False before the new-record check below.
            AuxPermitirBorrar = (Not SoloLectura) And Me.PermitidoBorrar
            'SIEMPRE SE PODRA BORRAR, SIEMPRE QUE EL FORMULARIO LO PERMITA Y QUE NO ME LO PROHIBAN EL MODO EDICION.

            AuxPermitirAniadir = (Not SoloLectura) And Me.PermitidoAniadir
            AuxPermitirEditar = (Not SoloLectura) And Me.PermitidoEditar 'LO PEDIDO EN EL CONFIG DEL FORMULARIO
            ' A new record (empty IdRegistroDatos) with add permission forces delete and edit on,
            ' even in read-only mode, so the final override does not hide the save buttons while
            ' adding. The add flag itself is not forced.
            If (Me.Datoform.DatoFormulario.IdRegistroDatos = "") And Me.PermitidoAniadir Then
                AuxPermitirBorrar = True
                AuxPermitirEditar = True
            End If
            Dim Nombrecampo As String = Me.NombreControl

            Select Case Me.HdModo.Value
                Case "2", "3"

                    ' Fields with errors are marked each time the form view is shown.
                    If Not Me.pControlFormulario Is Nothing Then
                        Me.pControlFormulario.MarcarCamposconError()
                    End If

                    If Not Me.BTCancelVisible Is Nothing Then
                        Me.BTCancelVisible.Style.Remove("display")
                    End If

                    ' In read-only form view the delete onclick is removed as well as hidden, and
                    ' all three save buttons are hidden.
                    If SoloLectura Then
                        Me.BtEliminarVisible.Attributes.Remove("onclick") 'HACE QUE EL ALERT DE DEL CONTROL DEPOIS SUBLIT Y CLIENTCLICK;
                        If Not Me.BtEliminarVisible Is Nothing Then
                            Me.BtEliminarVisible.Style.Item("display") = "none"
                        End If
                        If Not Me.BTGuardar Is Nothing Then Me.BTGuardar.Style.Item("display") = "none"
                        If Not Me.BTGuardarYSalir Is Nothing Then Me.BTGuardarYSalir.Style.Item("display") = "none"
                        If Not Me.BTAniadirDesdeForm Is Nothing Then Me.BTAniadirDesdeForm.Style.Item("display") = "none"

                    Else
                        If Not Me.BtEliminarVisible Is Nothing Then
                            Me.BtEliminarVisible.Style.Remove("display")
                            ' Delete stays hidden while no row is selected in HdIdSel.
                            If cUtilCadena.IsNull(Me.HdIdSel.Value) Then
                                Me.BtEliminarVisible.Style.Item("display") = "none"
                            End If
                        End If

                        ' Here visibility is recomputed from the advanced properties alone; the
                        ' permission check at the end of the method may still hide these buttons.
                        If Not Me.BTGuardar Is Nothing Then Me.BTGuardar.Style.Item("display") = IIf(Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save", True), "inline", "none")
                        If Not Me.BTGuardarYSalir Is Nothing Then Me.BTGuardarYSalir.Style.Item("display") = IIf(Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_exit", True), "inline", "none")
                        If Not Me.BTAniadirDesdeForm Is Nothing Then Me.BTAniadirDesdeForm.Style.Item("display") = IIf(Me.CampoForm.PropiedadesAvanzadas.ItemValueBool("showform_btn_save_and_new", True), "inline", "none")

                    End If

                    If Me.Visualizar_Formulario_En_Modo_Modal Or Me.Visualizar_Formulario_En_Modo_ModalEnIframe Then

                        ' The responsive flag is read only when Datoform and its DatoFormulario
                        ' both exist; otherwise it stays False.
                        Dim Avtivar As Boolean = False

                        If Not IsNothing(Me.Datoform) AndAlso Not IsNothing(Me.Datoform.DatoFormulario) Then
                            Avtivar = Me.Datoform.DatoFormulario.PA_Responsive
                        End If

                        Me.ExpandirModoModal(Me.DivForm, False, Avtivar)
                        ' View 1 holds the form in the modal modes, while the accordion path below
                        ' uses view 0.
                        Me.MultiViewTabOForm.ActiveViewIndex = 1

                    ElseIf Visualizar_Formulario_En_Modo_Acordeon_ Then
                        ' The last argument is True only for mode "2"; mode "3" expands the
                        ' accordion with False.
                        Me.ExpandirAcordeon(Me.DivForm, Me.Datoform.DatoFormulario.IdRegistroDatos, IIf(Me.HdModo.Value = "2", True, False))
                        Me.MultiViewTabOForm.ActiveViewIndex = 0
                    End If

                Case "1"

                    ' List mode: every toolbar button except previous and next is hidden, and the
                    ' delete onclick is removed.
                    Me.MultiViewTabOForm.ActiveViewIndex = 0
                    If Not Me.BTCancelVisible Is Nothing Then
                        Me.BTCancelVisible.Style.Item("display") = "none"
                    End If
                    If Not Me.BtEliminarVisible Is Nothing Then
                        Me.BtEliminarVisible.Style.Item("display") = "none"
                        Me.BtEliminarVisible.Attributes.Remove("onclick") 'HACE QUE EL ALERT DE DEL CONTROL DEPOIS SUBLIT Y CLIENTCLICK;
                    End If

                    If Not Me.BTGuardar Is Nothing Then Me.BTGuardar.Style.Item("display") = "none"
                    If Not Me.BTGuardarYSalir Is Nothing Then Me.BTGuardarYSalir.Style.Item("display") = "none"
                    If Not Me.BTAniadirDesdeForm Is Nothing Then Me.BTAniadirDesdeForm.Style.Item("display") = "none"

                    If Not Me.pControlFormulario Is Nothing Then
                        Me.pControlFormulario.ResetHiddenINFO_TabVisible()
                    End If

                    If Me.Visualizar_Formulario_En_Modo_Modal Or Me.Visualizar_Formulario_En_Modo_ModalEnIframe Then
                        Me.ContraerModoModal()
                    ElseIf Visualizar_Formulario_En_Modo_Acordeon_ Then
                        Me.ContraerAcordeon()
                    End If
                    ' Turning off view state on the collapsed form keeps its contents out of the
                    ' page's saved state while it is not shown.
                    If Not Me.DivForm Is Nothing Then Me.DivForm.EnableViewState = False

            End Select

            'SI NO SE PERMITE BORRAR EN EL MODO EDICION--->
            If Not AuxPermitirBorrar AndAlso Not Me.BtEliminarVisible Is Nothing Then
                ' Final override: whatever the mode, a missing delete, edit or add permission
                ' hides the matching buttons.
                Me.BtEliminarVisible.Style.Item("display") = "none"
                Me.BtEliminarVisible.Attributes.Remove("onclick") 'HACE QUE EL ALERT DE DEL CONTROL DEPOIS SUBLIT Y CLIENTCLICK;
            End If
            If Not AuxPermitirEditar Then
                If Not Me.BTGuardar Is Nothing Then Me.BTGuardar.Style.Item("display") = "none"
                If Not Me.BTGuardarYSalir Is Nothing Then Me.BTGuardarYSalir.Style.Item("display") = "none"
            End If
            If Not AuxPermitirAniadir AndAlso Not Me.BTAniadirDesdeForm Is Nothing Then
                Me.BTAniadirDesdeForm.Style.Item("display") = "none"
            End If
        Catch ex As Exception
            ' Any exception is passed to AddInfo2Exception with the method name and NombreControl
            ' as context.
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.visibilidadcontrol[" & Me.NombreControl & "]")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when HdIdSel holds an id that is neither the row being edited nor the
    ''' form's current record, and no control with ID CAMPOFORM_TR_ &amp; NombreControlUnico &amp;
    ''' that id exists in DivTablaDatos. For example, HdIdSel "15" while row "7" is being edited and
    ''' the record is "" looks up the row for 15 and returns True if it is absent. An empty HdIdSel
    ''' gives False.
    ''' </summary>
    Public Function ErrorConHdIdSel() As Boolean
        If Me.HdIdSel.Value = "" Then
            Return False
        ElseIf (Me.EdicionrowInfo.EditandoUnRegistro) And (Me.HdIdSel.Value = Me.EdicionrowInfo.IdRowEditandose) Then
            Return False
        ElseIf Me.Datoform.DatoFormulario.IdRegistroDatos = Me.HdIdSel.Value Then
            Return False
        Else
            Return Me.DivTablaDatos.FindControl(Me.CAMPOFORM_TR_ & Me.NombreControlUnico & Me.HdIdSel.Value) Is Nothing
        End If
    End Function
End Class
