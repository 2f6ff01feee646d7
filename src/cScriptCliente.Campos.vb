''' <summary>
''' The client functions of the field controls (cControlCampo*, the subform grids).
''' </summary>
Partial Public Class cScriptCliente

    ''' <summary>
    ''' Doubled quotes inside this literal reach the browser as single double quotes. pwResultado
    ''' accepts the server's answer as JSON text or as an object. It runs each script in its
    ''' resultado array globally, first swapping every [%nbctrl%] for the control's name when one is
    ''' given. ValidarCampoCCC judges only a full 20-character account. The first control digit
    ''' comes from '00' plus bank and branch, the second from the account alone. Each uses weights
    ''' 1,2,4,8,5,10,9,7,3,6, then 11 minus the sum modulo 11, with 11 giving 0 and 10 giving 1. For
    ''' example, 0000000001 sums to 6, giving 5.
    ''' </summary>
    Private Const SCRIPT_CAMPOS As String = "
var oldAlert = window.alert;
function pwCampoValor(id) { var e = document.getElementById(id); return e ? e.value : null; }
function pwTecla(e) { return e.which || e.keyCode; }
function pwEsControl(e) { var k = pwTecla(e); return e.ctrlKey || e.altKey || e.metaKey || k < 32 || (e.key && e.key.length > 1); }
function pwParaId(id) { return String(id).replace(/\./g, '_').replace(/-/g, '__'); }
function pwResultado(r, nbctrl) {
  if (!r) return;
  var o = typeof r == 'string' ? JSON.parse(r) : r;
  $.each(o.resultado || [], function (i, s) { if (s) $.globalEval(nbctrl ? s.split('[%nbctrl%]').join(nbctrl) : s); });
  return o;
}

/* The values of the controls, for the form that GetForm<form> sends to the calculations. */
function get_cControlCampoInputText(n) { return pwCampoValor('TXT_' + n); }
function get_cControlCampoCCCCorto(n) { return pwCampoValor('TXT_' + n); }
function get_cControlCampoCCC(n) {
  if (!document.getElementById('TXTBANCO_' + n)) return null;
  return pwCampoValor('TXTBANCO_' + n) + pwCampoValor('TXTSUCURSAL_' + n) + pwCampoValor('TXTDCONTROL_' + n) + pwCampoValor('TXTCUENTA_' + n);
}
function get_cControlCampoCheckBox(n) { var c = document.getElementById('CHK_' + n); return c ? (c.checked ? '1' : '0') : null; }
function get_cControlCampoCombo(n) { return pwCampoValor('DROPD_' + n); }
function get_cControlCampoComboDD(n) { return pwCampoValor('DROPDHID_' + n); }
function get_cControlCampoFecha(n) { return pwCampoValor('DATTXT_' + n); }
function get_cControlCampoHora(n) { return pwCampoValor('DATTXT_' + n); }
function get_cControlCampoFechaHora(n) {
  var f = pwCampoValor('DATTXT_' + n), h = pwCampoValor('DATTXT_' + n + '_Hora');
  return f == null ? null : $.trim(f + ' ' + (h || ''));
}
function auxFGetsubForm(getForm, arrC) { var b = getForm(''); if (b) arrC.push(b.Formulario); }

