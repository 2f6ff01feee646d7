Imports System.IO
Imports System.Net

''' <summary>
''' The tests try the jobs from the program's start: the host that start.sh serves (APP_URL,
''' default http://127.0.0.1:8080) on the database that db.sh loads. A session is opened as the
''' program's own clients open one (the mobile API's Login14), and kept in a cookie container.
''' </summary>
Public Module Entorno

    Public ReadOnly Property Host As String = If(Environment.GetEnvironmentVariable("APP_URL"), "http://127.0.0.1:8080")

    ''' <summary>
    ''' The settings of the tests' config file, read from the file: under Mono the first touch of
    ''' System.Web's hosting (cComunArea does it) leaves ConfigurationManager.AppSettings empty
    ''' for the rest of the process.
    ''' </summary>
    Public Function Ajustes() As Specialized.NameValueCollection
        Dim ajustesLeidos As New Specialized.NameValueCollection()
        Dim config As New Xml.XmlDocument()
        config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        For Each add As Xml.XmlElement In config.SelectNodes("/configuration/appSettings/add")
            ajustesLeidos(add.GetAttribute("key")) = add.GetAttribute("value")
        Next
        Return ajustesLeidos
    End Function

    ''' <summary>
    ''' A POST to the host: JSON (aJson) or form fields; the answer's text, whatever its status.
    ''' </summary>
    Public Function Post(ByVal aRuta As String, ByVal aCuerpo As String, Optional ByVal aJson As Boolean = True, Optional ByVal aCookies As CookieContainer = Nothing) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(Host & aRuta), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = If(aJson, "application/json; charset=utf-8", "application/x-www-form-urlencoded")
        req.CookieContainer = If(aCookies, New CookieContainer())
        Dim datos As Byte() = Text.Encoding.UTF8.GetBytes(aCuerpo)
        Using s As Stream = req.GetRequestStream()
            s.Write(datos, 0, datos.Length)
        End Using
        Return Leer(req)
    End Function

    Public Function [Get](ByVal aRuta As String, Optional ByVal aCookies As CookieContainer = Nothing) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(Host & aRuta), HttpWebRequest)
        req.CookieContainer = If(aCookies, New CookieContainer())
        Return Leer(req)
    End Function

    Private Function Leer(ByVal aReq As HttpWebRequest) As String
        Try
            Using r As WebResponse = aReq.GetResponse(), lector As New StreamReader(r.GetResponseStream())
                Return lector.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using lector As New StreamReader(ex.Response.GetResponseStream())
                Return lector.ReadToEnd()
            End Using
        End Try
    End Function

    ''' <summary>
    ''' A session of aUsuario opened through the mobile API's Login14, which keeps the signed-in
    ''' common area in the session (VariablesGlobales) as the pages and ajax methods read it.
    ''' </summary>
    Public Function Sesion(Optional ByVal aUsuario As String = "admin", Optional ByVal aPassword As String = "admin") As CookieContainer
        Dim cookies As New CookieContainer()
        Dim r As String = Post("/Service.asmx/Login14", "{""parametro1"":""" & aUsuario & """,""parametro2"":""" & aPassword & """,""parametro3"":1,""deviceToken"":"""",""udid"":"""",""nombreDispositivo"":""""}", True, cookies)
        If Not r.Contains("""resultado"":""") OrElse r.Contains("""resultado"":""-1""") Then Throw New InvalidOperationException("Login14: " & r)
        Return cookies
    End Function

End Module
