' Renders one form field as an HTML drop-down paired with a text box. Hidden inputs carry the
' selected key, and the field can also carry a cascading parent combo and an inline editor for
' typing new values. CreateControls builds and fills the controls: CargarCombo loads the items and
' AsignarValor selects the stored value. AddControls_Generico then places the controls into a
' container, and the Dimensionar methods size them for absolute, responsive or grid layouts. On
' postback, ModificarDatoProceso copies the hidden key back into the process datum, first adding
' the typed value when the add-value item was chosen. pItems, pLasOpcionesTienenIconos and
' pComboPadre are shared between these steps, so items must be loaded before any value or name
' lookup.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _PWResources

Public Class cControlCampoComboHTML
    Inherits cControlCampo


    ''' <summary>
    ''' Drop-down whose HiddenD holds the selected key that ModificarDatoProceso reads back.
    ''' HiddenDList is rendered next to it and is filled by ListaItems2Hidden after a reload driven
    ''' by the parent.
    ''' </summary>
    Public DropD As New cMiDropD
    ''' <summary>
    ''' Shown instead of DropD when the field is not editable. Its Text holds the display name of
    ''' the selected item.
    ''' </summary>
    Protected TextBox As New TextBox
    ''' <summary>
    ''' Hidden button, created only when the field provokes a calculation and the asynchronous
    ''' calculation was not merged into onchange. Its Click runs EjecutaCalculo_Event.
    ''' </summary>
    Protected ButtonCalc As Button = Nothing
    ''' <summary>
    ''' Key of the extra "[Add value ...]" item that pItemsCombo appends when PermitirAltas is set.
    ''' Selecting it makes ModificarDatoProceso call AniadirValorCombo.
    ''' </summary>
    Public Const CLAVEPARALISTITEM_NUEVOITEM As String = "--*--"

    Protected DivScripts As New HtmlControls.HtmlGenericControl("div")
    Public Const ScriptID As String = "ScriptId_selectBoxIt"
    ''' <summary>
    ''' Subtracted from ControlWidth for the text box. At 0, a ControlWidth of 150 gives both the
    ''' drop-down and the text box 150px.
    ''' </summary>
    Public Const Ancho_DifTxCb As Integer = 0
    ''' <summary>
    ''' Inline new-value editor controls, created only by CrearDivEstablecerValor. They stay Nothing
    ''' otherwise, so every use checks them first.
    ''' </summary>
    Protected TxtEstableceValor1 As TextBox = Nothing
    Protected ImgEstableceValor1 As ImageButton = Nothing
    Protected ImgCancelar1 As HtmlControls.HtmlImage = Nothing


    ''' <summary>
    ''' Combo for the parent field in a cascade, created lazily by CreateControls when CampoPadre is
    ''' set. Visibility, read-only, required and container changes are forwarded to it.
    ''' </summary>
    Protected pComboPadre As cControlCampoComboPadre = Nothing


    ''' <summary>
    ''' Items from the last CargarCombo() call, keyed by item Clave, so names can be looked up by
    ''' key. While it is Nothing, AsignarValor returns False without selecting anything.
    ''' </summary>
    Protected pItems As Collection = Nothing
    ''' <summary>
    ''' Reset and then set by CargarCombo(Items) when any item has an icon. It drives padding, the
    ''' 20px width reduction on IE7 and the postback script in AddControls_Generico.
    ''' </summary>
    Protected pLasOpcionesTienenIconos As Boolean = False

    Protected ReadOnly Property DatoCombo() As cDatoProcesoCombo
        Get
            ' CType on a class type throws InvalidCastException if the datum is not a combo datum.
            Return CType(DatoProceso(), cDatoProcesoCombo)
        End Get
    End Property
    Protected ReadOnly Property CampoCombo() As cCatalogProcesoCampo_Combo
        Get
            Return CType(CampoFormulario(), cCatalogProcesoCampo_Combo)
        End Get
    End Property

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control,
                                              Optional ByVal SoloLectura As Boolean = False,
                                              Optional ByVal Posicionar As Boolean = True,
                                              Optional ByVal IncluirLabel As Boolean = True,
                                              Optional ByVal TopBase As Integer = 0,
                                              Optional ByVal leftBase As Integer = 0,
                                              Optional ByVal EsVisible As Boolean = True)
        Try

            ' Controls are built and sized before any of them is added to the page tree.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)

            DimensionarControl()


            ' The parent combo is added to Ctrl before this field's label and container, so it
            ' renders ahead of the child.
            If CampoFormulario.CampoPadre IsNot Nothing And pComboPadre IsNot Nothing Then
                pComboPadre.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)
            End If

            If IncluirLabel Then
                pAuxAddControl(Ctrl, fAux_CrearLabel(Posicionar, TopBase, leftBase, EsVisible, ""))
            End If


            ' Clearing first keeps repeated calls from stacking duplicate children in the shared
            ' container.
            Contenedor.Controls.Clear()
            Contenedor.ID = "CONT_" + Me.NombreControlUnico
            Contenedor.Style.Item("vertical-align") = "top"
            Contenedor.Style.Item("white-space") = "nowrap"
            Contenedor.Attributes("class") = CampoFormulario.cssClass_Modif


            pAuxAddControl(Ctrl, Contenedor)

            ' The hidden fields go into the same container as DropD, so client scripts find all of
            ' them under one parent.
            pAuxAddControl(Contenedor, DropD.HiddenD)

            pAuxAddControl(Contenedor, DropD.HiddenDList)
            pAuxAddControl(Contenedor, DropD)
            pAuxAddControl(Contenedor, TextBox)
            pAuxAddControl(Contenedor, DivScripts)


            ' Without absolute positioning, and outside responsive mode, a line break keeps the
            ' next field on its own line.
            If Not Posicionar Then
                If (ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.HtmlResponsive) Then
                    fAux_SaltoLinea(Ctrl)
                End If
            End If

            If ButtonCalc IsNot Nothing Then pAuxAddControl(Ctrl, ButtonCalc)


            If TxtEstableceValor1 IsNot Nothing Then pAuxAddControl(Contenedor, TxtEstableceValor1)
            If ImgEstableceValor1 IsNot Nothing Then pAuxAddControl(Contenedor, ImgEstableceValor1)
            If ImgCancelar1 IsNot Nothing Then pAuxAddControl(Contenedor, ImgCancelar1)

            ' On postback with icon items, the same CoMboVsTextBox call that onchange runs is
            ' emitted as a script, so the client sync also runs after the page reloads.
            If pLasOpcionesTienenIconos Then
                If pPag.IsPostBack Then
                    Contenedor.Controls.Add(cUtilMisc.fAux_Script("javascript:CoMboVsTextBox('" & Me.NombreControlUnico & "');"))
                End If
            End If
            If CampoFormulario IsNot Nothing Then
                ' Tells the catalog field which unique control name its Ajax JavaScript must
                ' address.
                CampoFormulario.AjaxJSInfoNombreControl = Me.NombreControlUnico
            End If
        Catch ex As Exception
            ' Exceptions recognised by p_Es_Excepcion_X_ViewState are dropped silently. Any other
            ' is passed to AddInfo2Exception with the method and control name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then _
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoComboHTML.AddControls[" & Me.NombreControl & "]")

        End Try
    End Sub
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        MyBase.AddControls_ParaResponsive(Ctrl, SoloLectura, IncluirLabel, EsVisible)
        ' A field with a parent but no child is the last link of a cascade. Only that one gets the
        ' PWGrupoPadreHijo group class on its wrapper.
        If CampoCombo.CampoPadre IsNot Nothing Then
            If CampoCombo.CampoHijo Is Nothing Then
                CType(Ctrl, HtmlControls.HtmlControl).Attributes("class") &= " PWGrupoPadreHijo "
            End If
        End If
    End Sub
    ''' <summary>
    ''' Example: with ControlWidth 150 and icon items on IE7 or lower, the text box gets 150-0-20 =
    ''' 130px, and 150px otherwise. The editor gets 150-36 = 114px, leaving room for the two 16px
    ''' icons placed in CrearDivEstablecerValor.
    ''' </summary>
    Public Overrides Sub DimensionarControl()
        DropD.Style("width") = ControlWidth.ToString & "px"
        'Hacemos esta C porque NO se renderiza bien el ancho cuando">select" SIEMPRE visible
        TextBox.Style("width") = (ControlWidth - Ancho_DifTxCb).ToString & "px"
        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            TextBox.Style("width") = (ControlWidth - Ancho_DifTxCb - IIf(pLasOpcionesTienenIconos, 20, 0)).ToString & "px"
        Else
            TextBox.Style("width") = ControlWidth.ToString & "px"
        End If
        If TxtEstableceValor1 IsNot Nothing Then
            'Los anchos están ajustados a la imagen y también al container.width
            TxtEstableceValor1.Style("width") = (ControlWidth - 36).ToString & "px"
        End If
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        DropD.Style("width") = "100%"
        TextBox.Style("width") = "100%"
        If TxtEstableceValor1 IsNot Nothing Then
            TxtEstableceValor1.Style("width") = "100%"
        End If
    End Sub

    ''' <summary>
    ''' In a grid the fixed width becomes a min-width and the drop-down stretches to 100% of the
    ''' cell. Responsive forms reuse the responsive sizing.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ParaGrid()
        If Me.MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.HtmlResponsive Then
            DimensionarControl_Responsive()
        Else
            DropD.Style("min-width") = ControlWidth.ToString & "px"
            DropD.Style("width") = "100%"
            If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
                TextBox.Style("min-width") = (ControlWidth - Ancho_DifTxCb - IIf(pLasOpcionesTienenIconos, 20, 0)).ToString & "px"
            Else
                TextBox.Style("min-width") = (ControlWidth - Ancho_DifTxCb).ToString & "px"
            End If

            If TxtEstableceValor1 IsNot Nothing Then
                'Los anchos están ajustados a la imagen y también al container.width
                TxtEstableceValor1.Style("width") = (ControlWidth - 36).ToString & "px"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rules editing always lays out inline without a label, then drops the top alignment that
    ''' AddControls_Generico set on the container.
    ''' </summary>
    Public Overrides Sub AddControls_ParaReglas(ByRef Ctrl As Control, SoloLectura As Boolean)
        pModoCreacion = eModoCreacionControl.Edicion_de_Reglas

        AddControls_Generico(Ctrl, SoloLectura, False, False)

        Contenedor.Style.Remove("vertical-align")

    End Sub


    ''' <summary>
    ''' Reloads and reselects, then derives the parent's value from the child's selected key through
    ''' ObtenerIdPadre, so the parent combo follows the child. The parent is rebuilt with the
    ''' options saved by the last CreateControls.
    ''' </summary>
    Public Overrides Sub RefreshControls(RecargarDatos As Boolean)

        CargarCombo()
        Me.AsignarValor()
        If Not Me.pComboPadre Is Nothing Then
            Me.pComboPadre.Valor = pCampoFormulario.Tipo(False).ObtenerIdPadre(DropD.HiddenD.Value)
            Me.pComboPadre.DropD.HiddenD.Value = pComboPadre.Valor

            pComboPadre.CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
        End If
    End Sub

    ''' <summary>
    ''' True only when the datum is the open-combo subtype.
    ''' </summary>
    Public ReadOnly Property EsComboAbierto As Boolean
        Get
            Return TypeOf (DatoProceso) Is cDatoProcesoComboAbierto
        End Get
    End Property
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False,
                               Optional ByVal Posicionar As Boolean = True,
                               Optional ByVal IncluirLabel As Boolean = True,
                               Optional ByVal TopBase As Integer = 0,
                               Optional ByVal LeftBase As Integer = 0,
                               Optional ByVal EsVisible As Boolean = True)
        Try
            ' Without a catalog field nothing is built, and the saved options are left as they
            ' were.
            If pCampoFormulario Is Nothing Then Exit Sub
            ' The saved options let RefreshControls and AniadirValorCombo rebuild later with the
            ' same arguments.
            Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' Fields whose type is not Combo return here with no items and no handlers.
            If pCampoFormulario.Tipo(False).TipoCampo <> cCatalogTipoDato.eTipoDato.Combo Then Exit Sub


            If CampoFormulario.CampoPadre IsNot Nothing Then
                ' The parent is created once and reused. Later calls only rebuild it.
                If pComboPadre Is Nothing Then
                    pComboPadre = New cControlCampoComboPadreCombo(pPag)
                    pComboPadre.MiControlFormularioContenedor = Me.MiControlFormularioContenedor
                    pComboPadre.ForzarSiempreSoloLectura = Me.ForzarSiempreSoloLectura
                    pComboPadre.CampoFormulario = CampoFormulario.CampoPadre
                    pComboPadre.NombreControl = CampoFormulario.CampoPadre.Nombre
                    pComboPadre.DatoProceso = Nothing
                    pComboPadre.ComboHijo = Me
                    pComboPadre.CampoContenedor = Me.CampoContenedor
                    ' The parent's initial value comes from the child's stored key. A null datum
                    ' leaves the parent value unset.
                    If Not DatoProceso.IsNull Then
                        pComboPadre.Valor = pCampoFormulario.Tipo(False).ObtenerIdPadre(DatoProceso.ObjValor.ToString)
                    End If
                End If
                pComboPadre.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            End If

            ' Items must be loaded before AsignarValor, because AsignarValor searches DropD.Items
            ' and pItems.
            CargarCombo()
            AsignarValor()

            ' Uses the flag saved by GuardaUltimasOpciones, not the argument. Both controls sit at
            ' the same spot, and only one of them is displayed.
            If pPosicionar Then
                DropD.Style("position") = "absolute"

                DropD.Style("left") = (ControlLeft + pLeftBase).ToString & "px"

                DropD.Style("top") = (ControlTop + pTopBase).ToString & "px"

                TextBox.Style("position") = "absolute"
                TextBox.Style("left") = (ControlLeft + pLeftBase).ToString & "px"
                TextBox.Style("top") = (ControlTop + pTopBase).ToString & "px"
            End If

            ' onchange is replaced rather than appended on every call. Each rebuild therefore
            ' starts from this call, and the additions below do not pile up across rebuilds.
            DropD.Attributes("onchange") = "javascript:CoMboVsTextBox('" & Me.NombreControlUnico & "');"

            Dim FusionadoConOnChange As Boolean = False
            ' When the asynchronous calculation applies, its code is appended to onchange. The
            ' flag then stops the hidden calculation button from being created.
            If cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) AndAlso Me.CampoFormulario.DisparaCalculo_Asincrono("") Then
                With DropD.Attributes
                    .Item("onchange") &= " " & Me.onchanche_jsCode_DispararCalculoAsincrono_()
                    FusionadoConOnChange = True
                End With
            End If

            'Se asigna el evento onChange
            If CampoFormulario.ProvocaCalculo And Not FusionadoConOnChange Then
                ButtonCalc = New Button
                ButtonCalc.Style("display") = "none"
                ButtonCalc.ID = "COMBOBTNCALC_" & Me.NombreControlUnico
                If Editable Then
                    Dim lOnChange As String = DropD.Attributes("onchange")
                    ' The Contains check keeps EjecutaCalculo from being appended twice.
                    If Not lOnChange.Contains(" EjecutaCalculo('" & Me.NombreControlUnico & "');") Then
                        With DropD.Attributes
                            .Item("onchange") &= " EjecutaCalculo('" & Me.NombreControlUnico & "');"
                        End With
                    End If
                    AddHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
                End If
            End If

            ' This must come after the onchange handler is assembled, because it prefixes a touch
            ' marker to the existing handler.
            AniadirControlDeCambios()

            AddPlaceHolder(TextBox)

            Me.CambiarModoVisible(EsVisible)
            ' CrearDivEstablecerValor runs last because it wraps the whole onchange string built
            ' above.
            If CampoCombo.PermitirAltas Then
                CrearDivEstablecerValor()
            End If
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then _
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoComboHTML.CreateControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    'StatusBarProcesa El combo paran PostBack
    Public Sub CargarCombo()

        ' Clears the list and assigns the IDs that the client scripts look up by prefix plus
        ' NombreControlUnico.
        DropD.Items.Clear()
        DropD.ID = "DROPD_" & Me.NombreControlUnico
        DropD.Attributes("class") = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, Me.SenialarCambios, CampoFormulario.ConError.NivelDeError)

        ' Always forces a fresh item list from the catalog and keeps it in pItems for later
        ' lookups by key.
        pItems = pItemsCombo(True)
        CargarCombo(pItems)

        TextBox.ID = "DROPDTXT_" & Me.NombreControlUnico
        TextBox.CssClass = " form-control PWTextBox " & IIf(Me.SenialarCambios, " PWTextBoxDisabled_mark ", " PWTextBoxDisabled ")

        DropD.HiddenD.ID = "DROPDHID_" & Me.NombreControlUnico
        DropD.HiddenDList.ID = "DROPDHIDLIST_" & Me.NombreControlUnico

        ' Only one control is displayed: the drop-down when editable, otherwise the read-only text
        ' box.
        If Editable Then
            DropD.Style("display") = "block"
            TextBox.Style("display") = "none"
            TextBox.ReadOnly = False
        Else
            DropD.Style("display") = "none"
            TextBox.Style("display") = "block"
            TextBox.ReadOnly = True
        End If

        TabularconEnter()
    End Sub


    ''' <summary>
    ''' Only when change checking is on, marks the hidden touch field with '1' before the existing
    ''' handler runs. Example: "javascript:CoMboVsTextBox('X');" becomes
    ''' "javascript:document.getElementById('T').value='1'; CoMboVsTextBox('X');". The inner
    ''' "javascript:" is stripped so the prefix appears only once.
    ''' </summary>
    Public Overrides Sub AniadirControlDeCambios()
        If Not Me.ComprobarCambiosAntesDeSalir Then Exit Sub

        If DropD.Attributes.Item("onchange") IsNot Nothing Then
            DropD.Attributes.Item("onchange") = "javascript:document.getElementById('" & Ref2HiddenControlTouch.ID & "').value='1'; " & DropD.Attributes.Item("onchange").Replace("javascript:", "")
        Else
            DropD.Attributes.Item("onchange") = "document.getElementById('" & Ref2HiddenControlTouch.ID & "').value='1';"
        End If

    End Sub

    ''' <summary>
    ''' Builds the hidden inline editor: a red-bordered text box, a save image button and a cancel
    ''' image. Client script shows the editor in place of the drop-down.
    ''' </summary>
    Protected Sub CrearDivEstablecerValor()
        If Not CampoCombo.PermitirAltas Then Exit Sub

        TxtEstableceValor1 = New TextBox

        TxtEstableceValor1.Style.Item("display") = "none"
        TxtEstableceValor1.CssClass = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, False, False)
        TxtEstableceValor1.Text = String.Empty
        TxtEstableceValor1.ID = "COMBOABIERTOTXTVALOR1_" & Me.NombreControlUnico

        TxtEstableceValor1.Style.Item("border-right") = "#ff0000 2px solid"
        TxtEstableceValor1.Style.Item("border-top") = "#ff0000 2px solid"
        TxtEstableceValor1.Style.Item("border-left") = "#ff0000 2px solid"
        TxtEstableceValor1.Style.Item("border-bottom") = "#ff0000 2px solid"

        ' The uppercase display matches AniadirValorCombo, which uppercases the text under the
        ' same setting.
        If MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") Then
            TxtEstableceValor1.Style.Item("text-transform") = "uppercase"
        End If

        ImgEstableceValor1 = New ImageButton
        ImgEstableceValor1.ImageUrl = cAppIco.UrlIcoXNombre("save.gif", MiCom)
        ImgEstableceValor1.Style.Item("display") = "none"
        ' Saving posts back and runs AltaValorCombo_event.
        AddHandler ImgEstableceValor1.Click, AddressOf AltaValorCombo_event
        ImgEstableceValor1.Style("width") = "16px"
        ImgEstableceValor1.ID = "COMBOABIERTOIMGBTNVALOR1_" & Me.NombreControlUnico
        cUtilMisc.faux_set_tooltip(pPag, ImgEstableceValor1, MiCom.GetWord("¬Añadir Valor", Nothing), cUtilMisc.TooltipPosition.top, "")
        ImgCancelar1 = New HtmlControls.HtmlImage()
        ImgCancelar1.Src = cAppIco.UrlIcoXNombre("delete.gif", MiCom)
        ImgCancelar1.Style.Item("display") = "none"
        ' Cancel only calls the client function with an empty handler and true. No postback
        ' happens.
        ImgCancelar1.Attributes.Item("onclick") = "javascript:EditarSelectorAbiertoOConaltas('" & Me.NombreControlUnico & "','',true);"
        ImgCancelar1.Style("width") = "16px"
        ImgCancelar1.Style("cursor") = "pointer"
        ImgCancelar1.ID = "COMBOABIERTOIMGBTNCANCEL1_" & Me.NombreControlUnico
        ImgCancelar1.Alt = MiCom.GetWord("¬Cancelar", Nothing)
        cUtilMisc.faux_set_tooltip(pPag, ImgCancelar1, ImgCancelar1.Alt, cUtilMisc.TooltipPosition.top, "")
        If Me.pPosicionar Then
            TxtEstableceValor1.Style("position") = "absolute"
            TxtEstableceValor1.Style("left") = (ControlLeft + Me.pLeftBase).ToString & "px"

            TxtEstableceValor1.Style("top") = (ControlTop + Me.pTopBase).ToString & "px"

            ImgEstableceValor1.Style("position") = "absolute"
            ' Example: with left 100 and width 200, save sits at 269px and cancel at 285px. Each
            ' is 16px wide, so both fit inside the last 31px of the control.
            ImgEstableceValor1.Style("left") = (ControlLeft + Me.pLeftBase + ControlWidth - 31) & "px"

            ImgEstableceValor1.Style("top") = (ControlTop + Me.pTopBase).ToString & "px"

            ImgCancelar1.Style("position") = "absolute"
            ImgCancelar1.Style("left") = (ControlLeft + Me.pLeftBase + ControlWidth - 15) & "px"

            ImgCancelar1.Style("top") = (ControlTop + Me.pTopBase).ToString & "px"
        End If

        ' The current onchange code is passed as a quoted string to
        ' EditarSelectorAbiertoOConaltas, which receives the whole handler. The Contains check
        ' stops a second wrap if this runs again without onchange being reset.
        Dim lATTR As String = DropD.Attributes("onchange")
        If lATTR Is Nothing Then lATTR = ""


        If Not lATTR.Contains("EditarSelectorAbiertoOConaltas") Then
            DropD.Attributes("onchange") = "javascript:EditarSelectorAbiertoOConaltas('" & Me.NombreControlUnico &
                                            "'," & _Comunes.cUtilCadena.Str2JavascriptParametro(lATTR, "'") & ",false);"
        End If

        TabularconEnter()
    End Sub
    ''' <summary>
    ''' Blank input clears the selection instead of adding a value. Otherwise the value is added and
    ''' the field is marked as touched.
    ''' </summary>
    Public Sub AltaValorCombo_event(ByVal Sender As Object, ByVal E As System.Web.UI.ImageClickEventArgs)


        If TxtEstableceValor1.Text.Trim = "" Then
            DropD.SelectedIndex = -1
            Exit Sub
        End If
        AniadirValorCombo()
        Tocado()
    End Sub

    Public Sub AniadirValorCombo()
        Try
            Dim lTextoNuevoItem As String
            ' Validation runs before any change. A rejected text shows an alert and leaves the
            ' list untouched.
            If TxtEstableceValor1.Text = "" Then Exit Sub

            Dim lMensajeRechazo As String = String.Empty
            If Not ValidarCaracteresProhibidos(TxtEstableceValor1.Text, lMensajeRechazo) Then
                cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬No se  ha podido añadir el valor", Nothing) & vbCrLf & lMensajeRechazo, MiCom, "AniadirValorCombo", pPag, "MyBody")
                Exit Sub
            End If

            If MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") Then
                TxtEstableceValor1.Text = TxtEstableceValor1.Text.ToUpper

            End If


            ' A trimmed, case-insensitive text match against the existing items reuses their key
            ' instead of creating a duplicate. The blank first item is skipped.
            For Each lItem As ListItem In DropD.Items
                If lItem.Value = String.Empty Then Continue For
                If lItem.Text.ToLower.Trim = TxtEstableceValor1.Text.ToLower.Trim Then
                    DropD.SelectedIndex = DropD.Items.IndexOf(lItem)
                    DropD.HiddenD.Value = lItem.Value
                    Exit Sub
                End If
            Next


            ' The type adds the value and returns its key. A null key means the addition failed.
            lTextoNuevoItem = CampoCombo.Tipo(False).AniadirValorCombo(TxtEstableceValor1.Text, "")
            If _Comunes.cUtilCadena.IsNull(lTextoNuevoItem) Then
                cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬Error. No se  ha podido añadir el valor al Combo", Nothing), MiCom, "", pPag, "MyBody")
                Exit Sub
            End If

            ' A full rebuild reloads the list so the new item exists before it is selected by key.
            Me.CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)

            For Each lItem As ListItem In DropD.Items
                If lItem.Value = lTextoNuevoItem Then
                    DropD.SelectedIndex = DropD.Items.IndexOf(lItem)
                    DropD.HiddenD.Value = lItem.Value

                End If
            Next

        Catch ex As Exception
            ' Any failure ends with an alert and is not rethrown.
            cUtilMisc.LogErrorYAlert(Me, MiCom.GetWord("¬Error. No se  ha podido añadir el valor al Combo", Nothing), MiCom, "", pPag, "MyBody")
        End Try
    End Sub
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean

        ' Selecting the add-value item adds the typed text first, so HiddenD holds the new key
        ' before it is copied.
        If DropD.Value = CLAVEPARALISTITEM_NUEVOITEM Then
            AniadirValorCombo()
        End If

        ' An empty hidden key stores Nothing, not an empty string. The result is always True.
        If DropD.HiddenD.Value = "" Then
            DatoProceso.ObjValor = Nothing
        Else
            pDatoProceso.ObjValor = DropD.HiddenD.Value
        End If
        Return True
    End Function

    Protected Overridable Function pItemsCombo(ForzarRefresco As Boolean) As Collection
        ' The result is returned through the function name. A Nothing from the catalog becomes an
        ' empty collection.
        pItemsCombo = CampoCombo.GetItems(ForzarRefresco)
        If pItemsCombo Is Nothing Then
            pItemsCombo = New Collection
        End If
        ' The add-value item is appended under its own key. The Contains check prevents a second
        ' copy if the collection already holds it.
        If CampoCombo.PermitirAltas And Not pItemsCombo.Contains(CLAVEPARALISTITEM_NUEVOITEM) Then
            Dim lItem = New cCatalogItem
            lItem.Clave = CLAVEPARALISTITEM_NUEVOITEM
            lItem.Nombre = "[" & MiCom.GetWord("¬Añadir Valor", Nothing) & " ...]"
            lItem.NombreFinal = lItem.Nombre
            pItemsCombo.Add(lItem, CLAVEPARALISTITEM_NUEVOITEM)
        End If
    End Function


    Protected Overrides Sub pAuxAddControl(ByVal Contenedor As Control, ByVal Control As Control)
        Try
            MyBase.pAuxAddControl(Contenedor, Control)

        Catch ex As Exception
            ' Only exceptions that p_Es_Excepcion_X_ViewState does not recognise are rethrown.
            If Not p_Es_Excepcion_X_ViewState(ex) Then Throw ex


        End Try

    End Sub

    Public ReadOnly Property SelectedValue() As String
        Get
            ' Reads the drop-down's own value, not HiddenD.
            Return DropD.Value
        End Get
    End Property
    Public Sub CargarcomboXValorCampo(ByVal ValorCampoHijo As String, Optional ByVal Cargainicial As Boolean = True)

        Dim lItems As Collection = Nothing
        ' A null datum loads the full item list. Otherwise the list comes from the stored value.
        If DatoProceso.IsNull Then
            lItems = pCampoFormulario.Tipo(False).ComboItems(False)
        Else
            lItems = pCampoFormulario.Tipo(False).ObtenerComboItemsXValor(DatoProceso.ObjValor.ToString)
        End If

        CargarCombo(lItems, False, [Cargainicial])

    End Sub

    ''' <summary>
    ''' Does nothing for fields without a parent. An empty parent value leaves only the blank item.
    ''' pItems is not replaced here.
    ''' </summary>
    Public Overridable Sub CargarcomboXValorCampoPadre(ByVal ValorCampoPadre As String, Optional ByVal SeleccionarSiUnico As Boolean = False, Optional ByVal Cargainicial As Boolean = True)

        If CampoFormulario.CampoPadre Is Nothing Then
            Exit Sub
        End If


        Dim lItems As Collection
        If ValorCampoPadre = "" Then
            lItems = New Collection
        Else
            lItems = pCampoFormulario.Tipo(False).ObtenerComboItemsXValorPadre(ValorCampoPadre)
        End If

        CargarCombo(lItems, SeleccionarSiUnico, [Cargainicial])
        ' Copies the reloaded list into HiddenDList.
        DropD.ListaItems2Hidden()




    End Sub


    Protected Sub CargarCombo(ByVal Items As Collection,
                              Optional ByVal SeleccionarSiUnico As Boolean = False,
                              Optional ByVal Cargainicial As Boolean = True)

        ' A Nothing collection leaves the current list as it was, including the icon flag.
        If Items Is Nothing Then Exit Sub

        Dim lItem0 As New ListItem(String.Empty, String.Empty)
        Dim lItem As ListItem
        Dim ItmAux As cCatalogItem
        Dim UrlIcono As String
        Dim lUrlIcono As String
        pLasOpcionesTienenIconos = False

        DropD.Items.Clear()

        ' The blank item always sits at index 0, which is why a single real item is selected at
        ' index 1.
        DropD.Items.Add(lItem0)
        For Each ItmAux In Items

            lItem = New ListItem(ItmAux.NombreFinal, ItmAux.Clave)
            lItem.Attributes("class") = " PWComboItem "
            If Not _Comunes.cUtilCadena.IsNull(ItmAux.IdIcon) Then
                UrlIcono = cAppIco.UrlIcoXId(ItmAux.IdIcon, MiCom)
                ' Item icons are drawn as a left background image with 20px padding.
                lItem.Attributes.Add("style", "background-image:url(" & UrlIcono & "); background-repeat:no-repeat; padding-left:20px; min-height:16px; ")
                pLasOpcionesTienenIconos = True
            End If
            DropD.Items.Add(lItem)

            ' With exactly one item and SeleccionarSiUnico, that item is selected, and its key and
            ' name go to HiddenD and the text box.
            If Items.Count = 1 And SeleccionarSiUnico Then
                DropD.SelectedIndex = 1
                If DropD.HiddenD IsNot Nothing Then
                    DropD.HiddenD.Value = ItmAux.Clave
                End If
                If TextBox IsNot Nothing Then
                    TextBox.Text = ItmAux.NombreFinal
                    If Not _Comunes.cUtilCadena.IsNull(ItmAux.IdIcon) Then
                        lUrlIcono = cAppIco.UrlIcoXId(ItmAux.IdIcon, MiCom)
                        TextBox.Style("background-image") = "url(" & lUrlIcono & "); background-repeat:no-repeat; padding-left:20px; min-height:16px; "
                        pLasOpcionesTienenIconos = True
                    End If
                End If
            End If
        Next

    End Sub

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean

        If pItems Is Nothing Then Return False

        Dim lValor As String = ""
        Dim lEncontrado As Boolean = False

        ' A datum with a Nothing value counts as found, so the blank item is selected. Without a
        ' datum, the field's default value is tried.
        If pDatoProceso IsNot Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                lValor = ""
                lEncontrado = True
            Else
                lValor = pDatoProceso.ObjValor.ToString
            End If
        ElseIf pCampoFormulario.ValorXdefecto <> "" Or (pCampoFormulario.ValorXdefecto IsNot Nothing) Then
            lValor = pCampoFormulario.ValorXdefecto
        End If

        For Each lITm As ListItem In DropD.Items
            If lITm.Value = lValor Then
                DropD.SelectedIndex = DropD.Items.IndexOf(lITm)
                lEncontrado = True
                Exit For
            End If
        Next


        ' A value missing from the list is dropped and the datum is cleared. Example: a stored "9"
        ' with no item keyed "9" leaves the blank item selected and ObjValor Nothing.
        If Not lEncontrado Then
            'Filtra el valor
            lValor = ""
            pDatoProceso.ObjValor = Nothing
        End If

        ' HiddenD is set from what actually got selected, so it matches DropD after the search.
        DropD.HiddenD.Value = DropD.Value
        If pLasOpcionesTienenIconos Then
            TextBox.Style("padding-left") = "20px"
            DropD.Style("padding-left") = "20px"
        End If

        If pItems.Contains(lValor) Then

            Dim lIdIcono As String = ""
            Dim lNombreOriginal As String = ""

            ' Splits the item's Nombre into an icon id and the plain name. The text box shows the
            ' plain name, and any icon is drawn on both controls.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom,
                                                    CType(pItems(lValor), cCatalogItem).Nombre,
                                                    lIdIcono,
                                                    lNombreOriginal)
            TextBox.Text = lNombreOriginal
            If Not _Comunes.cUtilCadena.IsNull(lIdIcono) Then
                Dim lUrlIcono = cAppIco.UrlIcoXId(lIdIcono, MiCom)
                TextBox.Style("background-image") = "url(" & lUrlIcono & ")"
                TextBox.Style("background-repeat") = "no-repeat"
                TextBox.Style("background-position") = "5px 5px"
                TextBox.Style("min-height") = "16px"

                TextBox.Style("padding-left") = "20px"

                DropD.Style("background-image") = "url(" & lUrlIcono & ")"
                DropD.Style("background-repeat") = "no-repeat"
                DropD.Style("background-position") = "5px 5px"
                DropD.Style("padding-left") = "20px"

                DropD.Style("min-height") = "16px"
            End If

        Else

            ' Keys not in pItems, including the blank key after a value is dropped, leave the text
            ' box empty.
            TextBox.Text = ""
        End If

        Return True


    End Function
    Public Overrides Property CampoContenedor() As cControlCampo
        Get
            Return pCampoContenedor
        End Get
        Set(ByVal value As cControlCampo)
            ' The parent combo gets the same container.
            pCampoContenedor = value
            If Not pComboPadre Is Nothing Then
                pComboPadre.CampoContenedor = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property Vacio() As Boolean

        Get
            Dim lResul As Boolean
            ' Nothing, DBNull and empty strings all count as empty.
            If pDatoProceso.ObjValor Is Nothing Or pDatoProceso.ObjValor Is DBNull.Value Then
                lResul = True
            ElseIf pDatoProceso.ObjValor.ToString = String.Empty Then
                lResul = True
            Else
                lResul = False
            End If
            Return lResul
        End Get

    End Property

    Public Overrides Sub CambiarModoVisible(value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Me.Contenedor Is Nothing Then Exit Sub

        ' For asynchronous calculation targets, visibility uses CSS display so the elements stay
        ' in the page for client script. Otherwise Visible=False drops them from the rendered
        ' output.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            Contenedor.Style.Item("display") = IIf(value, "block", "none")
        Else
            Contenedor.Visible = value
            DropD.Visible = value
            TextBox.Visible = value
            DropD.HiddenD.Visible = value
            DropD.HiddenDList.Visible = value
        End If


        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoVisible(value)
        TextBox.EnableViewState = False
    End Sub


    Public Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)

        MyBase.CambiarModoSoloLectura(SLvalue)
        If DropD Is Nothing Then Exit Sub

        ' When read-only is forced, requests to become editable are ignored, and the parent is not
        ' touched either.
        If ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        If CampoCombo IsNot Nothing Then CampoCombo.Sololectura_ = SLvalue

        Dim lItem As ListItem
        ' Resynchronises the text box and drop-down from HiddenD before switching which one is
        ' shown.
        lItem = DropD.Items.FindByValue(DropD.HiddenD.Value)
        If lItem IsNot Nothing Then
            TextBox.Text = lItem.Text
            DropD.Value = lItem.Value
        End If
        If SLvalue Then
            DropD.Style("display") = "none"
            TextBox.CssClass = " form-control PWTextBox  PWTextBoxDisabled "
            TextBox.Style("display") = "block"
            TextBox.ReadOnly = True

        Else
            DropD.Style("display") = "block"
            DropD.Attributes("class") = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, SLvalue, False)

            TabularconEnter()
            TextBox.Style("display") = "none"
            If CampoFormulario.ProvocaCalculo AndAlso Not ButtonCalc Is Nothing Then
                Dim lOnChange As String = DropD.Attributes("onchange")
                If Not lOnChange.Contains(" EjecutaCalculo('" & NombreControlUnico & "');") Then
                    With DropD.Attributes

                        .Item("onchange") &= " EjecutaCalculo('" & NombreControlUnico & "');"
                    End With
                End If
                ' Removing before adding keeps exactly one Click handler on the calculation
                ' button.
                RemoveHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
                AddHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
            End If
        End If

        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoSoloLectura(SLvalue)


    End Sub

    Public Overrides Sub CambiarModoObligatorio(OBlvalue As System.Nullable(Of Boolean))
        MyBase.CambiarModoObligatorio(OBlvalue)

        If DropD Is Nothing Then Exit Sub
        ' Adds or removes the required class on the drop-down, then forwards the change to the
        ' parent.
        If (CampoFormulario.Obligatorio_) Then
            DropD.Attributes("class") = cAppCSS.AddClass(DropD.Attributes("class"), " PWTextBoxObligatorio ")

        Else
            DropD.Attributes("class") = cAppCSS.RemoveClass(DropD.Attributes("class"), " PWTextBoxObligatorio ")

        End If


        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoObligatorio(OBlvalue)

    End Sub
    Public Overrides Sub CambiarModoConError_(ConError As Boolean, MarcarTab As Boolean, NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        If DropD Is Nothing Then Exit Sub
        Dim lAttr As String = DropD.Attributes("class")

        If lAttr Is Nothing Then lAttr = String.Empty

        ' Only the class for this NivelError is removed and re-added. Classes for other levels
        ' stay, and double spaces collapse to one.
        lAttr = lAttr.Replace(Me.pArrConErrorClass(NivelError), "").Replace("  ", " ")
        If (ConError) Then
            lAttr &= " " & Me.pArrConErrorClass(NivelError)
        End If

        DropD.Attributes("class") = lAttr

    End Sub

    ''' <summary>
    ''' Overridable hook with an empty body here.
    ''' </summary>
    Public Overridable Sub CambiaComboPadre_Event(ByVal Sender As Object, ByVal E As System.EventArgs)

    End Sub

    Public Overrides Function Dato2Compare2String() As String
        Dim DatoActualString As String = String.Empty
        Try
            ' Returns an empty string unless changes are being signalled. It resolves the compared
            ' key to its item name and falls back to the raw key when items are missing or any
            ' error occurs.
            If Not SenialarCambios() Then Return String.Empty
            DatoActualString = MiControlFormularioContenedor.Datos2Compare.Item(DatoProceso.Nombre).ToString.Trim()
            If pItems Is Nothing Then Return DatoActualString
            If Not pItems.Contains(DatoActualString) Then Return DatoActualString
            Return CType(pItems(DatoActualString), cCatalogItem).Nombre
        Catch ex As Exception
            Return DatoActualString
        End Try
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' Emits JavaScript that reads the combo value on the client and, when it is not null,
        ' pushes an object with the column name and value into Bloque.Formulario.campo.
        ControlCalculo_JsParaAjax = "CValue=get_cControlCampoCombo('" & Me.NombreControlUnico & "'); if(CValue!=null){ dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
        Return ControlCalculo_JsParaAjax
    End Function

    Protected Overrides Sub TabularconEnter()

        ' When enabled, adds the tabular keypress call and the PWTABENTER class to both controls.
        ' The IndexOf checks keep repeated calls from adding the call twice.
        If TABULAR_CON_ENTER_HABILITADO Then
            If TextBox.Attributes("onkeypress") Is Nothing Then
                TextBox.Attributes("onkeypress") = "javascript:tabular(event,this);"
            Else
                If TextBox.Attributes("onkeypress").IndexOf("javascript:tabular(event,this)") = -1 Then
                    With TextBox.Attributes
                        .Item("onkeypress") &= "javascript:tabular(event,this);"
                    End With
                End If
            End If
            TextBox.CssClass = _PWResources.cAppCSS.AddClass(TextBox.CssClass, " PWTABENTER ")

            If DropD.Attributes("onkeypress") Is Nothing Then
                DropD.Attributes("onkeypress") = "javascript:tabular(event,this);"
            Else
                If DropD.Attributes("onkeypress").IndexOf("javascript:tabular(event,this)") = -1 Then
                    With DropD.Attributes
                        .Item("onkeypress") &= "javascript:tabular(event,this);"
                    End With
                End If
            End If
            DropD.Attributes("class") = _PWResources.cAppCSS.AddClass(DropD.Attributes("class"), " PWTABENTER ")
        End If

    End Sub


End Class