/* Calculations and actions answered by the server with the scripts to run. */
function calculoAsincrono(n, getForm, campo) {
  LlamarAjax('ajxtool.asmx/EjecutarCalculoAsincrono', { JSONDatos: JSON.stringify(getForm(campo)) }, function (r) { pwResultado(r); });
}
function CampoFormOnClickAsincrono(campo, idsel, getForm, n) {
  LlamarAjax('ajxtool.asmx/EjecutarAccionAlEditarAsincrono', { JSONDatos: JSON.stringify(getForm(campo)), idsel: String(idsel) }, function (r) { pwResultado(r, n); });
}
function EjecutarAccionPorDefectoCampoForm(n, idsel) {
  $('#CAMPOFORM_HIDDENIDSEL' + n).val(idsel);
  $('#BTNAccionForm_' + n).click();
}
function CampoFormDeleteAsync(img, campo, idsel, getForm) {
  LlamarAjax('ajxtool.asmx/DeleteRegistroCampoForm', { JSONDatos: JSON.stringify(getForm(campo)), idsel: String(idsel) }, function (r) {
    var o = pwResultado(r);
    HidePantallaEnEspera();
    if (o && !o.mensajeError) $(img).closest('tr').remove();
  });
}
/* A call answered at once, its answer in value, as the controls' scripts read it. */
function pwAjaxValor(ruta, datos) { var r = { value: '' }; LlamarAjax(ruta, datos, function (d) { r.value = d; }, true); return r; }
function Ajax_ContenidoHTMLAsincrono(id, proc) { return pwAjaxValor('ajxtool.asmx/ContenidoHTMLAsincrono', { Id: String(id), ProcedimientoFormularioAsincrono: proc }); }
/* The autocompletes of the text and employee fields (named by their controls' properties). */
function autocomplete_ajax_UiText(q, f, id, s, c) { return pwAjaxValor('ajxtool.asmx/autocompleteUiText', { query: q, nbForm: f, IdValue: String(id), IdVsesion: s, nbcampo: c }); }
function autocomplete_Ajax_UiList(q, f, id, s, c) { return pwAjaxValor('ajxtool.asmx/autocompleteUiList', { query: q, nbForm: f, IdValue: String(id), IdVsesion: s, nbcampo: c }); }
function autocomplete_Ajax_Selected(v, l, f, id, s, c) { return pwAjaxValor('ajxtool.asmx/autocompleteUiSelected', { value: String(v), Name: l, nbForm: f, IdValue: String(id), IdVsesion: s, nbcampo: c }); }
function CAMPOFORM_AJAXSELECT(clave, idchk) {
  LlamarAjax('ajxtool.asmx/SeleccionaEnBD', { ClaveInsercion: clave, Value: document.getElementById(idchk).checked }, function (r) { pwResultado(r); });
}
function show_timezoneList() {
  var e = this, c = $(e).closest('[id^=CONT_]'), f = c.find('input[id^=DATTXT_]').not('[id$=_Hora]').val(), h = c.find('input[id$=_Hora]').val() || '';
  LlamarAjax('ajxtool.asmx/show_timezoneList', { dt: f || '', hr: h, s: h.split(':').length > 2 }, function (t) { e.title = t || ''; });
}
function hide_timezoneList() { this.title = ''; }

/* Postbacks: the hidden field the control names, then its hidden button. */
function EjecutaCalculo(n) { $('#COMBOBTNCALC_' + n).click(); }
function CambiaComboPadre(n, sel) { $('#DROPDHID_' + n).val(sel.value); $('#COMBOBTNCAMBIA_' + n).click(); }
function OrderColumnCampoForm(col, n) { $('#CAMPOFORM_HIDDENNUMORDER' + n).val(col); $('#CAMPOFORM_BTORDENAR' + n).click(); }
function SelectRowCampoFormButton_(n, id, boton) { $('#CAMPOFORM_HIDDENIDSEL_IDSEL4BUTTON' + n).val(id); $('#' + boton).click(); }
function SelectRowCampoForm_(tr, n) {
  var p = 'CAMPOFORM_TR_' + n, id = tr.id.substring(tr.id.indexOf(p) + p.length);
  $(tr).addClass('PWTableRowSelected');
  $('#CAMPOFORM_BUTTONROWINFO' + n + id).click();
}
function SelectRowSiSeleccionado(n) {
  var v = $('#CAMPOFORM_HIDDENIDSEL' + n).val();
  if (v) $('#CAMPOFORM_TR_' + n + pwParaId(v)).addClass('PWTableRowSelected');
}
function StopEvent(e) { e = e || window.event; if (e.stopPropagation) e.stopPropagation(); e.cancelBubble = true; }
function ElControlHaSidoTocado(id) { $('#' + id).val('1'); }

