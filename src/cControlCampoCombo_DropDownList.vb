' Renders a combo field as a Bootstrap-style dropdown. A text box shows the chosen item's label, a
' hidden input holds its key, and the field type builds a list of items. When the field type asks
' for autocomplete, a jQuery UI autocomplete fed by an AJAX web method replaces the list.
' CreateControls builds the inner controls, creating and building a companion parent combo first
' when the field has a parent field; AddControls_Generico nests them in Contenedor; AsignarValor
' copies the field data into the hidden input and text box, and ModificarDatoProceso reads the
' hidden input back. In list mode pItems holds the loaded items, and AsignarValor,
' pDesplegarPadres and Dato2Compare2String look keys up there, so CargarCombo has to run before
' them. The client script keeps the last accepted label and key in OldT_/OldV_ variables and
' restores them whenever the box is left with text that no menu selection produced.
Imports _Comunes
Imports _Comunes.cUtilidades
Imports _Apunte
Imports System.Web.UI
Imports _PWResources
Imports _Comunes.cUtilIdioma
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class cControlCampoCombo_DropDownList
    Inherits cControlCampo

    Protected Const FUNCDESPLEGARDROPDOWNITEM As String = "FUNCDESPLEGARDROPDOWNITEM"
    ''' <summary>
    ''' Pixels kept for the caret icon beside the text box; for a ControlWidth of 200 the text box
    ''' gets 180px.
    ''' </summary>
    Public Const Ancho_Caret As Integer = 20

    ''' <summary>
    ''' Script body placed inside AUtocompleteReestablecer_. It joins the hidden key and the visible
    ''' text with '|' so both are compared with the last accepted pair in one test. When they differ
    ''' it shows the configured no-match message, followed by the typed text, for the configured
    ''' number of milliseconds. Either way it then puts both inputs back to the last accepted pair,
    ''' so typed text that was not picked from the menu never stays in the field.
    ''' </summary>
    Protected Const REESTABLECER As String = "var H=document.getElementById('DROPDHID_[SUSTITUIRXID]')" & vbCrLf &
   "var T=document.getElementById('DROPDTXT_[SUSTITUIRXID]')" & vbCrLf &
   "if(H.value+'|'+T.value != OldV_[SUSTITUIRXID_EDITCONTROL]+'|'+OldT_[SUSTITUIRXID_EDITCONTROL]) {" & vbCrLf &
   " var msj=[SUSTITUIR_X_NOMATCH_MENSAJE] + ' ""' + T.value +'""';" & vbCrLf &
   " ShowPantallaMensaje(msj,'','info',[SUSTITUIR_X_TIME_NOMATCH_MENSAJE]);" & vbCrLf &
   " //T.focus();" & vbCrLf &
   " } " & vbCrLf &
   "T.value=OldT_[SUSTITUIRXID_EDITCONTROL]; H.value=OldV_[SUSTITUIRXID_EDITCONTROL];"


    ''' <summary>
    ''' Client template for autocomplete mode; CreateControls_Autocomplete replaces every bracketed
    ''' token in it. Typing calls source, which calls search; search runs the injected AJAX snippet,
    ''' which fills r, and turns r into the item list. Picking an item writes label and key into
    ''' both inputs and into OldT_/OldV_, then fires the hidden input's onchange, which carries the
    ''' calculation and change-tracking calls. Losing focus or change runs the restore step.
    ''' Backspace or Delete in an editable box clears the selection through select('',''), while
    ''' Backspace is blocked on a read-only box.
    ''' </summary>
    Public Const AUTOCOMPLETESCRIPT_CAMPOFORM As String = "$('#[SUSTITUIRXID_EDITCONTROL]').autocomplete({ " & vbCrLf &
                " source: function (request, callback) {" & vbCrLf &
                "    var searchParam = request.term; " & vbCrLf &
                "    AUtocompletesource_[SUSTITUIRXID](searchParam, callback); " & vbCrLf &
                "    }," & vbCrLf &
                "classes:{'ui-autocomplete':'agenda'}," & vbCrLf &
                "delay:[SUSTITUIRXDELAY]," & vbCrLf &
                "autoFocus:[SUSTITUIRXAUTOFOCUS]," & vbCrLf &
                "minLength:[SUSTITUIRXMINLENGTH]," & vbCrLf &
                "focus: function (event, ui) {event.preventDefault();}, " & vbCrLf &
                "select: function (event, ui) { " & vbCrLf &
                "    event.preventDefault();" & vbCrLf &
                "    AUtocompleteselect_[SUSTITUIRXID](ui.item.value, ui.item.label); " & vbCrLf &
                "}, " & vbCrLf &
                "change: function (event, ui) {" & vbCrLf &
                "    AUtocompletechange_[SUSTITUIRXID](ui,this.value);" & vbCrLf &
                "}," & vbCrLf &
                "create: function () {" & vbCrLf &
                "    $(this).data('ui-autocomplete')._renderMenu = function (ul, items) {" & vbCrLf &
                "           ShowLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
                "           var that = this;   " & vbCrLf &
                "           $.each( items, function( index, item ) { that._renderItemData( ul, item ); });" & vbCrLf &
                "           HideLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
                "       }   " & vbCrLf &
                "}" & vbCrLf &
                "}).data('ui-autocomplete')._renderItem = AutocompleteRender_[SUSTITUIRXID];" & vbCrLf &
                " function AUtocompletesource_[SUSTITUIRXID](query, callback) { " & vbCrLf &
                "   var myobj = AUtocompletesearch_[SUSTITUIRXID](query);" & vbCrLf &
                "   callback(myobj);" & vbCrLf &
                "}" & vbCrLf &
                " function AUtocompletesearch_[SUSTITUIRXID](query) { " & vbCrLf &
                "   //ShowLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
                "   var idvsesion=document.getElementById('HiddenCurrentValueFormXPage').value;" & vbCrLf &
                "   var r; [SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION];" & vbCrLf &
                "   var myobj = eval('(' + r + ')');" & vbCrLf &
                "   //HideLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
                "   return myobj;" & vbCrLf &
                "}" & vbCrLf &
                " function AUtocompletechange_[SUSTITUIRXID](ui,query) { AUtocompleteReestablecer_[SUSTITUIRXID]();}" & vbCrLf &
                " function AUtocompleteselect_[SUSTITUIRXID](value,label) { " & vbCrLf &
                "  var H=document.getElementById('DROPDHID_[SUSTITUIRXID]');" & vbCrLf &
                "  var T=document.getElementById('DROPDTXT_[SUSTITUIRXID]');" & vbCrLf &
                "  T.value = label; H.value = value; OldT_[SUSTITUIRXID_EDITCONTROL]=label; OldV_[SUSTITUIRXID_EDITCONTROL]=value;" & vbCrLf &
                "  if(H.onchange) {H.onchange();}" & vbCrLf &
                "}" & vbCrLf &
                " function AUtocompleteReestablecer_[SUSTITUIRXID]() { [SUSTITUIRXREESTABLECER] }" & vbCrLf &
                " function AutocompleteRender_[SUSTITUIRXID](ul,item) { " & vbCrLf &
                 "   if(item.active) {  var parate=0 ;} " & vbCrLf &
                 "   else {  var parate=0 ;} " & vbCrLf &
                "   return $('<li>').append($('<div>').addClass('PWAutocompleteItem').addClass(item.active?'active':'error').addClass(item.exist?'exist':'').text(item.label)).appendTo(ul);" & vbCrLf &
                "" & vbCrLf &
                "}" & vbCrLf &
                " var AutocompleteErrorTimeOut_[SUSTITUIRXID]=null; " & vbCrLf &
                " var OldT_[SUSTITUIRXID_EDITCONTROL] = document.getElementById('DROPDTXT_[SUSTITUIRXID]').value; " & vbCrLf &
                " var OldV_[SUSTITUIRXID_EDITCONTROL] = document.getElementById('DROPDHID_[SUSTITUIRXID]').value; " & vbCrLf &
                " $('#[SUSTITUIRXID_EDITCONTROL]').focusout(function(){AUtocompleteReestablecer_[SUSTITUIRXID]();})" & vbCrLf &
                 " $('#[SUSTITUIRXID_EDITCONTROL]').keydown(function(ev){if(this.readOnly)if(ev.keyCode==8) ev.preventDefault();})" & vbCrLf &
                " $('#[SUSTITUIRXID_EDITCONTROL]').keyup(function(ev){if(this.readOnly){if(ev.keyCode==8){ev.preventDefault();}}else if(ev.keyCode==8||ev.keyCode==46){AUtocompleteselect_[SUSTITUIRXID]('','');}})" & vbCrLf &
                "[SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION_DEFINITION]" & vbCrLf &
                "[SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION_DEFINITION]"


    ''' <summary>
    ''' Hidden server button, created only when the field triggers a calculation that the async path
    ''' does not handle; otherwise it stays Nothing and AddControls_Generico skips it.
    ''' </summary>
    Protected ButtonCalc As Button = Nothing
    ''' <summary>
    ''' The hidden input holds the selected key (several keys in multiple mode), the text box shows
    ''' the label, and the span wraps text box and caret and acts as the dropdown toggle. Client
    ''' code finds them by the DROPDHID_, DROPDTXT_ and DROPDTXTDDTGL_ ID prefixes set in
    ''' CreateControls.
    ''' </summary>
    Protected ValueControl As New HtmlInputHidden, TextControlContainer As New HtmlGenericControl("span"), TextControl As New HtmlInputText
    ''' <summary>
    ''' UlList is filled by the field type with li elements whose value attribute is the item key;
    ''' FindListItemXValue searches it, and ULListContainer gets the dropdown-menu class.
    ''' </summary>
    Protected ULListContainer As New HtmlGenericControl("div"), UlList As New HtmlGenericControl("ul")
    ''' <summary>
    ''' Holds the autocomplete script control; CreateControls_Autocomplete replaces it on each call.
    ''' </summary>
    Protected DivScripts As New HtmlGenericControl("div")
    ''' <summary>
    ''' Items keyed by item key with cCatalogItem values; Nothing until CargarCombo runs in list
    ''' mode, and AsignarValor returns False while it is still Nothing.
    ''' </summary>
    Protected pItems As Collection = Nothing
    ''' <summary>
    ''' Control for the parent field, created lazily in CreateControls; the visibility, read-only
    ''' and required-field changes are passed on to it.
    ''' </summary>
    Protected pComboPadre As cControlCampoComboPadre_DropDownList = Nothing

    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

#Region "Propiedades Comunes Autocomplete"
    ''' <summary>
    ''' Returns the base DatoProceso as cDatoProcesoCombo; the conversion happens at run time, so
    ''' field data of another type fails here.
    ''' </summary>
    Protected ReadOnly Property DatoCombo() As cDatoProcesoCombo
        Get
            Return DatoProceso
        End Get
    End Property
    Protected ReadOnly Property CampoCombo() As cCatalogProcesoCampo_Combo
        Get
            Return CampoFormulario
        End Get
    End Property
    Protected ReadOnly Property VistaEnArbol() As Boolean
        Get
            Return CampoCombo.Tipo.VistaEnArbol
        End Get
    End Property

    Protected Overridable ReadOnly Property Multiple() As Boolean
        Get
            Return CampoCombo.Tipo.Multiple
        End Get
    End Property
    Protected Overridable ReadOnly Property Autocomplete() As Boolean
        Get
            Return CampoCombo.Tipo.Autocomplete
        End Get
    End Property

    ''' <summary>
    ''' The texts and numbers below come from the field type's advanced properties by key, with the
    ''' given defaults when the key is absent; the no-match text is also passed through
    ''' MiCom.GetWord before being written into the script.
    ''' </summary>
    Public ReadOnly Property Autocomplete_NotMatchTxt() As String
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorStrXClave("autocomplete_notmatchtxt", MiCom, "¬Valor no encontrado")
        End Get
    End Property
    Public ReadOnly Property Autocomplete_NotMatchTxt_msjTime() As Integer
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorIntXClave("autocomplete_notmatchtxt_msjtime", MiCom, 3000)
        End Get
    End Property

    Public ReadOnly Property Autocomplete_CleanTxt() As String
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorStrXClave("autocomplete_clean_txt", MiCom, "¬Eliminar")
        End Get
    End Property
    Public ReadOnly Property Autocomplete_CancelTxt() As String
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorStrXClave("autocomplete_cancel_txt", MiCom, "¬Cancelar")
        End Get
    End Property
    Public ReadOnly Property Autocomplete_EditTxt() As String
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorStrXClave("autocomplete_edit_txt", MiCom, "¬Editar para búsqueda")
        End Get
    End Property
    ''' <summary>
    ''' Defaults feed the jQuery UI options: 500 ms delay before searching, a search only from 3
    ''' typed characters, and the first menu item focused automatically.
    ''' </summary>
    Public ReadOnly Property Autocomplete_Delay() As Integer
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorIntXClave("autocomplete_delay", MiCom, 500)
        End Get
    End Property
    Public ReadOnly Property Autocomplete_MinLength() As Integer
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorIntXClave("autocomplete_minlength", MiCom, 3)
        End Get
    End Property
    Public ReadOnly Property Autocomplete_Autofocus() As Boolean
        Get
            Return CampoCombo.Tipo.PropiedadesAvanzadas__.ValorBoolXClave("autocomplete_autofocus", MiCom, True)
        End Get
    End Property

    Protected ReadOnly Property VistaConAgrupaciones() As Boolean
        Get
            Return CampoCombo.Tipo.VistaConAgrupaciones
        End Get
    End Property
    ''' <summary>
    ''' Builds the call that the search function runs. It posts a JSON object to the
    ''' autocompleteUiListDD web method with the typed query, form name, record id, field name, and
    ''' the session value read from HiddenCurrentValueFormXPage. With async set to false the browser
    ''' waits for the reply, so success has assigned r before search evaluates it. The
    ''' [SUSTITUIR_X_...] tokens in this text are only replaced because CreateControls_Autocomplete
    ''' inserts the snippet before it substitutes those tokens.
    ''' </summary>
    Protected Overridable ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION() As String
        Get
            Dim SOJ As String = String.Empty
            Dim OBJDATA As String = " var ParamAux = {query:query,nbForm:[SUSTITUIR_X_NOMBREFORMULARIO],IdValue:[SUSTITUIR_X_ID],IdVsesion:idvsesion,nbcampo:[SUSTITUIR_X_NBCAMPO]};" & vbCrLf &
                " var ParamJson = JSON.stringify(ParamAux);" & vbCrLf
            SOJ = "  $.ajax({ " & vbCrLf &
                 "      type: ""POST"", " & vbCrLf &
                 "      url: cUtilUrlPathName + ""/ws/ajxtool.asmx/autocompleteUiListDD"", " & vbCrLf &
                 "      contentType :  ""application/json; charset=utf-8"", " & vbCrLf &
                 "      data : ParamJson, " & vbCrLf &
                 "      async: false, " & vbCrLf &
                 "      //timeout: 15000," & vbCrLf &
                 "      dataType : ""json"" ," & vbCrLf &
                 "      success: function(res) { r=Resd(res); }," & vbCrLf &
                 "      error: function(xhr) { TrataErrAjax('AJ123', xhr);/*alert('Error en ajax [autocompleteUiListDD]:' + xhr.status + ' ' + xhr.responseText);*/ } " & vbCrLf &
                 " })"
            SOJ = OBJDATA & SOJ
            Return SOJ
        End Get
    End Property
    ''' <summary>
    ''' Overridable hooks for subclasses; here they return empty strings, so their tokens drop out
    ''' of the script.
    ''' </summary>
    Protected Overridable ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION() As String
        Get
            Dim SOJ As String = String.Empty
            Return SOJ
        End Get
    End Property

    Protected Overridable ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION_DEFINITION() As String
        Get
            Dim SOJ As String = String.Empty
            Return SOJ
        End Get
    End Property
    Protected Overridable ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION_DEFINITION() As String
        Get
            Dim SOJ As String = String.Empty
            Return SOJ
        End Get
    End Property
