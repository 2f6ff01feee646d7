Imports Novell.Directory.Ldap

Namespace _UtilLDAP

    ''' <summary>
    ''' Reads values from the LDAP directory, binary ones included (the public key of a person, to
    ''' check a signature). Mono's System.DirectoryServices hands every value back as text, which
    ''' spoils binary values, so this class talks to the directory through the LDAP library under it
    ''' (Novell.Directory.Ldap). It carries no credentials: its searches are anonymous.
    ''' </summary>
    Public Class cLDAPHandler

        ''' <summary>
        ''' The directory and the entry to search under: LDAP://host[:port]/baseDN.
        ''' </summary>
        Public Property ADPath As String = String.Empty

        ''' <summary>
        ''' A branch under the base of ADPath (for example "ou=claves"); empty: the base itself.
        ''' </summary>
        Public Property ADUsersPath As String = String.Empty

        Public Property Domain As String = String.Empty

        ''' <summary>
        ''' How to bind: "Anonymous" (or empty), the only way this class binds.
        ''' </summary>
        Public Property TipoAuth As String = "Anonymous"

        ''' <summary>
        ''' The value of attribute Atributo (for example "publicKey;binary") of the first entry that
        ''' Busqueda finds (a filter such as "Uid=ana_EMPRESA", with or without parentheses; with
        ''' FiltroAdicional, both must hold). Grupos gets the groups of the entry (memberOf, ";"
        ''' between them), Usuarios its DN. An empty array when there is no such entry or value.
        ''' </summary>
        Public Function BuscarClavePublicaEnLDap(ByVal Busqueda As String, ByVal Atributo As String, ByVal FiltroAdicional As String, ByRef Grupos As String, ByRef Usuarios As String) As Byte()
            Grupos = String.Empty
            Usuarios = String.Empty
            Dim Ruta As New Uri(ADPath.Trim())
            If Not Ruta.Scheme.Equals("ldap", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("ADPath: LDAP://host[:port]/baseDN")
            Dim Puerto As Integer = If(Ruta.IsDefaultPort OrElse Ruta.Port <= 0, 389, Ruta.Port)
            Dim Base As String = Uri.UnescapeDataString(Ruta.AbsolutePath.TrimStart("/"c))
            If Not String.IsNullOrEmpty(ADUsersPath) AndAlso ADUsersPath.Trim() <> String.Empty Then
                Base = If(Base = String.Empty, ADUsersPath.Trim(), ADUsersPath.Trim() & "," & Base)
            End If
            Dim Filtro As String = pEntreParentesis(Busqueda)
            If Not String.IsNullOrEmpty(FiltroAdicional) AndAlso FiltroAdicional.Trim() <> String.Empty Then
                Filtro = "(&" & Filtro & pEntreParentesis(FiltroAdicional) & ")"
            End If

            ' The connection is left to the directory to close when idle, and never finalized: under
            ' Mono, Disconnect right after the last answer, or a finalizer that disconnects while the
            ' directory closes it, can kill the process (the library's reader thread races it).
            Dim Conexion As New LdapConnection()
            GC.SuppressFinalize(Conexion)
            Conexion.Connect(Ruta.Host, Puerto)
            Dim Resultados As LdapSearchResults = Conexion.Search(Base, LdapConnection.SCOPE_SUB, Filtro, New String() {Atributo, "memberOf"}, False)
            If Not Resultados.hasMore() Then Return New Byte() {}
            Dim Entrada As LdapEntry = Resultados.next()
            Usuarios = Entrada.DN
            Dim Miembro As LdapAttribute = Entrada.getAttribute("memberOf")
            If Miembro IsNot Nothing Then Grupos = String.Join(";", Miembro.StringValueArray)
            Dim Valor As LdapAttribute = Entrada.getAttribute(Atributo)
            If Valor Is Nothing Then Return New Byte() {}
            Dim Bytes As SByte() = Valor.ByteValue
            Dim Res(Bytes.Length - 1) As Byte
            Buffer.BlockCopy(Bytes, 0, Res, 0, Bytes.Length)
            Return Res
        End Function

        Private Shared Function pEntreParentesis(ByVal Filtro As String) As String
            Dim f As String = If(Filtro, String.Empty).Trim()
            If f.StartsWith("(") Then Return f
            Return "(" & f & ")"
        End Function

    End Class

End Namespace
