' Holds serializable data for a tree view rendered as a div. cControlTreeViewInfo keeps the root
' items and the selected key. Each cControlTreeViewInfoItem carries its text, value and state, its
' children, its parent and the owning info object.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class cControlTreeView
    Inherits HtmlControls.HtmlControl
#Region "Propiedades y Variables"
    Public Info As cControlTreeViewInfo = Nothing
#End Region


    Public Sub New()

        MyBase.New("div")


    End Sub

End Class

<Serializable()>
Public Class cControlTreeViewInfo

#Region "Propiedades y Variables"
    Public BaseItems As New Collection
    Public Selected As String = ""
#End Region


End Class

<Serializable()>
Public Class cControlTreeViewInfoItem

#Region "Propiedades y Variables"
    Public Text As String
    Public Value As String
    Public Selected As Boolean = False
    Public Expanded As Boolean = False
    ''' <summary>
    ''' Hijos and Padre form two-way links, so code that builds the tree must set both when it adds
    ''' a child.
    ''' </summary>
    Public Hijos As New Collection
    Public Padre As cControlTreeViewInfoItem = Nothing
    Public TreeViewInfo As cControlTreeViewInfo = Nothing
    Public AdicionalInfo As Object = Nothing
#End Region


End Class
