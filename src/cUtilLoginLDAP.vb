' Authenticates a user name and password against a directory by passing stored connection settings
' to the cUtilLDAP login functions, with one class per login style. Callers first call
' InicializarParametros with a pipe-separated string to fill the shared public fields, then call
' ValidarUsuario, which reads only those fields. The subclasses repeat the attempt while the
' directory answers Modo_Contingencia, up to NReintentos extra times, or swap in a different login
' call. Every failure, including exceptions, comes back as False with the reason in the message
' arguments.
Imports _UtilLDAP
Imports _Comunes

Public Class cUtilLoginLDAP
    ''' <summary>
    ''' These fields are set by InicializarParametros and read by ValidarUsuario; a field whose slot
    ''' is missing from the parameter string keeps its earlier value.
    ''' </summary>
    Public Dominio As String = String.Empty
    Public ADPath As String = String.Empty
    Public Modoautenticacion As String = String.Empty
    Public ADUsersPath As String = String.Empty
    ''' <summary>
    ''' Number of extra attempts after the first, so the retrying subclasses make NReintentos + 1
    ''' calls at most.
    ''' </summary>
    Public NReintentos As Integer = 0

    ''' <summary>
    ''' Fields are taken by position: Dominio|ADPath|ADUsersPath|Modoautenticacion|NReintentos. The
    ''' retry count is forced to 0 when negative or not numeric.
    ''' </summary>
    Public Overridable Function InicializarParametros(ByVal Parametros As String, ByRef Mensaje As String) As Boolean
        Try
            If cUtilCadena.IsNull(Parametros) Then Return False
            Dim d() As String = Parametros.Split("|")
            If d.Length >= 1 Then Dominio = d(0)
            If d.Length >= 2 Then ADPath = d(1)
            If d.Length >= 3 Then ADUsersPath = d(2)
            If d.Length >= 4 Then
                Modoautenticacion = d(3)
            End If

            If d.Length >= 5 Then
                If IsNumeric((d(4))) Then
                    NReintentos = d(4)
                    If NReintentos < 0 Then NReintentos = 0
                Else
                    NReintentos = 0
                End If
            End If

            ' Success needs at least the first three fields, so "a|b|c" returns True while "a|b"
            ' returns False even though Dominio and ADPath were still assigned.
            Return d.Length >= 3
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Makes a single login call with no retries, so a Modo_Contingencia result is returned as an
    ''' ordinary failure.
    ''' </summary>
    Public Overridable Function ValidarUsuario(ByVal Usuario As String, ByVal Password As String, ByRef MensajeUser As String, ByRef MensajeLog As String, ByRef Trazas As String) As Boolean
        MensajeUser = ""
        MensajeLog = ""

        Try
            Dim Res As eLoginResult = cUtilLDAP.Login2_(Dominio, ADPath, Usuario, Password, ADUsersPath, Modoautenticacion, MensajeLog, Trazas)
            If Res = eLoginResult.OK Then Return True
            ' The log message gets the result's enum name prefixed, and the user sees the same
            ' text.
            MensajeLog = Res.Tostring("F") & "-" & MensajeLog
            MensajeUser = MensajeLog
            Return False
        Catch ex As Exception
            MensajeUser = ex.Message
            MensajeLog = ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Uses only the domain and retry count, and logs in through Login0_ without ADPath or an
