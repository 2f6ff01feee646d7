Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A node of a repository's tree: a row of an element (cRepositorioElemento). Its key
    ''' (claveParaId, the id of its li in the page and of its node in the session's tree) is
    ''' "element:context:id", the context being the id of the node it hangs from ("" at the top);
    ''' IdRepositorioXClave and IdNodoXClave read a key back, with ":" or "|" between its parts.
    ''' </summary>
    Public Class cRespositorioNodo

        Private ReadOnly pElemento As cRepositorioElemento
        Private ReadOnly pId As String
        Private ReadOnly pTexto As String
        Private ReadOnly pIdIcono As String
        Private ReadOnly pFila As DataRow
        Private ReadOnly pNodosHijo As New Collection
        Private pContexto As String = String.Empty

        Public Sub New(ByVal aElemento As cRepositorioElemento, ByVal aId As String, ByVal aTexto As String, ByVal aIdIcono As String, ByVal aFila As DataRow)
            pElemento = aElemento
            pId = If(aId, String.Empty)
            pTexto = If(aTexto, String.Empty)
            pIdIcono = If(aIdIcono, String.Empty)
            pFila = aFila
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        ''' <summary>
        ''' The text of the node as the element's SQL gives it.
        ''' </summary>
        Public ReadOnly Property Texto As String
            Get
                Return pTexto
            End Get
        End Property

        ''' <summary>
        ''' The text of the node encoded for HTML (the tree puts it in the page as it is).
        ''' </summary>
        Public ReadOnly Property Descripcion As String
            Get
                Return System.Web.HttpUtility.HtmlEncode(pTexto)
            End Get
        End Property

        Public ReadOnly Property IdIcono As String
            Get
                Return pIdIcono
            End Get
        End Property

        ''' <summary>
        ''' The row of the element's SQL for this node (all its columns).
        ''' </summary>
        Public ReadOnly Property Fila As DataRow
            Get
                Return pFila
            End Get
        End Property

        Public ReadOnly Property MiElemento As cRepositorioElemento
            Get
                Return pElemento
            End Get
        End Property

        ''' <summary>
        ''' The depth of the node's element in the repository (0 at the top).
        ''' </summary>
        Public ReadOnly Property NivelDeRepositorio As Integer
            Get
                Return pElemento.NivelDeRepositorio
            End Get
        End Property

        ''' <summary>
        ''' The nodes of the same element that hang from this one (IDSUPERIOR).
        ''' </summary>
        Public ReadOnly Property NodosHijo As Collection
            Get
                Return pNodosHijo
            End Get
        End Property

        ''' <summary>
        ''' The id of the node it hangs from ("" at the top).
        ''' </summary>
        Public Property Contexto As String
            Get
                Return pContexto
            End Get
            Friend Set(ByVal value As String)
                pContexto = If(value, String.Empty)
            End Set
        End Property

        Public ReadOnly Property claveParaId As String
            Get
                Return pElemento.Id & ":" & pContexto & ":" & pId
            End Get
        End Property

        Private Shared Function Partes(ByVal aClave As String) As String()
            If aClave Is Nothing Then Return New String() {}
            Return aClave.Split("|"c, ":"c)
        End Function

        ''' <summary>
        ''' The id of the node of a key ("3:12:40" gives "40"); "" for a key of fewer than three
        ''' parts (the root's).
        ''' </summary>
        Public Shared Function IdNodoXClave(ByVal aClave As String) As String
            Dim P() As String = Partes(aClave)
            If P.Length < 3 Then Return String.Empty
            Return P(P.Length - 1)
        End Function

        ''' <summary>
        ''' The id of the element (the repository's level) of a key ("3:12:40" gives "3"); "" for a
        ''' key of fewer than three parts.
        ''' </summary>
        Public Shared Function IdRepositorioXClave(ByVal aClave As String) As String
            Dim P() As String = Partes(aClave)
            If P.Length < 3 Then Return String.Empty
            Return P(P.Length - 3)
        End Function

    End Class

End Namespace
