Imports System.Net
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

''' <summary>
''' A page of the program as a person sees it: headless Chromium (Debian's chromium and
''' chromium-driver) driven by Selenium, signed in as the tests sign in (Login14: the session's
''' cookie handed to the browser). The console's errors are kept (Errores).
''' </summary>
Public Class Navegador
    Implements IDisposable

    Public ReadOnly Property Driver As ChromeDriver
    ''' <summary>The session the browser holds, for the tests' own requests.</summary>
    Public ReadOnly Property Cookies As CookieContainer

    Public Sub New(Optional ByVal aUsuario As String = "admin", Optional ByVal aPassword As String = "admin")
        Dim Servicio As ChromeDriverService = ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver")
        Servicio.HideCommandPromptWindow = True
        Dim Opciones As New ChromeOptions()
        Opciones.BinaryLocation = "/usr/bin/chromium"
        Opciones.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--window-size=1280,900")
        Opciones.SetLoggingPreference(LogType.Browser, LogLevel.All)
        Driver = New ChromeDriver(Servicio, Opciones)
        ' The cookie is set on the host's own address (a small file of it), then the pages see it.
        Driver.Navigate().GoToUrl(Host & "/js/jquery.min.js")
        Cookies = Sesion(aUsuario, aPassword)
        For Each c As Net.Cookie In Cookies.GetCookies(New Uri(Host))
            Driver.Manage().Cookies.AddCookie(New OpenQA.Selenium.Cookie(c.Name, c.Value, "/"))
        Next
    End Sub

    Public Sub Abrir(ByVal aRuta As String)
        Driver.Navigate().GoToUrl(Host & aRuta)
    End Sub

    ''' <summary>
    ''' The console's errors since the last call: scripts that failed, files not found.
    ''' </summary>
    Public Function Errores() As List(Of String)
        Return Driver.Manage().Logs.GetLog(LogType.Browser).Where(Function(l) l.Level = LogLevel.Severe).Select(Function(l) l.Message).ToList()
    End Function

    Public Function Script(ByVal aCodigo As String) As Object
        Return Driver.ExecuteScript(aCodigo)
    End Function

    ''' <summary>
    ''' Waits (up to 10 s) until aCondicion holds; False if it never did.
    ''' </summary>
    Public Function Esperar(ByVal aCondicion As Func(Of Boolean)) As Boolean
        Dim Hasta As Date = Now.AddSeconds(10)
        Do
            If aCondicion() Then Return True
            Threading.Thread.Sleep(200)
        Loop While Now < Hasta
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Driver.Quit()
    End Sub

End Class
