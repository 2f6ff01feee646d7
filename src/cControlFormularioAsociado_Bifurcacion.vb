' Builds the toolbar header of the modal form tied to a process branch (bifurcación). The header
' is one table row: a save-and-advance button, the localized title, and an exit button. Icon CSS
' from both button builders collects in a shared StringBuilder and is written once to
' DynamicStyles. The advance button never posts back itself; its onclick clicks the element
' "BTN_BIFURCACION_CAMBIARFORMULARIO_POST_" plus the branch Id, optionally after a confirm dialog.
' The exit button confirms, clears the branch info field and clicks a hidden server Button whose
' handler closes the modal and detaches the branch from the form, and the save-then-close methods
' reuse that same handler.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _PowerWeb.cControlCampo
Imports _Comunes.cUtilCadena
Imports _Comunes.cCadena2ColorWeb
Imports _PowerWeb.cControlCampo.cOpcionAutoCompletar
Imports _PowerWeb.cControlFormulario
Imports _Apunte.cDatoProcesoDiagrama
Imports _Apunte.cCatalogProcesoCampoOpciones
Imports System.Text
Imports _Apunte.cCatalogProcesoRespuesta
Imports _Apunte.cCatalogProceso

Imports _Apunte.cUtilCaracteresEspeciales

''' <summary>
''' Es la clase que se ocupa de mostrar el formulario asociado a un control de proceso
''' </summary>
''' <remarks></remarks>
Public Class cControlFormularioAsociado_Bifurcacion
    Inherits cControlFormularioAsociado

    ''' <summary>
    ''' Boton para mostrar el cierre formulario modal con boton de accion de guardar y continuar (siempre visible, guardando datos antp)
    ''' </summary>
    ''' <remarks></remarks>
    Protected BTGuardarYSalirModalV As HtmlControls.HtmlGenericControl

    Public Sub New(ByRef P As Page, aFormulario As _Apunte.cCatalogFormulario)
        MyBase.New(P, aFormulario)
    End Sub

    ''' <summary>
    ''' Obtiene el objeto asociado a este objeto
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Bifurcacion() As _Apunte.cCatalogProcesoRespuesta
        Get
            ' The button builders below read Bifurcacion.Id, Texto and the message fields
            ' directly, so they require a form whose FormularioAsociado_Bifurcacion is set.
            If MiFormulario Is Nothing Then Return Nothing
            Return MiFormulario.FormularioAsociado_Bifurcacion
        End Get
    End Property

