' Renders a form field whose value is a separate record, edited through an embedded form. The
' field switches between a compact summary and that full form inside one MultiView. CreateControls
' fills a container with two hidden fields and the MultiView: view 0, from CrearCAvanzado, holds
' the read-only summary textbox with open and delete buttons, and view 1, from CrearForm, hosts a
' nested cControlFormulario under a save, save-and-exit, clear and cancel toolbar. The hidden
' HdModo value carries the mode across postbacks, and visibilidadcontrol reads it to pick the
' view, show or hide buttons and expand or collapse the modal. Each click handler loads, saves,
' clears or discards the nested record through DatoCAvanzado, then sets HdModo before calling
' visibilidadcontrol.
#Region "Imports"
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing

Imports _PWResources
Imports _UtilLDAP
Imports _Apunte
Imports _Comunes

Imports ControlesBD

#End Region 'Imports

Public Class cControlCampoAvanzado : Inherits cControlCampoConFormularioModal
#Region "CD"
#Region "ControlFormulario"
    Protected ControlCampos As New Collection
#End Region 'ControlFormulario
#End Region 'CD

#Region "DatoCampo"

    ''' <summary>
    ''' Mode value for the summary view; BTeliminar_Click writes a literal empty string into HdModo,
    ''' which matches this case in visibilidadcontrol.
    ''' </summary>
    Protected Const ESTADO_RESULTADO As String = ""       '(vacio)
    ''' <summary>
    ''' Mode value meaning the embedded form is open; visibilidadcontrol switches to view index 1
    ''' when HdModo holds it.
    ''' </summary>
    Protected Const ESTADO_EDITANDOCONTENIDO As String = "1"

    ''' <summary>
    ''' Views are added in a fixed order, summary at index 0 and form at index 1, and
    ''' visibilidadcontrol relies on those indexes.
    ''' </summary>
    Protected MultiViewTabOForm As MultiView

#Region "Vista del campo avanzado"
    Protected VistaCAvanzado As View
#End Region

#Region "Vista del Form"
    Protected VistaForm As View

    Protected BTCancelDesdeFormHd As Button
    ''' <summary>
    ''' Visible cancel icon is a plain span that cannot post back itself; its onclick script
    ''' receives the ID of the hidden BTCancelDesdeFormHd so the server Click can be raised.
    ''' </summary>
    Protected BTCancelDesdeFormVisible As HtmlControls.HtmlGenericControl

    Protected BTGuardarDesdeForm As ImageButton
    Protected BTGuardarYSalirDesdeForm As ImageButton
    Protected BTEraseDesdeForm As ImageButton
    ''' <summary>
    ''' Style element that collects per-button CSS rules keyed by element ID (background icon plus
    ''' hover icon); CrearForm replaces it on each build, so rules do not pile up across rebuilds.
    ''' </summary>
    Protected pDynamicStylesform As New HtmlControls.HtmlGenericControl("style")
#End Region

    Protected BTEditarDesdeCAVanz As ImageButton
    ''' <summary>
    ''' Created only when the field is Editable, which is why every other use checks it for Nothing.
    ''' </summary>
    Protected BtEliminarDesdeCAVanz As ImageButton
    ''' <summary>
    ''' Read-only textbox showing DatoCAvanzado.ToString; RefrescarCAvanzado rewrites it after a
    ''' save and BTeliminar_Click empties it.
    ''' </summary>
    Protected TxtResultado As TextBox

    Protected pDatoResultado As cDatoProceso = Nothing

    Public ReadOnly Property DatoCAvanzado() As cDatoProcesoCampoAvanzado
        Get
            ' With only Option Explicit set, the base DatoProceso is narrowed to
            ' cDatoProcesoCampoAvanzado at run time, and a different runtime type raises
            ' InvalidCastException here.
            Return DatoProceso
        End Get
    End Property

    Public ReadOnly Property CampoCAvanzado() As cCatalogProcesoCampo_Avanzado
        Get
            ' Same run-time narrowing as DatoCAvanzado, applied to the base CampoFormulario.
            Return CampoFormulario
        End Get
    End Property

#End Region 'DatoCampo

#Region "Ini"
    Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

#End Region 'Ini

#Region "OverRides"

    ''' <summary>
    ''' Returns an empty string, not the summary text; the summary comes from DatoCAvanzado.ToString
    ''' instead.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Builds the control, optionally puts a label before the container, and appends the container
    ''' to Ctrl. Exceptions recognised as ViewState-related are swallowed without annotation; all
    ''' others are passed to AddInfo2Exception.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            ' Must run before Contenedor is added, because CreateControls clears and refills the
            ' container's children.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Contenedor)

            ' A line break is added only for flowing layout; neither absolute positioning nor
            ' table rendering gets it.
            If (Not Posicionar) And (Me.ModoRenderizacion <> _Apunte.cCatalogFormulario.eModoRenderizacion.ComoTabla) Then
                fAux_SaltoLinea(Ctrl)
            End If

        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.AddControls[" & Me.NombreControl & "]")
            End If
        End Try
    End Sub

#End Region 'OverRides

