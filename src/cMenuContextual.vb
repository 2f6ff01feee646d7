' Builds client-side script for RightContext right-click menus. cMenuContextual collects item
' objects and attribute names. Its ToHtml emits a script block that sets the trigger to right
' click, defines a JavaScript object named MenuName with an attributes string and an items array,
' registers it under the context name and initializes RightContext. Each item class renders its
' own object literal, and text, URL and onclick values are inserted verbatim. Shared counters give
' every new menu and item a sequence-numbered default name.
Option Explicit On

<Serializable()>
Public Class cMenuContextual
    Protected MenuItems As New ArrayList
    Public MenuName As String = ""
    Public context As String = ""
    Public Attributes As New ArrayList


    ''' <summary>
    ''' Shared by all menus, so each new instance gets the next number, for example menu3 and
    ''' contex3.
    ''' </summary>
    Protected Shared Cont As Integer = 0

    Public Sub New()
        Cont += 1
        MenuName = "menu" & Cont.ToString
        context = "contex" & Cont.ToString
    End Sub

    ''' <summary>
    ''' Linear search that returns the first item whose key matches, or Nothing.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Key As String) As cMenuContextualItem
        Get
            For Each MenuItem As cMenuContextualItem In MenuItems
                If MenuItem.key = Key Then Return MenuItem
            Next
            Return Nothing
        End Get
    End Property

    Public Function ToHtml() As String
        Dim tStr As String = ""
        tStr &= "<script language='javascript' type='text/javascript' >" & vbNewLine

        tStr &= " RightContext.menuTriggerEvent = 'RIGHT'; " & vbNewLine

        tStr &= " " & MenuName & " = { " & vbNewLine

        Dim Separador As String = ""
        ' All attributes go into one quoted string, so "a" and "b" become attributes: 'a,b'.
        If Attributes.Count > 0 Then
            tStr &= " attributes: '"
            For i As Integer = 0 To Attributes.Count - 1
                tStr &= Separador & Attributes(i).ToString
                Separador = ","
            Next
            tStr &= "'"
        End If

        If MenuItems.Count > 0 Then
            ' A comma is needed before items only when the attributes entry was written.
            tStr += IIf(Attributes.Count > 0, ",", "") & vbNewLine & " items: [" & vbNewLine
            Separador = ""
            For Each Item As cMenuContextualItem In MenuItems
                tStr &= Separador & Item.ToHtml & vbNewLine
                Separador = ","
            Next
            tStr &= "]"
        End If
        tStr &= " };" & vbNewLine & vbNewLine

        tStr &= "RightContext.addMenu('" & context & "'," & MenuName & ");" & vbNewLine
        tStr &= "RightContext.initialize();" & vbNewLine
        tStr &= vbNewLine & "</script>"
        Return tStr
    End Function

    Public Sub Add_Attribute(ByVal Attrib As String)
        Attributes.Add(Attrib)
    End Sub

    Public Sub Add_MenuItem(ByRef MenuItem As cMenuContextualItem)
        MenuItems.Add(MenuItem)
    End Sub
End Class

<Serializable()>
Public Class cMenuContextualItem
    Public key As String = ""
    Public Text As String = ""
    Public CssClass As String = ""
    Public TxtStyle As String = ""
    Public RequiresAttrib As String = ""
    Public RequiresValue As String = ""

    ''' <summary>
    ''' A counter separate from the menus' counter, shared by all item subclasses.
    ''' </summary>
    Private Shared Cont As Integer = 0

    Public Sub New()
        Cont += 1
        key = "MenuContextualItem_" & Cont.ToString
    End Sub

    Public Overridable Function ToHtml() As String

        ' The requires pair is written only when RequiresAttrib is set. For example, "tipo" and
        ' "1" give , requires: ['tipo', '1'].
        Dim Req As String = IIf(RequiresAttrib <> "", ", requires: " & "['" & RequiresAttrib & "', '" & RequiresValue & "']", "")
        Dim Str As String = "{type: RightContext.TYPE_TEXT, text: '" & Text & "'" & Req & "}"

        Return Str

    End Function


End Class

<Serializable()>
Public Class cMenuContextual_Separador
    Inherits cMenuContextualItem

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function ToHtml() As String
        ' A separator ignores its text and requires settings.
        Dim Str As String = "{type: RightContext.TYPE_SEPERATOR }"
        Return Str
    End Function
End Class


<Serializable()>
Public Class cMenuContextualItem_Url
    Inherits cMenuContextualItem

    Public Url As String = ""
    Public Target As String = "_self"


    Public Overrides Function ToHtml() As String

        Dim Req As String = IIf(RequiresAttrib <> "", ", requires: " & "['" & RequiresAttrib & "', '" & RequiresValue & "']", "")

        ' Target becomes the frame the URL opens in, which is the current one by default.
        Dim Str As String = "{type:RightContext.TYPE_MENU, text:'" & Text & "'" & Req & ", url:'" & Url & "'" & ", frame:'" & Target & "'" & "}"

        Return Str

    End Function

End Class

<Serializable()>
Public Class cMenuContextualItem_OnClick
    Inherits cMenuContextualItem

    Public OnClick As String = ""
    Public Overrides Function ToHtml() As String

        Dim Req As String = IIf(RequiresAttrib <> "", ", requires: " & "['" & RequiresAttrib & "', '" & RequiresValue & "']", "")

        ' OnClick is written unquoted, as a JavaScript expression, and is left out when empty.
        Dim Str As String = "{type:RightContext.TYPE_MENU, text:'" & Text & "'" & Req & IIf(OnClick <> "", ", onclick:" & OnClick, "") & "}"

        Return Str

    End Function

End Class