/* The subform grids. */
function AjustarTamanioCampoFormulario(tabla, cont) {
  var c = $('#' + cont);
  if ($('#' + tabla).outerWidth() > c.width()) c.css('overflow-x', 'auto');
}
function dimensionarTablaResponsive() { $('.PWCajaTabla').each(function () { $(this).css('max-width', $(this).parent().width()); }); }
function fijarAllCabecerasPlan() { $('table.PWHFix th').css({ position: 'sticky', top: 0, zIndex: 1 }); }
function MaintainScrollPosition() {
  $(function () {
    $('input.CAMPOFORM_HIDDENSCRLLV').each(function () {
      var v = this, n = v.id.substring('CAMPOFORM_HIDDENSCRLLV'.length), h = document.getElementById('CAMPOFORM_HIDDENSCRLLH' + n), c = $('#CAMPOFORM_DIVCONTENEDORTABLA' + n);
      c.scrollTop(+v.value || 0).scrollLeft(h ? +h.value || 0 : 0).off('scroll.pw').on('scroll.pw', function () { v.value = c.scrollTop(); if (h) h.value = c.scrollLeft(); });
    });
  });
}
function campoform_expandCollapse() {
  var tr = $(this), t = tr.closest('table'), hijos = t.find('tr.' + tr.attr('data-controla')).not(tr), abrir = tr.hasClass('hiddenChilds');
  tr.toggleClass('hiddenChilds', !abrir);
  if (abrir) {
    hijos.removeClass('hiddenEl');
    hijos.filter('.hiddenChilds').each(function () { t.find('tr.' + $(this).attr('data-controla')).not(this).addClass('hiddenEl'); });
  } else hijos.addClass('hiddenEl');
  var h = $('#HiDExpandCollapseStatus_' + tr.attr('data-comp')), g = tr.attr('data-identifgr');
  var l = $.grep((h.val() || '').split(';'), function (x) { return x && x.split(':')[0] != g; });
  l.push(g + ':' + (abrir ? 1 : 0));
  h.val(l.join(';'));
}
function campoform_expandCollapse_status(n) {
  $.each(($('#HiDExpandCollapseStatus_' + n).val() || '').split(';'), function (i, x) {
    var p = x.split(':'), tr = $('tr[data-comp=\'' + n + '\'][data-identifgr=\'' + p[0] + '\']');
    if (p.length == 2 && tr.length && tr.hasClass('hiddenChilds') == (p[1] == '1')) campoform_expandCollapse.call(tr[0]);
  });
}

/* Combos. */
function CoMboVsTextBox(n) {
  var s = document.getElementById('DROPD_' + n); if (!s) return;
  var o = s.options[s.selectedIndex], bg = o ? o.style.backgroundImage : '';
  $('#DROPDHID_' + n).val(s.value);
  $('#DROPDTXT_' + n).val(o ? o.text : '').css('background-image', bg);
  s.style.backgroundImage = bg;
}
function combo_dropdown_Select(n, clave, idli, a, multiple) {
  var h = document.getElementById('DROPDHID_' + n), t = document.getElementById('DROPDTXT_' + n), l = $('#DROPD_' + n);
  if (!h) return;
  if (multiple) {
    var v = $.grep(h.value.split(','), function (x) { return x != '' && x != clave; });
    if (idli && !$('#' + idli).hasClass('selected')) v.push(clave);
    if (idli) $('#' + idli).toggleClass('selected');
    h.value = v.join(',');
    if (t) t.value = l.find('li.selected > a').map(function () { return $(this).text(); }).get().join(';');
  } else {
    l.find('li').removeClass('selected');
    if (idli) $('#' + idli).addClass('selected');
    h.value = clave;
    if (t) { t.value = a ? $(a).text() : ''; t.style.backgroundImage = a ? a.style.backgroundImage : ''; }
    $(h).closest('.dropdown').removeClass('open');
  }
  if (h.onchange) h.onchange();
}
function hora_dropdown_Select(id, a) { $('#' + id).val($(a).text()).change(); }
function EditarSelectorAbiertoOConaltas(n, codigo, cancelar) {
  var s = $('#DROPD_' + n), ed = $('#COMBOABIERTOTXTVALOR1_' + n + ',#COMBOABIERTOIMGBTNVALOR1_' + n + ',#COMBOABIERTOIMGBTNCANCEL1_' + n + ',#COMBOABIERTOTXTVALOR_' + n + ',#COMBOABIERTOIMGBTNVALOR_' + n + ',#COMBOABIERTOIMGBTNCANCEL_' + n);
  if (!cancelar && s.val() == '--*--') { s.hide(); ed.show(); ed.filter('input').val('').focus(); return; }
  if (cancelar) { ed.hide(); s.show().val(''); CoMboVsTextBox(n); }
  if (codigo) $.globalEval(codigo);
}
function ShowLoadField(id) { $('#' + id).addClass('PWCargando'); }
function HideLoadField(id) { $('#' + id).removeClass('PWCargando'); }
function ShowPantallaMensaje(msj, titulo, tipo, tiempo) {
  var d = $('<div class=""PWPantallaMensaje alert""></div>').addClass('alert-' + (tipo && tipo != 'info' ? tipo : 'info')).text(msj).appendTo('body');
  if (titulo) d.prepend($('<b></b>').text(titulo + ' '));
  d.click(function () { d.remove(); });
  if (tiempo) setTimeout(function () { d.remove(); }, tiempo);
}
function MostrarEditorDeTextoDelSelectorDeEmpleados(ver, n) {
  $('#TXTEDIT_' + n + ',#IMGBTOEDITCANCEL_' + n).toggle(ver);
  $('#TXT_' + n + ',#IMGBTOEDIT_' + n).toggle(!ver);
  if (ver) $('#TXTEDIT_' + n).focus();
}

