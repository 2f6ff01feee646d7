Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Utilidades para gestionar nodos de arboles
''' </summary>
''' <remarks></remarks>
Public Class cUtilTreeView

    ''' <summary>
    ''' Devuelve el nodo que contiene el valor pasado o Nothing si no lo encuentra
    ''' </summary>
    ''' <param name="Nodos">Conjunto de nodos (colección) preexistente</param>
    ''' <param name="Item">Item a buscar</param>
    ''' <param name="Recursivo">True En caso de que haya que buscarlo recursivo (entre los hijos) False en que solo sea del nivel de nada</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindInTreeView(ByVal Nodos As TreeNodeCollection, ByVal Item As String, Optional Recursivo As Boolean = True) As TreeNode
        Dim MiNodo As TreeNode

        ' This is a depth-first search. A node is checked before its children, and the whole
        ' subtree of an earlier sibling before later siblings, so the first match wins. An empty
        ' collection returns Nothing.
        For Each MiNodo In Nodos
            If MiNodo.Value = Item Then Return MiNodo
            If Recursivo = True Then
                Dim Res As TreeNode
                Res = FindInTreeView(MiNodo.ChildNodes, Item, Recursivo)
                If Res IsNot Nothing Then Return Res
            End If
        Next

        Return Nothing

    End Function


    ''' <summary>
    ''' Determina el conjunto de padres que tiene que estar expandidos hasta hacer visible este nodo
    ''' </summary>
    ''' <param name="aNode">Nodo de comienzo</param>
    ''' <remarks></remarks>
    Public Shared Sub ExpandDesdeElHijo(ByRef aNode As TreeNode)
        ' Only the ancestors are expanded, never the node itself. A root node changes nothing.
        If aNode.Parent Is Nothing Then Exit Sub
        aNode.Parent.Expand()
        ExpandDesdeElHijo(aNode.Parent)
    End Sub

    ''' <summary>
    ''' Determina el nivel del nodo contando el numero de padres que tiene 
    ''' </summary>
    ''' <param name="aNode">Nodo de base para determinar su nivel</param>
    ''' <param name="NivelIniCalculo">Nivel inicial (0 si no se indica) el valor desde el que parte la cuenta, indica si el nivel que vamos a devolver 
    ''' Solo es usado en calculos recursivos</param>
    ''' <returns>Valor nivel total del nodo desde cero</returns>
    ''' <remarks></remarks>
    Public Shared Function NivelNodo(aNode As TreeNode, Optional ByVal NivelIniCalculo As Integer = 0) As Integer
        ' A root is level 0. A grandchild of a root gives 2, or 7 when NivelIniCalculo is 5.
        If aNode.Parent Is Nothing Then
            Return NivelIniCalculo
        Else
            Return NivelNodo(aNode.Parent, NivelIniCalculo + 1)
        End If
    End Function

    ''' <summary>
    ''' Devuelve el estado de expandido del nodo, Si no puede determinarlo true (si el nodo es Nothing false)
    ''' </summary>
    ''' <param name="aNode">Nodo del que queremos determinar el estado</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExpanded(aNode As TreeNode) As Boolean
        If aNode Is Nothing Then Return False
        ' Expanded is nullable, and an unset state is reported as expanded.
        If aNode.Expanded IsNot Nothing = False Then
            Return True
        Else
            Return aNode.Expanded
        End If
    End Function

End Class
