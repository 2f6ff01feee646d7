' Stand-in for RightContext, the context-menu script library (no registry serves it) that the
' menus of cMenuContextual are written for. The program names no path for it, so its script text
' goes into the program's own client script (cScriptCliente), on every page. It has what
' cMenuContextual.ToHtml calls: RightContext.menuTriggerEvent ('RIGHT': the right button, else a
' click), addMenu(context, menu), initialize(), and the item types TYPE_MENU (a link with url and
' frame, or an onclick), TYPE_TEXT and TYPE_SEPERATOR. An element whose attribute "context" names a
' menu shows it where it is clicked; an item with requires [attribute, value] shows only when the
' element's attribute has that value, and "[name]" in an item's text or url takes the value of the
' element's attribute name, for the names the menu's attributes list.
Namespace Stubs.RightContext

    Public Class cRightContext

        Public Const SCRIPT As String = "
var RightContext = {
  TYPE_MENU: 0, TYPE_TEXT: 1, TYPE_SEPERATOR: 2, menuTriggerEvent: 'RIGHT', menus: {},
  addMenu: function (context, menu) { this.menus[context] = menu; },
  initialize: function () {
    if (this.iniciado) return;
    this.iniciado = true;
    var rc = this;
    document.addEventListener(rc.menuTriggerEvent == 'RIGHT' ? 'contextmenu' : 'click', function (e) {
      var el = e.target;
      while (el && el.getAttribute && !rc.menus[el.getAttribute('context')]) el = el.parentNode;
      if (!el || !el.getAttribute) return;
      e.preventDefault();
      e.stopPropagation();
      rc.show(el, rc.menus[el.getAttribute('context')], e.pageX, e.pageY);
    });
    document.addEventListener('click', function () { rc.hide(); });
  },
  text: function (t, el, menu) {
    var a = (menu.attributes || '').split(',');
    for (var i = 0; i < a.length; i++) if (a[i]) t = String(t).split('[' + a[i] + ']').join(el.getAttribute(a[i]) || '');
    return t;
  },
  show: function (el, menu, x, y) {
    this.hide();
    var rc = this, div = document.createElement('div');
    div.id = 'RightContextMenu';
    div.style.cssText = 'position:absolute;z-index:10000;background:#fff;border:1px solid #999;padding:2px 0;min-width:120px;box-shadow:2px 2px 4px #999';
    div.style.left = x + 'px';
    div.style.top = y + 'px';
    (menu.items || []).forEach(function (it) {
      if (it.requires && el.getAttribute(it.requires[0]) != it.requires[1]) return;
      var e;
      if (it.type == rc.TYPE_SEPERATOR) { e = document.createElement('hr'); e.style.margin = '2px 0'; }
      else if (it.type == rc.TYPE_TEXT) { e = document.createElement('div'); e.textContent = rc.text(it.text, el, menu); e.style.cssText = 'padding:2px 8px;color:#666'; }
      else {
        e = document.createElement('a');
        e.textContent = rc.text(it.text, el, menu);
        e.style.cssText = 'display:block;padding:2px 8px;cursor:pointer';
        if (it.url) { e.href = rc.text(it.url, el, menu); e.target = it.frame || '_self'; }
        if (it.onclick) e.onclick = function () { rc.hide(); return typeof it.onclick == 'function' ? it.onclick(el) : eval(it.onclick); };
      }
      div.appendChild(e);
    });
    document.body.appendChild(div);
  },
  hide: function () { var d = document.getElementById('RightContextMenu'); if (d) d.parentNode.removeChild(d); }
};
"

    End Class

End Namespace
