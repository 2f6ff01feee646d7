' Wraps a WebForms TreeView and flattens its whole node hierarchy into a Collection in depth-first
' pre-order, so a node can be found by its Value with a linear scan of that list.
Imports System.Web.UI.WebControls

Public Class TreeViewTuning

    Private pTreeView As System.Web.UI.WebControls.TreeView

    Public Sub New(ByVal aTreeView As System.Web.UI.WebControls.TreeView)
        pTreeView = aTreeView
    End Sub

    Public ReadOnly Property Arbol() As System.Web.UI.WebControls.TreeView
        Get
            Return pTreeView
        End Get
    End Property

    ''' <summary>
    ''' Builds a new Collection on every read. Each root is added, then NodesAll1 adds its whole
    ''' subtree before the next root is handled. Any exception is swallowed, so the caller gets
    ''' whatever was collected so far. With no tree or no nodes the result is empty.
    ''' </summary>
    Public ReadOnly Property NodesAll() As Collection
        Get
            Dim Nodes_ As New Collection
            Dim i As Integer
            Dim mTn As TreeNode
            Nodes_.Clear()
            If Not pTreeView Is Nothing Then
                Try
                    If pTreeView.Nodes.Count Then
                        For i = 0 To pTreeView.Nodes.Count - 1
                            mTn = pTreeView.Nodes(i)
                            Nodes_.Add(mTn)
                            If mTn.ChildNodes.Count > 0 Then
                                NodesAll1(Nodes_, mTn.ChildNodes)
                            End If
                        Next i

                    End If
                Catch ex As Exception
                    If System.Diagnostics.Debugger.IsAttached Then Stop
                End Try

            End If
            Return Nodes_
        End Get
    End Property

    ''' <summary>
    ''' Adds each node of aTnc to Tnc, then recurses into that node's children.
    ''' </summary>
    Private Sub NodesAll1(ByRef Tnc As Collection, ByRef aTnc As TreeNodeCollection)
        Dim i As Integer
        Dim mTn As TreeNode
        For i = 0 To aTnc.Count - 1
            mTn = aTnc(i)
            Tnc.Add(mTn)
            If mTn.ChildNodes.Count > 0 Then
                NodesAll1(Tnc, mTn.ChildNodes)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Returns the first node in pre-order whose Value equals txtValue exactly, or Nothing. If a
    ''' parent and its child both have Value "A", the parent is returned.
    ''' </summary>
    Public Function BuscarNodoPorValue(ByVal txtValue As String) As TreeNode
        Dim mN As TreeNode
        BuscarNodoPorValue = Nothing
        If Not pTreeView Is Nothing Then
            For Each mN In NodesAll
                If mN.Value = txtValue Then
                    BuscarNodoPorValue = mN
                End If
                If Not BuscarNodoPorValue Is Nothing Then Exit For
            Next
        End If
    End Function

End Class