#Region " Crear Formulario Modal"


    ''' <summary>
    ''' Añade a la página los controles del formulario modal asociado al boton
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function CrearPaneDeControlesForm(SoloLectura As Boolean) As System.Web.UI.Control
        Try
            '''''''''''''''''''''
            ' Añade STYLE 
            Dim StrStyle As New StringBuilder
            ' The ID ends in NombreControlUnico so that several instances on one page get distinct
            ' table IDs.
            Dim NombreDivControles As String = "CAMPOFORM_TABLACONTROLESFORM" & NombreControlUnico
            '''''''''''''''''''''
            ' Crea Panel (table) interior que contendra los controles
            Dim TablaHost As New Table

            TablaHost.Style.Item("width") = "100%"
            TablaHost.ID = NombreDivControles
            TablaHost.CssClass = " PWcabecera_toolbar "

            '''''''''''''''''''''''''
            'Si no se va a DS entonces añadimos control
            Dim MiTr As New TableRow
            Dim MiTd As TableCell = Nothing

            ' This creates BTGuardarYSalirModalV, so it must run before the field is added to the
            ' cell; until then the field is Nothing.
            Call pCrearPaneDeControlesForm_CrearBTGuardarYAvanzarDeFase(SoloLectura, StrStyle)
            MiTd = New TableCell
            MiTd.Style("width") = "20px"
            MiTd.Controls.Add(BTGuardarYSalirModalV)
            MiTr.Cells.Add(MiTd)

            TablaHost.Rows.Add(MiTr)


            ' The title cell goes into the same MiTr, so the row ends up with three cells in this
            ' order: advance, title, exit.
            MiTd = New TableCell
            MiTd.Style("text-align") = "center"
            'Recogemos el icono
            Dim MiIcoUrl As String = String.Empty
            Dim MiTxtTitulo As String = String.Empty
            ' Only the text result is shown in the cell; the icon URL result is not used here.
            Call Grupo_Icono_Idioma(MiCom, pFormularioContenido.Titulo, MiIcoUrl, MiTxtTitulo)

            MiTd.Text = MiTxtTitulo
            MiTr.Cells.Add(MiTd)

            Call pCrearPaneDeControlesForm_CrearBTCancel(StrStyle)
            MiTd = New TableCell
            MiTd.Style("width") = "20px"
            MiTd.Controls.Add(BTCancelModalVisible)
            MiTd.Controls.Add(BTCancelModalHd) 'Solo ocultos
            MiTr.Cells.Add(MiTd)

            TablaHost.Rows.Add(MiTr)

            ' Both builder calls append their CSS to StrStyle before this point, so the hover
            ' rules for both buttons are emitted together.
            DynamicStyles.InnerHtml = StrStyle.ToString

            Return TablaHost
        Catch ex As Exception
            ' On error the caller gets Nothing instead of a panel.
            Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.CrearPaneDeControlesForm[" & NombreControl & "]")
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub pCrearPaneDeControlesForm_CrearBTCancel(StrStyle As System.Text.StringBuilder)
        BTCancelModalVisible = New HtmlControls.HtmlGenericControl("span")
        BTCancelModalVisible.ID = "CAMPOFORM_BTCANCELV" & NombreControlUnico
        BTCancelModalVisible.Attributes("class") = " PWicono PWicono_app_toolbar "

        ' The span has no content, so the icon comes from per-ID background rules, with a separate
        ' rule for the hover image.
        StrStyle.Append("#" & BTCancelModalVisible.ID & " { background:url('" & _Apunte.cAppIco.UrlIcoXNombre("form_salir.gif", MiCom) & "') no-repeat scroll center center; } ")
        StrStyle.Append("#" & BTCancelModalVisible.ID & ":hover { background:url('" & _Apunte.cAppIco.UrlIcoXNombre("form_salir_hover.gif", MiCom) & "') no-repeat scroll center center; } ")
        cUtilMisc.faux_set_tooltip(pPag, BTCancelModalVisible, MiCom.GetWord("¬Salir"), cUtilMisc.TooltipPosition.bottom, "")


        ' This hidden server button does the real close on postback; the visible span only
        ' triggers it from the client after confirmation.
        BTCancelModalHd = New Button
        BTCancelModalHd.ID = "CAMPOFORM_BTCANCEL" & NombreControlUnico
        BTCancelModalHd.Style("display") = "none"

        ' The same close handler is also given to pControlFormulario, so the form can close this
        ' window through that delegate.
        pControlFormulario.DelegadoParaCerrarVentana = AddressOf BTCancelModal_Click
        AddHandler BTCancelModalHd.Click, AddressOf BTCancelModal_Click
        ' The last argument is script run on acceptance: it empties the hidden field
        ' INFO_BIFURCACION_ID plus the branch Id, then clicks the hidden button. Messages pass
        ' through CambiarCaracteresEspecialesHtmlAlert and Str2JavascriptParametro so they can sit
        ' inside the JavaScript string literals.
        BTCancelModalVisible.Attributes("onclick") = "ConfirmarCambiosAntesDeEjecutarXEval(" & Str2JavascriptParametro(MiPropio_Ref2HiddenControlTouch.ID) & "," & Str2JavascriptParametro(CambiarCaracteresEspecialesHtmlAlert(MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán"))) & ",null," & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar")) & "," & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar")) & ",null,'$(""#INFO_BIFURCACION_ID" & Bifurcacion.Id & """).val(""""); $(""#" & BTCancelModalHd.ID & """).click();');"
    End Sub

    Protected Overrides Sub _
          BTCancelModal_Click(sender As Object, _
                              e As System.EventArgs)
        Try
            MyBase.BTCancelModal_Click(sender, e)
            ' This runs after the base close, so Bifurcacion returns Nothing afterwards and the
            ' form no longer points at this branch.
            MiFormulario.FormularioAsociado_Bifurcacion = Nothing
        Catch ex As Exception
            ' Errors are logged and shown to the user as an alert; they are not rethrown.
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoConFormularioModal.BTCancelModal_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    Protected Overridable Sub pCrearPaneDeControlesForm_CrearBTGuardarYAvanzarDeFase(SoloLectura As Boolean, StrStyle As System.Text.StringBuilder)
        BTGuardarYSalirModalV = New HtmlControls.HtmlGenericControl("span")
        BTGuardarYSalirModalV.ID = "CAMPOFORM_BTGUARDARYAVANZARV" & NombreControlUnico
        BTGuardarYSalirModalV.Attributes("class") = " PWicono PWicono_app_toolbar "
        ' Inline display is set explicitly so the button shows even without prior styling.
        BTGuardarYSalirModalV.Style("display") = "inline" 'siempre visible

        StrStyle.Append("#" & BTGuardarYSalirModalV.ID & " { background:url('" & _Apunte.cAppIco.UrlIcoXNombre("form_apply.gif", MiCom) & "') no-repeat scroll center center; } ")
        StrStyle.Append("#" & BTGuardarYSalirModalV.ID & ":hover { background:url('" & _Apunte.cAppIco.UrlIcoXNombre("form_apply_hover.gif", MiCom) & "') no-repeat scroll center center; } ")

        '''''''''''''''''''''''''''''
        'Añadimos el texto del boton
        Dim Texto As String = Grupo_Icono_Idioma(MiCom, Bifurcacion.Texto)

        '''''''''''''''''''''''''''''''
        'Si hay tooltip lo ponemos como tooltip si no como tituilo
        Dim MsgAyuda As String = Texto
        ' Help text wins over the button text. For example, an empty MsjAyuda leaves the tooltip
        ' as the branch Texto.
        If IsNull(Bifurcacion.MsjAyuda) = False Then
            MsgAyuda = Bifurcacion.MsjAyuda
        End If
        cUtilMisc.faux_set_tooltip(pPag, BTGuardarYSalirModalV, MiCom.GetWord(MiCom.GetWord(MsgAyuda)), cUtilMisc.TooltipPosition.bottom, "")


        '''''''''''''''''''''''''''''''''''''''''''''''''''
        'Estas lineas fuerzan que este visible el boton
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        BTGuardarYSalirModalV.Attributes("onmouseover") = "this.focus();"

        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Si viene el texto de que lance un confirnarUsuario
        ' lo ponemos
        Dim LanzarPantallaEnEspera As String = " PantallaEnEspera(''); "
        Dim StrConfirmacion As String = String.Empty
        ' Confirmation applies only when ConfirmarAvanceFase is true. In that case an empty
        ' Msjconfirm falls back to the default "advance phase?" question.
        If Bifurcacion.ConfirmarAvanceFase = True Then
            LanzarPantallaEnEspera = String.Empty
            If IsNull(Bifurcacion.Msjconfirm) = True Then
                StrConfirmacion = MiCom.GetWord("¬Ha seleccionado avanzar fase ¿Quiere continuar?")
            Else
                StrConfirmacion = MiCom.GetWord(Bifurcacion.Msjconfirm)
            End If
        End If

        ' An empty StrConfirmacion means a direct click on the post element. Otherwise
        ' confirmAndGoXEval runs the same click only after the user accepts.
        If IsNull(StrConfirmacion) = True Then
            BTGuardarYSalirModalV.Attributes("onclick") = "$('#BTN_BIFURCACION_CAMBIARFORMULARIO_POST_" & Bifurcacion.Id & "').click()"
        Else
            BTGuardarYSalirModalV.Attributes("onclick") = "confirmAndGoXEval(" & Str2JavascriptParametro(CambiarCaracteresEspecialesHtmlAlert(StrConfirmacion)) & ",null," & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar")) & "," & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar")) & ",null ,""$('#BTN_BIFURCACION_CAMBIARFORMULARIO_POST_" & Bifurcacion.Id & "').click()"",null);"
        End If
      

    End Sub

    ''' <summary>
    ''' Guarda datos y una vez guardados los datos cierra el modal
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GuardarDatosYCerrarModal() As Boolean
        Try
            ' The modal closes only after a successful save. If GuardarDatos returns False, the
            ' modal stays open and False is returned so the caller can react.
            If GuardarDatos(True) = True Then
                BTCancelModal_Click(Nothing, Nothing)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' An exception is logged, shown as an alert and reported as False, exactly like a
            ' failed save.
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "GuardarDatosYCerrarModal[" & NombreControl & "]", pPag, "Mybody")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Cierra el modal
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CerrarModal()
        ' This closes without saving, running the same handler as the exit button, so the form's
        ' branch reference is also cleared.
        BTCancelModal_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' This is the same save-then-close sequence as GuardarDatosYCerrarModal, but it passes the
    ''' event's sender and args through and returns nothing.
    ''' </summary>
    Protected Sub BTGuardarYAvanzarDeFase_CLick(sender As Object, e As System.EventArgs)
        Try
            If GuardarDatos(True) = True Then
                BTCancelModal_Click(sender, e)
            End If
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "BTGuardarYAvanzarDeFase_CLick[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub


#End Region

End Class
