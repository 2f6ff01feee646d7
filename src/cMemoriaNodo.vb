''' <summary>
''' Holds a serializable in-memory tree of navigation nodes, each carrying a key, display text,
''' expand state and a 1-based child Collection, with two subclasses that attach a repository node
''' or a first-look item. Every tree-wide query starts from RootNode, which is found by following
''' pParentNode up to the node that has none; the current selection is stored only on that root.
''' Ancestor checks, the expand walk and key searches all compare Clave values, so keys are expected
''' to be unique within a tree. Titles and breadcrumbs are built by recursion up the parent chain,
''' and each subclass supplies its own title format.
''' </summary>
<System.Serializable()>
Public Class cMemoriaNodo
    Public Clave As String = String.Empty
    ''' <summary>
    ''' One-based Microsoft.VisualBasic.Collection, so the first child is at index 1; assigning
    ''' ParentNode does not add or remove entries here.
    ''' </summary>
    Public chilNodes As New Microsoft.VisualBasic.Collection()
    Public pParentNode As cMemoriaNodo = Nothing
    Public Expandido As Nullable(Of Boolean)
    Public Seleccionable As Boolean = True
    Public Texto As String = String.Empty
    Public URLIcono As String = String.Empty

    ''' <summary>
    ''' Only the root's copy is read or written; the selection properties always reach it through
    ''' RootNode.
    ''' </summary>
    Protected pSeleccionado As cMemoriaNodo = Nothing 'sin string.empty 
    ''' <summary>
    ''' Set by the subclass constructors; RootNode is found by walking parents, not from this flag.
    ''' </summary>
    Protected pRootNode As Boolean = False

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' On the root this is True when chilNodes is Nothing or has no children. On every other
    ''' node it is always False.
    ''' </summary>
    Public ReadOnly Property isNull As Boolean
        Get

            If Me Is Me.RootNode Then
                If chilNodes Is Nothing Then Return True
                Return chilNodes.Count = 0

            Else
                Return False

            End If

        End Get
    End Property


    Public ReadOnly Property RootNode As cMemoriaNodo
        Get
            If pParentNode IsNot Nothing Then
                Return pParentNode.RootNode
            Else
                Return Me
            End If
        End Get
    End Property

    Public Property ParentNode As cMemoriaNodo
        Get
            Return pParentNode
        End Get
        Set(value As cMemoriaNodo)
            If value Is Nothing Then
                pParentNode = Nothing
            ElseIf Not value.pSoyhijoDe(Me) Then
                pParentNode = value
            End If
        End Set
    End Property

    Public Property SelectedtedNode As cMemoriaNodo
        Get
            Return Me.RootNode.pSeleccionado
        End Get
        Set(value As cMemoriaNodo)
            ' The assigned node becomes the selection of the whole tree.
            Me.RootNode.pSeleccionado = value
        End Set
    End Property

    Public Property Selectedted_ As Boolean
        Get
            ' Reference comparison, so a different node with the same Clave does not count as
            ' selected.
            Return Me.RootNode.pSeleccionado Is Me
        End Get
        Set(value As Boolean)
            ' Assigning False clears the selection only when this node is the selected one.
            If value Then
                Me.RootNode.pSeleccionado = Me
            ElseIf Me.RootNode.pSeleccionado Is Me Then
                Me.RootNode.pSeleccionado = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Walks this node's ancestors and matches by Clave rather than by reference.
    ''' </summary>
    Protected Function pSoyhijoDe(N As cMemoriaNodo) As Boolean
        If Me.pParentNode Is Nothing Then Return False
        If Me.pParentNode.Clave = N.Clave Then Return True
        Return ParentNode.pSoyhijoDe(N)

    End Function

    Public ReadOnly Property Nivel As Integer
        Get
            ' The root is level -1, so its direct children are level 0 and their children level 1.
            If pParentNode Is Nothing Then Return -1
            Return 1 + pParentNode.Nivel

        End Get

    End Property


    Public Function BuscarNodo(aClave As String) As cMemoriaNodo
        ' Depth-first pre-order search from this node downward, not from the root; the first match
        ' wins.
        If Me.Clave = aClave Then Return Me

        Dim uCMemoriaNodo As cMemoriaNodo
        For Each uCMemoriaNodo In Me.chilNodes
            Dim R = uCMemoriaNodo.BuscarNodo(aClave)
            If R IsNot Nothing Then Return R
        Next
        Return Nothing
    End Function

    Public Function BuscarNodo2(aElem As String, aId As String) As cMemoriaNodo
        ' Matches keys of the form aElem:anything:aId through Like, e.g. aElem "ST" and aId "7"
        ' match the key "ST:abc:7".
        If Me.Clave Like (aElem & ":" & "*" & ":" & aId) Then Return Me

        Dim uCMemoriaNodo As cMemoriaNodo
        For Each uCMemoriaNodo In Me.chilNodes
            Dim R = uCMemoriaNodo.BuscarNodo2(aElem, aId)
            If R IsNot Nothing Then Return R
        Next
        Return Nothing

    End Function

    Public Function Contiene(aClave As String) As Boolean
        If Me.Clave = aClave Then Return True

        Dim uCMemoriaNodo As cMemoriaNodo
        For Each uCMemoriaNodo In Me.chilNodes
            If uCMemoriaNodo.Contiene(aClave) Then Return True
        Next
        Return False

    End Function

    Public Function GetDefaultnode() As cMemoriaNodo

        If Me.RootNode Is Nothing Then Return Nothing
        If Me.RootNode.chilNodes Is Nothing Then Return Nothing
        If Me.RootNode.chilNodes.Count <= 0 Then Return Nothing

        ' The root's first child, read at index 1 because the Collection is 1-based.
        Return Me.RootNode.chilNodes(1)

    End Function

    ''' <summary>
    ''' Sets Expandido = True on every ancestor but not on this node; the collection of visited keys
    ''' ends the walk at the first repeated Clave, so a cycle cannot recurse forever.
    ''' </summary>
    Public Sub ExpandirTodosLosPadres(Optional ControlREcursividad As Microsoft.VisualBasic.Collection = Nothing)
        If ControlREcursividad Is Nothing Then
            ControlREcursividad = New Microsoft.VisualBasic.Collection()

        ElseIf ControlREcursividad.Contains(Me.Clave) Then

            Exit Sub
        End If

        ' Safe to Add here because the key was checked with Contains just above; adding a
        ' duplicate key would throw.
        ControlREcursividad.Add(Nothing, Me.Clave)

        If Me.pParentNode Is Nothing Then Exit Sub

        pParentNode.Expandido = True
        Me.pParentNode.ExpandirTodosLosPadres(ControlREcursividad)


    End Sub

    Public Sub ExpandirTodosLosPadres(ClaveHijo As String)
        ' The child is searched only in this node's subtree.
        Dim pMemoriaNodoHijo As cMemoriaNodo = Me.BuscarNodo(ClaveHijo)
        If pMemoriaNodoHijo IsNot Nothing Then
            pMemoriaNodoHijo.ExpandirTodosLosPadres()
        End If

    End Sub

    ''' <summary>
    ''' The root contributes no text, so titles start at the root's children, joined with " : ".
    ''' </summary>
    Public Overridable Function TituloCompleto() As String
        If Me.ParentNode Is Nothing Then
            Return String.Empty
        Else
            Dim Aux = Me.ParentNode.TituloCompleto
            Aux &= IIf(_Comunes.cUtilCadena.IsNull(Aux), String.Empty, " : ")
            Aux &= Me.Texto
            Return Aux

        End If
    End Function

    Public Overridable Function NodosParaMigasDePan() As Collections.ArrayList
        Dim uLista As New Collections.ArrayList()
        Return Me.pNodosParaMigasDePan(uLista)
    End Function

    Protected Overridable Function pNodosParaMigasDePan(Lista As Collections.ArrayList) As Collections.ArrayList
        If Lista.Contains(Me) Then
            Return Lista
        ElseIf Me.ParentNode Is Nothing Then
            Return Lista
        Else
            ' Inserting at the front keeps the list ordered from the topmost non-root ancestor
            ' down to this node, e.g. root > A > B gives [A, B]; the root is left out.
            Lista.Insert(0, Me)
            Return Me.ParentNode.pNodosParaMigasDePan(Lista)
        End If
    End Function

