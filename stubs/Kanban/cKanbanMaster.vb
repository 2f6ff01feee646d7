' Stand-in for the KanbanMaster script library (no registry serves it) that the Kanban view of a
' form field (cControlCampoFormularioKanban, KanbanBoard.vb) includes by path: served at the
' paths registered in web.config, ./JsLibs/KanbanMaster/dist/kanbanlib.js, dist/styles.css and
' css/cardStyle.css. It has just what KanbanBoard.vb calls: KanbanBoard (addLane, addCard),
' KanbanLane, KanbanCard, and the card and lane buttons newCard, EditCard and deleteCard. It draws
' the lanes side by side and the cards in them; a card dragged to another lane is moved there and
' the control's hidden fields (CAMPOFORM_KANBAN_HIDDENIDSEL_, HIDDENIDGROUPSEL_) take the card's
' record and the lane's value before its hidden move button is clicked. newCard and EditCard click
' the control's hidden add and edit buttons; deleteCard removes the card's record as a row of the
' field's table is removed (CampoFormDeleteAsync), and the card once that is done.
Imports System.Web

Namespace Stubs.Kanban

    Public Class cKanbanMaster
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim Ruta As String = context.Request.Path.ToLowerInvariant
            If Ruta.EndsWith(".js") Then
                context.Response.ContentType = "text/javascript"
                context.Response.Write(SCRIPT)
            ElseIf Ruta.EndsWith("cardstyle.css") Then
                context.Response.ContentType = "text/css"
                context.Response.Write(ESTILO_TARJETA)
            Else
                context.Response.ContentType = "text/css"
                context.Response.Write(ESTILO)
            End If
        End Sub

        Private Const SCRIPT As String = "
function KanbanBoard(selector) {
  this.id = 'KB_' + selector.replace('#', '');
  this.el = document.querySelector(selector);
  this.el.className += ' kanban-board';
  this.lanes = {};
}
KanbanBoard.prototype.control = function (prefix) { return document.getElementById(prefix + this.id); };
KanbanBoard.prototype.addLane = function (lane) {
  var col = document.createElement('div');
  col.className = 'kanban-lane';
  col.id = lane.id;
  col.innerHTML = '<div class=""kanban-lane-title""></div><div class=""kanban-lane-cards""></div>';
  col.firstChild.innerHTML = lane.template ? lane.template(lane.title) : lane.title;
  lane.el = col;
  lane.cards = col.lastChild;
  this.lanes[lane.id] = lane;
  this.el.appendChild(col);
};
KanbanBoard.prototype.addCard = function (card, laneId) {
  var lane = this.lanes[laneId], board = this;
  var div = document.createElement('div');
  div.className = 'kanban-card';
  div.id = card.id;
  div.setAttribute('data-value', card.content.idvalue);
  div.innerHTML = card.template(card.content);
  div.onmousedown = function (e) {
    if (e.button !== 0 || !board.control('CAMPOFORM_KANBAN_HIDDENIDSEL_')) return;
    e.preventDefault();
    div.className += ' kanban-dragging';
    document.onmouseup = function (u) {
      document.onmouseup = null;
      div.className = div.className.replace(' kanban-dragging', '');
      var target = document.elementFromPoint(u.clientX, u.clientY);
      while (target && !(target.className && String(target.className).indexOf('kanban-lane') == 0 && board.lanes[target.id])) target = target.parentNode;
      if (target) board.moveCard(div, board.lanes[target.id]);
    };
  };
  lane.cards.appendChild(div);
};
KanbanBoard.prototype.moveCard = function (div, lane) {
  if (div.parentNode === lane.cards) return;
  lane.cards.appendChild(div);
  this.control('CAMPOFORM_KANBAN_HIDDENIDSEL_').value = div.getAttribute('data-value');
  this.control('CAMPOFORM_KANBAN_HIDDENIDGROUPSEL_').value = lane.value;
  var bt = this.control('CAMPOFORM_BTFORMMOVER_') || this.control('CAMPOFORM_BTMOVER_');
  if (bt) bt.click();
};
function KanbanLane(id, title, template, value) {
  this.id = id; this.title = title; this.template = template; this.value = value;
}
function KanbanCard(id, content, template) {
  this.id = id; this.content = content; this.template = template;
}
function newCard(board, el) {
  while (el && !board.lanes[el.id]) el = el.parentNode;
  var bt = el ? document.getElementById('CAMPOFORM_BTANIADIR_' + el.id) : null;
  if (bt) bt.click();
}
function EditCard(boardId, cardId) {
  var board = window[boardId], card = document.getElementById(cardId);
  var sel = board.control('CAMPOFORM_KANBAN_HIDDENIDSEL_'), bt = board.control('CAMPOFORM_BTEDITAR_');
  if (!card || !sel || !bt) return;
  sel.value = card.getAttribute('data-value');
  bt.click();
}
function deleteCard(board, cardId) {
  var card = document.getElementById(cardId), cont = board.el.parentNode;
  while (cont && !cont.getAttribute('data-ctrl')) cont = cont.parentNode;
  if (!card || !cont) return;
  var getForm = window['GetForm' + cont.getAttribute('data-nbform').replace(/\./g, '_')];
  if (!confirm(card.innerText.replace(/^\s+|\s+$/g, '') + ' ?')) return;
  $(document).on('ajaxSuccess.kanban', function (e, x, s) {
    if (s.url.indexOf('DeleteRegistroCampoForm') < 0) return;
    $(document).off('ajaxSuccess.kanban');
    var d = x.responseJSON ? x.responseJSON.d : null, o = typeof d == 'string' ? JSON.parse(d) : d;
    if (o && !o.mensajeError) card.parentNode.removeChild(card);
  });
  CampoFormDeleteAsync(card, cont.getAttribute('data-ctrl'), card.getAttribute('data-value'), getForm);
}
"

        Private Const ESTILO As String = "
.kanban-board { display: flex; align-items: flex-start; overflow-x: auto; }
.kanban-lane { flex: 1 1 0; min-width: 140px; margin: 0 4px; padding: 4px; background: #eef0f3; border-radius: 4px; }
.kanban-lane-title { font-weight: bold; padding: 4px; }
.kanban-lane-cards { min-height: 40px; }
.kanban-card { margin: 4px 0; padding: 6px; background: #fff; border: 1px solid #ccd; border-radius: 3px; cursor: move; }
.kanban-dragging { opacity: .5; }
"

        Private Const ESTILO_TARJETA As String = "
mycard-container, mycard-content, mycard-title, mycard-text { display: block; }
mycard-title { font-weight: bold; }
.CardIcon { float: right; width: 16px; height: 16px; margin-left: 4px; cursor: pointer; text-align: center; line-height: 16px; }
.cardDelete:before { content: '\2715'; }
.cardEdit:before { content: '\270E'; }
img.cardAdd { background: url(""data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='16' height='16'%3E%3Cpath d='M7 2h2v5h5v2H9v5H7V9H2V7h5z'/%3E%3C/svg%3E""); }
"

    End Class

End Namespace
