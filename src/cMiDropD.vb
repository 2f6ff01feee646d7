' Extends an HTML select so its option list travels in a hidden field as "value|text" pairs joined
' by "~", with the chosen value in a second hidden field. ListaItems2Hidden writes the list; on
' the first PreRender the items are rebuilt from those hidden values, and the selection follows
' HiddenD. SelectedValue and SelectedName find items by a linear search through the list.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Extende el HTMLSelect: dispone de una propiedad Hidden en donde serializa items
''' </summary>
''' <remarks></remarks>
Public Class cMiDropD
    Inherits HtmlSelect

    Public HiddenD As [HiddenField] = New HiddenField
    ''' <summary>
    ''' Serialized option list; HiddenD holds the value to select when the list is rebuilt.
    ''' </summary>
    Public HiddenDList As [HiddenField] = New HiddenField
    ''' <summary>
    ''' Guards the rebuild so repeated PreRender events rebuild the items once.
    ''' </summary>
    Public PreRenderizado As [Boolean] = False

    Private Sub cMiDropD_Init([sender] As [Object], e As EventArgs) Handles Me.Init
        Dim IDX As [String] = ID
        Dim valor As [String] = HiddenDList.Value
        Dim traza As Integer = 1
    End Sub

    Public Sub cMiDropD_PreRender([sender] As [Object], e As EventArgs) Handles Me.PreRender
        If PreRenderizado Then Return
        Dim IDX As [String] = ID
        Dim valor As [String] = HiddenDList.Value
        Dim traza As Integer = 1
        pHidden2ListaItems()
        PreRenderizado = True
    End Sub

    ''' <summary>
    ''' Guarda los items en el campo Hidden(serializándolos)
    ''' </summary>
    ''' <remarks></remarks>
    Overridable Sub ListaItems2Hidden()
        Dim Serializa As [String] = ""
        For Each X As ListItem In Me.Items
            ' The text loses "|" and has "~" turned into "-", so items (1,"Uno") and (2,"A|B")
            ' serialize as "1|Uno~2|AB".
            Serializa &= IIf(Serializa = "", "", "~") & X.Value & "|" & X.Text.Replace("|", "").Replace("~", "-")
        Next
        HiddenDList.Value = Serializa
    End Sub

    ''' <summary>
    ''' Carga la lista de items (desde su serialización en el Hidden)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub pHidden2ListaItems()
        Dim Serializa As [String] = HiddenDList.Value
        Dim LlevabaQueSelec As [String] = HiddenD.Value
        ' An empty hidden list leaves the current items untouched.
        If Serializa.Trim() = "" Then
            ' No hay nada q cargar
            Return
        End If
        Dim ItemsS As String() = Serializa.Split("~")

        Me.Items.Clear()

        For i As Integer = 0 To ItemsS.Length - 1
            ' "<%>" tokens are removed, and any entry that does not split into exactly two parts
            ' is skipped.
            Dim Elem As [String] = ItemsS(i).Replace("<%>", "")
            Dim ValTxt As String() = Elem.Split("|")
            If ValTxt.Length <> 2 Then
                Continue For
            Else
                ' When values repeat, the first entry wins.
                If Me.Items.FindByValue(ValTxt(0)) Is Nothing Then
                    Dim NewItem = New ListItem(ValTxt(1), ValTxt(0))
                    NewItem.Selected = LlevabaQueSelec = NewItem.Value
                    Me.Items.Add(NewItem)
                End If
            End If
        Next

    End Sub

    Public Property SelectedValue() As String
        Get
            ' Needs a selected item, because an index of -1 makes the indexer throw.
            Dim Item As String = Me.Items.Item(Me.SelectedIndex).Value
            Return Item
        End Get
        Set(value As String)
            Dim Num As Integer = NumItemXValor(value)
            ' An unknown value leaves the selection unchanged.
            If Num >= 0 Then
                Me.SelectedIndex = Num
            End If
        End Set
    End Property
    Public Property SelectedName() As String
        Get
            Dim Item As String = Me.Items.Item(Me.SelectedIndex).Text
            Return Item
        End Get
        Set(value As String)
            Dim Num As Integer = NumItemXNombre(value)
            If Num >= 0 Then
                Me.SelectedIndex = Num
            End If
        End Set
    End Property
    Protected Function NumItemXValor(ByVal Valor As String) As Integer
        ' Returns the position of the first match, or -1 when nothing matches.
        Dim Num As Integer = 0
        For Each X As ListItem In Me.Items
            If X.Value = Valor Then
                Return Num
            End If
            Num += 1
        Next
        Return -1
    End Function
    Protected Function NumItemXNombre(ByVal Nombre As String) As Integer
        Dim Num As Integer = 0
        For Each X As ListItem In Me.Items
            If X.Text = Nombre Then
                Return Num
            End If
            Num += 1
        Next
        Return -1
    End Function

End Class
