' Renders an employee selector for a web form. A read-only textbox shows the chosen employee's
' full name and a hidden field keeps the contract id. When the field is editable, a second,
' initially hidden textbox gets jQuery UI autocomplete, wired by a client script that
' CreateControls builds from the AUTOCOMPLETESCRIPT_CAMPOFORM template by replacing its bracketed
' placeholders with control ids, form, record and field names, and configured settings. The script
' gets suggestions and reports picks through two client functions named by private properties,
' then writes the picked label back into the display textbox. AddEmpleado opens an iframe selector
' dialog and shares the current employee with it through a session key built by
' StrVariableDeIntercambio.
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes
Imports _PWResources

Public Class cControlCampoSelectorEmpleadoAutocomplete
    Inherits cControlCampoBaseSelectoresVarios
    Protected Const MOSTRAREDITOREDITOR As String = "document.getElementById(element)"
    ''' <summary>
    ''' Client snippet run after a successful pick. It copies the label into the display textbox
    ''' TXT_&lt;id&gt;, hides the editor, and then triggers that textbox's jQuery change, so a
    ''' client onchange hook attached in CreateControls sees the new value even though the textbox
    ''' is read-only.
    ''' </summary>
    Protected Const SI_SELECTEDOK As String = " $('#TXT_[SUSTITUIRXID]').val(label); MostrarEditorDeTextoDelSelectorDeEmpleados(false,'[SUSTITUIRXID]'); if($('#TXT_[SUSTITUIRXID]').change.length>0){$('#TXT_[SUSTITUIRXID]').change();} "
    ''' <summary>
    ''' Client snippet placed inside AUtocompleteReestablecer. It hides the editor and empties the
    ''' search box. The template calls it after every pick, when no single match is found, on empty
    ''' input and on focusout, so the search box never keeps stale text.
    ''' </summary>
    Protected Const REESTABLECER As String = " MostrarEditorDeTextoDelSelectorDeEmpleados(false,'[SUSTITUIRXID]'); 
 $('#[SUSTITUIRXID_EDITCONTROL]').val(''); "


    ''' <summary>
    ''' jQuery UI wiring for the search box, with one set of functions per control suffixed by its
    ''' unique name. Source and search call the AJAX source function and use its result's value at
    ''' once, evaluated as a literal array. On change without a picked item, the text is searched
    ''' again: exactly one match is auto-selected; zero or several matches reset the editor and show
    ''' a tooltip "&lt;typed text&gt; &lt;no-match text&gt;" on the display textbox, removed after
    ''' the configured milliseconds. On select, an empty or null error.value runs the OK snippet and
    ''' anything else runs the KO placeholder. Each item renders with class active or error, plus
    ''' exist.
    ''' </summary>
    Public Const AUTOCOMPLETESCRIPT_CAMPOFORM As String = " if(document.getElementById('[SUSTITUIRXID_EDITCONTROL]')) $('#[SUSTITUIRXID_EDITCONTROL]').autocomplete({ 
 source: function (request, callback) {
    var searchParam = request.term; 
    AUtocompletesource_[SUSTITUIRXID](searchParam, callback); 
    }," & _
    "
classes:{'ui-autocomplete':'agenda'},
delay:[SUSTITUIRXDELAY]," & _
"
autoFocus:[SUSTITUIRXAUTOFOCUS],
minLength:[SUSTITUIRXMINLENGTH]," & _
"
focus: function (event, ui) {event.preventDefault();}, 
select: function (event, ui) { 
    event.preventDefault();
    AUtocompleteselect_[SUSTITUIRXID](ui.item.value, ui.item.label); 
}, 
change: function (event, ui) {
    AUtocompletechange_[SUSTITUIRXID](ui,this.value);
    }
}).data('ui-autocomplete')._renderItem = AutocompleteRender_[SUSTITUIRXID];
 function AUtocompletesource_[SUSTITUIRXID](query, callback) { 
   AUtocompleteALertErroClearTimeOut_[SUSTITUIRXID](); 
   var myobj = AUtocompletesearch_[SUSTITUIRXID](query);
   callback(myobj);
}
 function AUtocompletesearch_[SUSTITUIRXID](query) { 
   AUtocompleteALertErroClearTimeOut_[SUSTITUIRXID](); 
   var idvsesion=document.getElementById('HiddenCurrentValueFormXPage').value;
   var r = [SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION](query,[SUSTITUIR_X_NOMBREFORMULARIO],[SUSTITUIR_X_ID],idvsesion,[SUSTITUIR_X_NBCAMPO]);
   var myobj = eval('(' + r.value + ')');
   return myobj;
}
 function AUtocompletechange_[SUSTITUIRXID](ui,query) { 
    AUtocompleteALertErroClearTimeOut_[SUSTITUIRXID](); 
    if (!ui.item) {
        if (query && query != '') {
           var mysearch = AUtocompletesearch_[SUSTITUIRXID](query);
           if (mysearch.length == 1) {
               ui.item=mysearch;
               AUtocompleteselect_[SUSTITUIRXID](mysearch[0].value,mysearch[0].label) 
           }
           else {
               AUtocompleteReestablecer_[SUSTITUIRXID]()
               try { $('#[SUSTITUIRXID_TOOLTIPCONTROL]').attr('title', query + ' ' + [SUSTITUIR_X_NOMATCH_MENSAJE])
               $('#[SUSTITUIRXID_TOOLTIPCONTROL]').attr('data-placement', 'bottom')
               $('#[SUSTITUIRXID_TOOLTIPCONTROL]').tooltip('show');} catch(ex){}
               AutocompleteErrorTimeOut_[SUSTITUIRXID]=window.setTimeout(AUtocompleteHideTooltip_[SUSTITUIRXID], [SUSTITUIR_X_TIME_NOMATCH_MENSAJE]);
           }
        }
        else {  AUtocompleteReestablecer_[SUSTITUIRXID](); } 
   }
   else { AUtocompleteReestablecer_[SUSTITUIRXID](); }
}
 function AUtocompleteselect_[SUSTITUIRXID](value,label) { 
    AUtocompleteALertErroClearTimeOut_[SUSTITUIRXID]() 
    var idvsesion=document.getElementById('HiddenCurrentValueFormXPage').value;
    var error = [SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION](value,label,[SUSTITUIR_X_NOMBREFORMULARIO],[SUSTITUIR_X_ID],idvsesion,[SUSTITUIR_X_NBCAMPO]);
    AUtocompleteReestablecer_[SUSTITUIRXID]();
    if (error.value == '' || error.value == null) { [SUSTITUIRXSI_SELECTEDOK] }
    else { [SUSTITUIRXSI_SELECTEDKO] }
}
 function AUtocompleteHideTooltip_[SUSTITUIRXID]() { 
    try {$('#[SUSTITUIRXID_TOOLTIPCONTROL]').tooltip('hide'); 
    $('#[SUSTITUIRXID_TOOLTIPCONTROL]').tooltip('destroy');} catch(ex){} 
}
 function AUtocompleteReestablecer_[SUSTITUIRXID]() { [SUSTITUIRXREESTABLECER] }
 function AUtocompleteALertErroClearTimeOut_[SUSTITUIRXID]() { 
    if (AutocompleteErrorTimeOut_[SUSTITUIRXID]) { clearTimeout(AutocompleteErrorTimeOut_[SUSTITUIRXID]);}
    try {$('#[SUSTITUIRXID_TOOLTIPCONTROL]').tooltip('hide'); 
    $('#[SUSTITUIRXID_TOOLTIPCONTROL]').tooltip('destroy');} catch(ex){} 
}
 function AutocompleteRender_[SUSTITUIRXID](ul,item) { 
   if(item.active) {  var parate=0 ;} 
   else {  var parate=0 ;} 
   return $('<li>').append($('<div>').attr('class', ' PWAutocompleteItem '+ (item.active?' active ':' error ') + (item.exist?' exist ':'') + ' ').text(item.label)).appendTo(ul);

}
 var AutocompleteErrorTimeOut_[SUSTITUIRXID]=null; 
 $('#[SUSTITUIRXID_EDITCONTROL]').focusout(function(){AUtocompleteReestablecer_[SUSTITUIRXID]();})"


    ''' <summary>
    ''' Search textbox that the autocomplete attaches to. The two images next to it show it (pencil)
    ''' or hide it (exit) on the client.
    ''' </summary>
    Protected TEdit As WebControls.TextBox
    Protected BtEdit As HtmlControls.HtmlImage
    Protected BtEditCancel As HtmlControls.HtmlImage

    ''' <summary>
    ''' Habilita el uso dedel selector mediante edicionde texto con autocomplete
    ''' </summary>
    Protected ReadOnly Property BusquedaRapida As Boolean
        Get
            ' Returns True, so every editable instance gets the search box, its edit and cancel
            ' icons and the autocomplete script.
            Return True
        End Get
    End Property

    Protected ReadOnly Property BusquedaConSelectorClasico As Boolean
        Get
            ' While this returns False, CreateControls builds neither BtOpen nor BtAUX.
            Return False   '' No se hace servir nunca
        End Get
    End Property