#End Region

#Region "Implementacion Abstractos"
    ''' <summary>
    ''' After the base adds the control for a grid, it copies Contenedor's width and min-width onto
    ''' the cell control; that control must be an HtmlControl or a WebControl for the casts to
    ''' succeed.
    ''' </summary>
    Public Overrides Sub AddControls_ParaGrid(ByRef Ctrl As System.Web.UI.Control, ByVal SoloLectura As Boolean)
        MyBase.AddControls_ParaGrid(Ctrl, SoloLectura)
        Dim widthStyle As String = Contenedor.Style("width")
        Dim MinWidthstyle As String = Contenedor.Style("min-width")
        If TypeOf Ctrl Is HtmlControl Then
            CType(Ctrl, HtmlControl).Style("width") = widthStyle
            CType(Ctrl, HtmlControl).Style("min-width") = MinWidthstyle
        Else
            CType(Ctrl, WebControl).Style("width") = widthStyle
            CType(Ctrl, WebControl).Style("min-width") = MinWidthstyle
        End If
    End Sub

    ''' <summary>
    ''' Order matters. CreateControls fills the inner controls, and DimensionarControl sizes them.
    ''' The parent combo is then added to Ctrl before this control so it appears first, followed by
    ''' the label. Contenedor is then cleared and refilled so that repeated calls do not duplicate
    ''' its children.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True,
                                              Optional ByVal TopBase As Integer = 0, Optional ByVal leftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)
            DimensionarControl()
            ' The parent is added only when the field has a parent field and CreateControls
            ' actually built the parent control.
            If CampoFormulario.CampoPadre IsNot Nothing And pComboPadre IsNot Nothing Then
                pComboPadre.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)
            End If
            If IncluirLabel Then pAuxAddControl(Ctrl, fAux_CrearLabel(Posicionar, TopBase, leftBase, EsVisible))
            Contenedor.Controls.Clear()
            Contenedor.ID = "CONT_" & Me.NombreControlUnico
            Contenedor.Style.Item("vertical-align") = "top"
            Contenedor.Style.Item("white-space") = "nowrap"
            Contenedor.Attributes("class") = " PWDropdownList dropdown " & Me.CampoFormulario.cssClass_Modif
            pAuxAddControl(Ctrl, Contenedor)
            pAuxAddControl(Contenedor, TextControlContainer)
            pAuxAddControl(Contenedor, ValueControl)
            pAuxAddControl(Contenedor, ULListContainer)
            pAuxAddControl(Contenedor, DivScripts)
            ' Without absolute positioning, and outside the responsive layout, a line break keeps
            ' the next field below this one.
            If Not Posicionar And Me.ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.Responsive Then fAux_SaltoLinea(Ctrl)
            If ButtonCalc IsNot Nothing Then
                pAuxAddControl(Ctrl, ButtonCalc)
            End If

            If CampoFormulario IsNot Nothing Then
                ' Records the unique control name on the field for use by its AJAX JavaScript.
                CampoFormulario.AjaxJSInfoNombreControl = NombreControlUnico
            End If
        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises are ignored; any other
            ' exception gets this method and control name added through AddInfo2Exception.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoCombo_DropDownList.AddControls[" & NombreControl & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Fixed layout: for a ControlWidth of 150 the span gets 150px and the text box 130px, leaving
    ''' room for the caret.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        TextControlContainer.Style.Item("width") = ControlWidth.ToString & "px"
        TextControl.Style.Item("width") = (ControlWidth - Ancho_Caret).ToString & "px"
        ULListContainer.Style.Item("min-width") = "95%"
    End Sub

    Public Overrides Sub DimensionarControl()
        If MiFormulario.PA_Responsive Then
            DimensionarControl_Responsive()
        Else
            DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        ' Responsive layout lets the base helper size the span, and the text box fills it.
        pDimensionarControl_Responsive_AUX(TextControlContainer)
        TextControl.Style("width") = "100%"
        TextControl.Style("margin-Right") = "-10px"

    End Sub

    ''' <summary>
    ''' In a grid the caret width is subtracted only when the control is editable. For ControlWidth
    ''' 120 that gives a 120px span, a 100px text box (120px when not editable), a 120px list and a
    ''' 122px Contenedor.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ParaGrid()
        If Me.MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
            DimensionarControl_Responsive()
        Else
            Me.TextControlContainer.Style.Item("min-width") = ControlWidth.ToString() & "px"
            Me.TextControlContainer.Style.Item("width") = Me.TextControlContainer.Style.Item("min-width")

            Me.TextControl.Style.Item("min-width") = (ControlWidth - IIf(Me.Editable, Ancho_Caret, 0)).ToString() & "px"
            Me.TextControl.Style.Item("width") = Me.TextControl.Style.Item("min-width")

            Me.ULListContainer.Style.Item("min-width") = ControlWidth.ToString() & "px"

            Me.Contenedor.Style.Item("min-width") = (ControlWidth + 2).ToString() & "px"
            Me.Contenedor.Style.Item("width") = (ControlWidth + 2).ToString() & "px"
        End If
    End Sub

    ''' <summary>
    ''' Rule editing sets the creation mode first, then adds without positioning or label, and drops
    ''' the top alignment set by AddControls_Generico.
    ''' </summary>
    Public Overrides Sub AddControls_ParaReglas(ByRef Ctrl As System.Web.UI.Control, ByVal SoloLectura As Boolean)
        pModoCreacion = eModoCreacionControl.Edicion_de_Reglas
        AddControls_Generico(Ctrl, SoloLectura, False, False) ' Posicionar_=False, IncluirLabel_=False
        Contenedor.Style.Remove("vertical-align")
    End Sub

    ''' <summary>
    ''' Reloads the list and the value, then keeps the parent in step. The parent's key is derived
    ''' from the child's current key by ObtenerIdPadre, and the parent is rebuilt with the options
    ''' stored by GuardaUltimasOpciones.
    ''' </summary>
    Public Overrides Sub RefreshControls(ByVal RecargarDatos As Boolean)

        CargarCombo()
        AsignarValor()
        If pComboPadre IsNot Nothing Then
            pComboPadre.MiValor = pCampoFormulario.Tipo.ObtenerIdPadre(ValueControl.Value)
            pComboPadre.ValueControl.Value = pComboPadre.MiValor
            pComboPadre.CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If
    End Sub

    Public ReadOnly Property EsComboAbierto() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The options are stored first so that RefreshControls can rebuild with them later. Only the
    ''' two combo field kinds are built, and autocomplete fields take their own path and return. For
    ''' the list path the items are loaded before the value is assigned, because AsignarValor needs
    ''' pItems.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True,
                                        Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            If Me.pCampoFormulario Is Nothing Then Exit Sub
            Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If Me.pCampoFormulario.Tipo.TipoCampo <> eTipoCampoformulario.Combo_desplegable And Me.pCampoFormulario.Tipo.TipoCampo <> eTipoCampoformulario.Combo_popup Then Exit Sub
            ' The parent control is created once, sharing container, form and forced read-only
            ' setting; its starting key is derived from this field's current data when that data
            ' is not null.
            If CampoFormulario.CampoPadre IsNot Nothing Then
                If pComboPadre Is Nothing Then
                    pComboPadre = New cControlCampoComboPadre_DropDownList(pPag, Me)
                    pComboPadre.MiControlFormularioContenedor = MiControlFormularioContenedor
                    pComboPadre.ForzarSiempreSoloLectura = ForzarSiempreSoloLectura
                    pComboPadre.CampoFormulario = CampoFormulario.CampoPadre
                    pComboPadre.NombreControl = CampoFormulario.CampoPadre.Nombre
                    pComboPadre.DatoProceso = Nothing
                    pComboPadre.CampoContenedor = CampoContenedor
                    If Not DatoProceso.IsNull Then
                        pComboPadre.MiValor = pCampoFormulario.Tipo.ObtenerIdPadre(DatoProceso.ObjValor.ToString)
                    End If
                End If
                pComboPadre.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            End If
            If Autocomplete Then
                CreateControls_Autocomplete(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
                Exit Sub
            End If

            CargarCombo()

            TextControlContainer.Controls.Clear()
            TextControlContainer.ID = "DROPDTXTDDTGL_" & NombreControlUnico


            TextControlContainer.Attributes("class") = " dropdown-toggle " & cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable)

            TextControl.ID = "DROPDTXT_" & NombreControlUnico
            ' In list mode the text cannot be typed into; a value is chosen only from the menu.
            TextControl.Attributes("readonly") = "true"
            TextControl.EnableViewState = False
            TextControl.Attributes("class") = " PWDDtextbox "
            TextControlContainer.Controls.Add(TextControl)
            ValueControl.ID = "DROPDHID_" & NombreControlUnico
            TextControlContainer.Controls.Add(cUtilMisc.Util_CrearCaret())


            ' Only an editable control gets data-toggle, so the menu opens only when editing is
            ' allowed. In multiple mode a click adds 'open' to the text box's grandparent, which
            ' is Contenedor once AddControls_Generico has nested them, so the menu stays open for
            ' several picks.
            If Editable Then
                TextControlContainer.Attributes("data-toggle") = "dropdown"
                If Multiple Then
                    TextControl.Attributes("onclick") = "javascript:this.parentElement.parentElement.classList.add('open');"
                End If
            Else
                TextControlContainer.Attributes("data-toggle") = String.Empty
            End If

            If Multiple Then
                TextControl.Style.Item("padding-right") = "20px"
            End If

            AsignarValor()
            ' Absolute placement adds the stored bases: ControlLeft 40 with LeftBase 10 gives left
            ' 50px.
            If pPosicionar Then

                Me.Contenedor.Style.Item("position") = "absolute"

                Me.Contenedor.Style.Item("left") = (Me.ControlLeft + pLeftBase).ToString & "px"
                Me.Contenedor.Style.Item("top") = (Me.ControlTop + pTopBase).ToString & "px"
            End If

            Dim Calculable As Boolean = False
            ' When async calculation applies, its call is appended to the hidden input's onchange
            ' only if not already there, so rebuilding does not repeat it. Setting Calculable also
            ' suppresses the hidden calculation button.
            If cUtilMisc.Habilitado_CalculosAsincronos(Me.MiCom, pPag) Then
                If CampoFormulario.DisparaCalculo_Asincrono Then
                    Dim CallAsincrono As String = onchanche_jsCode_DispararCalculoAsincrono_()
                    If ValueControl.Attributes("onchange") Is Nothing OrElse Not ValueControl.Attributes("onchange").Contains(" " & CallAsincrono) Then
                        ValueControl.Attributes("onchange") &= " " & CallAsincrono
                    End If
                    Calculable = True
                End If
            End If
            ' Otherwise a hidden button is created, and an EjecutaCalculo call is appended to
            ' onchange once; the server Click handler is attached only when the control is
            ' editable.
            If CampoFormulario.ProvocaCalculo And Not Calculable Then
                ButtonCalc = New Button
                ButtonCalc.Style.Item("display") = "none"
                ButtonCalc.ID = "COMBOBTNCALC_" & NombreControlUnico
                If Editable Then
                    Dim CallEjecutaCalculo As String = ValueControl.Attributes("onchange")
                    If CallEjecutaCalculo Is Nothing OrElse Not CallEjecutaCalculo.Contains(" EjecutaCalculo('" & NombreControlUnico & "');") Then
                        ValueControl.Attributes("onchange") &= " EjecutaCalculo('" & NombreControlUnico & "');"
                    End If
                    AddHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
                End If
            End If

            AniadirControlDeCambios()
            AddPlaceHolder(TextControl)
            CambiarModoVisible(EsVisible)
            TabularconEnter()
        Catch ex As Exception
            Dim TrataGuardarError As Boolean = False
            Me.MiCom.TrataError("Error en: cControlCampoCombo_dropdownlist.CreateControls: " & NombreControl, "", "", TrataGuardarError)
        End Try
    End Sub
    ''' <summary>
    ''' Autocomplete build: the text box is editable only when Editable, no list is rendered, and
    ''' the script is produced from the template by string replacement.
    ''' </summary>
    Public Overridable Sub CreateControls_Autocomplete(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True,
                                        Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        CargarCombo()
        Contenedor.ID = "CONT_" & NombreControlUnico
        TextControlContainer.Controls.Clear()
        TextControlContainer.ID = "DROPDTXTDDTGL_" & NombreControlUnico

        TextControlContainer.Attributes("class") = " dropdown-toggle " & cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable)

        TextControl.ID = "DROPDTXT_" & NombreControlUnico
        If Editable Then
            TextControl.Attributes.Remove("readonly")
        Else
            ' The attribute value is the text of True, which still makes the input read-only.
            TextControl.Attributes("readonly") = True
        End If
        TextControl.EnableViewState = False
        TextControl.Attributes("class") = " PWDDtextbox  PWAutocomplete "
        TextControlContainer.Controls.Add(TextControl)
        ValueControl.ID = "DROPDHID_" & NombreControlUnico

        Dim javascriptCode As String
        javascriptCode = Me.AUTOCOMPLETESCRIPT_CAMPOFORM
        ' The AJAX snippet and the restore script go in first because they contain tokens that the
        ' later replacements fill.
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXSI_SELECTEDKO]", String.Empty)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXREESTABLECER]", REESTABLECER)
        ' The closing bracket keeps [SUSTITUIRXID] distinct from [SUSTITUIRXID_EDITCONTROL].
        ' Function names get the unique control name, while OldT_/OldV_ get the text box ID
        ' (DROPDTXT_ plus that name).
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXID]", NombreControlUnico)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXID_EDITCONTROL]", TextControl.ID)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXID_TOOLTIPCONTROL]", TextControl.ID)

        ' Text values are turned into JavaScript string literals quoted with '; the numeric
        ' settings below are inserted as bare numbers.
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_NOMBREFORMULARIO]", cUtilCadena.Str2JavascriptParametro(MiFormulario.Nombre, "'"))
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_ID]", cUtilCadena.Str2JavascriptParametro(MiFormulario.IdRegistroDatos, "'"))
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_NBCAMPO]", cUtilCadena.Str2JavascriptParametro(CampoFormulario.Nombre, "'"))
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_NOMATCH_MENSAJE]", cUtilCadena.Str2JavascriptParametro(MiCom.GetWord(Me.Autocomplete_NotMatchTxt), "'"))
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_TIME_NOMATCH_MENSAJE]", Me.Autocomplete_NotMatchTxt_msjTime)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXDELAY]", Me.Autocomplete_Delay)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXAUTOFOCUS]", IIf(Me.Autocomplete_Autofocus, "true", "false"))
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXMINLENGTH]", Me.Autocomplete_MinLength)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION_DEFINITION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION_DEFINITION)
        javascriptCode = javascriptCode.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION_DEFINITION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION_DEFINITION)

        ' The container ID lets ShowLoadField and HideLoadField mark the field while the menu
        ' renders.
        javascriptCode = javascriptCode.Replace("[SUSTITUIR_X_ID_CONTENEDOR]", Contenedor.ID)


        ' A script with the same ID from an earlier call is removed first, so only one copy is
        ' emitted.
        Dim myCtrl As Control = Me.DivScripts.FindControl("Autocomplete_" & Me.NombreControlUnico)
        If myCtrl IsNot Nothing Then Me.DivScripts.Controls.Remove(myCtrl)

        Me.DivScripts.Controls.Add(cUtilMisc.fAux_Script(javascriptCode, "Autocomplete_" & Me.NombreControlUnico))

        AsignarValor()
        If pPosicionar Then

            Me.Contenedor.Style.Item("position") = "absolute"

            Me.Contenedor.Style.Item("left") = (Me.ControlLeft + pLeftBase).ToString & "px"
            Me.Contenedor.Style.Item("top") = (Me.ControlTop + pTopBase).ToString & "px"
        End If

        Dim CampoCalculable As Boolean = False
        If cUtilMisc.Habilitado_CalculosAsincronos(Me.MiCom, pPag) Then
            ' Here the async calculation call is appended without checking for an earlier copy.
            If CampoFormulario.DisparaCalculo_Asincrono("") Then
                ValueControl.Attributes("onchange") &= " " & onchanche_jsCode_DispararCalculoAsincrono_()
                CampoCalculable = True
            End If
        End If

        If CampoFormulario.ProvocaCalculo And Not CampoCalculable Then
            ButtonCalc = New Button
            ButtonCalc.Style.Item("display") = "none"
            ButtonCalc.ID = "COMBOBTNCALC_" & NombreControlUnico
            If Editable Then
                Dim CallEjecutaCalculo As String = ValueControl.Attributes("onchange")

                If CallEjecutaCalculo Is Nothing OrElse Not CallEjecutaCalculo.Contains(" EjecutaCalculo('" & NombreControlUnico & "');") Then
                    ValueControl.Attributes("onchange") &= " EjecutaCalculo('" & NombreControlUnico & "');"
                End If
                AddHandler ButtonCalc.Click, AddressOf EjecutaCalculo_Event
            End If
        End If
        AniadirControlDeCambios()
        AddPlaceHolder(TextControl)
        CambiarModoVisible(EsVisible)
        TabularconEnter()
    End Sub


    ''' <summary>
    ''' In autocomplete mode only the list ID is set; items arrive through AJAX and pItems is left
    ''' as it was. Otherwise items are fetched with a forced refresh and rendered.
    ''' </summary>
    Public Overridable Sub CargarCombo()
        UlList.ID = "DROPD_" & Me.NombreControlUnico
        If Autocomplete Then
        Else
            pItems = pItemsCombo(True)
            CargarCombo(pItems, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Only when change checking is on and the touch hidden field exists does every change of the
    ''' hidden value set that field to '1'.
    ''' </summary>
    Public Overrides Sub AniadirControlDeCambios()
        If Not ComprobarCambiosAntesDeSalir Then Exit Sub
        If Ref2HiddenControlTouch Is Nothing Then Exit Sub
        ValueControl.Attributes("onchange") &= " document.getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"
    End Sub
    ''' <summary>
    ''' An empty hidden value clears the data. In multiple mode leading and trailing ';' are
    ''' trimmed, so "3;7;" is stored as "3;7". The method always reports success.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        If ValueControl.Value = String.Empty Then

            DatoProceso.ObjValor = Nothing

        ElseIf Multiple Then
            pDatoProceso.ObjValor = ValueControl.Value.Trim(";")
        Else
            pDatoProceso.ObjValor = ValueControl.Value
        End If
        Return True
    End Function
