Imports Microsoft.VisualBasic

Imports es.bradavel.ocsc.ws

''' <summary>
''' Funciones de acceso a la clase logon para hacer el login
''' </summary>
Public Class cUFLogin
    Public LS As New LogonServicesService    ' Clase con la que accedemos a las funciones de logon de UF
    Public ResultadoLogon As String = ""
    ' Acronimo de la app, servidor, URL del WS de logon de UF.
    Public URL As String = ""
    Public Acronimo As String = ""
    Public Servidor As String = "srv-logon.example"
    ' Los errores que se han producido al hacer el logon con UF.
    Public ErrMsg As String = ""
    Public pExcepcionTxt As String = ""

    Public ReadOnly Property ExcepcionTxt() As String
        Get
            If pExcepcionTxt Is Nothing Then Return ""
            ' Replaces the service's exception prefix with a shorter label. Nothing yields "".
            Dim mensaje As String = pExcepcionTxt.Replace("es.bradavel.ocsc.ws.LogonServicesException:", "LDAP Exception:")
            Return mensaje
        End Get
    End Property
    ''' <summary>
    ''' Inicializa las opciones para entrar en la app.
    ''' </summary>
    Public Sub InicializaParametros(ByRef p As Web.UI.Page, ByVal Bloque As String)
        'Inicializamos las propiedades de la opción dada
        'Que tiene "Acronimo|Servidor|URL"
        Try
            ' Format "Acronimo|Servidor|URL". Missing trailing parts keep their current values and
            ' extra parts are ignored. A Nothing Bloque is caught and shown as an alert.
            Dim aux As String() = Bloque.Split("|".ToCharArray)
            If aux.Length >= 1 Then Me.Acronimo = aux(0)
            If aux.Length >= 2 Then Me.Servidor = aux(1)
            If aux.Length >= 3 Then Me.URL = aux(2)
        Catch ex As Exception
            TrataError(p, "InicializaParametros: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Hace el logon con el PKCS contra el servicio de logon.
    ''' </summary>
    Public Function Logon(ByRef p As Web.UI.Page, ByVal PKCS As String, ByVal Cert As Byte(), ByVal Acronimo As String, ByVal IP As String) As Boolean
        Try
            ErrMsg = ""
            ResultadoLogon = ""
            ' URL is applied on every call, so changes made by InicializaParametros take effect.
            LS.Url = URL

            ' Any non-Nothing result, even an empty string, returns True here, while Ok still
            ' reports False for an empty one.
            ResultadoLogon = LS.authenticationServicePkcs(PKCS, Nothing, Acronimo, IP)
            If ResultadoLogon Is Nothing Then
                ErrMsg = "authenticationServicePkcs Error: (Traza:Acronimo=" & Acronimo & ",IP=" & IP & " URl=" & LS.Url & ") ResultadoLogon is Nothing "
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            pExcepcionTxt = ex.Message
            ErrMsg = "authenticationServicePkcs Exception:(Traza:Acronimo=" & Acronimo & ",IP=" & IP & " URl=" & LS.Url & ") " & ex.Message
            Return False
        End Try
    End Function
    Public Function Logon2(ByRef p As Web.UI.Page, ByVal aUsuario As String, ByVal aPassword As String, ByVal aServidor As String, ByVal aIp As String) As Boolean
        Try
            ErrMsg = ""
            ResultadoLogon = ""
            LS.Url = URL
            ' The server sent is Me.Servidor, as set by InicializaParametros or its default.
            ResultadoLogon = LS.authenticationService(aUsuario, aPassword, "", Me.Servidor, Acronimo, aIp)
            If ResultadoLogon Is Nothing Then
                ' The trace carries user, server, acronym, IP and URL to locate the failing call.
                ' The password is not included.
                ErrMsg = "authenticationService Error: (Traza:Usuario=" & aUsuario & " Servidor=" & Me.Servidor & " Acronimo=" & Me.Acronimo & ",IP=" & aIp & " URl=" & LS.Url & ") ResultadoLogon is Nothing "
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            pExcepcionTxt = ex.Message
            ErrMsg = "authenticationService Exception:(Traza:Usuario=" & aUsuario & " Servidor=" & Me.Servidor & " Acronimo=" & Me.Acronimo & ",IP=" & aIp & " URl=" & LS.Url & ") " & ex.Message
            Return False
        End Try
    End Function
    Public Sub TrataError(ByRef p As Web.UI.Page, ByVal Texto As String)
        cUtilMisc.sMensajeAlert(Texto, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.tError, p, "MyBody")
    End Sub
    ''' <summary>
    ''' Indica si true es que se ha hecho al logon con UF.
    ''' </summary>
    Public ReadOnly Property Ok() As Boolean
        Get
            ' True only for a non-empty result from the last logon call.
            If ResultadoLogon Is Nothing Then Return False
            Return Not ResultadoLogon = ""
        End Get
    End Property

    Public Class cErr
        Public Const ErrNoUsuarioLDAP As String = "¬Error de validación por LDAP. El usuario no existe"
        Public Const ErrNoAccesoLDAP As String = "¬Validación por LDAP. El usuario no tiene acceso a la aplicación"
    End Class
End Class