#Region "CrearControles"
    ''' <summary>
    ''' Rebuilds the container from scratch: hidden mode fields, summary view, form view, then size,
    ''' position and visibility. It starts on the summary view and leaves mode-based switching to
    ''' visibilidadcontrol.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try


            ' Stores the options so later rebuilds (BTCancel_Click, CambiarModoSoloLectura,
            ' CambiarModoObligatorio) can pass pSoloLectura, pPosicionar, pIncluirLabel, pTopBase
            ' and pLeftBase back in.
            Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' Clearing first keeps repeated calls from duplicating the hidden fields and the
            ' MultiView.
            Contenedor.Controls.Clear()

            ' Every ID gets the NombreControlUnico suffix so several instances on one page post
            ' back distinct fields and buttons.
            Me.Contenedor.ID = "CAMPOAVANZ_CONTAINER" & NombreControlUnico
            Contenedor.Style("vertical-align") = "top"
            Contenedor.Style("white-space") = "nowrap"

            'Contenido del container sera un Multiview el cual contendrá 2 pestañas( VistaCAvanzado y VistaForm )
            MultiViewTabOForm = New MultiView

            ' Hidden fields that carry the mode and visible tab between postbacks; they sit in the
            ' container beside the MultiView, so they survive whichever view is active.
            Me.HdModo.ID = "CAMPOAVANZ_HIDDENMODO" & Me.NombreControlUnico
            Me.HdTabVisible.ID = "CAMPOAVANZ_HIDDENTABVISIBLE" & Me.NombreControlUnico

            Contenedor.Controls.Add(Me.HdModo)
            Contenedor.Controls.Add(Me.HdTabVisible)

            VistaCAvanzado = New View
            VistaCAvanzado.ID = "CAMPOAVANZ_VISTACAVANZ" & Me.NombreControlUnico
            ' Both views are built from pSoloLectura, not from the SoloLectura argument of this
            ' call.
            VistaCAvanzado.Controls.Add(CrearCAvanzado(pSoloLectura))
            MultiViewTabOForm.Views.Add(VistaCAvanzado)

            VistaForm = New View
            VistaForm.ID = "CAMPOAVANZ_VISTAFORM" & Me.NombreControlUnico
            ' Called with CrearSiempre False, so unless the form is in the modal list only an
            ' empty header shell is built; BTEditar_Click rebuilds it with True when the user
            ' opens the record.
            VistaForm.Controls.Add(CrearForm(pSoloLectura, False))
            MultiViewTabOForm.Views.Add(VistaForm)

            ' Always starts on the summary; visibilidadcontrol moves to index 1 when HdModo says
            ' the form is open.
            MultiViewTabOForm.ActiveViewIndex = 0

            ' Pixel size comes from the field's own dimensions; when positioned, the offsets add
            ' the bases, e.g. ControlLeft 100 with LeftBase 20 gives left 120px.
            Contenedor.Style("width") = ControlWidth & "px"
            Contenedor.Style("height") = ControlHeight & "px"
            If Posicionar Then
                Contenedor.Style("position") = "absolute"
                Contenedor.Style("overflow") = "visible"
                Contenedor.Style("left") = (ControlLeft + LeftBase) & "px"
                Contenedor.Style("top") = (ControlTop + TopBase) & "px"
            End If
            Contenedor.Controls.Add(MultiViewTabOForm)

            ' Applies visibility to the container too, through the override of CambiarModoVisible.
            Me.CambiarModoVisible(EsVisible)

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.CreateControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the summary view: a div holding the read-only result textbox and the span of
    ''' open/delete buttons, sized so the two fit inside ControlWidth. Returns Nothing if anything
    ''' throws.
    ''' </summary>
    Protected Function CrearCAvanzado(ByVal SoloLectura As Boolean) As Control
        Try

            Dim out As New HtmlControls.HtmlGenericControl("div")
            out.Attributes("class") = Me.CampoFormulario.cssClass_Modif
            TxtResultado = New TextBox
            TxtResultado.ReadOnly = True

            TxtResultado.CssClass = " PWControlSelector_Text " & PWResources.cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, SoloLectura, False)

            ' Reserves room for one button, or two when Editable, plus 2px. With ControlWidth 300
            ' and Ancho_Boton 20, editable gives 300-40-2 = 258px for the text and 42px for
            ' buttons; not editable gives 278 and 22.
            Dim w_input As Integer = CInt(Me.ControlWidth - (IIf(Me.Editable, 2, 1) * Ancho_Boton) - 2)
            Dim w_Btns As Integer = Me.ControlWidth - w_input

            TxtResultado.Style("width") = w_input.ToString & "px"
            out.Style("width") = Me.ControlWidth & "px"

            TxtResultado.TextMode = TextBoxMode.SingleLine
            ' Only text-type fields taller than 30px become multiline at full height; 31px
            ' switches, 30px stays single-line.
            If (Me.pCampoFormulario.Tipo(False).TipoCampo = _Apunte.eTipoCampoformulario.Texto) And (Me.ControlHeight > 30) Then
                TxtResultado.TextMode = TextBoxMode.MultiLine
                TxtResultado.Style("height") = Me.ControlHeight.ToString & "px"
            End If

            TxtResultado.Text = Me.DatoCAvanzado.ToString


            out.Controls.Add(TxtResultado)

            ' If the pane builder returned Nothing, the Attributes access below throws, and the
            ' catch makes this method return Nothing too.
            Dim BtsPane = CType(Me.CrearPaneDeControlesCAvanzado(SoloLectura), HtmlControls.HtmlGenericControl)


            BtsPane.Attributes("class") = " input-group-addon  PWControlSelector_Btns "
            BtsPane.Style("min-width") = w_Btns.ToString & "px"
            out.Controls.Add(BtsPane)

            AddPlaceHolder(TxtResultado)
            Return out
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.CrearCAvanzado[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds or rebuilds the form view inside DivForm: a header table whose first row receives the
    ''' toolbar, then the nested cControlFormulario sized from the catalog. CrearSiempre False
    ''' returns only the header shell unless the form is already in the modal list.
    ''' </summary>
    Protected Function CrearForm(ByVal SoloLectura As Boolean, Optional ByVal CrearSiempre As Boolean = False) As Control
        Try
            ' DivForm is reused across calls, so the same div keeps its place inside VistaForm
            ' when the form is rebuilt.
            If DivForm Is Nothing Then
                DivForm = New HtmlControls.HtmlGenericControl("div")
            End If

            ' Removes the previous nested form so each rebuild from BTEditar_Click, GuardarDatos
            ' or BTEraseDesdeForm_Click replaces it instead of stacking a second one.
            DivForm.Controls.Clear()

            DivForm.ID = "CAMPOFORM_DIVFORM" & Me.NombreControlUnico
            ' A fresh style element is created before the toolbar is built, because
            ' CrearPaneDeControlesForm appends its button rules to pDynamicStylesform.
            pDynamicStylesform = New HtmlControls.HtmlGenericControl("style")
            DivForm.Controls.Add(pDynamicStylesform)

            ' Two-row header: the toolbar row is filled at the end of this method. The second cell
            ' stays empty, and the nested form is added to DivForm after the table.
            Dim TblEncab As New Table
            TblEncab.Style("width") = "100%"

            Dim FrTlbr As New TableRow
            Dim CeTlbr As New TableCell
            FrTlbr.CssClass = " PWcabecera_toolbar "
            FrTlbr.Cells.Add(CeTlbr)
            TblEncab.Rows.Add(FrTlbr)

            Dim FrForm As New TableRow
            Dim CeForm As New TableCell
            FrForm.Cells.Add(CeForm)
            TblEncab.Rows.Add(FrForm)


            DivForm.Controls.Add(TblEncab)

            ' Shell-only path, with view state off, when neither forced nor in the modal list. The
            ' toolbar is not built on this path, so the button fields can be Nothing, which
            ' visibilidadcontrol checks for.
            If (Not CrearSiempre) And (Not Me.EstaElFormularioEnLaListaDeformulariosEnModoModal) Then
                DivForm.EnableViewState = False
                Return DivForm
            Else
                DivForm.EnableViewState = True
            End If


            Dim w_ImgBtnGAV As Integer

            Dim nodo3 As System.Xml.XmlNode = Nothing
            ' The form structure must be loaded before Tabs is read on the next line.
            Me.DatoCAvanzado.DatoFormulario.CargarEstructuraFormulario(False, nodo3)

            ' Adds 50px of height when the form has more than one tab, otherwise 1px;
            ' AltoFormulario 400 with 3 tabs gives Altoform_ 450, and with one tab 401.
            w_ImgBtnGAV = IIf(Me.DatoCAvanzado.DatoFormulario.Tabs.Count > 1, 50, 1)

            ' A new nested form control is created on every full build, tied to the same hidden
            ' touch field used for change tracking.
            Me.pControlFormulario = cControlFormulario.GetApropiateControlFormulario(Me.pPag, Me.DatoCAvanzado.DatoFormulario, Ref2HiddenControlTouch)
            pControlFormulario.IncluirControlDeCambiosPropioAlCrearElFormulario = True

            'Si cambiamos el tamaño del formulario, añadimos 50 px para los botones
            pControlFormulario.Altoform_ = AltoFormulario + w_ImgBtnGAV

            pControlFormulario.Anchoform = Me.AnchoFormulario

            ' Gives the nested record this field's title and links it to the enclosing form's
            ' record through IdRegistroDatosPadre.
            Me.DatoCAvanzado.DatoFormulario.Titulo = Me.pCampoFormulario.Titulo
            Me.DatoCAvanzado.DatoFormulario.IdRegistroDatosPadre = MiFormulario.IdRegistroDatos

            ' Lets the nested form reach back to this field before it is constructed.
            pControlFormulario.CampoContenedor = Me
            pControlFormulario.ConstruirControl(SoloLectura, 0, 0, False, False)

            DivForm.Controls.Add(pControlFormulario)

            DivForm.Style("overflow") = "auto"
            ' The scrolling div is 50px larger than the form in each direction; Altoform_ 450
            ' gives a 500px div.
            DivForm.Style("height") = "" & (pControlFormulario.Altoform_ + 50) & "px"
            DivForm.Style("width") = "" & (pControlFormulario.Anchoform + 50) & "px"

            ' Copies the final sizes back to this control's Altoform and Anchoform.
            Altoform = pControlFormulario.Altoform_
            Anchoform = pControlFormulario.Anchoform

            ' Built last because CrearPaneDeControlesForm assigns
            ' pControlFormulario.DelegadoParaCerrarVentana, which needs the nested form created
            ' above.
            CeTlbr.Controls.Add(CrearPaneDeControlesForm(SoloLectura))
            Return DivForm

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.CrearForm[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the form toolbar as a single-row table. Cells in order: save-and-exit, save, clear,
    ''' title, cancel, spacer. Save and clear buttons are hidden in read-only mode; each button
    ''' draws its icon from CSS rules keyed by its ID.
    ''' </summary>
    Public Function CrearPaneDeControlesForm(ByVal SoloLectura As Boolean) As Control
        Try
            Dim ttpipl As String
            Dim titpli As String
            Dim idtabla_padre As String = "CAMPOFORM_TABLACONTROLESFORM" & Me.NombreControlUnico
            '-----crear tabla que contendra la toolbar
            Dim Tbl As New Table
            Tbl.Style("width") = "100%"
            Tbl.ID = idtabla_padre
            Tbl.CssClass = " PWcabecera_toolbar "

            Dim Fr = New TableRow
            Dim Ce As TableCell = Nothing

            '--------------------------------------------
            '--------------------------------------------guardar yasalir
            '--------------------------------------------
            BTGuardarYSalirDesdeForm = New ImageButton
            BTGuardarYSalirDesdeForm.ID = "CAMPOFORM_BTGUARDARYSALIR" & Me.NombreControlUnico
            BTGuardarYSalirDesdeForm.CssClass = " PWicono PWicono_app_toolbar "
            ' The image is a blank placeholder; the visible icon and its hover variant come from
            ' the two background rules appended to pDynamicStylesform.
            BTGuardarYSalirDesdeForm.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
            pDynamicStylesform.InnerHtml &= " #" & BTGuardarYSalirDesdeForm.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            pDynamicStylesform.InnerHtml &= " #" & BTGuardarYSalirDesdeForm.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardarysalir_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "

            BTGuardarYSalirDesdeForm.ToolTip = Me.MiCom.GetWord("¬Guardar y salir", Nothing)

            cUtilMisc.faux_Format_tooltip(Me.pPag, BTGuardarYSalirDesdeForm, cUtilMisc.TooltipPosition.top, "")


            BTGuardarYSalirDesdeForm.Attributes("onmouseover") = "this.focus(); "
            ' Shows the waiting screen on the client, then lets the postback reach
            ' BTGuardarYSalirDesdeForm_CLick.
            BTGuardarYSalirDesdeForm.OnClientClick = "javascript:PantallaEnEspera('');"

            AddHandler BTGuardarYSalirDesdeForm.Click, AddressOf BTGuardarYSalirDesdeForm_CLick
            ' In read-only mode the button is still created and wired but hidden with display
            ' none.
            BTGuardarYSalirDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")


            Ce = New TableCell
            Ce.Style("width") = "20px"
            Ce.Controls.Add(BTGuardarYSalirDesdeForm)
            Fr.Cells.Add(Ce)

            Tbl.Rows.Add(Fr)

            '--------------------------------------------
            '--------------------------------------------guardar
            '--------------------------------------------
            BTGuardarDesdeForm = New ImageButton
            BTGuardarDesdeForm.ID = "CAMPOFORM_BTGUARDAR" & Me.NombreControlUnico
            BTGuardarDesdeForm.CssClass = " PWicono PWicono_app_toolbar "
            BTGuardarDesdeForm.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
            pDynamicStylesform.InnerHtml &= " #" & BTGuardarDesdeForm.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardar_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            pDynamicStylesform.InnerHtml &= " #" & BTGuardarDesdeForm.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_guardar_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            BTGuardarDesdeForm.ToolTip = Me.MiCom.GetWord("¬Guardar", Nothing)
            cUtilMisc.faux_Format_tooltip(Me.pPag, BTGuardarDesdeForm, cUtilMisc.TooltipPosition.top, "")

            BTGuardarDesdeForm.Attributes("onmouseover") = "this.focus();"
            BTGuardarDesdeForm.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler BTGuardarDesdeForm.Click, AddressOf BTguardar_Click
            BTGuardarDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")


            Ce = New TableCell
            Ce.Style("width") = "20px"
            Ce.Controls.Add(BTGuardarDesdeForm)
            Fr.Cells.Add(Ce)

            Tbl.Rows.Add(Fr)
            '--------------------------------------------
            '--------------------------------------------LImpiar
            '--------------------------------------------
            BTEraseDesdeForm = New ImageButton
            BTEraseDesdeForm.ID = "CAMPOFORM_BTLIMPIAR" & Me.NombreControlUnico
            BTEraseDesdeForm.CssClass = " PWicono PWicono_app_toolbar "
            BTEraseDesdeForm.ImageUrl = cAppIco.UrlIcoXNombre("Vacio.gif", Me.MiCom)
            pDynamicStylesform.InnerHtml &= " #" & BTEraseDesdeForm.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_limpiar_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            pDynamicStylesform.InnerHtml &= " #" & BTEraseDesdeForm.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_limpiar_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            BTEraseDesdeForm.ToolTip = Me.MiCom.GetWord("¬Limpiar", Nothing)
            cUtilMisc.faux_Format_tooltip(Me.pPag, BTEraseDesdeForm, cUtilMisc.TooltipPosition.top, "")

            ' Unlike the save buttons, clear has no client script and posts back directly to
            ' BTEraseDesdeForm_Click.
            BTEraseDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")
            AddHandler BTEraseDesdeForm.Click, AddressOf BTEraseDesdeForm_Click

            Ce = New TableCell
            Ce.Controls.Add(BTEraseDesdeForm)
            Fr.Cells.Add(Ce)

            Tbl.Rows.Add(Fr)
            '--------------------------------------------
            Ce = New TableCell
            Ce.Style("text-align") = "center"

            ttpipl = ""
            titpli = ""
            ' Grupo_Icono_Idioma receives ttpipl and titpli as outputs from the field title; only
            ' titpli is used, as the centred title text.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, Me.pCampoFormulario.Titulo, ttpipl, titpli)
            Ce.Text = titpli

            Fr.Cells.Add(Ce)

            '-----------------------------------------------BTCancelDesdeForm
            '-----------------------------------------------Botón que hará el servidor de Cancel
            '-----------------------------------------------BTCancelDesdeFormHd
            BTCancelDesdeFormVisible = New HtmlControls.HtmlGenericControl("span")
            BTCancelDesdeFormVisible.ID = "CAMPOFORM_BTCANCELV" & Me.NombreControlUnico
            BTCancelDesdeFormVisible.Attributes("class") = " PWicono PWicono_app_toolbar "
            pDynamicStylesform.InnerHtml &= " #" & BTCancelDesdeFormVisible.ID & " { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            pDynamicStylesform.InnerHtml &= " #" & BTCancelDesdeFormVisible.ID & ":hover { background:url('" & cAppIco.UrlIcoXNombre("campoform_cancel_desde_form_hover.gif", Me.MiCom) & "') no-repeat scroll center center; } "
            cUtilMisc.faux_set_tooltip(pPag, BTCancelDesdeFormVisible, MiCom.GetWord("¬Salir", Nothing), cUtilMisc.TooltipPosition.top, "")

            BTCancelDesdeFormHd = New Button
            BTCancelDesdeFormHd.ID = "CAMPOFORM_BTCANCEL" & Me.NombreControlUnico
            BTCancelDesdeFormHd.Style("display") = "none"
            AddHandler BTCancelDesdeFormHd.Click, AddressOf BTCancel_Click
            ' Passes the touch field ID, the unsaved-changes warning, the accept/cancel labels
            ' and, last, the hidden button ID to ConfirmarCambiosAntesDeEjecutarXId; each text
            ' goes through Str2JavascriptParametro for use as a quoted argument.
            BTCancelDesdeFormVisible.Attributes("onclick") = "ConfirmarCambiosAntesDeEjecutarXId(" & cUtilCadena.Str2JavascriptParametro(MiPropio_Ref2HiddenControlTouch.ID, "'") &
                                                                                                "," &
                                                             cUtilCadena.Str2JavascriptParametro(cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(MiCom.GetWord("¬Si cierra sin grabar los cambios se perderán", Nothing)), "'") &
                                                                                                ",null," &
                                                             cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Aceptar", Nothing), "'") & "," &
                                                             cUtilCadena.Str2JavascriptParametro(MiCom.GetWord("¬Cancelar", Nothing), "'") & ",null,'" &
                                                                   BTCancelDesdeFormHd.ID & "');"

            ' Closing the nested form runs the same discard path as the cancel button; this line
            ' needs pControlFormulario already built.
            pControlFormulario.DelegadoParaCerrarVentana = New cControlFormulario.DelCerrarVentana(AddressOf BTCancel_Click)

            Ce = New TableCell
            Ce.Style("text-align") = "right"
            Ce.Controls.Add(BTCancelDesdeFormVisible)
            Ce.Controls.Add(BTCancelDesdeFormHd)
            Fr.Cells.Add(Ce)

            Tbl.Rows.Add(Fr)

            Ce = New TableCell
            ' Spacer of half a button width, floored by Int; Ancho_Boton 25 gives 12px.
            Ce.Style("width") = Int(Ancho_Boton / 2).ToString & "px"
            Ce.Style("max-width") = Int(Ancho_Boton / 2).ToString & "px"
            Ce.Text = ""
            Fr.Cells.Add(Ce)

            '---------------


            Return Tbl

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.CrearPaneDeControlesForm[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the summary's button span: the open button always, and delete only when Editable.
    ''' This matches the one-or-two-button width reserved in CrearCAvanzado.
    ''' </summary>
    Public Function CrearPaneDeControlesCAvanzado(ByVal SoloLectura As Boolean) As Control
        Try
            Dim Bts As New HtmlControls.HtmlGenericControl("span")
            Bts.ID = "CAMPOAVANZ_TABLACONTROLESTAB" & Me.NombreControlUnico

            '---------------edit
            BTEditarDesdeCAVanz = New ImageButton
            BTEditarDesdeCAVanz.ImageUrl = cAppIco.UrlIcoXNombre("campo_ver.gif", Me.MiCom)

            BTEditarDesdeCAVanz.ToolTip = MiCom.GetWord("¬Abrir", Nothing)
            cUtilMisc.faux_Format_tooltip(pPag, BTEditarDesdeCAVanz, cUtilMisc.TooltipPosition.top, "")

            BTEditarDesdeCAVanz.ID = "CAMPOAVANZ_BTANIADIR" & Me.NombreControlUnico
            BTEditarDesdeCAVanz.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler BTEditarDesdeCAVanz.Click, AddressOf BTEditar_Click
            Bts.Controls.Add(BTEditarDesdeCAVanz)

            '---------------borrar
            If Me.Editable Then
                BtEliminarDesdeCAVanz = New ImageButton
                BtEliminarDesdeCAVanz.ImageUrl = cAppIco.UrlIcoXNombre("campo_borrar.gif", Me.MiCom)


                BtEliminarDesdeCAVanz.ID = "CAMPOAVANZ_BTELIMINARDESDECAVANZ" & Me.NombreControlUnico

                BtEliminarDesdeCAVanz.ToolTip = MiCom.GetWord("¬Eliminar", Nothing)
                cUtilMisc.faux_Format_tooltip(pPag, BtEliminarDesdeCAVanz, cUtilMisc.TooltipPosition.top, "")


                Dim w_alert As String = Me.MiCom.GetWord("¬Se va a eliminar el registro. Esta operación no podra deshacerse.", Nothing)
                ' The return lets PantallaEnEspera's result, after the irreversible-delete
                ' warning, decide whether the postback to BTeliminar_Click happens.
                BtEliminarDesdeCAVanz.OnClientClick = "javascript:return PantallaEnEspera('" & cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(w_alert) & "');"
                AddHandler BtEliminarDesdeCAVanz.Click, AddressOf BTeliminar_Click
                Bts.Controls.Add(BtEliminarDesdeCAVanz)
            End If

            Return Bts

        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.CrearPaneDeControlesCAvanzado[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the mode stored in HdModo: editing shows view 1, the form toolbar and the expanded
    ''' modal, while the summary mode shows view 0 and the open/delete buttons and collapses the
    ''' modal. Any other HdModo value matches neither case and only the read-only block below runs.
    ''' </summary>
    Public Overrides Sub visibilidadcontrol(ByVal SoloLectura As Boolean)
        MyBase.visibilidadcontrol(SoloLectura)
        Select Case HdModo.Value
            Case ESTADO_EDITANDOCONTENIDO
                MultiViewTabOForm.ActiveViewIndex = 1
                If BTCancelDesdeFormVisible IsNot Nothing Then BTCancelDesdeFormVisible.Style.Remove("display")
                If BTEraseDesdeForm IsNot Nothing Then BTEraseDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")
                If BTGuardarDesdeForm IsNot Nothing Then BTGuardarDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")
                If BTGuardarYSalirDesdeForm IsNot Nothing Then BTGuardarYSalirDesdeForm.Style("display") = IIf(SoloLectura, "none", "inline")
                ' Not null-checked, so this depends on CreateControls having built the summary
                ' pane first.
                BTEditarDesdeCAVanz.Style("display") = "none"
                If BtEliminarDesdeCAVanz IsNot Nothing Then BtEliminarDesdeCAVanz.Style("display") = "none"

                ' Requires DivForm to hold the fully built form, which is why callers run
                ' CrearForm before setting the editing mode.
                ExpandirModoModal(DivForm, False, False)
            Case ESTADO_RESULTADO
                MultiViewTabOForm.ActiveViewIndex = 0
                If BTCancelDesdeFormVisible IsNot Nothing Then BTCancelDesdeFormVisible.Style("display") = "none"
                If BTEraseDesdeForm IsNot Nothing Then BTEraseDesdeForm.Style("display") = "none"
                If BTGuardarDesdeForm IsNot Nothing Then BTGuardarDesdeForm.Style("display") = "none"
                If BTGuardarYSalirDesdeForm IsNot Nothing Then BTGuardarYSalirDesdeForm.Style("display") = "none"
                BTEditarDesdeCAVanz.Style("display") = "inline"
                If BtEliminarDesdeCAVanz IsNot Nothing Then BtEliminarDesdeCAVanz.Style("display") = IIf(SoloLectura, "none", "inline")

                ContraerModoModal()

                ' Once back on the summary, the form div stops keeping view state, matching the
                ' shell-only build in CrearForm.
                Me.DivForm.EnableViewState = False
        End Select

        ' pSoloLectura hides the editing buttons no matter which SoloLectura argument was passed.
        If Me.pSoloLectura Then
            If BTEraseDesdeForm IsNot Nothing Then BTEraseDesdeForm.Style("display") = "none"
            If BTGuardarDesdeForm IsNot Nothing Then BTGuardarDesdeForm.Style("display") = "none"
            If BTGuardarYSalirDesdeForm IsNot Nothing Then BTGuardarYSalirDesdeForm.Style("display") = "none"
            If BtEliminarDesdeCAVanz IsNot Nothing Then BtEliminarDesdeCAVanz.Style("display") = "none"
        End If
    End Sub

    '-------------------------------------------------------

#Region "Control Formulario"
    '---------------------
    Public ReadOnly Property AltoFormulario() As Integer
        Get
            If CampoCAvanzado Is Nothing Then
                Return 0
            Else
                Return ConvertDim.Alto2Px(Me.CampoCAvanzado.AltoFormulario, Me.MiCom)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Both sizes are converted from catalog units to pixels with ConvertDim.Alto2Px, and both are
    ''' 0 when the field has no advanced catalog entry.
    ''' </summary>
    Public ReadOnly Property AnchoFormulario() As Integer
        Get
            If CampoCAvanzado Is Nothing Then
                Return 0
            Else
                Return ConvertDim.Alto2Px(Me.CampoCAvanzado.AnchoFormulario, Me.MiCom)
            End If
        End Get
    End Property
#End Region 'Control Formulario

#End Region 'CrearControles

#Region "Eventos"

    ''' <summary>
    ''' Opens the record: only when LeerRegistro returns True is the full form rebuilt (CrearSiempre
    ''' True) and the mode switched. The rebuild must come before visibilidadcontrol because
    ''' expanding the modal uses DivForm.
    ''' </summary>
    Protected Sub BTEditar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        'Se pulsa en la imagen editar

        Try

            '18/04/2008
            'A veces el control de formulario se pierde. En ponemos que lo crea cada vez que se pulsa en el botón editar

            If Me.DatoCAvanzado.LeerRegistro() Then

                Me.CrearForm(Me.pSoloLectura, True)
                HdModo.Value = ESTADO_EDITANDOCONTENIDO

                visibilidadcontrol(Me.pSoloLectura)
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoAvanzado.BTEditar_Click[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Discards unsaved edits: a record with no id has its form data cleared, otherwise the data is
    ''' reloaded from the stored id. Then the whole control is rebuilt and returned to the summary.
    ''' Also runs through DelegadoParaCerrarVentana when the nested form closes.
    ''' </summary>
    Protected Sub BTCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            With Me.DatoCAvanzado

                'Debemos cargar los datos
                If .DatoFormulario_IdRegistroDatos = "" Then
                    'Es una nueva inserción de un mandatoFormulario. Limpiamos
                    .DatoFormulario.LimpiarDatosDelFormulario(True)
                Else
                    .DatoFormulario.CargarDatosDelformularioXId(.DatoFormulario_IdRegistroDatos, False, False, False)
                End If
            End With

            ' The rebuild passes Me.Visible, where the read-only and required-mode rebuilds pass
            ' pVisible.
            CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.Visible)

            HdModo.Value = ESTADO_RESULTADO

            visibilidadcontrol(Me.pSoloLectura)

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoAvanzado.BTCancel_Click[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Saves but keeps the form open; failures are reported to the user inside GuardarDatos, so the
    ''' result needs no handling here.
    ''' </summary>
    Protected Sub BTguardar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        'Pulsar en el botón Guardar
        Try


            If Me.GuardarDatos(True) Then
            End If

            '17/04/2008
            'Decidimos que no se oculte en clickar en Guardar

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoAvanzado.BTguardar_Click[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the summary only when the save succeeds; on failure the form stays open with the
    ''' alert raised by GuardarDatos.
    ''' </summary>
    Protected Sub BTGuardarYSalirDesdeForm_CLick(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        'Pulsar en el botón Guardar y Salir
        Try
            '17/04/2008
            'decidimos que al guardar en el formulario también se salga

            If Me.GuardarDatos(True) Then
                HdModo.Value = ESTADO_RESULTADO
                visibilidadcontrol(Me.pSoloLectura)
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoAvanzado.BTGuardarYSalirDesdeForm_CLick[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the nested record. It copies web values into the form, checks completeness, then
    ''' inserts when there is no id or modifies otherwise. Afterwards it reloads the data, refreshes
    ''' the summary, clears the touched flag and runs the field's calculation. Returns False on each
    ''' failure, with an alert for the incomplete, insert and modify cases.
    ''' </summary>
    Protected Function GuardarDatos(ByVal ComprobarSiFormulariocompleto As Boolean) As Boolean
        Try
            Dim resul As Boolean
            Dim w_msg_error_form As String = ""
            ' These three exits return False without any alert; Web2Form copying the posted values
            ' into the form has to succeed before validation.
            If pControlFormulario Is Nothing Then Return False
            If DatoCAvanzado Is Nothing Then Return False
            If Not pControlFormulario.Web2Form() Then Return False
            If Not pControlFormulario.ComprobarSiFormularioEstaCompleto(w_msg_error_form) Then
                MiAlert("Error:" & vbCrLf & w_msg_error_form, _Apunte.cApunteGen.eTiposDeAlert.ErrorAlGuardar_y_Alert)
                Return False
            End If

            Dim NombreFormulario_Ini As String = "", NombreFormulario_Fin As String = ""
            ' Remembers which form is shown before saving, so a change of displayed form can be
            ' detected afterwards.
            If DatoCAvanzado.DatoFormulario IsNot Nothing Then NombreFormulario_Ini = DatoCAvanzado.DatoFormulario.FormularioMostrado_Nombre

            ' An empty id means the record is new and is inserted; if that fails and the enclosing
            ' record already has an id, the value is saved directly on it through
            ' SaveASimpleValue.
            If DatoCAvanzado.DatoFormulario_IdRegistroDatos = "" Then
                Dim w_msg_error As String = ""
                resul = DatoCAvanzado.InsertarNuevoRegistro(w_msg_error)

                'PRobisional para que funcionen los mandatoFormulario de relación
                If Not resul Then
                    If MiFormulario.IdRegistroDatos <> "" Then
                        resul = MiFormulario.SaveASimpleValue(NombreCampoDatos)
                    End If
                End If

                If Not resul Then
                    MiAlert("Error:" & vbCrLf & "Se ha producido un error al insertar el registro" & vbCrLf & w_msg_error, _Apunte.cApunteGen.eTiposDeAlert.ErrorAlGuardar_y_Alert)
                    Return False
                End If

            Else

                ' Captured before ModificarRegistro, so the post-modify actions run only when the
                ' form data or the nested control was actually changed.
                Dim formulario_ha_cambiado As Boolean = DatoCAvanzado.DatoFormulario.check_HaCambiado Or pControlFormulario.Tocado
                Dim w_msg_error As String = ""
                If DatoCAvanzado.ModificarRegistro(DatoCAvanzado.DatoFormulario_IdRegistroDatos, HaSidoTocado, w_msg_error) Then
                    If formulario_ha_cambiado Then
                        ' Action results returned after modifying are executed against the nested
                        ' form control on this page.
                        Dim res As cCalculoAccionResultados = DatoCAvanzado.DatoFormulario.EjecutarAccionDespuesDeModificar(w_msg_error)
                        If res IsNot Nothing Then
                            Dim FR As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(Me.pControlFormulario, Me.pPag)
                            FR.EjecutarFuncionesResultado(res, w_msg_error)
                        End If
                    End If
                Else
                    MiAlert("Error:" & vbCrLf & "Se ha producido un error al modificar el registro" & vbCrLf & w_msg_error, _Apunte.cApunteGen.eTiposDeAlert.ErrorAlGuardar_y_Alert)
                    Return False
                End If
            End If

            'leer
            DatoCAvanzado.CargarDatosDelCampoAvanzado()

            If DatoCAvanzado.DatoFormulario IsNot Nothing Then NombreFormulario_Fin = DatoCAvanzado.DatoFormulario.FormularioMostrado_Nombre
            ' If the displayed form changed through the save, the full form is rebuilt and the
            ' view reapplied.
            If NombreFormulario_Fin <> NombreFormulario_Ini Then

                'Mostrar el campo con los valores aunque esté dentro de un registro agrupado
                CrearForm(Me.pSoloLectura, True)
                visibilidadcontrol(Me.pSoloLectura)
            End If

            '08/07/2009
            'Proceso para que se actualice la lista de campos que se visualizan al guardar
            RefrescarCAvanzado()

            ' Clears the touched state so leaving without further edits does not ask for
            ' confirmation.
            Me.NoTocado()

            If CampoFormulario.ProvocaCalculo Then EjecutaCalculo_()

            Return True
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoAvanzado.GuardarDatos[" & NombreControl & "]")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the link: the id is emptied first so the next save inserts. The record data is
    ''' cleared, the summary text emptied, and HdModo set to the summary mode before
    ''' visibilidadcontrol runs.
    ''' </summary>
    Protected Sub BTeliminar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Me.DatoCAvanzado.DatoFormulario_IdRegistroDatos = ""
        Me.DatoCAvanzado.LimpiarRegistro(True)
        Me.TxtResultado.Text = ""
        HdModo.Value = ""
        visibilidadcontrol(Me.pSoloLectura)

        If Me.CampoFormulario.ProvocaCalculo Then EjecutaCalculo_()

    End Sub

    ''' <summary>
    ''' Clears the record's data and rebuilds the form while staying in editing mode. The rebuild
    ''' uses CrearSiempre False, so outside the modal list only the header shell comes back.
    ''' </summary>
    Protected Sub BTEraseDesdeForm_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try

            Me.DatoCAvanzado.LimpiarRegistro(False)

            'Este proceso se hace para que se reinicia el estado del mandatoFormulario
            Me.DivForm.Controls.Clear()
            Me.CrearForm(Me.pSoloLectura, False)
            HdModo.Value = ESTADO_EDITANDOCONTENIDO
            visibilidadcontrol(pSoloLectura)

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.DatoProceso.MiCom, "cControlCampoAvanzado.BTEraseDesdeForm_Click[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try

    End Sub

#End Region 'Eventos

#Region "AccionesJavascript"

    ''' <summary>
    ''' Resets the summary textbox from the current DatoCAvanzado data; GuardarDatos calls it after
    ''' every successful save.
    ''' </summary>
    Private Sub RefrescarCAvanzado()
        '08/07/2009
        'Proceso para que se actualice la lista de campos que se visualizan al guardar.
        Me.TxtResultado.Text = Me.DatoCAvanzado.ToString()
    End Sub
#End Region 'AccionesJavascript

    '13/04/2008 Ponemos llamadas a los 3 siguientes procedimientos. Sólo cambiabamos en el proceso anterior el 
    'valor de visible. No se si podía llevar algún problema.
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        ' The base state is updated even when the container does not exist yet.
        MyBase.CambiarModoVisible(value)

        If Contenedor Is Nothing Then Exit Sub
        Contenedor.Visible = value
    End Sub


    ''' <summary>
    ''' Switches read-only mode. A forced read-only field refuses to become editable, the catalog
    ''' flag is updated, and the control is rebuilt only when the value actually changes.
    ''' </summary>
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Contenedor Is Nothing Then Exit Sub

        If Me.ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        If Not Me.pCampoFormulario Is Nothing Then
            Me.pCampoFormulario.Sololectura_ = SLvalue
        End If

        If Me.pSoloLectura <> SLvalue Then
            Contenedor.Controls.Clear()
            Me.CreateControls(SLvalue, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
        End If
    End Sub

    ''' <summary>
    ''' OBlvalue.Value throws InvalidOperationException when the nullable is Nothing; a rebuild
    ''' happens only when the required flag differs from the catalog's current value.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        If Me.pCampoFormulario Is Nothing Then Exit Sub
        If Me.pCampoFormulario.Obligatorio_ <> OBlvalue.Value Then
            MyBase.CambiarModoObligatorio(OBlvalue)
            If Contenedor IsNot Nothing Then
                Contenedor.Controls.Clear()
                Me.CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
            End If
        End If
    End Sub

End Class 'cControlCampoAvanzado
