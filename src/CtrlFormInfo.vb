' Builds a hidden list box whose four items carry a form's name, id, responsive flag and tab style
' as text/value pairs, so the page markup holds them for client script to read. The read-only
' properties read them back by position, so the item order set in the constructor must not change.
Imports System.Web.UI.WebControls
Imports _Apunte

Public Class CtrlFormInfo
    Inherits ListBox

    Public ReadOnly Property nbform As String
        Get
            Dim aaux As String = Me.Items(0).Value
            Return aaux
        End Get
    End Property
    Public ReadOnly Property idform As String
        Get
            Dim aaux As String = Me.Items(1).Value
            Return aaux
        End Get
    End Property
    Public ReadOnly Property ResponsiveFinal As Boolean
        Get
            Dim aaux As Boolean = Me.Items(2).Value
            Return aaux
        End Get
    End Property
    ''' <summary>
    ''' The stored enum is read back as a Boolean: a value of zero gives False and any other value
    ''' gives True.
    ''' </summary>
    Public ReadOnly Property EstiloTabs As Boolean
        Get
            Dim aaux As Boolean = Me.Items(3).Value
            Return aaux
        End Get
    End Property

    Public Const displaymode As String = "none"

    Public Sub New(ByVal nbform As String, ByVal idform As String, ByVal ResponsiveFinal As Boolean, ByVal Estilo As _Apunte.cCatalogFormulario.eEstiloTabs)
        Randomize()
        Me.Style("display") = displaymode

        Me.Items.Add("")
        Me.Items(0).Text = "nbform"
        Me.Items(0).Value = nbform

        Me.Items.Add("")
        Me.Items(1).Text = "idform"
        Me.Items(1).Value = idform

        Me.Items.Add("")
        Me.Items(2).Text = "ResponsiveFinal"
        Me.Items(2).Value = ResponsiveFinal


        Me.Items.Add("")
        Me.Items(3).Text = "Typefrm"
        Me.Items(3).Value = Estilo

        ' The id suffix is a random integer from 1 to 2000. For example, nbform "a.b" with Rnd() =
        ' 0.5 gives "FORMINFOa_b1001".
        Me.ID = "FORMINFO" & nbform.Replace(".", "_") & CStr(CInt(Int(Rnd() * 2000 + 1)))
    End Sub

End Class