/* Keys: numbers only, control keys only, Enter to the next field. */
function solo_caracter_de_control(e) { if (!pwEsControl(e)) e.preventDefault(); }
function solonum_Entero(e, ctrl, max) {
  if (pwEsControl(e)) return;
  var c = String.fromCharCode(pwTecla(e));
  if (c == '-' && ctrl && ctrl.selectionStart == 0 && ctrl.value.indexOf('-') < 0) return;
  if (c < '0' || c > '9' || (max && ctrl && ctrl.value.length >= max && ctrl.selectionStart == ctrl.selectionEnd)) e.preventDefault();
}
function solonum_Decimal(ctrl, e, max, sep) {
  if (pwEsControl(e)) return;
  var c = String.fromCharCode(pwTecla(e)); sep = sep || ',';
  if (c == sep) { if (ctrl.value.indexOf(sep) >= 0) e.preventDefault(); return; }
  if (c == '.') return;
  solonum_Entero(e, ctrl, max);
}
function solonum_Txt(e, ctrl) { solonum_Entero(e, ctrl, null); }
function solo_RangoEntero(ctrl, max, min) {
  var v = parseInt(ctrl.value.replace(/[^0-9-]/g, ''), 10);
  if (isNaN(v)) return;
  if (max != null && v > max) ctrl.value = max;
  else if (min != null && v < min && String(v).length >= String(min).length) ctrl.value = min;
}
function QuitarCaracteresNoNumericos(ctrl, entero, sepDecimal, sepMiles) {
  var ok = '0123456789-' + (entero ? '' : sepDecimal + sepMiles), v = '';
  for (var i = 0; i < ctrl.value.length; i++) if (ok.indexOf(ctrl.value.charAt(i)) >= 0) v += ctrl.value.charAt(i);
  ctrl.value = v;
}
function tabular(e, ctrl) {
  if (pwTecla(e) != 13) return;
  e.preventDefault();
  var l = $('.PWTABENTER:visible').not('[readonly],[disabled]'), i = l.index(ctrl);
  if (i >= 0 && i + 1 < l.length) l.eq(i + 1).focus();
}
function teclaEvento(e) { return pwTecla(e || window.event); }

