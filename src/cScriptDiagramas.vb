' Serves the diagram fields' client code as fixed text: an HTTP handler picks, from the ending of
' the requested path, the workflow script, the mind-map script or the shared style sheet. Both
' scripts build a JointJS graph and paper in the given div, sized from the arguments or else from
' the div's grandparent, falling back to 800 by 400, and both return an object holding the graph,
' the paper and the current selection. In read-only mode they return before the editing handlers
' are attached. The read-only workflow still opens a phase's form on double click and gets no bar,
' while the read-only mind map keeps a bar with only its download button.
Imports System.Web

''' <summary>
''' The program's own scripts of the diagram fields, served at the paths the controls include them
''' from (registered in web.config): JsLibs/jointJs/planJointWF.js (jointWF_newGraph, the workflow
''' of a process, cControlCampoDiagramaProceso) and JsLibs/jointJs/planJointMind.js
''' (joint_newGraph, a mind map, cControlCampoDiagrama), on JointJS; and their style sheets
''' css/diagramWF.css and css/diagramMindMap.css.
''' </summary>
Public Class cScriptDiagramas
    Implements IHttpHandler

    ''' <summary>
    ''' True lets ASP.NET keep one instance for many requests; the handler has no fields and only
    ''' reads the request and writes constants.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each request gets one whole constant, chosen from the path alone; the query string is not
    ''' part of Request.Path and plays no part.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Lower-cased so that the endings below match whatever casing the page used, e.g.
        ' 'JsLibs/jointJs/planJointWF.js' ends in 'planjointwf.js'.
        Dim Ruta As String = context.Request.Path.ToLowerInvariant
        ' Any path ending in .css, diagramWF.css and diagramMindMap.css alike, is sent as
        ' text/css; every other path is sent as text/javascript.
        context.Response.ContentType = If(Ruta.EndsWith(".css"), "text/css", "text/javascript")
        ' Matched on the ending only. The workflow script opens an element's form by writing 'fs'
        ' (a phase) or 'rs' (anything else) plus its database id into the input
        ' WFDIAGEdtVal_<field> and clicking the button WFDIAGEdtB_<field>, so the page must render
        ' both. Dragging a branch's end onto another phase asks et.lconfirmnewdest and then calls
        ' WFDiagram_changeDest. A drop on empty space, or a refusal, puts the end back where it
        ' was at pointerdown.
        If Ruta.EndsWith("planjointwf.js") Then
            ' The workflow script keeps the server as the store: each edit calls a WFDiagram_
            ' method through llamar, which adds the form, field and page-session ids. An answer
            ' not starting with '{' is shown as an error; otherwise the drawing changes. Organize
            ' lays phases out breadth-first from the initial ones: level L goes to x = 20 + 220·L,
            ' and the k-th phase of a level, in the graph's element order, goes to y = 20 +
            ' 90·(k−1). So a start phase with two successors puts them at (240, 20) and (240,
            ' 110). Unreached phases count as level 0. Every position is then saved.
            context.Response.Write(SCRIPT_WF)
        ElseIf Ruta.EndsWith("planjointmind.js") Then
            ' The mind-map script keeps its state only in the hidden input: guardar rewrites it
            ' after each drop, add, rename, removal or organize, and it reaches the server only
            ' when the form posts. A new topic sits 180 px right of its parent and 60 px lower for
            ' each child the parent already has, so a third child of (20, 20) lands at (200, 140).
            ' Organize puts each topic at x = 20 + 180·depth and centres a parent between its
            ' first and last leaf rows. For example, a root with two leaves gets y = 20 + 0.5·60 =
            ' 50.
            context.Response.Write(SCRIPT_MAPA)
        Else
            ' Both style sheet paths receive the same ESTILO text, so it makes no difference which
            ' of the two was asked for.
            context.Response.Write(ESTILO)
        End If
    End Sub

    ''' <summary>
    ''' jointWF_newGraph(div, field, width, height, labels, read-only, data): draws the phases
    ''' (nodes) and branches (links) of cDiagramaWFProceso.ToJson; editable, a bar adds a phase
    ''' after the one selected, a branch back to it or one that ends the process, edits (its form,
    ''' also on a double click), removes, and lines the phases up; a phase moved keeps its place and
    ''' a branch whose end is dropped on another phase goes there. Each change is stored through
    ''' ajxtool's WFDiagram_ methods.
    ''' </summary>
    Private Const SCRIPT_WF As String = "
function jointWF_newGraph(divId, nombre, ancho, alto, et, soloLectura, datos) {
  var div = document.getElementById(divId), cont = div.parentNode.parentNode;
  var graph = new joint.dia.Graph();
  var paper = new joint.dia.Paper({ el: div, model: graph, gridSize: 10, interactive: !soloLectura,
    width: ancho || cont.clientWidth || 800, height: alto || (cont.clientHeight || 440) - 40 });
  var wf = { graph: graph, paper: paper, datos: datos, seleccion: null };
  if (!datos) return wf;
  var llamar = function (metodo, d, hecho) {
    d.fCont = datos.formulario; d.cpCont = ''; d.idVsesion = $('#HiddenCurrentValueFormXPage').val(); d.cCont = datos.campo;
    LlamarAjax('ajxtool.asmx/' + metodo, d, function (r) { if (r && String(r).charAt(0) != '{') showError(r); else hecho(r ? JSON.parse(r) : null); });
  };
  var fase = function (n) {
    graph.addCell(new joint.shapes.basic.Rect({ id: n.id, position: { x: n.x, y: n.y }, size: { width: 160, height: 50 }, nodo: n,
      attrs: { rect: { fill: n.inicial ? '#e4f4e4' : (n.final ? '#f8e0e0' : '#fff'), stroke: '#557', rx: 6, ry: 6 }, text: { text: n.label } } }));
  };
  var camino = function (e) {
    var o = graph.getCell(e.source), l = new joint.dia.Link({ id: e.id, nodo: e, source: { id: e.source },
      target: e.target ? { id: e.target } : { x: o.get('position').x + 200, y: o.get('position').y + 110 },
      labels: [{ position: 0.5, attrs: { text: { text: e.label || '' } } }], attrs: { '.marker-target': { d: 'M 10 0 L 0 5 L 10 10 z' } } });
    var d = e.target ? graph.getCell(e.target) : null, p = o.get('position');
    if (e.target == e.source) l.set('vertices', [{ x: p.x + 60, y: p.y - 50 }, { x: p.x + 110, y: p.y - 50 }]);
    else if (d && $.grep(graph.getLinks(), function (k) { return k.get('source').id == e.target && k.get('target').id == e.source; }).length)
      l.set('vertices', [{ x: (p.x + d.get('position').x) / 2 + 80, y: (p.y + d.get('position').y) / 2 + 70 }]);
    graph.addCell(l);
    paper.fitToContent({ minWidth: paper.options.width, minHeight: paper.options.height, padding: 20 });
  };
  $.each(datos.nodos, function (i, n) { fase(n); });
  $.each(datos.enlaces, function (i, e) { if (graph.getCell(e.source)) camino(e); });
  var editar = function (m) {
    var n = m.get('nodo');
    if (!n || !n.idbd) return;
    document.getElementById('WFDIAGEdtVal_' + nombre).value = (n.tipo == 'fs' ? 'fs' : 'rs') + n.idbd;
    document.getElementById('WFDIAGEdtB_' + nombre).click();
  };
  var guardarPosicion = function (m) {
    var p = m.get('position');
    llamar('WFDiagram_updateNode', { node: JSON.stringify({ tipo: 'fs', idbd: m.get('nodo').idbd, x: p.x, y: p.y }) }, function () { });
  };
  paper.on('cell:pointerdblclick', function (v) { editar(v.model); });
  if (soloLectura) return wf;
  paper.on('cell:pointerdown', function (v) {
    if (wf.seleccion) wf.seleccion.attr(wf.seleccion.isLink() ? '.connection/stroke' : 'rect/stroke-width', wf.seleccion.isLink() ? '#000' : 1);
    wf.seleccion = v.model;
    v.model.attr(v.model.isLink() ? '.connection/stroke' : 'rect/stroke-width', v.model.isLink() ? '#36c' : 3);
    wf.inicio = v.model.isLink() ? v.model.get('target').id : JSON.stringify(v.model.get('position'));
  });
  paper.on('cell:pointerup', function (v) {
    var m = v.model, n = m.get('nodo');
    if (!m.isLink()) { if (JSON.stringify(m.get('position')) != wf.inicio) guardarPosicion(m); return; }
    var t = m.get('target').id;
    if (t == wf.inicio || !n || !n.idbd) return;
    if (!t || !confirm(et.lconfirmnewdest)) { m.set('target', wf.inicio ? { id: wf.inicio } : m.previous('target')); return; }
    llamar('WFDiagram_changeDest', { rsid: String(n.idbd), fsid: String(graph.getCell(t).get('nodo').idbd) }, function () { n.target = t; });
  });
  var origen = function () { return wf.seleccion && !wf.seleccion.isLink() ? wf.seleccion.get('nodo') : null; };
  var crear = function (tipo, destino) {
    var o = origen();
    if (!o && tipo != 'fs') return;
    llamar('WFDiagram_createNode', { tipo: tipo, origen: o ? String(o.idbd) : '', destino: destino(o) }, function (n) {
      if (tipo == 'bf') { camino(n); return; }
      fase(n);
      paper.fitToContent({ minWidth: paper.options.width, minHeight: paper.options.height, padding: 20 });
      if (o) camino({ id: 'n' + n.id, source: o.id, target: n.id, tipo: 'bf' });
    });
  };
  var borrar = function () {
    var m = wf.seleccion, n = m ? m.get('nodo') : null;
    if (!n || !n.idbd || !confirm(et.lconfirmdel)) return;
    llamar('WFDiagram_deleteNode', { tipo: n.tipo == 'fs' ? 'fs' : 'bf', id: String(n.idbd) }, function () { m.remove(); wf.seleccion = null; });
  };
  var ordenar = function () {
    var nivel = {}, filas = {}, pendientes = $.grep(graph.getElements(), function (m) { return m.get('nodo').inicial; });
    if (!pendientes.length) pendientes = graph.getElements().slice(0, 1);
    $.each(pendientes, function (i, m) { nivel[m.id] = 0; });
    while (pendientes.length) {
      var m = pendientes.shift();
      $.each(graph.getConnectedLinks(m, { outbound: true }), function (i, l) {
        var t = l.get('target').id;
        if (t && nivel[t] === undefined) { nivel[t] = nivel[m.id] + 1; pendientes.push(graph.getCell(t)); }
      });
    }
    $.each(graph.getElements(), function (i, m) {
      var x = nivel[m.id] === undefined ? 0 : nivel[m.id];
      filas[x] = (filas[x] || 0) + 1;
      m.set('position', { x: 20 + x * 220, y: 20 + (filas[x] - 1) * 90 });
      guardarPosicion(m);
    });
  };
  var barra = $('<div class=""PWDiagramBar""></div>').insertBefore(div);
  $.each([[et.lnextpath, function () { crear('fs', function () { return ''; }); }],
          [et.lsamepath, function () { crear('bf', function (o) { return String(o.idbd); }); }],
          [et.lnextstop, function () { crear('bf', function () { return ''; }); }],
          [et.ledit, function () { if (wf.seleccion) editar(wf.seleccion); }],
          [et.ldel, borrar], [et.lorganize, ordenar]], function (i, b) {
    $('<input type=""button"" class=""btn btn-default PWButton"">').val(b[0]).click(b[1]).appendTo(barra);
  });
  return wf;
}
"

    ''' <summary>
    ''' joint_newGraph(div, hidden field, width, height, labels, read-only): a mind map kept as JSON
    ''' ({nodos: [{id, texto, padre, x, y}]}) in the field's hidden input, which the form saves;
    ''' editable, a bar adds a topic under the one selected or beside it, edits its text, removes
    ''' it with its branch, lines the map up; and any map downloads as a picture (dom-to-image).
    ''' </summary>
    Private Const SCRIPT_MAPA As String = "
function joint_newGraph(divId, hiddenId, ancho, alto, et, soloLectura) {
  var div = document.getElementById(divId), oculto = document.getElementById(hiddenId), cont = div.parentNode.parentNode;
  var graph = new joint.dia.Graph();
  var paper = new joint.dia.Paper({ el: div, model: graph, gridSize: 10, interactive: !soloLectura,
    width: ancho || cont.clientWidth || 800, height: alto || (cont.clientHeight || 440) - 40 });
  var mapa = { graph: graph, paper: paper, seleccion: null };
  var datos = oculto.value ? JSON.parse(oculto.value) : { nodos: [{ id: 'n1', texto: et.lctopic, padre: null, x: 20, y: 20 }] };
  var tema = function (n) {
    graph.addCell(new joint.shapes.basic.Rect({ id: n.id, position: { x: n.x, y: n.y }, size: { width: 140, height: 40 }, nodo: n,
      attrs: { rect: { fill: n.padre ? '#fff' : '#e4ecf8', stroke: '#557', rx: 20, ry: 20 }, text: { text: n.texto } } }));
    if (n.padre) graph.addCell(new joint.dia.Link({ source: { id: n.padre }, target: { id: n.id } }));
  };
  var guardar = function () {
    datos.nodos = $.map(graph.getElements(), function (m) { var n = m.get('nodo'); n.x = m.get('position').x; n.y = m.get('position').y; return n; });
    oculto.value = JSON.stringify(datos);
  };
  $.each(datos.nodos, function (i, n) { tema(n); });
  var barra = $('<div class=""PWDiagramBar""></div>').insertBefore(div);
  var boton = function (texto, accion) { $('<input type=""button"" class=""btn btn-default PWButton"">').val(texto).click(accion).appendTo(barra); };
  boton(et.ldownload, function () {
    domtoimage.toPng(div).then(function (url) { var a = document.createElement('a'); a.href = url; a.download = 'diagrama.png'; document.body.appendChild(a); a.click(); a.remove(); });
  });
  if (soloLectura) return mapa;
  paper.on('cell:pointerdown', function (v) {
    if (v.model.isLink()) return;
    if (mapa.seleccion) mapa.seleccion.attr('rect/stroke-width', 1);
    mapa.seleccion = v.model;
    v.model.attr('rect/stroke-width', 3);
  });
  paper.on('cell:pointerup', guardar);
  var nuevo = function (padre, texto) {
    if (!padre) return;
    var p = graph.getCell(padre).get('position'), n = { id: 'n' + new Date().getTime(), texto: texto, padre: padre, x: p.x + 180, y: p.y + 60 * graph.getConnectedLinks(graph.getCell(padre), { outbound: true }).length };
    tema(n);
    guardar();
  };
  var sel = function () { return mapa.seleccion ? mapa.seleccion.get('nodo') : null; };
  var ordenar = function () {
    var fila = 0, colocar = function (id, nivel) {
      var hijos = $.grep(graph.getElements(), function (m) { return m.get('nodo').padre == id; });
      var m = graph.getCell(id), y0 = fila;
      $.each(hijos, function (i, h) { colocar(h.id, nivel + 1); });
      if (!hijos.length) fila++;
      m.set('position', { x: 20 + nivel * 180, y: 20 + ((y0 + fila - 1) / 2) * 60 });
    };
    $.each(graph.getElements(), function (i, m) { if (!m.get('nodo').padre) colocar(m.id, 0); });
    guardar();
  };
  boton(et.lnew, function () { var n = sel(); if (n) nuevo(n.id, n.padre ? et.lsubtopic : et.lmtopic); });
  boton(et.lnext, function () { var n = sel(); if (n) nuevo(n.padre, n.texto == et.lmtopic ? et.lmtopic : et.lsubtopic); });
  boton(et.ledit, function () {
    var n = sel(), t = n ? prompt(et.ledit, n.texto) : null;
    if (t === null || t === undefined) return;
    n.texto = t;
    mapa.seleccion.attr('text/text', t);
    guardar();
  });
  boton(et.ldel, function () {
    var n = sel(), quitar = function (id) {
      $.each($.grep(graph.getElements(), function (m) { return m.get('nodo').padre == id; }), function (i, h) { quitar(h.id); });
      graph.getCell(id).remove();
    };
    if (!n || !n.padre) return;
    quitar(n.id);
    mapa.seleccion = null;
    guardar();
  });
  boton(et.lorganize, ordenar);
  return mapa;
}
"

    ''' <summary>
    ''' .PWDiagramBar spaces the button bar that the scripts insert before the paper's div. The
    ''' .joint-paper rule frames and shades the drawing surface when it sits inside a .PWDiagram
    ''' container, whose overflow lets a paper grown by fitToContent scroll.
    ''' </summary>
    Private Const ESTILO As String = "
.PWDiagram { overflow: auto; }
.PWDiagramBar { margin-bottom: 4px; }
.PWDiagram .joint-paper { border: 1px solid #ddd; background: #fafafa; }
"

End Class
