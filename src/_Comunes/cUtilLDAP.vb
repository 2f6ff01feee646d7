Imports System.DirectoryServices

Namespace _Comunes

    ''' <summary>
    ''' Sign-in against the company's directory (an Active Directory, through the LDAP library of
    ''' Mono's System.DirectoryServices): each Login binds with the person's name and password in
    ''' one of the forms the directory takes, and then finds the person's entry. OK: the directory
    ''' accepted them; Credenciales_No_Validas: it refused them, or the entry is not there;
    ''' Modo_Contingencia: the directory could not be reached; Error_Validacion: anything else.
    ''' Mensaje gets the reason; Trazas gets what was asked, for the log (never the password).
    ''' </summary>
    Public Class cUtilLDAP

        ''' <summary>
        ''' UPN form: the person signs in as usuario@dominio against LDAP://Dominio (the DNS name of
        ''' the domain, with ":port" when it is not 389). A name that already has "@" is kept.
        ''' </summary>
        Public Shared Function Login0_(ByVal Dominio As String, ByVal Usuario As String, ByVal Password As String, ByRef Mensaje As String, ByRef Trazas As String) As eLoginResult
            Dim Upn As String = If(Usuario, String.Empty).Trim()
            If Not Upn.Contains("@") Then Upn = Upn & "@" & pSinPuerto(Dominio)
            Return pValidar("LDAP://" & If(Dominio, String.Empty).Trim(), Upn, Password, AuthenticationTypes.Secure,
                            "(userPrincipalName=" & pEscapar(Upn) & ")", Mensaje, Trazas)
        End Function

        ''' <summary>
        ''' CN form: the person binds as "CN=usuario," &amp; ADUsersPath against ADPath (or as
        ''' DOMINIO\usuario when there is no ADUsersPath). Modoautenticacion names the
        ''' AuthenticationTypes (Secure when empty or unknown).
        ''' </summary>
        Public Shared Function Login2_(ByVal Dominio As String, ByVal ADPath As String, ByVal Usuario As String, ByVal Password As String, ByVal ADUsersPath As String, ByVal Modoautenticacion As String, ByRef Mensaje As String, ByRef Trazas As String) As eLoginResult
            Dim Nombre As String = If(Usuario, String.Empty).Trim()
            Dim NombreBind As String
            If String.IsNullOrEmpty(ADUsersPath) OrElse ADUsersPath.Trim() = String.Empty Then
                NombreBind = pConDominio(Dominio, Nombre)
            Else
                NombreBind = "CN=" & Nombre & "," & ADUsersPath.Trim()
            End If
            Return pValidar(ADPath, NombreBind, Password, pModo(Modoautenticacion), "(cn=" & pEscapar(Nombre) & ")", Mensaje, Trazas)
        End Function

        ''' <summary>
        ''' The name comes ready (from a template: a DN, user@domain or DOMAIN\user) and binds as it
        ''' is against ADPath.
        ''' </summary>
        Public Shared Function Login3_(ByVal Dominio As String, ByVal ADPath As String, ByVal Usuario As String, ByVal Password As String, ByVal Modoautenticacion As String, ByRef Mensaje As String, ByRef Trazas As String) As eLoginResult
            Dim Nombre As String = If(Usuario, String.Empty).Trim()
            Dim Filtro As String
            If Nombre.Contains("=") Then
                Filtro = "(distinguishedName=" & pEscapar(Nombre) & ")"
            ElseIf Nombre.Contains("@") Then
                Filtro = "(userPrincipalName=" & pEscapar(Nombre) & ")"
            Else
                Filtro = "(sAMAccountName=" & pEscapar(Nombre.Substring(Nombre.IndexOf("\"c) + 1)) & ")"
            End If
            Return pValidar(ADPath, Nombre, Password, pModo(Modoautenticacion), Filtro, Mensaje, Trazas)
        End Function

        ''' <summary>
        ''' The directory of IRIS: the person binds as DOMINIO\usuario against ADPath and must have
        ''' an account (sAMAccountName) there.
        ''' </summary>
        Public Shared Function Login4IRIS_(ByVal Dominio As String, ByVal ADPath As String, ByVal Usuario As String, ByVal Password As String, ByVal Modoautenticacion As String, ByRef Mensaje As String, ByRef Trazas As String) As eLoginResult
            Dim Nombre As String = If(Usuario, String.Empty).Trim()
            Return pValidar(ADPath, pConDominio(Dominio, Nombre), Password, pModo(Modoautenticacion),
                            "(sAMAccountName=" & pEscapar(Nombre) & ")", Mensaje, Trazas)
        End Function

        Private Shared Function pValidar(ByVal Ruta As String, ByVal NombreBind As String, ByVal Password As String, ByVal Modo As AuthenticationTypes, ByVal Filtro As String, ByRef Mensaje As String, ByRef Trazas As String) As eLoginResult
            Trazas = If(Trazas, String.Empty) & "[LDAP " & Ruta & "|" & NombreBind & "|" & Modo.ToString() & "|" & Filtro & "]"
            If String.IsNullOrEmpty(NombreBind) OrElse String.IsNullOrEmpty(Password) Then
                ' An empty password would be an anonymous bind, which the directory accepts.
                Mensaje = "Falta el usuario o la contraseña"
                Return eLoginResult.Credenciales_No_Validas
            End If
            If String.IsNullOrEmpty(Ruta) OrElse Ruta.Trim() = "LDAP://" Then
                Mensaje = "No se ha indicado el directorio"
                Return eLoginResult.Error_Validacion
            End If
            ' Through the LDAP library under Mono's System.DirectoryServices (Novell.Directory.Ldap),
            ' whose connections System.DirectoryServices leaves to the finalizer: a finalizer that
            ' disconnects while the directory closes the idle connection races the library's reader
            ' thread and kills the process, and so does closing it right after the last answer. This
            ' connection is never finalized nor closed here: the directory closes it when idle, which
            ' ends its reader thread.
            Dim Conexion As New Novell.Directory.Ldap.LdapConnection()
            GC.SuppressFinalize(Conexion)
            Try
                Dim Url As New Novell.Directory.Ldap.LdapUrl(Ruta.Trim())
                Conexion.Connect(Url.Host, Url.Port)
                Conexion.Bind(NombreBind, Password, CType(Modo, Novell.Directory.Ldap.AuthenticationTypes))
                Dim Resultados As Novell.Directory.Ldap.LdapSearchResults = Conexion.Search(If(Url.getDN(), String.Empty), Novell.Directory.Ldap.LdapConnection.SCOPE_SUB, Filtro, New String() {"distinguishedName"}, False)
                Dim Dn As String = Nothing
                While Resultados.hasMore()
                    Dim Entrada As Novell.Directory.Ldap.LdapEntry = Resultados.next()
                    If Dn Is Nothing Then Dn = Entrada.DN
                End While
                If Dn Is Nothing Then
                    Mensaje = "El usuario no está en el directorio"
                    Trazas &= "[sin entrada]"
                    Return eLoginResult.Credenciales_No_Validas
                End If
                Trazas &= "[" & Dn & "]"
                Mensaje = String.Empty
                Return eLoginResult.OK
            Catch ex As Exception
                Mensaje = ex.Message
                Trazas &= "[" & ex.GetType().Name & ":" & ex.Message & "]"
                Return pClasificar(ex)
            End Try
        End Function

        ''' <summary>
        ''' The kind of failure of a bind: the LDAP result code (Mono's LdapException.ResultCode,
        ''' Windows' DirectoryServicesCOMException.ExtendedError) or the socket error under it.
        ''' </summary>
        Private Shared Function pClasificar(ByVal ex As Exception) As eLoginResult
            Dim e As Exception = ex
            While e IsNot Nothing
                If TypeOf e Is Net.Sockets.SocketException Then Return eLoginResult.Modo_Contingencia
                Dim Propiedad As Reflection.PropertyInfo = e.GetType().GetProperty("ResultCode")
                If Propiedad IsNot Nothing Then
                    Select Case CInt(Propiedad.GetValue(e, Nothing))
                        Case 49, 48, 50, 53 : Return eLoginResult.Credenciales_No_Validas ' invalid credentials, inappropriate auth, access rights, unwilling
                        Case 51, 52, 81, 91 : Return eLoginResult.Modo_Contingencia ' busy, unavailable, server down, connect error
                    End Select
                End If
                If TypeOf e Is System.Runtime.InteropServices.COMException Then
                    Select Case CType(e, System.Runtime.InteropServices.COMException).ErrorCode
                        Case &H8007052E : Return eLoginResult.Credenciales_No_Validas ' logon failure
                        Case &H8007203A, &H80072020 : Return eLoginResult.Modo_Contingencia ' server not operational
                    End Select
                End If
                e = e.InnerException
            End While
            Return eLoginResult.Error_Validacion
        End Function

        Private Shared Function pModo(ByVal Modoautenticacion As String) As AuthenticationTypes
            Dim Modo As AuthenticationTypes
            If Not String.IsNullOrEmpty(Modoautenticacion) AndAlso [Enum].TryParse(Modoautenticacion.Trim(), True, Modo) Then Return Modo
            Return AuthenticationTypes.Secure
        End Function

        Private Shared Function pConDominio(ByVal Dominio As String, ByVal Nombre As String) As String
            If String.IsNullOrEmpty(Dominio) OrElse Dominio.Trim() = String.Empty OrElse Nombre.Contains("\") OrElse Nombre.Contains("@") Then Return Nombre
            Return Dominio.Trim() & "\" & Nombre
        End Function

        Private Shared Function pSinPuerto(ByVal Dominio As String) As String
            Dim d As String = If(Dominio, String.Empty).Trim()
            Dim i As Integer = d.IndexOfAny({":"c, "/"c})
            Return If(i >= 0, d.Substring(0, i), d)
        End Function

        ''' <summary>
        ''' A value for an LDAP filter (RFC 4515): \, *, (, ) and NUL written as \xx.
        ''' </summary>
        Private Shared Function pEscapar(ByVal Valor As String) As String
            Dim s As New Text.StringBuilder()
            For Each c As Char In If(Valor, String.Empty)
                Select Case c
                    Case "\"c, "*"c, "("c, ")"c, ChrW(0)
                        s.Append("\" & AscW(c).ToString("x2"))
                    Case Else
                        s.Append(c)
                End Select
            Next
            Return s.ToString()
        End Function

    End Class

End Namespace