#End Region


#Region "Item del combo"
    ''' <summary>
    ''' Never returns Nothing; a missing item set becomes an empty collection.
    ''' </summary>
    Protected Overridable Function pItemsCombo(ByVal ForzarRefresco As Boolean) As Collection
        Dim SOJ As Collection = CampoCombo.GetItems(ForzarRefresco)
        If SOJ Is Nothing Then
            SOJ = New Collection
        End If
        Return SOJ
    End Function
    Protected ReadOnly Property pItemsCargados() As Boolean
        Get
            If CampoCombo IsNot Nothing AndAlso CampoCombo.Tipo IsNot Nothing Then
                Return CampoCombo.Tipo.ItemsCargados
            Else
                Return False
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' ViewState-related exceptions are ignored; any other exception is thrown again.
    ''' </summary>
    Protected Overrides Sub pAuxAddControl(ByVal Contenedor As System.Web.UI.Control, ByVal Control As System.Web.UI.Control)
        Try
            MyBase.pAuxAddControl(Contenedor, Control)
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then Throw ex
        End Try

    End Sub
    ReadOnly Property SelectedValue() As String
        Get
            Return ValueControl.Value
        End Get
    End Property
    ''' <summary>
    ''' The items come from the current field data: all of the type's ComboItems when the data is
    ''' null, otherwise the items the type gives for that value.
    ''' </summary>
    Public Sub CargarcomboXValorCampo(ByVal ValorCampoHijo As String, Optional ByVal Cargainicial As Boolean = True)
        Dim itemsXvalorCampo As Collection = Nothing
        If DatoProceso.IsNull Then
            itemsXvalorCampo = pCampoFormulario.Tipo.ComboItems
        Else
            itemsXvalorCampo = pCampoFormulario.Tipo.ObtenerComboItemsXValor(DatoProceso.ObjValor.ToString)
        End If
        Me.CargarCombo(itemsXvalorCampo, False, Cargainicial)
    End Sub

    ''' <summary>
    ''' Only for fields with a parent. An empty parent value yields an empty collection, which
    ''' clears the list; otherwise the list shows the items belonging to that parent key.
    ''' </summary>
    Public Overridable Sub CargarcomboXValorCampoPadre(ByVal ValorCampoPadre As String, Optional ByVal SeleccionarSiUnico As Boolean = False, Optional ByVal Cargainicial As Boolean = True)
        If Me.CampoFormulario.CampoPadre Is Nothing Then Exit Sub

        Dim itemsXvalorCampo As Collection = Nothing
        If cUtilCadena.IsNull(ValorCampoPadre) Then
            itemsXvalorCampo = New Collection
        Else
            itemsXvalorCampo = pCampoFormulario.Tipo.ObtenerComboItemsXValorPadre(ValorCampoPadre)
        End If
        Me.CargarCombo(itemsXvalorCampo, SeleccionarSiUnico, Cargainicial)
    End Sub

    ''' <summary>
    ''' A Nothing collection leaves the current list untouched, and autocomplete mode renders
    ''' nothing. The containers are cleared and UlList re-added before the field type writes li
    ''' elements, and it receives the current hidden value so it can mark the match.
    ''' </summary>
    Protected Sub CargarCombo(ByVal Items As Collection, Optional ByVal SeleccionarSiUnico As Boolean = False, Optional ByVal Cargainicial As Boolean = True)
        Try
            If Items Is Nothing Then Exit Sub
            If Autocomplete Then Exit Sub
            ULListContainer.Controls.Clear()
            UlList.Controls.Clear()

            ULListContainer.Controls.Add(UlList)
            ULListContainer.Attributes("class") = " dropdown-menu "

            CampoFormulario.Tipo.CargarComboHTML(Items, UlList, NombreControlUnico, ValueControl.Value)
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoCombo_DropDownList.CargarCombo[" & NombreControl & "]")
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' A tree view needs the recursive search because item li elements sit inside nested lists.
    ''' </summary>
    Protected Function FindListItemXValue(ByVal Key As String) As HtmlGenericControl
        If VistaEnArbol Then
            Return FindListItemXValue_Arbol(UlList, Key)
        Else
            Return FindListItemXValue_Lista(Key)
        End If
    End Function

    ''' <summary>
    ''' Flat search over the direct children of UlList, each of which must be an HtmlGenericControl;
    ''' it returns the first li whose value attribute equals Key, or Nothing.
    ''' </summary>
    Protected Function FindListItemXValue_Lista(ByVal Key As String) As HtmlGenericControl

        For Each oLi As HtmlGenericControl In UlList.Controls
            If oLi.Attributes("value") = Key Then Return oLi
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search at any depth, returning the first li whose value attribute matches;
    ''' non-HTML controls are not matched but their children are still searched.
    ''' </summary>
    Protected Function FindListItemXValue_Arbol(ByVal aParenControl As Control, ByVal Key As String) As HtmlGenericControl
        For Each AParamControl As Control In aParenControl.Controls
            If TypeOf AParamControl Is HtmlControl Then
                Dim aParenHTMLControl As HtmlControl = AParamControl
                If aParenHTMLControl.TagName = "li" AndAlso aParenHTMLControl.Attributes("value") = Key Then Return AParamControl
            End If
            Dim ret As HtmlGenericControl = FindListItemXValue_Arbol(AParamControl, Key)
            If ret IsNot Nothing Then Return ret
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Autocomplete and multiple modes have their own paths. In single mode the key comes from the
    ''' data, or, with no data object, from the field default. Null data counts as a valid empty
    ''' choice. A key found in the list marks its li selected and opens its tree ancestors; a key
    ''' not found clears the data. With items 5 and 7, data "5" gives hidden "5" and item 5's label,
    ''' while data "9" leaves data Nothing, hidden "" and empty text.
    ''' </summary>
    Public Overloads Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        If Me.Autocomplete Then
            Return AsignarValor_Autocomplete(Mensaje)
        ElseIf Me.Multiple Then
            Return AsignarValor_Multiple(Mensaje)
        End If
        If pItems Is Nothing Then Return False 'Cargamos antes si no existe
        Dim Key As String = String.Empty
        Dim AsignacionRealizada As Boolean = False
        Dim KeyField As String = pCampoFormulario.ColumnName
        If pDatoProceso IsNot Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                Key = String.Empty
                AsignacionRealizada = True
            Else
                Key = pDatoProceso.ObjValor.ToString
            End If
        ElseIf (Not cUtilCadena.IsNull(pCampoFormulario.ValorXdefecto) Or pCampoFormulario.ValorXdefecto IsNot Nothing) Then
            Key = pCampoFormulario.ValorXdefecto
        End If

        Dim Li As HtmlGenericControl = FindListItemXValue(Key)
        If Li IsNot Nothing Then
            Li.Attributes("class") = cAppCSS.AddClass(Li.Attributes("class"), " selected ")
            pDesplegarPadres(Li)
            AsignacionRealizada = True
        End If

        If Not AsignacionRealizada Then
            KeyField = Me.NombreCampoDatos
            Key = String.Empty
            If pDatoProceso IsNot Nothing Then pDatoProceso.ObjValor = Nothing

        End If
        ' With no data object the hidden input gets the default key; otherwise it mirrors the
        ' data, which may just have been cleared.
        If pDatoProceso Is Nothing Then
            ValueControl.Value = Key
        ElseIf pDatoProceso.ObjValor Is Nothing Then
            ValueControl.Value = ""

        Else
            ValueControl.Value = pDatoProceso.ObjValor
        End If

        If pItems.Contains(Key) Then
            Dim MiTxt As String = String.Empty
            Dim ImgUrl As String = String.Empty
            ' The item name is split into display text and an icon ID, and when an icon is present
            ' it becomes the text box background.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, CType(pItems.Item(Key), cCatalogItem).Nombre, ImgUrl, MiTxt)

            TextControl.Value = MiTxt
            If Not cUtilCadena.IsNull(ImgUrl) Then
                TextControl.Attributes("class") &= " icon "
                TextControl.Style("background-image") = "url(" & cAppIco.UrlIcoXId(ImgUrl, MiCom) & ")"
            End If

        Else
            TextControl.Value = String.Empty
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stored keys are split on ','. Each one found in the list gets its li class set to " selected
    ''' ", and the text of its first anchor is collected. Keys 2 and 4 with anchors "Red" and "Blue"
    ''' give the text "Red;Blue". Keys missing from the list are skipped.
    ''' </summary>
    Public Overridable Function AsignarValor_Multiple(ByRef Mensaje As String) As Boolean


        ValueControl.Value = DatoCombo.ObjValor
        Dim MisValores() As String = ValueControl.Value.Split(",")
        Dim Nombres As String = String.Empty
        If MisValores.Length = 0 Then Return True

        For Each MiValue As String In MisValores
            If cUtilCadena.IsNull(MiValue) Then Continue For
            Dim oLi As HtmlGenericControl = FindListItemXValue(MiValue)
            If oLi Is Nothing Then Continue For
            oLi.Attributes("class") = " selected "
            For Each oSpanChild As Object In oLi.Controls
                If TypeOf (oSpanChild) Is HtmlAnchor Then
                    Nombres &= CType(oSpanChild, HtmlAnchor).InnerText & ";"
                    Exit For
                End If
            Next
        Next

        TextControl.Value = Nombres.Trim(";")
        Return True

    End Function

    ''' <summary>
    ''' The label comes from the field type's lookup for the stored key rather than from pItems,
    ''' then gets the same icon split as the list mode.
    ''' </summary>
    Public Overridable Function AsignarValor_Autocomplete(ByRef Mensaje As String) As Boolean


        ValueControl.Value = DatoCombo.ObjValor
        Dim Valor As String = CampoCombo.Tipo.ObtenerTextoItemXValor(DatoCombo.ObjValor)

        Dim MiLabel As String = String.Empty

        Dim ImgUrl As String = String.Empty
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, Valor, ImgUrl, MiLabel)

        TextControl.Value = MiLabel
        If Not cUtilCadena.IsNull(ImgUrl) Then
            TextControl.Attributes("class") &= " icon "
            TextControl.Style("background-image") = "url(" & cAppIco.UrlIcoXId(ImgUrl, MiCom) & ")"
        End If

        Return True
    End Function

    ''' <summary>
    ''' In the tree markup a nested item's owning li sits three levels above it. While that ancestor
    ''' is an li whose key is in pItems, its item is marked Open, its PWArbolOculto class is
    ''' removed, and the walk repeats upward. Any exception, such as an ancestor of another control
    ''' type, silently stops the walk.
    ''' </summary>
    Protected Sub pDesplegarPadres(ByVal Li As HtmlGenericControl)
        Try
            If Li Is Nothing OrElse Li.Parent Is Nothing Then Exit Sub
            If Li.Parent.Parent Is Nothing Then Exit Sub
            If Li.Parent.Parent.Parent Is Nothing Then Exit Sub
            Dim parent As HtmlGenericControl = Li.Parent.Parent.Parent
            If parent.TagName.ToUpper <> "LI" Then Exit Sub
            Dim AKey As String = parent.Attributes("value")
            If pItems.Contains(AKey) Then
                Dim ItemP As cCatalogItem = pItems(AKey)
                ItemP.Open = True
                parent.Attributes("class") = _PWResources.cAppCSS.RemoveClass(parent.Attributes("class"), " PWArbolOculto ")
                pDesplegarPadres(parent)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Return "CValue=get_cControlCampoComboDD('" & NombreControlUnico & "'); if(CValue!=null) {dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
    End Function


    Public Overrides Property CampoContenedor() As cControlCampo
        Get
            Return pCampoContenedor
        End Get
        Set(ByVal value As cControlCampo)
            pCampoContenedor = value
        End Set
    End Property
    ''' <summary>
    ''' Empty means Nothing, DBNull, or a value whose text cUtilCadena.IsNull treats as empty.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            If (pDatoProceso.ObjValor Is Nothing) Or (pDatoProceso.ObjValor Is DBNull.Value) Then Return True
            If cUtilCadena.IsNull(pDatoProceso.ObjValor.ToString) Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Async-calculation targets are hidden with display:none so they stay in the page for client
    ''' script to show again; other controls use Visible, which leaves them out of the output
    ''' entirely. The parent combo follows.
    ''' </summary>
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Me.Contenedor Is Nothing Then Exit Sub
        If SoyObjetoDeCalculo_Asincrono Then
            Me.Contenedor.Style("display") = IIf(value, "block", "none")
        Else
            Me.Contenedor.Visible = value
        End If
        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoVisible(value)
    End Sub

    ''' <summary>
    ''' With forced read-only, requests to enable are ignored. Otherwise the type's read-only flag,
    ''' the dropdown toggle, the disabled class and, in autocomplete mode, the readonly attribute
    ''' are updated. The handler is removed before it is added so the button keeps exactly one
    ''' subscription.
    ''' </summary>
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        MyBase.CambiarModoSoloLectura(SLvalue)
        If ForzarSiempreSoloLectura And SLvalue = False Then Exit Sub
        If Me.CampoCombo IsNot Nothing Then
            CampoCombo.Sololectura_ = SLvalue
        End If
        If SLvalue Then
            Me.TextControlContainer.Attributes("data-toggle") = String.Empty
            Me.TextControlContainer.Attributes("class") = cAppCSS.AddClass(Me.TextControlContainer.Attributes("class"), " PWTextBoxDisabled ")
            If Me.Autocomplete Then Me.TextControl.Attributes.Add("readonly", "")

        Else
            Me.TextControlContainer.Attributes("data-toggle") = "dropdown"
            Me.TextControlContainer.Attributes("class") = cAppCSS.RemoveClass(Me.TextControlContainer.Attributes("class"), " PWTextBoxDisabled ")
            If Me.CampoFormulario.ProvocaCalculo AndAlso ButtonCalc IsNot Nothing Then

                RemoveHandler Me.ButtonCalc.Click, AddressOf EjecutaCalculo_Event
                AddHandler Me.ButtonCalc.Click, AddressOf EjecutaCalculo_Event
            End If
            If Me.Autocomplete Then
                Me.TextControl.Attributes.Remove("readonly")
            End If
        End If
        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoSoloLectura(SLvalue)
    End Sub
    ''' <summary>
    ''' Resets Contenedor's class to the base classes plus the field's modification class, dropping
    ''' any others.
    ''' </summary>
    Public Overrides Sub CambiarCSSXCalculo(ByVal CssXcalculo As String)
        MyBase.CambiarCSSXCalculo(CssXcalculo)
        If CampoFormulario IsNot Nothing Then Contenedor.Attributes("class") = " PWDropdownList dropdown " & CampoFormulario.cssClass_Modif
    End Sub

    ''' <summary>
    ''' Adds or removes the required-field class to match the field's current flag, then passes the
    ''' change on to the parent combo.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))

        MyBase.CambiarModoObligatorio(OBlvalue)
        If Me.TextControlContainer Is Nothing Then Exit Sub
        If Me.CampoFormulario.Obligatorio_ Then
            TextControlContainer.Attributes("class") = cAppCSS.AddClass(TextControlContainer.Attributes("class"), " PWTextBoxObligatorio ")
        Else
            TextControlContainer.Attributes("class") = cAppCSS.RemoveClass(TextControlContainer.Attributes("class"), " PWTextBoxObligatorio ")
        End If
        If pComboPadre IsNot Nothing Then pComboPadre.CambiarModoObligatorio(OBlvalue)
    End Sub
    ''' <summary>
    ''' Removes the class text returned for NivelError, collapses double spaces, and adds it back
    ''' only when ConError is set, so repeated calls do not stack copies.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If TextControl Is Nothing Then Exit Sub
        Dim StrClass As String = TextControl.Attributes("class")
        If StrClass Is Nothing Then StrClass = String.Empty
        StrClass = StrClass.Replace(Me(NivelError), "").Replace("  ", " ")
        If ConError Then
            StrClass &= " " & Me(NivelError)
        End If
        TextControl.Attributes("class") = StrClass
    End Sub
    ''' <summary>
    ''' Returns the comparison value's item name when the value is an item key, or the raw value
    ''' otherwise; it returns an empty string when changes are not signalled, and the value gathered
    ''' so far if anything throws.
    ''' </summary>
    Public Overrides Function Dato2Compare2String() As String
        Dim MiValor As String = String.Empty
        Try
            If Not SenialarCambios() Then Return String.Empty
            MiValor = MiControlFormularioContenedor.Datos2Compare(DatoProceso.Nombre).ToString.Trim
            If pItems Is Nothing Then Return MiValor
            If Not pItems.Contains(MiValor) Then Return MiValor
            Return CType(pItems.Item(MiValor), cCatalogItem).Nombre
        Catch ex As Exception
            Return MiValor
        End Try
    End Function

    ''' <summary>
    ''' Only for enabled controls: the tabular call is added to onkeypress once, and the PWTABENTER
    ''' class is added.
    ''' </summary>
    Protected Overrides Sub TabularconEnter()

        If TABULAR_CON_ENTER_HABILITADO AndAlso TextControlContainer.Attributes("class").Contains(" PWTextBoxDisabled ") = False Then
            If TextControl.Attributes("onkeypress") Is Nothing Then
                TextControl.Attributes("onkeypress") &= "javascript:tabular(event,this);"
            Else
                Dim JsCalledded As String = TextControl.Attributes("onkeypress")
                If JsCalledded.IndexOf("javascript:tabular(event,this)") = -1 Then
                    TextControl.Attributes("onkeypress") &= "javascript:tabular(event,this);"
                End If
            End If
            TextControl.Attributes("class") = _PWResources.cAppCSS.AddClass(TextControl.Attributes("class"), " PWTABENTER ")
        End If
    End Sub

End Class
