Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpContext
Imports _Comunes

Public Class cDynTabbuttonNet
    Inherits cDynTabbutton

    ''' <summary>
    ''' eventos on click del panel además se generan los propios de la dyntab
    ''' </summary>
    ''' <remarks>OJO NO PUEDE tener otro botón en el pan (daría error de validates)</remarks>
    Public HiddenButton As New Button

    Public Sub New(ByVal aId As String, ByVal acom As _Apunte.cComunArea, ByVal aPag As System.Web.UI.Page)
        MyBase.New(aId, acom, aPag)
        HiddenButton.ID = aId & "_pImageButton"
        ' Hidden with display:none but still rendered, so the tab's script can click it.
        HiddenButton.Style("display") = "none"
        Me.Controls.Add(HiddenButton)
    End Sub
    ReadOnly Property IdJS() As String
        Get
            IdJS = Me.ID & "_" & inneranchor.ID
        End Get
    End Property

#Region "properties"
    Property OnClientClick() As String
        Get
            OnClientClick = HiddenButton.OnClientClick
        End Get
        Set(value As String)
            HiddenButton.OnClientClick = value
        End Set
    End Property
#End Region

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A click anywhere on the tab clicks the hidden button, which posts back and raises its
        ' server Click; the button's OnClientClick runs first.
        Attributes("onclick") = "document.getElementById('" & HiddenButton.ID & "').click();"
    End Sub
End Class
