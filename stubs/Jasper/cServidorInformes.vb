' Stand-in for the report server: JasperReports Server as cUtilReport_Jasper's scripts reach it,
' and the URL access of a report server that ReportViewer's server reports use (stubs/Reporting).
' Served by the application itself at the path registered in web.config (stubs/ReportServer.ashx),
' whose address is the setting CONFIG_REPORTING_URL:
' - GET naming no report (no query, or only the loader's ?v=): visualize.js, the client library
'   the scripts load (loadScript) and call: visualize({auth}, function (v) {...}), then
'   v('#div').report({resource, params, error, success}) or v.report({...}).export({outputFormat},
'   ...); it asks this same address for the report.
' - GET ?<report path>&rs:Command=Render&rs:Format=<format>&<parameter>=<value> (URL access), and
'   GET ?jrs=<report path>&formato=<format>&p:<parameter>=<value> (what visualize.js asks).
' There are no report definitions here: the report is made from its input, a document titled
' with the report's path that lists the values of its parameters and who asked for it, in the
' format asked: HTML (a fragment), PDF, CSV, XML, Excel (xls, xlsx) or Word (doc, docx). The
' answer carries the extension of its file in the header X-Extension. Another format is a 400.
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports NPOI.SS.UserModel

Namespace Stubs.Jasper

    ''' <summary>
    ''' This handler reads only the report path, format, user, token and parameters; it never
    ''' fetches or runs a report definition, so any path is answered, including one the report
    ''' server would reject as not found.
    ''' </summary>
    Public Class cServidorInformes
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A report asked for: its path, its parameters in the order given and who asked.
        ''' </summary>
        Public Class cPeticionInforme
            Public Ruta As String = String.Empty
            Public Formato As String = String.Empty
            Public ReadOnly Parametros As New List(Of KeyValuePair(Of String, String))
            Public Usuario As String = String.Empty

            Public ReadOnly Property Titulo As String
                Get
                    Dim Partes() As String = Ruta.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                    If Partes.Length = 0 Then Return Ruta
                    Return Partes(Partes.Length - 1)
                End Get
            End Property
        End Class

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim Consulta As String = context.Request.Url.Query
            If Consulta.StartsWith("?") Then Consulta = Consulta.Substring(1)
            Dim Peticion As cPeticionInforme = LeerPeticion(context, Consulta)
            If Peticion.Ruta = String.Empty Then
                context.Response.ContentType = "application/javascript"
                context.Response.ContentEncoding = Encoding.UTF8
                context.Response.Write(VISUALIZE_JS.Replace("[SERVIDOR]", HttpUtility.JavaScriptStringEncode(context.Request.Url.GetLeftPart(UriPartial.Path))))
                Exit Sub
            End If

            Dim Extension As String = String.Empty
            Dim Mime As String = String.Empty
            Dim Bytes As Byte() = Generar(Peticion, Extension, Mime)
            If Bytes Is Nothing Then
                context.Response.StatusCode = 400
                context.Response.ContentType = "text/plain"
                context.Response.Write("Formato no admitido: " & Peticion.Formato)
                Exit Sub
            End If
            context.Response.ContentType = Mime
            context.Response.AddHeader("X-Extension", Extension)
            context.Response.AddHeader("Access-Control-Allow-Origin", "*")
            If Not Extension.StartsWith(".htm") Then
                context.Response.AddHeader("Content-Disposition", "attachment; filename=""" & NombreFichero(Peticion.Titulo) & Extension & """")
            End If
            context.Response.BinaryWrite(Bytes)
        End Sub

        Private Shared Function NombreFichero(ByVal aTitulo As String) As String
            Dim Sb As New StringBuilder
            For Each c As Char In aTitulo
                Sb.Append(If(Char.IsLetterOrDigit(c) AndAlso AscW(c) < 128, c, "_"c))
            Next
            If Sb.Length = 0 Then Sb.Append("informe")
            Return Sb.ToString()
        End Function

        ''' <summary>
        ''' The report asked for, by URL access or by visualize.js; who asked is the user ReportViewer
        ''' names (header X-Usuario), or the one given by visualize.js (name, or the u= of the token).
        ''' </summary>
        Public Shared Function LeerPeticion(ByVal context As HttpContext, ByVal aConsulta As String) As cPeticionInforme
            Dim P As New cPeticionInforme
            Dim EsVisualize As Boolean = False
            For Each Parte As String In aConsulta.Split("&"c)
                If Parte = String.Empty Then Continue For
                Dim i As Integer = Parte.IndexOf("="c)
                Dim Clave As String = HttpUtility.UrlDecode(If(i < 0, Parte, Parte.Substring(0, i)))
                Dim Valor As String = If(i < 0, Nothing, HttpUtility.UrlDecode(Parte.Substring(i + 1)))
                If Valor Is Nothing Then
                    If P.Ruta = String.Empty Then P.Ruta = Clave
                    Continue For
                End If
                Select Case Clave.ToLowerInvariant()
                    Case "rs:format", "formato"
                        P.Formato = Valor
                    Case "jrs"
                        P.Ruta = Valor
                        EsVisualize = True
                    Case "usuario"
                        P.Usuario = Valor
                    Case "token"
                        ' Only the u= field of the token is read, and nothing else in it (expiry,
                        ' signature, other fields) is checked, whereas JasperReports Server
                        ' accepts a pre-authentication token only after validating it.
                        For Each Campo As String In Valor.Split("|"c)
                            If Campo.StartsWith("u=") Then P.Usuario = Campo.Substring(2)
                        Next
                    Case Else
                        ' Every rs: and rc: parameter is dropped, so rs:Command is never looked at
                        ' and rc: device information has no effect, whereas a report server's URL
                        ' access acts on both.
                        If Clave.StartsWith("rs:", StringComparison.OrdinalIgnoreCase) OrElse Clave.StartsWith("rc:", StringComparison.OrdinalIgnoreCase) Then Continue For
                        If Clave.StartsWith("p:") Then
                            P.Parametros.Add(New KeyValuePair(Of String, String)(Clave.Substring(2), Valor))
                        ElseIf Not EsVisualize Then
                            P.Parametros.Add(New KeyValuePair(Of String, String)(Clave, Valor))
                        End If
                End Select
            Next
            If P.Usuario = String.Empty AndAlso Not String.IsNullOrEmpty(context.Request.Headers("X-Usuario")) Then P.Usuario = context.Request.Headers("X-Usuario")
            Return P
        End Function

        ''' <summary>
        ''' The document of the report in its format, with the file extension and MIME type;
        ''' Nothing for a format it does not make.
        ''' </summary>
        Public Shared Function Generar(ByVal P As cPeticionInforme, ByRef Extension As String, ByRef Mime As String) As Byte()
            Select Case P.Formato.Trim().ToLowerInvariant()
                ' HTML4.0, HTML5 and MHTML all get the same bare fragment, with no html or body
                ' element, whereas a report server sends a whole page for HTML and a MIME web
                ' archive for MHTML.
                Case "html4.0", "html5", "html", "mhtml"
                    Extension = ".html" : Mime = "text/html; charset=utf-8"
                    Return Encoding.UTF8.GetBytes(Html(P))
                Case "pdf"
                    Extension = ".pdf" : Mime = "application/pdf"
                    Return Pdf(P)
                Case "csv"
                    Extension = ".csv" : Mime = "text/csv; charset=utf-8"
                    Return Encoding.UTF8.GetBytes(Csv(P))
                Case "xml"
                    Extension = ".xml" : Mime = "text/xml; charset=utf-8"
                    Return Encoding.UTF8.GetBytes(Xml(P))
                Case "excelopenxml", "xlsx"
                    Extension = ".xlsx" : Mime = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                    Return Excel(P, New NPOI.XSSF.UserModel.XSSFWorkbook())
                Case "excel", "xls"
                    Extension = ".xls" : Mime = "application/vnd.ms-excel"
                    Return Excel(P, New NPOI.HSSF.UserModel.HSSFWorkbook())
                Case "wordopenxml", "docx"
                    Extension = ".docx" : Mime = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
                    Return Docx(P)
                Case "word", "doc"
                    Extension = ".doc" : Mime = "application/msword"
                    ' Word here is HTML sent with a .doc name and the Word MIME type, unlike a
                    ' report server's Word renderer, which writes a binary Word document.
                    Return Encoding.UTF8.GetBytes("<html><head><meta charset='utf-8'/></head><body>" & Html(P) & "</body></html>")
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Shared Function Lineas(ByVal P As cPeticionInforme) As List(Of String)
            Dim L As New List(Of String)
            L.Add("Informe: " & P.Ruta)
            If P.Usuario <> String.Empty Then L.Add("Solicitado por: " & P.Usuario)
            L.Add("Fecha: " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            If P.Parametros.Count = 0 Then
                L.Add("Sin parámetros")
            Else
                For Each Par As KeyValuePair(Of String, String) In P.Parametros
                    L.Add(Par.Key & " = " & Par.Value)
                Next
            End If
            Return L
        End Function

        Private Shared Function Html(ByVal P As cPeticionInforme) As String
            Dim Sb As New StringBuilder
            Sb.Append("<div class='PWInforme'><h2>").Append(HttpUtility.HtmlEncode(P.Titulo)).Append("</h2>")
            Sb.Append("<p>").Append(HttpUtility.HtmlEncode(P.Ruta)).Append("</p>")
            If P.Usuario <> String.Empty Then Sb.Append("<p>").Append(HttpUtility.HtmlEncode("Solicitado por: " & P.Usuario)).Append("</p>")
            Sb.Append("<table border='1' cellspacing='0' cellpadding='3'><tr><th>Parámetro</th><th>Valor</th></tr>")
            For Each Par As KeyValuePair(Of String, String) In P.Parametros
                Sb.Append("<tr><td>").Append(HttpUtility.HtmlEncode(Par.Key)).Append("</td><td>").Append(HttpUtility.HtmlEncode(Par.Value)).Append("</td></tr>")
            Next
            Sb.Append("</table></div>")
            Return Sb.ToString()
        End Function

        Private Shared Function Csv(ByVal P As cPeticionInforme) As String
            Dim Sb As New StringBuilder("Parametro;Valor" & vbCrLf)
            For Each Par As KeyValuePair(Of String, String) In P.Parametros
                Sb.Append(CampoCsv(Par.Key)).Append(";").Append(CampoCsv(Par.Value)).Append(vbCrLf)
            Next
            Return Sb.ToString()
        End Function

        Private Shared Function CampoCsv(ByVal aTexto As String) As String
            If aTexto.IndexOfAny(New Char() {";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return aTexto
            Return """" & aTexto.Replace("""", """""") & """"
        End Function

        Private Shared Function Xml(ByVal P As cPeticionInforme) As String
            Dim Doc As New Xml.Linq.XElement("Informe", New Xml.Linq.XAttribute("ruta", P.Ruta), New Xml.Linq.XAttribute("usuario", P.Usuario))
            For Each Par As KeyValuePair(Of String, String) In P.Parametros
                Doc.Add(New Xml.Linq.XElement("Parametro", New Xml.Linq.XAttribute("nombre", Par.Key), Par.Value))
            Next
            Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & Doc.ToString()
        End Function

        Private Shared Function Excel(ByVal P As cPeticionInforme, ByVal aLibro As IWorkbook) As Byte()
            Dim Hoja As ISheet = aLibro.CreateSheet(P.Titulo.Substring(0, Math.Min(P.Titulo.Length, 31)).Replace("/", "_"))
            Dim n As Integer = 0
            Hoja.CreateRow(n).CreateCell(0).SetCellValue("Informe") : Hoja.GetRow(n).CreateCell(1).SetCellValue(P.Ruta) : n += 1
            If P.Usuario <> String.Empty Then Hoja.CreateRow(n).CreateCell(0).SetCellValue("Solicitado por") : Hoja.GetRow(n).CreateCell(1).SetCellValue(P.Usuario) : n += 1
            n += 1
            Hoja.CreateRow(n).CreateCell(0).SetCellValue("Parámetro") : Hoja.GetRow(n).CreateCell(1).SetCellValue("Valor") : n += 1
            For Each Par As KeyValuePair(Of String, String) In P.Parametros
                Dim Fila As IRow = Hoja.CreateRow(n)
                Fila.CreateCell(0).SetCellValue(Par.Key)
                Fila.CreateCell(1).SetCellValue(Par.Value)
                n += 1
            Next
            Using M As New IO.MemoryStream()
                aLibro.Write(M)
                Return M.ToArray()
            End Using
        End Function

        Private Shared Function Docx(ByVal P As cPeticionInforme) As Byte()
            Dim Doc As New NPOI.XWPF.UserModel.XWPFDocument()
            Dim Titulo As NPOI.XWPF.UserModel.XWPFRun = Doc.CreateParagraph().CreateRun()
            Titulo.IsBold = True
            Titulo.SetText(P.Titulo)
            For Each Linea As String In Lineas(P)
                Doc.CreateParagraph().CreateRun().SetText(Linea)
            Next
            Using M As New IO.MemoryStream()
                Doc.Write(M)
                Return M.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' A one-page PDF with the lines of the report (Helvetica, WinAnsi).
        ''' </summary>
        Private Shared Function Pdf(ByVal P As cPeticionInforme) As Byte()
            Dim Contenido As New StringBuilder("BT /F1 16 Tf 50 790 Td (" & TextoPdf(P.Titulo) & ") Tj ET" & vbLf)
            Dim y As Integer = 760
            For Each Linea As String In Lineas(P)
                Contenido.Append("BT /F1 11 Tf 50 " & y.ToString(CultureInfo.InvariantCulture) & " Td (" & TextoPdf(Linea) & ") Tj ET" & vbLf)
                y -= 16
                ' The document has only one page, so lines that would fall below y = 40 are
                ' dropped; a report server carries a long report onto further pages.
                If y < 40 Then Exit For
            Next
            Dim Flujo As Byte() = BytesLatin1(Contenido.ToString())
            Dim Objetos As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Using M As New IO.MemoryStream()
                Dim Escribir = Sub(s As String)
                                   Dim b As Byte() = BytesLatin1(s)
                                   M.Write(b, 0, b.Length)
                               End Sub
                Dim Posiciones As New List(Of Long)
                Escribir("%PDF-1.4" & vbLf)
                For i As Integer = 0 To Objetos.Count - 1
                    Posiciones.Add(M.Position)
                    Escribir((i + 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf & Objetos(i) & vbLf & "endobj" & vbLf)
                Next
                Posiciones.Add(M.Position)
                Escribir("5 0 obj" & vbLf & "<< /Length " & Flujo.Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf)
                M.Write(Flujo, 0, Flujo.Length)
                Escribir(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Dim InicioXref As Long = M.Position
                Escribir("xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf)
                For Each Pos As Long In Posiciones
                    Escribir(Pos.ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
                Next
                Escribir("trailer" & vbLf & "<< /Size 6 /Root 1 0 R >>" & vbLf & "startxref" & vbLf & InicioXref.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
                Return M.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' The text in one byte a character (Latin-1, which WinAnsi shares for letters); "?" for
        ''' the others.
        ''' </summary>
        Private Shared Function BytesLatin1(ByVal aTexto As String) As Byte()
            Dim b(aTexto.Length - 1) As Byte
            For i As Integer = 0 To aTexto.Length - 1
                b(i) = If(AscW(aTexto(i)) < 256, CByte(AscW(aTexto(i))), CByte(AscW("?"c)))
            Next
            Return b
        End Function

        Private Shared Function TextoPdf(ByVal aTexto As String) As String
            Return aTexto.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>
        ''' visualize.js: [SERVIDOR] is this handler's address.
        ''' </summary>
        Private Const VISUALIZE_JS As String = "(function () {
  var servidor = '[SERVIDOR]';
  function direccion(recurso, formato, params, auth) {
    var url = servidor + '?jrs=' + encodeURIComponent(recurso || '') + '&formato=' + encodeURIComponent(formato);
    if (auth) {
      if (auth.name) url += '&usuario=' + encodeURIComponent(auth.name);
      if (auth.token) url += '&token=' + encodeURIComponent(decodeURIComponent(auth.token));
    }
    if (params) {
      for (var k in params) {
        var v = params[k];
        if (!(v instanceof Array)) v = [v];
        for (var i = 0; i < v.length; i++) url += '&' + encodeURIComponent('p:' + k) + '=' + encodeURIComponent(v[i] === null || v[i] === undefined ? '' : v[i]);
      }
    }
    return url;
  }
  function informe(contenedor, opciones, auth) {
    opciones = opciones || {};
    var r = {
      'export': function (o, bien, mal) {
        var url = direccion(opciones.resource, (o && o.outputFormat) || 'pdf', opciones.params, auth);
        if (bien) bien({ href: url });
        return r;
      },
      refresh: function () { cargar(); return r; }
    };
    function cargar() {
      var x = new XMLHttpRequest();
      x.open('GET', direccion(opciones.resource, 'html', opciones.params, auth), true);
      x.onreadystatechange = function () {
        if (x.readyState != 4) return;
        if (x.status == 200) {
          if (contenedor) contenedor.innerHTML = x.responseText;
          if (opciones.success) opciones.success.call(r);
        } else if (opciones.error) {
          opciones.error({ message: x.status + ' ' + x.responseText });
        }
      };
      x.send();
    }
    cargar();
    return r;
  }
  window.visualize = function (config, hecho) {
    var auth = (config && config.auth) || {};
    var v = function (selector) {
      var el = typeof selector === 'string' ? document.querySelector(selector) : selector;
      return {
        report: function (o) { return informe(el, o, auth); },
        dashboard: function (o) { return informe(el, o, auth); }
      };
    };
    v.report = function (o) { return informe(null, o, auth); };
    v.dashboard = v.report;
    if (hecho) hecho(v);
    return v;
  };
})();
"

    End Class

End Namespace
