''' <summary>
''' Places an HTML design element inside one row of a form's combo table. It appends "_Row_" and the
''' row id to the base unique name, so each row's div gets its own ID.
''' </summary>
Public Class cControlElementoHTML_EnTablaDeComboFormulario
    Inherits cControlElementoHtml

    Public IdRow As String = String.Empty
    Public IdControlUnicoCampoformulariocontnedor As String = String.Empty

    Public Sub New(ByRef Pag As System.Web.UI.Page, ByVal aIdrow As String, aIdTab As String, ByVal aIdControlUnicoCampoformulariocontnedor As String)
        MyBase.New(Pag)
        IdRow = aIdrow
        IdTab = aIdTab
        IdControlUnicoCampoformulariocontnedor = aIdControlUnicoCampoformulariocontnedor
    End Sub

    Public Overrides ReadOnly Property NombreControlUnico As String
        Get
            Return MyBase.NombreControlUnico & "_Row_" & IdRow
        End Get
    End Property

End Class
