Imports System.Web.UI

''' <summary>
''' The program's own client script and style sheet, plain JavaScript on jQuery and CSS, written
''' into every page. Its parts: the pages' common functions (here), the field controls'
''' (cScriptCliente.Campos.vb) and those of the process page, agenda, Kanban, diagrams and
''' repository (cScriptCliente.Proceso.vb).
''' </summary>
Partial Public Class cScriptCliente

    Friend Shared Function Script() As String
        Return SCRIPT_BASE & SCRIPT_CAMPOS & SCRIPT_PROCESO
    End Function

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
        Dim Raiz As String = aPagina.Request.ApplicationPath.TrimEnd("/"c)
        Dim H As New Text.StringBuilder
        For Each Hoja As String In {"/JsLibs/bootstrap/css/bootstrap.min.css", "/JsLibs/jquery-ui/jquery-ui.min.css"}
            H.Append("<link rel='stylesheet' href='" & Raiz & Hoja & "'/>" & vbCrLf)
        Next
        H.Append("<style>" & Estilo() & "</style>" & vbCrLf)
        For Each Libreria As String In {"/js/jquery.min.js", "/JsLibs/jquery-ui/jquery-ui.min.js", "/JsLibs/bootstrap/js/bootstrap.min.js"}
            H.Append("<script src='" & Raiz & Libreria & "'></script>" & vbCrLf)
        Next
        H.Append("<script>var cUtilUrlPathName = " & _Comunes.cUtilCadena.Str2JavascriptParametro(Raiz, "'") & ";" & vbCrLf &
                 Script() & "</script>" & vbCrLf)
        Return New LiteralControl(H.ToString)
    End Function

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
function TrataErrAjax(codigo, xhr) { HidePantallaEnEspera(); showError(codigo + ': ' + xhr.status + ' ' + xhr.statusText); }
/* The alerts (cUtilMisc.getJavascript_MensajeInfo): a line at the top of the page, closed by a click. */
function PWAviso(clase, mensaje, titulo) {
  var d = $('#PWAviso');
  if (!d.length) d = $(""<div id='PWAviso' onclick='$(this).hide();'></div>"").appendTo(document.body);
  d.attr('class', 'PWAviso ' + clase).text((titulo ? titulo + ': ' : '') + (mensaje || '')).show();
}
function showError(mensaje, titulo) { PWAviso('PWAvisoError', mensaje, titulo); }
function showWarning(mensaje, titulo) { PWAviso('PWAvisoWarning', mensaje, titulo); }
function showInfo(mensaje, titulo) { PWAviso('PWAvisoInfo', mensaje, titulo); }
/* The wait while the server works. */
function ShowPantallaEnEspera() { $('body').addClass('PWEnEspera'); }
function HidePantallaEnEspera() { $('body').removeClass('PWEnEspera'); }
"

    Private Const ESTILO_BASE As String = "
.PWAviso{position:fixed;top:0;left:0;right:0;z-index:2000;padding:8px 12px;cursor:pointer}
.PWAvisoError{background:#f2dede;color:#a94442}.PWAvisoWarning{background:#fcf8e3;color:#8a6d3b}.PWAvisoInfo{background:#d9edf7;color:#31708f}
.PWEnEspera,.PWEnEspera *{cursor:wait!important}
.PWTextError{color:#a94442}
"

End Class
