' Stand-ins for two jQuery plug-ins that no package registry serves, written as script text by this
' handler at the paths registered in web.config:
' - ./JsLibs/jquery.numberformatter_1.2.4.js (jQuery Number Formatter 1.2.4), which the number
'   fields of cControlCampoNumeroDecimal_CultureInfo and cControlCampoNumeroEntero_CultureInfo
'   include: $(input).parseNumber({format, locale}) turns the text, written in the locale, into a
'   plain number, and $(input).formatNumber({format, locale}) writes it back in the locale with the
'   format's grouping and decimals ('#,##0.00': grouped, two decimals; '#,##.##': up to two).
' - ./JsLibs/timeentry/jquery.timeentry.js (jQuery Time Entry), which the time inputs of the date
'   fields call (cControlCampoFechaBase): $(input).timeEntry({show24Hours, showSeconds, separator,
'   ...}) lets only digits and the separator be typed and writes the time as HH:MM (or HH:MM:SS) on
'   leaving the input; $(input).timeEntry('destroy') takes that off. Its spinner is not drawn.
Imports System.Web

Namespace Stubs.JsLibs

    Public Class cLibreriasJs
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim Ruta As String = context.Request.Path.ToLowerInvariant
            context.Response.ContentType = "text/javascript"
            If Ruta.EndsWith("/jquery.numberformatter_1.2.4.js") Then
                context.Response.Write(NUMBERFORMATTER)
            ElseIf Ruta.EndsWith("/jquery.timeentry.js") Then
                context.Response.Write(TIMEENTRY)
            Else
                context.Response.StatusCode = 404
            End If
        End Sub

        Private Const NUMBERFORMATTER As String = "(function ($) {
  function separadores(locale) {
    var s = (12345.6).toLocaleString(locale || undefined);
    return { decimal: s.charAt(s.length - 2), miles: s.length > 7 ? s.charAt(2) : '' };
  }
  function texto(e) { return e.is('input,select,textarea') ? e.val() : e.text(); }
  function poner(e, v) { if (e.is('input,select,textarea')) e.val(v); else e.text(v); }
  $.parseNumber = function (t, o) {
    var d = separadores(o && o.locale).decimal, v = '';
    for (var i = 0; i < t.length; i++) { var c = t.charAt(i); if (c == d) v += '.'; else if ((c >= '0' && c <= '9') || c == '-') v += c; }
    return v == '' ? NaN : parseFloat(v);
  };
  $.formatNumber = function (n, o) {
    var f = (o && o.format) || '#,##0.###', p = f.indexOf('.'), dec = p < 0 ? '' : f.substring(p + 1);
    return n.toLocaleString((o && o.locale) || undefined, { useGrouping: f.indexOf(',') >= 0,
      minimumFractionDigits: dec.replace(/#/g, '').length, maximumFractionDigits: dec.length });
  };
  $.fn.parseNumber = function (o) {
    return this.each(function () { var e = $(this), n = $.parseNumber(texto(e), o); poner(e, isNaN(n) ? '' : String(n)); });
  };
  $.fn.formatNumber = function (o) {
    return this.each(function () { var e = $(this), t = texto(e); if (t !== '' && !isNaN(+t)) poner(e, $.formatNumber(+t, o)); });
  };
})(jQuery);
"

        Private Const TIMEENTRY As String = "(function ($) {
  function dos(n) { return (n < 10 ? '0' : '') + n; }
  $.fn.timeEntry = function (o) {
    return this.each(function () {
      var e = $(this).off('.timeEntry');
      if (o === 'destroy') { e.removeClass('hasTimeEntry'); return; }
      o = $.extend({ separator: ':', showSeconds: false }, o);
      e.addClass('hasTimeEntry').on('keypress.timeEntry', function (ev) {
        var c = String.fromCharCode(ev.which);
        if (ev.which >= 32 && !ev.ctrlKey && (c < '0' || c > '9') && c != o.separator) ev.preventDefault();
      }).on('blur.timeEntry', function () {
        var p = $.grep(this.value.split(/[^0-9]+/), function (x) { return x != ''; });
        if (!p.length) { this.value = ''; return; }
        if (p.length == 1 && p[0].length > 2) p = [p[0].substring(0, p[0].length - 2), p[0].substring(p[0].length - 2)];
        var h = Math.min(+p[0], 23), m = Math.min(+(p[1] || 0), 59), s = Math.min(+(p[2] || 0), 59);
        this.value = dos(h) + o.separator + dos(m) + (o.showSeconds ? o.separator + dos(s) : '');
      });
    });
  };
})(jQuery);
"

    End Class

End Namespace
