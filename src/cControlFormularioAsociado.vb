' Shows another catalog form embedded inside a field of the current form, in a div topped by a
' toolbar with save-and-exit, save, title and close controls. AddControls_Generico calls
' CreateControls, which calls CrearForm. CrearForm loads the embedded form's structure, obtains a
' form control for it, links the embedded record to its parent record and sizes it, then builds
' the toolbar through CrearPaneDeControlesForm. The save buttons go through GuardarDatos, and
' closing clears the div and drops the embedded form. The state these steps share lives in
' pFormularioContenido, pControlFormulario, DivForm and DynamicStyles.
Imports System.Web
Imports System.Web.UI
Imports _Apunte
Imports _Comunes

Public Class cControlFormularioAsociado
    Inherits cControlCampoConFormularioModal

#Region "Add Controls"
    ''' <summary>
    ''' Style element placed first in DivForm. CrearForm replaces it on every build, and
    ''' CrearPaneDeControlesForm fills it with the icon rules gathered from the button builders.
    ''' </summary>
    Protected DynamicStyles As New HtmlControls.HtmlGenericControl("style")
    ''' <summary>
    ''' The form passed here is the one shown inside the field. With Nothing, CreateControls leaves
    ''' the container empty and DimensionarYAniadirForm does nothing.
    ''' </summary>
    Public Sub New(ByRef P As UI.Page, ByVal aFormulario As cCatalogFormulario)
        MyBase.New(P)
        pFormularioContenido = aFormulario
    End Sub
    Protected pFormularioContenido As cCatalogFormulario = Nothing
    ''' <summary>
    ''' Taken from the embedded form rather than the host, so it returns Nothing once
    ''' BTCancelModal_Click has cleared pFormularioContenido.
    ''' </summary>
    Public Overrides ReadOnly Property MiCom As _Apunte.cComunArea
#Disable Warning BC42016 ' Conversión implícita de "cComunArea" a "_Apunte.cComunArea".
        Get
            Return pFormularioContenido?.MiCom
        End Get
