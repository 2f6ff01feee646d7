' Checks a user name and password against an external HTTP validation service whose URL template
' comes from configuration. Validar looks up the template through MiCom, puts the escaped
' credentials into the placeholders, sends a GET request and reads the whole response body as a
' result code. Each known code is mapped to one of the message constants, which is returned
' through Mensaje and also passed to TrataError. Only the code "1" counts as success. Any
' exception from building, sending or reading the request ends in one log entry and a False
' result.
Imports _Comunes
Imports _Apunte
Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls


''' <summary>
''' Holds no state of its own beyond what the constructor passes to the base class, so each Validar
''' call stands alone.
''' </summary>
Public Class cSOLVARENLoginExt
    Inherits cClaseBaseConCCom

    ''' <summary>
    ''' Placeholders in the configured URL template, replaced by the escaped user and password.
    ''' </summary>
    Public Const SUSTITUIRXUSUARIO As String = "[SUSTITUIRXUSUARIO]"
    Public Const SUSTITUIRXPASSWORD As String = "[SUSTITUIRXPASSWORD]"
    'declaraciones
    Public Const SOLVAREN_URL_ISUSERGROUP_EX As String = "SOLVAREN_URL_ISUSERGROUP_EX"
    Public Const SOLVAREN_URLWS_IREGISTROSERVICE As String = "SOLVAREN_URLWS_IREGISTROSERVICE"
    Public Const SOLVAREN_APPCODE_IREGISTROSERVICE As String = "SOLVAREN_APPCODE_IREGISTROSERVICE"
    Public Const SINC_LOG_APP As String = "SINC_LOG_APP"

    ''' <summary>
    ''' The number in each name matches the response body that selects it, e.g. body "4" gives
    ''' ErrEx4; there is no ErrEx1 because "1" means success.
    ''' </summary>
    Public Const ErrEx0 As String = "El Usuario o la contraseña es incorrecta. "
    Public Const ErrEx2 As String = "Error en la conexión con el servlet del DIRA. "
    Public Const ErrEx3 As String = "Error en la lectura del fichero de propiedades del DIRA. "
    Public Const ErrEx4 As String = "Error al acceder al directorio activo. "
    Public Const ErrEx5 As String = "Se ha producido una excepción no determinada en DIRA. "
    Public Const ErrEx6 As String = "Usuario no existe en Base de Datos. "
    Public Const ErrEx7 As String = "Error en Base de Datos. "
    Public Const ErrEx10 As String = "El usuario que se quiere dar de alta ya existe en DIRA. "

    Public Const ErrElse As String = "Respuesta no esperada. "

    Public Sub New(ByVal aCom As cComunArea)
        MyBase.New(aCom)
    End Sub

    ''' <summary>
    ''' Returns True only when the service body is exactly "1". On failure Mensaje carries the
    ''' user-facing text, except after an exception, where it stays empty.
    ''' </summary>
    Public Function Validar(ByVal Usuario As String, ByVal Password As String, ByRef Mensaje As String) As Boolean
        ' Cleared first so that a True result always leaves Mensaje empty.
        Mensaje = ""
        Try
            Dim URL = MiCom.GetOpcionValue(SOLVAREN_URL_ISUSERGROUP_EX)
            If cUtilCadena.IsNull(URL) Then
                Mensaje = "Error: No está configurada la URL del Servlet de validación"
                MiCom.Log(Mensaje & ":" & URL, "LOGINERR", "", "")
                Return False
            End If
            ' The user is escaped so characters such as & or spaces cannot alter the query string.
            URL = URL.Replace(SUSTITUIRXUSUARIO, Uri.EscapeDataString(If(Usuario, String.Empty)))
            ' The log copy is taken after the user is inserted but before the password, so the
            ' password only appears masked in logs.
            Dim URLParaLog As String = URL.Replace(SUSTITUIRXPASSWORD, "****")
            ' The password is escaped the same way as the user, so a password such as "a&b" is
            ' sent as "a%26b" and cannot split the query string.
            URL = URL.Replace(SUSTITUIRXPASSWORD, Uri.EscapeDataString(If(Password, String.Empty)))
            MiCom.Log("ExecUrl:" & URLParaLog, "OpenUrl", "", "")
            ' No request is sent here; the network call happens in GetResponse.
            Dim request As HttpWebRequest = HttpWebRequest.Create(URL)
            If request Is Nothing Then
                Mensaje = "Error al Crear la Llamada a la url"
                MiCom.Log(Mensaje & ":" & URLParaLog, "LOGINERR", "", "")
                Return False
            End If

            ' A non-success HTTP status makes GetResponse throw a WebException, which ends in the
            ' Catch below.
            Dim response As HttpWebResponse = request.GetResponse()
            If response Is Nothing Then
                Mensaje = "Error: Usuario o password incorrecta"
                MiCom.Log("ExecUrl.HttpWebResponse is null (Usuario o password incorrecta)", "LOGINERR", "", "")
                Return False
            End If

            ' Starts as Nothing so the Finally block can close the response even when reading
            ' fails; a read error still reaches the outer Catch.
            Dim retorno As String = Nothing
            Try
                Using sr As StreamReader = New StreamReader(response.GetResponseStream())
                    retorno = sr.ReadToEnd()
                End Using
            Finally
                response.Close()
            End Try
            ' The body is compared exactly and is not trimmed, so a reply of "1" followed by a
            ' newline does not match Case "1" and falls to Case Else.
            MiCom.Log("ExecUrl.Retorno:" & retorno, "OpenUrl", "", "")
            'servlet.doGet (Linea: 50) :: Codigo de retorno: 1
            Select Case retorno
                ' Each failure case logs the constant's text with the raw code appended in
                ' brackets, e.g. "[0]".
                Case "0"
                    Mensaje = ErrEx0
                    Me.TrataError("El Usuario o la contraseña es incorrecta. [" & retorno & "]", "", "", False)
                    Return False

                Case "1"
                    MiCom.Log("Ok" & retorno, "LOGINOK", "", "")
                    Return True
                Case "2"
                    Mensaje = ErrEx2
                    Me.TrataError("Error en la conexión con el servlet del DIRA. [" & retorno & "]", "", "", False)
                    Return False
                Case "3"
                    Mensaje = ErrEx3
                    Me.TrataError("Error en la lectura del fichero de propiedades del DIRA. [" & retorno & "]", "", "", False)
                    Return False
                Case "4"
                    Mensaje = ErrEx4
                    Me.TrataError("Error al acceder al directorio activo. [" & retorno & "]", "", "", False)
                    Return False
                Case "5"
                    Mensaje = ErrEx5
                    Me.TrataError("Se ha producido una excepción no determinada en DIRA. [" & retorno & "]", "", "", False)
                    Return False
                Case "6"
                    Mensaje = ErrEx6
                    Me.TrataError("Usuario no existe en Base de Datos. [" & retorno & "]", "", "", False)
                    Return False
                Case "7"
                    Mensaje = ErrEx7
                    Me.TrataError("Error en Base de Datos. [" & retorno & "]", "", "", False)
                    Return False
                Case "10"
                    Mensaje = ErrEx10
                    Me.TrataError("El usuario que se quiere dar de alta ya existe en DIRA. [" & retorno & "]", "", "", False)
                    Return False
                Case Else
                    ' For body "99", Mensaje becomes "Respuesta no esperada.  Codigo de
                    ' Error:[99]", and the same text is passed to TrataError.
                    Mensaje = "Respuesta no esperada.  Codigo de Error:[" & retorno & "]"
                    Me.TrataError(Mensaje, "", "", False)
                    Return False
            End Select

        Catch ex As Exception
            ' Malformed URLs, network failures and non-success HTTP statuses all end here, and
            ' only the exception message is logged.
            MiCom.Log("Execpcion:" & ex.Message, "LOGINERR", "", "")
            Return False
        End Try
    End Function
End Class