#Region "TextosParamatrizados DE COMPONENTE"

    ''' <summary>
    ''' Each property in this region reads one key from the component's advanced properties and
    ''' falls back to the shown default. CampoFormulario is cast with CType to
    ''' cCatalogComponentePlan, which throws if it is another type. The text defaults are passed
    ''' through MiCom.GetWord where CreateControls uses them.
    ''' </summary>
    Public ReadOnly Property Autocomplete_NotMatchTxt As String
        Get
            Const Clave As String = "autocomplete_notmatchtxt"
            Dim Defecto As String = "¬Valor no encontrado"
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorStrXClave(Clave, MiCom, Defecto)
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds the no-match tooltip stays before window.setTimeout hides it. The default 3000
    ''' means three seconds.
    ''' </summary>
    Public ReadOnly Property Autocomplete_NotMatchTxt_msjTime As Integer
        Get
            Const Clave As String = "autocomplete_notmatchtxt_msjtime"
            Dim Defecto As Integer = 3000
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorIntXClave(Clave, MiCom, Defecto)
        End Get
    End Property
    Public ReadOnly Property Autocomplete_CleanTxt As String
        Get
            Const Clave As String = "autocomplete_clean_txt"
            Dim Defecto As String = "¬Eliminar"
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorStrXClave(Clave, MiCom, Defecto)
        End Get
    End Property

    Public ReadOnly Property Autocomplete_CancelTxt As String
        Get
            Const Clave As String = "autocomplete_cancel_txt"
            Dim Defecto As String = "¬Cancelar"
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorStrXClave(Clave, MiCom, Defecto)
        End Get
    End Property

    Public ReadOnly Property Autocomplete_EditTxt As String
        Get
            Const Clave As String = "autocomplete_edit_txt"
            Dim Defecto As String = "¬Editar para búsqueda"
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorStrXClave(Clave, MiCom, Defecto)
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds jQuery UI waits after a keystroke before calling the source. With the default
    ''' 500, typing quickly issues one search after the pause instead of one per key.
    ''' </summary>
    Public ReadOnly Property Autocomplete_Delay As Integer
        Get
            Const Clave As String = "autocomplete_delay"
            Dim Defecto As Integer = 500
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorIntXClave(Clave, MiCom, Defecto)
        End Get
    End Property


    ''' <summary>
    ''' Characters needed before suggestions are requested. With the default 3, "Gar" searches and
    ''' "Ga" does not. The change handler searches whatever text remains when the box loses focus,
    ''' whatever its length.
    ''' </summary>
    Public ReadOnly Property Autocomplete_MinLength As Integer
        Get
            Const Clave As String = "autocomplete_minlength"
            Dim Defecto As Integer = 3
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorIntXClave(Clave, MiCom, Defecto)
        End Get
    End Property

    ''' <summary>
    ''' When true, jQuery UI focuses the first suggestion, so Enter picks it without arrowing down.
    ''' </summary>
    Public ReadOnly Property Autocomplete_Autofocus As Boolean
        Get
            Const Clave As String = "autocomplete_autofocus"
            Dim Defecto As Boolean = True
            Return CType(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorBoolXClave(Clave, MiCom, Defecto)
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Este script esta definido en .js
    ''' </summary>
    Private ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION As String
        Get
            ' Name written into the template's select function. That function calls it with value,
            ' label, form name, record id, session value and field name, and treats its result's
            ' value as error text.
            Return "autocomplete_Ajax_Selected"
        End Get
    End Property
    ''' <summary>
    ''' Este script esta definido en .js
    ''' </summary>
    Private ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION As String
        Get
            ' Name written into the template's search function. It is called with the typed text,
            ' form name, record id, session value and field name.
            Return "autocomplete_Ajax_UiList"
        End Get
    End Property


    Public Sub New(ByRef P As Web.UI.Page)
        Call MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Builds the field from scratch on each call. GuardaUltimasOpciones keeps the arguments in the
    ''' base class, then the container is cleared. The hidden id field must exist before
    ''' AsignarValor fills T and HiddIDElemento, and T, the search box and the button span are
    ''' appended in that order so the buttons sit to the right.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' llenado de las variables MiSelectedOption y MiImpersonar
        Call MyBase.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' creación del control
        Me.Contenedor.Controls.Clear()

        ' create span control
        Me.Contenedor.Style.Add("white-space", "nowrap")
        Me.Contenedor.Style.Add("vertical-align", "top")
        Me.Contenedor.Attributes("class") = MyBase.CampoFormulario.cssClass_Modif
        Me.Contenedor.Style.Add("width", MyBase.ControlWidth & "px")

        ' Set when the asynchronous-calculation hook is attached, so the postback handler further
        ' down is not also added.
        Dim Concat As Boolean
        Dim SpPlacementButtons As New HtmlGenericControl("span")
        Me.T = New WebControls.TextBox
        Me.T.ID = "TXT_" + Me.NombreControlUnico
        Me.T.CssClass = cAppCSS.UtilTextbox(MyBase.CampoFormulario.Obligatorio_, MyBase.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios())
        ' Users never type into the display box. Its text changes only through the OK snippet or
        ' server-side AsignarValor.
        Me.T.ReadOnly = True
        Dim Ancho As Integer
        ' Explicit pixel widths are applied only for Internet Explorer 7 or older. For example,
        ' with ControlWidth 300 and Ancho_Boton 20, an editable field gives 300 - 20*3 = 240px to
        ' the textbox and 60px to the button span; a read-only field keeps 300px and the span gets
        ' 0px.
        If cUtilMisc.EsExplorer7_O_Menor(Me.pPag) Then
            Ancho = IIf(Me.Editable, MyBase.ControlWidth - Me.Ancho_Boton * IIf(BusquedaRapida, 3, 2), MyBase.ControlWidth)
            Me.T.Style.Add("width", Ancho & "px")
            SpPlacementButtons.Style.Add("max-width", (MyBase.ControlWidth - Ancho) & "px")
            SpPlacementButtons.Style.Add("width", (MyBase.ControlWidth - Ancho) & "px")
        End If
        Me.T.TextMode = WebControls.TextBoxMode.SingleLine
        Me.TEdit = New WebControls.TextBox
        Me.TEdit.ID = "TXTEDIT_" + Me.NombreControlUnico
        Me.TEdit.CssClass = cAppCSS.UtilTextbox(MyBase.CampoFormulario.Obligatorio_, MyBase.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios())
        Me.TEdit.ReadOnly = Not Me.Editable
        ' Same sizing for the search box with two buttons: 300 - 40 = 260px, and the span's
        ' min-width becomes 40px while its width stays 60px.
        If cUtilMisc.EsExplorer7_O_Menor(Me.pPag) Then
            Ancho = IIf(Me.Editable, MyBase.ControlWidth - Me.Ancho_Boton * 2, MyBase.ControlWidth)
            Me.TEdit.Style.Add("width", Ancho & "px")
            SpPlacementButtons.Style.Add("min-width", (MyBase.ControlWidth - Ancho) & "px")
        End If
        Me.TEdit.TextMode = WebControls.TextBoxMode.SingleLine
        ' Starts hidden; MostrarEditorDeTextoDelSelectorDeEmpleados switches between it and the
        ' display box.
        Me.TEdit.Style.Add("display", "none")
        Dim ComponentejavascriptInicial As String

        '' grafismo del componente
        If Me.Editable Then
            If Me.BusquedaRapida Then
                Me.BtEdit = New HtmlControls.HtmlImage
                Me.BtEdit.ID = "IMGBTOEDIT_" + Me.NombreControlUnico
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtEdit, MyBase.MiCom.GetWord(Autocomplete_EditTxt, Nothing), cUtilMisc.TooltipPosition.top, "")
                Me.BtEdit.Src = cAppIco.UrlIcoXNombre("campo_editar.gif", Me.MiCom)
                Me.BtEdit.Style.Add("cursor", "pointer")
                Me.BtEdit.Attributes.Add("onclick", "javascript:MostrarEditorDeTextoDelSelectorDeEmpleados(true,'" & Me.NombreControlUnico & "');")

                Me.BtEditCancel = New HtmlControls.HtmlImage
                Me.BtEditCancel.ID = "IMGBTOEDITCANCEL_" + Me.NombreControlUnico
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtEditCancel, MyBase.MiCom.GetWord(Autocomplete_CancelTxt, Nothing), cUtilMisc.TooltipPosition.top, "")
                Me.BtEditCancel.Src = cAppIco.UrlIcoXNombre("campo_salir.gif", Me.MiCom)
                Me.BtEditCancel.Style.Add("cursor", "pointer")
                Me.BtEditCancel.Attributes.Add("onclick", "javascript:MostrarEditorDeTextoDelSelectorDeEmpleados(false,'" & Me.NombreControlUnico & "');")
                ' The cancel icon starts hidden and is shown only while the editor is open.
                Me.BtEditCancel.Style.Add("display", "none")

                ' The OK and reset snippets are inserted before [SUSTITUIRXID] is replaced,
                ' because they contain that placeholder themselves. Doing them later would leave
                ' literal placeholders in the emitted script.
                ComponentejavascriptInicial = AUTOCOMPLETESCRIPT_CAMPOFORM.Replace("[SUSTITUIRXSI_SELECTEDOK]", SI_SELECTEDOK)
                ' An empty KO branch means a rejected pick only resets the editor and shows
                ' nothing else.
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXSI_SELECTEDKO]", String.Empty)

                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXREESTABLECER]", REESTABLECER)
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXID]", Me.NombreControlUnico)
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXID_EDITCONTROL]", Me.TEdit.ID)
                ' Tooltips attach to the display textbox because the search box is hidden again
                ' after reset.
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXID_TOOLTIPCONTROL]", Me.T.ID)
                ' The template puts these placeholders unquoted, so each value goes through
                ' Str2JavascriptParametro with a single-quote delimiter before it is inserted.
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIR_X_NOMBREFORMULARIO]", cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.Nombre, "'"))
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIR_X_ID]", cUtilCadena.Str2JavascriptParametro(Me.MiFormulario.IdRegistroDatos, "'"))
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIR_X_NBCAMPO]", cUtilCadena.Str2JavascriptParametro(Me.CampoFormulario.Nombre, "'"))
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIR_X_NOMATCH_MENSAJE]", cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord(Autocomplete_NotMatchTxt, Nothing), "'"))
                ' The Integer values are converted implicitly to text by Replace; no quoting is
                ' needed for numbers.
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIR_X_TIME_NOMATCH_MENSAJE]", Me.Autocomplete_NotMatchTxt_msjTime)
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXDELAY]", Me.Autocomplete_Delay)
                ' Mapped by hand because VB's Boolean text is "True"/"False", which JavaScript
                ' would read as undefined identifiers.
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXAUTOFOCUS]", IIf(Me.Autocomplete_Autofocus, "true", "false"))
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXMINLENGTH]", Me.Autocomplete_MinLength)
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION)
                ComponentejavascriptInicial = ComponentejavascriptInicial.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SELECTED_FUNCTION)
                ' The script is added to the page, not to the container, so
                ' Contenedor.Controls.Clear on a rebuild does not remove it.
                Me.pPag.Controls.Add(cUtilMisc.fAux_Script(ComponentejavascriptInicial))
            End If
            If Me.BusquedaConSelectorClasico Then
                Me.BtOpen = New WebControls.ImageButton
                Me.BtOpen.ID = "IMGBTOPENDIALOG_" + Me.NombreControlUnico
                cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtOpen, MyBase.MiCom.GetWord("¬Seleccionar", Nothing), cUtilMisc.TooltipPosition.top, "")
                Me.BtOpen.ImageUrl = cAppIco.UrlIcoXNombre("campo_buscar.gif", Me.MiCom)
                Me.BtOpen.Style.Add("cursor", "pointer")
                Me.BtOpen.OnClientClick = "javascript:PantallaEnEspera('');"
                AddHandler BtOpen.Click, AddressOf AddEmpleado

                'BtAUX que se encarga de ser el botón que provoca el Postback=TRUE
                Me.BtAUX = New WebControls.Button
                Me.BtAUX.ID = "IMGBTAUX_" + Me.NombreControlUnico
                Me.BtAUX.Style.Add("display", "none")
                AddHandler BtAUX.Click, AddressOf ContraerPantallaModal

            End If
            ' The clean button shows the wait screen on the client, then posts back to
            ' DeleteElementoSeleccionado.
            Me.BtDel = New WebControls.ImageButton
            Me.BtDel.ID = "IMGBTBORRAR_" + Me.NombreControlUnico
            cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtDel, MyBase.MiCom.GetWord(Autocomplete_CleanTxt, Nothing), cUtilMisc.TooltipPosition.top, "")
            Me.BtDel.ImageUrl = cAppIco.UrlIcoXNombre("campo_limpiar.gif", Me.MiCom)
            Me.BtDel.Style.Add("cursor", "pointer")
            Me.BtDel.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler BtDel.Click, AddressOf DeleteElementoSeleccionado
        End If

        ' Holds the selected contract id that AsignarValor writes alongside the display name.
        Me.HiddIDElemento = New WebControls.HiddenField
        Me.HiddIDElemento.ID = "HIDDCONTRATO_" + Me.NombreControlUnico
        Me.Contenedor.Controls.Add(Me.HiddIDElemento)


        Me.AsignarValor()

        'Añadimos los controles al control 
        Me.Contenedor.Controls.Add(Me.T)
        If Me.BusquedaRapida Then
            Me.Contenedor.Controls.Add(Me.TEdit)
        End If
        SpPlacementButtons.Attributes("class") = " input-group-addon  PWControlSelector_Btns "
        Me.Contenedor.Controls.Add(SpPlacementButtons)
        ' Buttons are appended as edit, open, delete, cancel, auxiliary. Nothing checks are
        ' skipped for buttons that were never created.
        If Me.Editable Then
            If Me.BusquedaRapida Then
                SpPlacementButtons.Controls.Add(Me.BtEdit)
            End If
            If Not Me.BtOpen Is Nothing Then
                SpPlacementButtons.Controls.Add(Me.BtOpen)
            End If
            If Not Me.BtDel Is Nothing Then
                SpPlacementButtons.Controls.Add(Me.BtDel)
            End If
            If Me.BusquedaRapida Then
                SpPlacementButtons.Controls.Add(Me.BtEditCancel)
            End If
            If Not Me.BtAUX Is Nothing Then
                SpPlacementButtons.Controls.Add(Me.BtAUX)
            End If
        End If


        Concat = False

        ' no es un componente de solo lectura
        ' si las peticiones asincronas son admisibles (atributo global del plan)
        ' si el campo dispara calculo asincrono (atributo del catalogcampo)
        If cUtilMisc.Habilitado_CalculosAsincronos(MyBase.MiCom, Me.pPag) AndAlso MyBase.CampoFormulario.DisparaCalculo_Asincrono(String.Empty) Then
            Me.T.AutoPostBack = False
            ' atachar al evento on change del control
            Me.T.Attributes("onchange") = Me.T.Attributes("onchange") & " " & Me.onchanche_jsCode_DispararCalculoAsincrono_
            Concat = True
        End If

        ' Only without the async hook does a calculating field fall back to AutoPostBack with a
        ' server TextChanged handler.
        If MyBase.CampoFormulario.ProvocaCalculo And Not Concat Then
            Me.T.AutoPostBack = True
            AddHandler Me.T.TextChanged, AddressOf EjecutaCalculo_Event
        End If

        ' bloque de posicionamiento
        If Posicionar Then
            Me.Contenedor.Style.Add("position", "absolute")
            Me.Contenedor.Style.Add("left", (MyBase.ControlLeft + LeftBase).ToString + "px")
            Me.Contenedor.Style.Add("top", (MyBase.ControlTop + TopBase).ToString + "px")
        Else
            Me.Contenedor.Style.Add("width", "100%")
        End If


        ' bloque de visible
        Call MyBase.CambiarModoVisible(EsVisible)
    End Sub

    ''' <summary>
    ''' Clears both controls first, so a missing data object or a Nothing ObjValor leaves them
    ''' empty. Otherwise it shows the employee's full name and contract id. It always returns True
    ''' and leaves Mensaje untouched.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        T.Text = ""
        Me.HiddIDElemento.Value = ""
        If Not Me.DatoProcesoEmpleado Is Nothing Then
            If DatoProcesoEmpleado.ObjValor Is Nothing Then
                T.Text = ""
                Me.HiddIDElemento.Value = ""
            Else
                T.Text = DatoProcesoEmpleado.Empleado.NombreCompleto
                Me.HiddIDElemento.Value = DatoProcesoEmpleado.Empleado.IDContrato
            End If
        End If
        Return True
    End Function

    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' Nothing or DBNull counts as empty, and any other data object answers through IsNull.
            If Me.DatoProcesoEmpleado Is Nothing Or Me.DatoProcesoEmpleado Is DBNull.Value Then
                Return True
            Else
                Return Me.DatoProcesoEmpleado.IsNull
            End If
        End Get
    End Property

    ''' <summary>
    ''' Devuelve como proceso especifico cDatoProcesoEmpleado
    ''' </summary>
    Public ReadOnly Property DatoProcesoEmpleado() As cDatoProcesoEmpleado
        Get
            Return Me.pDatoProceso
        End Get
    End Property

    ''' <summary>
    ''' Returns the comparison value as an employee name, and only when SenialarCambios is on. It
    ''' takes the stored id for this data's name from the containing form control, trims it and
    ''' looks the name up in the form's database. Any exception yields an empty string.
    ''' </summary>
    Public Overrides Function Dato2Compare2String() As String
        Dim id As String

        Try
            If Not Me.SenialarCambios() Then
                Return String.Empty
            End If
            id = Me.MiControlFormularioContenedor.Datos2Compare(Me.DatoProceso.Nombre).ToString.Trim
            Return cEmpleado.NombreXId(Me.MiFormulario.BaseDatos, id)

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Opens the selector dialog in an iframe inside the page's modal div. The current employee is
    ''' placed in session under the exchange key, and the search box text is moved into prebusqueda
    ''' and cleared. Text with forbidden characters is logged and alerted and stops the call before
    ''' the dialog is shown. For record 42 and control name EMP1, the URL gets identif=42_EMP1 and
    ''' DatoEmpleado=PROCESO_42_INTERCAMBIO.
    ''' </summary>
    Protected Overridable Sub AddEmpleado(ByVal sender As Global.System.Object, ByVal e As Global.System.Web.UI.ImageClickEventArgs)

        Try
            Me.IFrame = New HtmlControls.HtmlGenericControl("iframe")
            Me.IFrame.ID = Me.NombreIframe
            Me.IFrame.Style.Add("width", "100%")
            Me.IFrame.Style.Add("height", "100%")
            Me.IFrame.Style.Add("left", String.Empty)
            Me.IFrame.Style.Add("top", String.Empty)
            Me.IFrame.Attributes.Add("scrolling", "yes")
            Me.pPag.Session.Add(Me.StrVariableDeIntercambio, Me.DatoProcesoEmpleado.Empleado)


            'Datos de contexto para la prebusqueda 

            Dim Busqueda As String = String.Empty, Msg As String
            If Me.BusquedaRapida Then
                Busqueda = Me.TEdit.Text
                Me.TEdit.Text = String.Empty
            End If
            Msg = String.Empty

            If Not Me.ValidarCaracteresProhibidos(Busqueda, Msg, CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO) Then
                cUtilMisc.LogErrorYAlert(Me, Msg, Me.MiCom, "cControlCampoSelectorEmpleado.AddEmpleado[" & Me.NombreControl & "]", Me.pPag, "Mybody")
                Exit Sub
            End If
            Me.IFrame.Attributes.Add("src", "./WFSelectorEmpleados.aspx?modo=1" & IIf(cUtilCadena.IsNull(Busqueda), "", "&prebusqueda=" & cUtilMisc.SaniticeParametro(Busqueda)) & "&identif=" & Me.DatoProcesoEmpleado.IdRegistroDatos & "_" & Me.NombreControlUnico & "&campoforzarpostback=" & Me.BtAUX.ID & "&DatoEmpleado=" & Me.StrVariableDeIntercambio)


            ' Si definimos en el component un atributo userrol, será este el rol que se le aplique al Pintado
            ' En dicho atributo puede ir el valor directo del rol o una variable del tipo Col-Sentencia-Sql

            Dim RolEdit As String

            ' A numeric userrol value is passed as &rol, plus &agenda from the origin process when
            ' one exists. Otherwise the usersql statement has its variables substituted, using the
            ' origin process's agenda and catalog process when available, and is left in session
            ' ParametroDeUnUso for the dialog.
            RolEdit = CType(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ValorXClave("userrol", Me.MiCom, Nothing, Nothing, Nothing)
            If Not cUtilCadena.IsNull(RolEdit) And IsNumeric(RolEdit) Then
                Me.IFrame.Attributes("src") &= "&rol=" & RolEdit
                Dim myProc As cProceso = Me.MiFormulario.BuscarProcesoOrigen()
                If myProc IsNot Nothing Then
                    Me.IFrame.Attributes("src") &= "&agenda=" & myProc.AgendaId
                End If
            Else
                'Obtenemos el SQL y convertimos las variables
                Dim SQL As String
                SQL = CType(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.SQLxClave("usersql")

                Dim oAgenda As cAgenda, oProceso As cCatalogProceso
                Dim oProcOrig As cProceso = Me.MiFormulario.BuscarProcesoOrigen()
                oAgenda = Nothing
                oProceso = Nothing
                If oProcOrig IsNot Nothing Then
                    oAgenda = oProcOrig.Agenda
                    oProceso = oProcOrig.CatalogProceso
                End If
                SQL = cUtilSustituirVariables.SustituirVariables(MiCom, SQL, oAgenda, Nothing, oProceso, MiFormulario, cDatoProceso.eModoSqlValue.No_usar_AplicarFiltros, True, True, True, 0)

                Me.pPag.Session("ParametroDeUnUso") = SQL
            End If


            ' The hidden field keeps the stack of open modal iframes as text. The iframe id is
            ' pushed only when it is not already on top, so a repeated click does not stack it
            ' twice.
            Dim DivModalActivo As HtmlControls.HtmlGenericControl = CType(pPag.FindControl("DivCapaModal"), HtmlControls.HtmlGenericControl)
            Dim Hidden2IndicarIframeModalActivo As HtmlControls.HtmlInputHidden = CType(pPag.FindControl("Hidden_IndicativoModal"), HtmlControls.HtmlInputHidden)
            Dim StackIframeModal As cStringStack
            StackIframeModal = New cStringStack(Hidden2IndicarIframeModalActivo.Value)
            If StackIframeModal.Peek.Value <> IFrame.ID Then
                StackIframeModal.Push(New cStringStackItem(IFrame.ID))
                Hidden2IndicarIframeModalActivo.Value = StackIframeModal.ToString()
            End If
            ' The modal div is emptied and holds only this iframe. Its fixed width and height are
            ' removed so the iframe's 100% sizing applies.
            DivModalActivo.Controls.Clear()
            DivModalActivo.Controls.Add(Me.IFrame)
            DivModalActivo.Style.Remove("width")
            DivModalActivo.Style.Remove("height")

            ' si es un componente actualizable.. lo ponemos modificado 
            Me.Tocado()

        Catch ex As Exception
            ' Any failure while building the dialog is logged and shown as an alert in the page
            ' body instead of being thrown.
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "cControlCampoSelectorEmpleado.AddEmpleado[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Session key shared between AddEmpleado and the selector page, for example
    ''' PROCESO_42_INTERCAMBIO for record 42. Without data the access throws, and the catch returns
    ''' an empty string.
    ''' </summary>
    Protected Overrides Function StrVariableDeIntercambio() As String
        Try
            Return "PROCESO_" & Me.DatoProcesoEmpleado.IdRegistroDatos & "_INTERCAMBIO"
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