End Class

<System.Serializable()>
Public Class cMemoriaNodoRepositorio
    Inherits cMemoriaNodo
    Public MiRepositorioNodo As _Apunte.cRespositorioNodo

    Public Sub New(aRepositorioNodo As _Apunte.cRespositorioNodo, indRootnode As Boolean)
        MyBase.New()
        Me.MiRepositorioNodo = aRepositorioNodo
        Me.pRootNode = indRootnode
    End Sub

    Public Function Get_ListaIDsDeLosNodosPadre(IncliurIdNodoActual As Boolean) As String
        Dim ListaIDSNodosPadre As String = ""
        Dim uidRepositorio As String = ""

        ' Keys from the root down to this node (or to its parent), joined with "|", e.g. "R|X|Y".
        Dim ListaClavesNodos As String = pAUXGet_ListaIDsDeLosNodosPadre(IncliurIdNodoActual)

        Dim ListaAux() As String = ListaClavesNodos.Split("|"c)

        ' Walks from the deepest key upward and keeps a node id only when its repository id
        ' differs from the previous one seen, so for each run of consecutive nodes in one
        ' repository just the deepest node's id is kept; prepending restores root-to-leaf order.
        For i As Integer = ListaAux.Length - 1 To 0 Step -1
            Dim ClaveNodo As String = ListaAux(i).Replace(":", "|").Replace("ST", "")
            Dim MiidNodo_aux = _Apunte.cRespositorioNodo.IdNodoXClave(ClaveNodo)
            Dim uidRepositorio_aux = _Apunte.cRespositorioNodo.IdRepositorioXClave(ClaveNodo)

            If uidRepositorio <> uidRepositorio_aux Then
                ListaIDSNodosPadre = MiidNodo_aux & IIf(ListaIDSNodosPadre = "", "", "|") & ListaIDSNodosPadre
                uidRepositorio = uidRepositorio_aux
            End If
        Next

        Return ListaIDSNodosPadre
    End Function

    Protected Function pAUXGet_ListaIDsDeLosNodosPadre(IncliurIdNodoActual As Boolean) As String
        If Me.pParentNode Is Nothing Then
            Return Me.Clave

        Else
            ' The cast requires every ancestor to be a cMemoriaNodoRepositorio, and ancestors
            ' always pass True so their own keys are included.
            Dim aux As String = CType(Me.pParentNode, cMemoriaNodoRepositorio).pAUXGet_ListaIDsDeLosNodosPadre(True)
            If IncliurIdNodoActual Then
                Return IIf(String.IsNullOrEmpty(aux), String.Empty, aux & "|") & Me.Clave
            Else
                Return aux
            End If
        End If
    End Function

    Public Overrides Function TituloCompleto() As String
        If Me.ParentNode Is Nothing Then
            Return String.Empty
        Else
            Dim auxName As String = Me.Texto.Replace("<br/>", String.Empty)
            Dim Aux = Me.ParentNode.TituloCompleto
            ' Same as the base title but drops "<br/>" from the text and joins with " / "; a
            ' parent of another type still formats its own part.
            Aux &= IIf(_Comunes.cUtilCadena.IsNull(Aux), String.Empty, " / ")
            Aux &= auxName

            Return Aux
        End If
    End Function