/* Bank account (cCCC), NIF, CIF and NIE (cNIF, cCIF, cNIE), as the server checks them. */
function pwDigitoCCC(diez) {
  var p = [1, 2, 4, 8, 5, 10, 9, 7, 3, 6], s = 0;
  for (var i = 0; i < 10; i++) s += (+diez.charAt(i)) * p[i];
  var d = 11 - s % 11; return d == 11 ? 0 : d == 10 ? 1 : d;
}
function ValidarCampoCCC(b, s, d, c) {
  var v = $.map([b, s, d, c], function (id) { return $('#' + id).val() || ''; }), t = v.join('');
  var mal = t.length == 20 && (!/^\d{20}$/.test(t) || v[2] != '' + pwDigitoCCC('00' + v[0] + v[1]) + pwDigitoCCC(v[3]));
  $('#' + b + ',#' + s + ',#' + d + ',#' + c).toggleClass('PWTextBoxError', mal);
  return !mal;
}
function ValidarCampoCCC_Banco(el, b, s, d, c) { return ValidarCampoCCC(b, s, d, c); }
function ValidarCampoCCC_Sucursal(el, b, s, d, c) { return ValidarCampoCCC(b, s, d, c); }
function ValidarCampoCCC_Control(el, b, s, d, c) { return ValidarCampoCCC(b, s, d, c); }
function DesplazamientoCursorCCC_(el, sig, ant, largo) {
  var e = window.event, k = e ? pwTecla(e) : 0;
  if (k == 8 && el.value == '' && ant) { $('#' + ant).focus(); return; }
  setTimeout(function () { if (sig && e && !pwEsControl(e) && el.value.length >= largo) $('#' + sig).focus().select(); }, 0);
}
var pwLetrasNIF = 'TRWAGMYFPDXBNJZSQVHLCKE';
function pwNumeroConLetra(v) { return /^\d{1,8}[A-Z]$/.test(v) && pwLetrasNIF.charAt(parseInt(v, 10) % 23) == v.slice(-1); }
function pwCIF(v) {
  if (!/^[ABCDEFGHJNPQRSUVW]\d{7}.$/.test(v)) return false;
  var s = 0;
  for (var i = 1; i <= 7; i++) { var d = +v.charAt(i); if (i % 2) { d *= 2; s += Math.floor(d / 10) + d % 10; } else s += d; }
  var c = (10 - s % 10) % 10, dado = v.charAt(8), o = v.charAt(0);
  if ('PQRSNW'.indexOf(o) >= 0) return dado == 'JABCDEFGHI'.charAt(c);
  if ('ABEH'.indexOf(o) >= 0) return dado == '' + c;
  return dado == '' + c || dado == 'JABCDEFGHI'.charAt(c);
}
function completarCampoLetraNif(el, idLetra) { var v = el.value.replace(/\D/g, ''); $('#' + idLetra).val(v ? pwLetrasNIF.charAt(parseInt(v, 10) % 23) : ''); }
function ValidarCampoCifNif(idTxt, idTipo) {
  var t = document.getElementById(idTxt), v = t.value.toUpperCase().replace(/[ .-]/g, '');
  var tipo = pwNumeroConLetra(v) ? 2 : pwCIF(v) ? 1 : (/^[XYZ]/.test(v) && pwNumeroConLetra('XYZ'.indexOf(v.charAt(0)) + v.substring(1)) && v.length == 9) ? 3 : 0;
  t.style.color = tipo ? '' : '#FF0000';
  if (tipo) $('#' + idTipo).val(tipo);
}

/* Files: drop on a file field or on a subform, the image's upload, the file's name. */
function overDropFile(el, e) { e.preventDefault(); $(el).addClass('PWDropFileOver'); }
function leaveDropFile(el, e) { $(el).removeClass('PWDropFileOver'); }
function pwSubirArchivo(el, archivo, hecho) {
  var f = new FormData();
  f.append('idvsesion', $('#HiddenCurrentValueFormXPage').val());
  f.append('nombrecontrol', el.getAttribute('data-ctrl'));
  f.append('nombreform', el.getAttribute('data-nbform'));
  f.append('idregistro', el.getAttribute('data-idreg'));
  f.append('file', archivo);
  $.ajax({ type: 'POST', url: cUtilUrlPathName + '/ajxtool.asmx/LoadFileByDrop', data: f, processData: false, contentType: false, dataType: 'text',
    success: function (x) { var r = $($.parseXML(x)).text(); if (r.indexOf('|') < 0) showError(r); else hecho(r.split('|')[0]); },
    error: function (x) { TrataErrAjax('LoadFileByDrop', x); } });
}
function DropFile(el, e) {
  e.preventDefault(); leaveDropFile(el, e);
  var n = el.id.substring('CONTROLSELECTORARCHIVOS_'.length), a = e.dataTransfer.files;
  if (a.length) pwSubirArchivo(el, a[0], function (nombre) { $('#TXT_' + n + ',#HIDDTXTOLD_' + n).val(nombre); $('#TXT_' + n).change(); });
}
function DropFilesForm(el, e) {
  e.preventDefault(); leaveDropFile(el, e);
  var a = e.dataTransfer.files, quedan = a.length;
  $.each(a, function (i, f) { pwSubirArchivo(el, f, function () { if (--quedan == 0) $('#BTN_' + el.getAttribute('data-ctrl')).click(); }); });
}
function MostrarFileUploadImagen(idImagen, idSubir) { $('#' + idSubir).show(); }
function OcultarFileUploadImagen(idSubir) { $('#' + idSubir).hide(); }
function ConfirmarBorradoDeNombre(txt, idAnterior, msj) { if ($.trim(txt.value) == '') { alert(msj); txt.value = $('#' + idAnterior).val(); } }
function controlWeb_MailTo(id) { var v = $('#' + id).val(); if (v) window.location.href = 'mailto:' + v; }
function TextAreaExpandir(falso, idT) { $(falso).hide(); $('#' + idT).show().focus(); }
function TextAreaContraer(t, idFalso, largo) {
  var v = t.value;
  $('#' + idFalso).val(largo > 0 && v.length > largo ? $.trim(v.substring(0, largo)) + '..' : v).show();
  $(t).hide();
}

