''' <summary>
''' The part of the program's client script for the process page (WFProceso: its participants,
''' timetable, states, mark, answers, documents, client and project, as cAuxProceso renders them
''' and ajxtool serves them), the agenda view of a form (cControlCampoFormularioVistaAgenda), and
''' the context menus of cMenuContextual (through the RightContext stand-in of stubs/).
''' </summary>
Partial Public Class cScriptCliente

    ''' <summary>
    ''' Most handlers here get an array back: a non-empty r[0] is an error shown through showError,
    ''' and the handler stops. WFProceso_Seccion puts r[2] in the section title and r[3] as its
    ''' HTML, then evaluates r[4]. Reloading participants also reloads the timetable with r[1], but
    ''' only when that box exists. A single uploaded file goes to LoadFileByFUp as
    ''' myidvsesion/MyFile; several go to Agenda_LoadMasiveFiles as idvsesion/MyFile0, MyFile1 and
    ''' so on. An answer starting with ERROR: is shown without that prefix, and the list reloads
    ''' either way. The searchers attach on DOM ready, only when the autocomplete plugin and their
    ''' input exist.
    ''' </summary>
    Private Const SCRIPT_PROCESO As String = "
function WFProceso_Identif() { return $('#identif').val(); }
function WFProceso_Seccion(nombre, r) {
  if (r[0]) { showError(r[0]); return; }
  $('#WFProceso_' + nombre + '_Titulo').text(r[2]);
  $('#WFProceso_' + nombre + '_Contenido').html(r[3]);
  if (r[4]) eval(r[4]);
}
function WFProceso_RecargarParticipantes() {
  LlamarAjax('ajxtool.asmx/ReloadParticipante', { identif: WFProceso_Identif() }, function (r) {
    WFProceso_Seccion('Participantes', r);
    if (document.getElementById('WFProceso_Horario')) CargarHorarioParticipantes(r[1]);
  });
}
function WFProceso_RecargarArchivos() {
  LlamarAjax('ajxtool.asmx/ReloadListaArchivos', { identif: WFProceso_Identif() }, function (r) { WFProceso_Seccion('Documentos', r); });
}
function CambiarModoParticipante(el, identif, c) {
  LlamarAjax('ajxtool.asmx/agendaCambiarModoParticipante', { identif: identif, c: c }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    el.style.backgroundImage = ""url('"" + r[1] + ""')"";
    el.title = r[2];
    if (r[3]) $('#WFProceso_Estado').text(r[3]);
  });
}
function solicitarRespuesta(identif, el) {
  var c = el.id.replace('ImageButtonSolicitarRespuesta_', '');
  LlamarAjax('ajxtool.asmx/agendaSoliciturRespuesta', { identif: identif, c: c }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    el.style.backgroundImage = ""url('"" + r[1] + ""')"";
    el.title = r[2];
    $('#EstadoSolicitarRespuesta_' + c).html(r[3] || '');
  });
}
function QuitarParticipante(el, identif, c, self) {
  LlamarAjax('ajxtool.asmx/agendaQuitarParticipante', { identif: identif, c: c }, function (r) {
    if (r) { showError(r); return; }
    if (self) WFProceso_Cerrar(); else WFProceso_RecargarParticipantes();
  });
}
function CargarHorarioParticipantes(id) {
  var f = document.getElementById('WFProceso_Horario_Fecha');
  LlamarAjax('ajxtool.asmx/CargarHorarioParticipantes', { IdAgenda: String(id), strFechaHorario: f ? f.value : '', strFechaAgenda: '', strHoraMinuto: $('#WFProceso_Hora').val() || '', StrDurHoraMinuto: $('#WFProceso_Duracion').val() || '' },
    function (r) { $('#WFProceso_Horario').html(r); });
}
function ActualizarHorario(id) {
  var f = document.getElementById('WFProceso_Horario_Fecha');
  if (f) f.value = f.defaultValue;
  CargarHorarioParticipantes(id);
}
function WFProceso_CambiarEstado(id, est) {
  LlamarAjax('ajxtool.asmx/CambiarEstadoXActividad', { IdAgenda: String(id), DurEstValue: '', est: est }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    if (r[1]) $('#WFProceso_Estado').text(r[1]);
    if (r[3]) $('#WFProceso_Estados').html(r[3]);
    WFProceso_RecargarParticipantes();
  });
}
function Actividad_MarcarParaPendiente(id, el) { WFProceso_CambiarEstado(id, 0); }
function Actividad_MarcarParaFinalizar(id, el) { WFProceso_CambiarEstado(id, 1); }
function Actividad_MarcarParaMensaje(id, el) { WFProceso_CambiarEstado(id, 2); }
function WFProceso_Marcar(el) {
  LlamarAjax('ajxtool.asmx/agendaMarca', { identif: WFProceso_Identif() }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    el.value = r[3];
  });
}
function WFProceso_Cerrar() {
  LlamarAjax('ajxtool.asmx/agendaClose', { identif: WFProceso_Identif(), nw: false, tk: false }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    eval(r[1]);
  });
}
function WFProceso_Responder() {
  var t = document.getElementById('WFProceso_TxtRespuesta'), idf = WFProceso_Identif();
  if (!t.value) return;
  LlamarAjax('ajxtool.asmx/agendaRespuestaResponder', { identif: idf, t: $('#WFProceso_RespATodos').prop('checked'), c: $('#WFProceso_RespConcluir').prop('checked'), r: t.value }, function (r) {
    if (r[0]) { showError(r[0]); return; }
    t.value = '';
    LlamarAjax('ajxtool.asmx/CargarRespuestasAsinc', { IdVsesion: idf, RNS: '' }, function (h) { $('#WFProceso_Respuestas_Contenido').html(h); });
  });
}
function ListaArchivos_changeDesc(el, fid) {
  LlamarAjax('ajxtool.asmx/ListaArchivos_changeDesc', { identif: WFProceso_Identif(), fid: fid, desc: el.value }, function (r) { if (r) showError(r); });
}
function ListaArchivos_Remove(identif, fid) {
  LlamarAjax('ajxtool.asmx/ListaArchivos_Remove', { identif: identif, fid: fid }, function (r) {
    if (r[0]) showError(r[0]); else if (r.length > 3) WFProceso_Seccion('Documentos', r);
  });
}
function WFProceso_SubirArchivos() {
  var f = document.getElementById('WFProceso_Archivos'), uno = f.files.length == 1, datos = new FormData();
  if (!f.files.length) return;
  datos.append(uno ? 'myidvsesion' : 'idvsesion', WFProceso_Identif());
  for (var i = 0; i < f.files.length; i++) datos.append(uno ? 'MyFile' : 'MyFile' + i, f.files[i]);
  $.ajax({ type: 'POST', url: cUtilUrlPathName + '/ajxtool.asmx/' + (uno ? 'LoadFileByFUp' : 'Agenda_LoadMasiveFiles'), data: datos, processData: false, contentType: false, dataType: 'text',
    success: function (x) {
      var r = $($.parseXML(x)).find('string').text();
      if (r.indexOf('ERROR:') == 0) showError(r.substring(6));
      f.value = '';
      WFProceso_RecargarArchivos();
    }, error: function (x) { TrataErrAjax('WFProceso_SubirArchivos', x); } });
}
function WFProceso_CambiarCliente(sel, id) {
  LlamarAjax('ajxtool.asmx/DropDownListCliente_Changed', { IdCliente: sel.value, IdAgenda: String(id) }, function (r) { WFProceso_CambiarProyecto($('#WFProceso_ProyectoLista').html(r)[0], id); });
}
function WFProceso_CambiarProyecto(sel, id) {
  LlamarAjax('ajxtool.asmx/DropDownListProyecto_Changed', { IdProyecto: sel.value, IdAgenda: String(id) }, function () { });
}
function AbrirVentanaTruncada(url, nombre, props) {
  window.open(url, nombre, props !== undefined ? props : 'toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,width=1000,height=800');
}
function WFProceso_Buscador(id, metodo, datos, elegir) {
  if (!$.fn.autocomplete || !document.getElementById(id)) return;
  $('#' + id).autocomplete({ minLength: 2,
    source: function (q, resp) {
      LlamarAjax('ajxtool.asmx/' + metodo, datos(q.term), function (r) {
        var l = JSON.parse((typeof r == 'string' ? r : r[1]) || '[]');
        resp($.map(l, function (i) { return { label: $('<i>').html(i.label).text(), value: i.value }; }));
      });
    },
    select: function (e, ui) { elegir(ui.item); $(this).val(''); return false; } });
}
$(function () {
  var buscar = function (t) { return { query: t, Mode: '', nbForm: '', IdValue: '', IdVsesion: WFProceso_Identif(), nbcampo: '' }; };
  var elegido = function (it, modo) { return { value: it.value, Mode: modo, Name: it.label, nbForm: '', IdValue: '', IdVsesion: WFProceso_Identif(), nbcampo: '' }; };
  WFProceso_Buscador('WFProceso_BuscarParticipante', 'autocompletePartUiSearchList', buscar, function (it) {
    LlamarAjax('ajxtool.asmx/autocompletePartUiSelected', elegido(it, ''), function (r) { if (r) showError(r); else WFProceso_RecargarParticipantes(); });
  });
  WFProceso_Buscador('WFProceso_BuscarDelegado', 'autocompleteDelegUiSearchList', buscar, function (it) {
    LlamarAjax('ajxtool.asmx/autocompleteDelegUiSelected', elegido(it, $('#WFProceso_ModoDelegado').val()), function (r) {
      if (r[1] == 'ok') location.reload(); else showError(r[0] || it.label);
    });
  });
  WFProceso_Buscador('WFProceso_BuscarProyecto', 'autocompleteUiProyectList',
    function (t) { return { buscar: t, nbForm: '', IdValue: '', IdVsesion: WFProceso_Identif(), nbcampo: '' }; }, function (it) {
    LlamarAjax('ajxtool.asmx/autocompleteProyecto_Select', { proy: it.value, IdValue: '', IdVsesion: WFProceso_Identif() }, function (r) {
      if (r[0]) showError(r[0]); else $('#WFProceso_Proyecto').text(r[2]);
    });
  });
});
function MarcaDeSeguimientoCampoForm(nombre, id, marca) {
  LlamarAjax('ajxtool.asmx/agendaMarcaCampoForm', { idagenda: String(id), marca: marca }, function (r) {
    if (r !== true) return;
    $('#CAMPOFORM_BTMARCA' + nombre + '_' + id).css('display', marca ? 'none' : 'inline');
    $('#CAMPOFORM_BTDESMARCA' + nombre + '_' + id).css('display', marca ? 'inline' : 'none');
  });
}
function PreviewAgendaIfrCampoform(nombre, id) {
  var tr = document.getElementById('TRPrevieW_' + nombre + id), td = document.getElementById('TDPrevieW_' + nombre + id);
  if (!tr) return;
  if (tr.style.display != 'none') { tr.style.display = 'none'; td.innerHTML = ''; return; }
  td.innerHTML = ""<iframe style='width:100%;height:300px;border:0' src='./WFProcesoPrint.aspx?id="" + encodeURIComponent(id) + ""&preview=1'></iframe>"";
  tr.style.display = '';
  LlamarAjax('ajxtool.asmx/agendaVistoCampoForm', { idagenda: String(id) }, function (r) {
    var fila = document.getElementById('CAMPOFORM_TR_' + nombre + id);
    if (r === true && fila) fila.style.fontWeight = 'normal';
  });
}
" & Stubs.RightContext.cRightContext.SCRIPT

    ''' <summary>
    ''' .PWicono gives a fixed minimum box with a centred, non-repeating background, because
    ''' CambiarModoParticipante and solicitarRespuesta show their state only by replacing that
    ''' background image. Timetable cells with colspan are positioned relatively so the .ocup and
    ''' .solic bars inside them are placed against the cell. The .solic rule comes after the shared
    ''' one, so its blue overrides the red both start with; swapping the order would paint both red.
    ''' </summary>
    Private Const ESTILO_PROCESO As String = "
.PWicono { display: inline-block; min-width: 24px; min-height: 22px; background-repeat: no-repeat; background-position: center; cursor: pointer; }
.PWRespuestaSolicitada { font-size: smaller; }
#WFProceso_Estados ul { list-style: none; padding: 0; display: inline; }
#WFProceso_Estados li { display: inline; margin-right: 8px; }
#WFProceso_Horario td[colspan] { position: relative; height: 14px; }
#WFProceso_Horario .ocup, #WFProceso_Horario .solic { height: 12px; top: 1px; background: #c66; opacity: .7; }
#WFProceso_Horario .solic { background: #69c; }
#WFProceso_Horario .hora { font-size: 9px; }
"

End Class