End Class

<System.Serializable()>
Public Class cMemoriaNodoPrimervistazo
    Inherits cMemoriaNodo

    Public MiPrimerVistazoItem As _Apunte.cPrimerVistazoItem
    Public Ocultar As Boolean = False
    Public PendienteAgrupaciones As Boolean = False
    Public Numero As String = String.Empty

    Public Sub New(aPrimerVistazoItem As _Apunte.cPrimerVistazoItem, indRootnode As Boolean)
        MyBase.New()
        Me.MiPrimerVistazoItem = aPrimerVistazoItem
        Me.pRootNode = indRootnode
    End Sub

    Public Overrides Function TituloCompleto() As String
        If Me.ParentNode Is Nothing Then
            Return String.Empty
        Else
            Dim auxName As String = Me.Texto.Replace("<br/>", String.Empty)
            If Not _Comunes.cUtilCadena.IsNull(Me.Numero) Then
                ' Removes the "[Numero]" tag from the display name and collapses the double space
                ' it leaves.
                auxName = auxName.Replace("[" & Me.Numero.Trim() & "]", String.Empty).Replace("  ", " ")
            End If

            If Me.MiPrimerVistazoItem Is Nothing Then
                ' With no item the node's cleaned name is returned alone, without its ancestors.
                Return auxName

            ElseIf TypeOf Me.MiPrimerVistazoItem Is _Apunte.cPrimerVistazoCarpeta Then
                ' Folders return their raw Texto, keeping any "<br/>" and number tag and without
                ' ancestors.
                Return Me.Texto

            Else
                Dim Aux = Me.ParentNode.TituloCompleto
                Aux &= IIf(_Comunes.cUtilCadena.IsNull(Aux), String.Empty, " / ")
                Aux &= auxName

                Return Aux

            End If
        End If
    End Function

End Class
