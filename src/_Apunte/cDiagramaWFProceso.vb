Namespace _Apunte

    ''' <summary>
    ''' The data the process diagram field draws: the process, the field that shows it, its phases
    ''' (nodes) and branches (links), as JSON.
    ''' </summary>
    Public Class cDiagramaWFProceso

        Public Property IdProceso As String
        Public Property Titulo As String
        Public Property Formulario As String
        Public Property Campo As String
        Public ReadOnly Property Nodos As New List(Of Dictionary(Of String, Object))
        Public ReadOnly Property Enlaces As New List(Of Dictionary(Of String, Object))

        Public Sub New(ByVal aIdProceso As String, ByVal aTitulo As String, ByVal aFormulario As String, ByVal aCampo As String)
            IdProceso = aIdProceso
            Titulo = aTitulo
            Formulario = aFormulario
            Campo = aCampo
        End Sub

        ''' <summary>
        ''' {"id":…, "titulo":…, "formulario":…, "campo":…, "nodos":[…], "enlaces":[…]}.
        ''' </summary>
        Public Function ToJson() As String
            Dim Datos As New Dictionary(Of String, Object) From {
                {"id", IdProceso}, {"titulo", Titulo}, {"formulario", Formulario}, {"campo", Campo},
                {"nodos", Nodos}, {"enlaces", Enlaces}}
            Return New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(Datos)
        End Function

    End Class

End Namespace
