Imports System.Web

Namespace _Comunes

    ''' <summary>
    ''' A request closes the connections it opened when it ends, and the next one opens them again
    ''' where it uses them (cComunArea.Reabrir, or the first statement): each connection that a
    ''' request opens (cbasedatos.Abrir) is noted here, that of the session's common area
    ''' (VariablesGlobales) among them, and this HTTP module (web.config system.web/httpModules)
    ''' closes them once the request is done, whichever page, web service or ajax method it was. So
    ''' a session keeps no connection between its requests.
    ''' </summary>
    Public Class cCierreDeConexiones
        Implements IHttpModule

        Private Const CLAVE As String = "_Comunes.cCierreDeConexiones"

        ''' <summary>
        ''' Notes a connection opened during the current request (none outside a request).
        ''' </summary>
        Public Shared Sub Anotar(ByVal aBaseDatos As cbasedatos)
            Dim Contexto As HttpContext = HttpContext.Current
            If Contexto Is Nothing Then Exit Sub
            Dim Abiertas As HashSet(Of cbasedatos) = TryCast(Contexto.Items(CLAVE), HashSet(Of cbasedatos))
            If Abiertas Is Nothing Then
                Abiertas = New HashSet(Of cbasedatos)
                Contexto.Items(CLAVE) = Abiertas
            End If
            Abiertas.Add(aBaseDatos)
        End Sub

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.EndRequest, AddressOf Cerrar
        End Sub

        Private Sub Cerrar(ByVal sender As Object, ByVal e As EventArgs)
            Dim Abiertas As HashSet(Of cbasedatos) = TryCast(CType(sender, HttpApplication).Context.Items(CLAVE), HashSet(Of cbasedatos))
            If Abiertas Is Nothing Then Exit Sub
            For Each BaseDatos As cbasedatos In Abiertas
                BaseDatos.Cerrar()
            Next
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

    End Class

End Namespace