/* The code editor field: Ace in a box over the page, with the form's snippets (GetSnippetCampo). */
function ShowAceEditor(nbform, idreg, n, valor, modo, campo, titulo, ayuda, soloLectura) {
  var caja = $('<div class=""PWAceEditor""><div class=""PWAceTitulo""></div><div class=""PWAceCodigo""></div><div class=""PWAceAyuda""></div><div class=""PWAceBotones""><button type=""button"" class=""btn btn-primary"">OK</button> <button type=""button"" class=""btn btn-default"">X</button></div></div>').appendTo('body');
  caja.find('.PWAceTitulo').text(titulo); caja.find('.PWAceAyuda').text(ayuda || '');
  ace.require('ace/ext/language_tools').snippetCompleter.identifierRegexps = [/[a-zA-Z_0-9\$\-\.\u00A2-\u2000\u2070-\uFFFF]/];
  var ed = ace.edit(caja.find('.PWAceCodigo')[0]);
  ed.session.setMode('ace/mode/' + modo);
  ed.setOptions({ enableBasicAutocompletion: true, enableLiveAutocompletion: true, enableSnippets: true, readOnly: soloLectura });
  ed.setValue(valor || '', -1); ed.focus();
  LlamarAjax('ajxtool.asmx/GetSnippetCampo', { nbform: nbform, idform: String(idreg), idvsesion: $('#HiddenCurrentValueFormXPage').val(), campo: campo, Tipocodigo: modo == 'javascript' ? 1 : 0 }, function (t) {
    var m = ace.require('ace/snippets').snippetManager;
    if (t) m.register(m.parseSnippetFile(t), modo);
  });
  caja.find('button').click(function () {
    if (this.className.indexOf('btn-primary') >= 0 && !soloLectura) $('#TXT_' + n).val(ed.getValue()).change();
    ed.destroy(); caja.remove();
  });
}
"

    ''' <summary>
    ''' These are the classes the field script toggles at run time. hiddenEl hides the subform rows
    ''' that campoform_expandCollapse collapses. PWTableRowSelected marks the rows picked by
    ''' SelectRowCampoForm_ and SelectRowSiSeleccionado. PWDropFileOver outlines a drop target
    ''' between overDropFile and leaveDropFile. PWCargando dims a field between ShowLoadField and
    ''' HideLoadField. The message box and the Ace editor box are fixed at z-index 3000 so they stay
    ''' above the page. Removing any of these rules leaves the matching script call with no visible
    ''' effect.
    ''' </summary>
    Private Const ESTILO_CAMPOS As String = "
.hiddenEl{display:none}
.PWTableRowSelected{background:#dde}
.PWDropFileOver{outline:2px dashed #39f}
.PWCargando{opacity:.6;cursor:progress}
ul.PWArbolOculto{display:none}
.PWPantallaMensaje{position:fixed;top:10px;left:50%;transform:translateX(-50%);z-index:3000;cursor:pointer}
.PWAceEditor{position:fixed;top:5%;left:10%;width:80%;height:80%;z-index:3000;background:#fff;border:1px solid #888;padding:8px;display:flex;flex-direction:column}
.PWAceCodigo{flex:1;min-height:200px}
.PWAceTitulo{font-weight:bold;margin-bottom:4px}
.PWAceBotones{text-align:right;margin-top:4px}
div:has(> .input-group-addon){display:flex;align-items:flex-start}
.input-group-addon{width:auto}
.grupofecha{display:inline-block}
.ui-datepicker-trigger{cursor:pointer;vertical-align:middle}
.grupofecha,.hasTimeEntry,.PWControlCCCini,.PWControlCCCmid,.PWControlCCCfin,.PWControlAdOnNIF,select[id^=DDLISTTIPODOC_]{padding:2px 4px}
"

End Class
