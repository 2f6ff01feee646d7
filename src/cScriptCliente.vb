' Builds the text that goes into a page's head: Cabecera writes the library style sheets, then the
' program's own styles from Estilo, then the library scripts, and last one inline script that
' assigns cUtilUrlPathName and then adds Script(). Script and Estilo each join three constants in
' a fixed order, base part first. In the browser, every server call in the base script goes
' through LlamarAjax, which puts cUtilUrlPathName before the web method's path, so the variable
' has to be set in the same head.
Imports System.Web.UI

''' <summary>
''' The program's own client script and style sheet, plain JavaScript on jQuery and CSS, written
''' into every page. Its parts: the pages' common functions (here), the field controls'
''' (cScriptCliente.Campos.vb) and those of the process page, agenda, Kanban, diagrams and
''' repository (cScriptCliente.Proceso.vb).
''' </summary>
Partial Public Class cScriptCliente

    ''' <summary>
    ''' All three parts end up in one inline script element and share the page's global scope, so a
    ''' later part's function with the same name as an earlier one replaces it.
    ''' </summary>
    Friend Shared Function Script() As String
        Return SCRIPT_BASE & SCRIPT_CAMPOS & SCRIPT_PROCESO
    End Function

    ''' <summary>
    ''' Same order for the style text: where two rules have equal specificity, a rule from a later
    ''' part wins over one from an earlier part.
    ''' </summary>
    Friend Shared Function Estilo() As String
        Return ESTILO_BASE & ESTILO_CAMPOS & ESTILO_PROCESO
    End Function

    ''' <summary>
    ''' The libraries every page includes (jQuery, jQuery UI, Bootstrap: script and style, laid
    ''' by start.sh from npm) and the program's own style sheet and script, with the address of the
    ''' application (cUtilUrlPathName) that the scripts put before the web methods' paths. For the
    ''' head of a page.
    ''' </summary>
    Friend Shared Function Cabecera(ByVal aPagina As Page) As LiteralControl
        ' ApplicationPath is '/' at the site root and '/app' under a virtual directory. Trimming
        ' the trailing slash gives '' or '/app', so Raiz followed by a path starting with '/'
        ' never doubles the slash. For example, '/' becomes '' and the Bootstrap sheet is asked
        ' for at '/JsLibs/bootstrap/css/bootstrap.min.css'.
        Dim Raiz As String = aPagina.Request.ApplicationPath.TrimEnd("/"c)
        ' No icon: the browser asks for none (a favicon.ico not found is an error in the console).
        Dim H As New Text.StringBuilder("<link rel='icon' href='data:,'/>" & vbCrLf)
        ' The library sheets come before the program's own style block, so the program's rules win
        ' over Bootstrap and jQuery UI rules of the same specificity.
        For Each Hoja As String In {"/JsLibs/bootstrap/css/bootstrap.min.css", "/JsLibs/jquery-ui/jquery-ui.min.css"}
            H.Append("<link rel='stylesheet' href='" & Raiz & Hoja & "'/>" & vbCrLf)
        Next
        ' Estilo's text is written as it is between the style tags, without encoding.
        H.Append("<style>" & Estilo() & "</style>" & vbCrLf)
        ' Order matters here: jQuery UI extends the jQuery object, so jquery.min.js, served from
        ' /js rather than /JsLibs, has to load before it.
        For Each Libreria As String In {"/js/jquery.min.js", "/JsLibs/jquery-ui/jquery-ui.min.js", "/JsLibs/bootstrap/js/bootstrap.min.js"}
            H.Append("<script src='" & Raiz & Libreria & "'></script>" & vbCrLf)
        Next
        ' Raiz goes through Str2JavascriptParametro with the quote character ' to become the
        ' variable's value. With Raiz '/app', LlamarAjax('ws/ajxtool.asmx/ChanGeTaB', ...) posts
        ' to '/app/ws/ajxtool.asmx/ChanGeTaB'. The assignment comes before Script() in the same
        ' element, so it is done before any of Script()'s top-level statements run.
        H.Append("<script>var cUtilUrlPathName = " & _Comunes.cUtilCadena.Str2JavascriptParametro(Raiz, "'") & ";" & vbCrLf &
                 Script() & "</script>" & vbCrLf)
        ' The whole head text goes out as a single LiteralControl, written to the response without
        ' encoding.
        Return New LiteralControl(H.ToString)
    End Function

    ''' <summary>
    ''' In this VB string, each doubled quote stands for one quote in the script. LlamarAjax picks
    ''' the encoding from the path: one containing '.ashx' sends form fields, any other sends a JSON
    ''' body, and both expect JSON back. Resd unwraps the 'd' property that ASP.NET script services
    ''' wrap answers in, so {d: 5} reaches hecho as 5 while a plain 5 passes unchanged. On failure,
    ''' TrataErrAjax first clears the wait cursor, then shows the status plus the server's Message
    ''' when the body parses as JSON.
    ''' </summary>
    Private Const SCRIPT_BASE As String = "
/* The answer of a web method without its 'd'. */
function Resd(r) { return (r !== null && typeof r === 'object' && 'd' in r) ? r.d : r; }
/* The one way the pages' own scripts ask the server: a web method of ajxtool, ajxtoolDesigner or
   ajxtoolResponsive (ruta 'ajxtool.asmx/Metodo': JSON in and out) or an Ajax.NET method (ruta
   'ajax/cAjaxAux,App.ashx?_method=Metodo': form fields in, JSON out); hecho gets the answer. */
function LlamarAjax(ruta, datos, hecho, sincrona) {
  var ajaxNet = ruta.indexOf('.ashx') >= 0;
  $.ajax({
    type: 'POST', url: cUtilUrlPathName + '/' + ruta, async: !sincrona, dataType: 'json',
    contentType: ajaxNet ? 'application/x-www-form-urlencoded; charset=utf-8' : 'application/json; charset=utf-8',
    data: ajaxNet ? (datos || {}) : JSON.stringify(datos || {}),
    success: function (r) { if (hecho) hecho(Resd(r)); },
    error: function (xhr) { TrataErrAjax(ruta, xhr); }
  });
}
/* A failed call: where (codigo) and what the server answered. */
function TrataErrAjax(codigo, xhr) { HidePantallaEnEspera(); var m; try { m = JSON.parse(xhr.responseText).Message; } catch (e) { } showError(codigo + ': ' + xhr.status + ' ' + xhr.statusText + (m ? ': ' + m : '')); }
/* The alerts (cUtilMisc.getJavascript_MensajeInfo): a line at the top of the page, closed by a click. */
function PWAviso(clase, mensaje, titulo) {
  var d = $('#PWAviso');
  if (!d.length) d = $(""<div id='PWAviso' onclick='$(this).hide();'></div>"").appendTo(document.body);
  d.attr('class', 'PWAviso ' + clase).text((titulo ? titulo + ': ' : '') + (mensaje || '')).show();
}
function showError(mensaje, titulo) { PWAviso('PWAvisoError', mensaje, titulo); }
function showWarning(mensaje, titulo) { PWAviso('PWAvisoWarning', mensaje, titulo); }
function showInfo(mensaje, titulo) { PWAviso('PWAvisoInfo', mensaje, titulo); }
/* The answer of a calculation or change made by ajax (ajxtool's cResultadoCalculoAsincrono, as
   JSON): its scripts, run in turn; an error comes as a script that shows it. */
function EjecutarResultadoAsincrono(r) {
  HidePantallaEnEspera();
  if (!r) return;
  var o = typeof r === 'string' ? JSON.parse(r) : r;
  $.each(o.resultado || [], function (i, s) { if (s) $.globalEval(s); });
}
/* The wait while the server works. */
function ShowPantallaEnEspera() { $('body').addClass('PWEnEspera'); }
function HidePantallaEnEspera() { $('body').removeClass('PWEnEspera'); }
/* A button that posts the page: first the question, when there is one (false stops the post). */
function PantallaEnEspera(pregunta) {
  if (pregunta && !confirm(pregunta)) return false;
  ShowPantallaEnEspera();
  return true;
}
/* The tabs of a form: the page shows the tab chosen, the server keeps it for the record
   (ajxtool ChanGeTaB; ChanGeTaBMul for the accordion that opens several). */
function FORM_AJAXChanGeTaB(num, control, id) { LlamarAjax('ws/ajxtool.asmx/ChanGeTaB', { NbF: control, RidF: id, Value: num }, EjecutarResultadoAsincrono); }
function FORM_AJAXChanGeVisibleTabAcUni(num, control, id) { FORM_AJAXChanGeTaB(num, control, id); }
function FORM_AJAXChanGeVisibleTabAcMul(num, control, id) { LlamarAjax('ws/ajxtool.asmx/ChanGeTaBMul', { NbF: control, RidF: id, Value: num }, EjecutarResultadoAsincrono); }
/* What a tab hid now shows: the controls that size themselves to the window do it again. */
function PostChangeTab() { $(window).trigger('resize'); }
/* A design element's button: its calculation, with the form's values (GetForm<control>), on the
   server; labelOnClickAsincrono_AUX runs it again once the person confirmed (type 'ed' a design
   element, 'bp' a button of the form). */
function labelOnClickAsincrono(id, getForm) {
  ShowPantallaEnEspera();
  LlamarAjax('ws/ajxtool.asmx/EjecutarCalculoAsincronoElemDiseno', { JSONDatos: JSON.stringify(getForm(String(id))), Confirm: false }, EjecutarResultadoAsincrono);
}
function labelOnClickAsincrono_AUX(json, confirmado, tipo) {
  ShowPantallaEnEspera();
  LlamarAjax('ws/ajxtool.asmx/EjecutarCalculoAsincronoGenericButton', { JSONDatos: json, Confirm: confirmado, type: tipo }, EjecutarResultadoAsincrono);
}
/* Confirmations (cUtilMisc): the question, then the code, or the code for a cancel. */
function confirmAndGoXEval(mensaje, titulo, ok, cancelar, tipo, codigo, codigoSiCancela) {
  if (confirm((titulo ? titulo + ': ' : '') + mensaje)) { if (codigo) $.globalEval(codigo); }
  else if (codigoSiCancela) $.globalEval(codigoSiCancela);
}
/* Whether the page's mark of changes (the hidden field idTocado) is set. */
function Tocado(idTocado) { var h = document.getElementById(idTocado); return !!h && h.value === '1'; }
/* The same questions, asked only when there are changes that leaving would lose. */
function ConfirmarCambiosAntesDeEjecutarXEval(idTocado, mensaje, titulo, ok, cancelar, tipo, codigo, codigoSiCancela, conEspera) {
  var seguir = (conEspera ? 'ShowPantallaEnEspera();' : '') + (codigo || '');
  if (Tocado(idTocado)) confirmAndGoXEval(mensaje, titulo, ok, cancelar, tipo, seguir, codigoSiCancela); else $.globalEval(seguir);
}
function ConfirmarCambiosAntesDeEjecutarXId(idTocado, mensaje, titulo, ok, cancelar, tipo, idBoton) {
  ConfirmarCambiosAntesDeEjecutarXEval(idTocado, mensaje, titulo, ok, cancelar, tipo, '$(\'#' + idBoton + '\').click();', null, false);
}
function SalirSinGrabar(idTocado, mensaje) { return !Tocado(idTocado) || confirm(mensaje); }
function ComprobarAntesDeCambiarDePagina(idTocado, url, mensaje) { if (SalirSinGrabar(idTocado, mensaje)) location.href = url; }
/* Frames: an event on an element, a frame as tall as its page, the frame of a report. */
function addEvent(el, evento, fn, captura) { if (el) el.addEventListener(evento, fn, !!captura); }
function resizeIframe(id) {
  var f = document.getElementById(id);
  try { if (f) f.style.height = f.contentWindow.document.body.scrollHeight + 'px'; } catch (e) { }
}
function getIfrmHijo() { return document.getElementById('PruebaIFR'); }
/* A script by its address, then hecho. */
function loadScript(url, hecho) { var s = document.createElement('script'); s.src = url; s.onload = hecho; document.head.appendChild(s); }
/* The form the designer opens next (ajxtool SetFormToLoad), before the designer's window opens. */
function SetFormToLoad(nombre) { LlamarAjax('ws/ajxtool.asmx/SetFormToLoad', { idvsesion: $('#HiddenCurrentValueFormXPage').val(), value: nombre }, null, true); }
"

    ''' <summary>
    ''' PWAviso is the fixed bar that PWAviso() shows above the page (z-index 2000). PWEnEspera is
    ''' the class that ShowPantallaEnEspera sets on body; its !important makes the wait cursor
    ''' override every element's own cursor until HidePantallaEnEspera removes the class.
    ''' </summary>
    Private Const ESTILO_BASE As String = "
.PWAviso{position:fixed;top:0;left:0;right:0;z-index:2000;padding:8px 12px;cursor:pointer}
.PWAvisoError{background:#f2dede;color:#a94442}.PWAvisoWarning{background:#fcf8e3;color:#8a6d3b}.PWAvisoInfo{background:#d9edf7;color:#31708f}
.PWEnEspera,.PWEnEspera *{cursor:wait!important}
.PWTextError,.PWMensajeError{color:#a94442}
.PWTextBoxError,.PWTextBoxConErrorNum{border-color:#a94442;background:#fdf7f7}
.PWLabelObligatorio:after,.PWTabObligatorio:after{content:' *';color:#a94442}
.PWTextBoxObligatorio,.PWCheckBoxObligatorio{border-left:3px solid #a94442}
.PWTextBoxCambiado{background:#fcf8e3}
.PWTextBoxDisabled,.PWCheckBoxDisabled,.PWButtonDisabled{background:#eee;cursor:not-allowed}
.PWTableRowDisabled{color:#999}.PWTableHeaderOculta{display:none}
.PWcabecera_toolbar{list-style:none;margin:0;padding:0}.PWcabecera_toolbar>li{display:inline-block;vertical-align:top;margin-right:6px}
.PWFondoFormularioIntR{position:relative}
.PWformulario_menu{display:block!important;position:relative}.PWformulario_menu>.PWcabecera_toolbar{position:absolute;right:0;top:0}
.PWTable{border-collapse:collapse}.PWTableCellHeader{background:#9999cc;color:#fff;padding:3px;text-align:left}
.PWTableCell{border-bottom:1px solid #ddd;padding:3px;vertical-align:top}.PWTableRow2{background:#f5f5f5}
.PWTableRowSelected{background:#dde}.rowmarcado{background:#fff8dc}.rowdestacado{font-weight:bold}
.PWOrdenAsc:after{content:' \25B2'}.PWOrdenDesc:after{content:' \25BC'}
.PWDiseniar{display:inline-block;min-width:18px;min-height:18px;margin-right:4px;cursor:pointer;text-align:center;color:#337ab7;position:relative;z-index:1}
.PWDiseniar.form:before,.PWDiseniar.cform:before{content:'\270E'}.PWDiseniar.xml:before{content:'\21BB'}
.PWLink,.PWformulario_menu_btn>a{cursor:pointer}.PWLink{color:#337ab7}.PWformulario_menu_btn_pushed>a{font-weight:bold}
"

End Class