''' authentication mode.
''' </summary>
Public Class cutilLoginLDAP0
    Inherits cUtilLoginLDAP
    'INFO Validaciones tipo UPN con un número determinado de reintentos
    Public Overrides Function InicializarParametros(ByVal Parametros As String, ByRef Mensaje As String) As Boolean
        Try
            If cUtilCadena.IsNull(Parametros) Then Return False
            Dim d() As String = Parametros.Split("|")
            If d.Length >= 1 Then Dominio = d(0)
            ' Format is Dominio|NReintentos; a zero, negative or non-numeric count leaves
            ' NReintentos at 0 or its earlier value.
            If d.Length >= 2 AndAlso IsNumeric(d(1)) Then NReintentos = IIf(CInt(d(1)) <= 0, 0, CInt(d(1)))
            ' Split on a non-null string always gives at least one element, so this is True
            ' whenever parsing does not throw.
            Return d.Length >= 1
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ValidarUsuario(ByVal Usuario As String, ByVal Password As String, ByRef MensajeUser As String, ByRef MensajeLog As String, ByRef Trazas As String) As Boolean
        MensajeUser = String.Empty
        MensajeLog = String.Empty
        Try
            Dim i As Integer = 0
            Dim Res As eLoginResult = eLoginResult.OK
            ' With NReintentos = 2 the loop runs for i = 0, 1 and 2, giving up to three login
            ' calls.
            While i <= NReintentos
                Res = cUtilLDAP.Login0_(Dominio, Usuario, Password, MensajeLog, Trazas)
                If Res = eLoginResult.OK Then Return True
                ' Only Modo_Contingencia goes on to another attempt; any other failure stops at
                ' once.
                If Res <> eLoginResult.Modo_Contingencia Then
                    MensajeLog = Res.Tostring("F") & "-" & MensajeLog
                    MensajeUser = MensajeLog
                    Return False
                End If
                i += 1
                ' Each contingency attempt prefixes the enum name again, so after three attempts
                ' the log starts with three copies of it.
                MensajeLog = Res.Tostring("F") & "-" & MensajeLog
                'Switch a modo contigencia
            End While
            ' This is reached only when every attempt returned Modo_Contingencia, and it asks the
            ' user for contingency credentials.
            MensajeUser = "¬Introduzca las credenciales para el modo contigencia."
            Return False
        Catch ex As Exception
            MensajeLog = ex.Message
            MensajeUser = ex.Message
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Keeps the base parameter layout and adds the contingency retry loop around Login2_.
''' </summary>
Public Class cUtilLoginLDAP2
    Inherits cUtilLoginLDAP
    'INFO Validaciones tipo CN
    Public Overrides Function ValidarUsuario(ByVal Usuario As String, ByVal Password As String, ByRef MensajeUser As String, ByRef MensajeLog As String, ByRef Traza As String) As Boolean
        MensajeUser = ""
        MensajeLog = ""
        Try
            Dim i As Integer = 0
            Dim Res As eLoginResult = eLoginResult.OK
            ' The loop is the same as in cutilLoginLDAP0, with the full set of base fields passed
            ' to Login2_.
            While i <= NReintentos
                Res = cUtilLDAP.Login2_(Dominio, ADPath, Usuario, Password, ADUsersPath, Modoautenticacion, MensajeLog, Traza)
                If Res = eLoginResult.OK Then Return True
                If Res <> eLoginResult.Modo_Contingencia Then
                    MensajeLog = Res.Tostring("F") & "-" & MensajeLog

                    MensajeUser = MensajeLog
                    Return False
                End If
                i += 1
                MensajeLog = Res.Tostring("F") & "-" & MensajeLog
                'Switch a modo contigencia
            End While
            MensajeUser = "¬Introduzca las credenciales para el modo contigencia."
            Return False
        Catch ex As Exception
            MensajeUser = ex.Message
            MensajeLog = ex.Message
            Return False
        End Try
    End Function
End Class

Public Class cUtilLoginLDAP3
    Inherits cUtilLoginLDAP
    'INFO Validaciones tipo CN
    Public PlantillaUsuario As String = String.Empty
    'Dominio | ADPath | PlantillaUsuario | ModoAutentificación | Reintentos
    Public Overrides Function InicializarParametros(ByVal Parametros As String, ByRef Mensaje As String) As Boolean
        ' Format is Dominio|ADPath|PlantillaUsuario|Modoautenticacion|NReintentos; the third slot
        ' holds a user-name template instead of ADUsersPath.
        Try
            If cUtilCadena.IsNull(Parametros) Then Return False
            Dim d() As String = Parametros.Split("|")
            If d.Length >= 1 Then Dominio = d(0)
            If d.Length >= 2 Then ADPath = d(1)
            If d.Length >= 3 Then PlantillaUsuario = d(2)
            If d.Length >= 4 Then Modoautenticacion = d(3)
            If d.Length >= 5 Then NReintentos = If(IsNumeric((d(4))), CInt(d(4)), 0)
            ' This clamp also runs when the retry slot is absent, so a negative value already
            ' stored is reset to 0.
            If NReintentos < 0 Then NReintentos = 0

            ' Only domain and path are required here, so two fields are enough.
            Return d.Length >= 2
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ValidarUsuario(ByVal Usuario As String, ByVal Password As String, ByRef MensajeUser As String, ByRef MensajeLog As String, ByRef Traza As String) As Boolean
        MensajeUser = ""
        MensajeLog = ""
        Try
            Dim UsuarioFinal As String = ""
            ' Without a template the typed user name is sent unchanged.
            If cUtilCadena.IsNull(PlantillaUsuario) Then
                UsuarioFinal = Usuario
            Else
                ' Each [SUSTITUIRUSUARIO] marker is replaced, so the template
                ' "CN=[SUSTITUIRUSUARIO],OU=x" with user "abc" gives "CN=abc,OU=x".
                UsuarioFinal = PlantillaUsuario.Replace("[SUSTITUIRUSUARIO]", Usuario)
            End If
            Dim i As Integer = 0
            Dim Res As eLoginResult = eLoginResult.OK
            ' Retries work as in the other subclasses, but every attempt sends the templated name
            ' through Login3_.
            While i <= NReintentos
                Res = cUtilLDAP.Login3_(Dominio, ADPath, UsuarioFinal, Password, Modoautenticacion, MensajeLog, Traza)
                If Res = eLoginResult.OK Then Return True
                If Res <> eLoginResult.Modo_Contingencia Then
                    MensajeLog = Res.Tostring("F") & "-" & MensajeLog
                    MensajeUser = MensajeLog
                    Return False
                End If
                MensajeLog = Res.Tostring("F") & "-" & MensajeLog
                'Switch a modo contigencia
                i += 1
            End While
            MensajeUser = "¬Introduzca las credenciales para el modo contigencia."
            Return False
        Catch ex As Exception
            MensajeUser = ex.Message
            MensajeLog = ex.Message
            Return False
        End Try
    End Function
End Class

'INFO Clase para validar usuarios contra el AD de IRIS
Public Class cUtilLoginLDAPIris
    Inherits cUtilLoginLDAP

    ''' <summary>
    ''' Format is Dominio|ADPath with an optional third slot, and two fields are enough to return
    ''' True.
    ''' </summary>
    Public Overrides Function InicializarParametros(ByVal Parametros As String, ByRef Mensaje As String) As Boolean
        Try
            If cUtilCadena.IsNull(Parametros) Then Return False
            Dim d() As String = Parametros.Split("|")
            If d.Length >= 1 Then Dominio = d(0)
            If d.Length >= 2 Then ADPath = d(1)
            If d.Length >= 3 Then
                Modoautenticacion = d(2)
            Else
                Modoautenticacion = "negotiate"
            End If
            Modoautenticacion = ""

            Return d.Length >= 2
        Catch ex As Exception
            Mensaje = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Makes one Login4IRIS_ call with no retry loop; like the base class, it reports
    ''' Modo_Contingencia as an ordinary failure.
    ''' </summary>
    Public Overrides Function ValidarUsuario(ByVal Usuario As String, ByVal Password As String, ByRef MensajeUser As String, ByRef MensajeLog As String, ByRef Traza As String) As Boolean
        MensajeUser = String.Empty
        MensajeLog = String.Empty
        Try
            Dim Res As eLoginResult = eLoginResult.OK
            Res = cUtilLDAP.Login4IRIS_(Dominio, ADPath, Usuario, Password, Modoautenticacion, MensajeLog, Traza)
            If Res = eLoginResult.OK Then Return True
            MensajeLog = Res.Tostring("F") & "-" & MensajeLog
            MensajeUser = MensajeLog
            Return False
        Catch ex As Exception
            MensajeUser = ex.Message
            MensajeLog = ex.Message
            Return False
        End Try
    End Function
End Class
