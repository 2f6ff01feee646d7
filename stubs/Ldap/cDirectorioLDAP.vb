' Stand-in for the company's LDAP directory (an Active Directory) that the LDAP log-ins
' (_Comunes.cUtilLDAP, through System.DirectoryServices) and _UtilLDAP.cLDAPHandler ask: a small
' LDAPv3 server on 127.0.0.1 that answers simple binds, searches and unbinds over the entries of
' directorio.ldif (shipped inside Stubs.dll). As an Active Directory does, it takes a bind name as
' a DN, as user@domain (userPrincipalName) or as DOMAIN\account (sAMAccountName); an empty name
' with an empty password is an anonymous bind, which may search.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Stubs.Ldap

    Public Class cDirectorioLDAP

        Public Class cEntrada
            Public Dn As String
            Public ReadOnly Atributos As New Dictionary(Of String, List(Of Byte()))(StringComparer.OrdinalIgnoreCase)

            Public Function Valor(ByVal aNombre As String) As String
                Dim l As List(Of Byte()) = Nothing
                If Not Atributos.TryGetValue(aNombre, l) OrElse l.Count = 0 Then Return Nothing
                Return Encoding.UTF8.GetString(l(0))
            End Function

            Public Function Valores(ByVal aNombre As String) As List(Of Byte())
                Dim l As List(Of Byte()) = Nothing
                If Atributos.TryGetValue(aNombre, l) Then Return l
                Return New List(Of Byte())
            End Function
        End Class

        Private Shared pServidor As cDirectorioLDAP
        Private Shared ReadOnly pCandado As New Object

        Private ReadOnly pEscucha As TcpListener
        Private ReadOnly pEntradas As List(Of cEntrada)
        Private ReadOnly pDominio As String

        ''' <summary>
        ''' Starts the directory on aPuerto (127.0.0.1), unless it already serves in this process.
        ''' </summary>
        Public Shared Sub Arrancar(ByVal aPuerto As Integer)
            SyncLock pCandado
                If pServidor Is Nothing Then
                    Dim s As New cDirectorioLDAP(aPuerto, EntradasIncluidas())
                    s.pEscucha.Start()
                    Dim t As New Thread(AddressOf s.Aceptar)
                    t.IsBackground = True
                    t.Start()
                    pServidor = s
                End If
            End SyncLock
        End Sub

        Private Sub New(ByVal aPuerto As Integer, ByVal aEntradas As List(Of cEntrada))
            pEscucha = New TcpListener(IPAddress.Loopback, aPuerto)
            pEntradas = aEntradas
            pDominio = Dominio()
        End Sub

        ''' <summary>
        ''' The NetBIOS name of the domain: the first dc= part of the base entry.
        ''' </summary>
        Public Shared Function Dominio() As String
            Dim raiz As cEntrada = EntradasIncluidas().Find(Function(e) e.Atributos.ContainsKey("dc"))
            Return If(raiz Is Nothing, String.Empty, raiz.Valor("dc"))
        End Function

        Private Shared pEntradasIncluidas As List(Of cEntrada)

        ''' <summary>
        ''' The entries of directorio.ldif, for the stand-ins of the services that check people
        ''' against this same directory (LogonServices, the LDAP service of Calretia, SOLVAREN).
        ''' </summary>
        Public Shared Function EntradasIncluidas() As List(Of cEntrada)
            SyncLock pCandado
                If pEntradasIncluidas Is Nothing Then pEntradasIncluidas = LeerLdif(DatosIncluidos())
                Return pEntradasIncluidas
            End SyncLock
        End Function

        ''' <summary>
        ''' The person whose account (sAMAccountName, without regard to case) is aCuenta and whose
        ''' password is aClave; Nothing when there is none. Found: whether the account exists.
        ''' </summary>
        Public Shared Function ComprobarCuenta(ByVal aCuenta As String, ByVal aClave As String, ByRef Encontrada As Boolean) As cEntrada
            Encontrada = False
            For Each e As cEntrada In EntradasIncluidas()
                If String.Equals(e.Valor("sAMAccountName"), If(aCuenta, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Encontrada = True
                    If ClaveValida(e, If(aClave, String.Empty)) Then Return e
                    Return Nothing
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function DatosIncluidos() As String
            Using s As Stream = GetType(cDirectorioLDAP).Assembly.GetManifestResourceStream("Stubs.Ldap.directorio.ldif")
                Using r As New StreamReader(s, Encoding.UTF8)
                    Return r.ReadToEnd()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Entries of an LDIF text: "dn:" starts one, "name: value" or "name:: base64" add values,
        ''' a line that starts with a space continues the previous one, "#" lines are comments.
        ''' </summary>
        Public Shared Function LeerLdif(ByVal aTexto As String) As List(Of cEntrada)
            Dim lineas As New List(Of String)
            For Each l As String In aTexto.Replace(vbCr, "").Split(ChrW(10))
                If l.StartsWith(" ") AndAlso lineas.Count > 0 Then
                    lineas(lineas.Count - 1) &= l.Substring(1)
                Else
                    lineas.Add(l)
                End If
            Next
            Dim res As New List(Of cEntrada)
            Dim actual As cEntrada = Nothing
            For Each l As String In lineas
                If l.Trim() = String.Empty Then
                    actual = Nothing
                    Continue For
                End If
                If l.StartsWith("#") Then Continue For
                Dim p As Integer = l.IndexOf(":"c)
                If p <= 0 Then Continue For
                Dim nombre As String = l.Substring(0, p)
                Dim valor As Byte()
                If p + 1 < l.Length AndAlso l(p + 1) = ":"c Then
                    valor = Convert.FromBase64String(l.Substring(p + 2).Trim())
                Else
                    valor = Encoding.UTF8.GetBytes(l.Substring(p + 1).Trim())
                End If
                If nombre.Equals("dn", StringComparison.OrdinalIgnoreCase) Then
                    actual = New cEntrada With {.Dn = Encoding.UTF8.GetString(valor)}
                    res.Add(actual)
                ElseIf actual IsNot Nothing Then
                    If Not actual.Atributos.ContainsKey(nombre) Then actual.Atributos(nombre) = New List(Of Byte())
                    actual.Atributos(nombre).Add(valor)
                End If
            Next
            Return res
        End Function

        Private Sub Aceptar()
            Try
                Do
                    Dim c As TcpClient = pEscucha.AcceptTcpClient()
                    Dim t As New Thread(Sub() Atender(c))
                    t.IsBackground = True
                    t.Start()
                Loop
            Catch ex As SocketException
                ' Stopped.
            Catch ex As ObjectDisposedException
            End Try
        End Sub

#Region "BER"

        ''' <summary>
        ''' One BER element: its tag and its content bytes.
        ''' </summary>
        Public Class cBer
            Public Etiqueta As Integer
            Public Contenido As Byte()

            Public Function Hijos() As List(Of cBer)
                Dim res As New List(Of cBer)
                Dim pos As Integer = 0
                While pos < Contenido.Length
                    res.Add(Leer(Contenido, pos))
                End While
                Return res
            End Function

            Public Function Texto() As String
                Return Encoding.UTF8.GetString(Contenido)
            End Function

            Public Function Entero() As Long
                Dim v As Long = If(Contenido.Length > 0 AndAlso Contenido(0) >= &H80, -1, 0)
                For Each b As Byte In Contenido
                    v = (v << 8) Or b
                Next
                Return v
            End Function

            Public Shared Function Leer(ByVal aDatos As Byte(), ByRef aPos As Integer) As cBer
                Dim e As New cBer With {.Etiqueta = aDatos(aPos)}
                aPos += 1
                Dim largo As Integer = aDatos(aPos)
                aPos += 1
                If largo >= &H80 Then
                    Dim n As Integer = largo And &H7F
                    largo = 0
                    For i As Integer = 1 To n
                        largo = (largo << 8) Or aDatos(aPos)
                        aPos += 1
                    Next
                End If
                e.Contenido = New Byte(largo - 1) {}
                Array.Copy(aDatos, aPos, e.Contenido, 0, largo)
                aPos += largo
                Return e
            End Function
        End Class

        Private Shared Function Codificar(ByVal aEtiqueta As Integer, ByVal aContenido As Byte()) As Byte()
            Dim m As New MemoryStream()
            m.WriteByte(CByte(aEtiqueta))
            If aContenido.Length < &H80 Then
                m.WriteByte(CByte(aContenido.Length))
            Else
                Dim largo As Byte() = BitConverter.GetBytes(aContenido.Length)
                Array.Reverse(largo)
                Dim i As Integer = 0
                While largo(i) = 0
                    i += 1
                End While
                m.WriteByte(CByte(&H80 Or (4 - i)))
                m.Write(largo, i, 4 - i)
            End If
            m.Write(aContenido, 0, aContenido.Length)
            Return m.ToArray()
        End Function

        Private Shared Function Juntar(ByVal aEtiqueta As Integer, ByVal ParamArray aPartes As Byte()()) As Byte()
            Dim m As New MemoryStream()
            For Each p As Byte() In aPartes
                m.Write(p, 0, p.Length)
            Next
            Return Codificar(aEtiqueta, m.ToArray())
        End Function

        Private Shared Function BerEntero(ByVal aEtiqueta As Integer, ByVal aValor As Long) As Byte()
            Dim b As New List(Of Byte)
            Do
                b.Insert(0, CByte(aValor And &HFF))
                aValor >>= 8
            Loop While (aValor <> 0 AndAlso aValor <> -1) OrElse (aValor = 0 AndAlso b(0) >= &H80) OrElse (aValor = -1 AndAlso b(0) < &H80)
            Return Codificar(aEtiqueta, b.ToArray())
        End Function

        Private Shared Function BerTexto(ByVal aTexto As String) As Byte()
            Return Codificar(&H4, Encoding.UTF8.GetBytes(If(aTexto, String.Empty)))
        End Function

        Private Shared Function Resultado(ByVal aEtiqueta As Integer, ByVal aCodigo As Integer, ByVal aMensaje As String) As Byte()
            Return Juntar(aEtiqueta, BerEntero(&HA, aCodigo), BerTexto(String.Empty), BerTexto(aMensaje))
        End Function

        Private Shared Function Mensaje(ByVal aId As Long, ByVal aOperacion As Byte()) As Byte()
            Return Juntar(&H30, BerEntero(&H2, aId), aOperacion)
        End Function

#End Region

        Private Sub Atender(ByVal aCliente As TcpClient)
            Using aCliente
                ' An idle connection is closed after a while, as a directory server does.
                aCliente.ReceiveTimeout = 30000
                Dim flujo As NetworkStream = aCliente.GetStream()
                Dim usuario As cEntrada = Nothing
                Dim anonimo As Boolean = True
                Try
                    Do
                        Dim datos As Byte() = LeerMensaje(flujo)
                        If datos Is Nothing Then Exit Do
                        Dim pos As Integer = 0
                        Dim sobre As List(Of cBer) = cBer.Leer(datos, pos).Hijos()
                        Dim id As Long = sobre(0).Entero()
                        ' The controls that may follow the operation in the envelope (paged
                        ' results, sorting and others) are ignored, and no response carries
                        ' controls back; Active Directory acts on the paged results control,
                        ' sending a page of entries at a time with a cookie for the next.
                        Dim op As cBer = sobre(1)
                        Select Case op.Etiqueta
                            Case &H60 ' BindRequest
                                Dim partes As List(Of cBer) = op.Hijos()
                                Dim nombre As String = partes(1).Texto()
                                ' A SASL bind (tag other than &H80) is refused with
                                ' authMethodNotSupported, whereas Active Directory accepts SASL
                                ' mechanisms such as GSSAPI.
                                Dim clave As String = If(partes(2).Etiqueta = &H80, partes(2).Texto(), Nothing)
                                Dim r As Integer
                                Dim texto As String = String.Empty
                                If clave Is Nothing Then
                                    r = 7 ' authMethodNotSupported
                                    texto = "only simple binds"
                                ElseIf nombre = String.Empty AndAlso clave = String.Empty Then
                                    r = 0
                                    usuario = Nothing
                                ElseIf clave = String.Empty Then
                                    r = 53 ' unwillingToPerform: an unauthenticated bind
                                    texto = "empty password"
                                Else
                                    Dim e As cEntrada = BuscarPorNombreDeAcceso(nombre)
                                    If e IsNot Nothing AndAlso ClaveValida(e, clave) Then
                                        r = 0
                                        usuario = e
                                    Else
                                        r = 49 ' invalidCredentials
                                        texto = "80090308: LdapErr: DSID-0C09044E, comment: AcceptSecurityContext error, data 52e"
                                    End If
                                End If
                                anonimo = (r <> 0) OrElse usuario Is Nothing
                                Escribir(flujo, Mensaje(id, Resultado(&H61, r, texto)))
                            Case &H42 ' UnbindRequest
                                Exit Do
                            Case &H63 ' SearchRequest
                                Dim partes As List(Of cBer) = op.Hijos()
                                Dim base As String = partes(0).Texto()
                                Dim ambito As Integer = CInt(partes(1).Entero())
                                ' derefAliases, sizeLimit, timeLimit and typesOnly (partes 2 to 5)
                                ' are ignored: every matching entry is sent, always with its
                                ' values, whereas Active Directory enforces a size limit and
                                ' honours typesOnly.
                                Dim filtro As cBer = partes(6)
                                Dim pedidos As New List(Of String)
                                For Each a As cBer In partes(7).Hijos()
                                    pedidos.Add(a.Texto())
                                Next
                                Dim baseEntrada As cEntrada = pEntradas.Find(Function(x) MismoDn(x.Dn, base))
                                ' An empty base with base scope matches no entry here, so a query
                                ' for the root DSE gets only the final result; Active Directory
                                ' answers it with the root DSE entry (namingContexts,
                                ' defaultNamingContext and the like).
                                If base <> String.Empty AndAlso baseEntrada Is Nothing Then
                                    Escribir(flujo, Mensaje(id, Resultado(&H65, 32, "no such object")))
                                Else
                                    ' Entries are sent whatever the bind state, an anonymous
                                    ' session included, whereas Active Directory by default lets
                                    ' an anonymous session read only the root DSE.
                                    For Each e As cEntrada In pEntradas
                                        If Not EnAmbito(e, base, ambito) Then Continue For
                                        If Not Cumple(e, filtro) Then Continue For
                                        ' An anonymous search never sees passwords.
                                        Escribir(flujo, Mensaje(id, EntradaBer(e, pedidos)))
                                    Next
                                    Escribir(flujo, Mensaje(id, Resultado(&H65, 0, String.Empty)))
                                End If
                            Case &H50 ' AbandonRequest
                            Case &H77 ' ExtendedRequest (StartTLS and others)
                                ' StartTLS is refused with protocolError here; an Active Directory
                                ' domain controller with a server certificate accepts it.
                                Escribir(flujo, Mensaje(id, Resultado(&H78, 2, "unsupported extended operation")))
                            Case Else
                                Dim etiquetaRespuesta As Integer = (op.Etiqueta And &HE0) Or ((op.Etiqueta And &H1F) + 1)
                                Escribir(flujo, Mensaje(id, Resultado(etiquetaRespuesta, 53, "unsupported operation")))
                        End Select
                    Loop
                Catch ex As IOException
                Catch ex As SocketException
                End Try
            End Using
        End Sub

        Private Shared Function LeerMensaje(ByVal aFlujo As Stream) As Byte()
            Dim cab(1) As Byte
            If Not LeerExacto(aFlujo, cab, 0, 2) Then Return Nothing
            Dim m As New MemoryStream()
            m.Write(cab, 0, 2)
            Dim largo As Integer = cab(1)
            If largo >= &H80 Then
                Dim n As Integer = largo And &H7F
                Dim lb(n - 1) As Byte
                If Not LeerExacto(aFlujo, lb, 0, n) Then Return Nothing
                m.Write(lb, 0, n)
                largo = 0
                For Each b As Byte In lb
                    largo = (largo << 8) Or b
                Next
            End If
            Dim cuerpo(largo - 1) As Byte
            If Not LeerExacto(aFlujo, cuerpo, 0, largo) Then Return Nothing
            m.Write(cuerpo, 0, largo)
            Return m.ToArray()
        End Function

        Private Shared Function LeerExacto(ByVal aFlujo As Stream, ByVal aBuf As Byte(), ByVal aDesde As Integer, ByVal aCuantos As Integer) As Boolean
            While aCuantos > 0
                Dim n As Integer = aFlujo.Read(aBuf, aDesde, aCuantos)
                If n <= 0 Then Return False
                aDesde += n
                aCuantos -= n
            End While
            Return True
        End Function

        Private Shared Sub Escribir(ByVal aFlujo As Stream, ByVal aDatos As Byte())
            aFlujo.Write(aDatos, 0, aDatos.Length)
            aFlujo.Flush()
        End Sub

        Private Shared Function NormalizarDn(ByVal aDn As String) As String
            Dim partes As New List(Of String)
            For Each p As String In If(aDn, String.Empty).Split(","c)
                Dim i As Integer = p.IndexOf("="c)
                If i < 0 Then
                    partes.Add(p.Trim().ToLowerInvariant())
                Else
                    partes.Add(p.Substring(0, i).Trim().ToLowerInvariant() & "=" & p.Substring(i + 1).Trim().ToLowerInvariant())
                End If
            Next
            Return String.Join(",", partes)
        End Function

        Private Shared Function MismoDn(ByVal a As String, ByVal b As String) As Boolean
            Return NormalizarDn(a) = NormalizarDn(b)
        End Function

        Private Shared Function EnAmbito(ByVal e As cEntrada, ByVal aBase As String, ByVal aAmbito As Integer) As Boolean
            Dim dn As String = NormalizarDn(e.Dn)
            Dim b As String = NormalizarDn(aBase)
            Select Case aAmbito
                Case 0 ' baseObject
                    Return dn = b
                Case 1 ' singleLevel
                    Dim i As Integer = dn.IndexOf(","c)
                    Return i > 0 AndAlso dn.Substring(i + 1) = b
                Case Else ' wholeSubtree
                    Return b = String.Empty OrElse dn = b OrElse dn.EndsWith("," & b)
            End Select
        End Function

        ''' <summary>
        ''' The entry a bind name names: its DN, its userPrincipalName, or DOMAIN\sAMAccountName.
        ''' </summary>
        Public Function BuscarPorNombreDeAcceso(ByVal aNombre As String) As cEntrada
            Dim cuenta As String = Nothing
            Dim barra As Integer = aNombre.IndexOf("\"c)
            If barra > 0 Then
                If Not aNombre.Substring(0, barra).Equals(pDominio, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                cuenta = aNombre.Substring(barra + 1)
            End If
            For Each e As cEntrada In pEntradas
                If cuenta IsNot Nothing Then
                    If String.Equals(e.Valor("sAMAccountName"), cuenta, StringComparison.OrdinalIgnoreCase) Then Return e
                ElseIf aNombre.Contains("=") Then
                    If MismoDn(e.Dn, aNombre) Then Return e
                ElseIf String.Equals(e.Valor("userPrincipalName"), aNombre, StringComparison.OrdinalIgnoreCase) Then
                    Return e
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' userPassword holds the password as "{SHA256}" and the Base64 of its SHA-256 digest, or
        ''' as plain text.
        ''' </summary>
        Public Shared Function ClaveValida(ByVal e As cEntrada, ByVal aClave As String) As Boolean
            Dim guardada As String = e.Valor("userPassword")
            If guardada Is Nothing Then Return False
            If guardada.StartsWith("{SHA256}", StringComparison.OrdinalIgnoreCase) Then
                Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                    Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(aClave))) = guardada.Substring(8)
                End Using
            End If
            Return guardada = aClave
        End Function

        Private Shared Function Cumple(ByVal e As cEntrada, ByVal f As cBer) As Boolean
            Select Case f.Etiqueta
                Case &HA0 ' and
                    For Each h As cBer In f.Hijos()
                        If Not Cumple(e, h) Then Return False
                    Next
                    Return True
                Case &HA1 ' or
                    For Each h As cBer In f.Hijos()
                        If Cumple(e, h) Then Return True
                    Next
                    Return False
                Case &HA2 ' not
                    Return Not Cumple(e, f.Hijos()(0))
                Case &HA3, &HA8 ' equalityMatch, approxMatch
                    Dim h As List(Of cBer) = f.Hijos()
                    Dim nombre As String = h(0).Texto()
                    Dim buscado As String = h(1).Texto()
                    If nombre.Equals("dn", StringComparison.OrdinalIgnoreCase) OrElse nombre.Equals("distinguishedName", StringComparison.OrdinalIgnoreCase) Then Return MismoDn(e.Dn, buscado)
                    For Each v As Byte() In e.Valores(nombre)
                        If String.Equals(Encoding.UTF8.GetString(v), buscado, StringComparison.OrdinalIgnoreCase) Then Return True
                    Next
                    Return False
                Case &HA4 ' substrings
                    Dim h As List(Of cBer) = f.Hijos()
                    Dim nombre As String = h(0).Texto()
                    For Each v As Byte() In e.Valores(nombre)
                        If CumpleSubcadenas(Encoding.UTF8.GetString(v).ToLowerInvariant(), h(1).Hijos()) Then Return True
                    Next
                    Return False
                Case &H87 ' present
                    Dim nombre As String = f.Texto()
                    Return nombre.Equals("objectClass", StringComparison.OrdinalIgnoreCase) OrElse e.Atributos.ContainsKey(nombre)
                ' greaterOrEqual (&HA5), lessOrEqual (&HA6) and extensibleMatch (&HA9) filters
                ' never match here, whereas Active Directory evaluates them, for example the
                ' bitwise matching rules on userAccountControl.
                Case Else
                    Return False
            End Select
        End Function

        Private Shared Function CumpleSubcadenas(ByVal aValor As String, ByVal aPartes As List(Of cBer)) As Boolean
            Dim pos As Integer = 0
            For Each p As cBer In aPartes
                Dim s As String = p.Texto().ToLowerInvariant()
                Select Case p.Etiqueta
                    Case &H80 ' initial
                        If Not aValor.StartsWith(s) Then Return False
                        pos = s.Length
                    Case &H81 ' any
                        Dim i As Integer = aValor.IndexOf(s, pos)
                        If i < 0 Then Return False
                        pos = i + s.Length
                    Case &H82 ' final
                        Return aValor.Length - s.Length >= pos AndAlso aValor.EndsWith(s)
                End Select
            Next
            Return True
        End Function

        Private Shared Function EntradaBer(ByVal e As cEntrada, ByVal aPedidos As List(Of String)) As Byte()
            Dim atributos As New MemoryStream()
            Dim todos As Boolean = aPedidos.Count = 0 OrElse aPedidos.Contains("*")
            For Each kv As KeyValuePair(Of String, List(Of Byte())) In e.Atributos
                If kv.Key.Equals("userPassword", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim nombre As String = kv.Key
                Dim pedido As Boolean = todos
                For Each p As String In aPedidos
                    ' "publicKey" also asks for "publicKey;binary" (the ;binary option of LDAPv3).
                    If p.Equals(kv.Key, StringComparison.OrdinalIgnoreCase) OrElse kv.Key.StartsWith(p & ";", StringComparison.OrdinalIgnoreCase) Then
                        pedido = True
                    ElseIf p.StartsWith(kv.Key & ";", StringComparison.OrdinalIgnoreCase) Then
                        pedido = True
                        nombre = p
                    End If
                Next
                If Not pedido Then Continue For
                Dim valores As New MemoryStream()
                For Each v As Byte() In kv.Value
                    Dim b As Byte() = Codificar(&H4, v)
                    valores.Write(b, 0, b.Length)
                Next
                Dim par As Byte() = Juntar(&H30, BerTexto(nombre), Codificar(&H31, valores.ToArray()))
                atributos.Write(par, 0, par.Length)
            Next
            Return Juntar(&H64, BerTexto(e.Dn), Codificar(&H30, atributos.ToArray()))
        End Function

    End Class

End Namespace
