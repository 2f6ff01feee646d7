' Stand-in for Microsoft ReportViewer for WebForms (Microsoft.Reporting.WebForms), the control that
' shows the reports of a report server (remote processing). Like the real one it does not make the
' report itself: ServerReport.Render asks the report server at ReportServerUrl through its URL
' access (GET <ReportServerUrl>?<ReportPath>&rs:Command=Render&rs:Format=<format>&<parameter>=
' <value>, with the credentials of ReportServerCredentials; the user's name also goes in the header
' X-Usuario) and hands back the bytes it answers;
' the control, when drawn, shows the report in HTML (format HTML4.0) under a toolbar with links to
' export it. Here the report server is the stand-in of stubs/Jasper (setting CONFIG_REPORTING_URL).
' Only what the program uses is here: ProcessingMode.Remote, the Show* switches, CurrentPage,
' SizeToReportContent, AsyncRendering, ServerReport (ReportServerUrl, ReportPath,
' ReportServerCredentials, SetParameters, Render), ReportParameter, Warning and
' IReportServerCredentials.
Imports System.Net
Imports System.Web
Imports System.Web.UI

Namespace Microsoft.Reporting.WebForms

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    ''' <summary>
    ''' A warning of the rendering; the report server stand-in gives none.
    ''' </summary>
    Public Class Warning
    End Class

    ''' <summary>
    ''' The value of one parameter of a report.
    ''' </summary>
    Public Class ReportParameter
        Private ReadOnly pNombre As String
        Private ReadOnly pValores As New Specialized.StringCollection

        Public Sub New(ByVal name As String, ByVal value As String, ByVal visible As Boolean)
            pNombre = If(name, String.Empty)
            pValores.Add(value)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property Values As Specialized.StringCollection
            Get
                Return pValores
            End Get
        End Property
    End Class

    ''' <summary>
    ''' How the viewer signs in at the report server.
    ''' </summary>
    Public Interface IReportServerCredentials
        ReadOnly Property ImpersonationUser As System.Security.Principal.WindowsIdentity
        ReadOnly Property NetworkCredentials As System.Net.ICredentials
        Function GetFormsCredentials(ByRef authCookie As System.Net.Cookie, ByRef userName As String, ByRef password As String, ByRef authority As String) As Boolean
    End Interface

    ''' <summary>
    ''' A report of the report server: where it is, its parameters, and its rendering.
    ''' </summary>
    Public Class ServerReport
        Private ReadOnly pParametros As New List(Of ReportParameter)

        Public Property ReportServerUrl As Uri
        Public Property ReportPath As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property ReportServerCredentials As IReportServerCredentials

        Public Sub SetParameters(ByVal parameters As IEnumerable(Of ReportParameter))
            For Each P As ReportParameter In parameters
                pParametros.RemoveAll(Function(x) String.Equals(x.Name, P.Name, StringComparison.OrdinalIgnoreCase))
                pParametros.Add(P)
            Next
        End Sub

        ''' <summary>
        ''' The URL access address that renders the report in format aFormato.
        ''' </summary>
        Public Function UrlDeRenderizado(ByVal aFormato As String) As String
            If ReportServerUrl Is Nothing Then Throw New InvalidOperationException("ReportServerUrl")
            Dim Sb As New Text.StringBuilder(ReportServerUrl.GetLeftPart(UriPartial.Path))
            Sb.Append("?").Append(Uri.EscapeDataString(If(ReportPath, String.Empty)).Replace("%2F", "/"))
            Sb.Append("&rs:Command=Render&rs:Format=").Append(Uri.EscapeDataString(aFormato))
            For Each P As ReportParameter In pParametros
                For Each V As String In P.Values
                    Sb.Append("&").Append(Uri.EscapeDataString(P.Name)).Append("=").Append(Uri.EscapeDataString(If(V, String.Empty)))
                Next
            Next
            Return Sb.ToString()
        End Function

        ''' <summary>
        ''' Asks the report server for the report in format (PDF, EXCEL, EXCELOPENXML, WORD,
        ''' WORDOPENXML, CSV, XML, HTML4.0, ...) and answers its bytes, with its MIME type,
        ''' encoding and file extension. An answer other than 200 is thrown.
        ''' </summary>
        Public Function Render(ByVal format As String, ByVal deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            Dim Peticion As HttpWebRequest = CType(WebRequest.Create(UrlDeRenderizado(format)), HttpWebRequest)
            Peticion.Method = "GET"
            If ReportServerCredentials IsNot Nothing AndAlso ReportServerCredentials.NetworkCredentials IsNot Nothing Then
                Peticion.Credentials = ReportServerCredentials.NetworkCredentials
                ' The host answers an Authorization header by sending to its sign-in page, so the
                ' stand-in server learns who asks from this header instead.
                Dim Credencial As NetworkCredential = ReportServerCredentials.NetworkCredentials.GetCredential(Peticion.RequestUri, "Basic")
                If Credencial IsNot Nothing AndAlso Not String.IsNullOrEmpty(Credencial.UserName) Then
                    Peticion.Headers("X-Usuario") = If(String.IsNullOrEmpty(Credencial.Domain), Credencial.UserName, Credencial.Domain & "\" & Credencial.UserName)
                End If
            End If
            Try
                Using Respuesta As HttpWebResponse = CType(Peticion.GetResponse(), HttpWebResponse)
                    Using Flujo As System.IO.Stream = Respuesta.GetResponseStream(), Memoria As New System.IO.MemoryStream()
                        Flujo.CopyTo(Memoria)
                        Dim Tipo As String = If(Respuesta.ContentType, "application/octet-stream")
                        mimeType = Tipo.Split(";"c)(0).Trim()
                        encoding = If(String.IsNullOrEmpty(Respuesta.CharacterSet), Nothing, Respuesta.CharacterSet)
                        fileNameExtension = Respuesta.Headers("X-Extension")
                        streams = New String() {}
                        warnings = New Warning() {}
                        Return Memoria.ToArray()
                    End Using
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Using Lector As New System.IO.StreamReader(ex.Response.GetResponseStream())
                    Throw New InvalidOperationException(Lector.ReadToEnd(), ex)
                End Using
            End Try
        End Function
    End Class

    ''' <summary>
    ''' The viewer: a div with the toolbar (export links to the report server) and the report in
    ''' HTML, as the report server renders it while the page is drawn.
    ''' </summary>
    Public Class ReportViewer
        Inherits System.Web.UI.WebControls.WebControl

        Private ReadOnly pServerReport As New ServerReport

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property ProcessingMode As ProcessingMode = ProcessingMode.Local
        Public Property AsyncRendering As Boolean = True
        Public Property SizeToReportContent As Boolean
        Public Property ShowBackButton As Boolean = True
        Public Property ShowCredentialPrompts As Boolean = True
        Public Property ShowDocumentMapButton As Boolean = True
        Public Property ShowExportControls As Boolean = True
        Public Property ShowFindControls As Boolean = True
        Public Property ShowPageNavigationControls As Boolean = True
        Public Property ShowParameterPrompts As Boolean = True
        Public Property ShowPrintButton As Boolean = True
        Public Property ShowPromptAreaButton As Boolean = True
        Public Property ShowRefreshButton As Boolean = True
        Public Property ShowReportBody As Boolean = True
        Public Property ShowToolBar As Boolean = True
        Public Property ShowZoomControl As Boolean = True
        Public Property CurrentPage As Integer = 1

        Public ReadOnly Property ServerReport As ServerReport
            Get
                Return pServerReport
            End Get
        End Property

        ''' <summary>
        ''' The formats offered by the toolbar's export links: format and text.
        ''' </summary>
        Private Shared ReadOnly FormatosExportacion As String(,) = {{"PDF", "PDF"}, {"EXCELOPENXML", "Excel"}, {"WORDOPENXML", "Word"}, {"CSV", "CSV"}, {"XML", "XML"}}

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If String.IsNullOrEmpty(CssClass) AndAlso String.IsNullOrEmpty(Attributes("class")) Then writer.AddAttribute(HtmlTextWriterAttribute.Class, "ReportViewer")
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If ShowToolBar Then
                writer.Write("<div class='ReportViewerToolbar'>")
                writer.Write("<span class='ReportViewerTitulo'>" & HttpUtility.HtmlEncode(pServerReport.ReportPath) & "</span>")
                If ShowExportControls AndAlso pServerReport.ReportServerUrl IsNot Nothing Then
                    For i As Integer = 0 To FormatosExportacion.GetLength(0) - 1
                        writer.Write(" <a class='ReportViewerExportar' target='_blank' href='" & HttpUtility.HtmlAttributeEncode(pServerReport.UrlDeRenderizado(FormatosExportacion(i, 0))) & "'>" & FormatosExportacion(i, 1) & "</a>")
                    Next
                End If
                writer.Write("</div>")
            End If
            If Not ShowReportBody Then Exit Sub
            writer.Write("<div class='ReportViewerCuerpo'" & If(SizeToReportContent, String.Empty, " style='overflow:auto'") & ">")
            Try
                Dim Mime As String = Nothing, Codificacion As String = Nothing, Extension As String = Nothing
                Dim Flujos As String() = Nothing, Avisos As Warning() = Nothing
                Dim Bytes As Byte() = pServerReport.Render("HTML4.0", Nothing, Mime, Codificacion, Extension, Flujos, Avisos)
                writer.Write(Text.Encoding.UTF8.GetString(Bytes))
            Catch ex As Exception
                writer.Write("<div class='ReportViewerError'>" & HttpUtility.HtmlEncode(ex.Message) & "</div>")
            End Try
            writer.Write("</div>")
        End Sub

    End Class

End Namespace
