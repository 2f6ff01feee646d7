' Turns a text box field into a jQuery UI autocomplete by filling a JavaScript template with
' values for one control and adding the result to the page as a script. CreateControls first lets
' the base class build the text box, then, only when the field is editable, replaces each
' bracketed placeholder in the template. The values are the control's unique name, the text box
' ID, the form name, the record id, the field name, three tuning values read from the field's
' advanced properties, and the container ID. In the browser, each search calls a named function
' with these values and evaluates the returned text into the suggestion list.
Imports System.Web
Imports System.Web.UI
Imports _Apunte
Imports _Comunes

Public Class cControlCampoTextBox_Autocomplete
    Inherits cControlCampoTextBox


    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Propiedades avanzadas para el combo autocomplete
    ''' </summary>
    Public ReadOnly Property Autocomplete_Delay As Integer
        Get
            ' The third argument, 500, is the default handed to the lookup; the value fills the
            ' template's delay option.
            Return pCampoFormulario.PropiedadesAvanzadas.ValorIntXClave("autocomplete_delay", MiCom, 500)
        End Get
    End Property

    Public ReadOnly Property Autocomplete_MinLength As Integer
        Get
            ' With the default of 3, no search starts until three characters are typed, because
            ' the value fills minLength.
            Return pCampoFormulario.PropiedadesAvanzadas.ValorIntXClave("autocomplete_minlength", MiCom, 3)
        End Get
    End Property

    Public ReadOnly Property Autocomplete_Autofocus As Boolean
        Get
            ' Written into the script as a lowercase JavaScript literal by CreateControls.
            Return pCampoFormulario.PropiedadesAvanzadas.ValorBoolXClave("autocomplete_autofocus", MiCom, True)
        End Get
    End Property

    'Si sustituimos el _UiText en AUTOCOMPLETESCRIPT_CAMPOFORM tenemos que cambiarlo también en el formulario
    Private ReadOnly Property SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION() As String
        Get
            ' Name of the JavaScript function that the generated search code calls; CreateControls
            ' puts it in place of its placeholder in the template.
            Dim str As String = "autocomplete_ajax_UiText"
            Return str
        End Get
    End Property


    ''' <summary>
    ''' Each [SUSTITUIRXID] suffix gives every control its own function names, so several
    ''' autocomplete fields can share one page. The search is synchronous: r.value is evaluated into
    ''' an object and passed straight to callback. Each rendered item gets the class active or
    ''' error, plus exist when set.
    ''' </summary>
    Public Const AUTOCOMPLETESCRIPT_CAMPOFORM As String = " $('#[SUSTITUIRXID_EDITCONTROL]').autocomplete({ " & vbCrLf &
            " source: function (request, callback) {" & vbCrLf &
            "    var searchParam = request.term; " & vbCrLf &
            "    AUtocompletesource_[SUSTITUIRXID](searchParam, callback); " & vbCrLf &
            "    }," & vbCrLf &
            "delay:[SUSTITUIRXDELAY]," & vbCrLf &
            "autoFocus:[SUSTITUIRXAUTOFOCUS]," & vbCrLf &
            "minLength:[SUSTITUIRXMINLENGTH]," & vbCrLf &
            "select: function (event, ui) { " & vbCrLf &
            "    event.preventDefault();" & vbCrLf &
            "    AUtocompleteselect_[SUSTITUIRXID](ui.item.value, ui.item.label); " & vbCrLf &
            "}, " & vbCrLf &
            "change: function (event, ui) {" & vbCrLf &
            "    AUtocompletechange_[SUSTITUIRXID](ui,this.value);" & vbCrLf &
            "    }" & vbCrLf &
            "}).data('ui-autocomplete')._renderItem = AutocompleteRender_[SUSTITUIRXID];" & vbCrLf &
            " function AUtocompletesource_[SUSTITUIRXID](query, callback) { " & vbCrLf &
            "   var myobj = AUtocompletesearch_[SUSTITUIRXID](query);" & vbCrLf &
            "   callback(myobj);" & vbCrLf &
            "}" & vbCrLf &
            " function AUtocompletesearch_[SUSTITUIRXID](query) { " & vbCrLf &
            "   ShowLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
            "   var idvsesion=document.getElementById('HiddenCurrentValueFormXPage').value;" & vbCrLf &
            "   var r = [SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION](query,[SUSTITUIR_X_NOMBREFORMULARIO],[SUSTITUIR_X_ID],idvsesion,[SUSTITUIR_X_NBCAMPO]);" & vbCrLf &
            "   HideLoadField ('[SUSTITUIR_X_ID_CONTENEDOR]');" & vbCrLf &
            "   if (r) if(r.value) if(r.value!='') {var myobj = eval('(' + r.value + ')');" & vbCrLf &
            "    return myobj; }" & vbCrLf &
            "}" & vbCrLf &
            " function AUtocompletechange_[SUSTITUIRXID](ui,query) { " & vbCrLf &
            "    if (!ui.item) {" & vbCrLf &
            "        if (query && query != '') {" & vbCrLf &
            "           var mysearch = AUtocompletesearch_[SUSTITUIRXID](query);" & vbCrLf &
            "        }" & vbCrLf &
            "   }" & vbCrLf &
            "}" & vbCrLf &
            " function AUtocompleteselect_[SUSTITUIRXID](value,label) { " & vbCrLf &
            "   $('#[SUSTITUIRXID_EDITCONTROL]').val(value);" & vbCrLf &
            "}" & vbCrLf &
            " function AutocompleteRender_[SUSTITUIRXID](ul,item) { " & vbCrLf &
            "   if(item.active) {  var parate=0 ;} " & vbCrLf &
            "   else {  var parate=0 ;} " & vbCrLf &
            "   return $('<li>').append($('<div>').addClass('PWAutocompleteItem '+ (item.active?'active ':'error ') + (item.exist?'exist ':'')).text(item.label)).appendTo(ul);" & vbCrLf &
            vbCrLf &
            "}"

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        ' Forces a single-line box whatever mode the base class set.
        MyBase.T.TextMode = WebControls.TextBoxMode.SingleLine
        ' Read-only fields keep the plain text box and emit no script.
        If Not Me.Editable Then Exit Sub

        'aqui el element no puede ser un control directamene, tiene que ser una string
        Dim strAutoComScript As String = AUTOCOMPLETESCRIPT_CAMPOFORM
        ' The closing bracket keeps [SUSTITUIRXID] from matching inside
        ' [SUSTITUIRXID_EDITCONTROL], so this order is safe.
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXID]", NombreControlUnico)
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXID_EDITCONTROL]", MyBase.T.ID)
        ' Text values are wrapped in single quotes so they land as JavaScript string arguments to
        ' the search call.
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIR_X_NOMBREFORMULARIO]", cUtilCadena.Str2JavascriptParametro(MiFormulario.Nombre, "'"))
        ' As with the ID placeholders, [SUSTITUIR_X_ID] cannot match inside
        ' [SUSTITUIR_X_ID_CONTENEDOR] because of its closing bracket.
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIR_X_ID]", cUtilCadena.Str2JavascriptParametro(MiFormulario.IdRegistroDatos, "'"))
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIR_X_NBCAMPO]", cUtilCadena.Str2JavascriptParametro(CampoFormulario.Nombre, "'"))
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXDELAY]", CStr(Autocomplete_Delay))
        ' IIf returns Object, hence CStr; the explicit strings avoid CStr(True) giving "True",
        ' which JavaScript would not read as a boolean.
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXAUTOFOCUS]", CStr(IIf(Autocomplete_Autofocus, "true", "false")))
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXMINLENGTH]", CStr(Autocomplete_MinLength))

        strAutoComScript = strAutoComScript.Replace("[SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION]", SUSTITUIRXAUTOCOMPLETE_AJAX_SOURCE_FUNCTION)
        strAutoComScript = strAutoComScript.Replace("[SUSTITUIR_X_ID_CONTENEDOR]", Me.Contenedor.ID)

        ' The script finds the text box by the ID substituted above, so it is added after the base
        ' class has created the box.
        pPag.Controls.Add(cUtilMisc.fAux_Script(strAutoComScript))
    End Sub

End Class
