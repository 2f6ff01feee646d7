' Checks three core pieces, each from what it leaves behind: the start page without a licence, the
' log writer by reading back its file, and the access registrar. The registrar test starts the
' program's common area from the same settings the application uses. It builds an HttpContext with
' a session by hand, so a plain Page can be processed and handed to the registrar. The log file's
' path comes from that common area's configuration.
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

''' <summary>
''' The core: the licence, the logs, credentials by URL and database updates.
''' </summary>
Public Class NucleoTests

    <Fact>
    Public Sub J2_the_start_page_refuses_without_a_valid_licence()
        ' The page text is HTML-decoded so that its accented message compares with the plain
        ' literal.
        Dim html As String = HttpUtility.HtmlDecode([Get]("/Default.aspx"))
        Assert.Contains("La licencia de la aplicación no es válida", html)
        Assert.DoesNotContain("TxtPassword", html)
    End Sub

    <Fact>
    Public Sub J3_GestorFicherosLog_appends_its_blocks()
        Dim ruta As String = Path.GetTempFileName()
        Dim gestor As New GestorFicherosLog(ruta)
        gestor.EscribeCabecera("http://x", "T", "F", "N", "a.pdf", "ID", "7")
        gestor.EscribeError("http://x", "T", "F", "N", "a.pdf", "ID", "7", "aux", New IOException("fallo"))
        Dim texto As String = File.ReadAllText(ruta)
        Assert.Contains(" - Tabla: T", texto)
        Assert.Contains(" - fallo", texto)
        ' The header and the error block each write a Url line. Two occurrences split the text
        ' into three pieces, so Length - 1 gives 2.
        Assert.Equal(2, texto.Split({" - Url: http://x"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub J3_the_BBVATLE_registrar_writes_one_line_per_access()
        Dim mensaje As String = String.Empty
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        Dim ctx As New HttpContext(New HttpRequest("", "http://127.0.0.1/Default.aspx", ""), New HttpResponse(New StringWriter()))
        ' A session named sesiontest is attached before the page processes the request; the
        ' written log line is later searched for that id.
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer("sesiontest", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim pagina As New UI.Page()
        pagina.ProcessRequest(ctx)

        ' An unknown name yields Nothing. The next call shows that blanks around the name and
        ' lower case are accepted.
        Assert.Null(cRegistradorDeAccesos.GetApropiateRegistrador("OTRO", com))
        Dim registrador As cRegistradorDeAccesos = cRegistradorDeAccesos.GetApropiateRegistrador(" bbvatle ", com)
        Assert.True(registrador.RegistrarAcceso(mensaje, pagina, "usuariotest", "Usuario Test"), mensaje)
        ' The configured path holds a date placeholder, which is replaced with today's yyyyMMdd to
        ' reach the file written now.
        Dim fichero As String = com.Get_ConfigValue2("REGACCESOS_TLE_RUTA").Replace("[*SUSTITUIR_X_FECHA*]", Date.Now.ToString("yyyyMMdd"))
        com.BaseDatos.Cerrar()
        Assert.Contains(File.ReadAllLines(fichero), Function(l) l.Contains("usuariotest") AndAlso l.Contains("sesiontest"))
    End Sub

End Class