#Enable Warning BC42016 ' Conversión implícita de "cComunArea" a "_Apunte.cComunArea".
    End Property
    ''' <summary>
    ''' CrearForm overwrites this reference with the control it creates, so a value set here lasts
    ''' only until the next build.
    ''' </summary>
    Public Sub SetMiControlFormularioModal(CF As cControlFormulario)
        pControlFormulario = CF
    End Sub
    Public Overrides Sub AddControls_ParaGrid(ByRef Ctrl As System.Web.UI.Control, ByVal SoloLectura As Boolean)
        MyBase.AddControls_ParaGrid(Ctrl, SoloLectura)
    End Sub
    ''' <summary>
    ''' Rebuilds the controls and then swaps them into Ctrl. Any earlier copy with the same
    ''' container ID is removed first, but only when it is a direct child of Ctrl, so repeated calls
    ''' leave exactly one copy. Exceptions recognised by p_Es_Excepcion_X_ViewState skip the extra
    ''' exception info.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        'crear los controles si han sido creados y buscar el control en el ctrl
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            'buscar nuestro principal por id... según los verdaderos Addcontol que añadimos
            Dim c As System.Web.UI.Control = Ctrl.FindControl(Contenedor.ID)
            If c IsNot Nothing Then
                If Ctrl.Controls.Contains(c) Then
                    Ctrl.Controls.Remove(c)
                End If
            End If
            'luego agregar el control del control:
            Ctrl.Controls.Add(Contenedor)

        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.AddControls[" & NombreControl & "]")
            End If
        End Try
    End Sub
#End Region
#Region "Create Controls"
    ''' <summary>
    ''' The container ID is derived from NombreControlUnico, and AddControls_Generico relies on that
    ''' same ID to find and replace an earlier copy.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            HdModo.ID = "CAMPOFORM_HIDDENMODO" & NombreControlUnico
            Contenedor.Controls.Add(HdModo)

            Contenedor.Controls.Clear()
            Contenedor.ID = "CONTROL_CAMPO_CON_FORMULARIO_MODAL" & NombreControlUnico

            ' Without an embedded form the container stays empty, and nothing below runs.
            If Not pFormularioContenido Is Nothing Then
                Contenedor.Controls.Add(CrearForm(SoloLectura))
            End If

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.CreateControls[" & NombreControl & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Builds DivForm as a style element plus a table. The table's first row holds the toolbar and
    ''' the second holds the embedded form control. Returns DivForm, or Nothing when an exception is
    ''' caught.
    ''' </summary>
    Protected Function CrearForm(ByVal SoloLectura As Boolean, Optional CrearSiempre As Boolean = False) As Control
        Try
            'OJO!!! Si no comprueban que esté tocado, se pisará el form
            'y por tanto si ya existe... NO hacerlo
            If DivForm Is Nothing Then DivForm = New HtmlControls.HtmlGenericControl("div")
            ' DivForm is reused between builds, for example when GuardarDatos rebuilds after a
            ' template change, so its children are cleared to avoid stacking a second form.
            DivForm.Controls.Clear()

            ' Y debería servir para crear el island. Debería ser el control que contenga el form
            DivForm.ID = "CAMPOFORM_DIVFORM" & NombreControlUnico
            ' A fresh style element is needed because the toolbar builders write all of their CSS
            ' into DynamicStyles after this point.
            DynamicStyles = New HtmlControls.HtmlGenericControl("style")
            DivForm.Controls.Add(DynamicStyles)

            'la barra de cabecera ocupará los dos
            Dim t As New HtmlControls.HtmlTable
            t.Style("width") = "100%"
            Dim trbarraCabecera As New HtmlControls.HtmlTableRow
            Dim tdbarraCabecera As New HtmlControls.HtmlTableCell

            trbarraCabecera.Attributes("class") = " PWcabecera_toolbar "
            trbarraCabecera.Cells.Add(tdbarraCabecera)

            t.Rows.Add(trbarraCabecera)

            'ahora creamos la celda que servirá para el formulario
            Dim tr As New HtmlControls.HtmlTableRow
            Dim ctd As New HtmlControls.HtmlTableCell
            tr.Cells.Add(ctd)
            t.Rows.Add(tr)
            'añadimos la tabla:
            DivForm.EnableViewState = True

            ' With no embedded form, an empty DivForm is returned without toolbar or table.
            If pFormularioContenido Is Nothing Then
                'poco que hacer, ahora creará un solo supercontenedor sin lo más mínimo.
                Return DivForm
            Else

                pFormularioContenido.CargarEstructuraFormulario(False, Nothing)
                ' Ref2HiddenControlTouch is read from the previous pControlFormulario here, so on
                ' the first build it is Nothing.
                pControlFormulario = cControlFormulario.GetApropiateControlFormulario(pPag, pFormularioContenido, Ref2HiddenControlTouch)
                pControlFormulario.IncluirControlDeCambiosPropioAlCrearElFormulario = True

                ' If the host has no FormularioAsociadoIdPadre, the embedded record's parent is
                ' the host's own record ID. For example, host record 15 with an empty
                ' FormularioAsociadoIdPadre gives parent 15, while FormularioAsociadoIdPadre "7"
                ' gives parent 7.
                If cUtilCadena.IsNull(MiFormulario.FormularioAsociadoIdPadre) Then
                    pFormularioContenido.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos
                Else
                    pFormularioContenido.IdRegistroDatosPadre = MiFormulario.FormularioAsociadoIdPadre 'corresponde a ListadoFuente.get_PrimerFiltroFijoAPasar
                End If
                'en este caso no dibujará los padres
                pControlFormulario.CampoContenedor = Me
                pControlFormulario.ConstruirControl(SoloLectura, 40, 0, False, False) 'SIN MARGENES. YA SE LO GESTIONA DIVFORM
                '***************************
                ctd.Controls.Add(pControlFormulario)  'cuidado al hacer debug directo. provoca errores por punteros nulos
                '***************************

                'ahora dimensionamos según el alto físico de la propia pantalla (salvo al que sea muy bajo)
                DimensionarYAniadirForm(t)
                'ahora cogemos el alto y el ancho y lo devolvemos en la ventana modal
                Altoform = pControlFormulario.Altoform_
                Anchoform = pControlFormulario.Anchoform

                'añadimos los botones
                tdbarraCabecera.Controls.Add(CrearPaneDeControlesForm(SoloLectura))

                ExpandirModoModal(DivForm, False, pFormularioContenido.PA_Responsive)
                Return DivForm
            End If
        Catch ex As Exception
            'excepción general del control:
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.CrearForm[" & NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lays out the toolbar row as save-and-exit, save, the title text and the close controls. The
    ''' CSS rules appended by each button builder are collected in strStyle and written into
    ''' DynamicStyles at the end. Returns Nothing when an exception is caught.
    ''' </summary>
    Public Overridable Function CrearPaneDeControlesForm(ByVal SoloLectura As Boolean) As Control
        Try
            Dim strStyle As New Text.StringBuilder
            Dim strTitulo As String = "CAMPOFORM_TABLACONTROLESFORM" & NombreControlUnico

            Dim TablaIsland As New WebControls.Table
            TablaIsland.Style("width") = "100%"
            TablaIsland.ID = strTitulo
            TablaIsland.CssClass = " PWcabecera_toolbar "
            Dim tr As New WebControls.TableRow

            Dim td As WebControls.TableCell = Nothing
            ' The save buttons are skipped when the field is read-only or the host form hides the
            ' save button. For example, SoloLectura False with
            ' FormularioAsociadoMostrarBotonDeGrabar False still gives True, so only the title and
            ' close controls appear.
            Dim SoloLecturaAux As Boolean = (SoloLectura Or (Not MiFormulario.FormularioAsociadoMostrarBotonDeGrabar))

            If Not SoloLecturaAux Then

                pCrearPaneDeControlesForm_CrearBTGuardarYSalir(SoloLectura, strStyle)
                td = New WebControls.TableCell
                td.Style("width") = "20px"
                td.Controls.Add(BTGuardarYSalirModal)
                tr.Cells.Add(td)
                TablaIsland.Rows.Add(tr)

                pCrearPaneDeControlesForm_CrearBTGuardarModal(SoloLectura, strStyle)
                td = New WebControls.TableCell
                td.Style("width") = "20px"
                td.Controls.Add(BTGuardarModal)
                tr.Cells.Add(td)
                TablaIsland.Rows.Add(tr)

            End If

            td = New WebControls.TableCell
            td.Style("text-align") = "center"
            Dim strIcon As String = String.Empty
            Dim strRol As String = String.Empty

            ' strIcon and strRol are filled by the call, and only strRol is shown as the title
            ' text.
            _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, pFormularioContenido.Titulo, strIcon, strRol)
            td.Text = strRol
            tr.Cells.Add(td)

            pCrearPaneDeControlesForm_CrearBTCancel(strStyle)
            td = New WebControls.TableCell
            td.Style("width") = "20px"
            td.Controls.Add(BTCancelModalVisible)
            td.Controls.Add(BTCancelModalHd)
            tr.Cells.Add(td)
            TablaIsland.Rows.Add(tr)

            ' Writing the style only here means every button builder must have appended its rules
            ' before this line.
            DynamicStyles.InnerHtml = strStyle.ToString
            Return TablaIsland
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.CrearPaneDeControlesForm[" & NombreControl & "]")
            Return Nothing
        End Try
    End Function
    Protected BTCancelModalHd As WebControls.Button
    Protected BTGuardarModal As WebControls.ImageButton
    Protected BTGuardarYSalirModal As WebControls.ImageButton


    ''' <summary>
    ''' The button shows a placeholder image, and the real icon is a CSS background keyed by the
    ''' button's ID, with a second rule for hover. The client click shows the wait screen before the
    ''' postback reaches BTGuardarYSalirModal_CLick.
    ''' </summary>
    Protected Overridable Sub pCrearPaneDeControlesForm_CrearBTGuardarYSalir(ByVal SoloLectura As Boolean, ByVal StrStyle As Text.StringBuilder)


        BTGuardarYSalirModal = New WebControls.ImageButton
        BTGuardarYSalirModal.ID = "CAMPOFORM_BTGUARDARYSALIR" & NombreControlUnico
        BTGuardarYSalirModal.CssClass = " PWicono PWicono_app_toolbar "
        BTGuardarYSalirModal.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", MiCom)
        StrStyle.Append("#" & BTGuardarYSalirModal.ID & " { background:url('" & cAppIco.UrlIcoXNombre("form_apply.gif", MiCom) & "') no-repeat scroll center center; } ")
        StrStyle.Append("#" & BTGuardarYSalirModal.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("form_apply_hover.gif", MiCom) & "') no-repeat scroll center center; } ")
        cUtilMisc.faux_set_tooltip(pPag, BTGuardarYSalirModal, MiCom.GetWord("¬Guardar y salir", Nothing), cUtilMisc.TooltipPosition.bottom, "")
        BTGuardarYSalirModal.Attributes("onmouseover") = "this.focus();"
        BTGuardarYSalirModal.OnClientClick = "javascript:PantallaEnEspera('');"
        AddHandler BTGuardarYSalirModal.Click, AddressOf BTGuardarYSalirModal_CLick
        BTGuardarYSalirModal.Style("display") = IIf(SoloLectura, "none", "inline")

    End Sub
    ''' <summary>
    ''' Built the same way as the save-and-exit button, but its postback goes to
    ''' BTguardarModal_Click, which saves without closing.
    ''' </summary>
    Protected Overridable Sub pCrearPaneDeControlesForm_CrearBTGuardarModal(ByVal SoloLectura As Boolean, ByVal StrStyle As Text.StringBuilder)


        BTGuardarModal = New WebControls.ImageButton
        BTGuardarModal.ID = "CAMPOFORM_BTGUARDAR" & NombreControlUnico
        BTGuardarModal.CssClass = " PWicono PWicono_app_toolbar "
        BTGuardarModal.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", MiCom)
        StrStyle.Append("#" & BTGuardarModal.ID & " { background:url('" & cAppIco.UrlIcoXNombre("form_save.gif", MiCom) & "') no-repeat scroll center center; } ")
        StrStyle.Append("#" & BTGuardarModal.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("form_save_hover.gif", MiCom) & "') no-repeat scroll center center; } ")
        cUtilMisc.faux_set_tooltip(pPag, BTGuardarModal, MiCom.GetWord("¬Guardar", Nothing), cUtilMisc.TooltipPosition.bottom, "")
        BTGuardarModal.Attributes("onmouseover") = "this.focus();"
        BTGuardarModal.OnClientClick = "javascript:PantallaEnEspera('');"
        AddHandler BTGuardarModal.Click, AddressOf BTguardarModal_Click
        BTGuardarModal.Style("display") = IIf(SoloLectura, "none", "inline")


    End Sub
    ''' <summary>
    ''' The visible span raises no server event. The close runs through BTCancelModalHd, which stays
    ''' hidden and whose ID is the last argument of the confirmation script, or through
    ''' DelegadoParaCerrarVentana on the embedded form control. The script also receives the touch
    ''' field's ID and the localized warning and button texts.
    ''' </summary>
    Protected Overridable Sub pCrearPaneDeControlesForm_CrearBTCancel(ByVal StrStyle As Text.StringBuilder)
        BTCancelModalVisible = New HtmlControls.HtmlGenericControl("span")
        BTCancelModalVisible.ID = "CAMPOFORM_BTCANCELV" & NombreControlUnico
        BTCancelModalVisible.Attributes("class") = " PWicono PWicono_app_toolbar "
        StrStyle.Append("#" & BTCancelModalVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("form_salir.gif", MiCom) & "') no-repeat scroll center center; } ")
        StrStyle.Append("#" & BTCancelModalVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("form_salir_hover.gif", MiCom) & "') no-repeat scroll center center; } ")
        cUtilMisc.faux_set_tooltip(pPag, BTCancelModalVisible, MiCom.GetWord("¬Salir", Nothing), cUtilMisc.TooltipPosition.bottom, "")

        BTCancelModalHd = New WebControls.Button
        BTCancelModalHd.ID = "CAMPOFORM_BTCANCEL" & NombreControlUnico
        BTCancelModalHd.Style("display") = "none"
        pControlFormulario.DelegadoParaCerrarVentana = AddressOf BTCancelModal_Click
        AddHandler BTCancelModalHd.Click, AddressOf BTCancelModal_Click
        BTCancelModalVisible.Attributes("onclick") = "ConfirmarCambiosAntesDeEjecutarXId(" & cUtilCadena.Str2JavascriptParametro(MiPropio_Ref2HiddenControlTouch.ID, "'") & "," & cUtilCadena.Str2JavascriptParametro(cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing)), "'") & ",null," & cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar", Nothing), "'") & "," & cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar", Nothing), "'") & ",null,'" & BTCancelModalHd.ID & "');"


    End Sub

    ''' <summary>
    ''' Responsive forms are sized from their column count, and all others use absolute proportions.
    ''' With no embedded form nothing is sized.
    ''' </summary>
    Public Overrides Sub DimensionarYAniadirForm(ByVal ControlFormularioYBarra As System.Web.UI.HtmlControls.HtmlControl)
        If pFormularioContenido Is Nothing Then
            Exit Sub
        End If

        If pFormularioContenido.PA_Responsive Then
            Dim NCol As Integer = pFormularioContenido.ncol
            DimensionarYAniadirForm_Responsive(ControlFormularioYBarra, NCol)
        Else
            DimensionarYAniadirForm_ProporcionesAbsolutas(ControlFormularioYBarra)
        End If


    End Sub

#End Region

    Protected BTCancelModalVisible As HtmlControls.HtmlGenericControl

#Region "Methods"
    ''' <summary>
    ''' Clearing pFormularioContenido first means that afterwards GuardarDatos returns False and
    ''' MiCom returns Nothing. The div is then emptied and hidden, and the modal mode is collapsed.
    ''' </summary>
    Protected Overridable Sub BTCancelModal_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            'Sobre-ponemos los infopopuos y el watermark y cerramos
            'tengo que destruir el formulario
            pFormularioContenido = Nothing
            'pide destruir el formulario y sino un new normal
            MiControlFormularioContenedor.DestruirFormularioModal()
            DivForm.Controls.Clear()
            DivForm.Style("display") = "none"

            ContraerModoModal()

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, DatoProceso.MiCom, "cControlCampoConFormularioModal.BTCancelModal_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub
    ''' <summary>
    ''' Closes only when the save succeeded. On failure the form stays open with the alert raised
    ''' inside GuardarDatos.
    ''' </summary>
    Protected Sub BTGuardarYSalirModal_CLick(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try

            If GuardarDatos(True) Then
                BTCancelModal_Click(sender, e)
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, DatoProceso.MiCom, "cControlCampoConFormularioModal.BTGuardarYSalirModal_CLick[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub
    Protected Sub BTguardarModal_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            If GuardarDatos(True) Then
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, DatoProceso.MiCom, "cControlCampoConFormularioModal.BTguardarModal_Click[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub
    ''' <summary>
    ''' Needs both the form control and the embedded form, and returns False as soon as Web2Form
    ''' fails. An incomplete form raises an alert listing errx and returns False. Otherwise the
    ''' record is saved and reloaded, and the view is rebuilt when the displayed template name
    ''' changed. Touch state is reset, and True is returned only after every step succeeds.
    ''' </summary>
    Protected Function GuardarDatos(ComprobarSiFormulariocompleto As Boolean) As Boolean
        Try
            Dim errx As String = String.Empty
            'Guardamos el formulario...
            If pControlFormulario Is Nothing Then Return False
            If pFormularioContenido Is Nothing Then Return False
            If Not pControlFormulario.Web2Form Then Return False
            If Not pControlFormulario.ComprobarSiFormularioEstaCompleto(errx) Then
                MiAlert("Error:" & vbCrLf & errx, cApunteGen.eTiposDeAlert.Errores)
                Return False
            End If
            'posiblemente cambie la plantilla del formulario que me van a devolver, por tanto, salvamos el form AHORA

            Dim SEliminoNombreComun As String = ""
            Dim NombreComunModificado As String = ""
            Dim AContestadoSi As Boolean
            If Not pFormularioContenido Is Nothing Then
                ' The displayed template name is captured before saving so it can be compared
                ' after the reload.
                SEliminoNombreComun = pFormularioContenido.FormularioMostrado_Nombre
            End If
            'vemos si solo ha tocado los childs  
            AContestadoSi = (pFormularioContenido.check_HaCambiado Or pControlFormulario.Tocado)

            ' The argument built with IsNull is True when the embedded record has no ID yet. When
            ' the save fails, errx is shown when present, otherwise a generic localized message.
            If Not pControlFormulario.SaveForm_(pFormularioContenido.IdRegistroDatos, errx, True, False, False, cUtilCadena.IsNull(pFormularioContenido.IdRegistroDatos), False) Then
                MiAlert(IIf(cUtilCadena.IsNull(errx), MiCom.GetWord("¬Se ha producido un error al guardar los datos", Nothing), MiCom.GetWord(errx, Nothing)), cApunteGen.eTiposDeAlert.Errores)
                Return False
            End If

            'si se hubiese modificado la plantilla del formulario... habría que recargarla:
            pFormularioContenido.CargarDatosDelformularioXId(pFormularioContenido.IdRegistroDatos, False, False, False)


            If Not pFormularioContenido Is Nothing Then
                NombreComunModificado = pFormularioContenido.FormularioMostrado_Nombre
            End If
            ' For example, a name of "A" before the save and "B" after it rebuilds the form
            ' through CrearForm, while equal names keep the current controls.
            If NombreComunModificado <> SEliminoNombreComun Then
                'volveremos a construir el formulario
                'habrá cambiado de plantilla --> renombramos el formulario
                'de nuevo pongo a cargar el estado de this pagina
                CrearForm(pSoloLectura, True)
            End If

            'modificamos el estado de touch
            NoTocado()

            Return True

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.GuardarDatos[" & NombreControl & "]")
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Produces "_CONTAINS_" followed by the embedded form's name with dots turned into
    ''' underscores, so "Pedidos.Linea" gives "_CONTAINS_Pedidos_Linea". The result is empty when
    ''' there is no embedded form.
    ''' </summary>
    Public ReadOnly Property NombreControlFModal As String
        Get
            'metemos este nombre para poder hacer referencias al campo que le ha disparado:
            Dim sRet As String = String.Empty
            If Not pFormularioContenido Is Nothing Then
                sRet = "_CONTAINS_" & pFormularioContenido.Nombre.Replace(".", "_")
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' The touch field belongs to the embedded form control, so this is Nothing until CrearForm has
    ''' created pControlFormulario.
    ''' </summary>
    Public Overrides ReadOnly Property Ref2HiddenControlTouch As WebControls.HiddenField
        Get
            If Not pControlFormulario Is Nothing Then
                Return pControlFormulario.Ref2HiddenControlTouch
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
