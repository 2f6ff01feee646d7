' Stand-in for the realperson captcha, a jQuery plugin in two files that Default.aspx includes:
' js/jquery.plugin.min.js (the plugins' common base, of which the captcha needs nothing here) and
' js/jquery.realperson.min.js (the captcha). Served by the application at those paths (web.config).
' The one call the program makes (cCaptcha's script): $(field).realperson({length, hashName,
' regenerate, chars: $.realperson.alphanumeric | alphabetic}) draws a text of length characters of
' chars in an image before the field, with a link (the regenerate text) that draws another, and
' keeps the text's hash in a hidden field after it, named hashName ({n}: the field's name). The
' hash is the one cCaptcha.ValidarCaptcha and ajxtool ValidarCaptcha work out (cUtilCatpcha):
' djb2 over the text in capitals, h = (h << 5) + h + code from 5381.
Imports System.Web

Namespace Stubs.RealPerson

    Public Class cScriptRealPerson
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.ContentType = "application/javascript"
            If context.Request.Path.EndsWith("jquery.realperson.min.js", StringComparison.OrdinalIgnoreCase) Then
                context.Response.Write(CAPTCHA)
            Else
                context.Response.Write("/* The plugins' common base: the realperson stand-in uses none of it. */")
            End If
        End Sub

        Private Const CAPTCHA As String = "
(function ($) {
  $.realperson = { alphabetic: 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', alphanumeric: 'ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789' };
  function hash(texto) { var h = 5381; for (var i = 0; i < texto.length; i++) h = ((h << 5) + h) + texto.charCodeAt(i); return h; }
  $.fn.realperson = function (o) {
    o = $.extend({ length: 6, hashName: '{n}Hash', regenerate: '', chars: $.realperson.alphabetic }, o);
    return this.each(function () {
      var campo = $(this);
      var lienzo = $(""<canvas class='realperson-challenge' height='40'></canvas>"").attr('width', o.length * 24 + 16).insertBefore(campo);
      var otra = $(""<a href='#' class='realperson-regen'></a>"").text(o.regenerate).insertAfter(lienzo);
      var oculto = $(""<input type='hidden'/>"").attr('name', o.hashName.replace('{n}', campo.attr('name'))).insertAfter(campo);
      var dibujar = function () {
        var texto = '';
        for (var i = 0; i < o.length; i++) texto += o.chars.charAt(Math.floor(Math.random() * o.chars.length));
        oculto.val(hash(texto.toUpperCase()));
        var c = lienzo[0].getContext('2d');
        c.clearRect(0, 0, lienzo[0].width, lienzo[0].height);
        c.font = 'bold 24px monospace';
        c.textBaseline = 'middle';
        for (var j = 0; j < texto.length; j++) {
          c.save(); c.translate(12 + j * 24, 20); c.rotate((Math.random() - 0.5) * 0.6); c.fillText(texto.charAt(j), 0, 0); c.restore();
        }
        for (var k = 0; k < 3; k++) { c.beginPath(); c.moveTo(0, Math.random() * 40); c.lineTo(lienzo[0].width, Math.random() * 40); c.stroke(); }
      };
      otra.click(function (e) { e.preventDefault(); dibujar(); });
      dibujar();
    });
  };
})(jQuery);
"

    End Class

End Namespace
