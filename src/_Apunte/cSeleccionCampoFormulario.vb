Namespace _Apunte

    ''' <summary>
    ''' The rows of a form field and whether each is selected, by row id.
    ''' </summary>
    Public Class cSeleccionCampoFormulario

        ''' <summary>
        ''' One row and whether it is selected.
        ''' </summary>
        Public Class cItemSeleccionado
            Public ReadOnly Property Id As String
            Public Property Seleccionado As Boolean

            Public Sub New(ByVal aId As Object, ByVal aSeleccionado As Boolean)
                Id = If(aId, String.Empty).ToString
                Seleccionado = aSeleccionado
            End Sub
        End Class

        Private ReadOnly pItems As New Dictionary(Of String, cItemSeleccionado)

        ''' <summary>
        ''' An empty selection; aIdRegistroPadre, when it is an item, is its first row.
        ''' </summary>
        Public Sub New(ByVal aIdRegistroPadre As Object, ByVal aSeleccionado As Boolean)
            If TypeOf aIdRegistroPadre Is cItemSeleccionado Then Add(CType(aIdRegistroPadre, cItemSeleccionado))
        End Sub

        Public Sub Add(ByVal aItem As cItemSeleccionado)
            If aItem Is Nothing Then Exit Sub
            pItems(aItem.Id) = aItem
        End Sub

        Public Sub Remove(ByVal aId As String)
            If aId IsNot Nothing Then pItems.Remove(aId)
        End Sub

        Public Function Contains(ByVal aId As String) As Boolean
            Return aId IsNot Nothing AndAlso pItems.ContainsKey(aId)
        End Function

        Public Function EstaSeleccionado(ByVal aId As String) As Boolean
            Dim I As cItemSeleccionado = Nothing
            Return aId IsNot Nothing AndAlso pItems.TryGetValue(aId, I) AndAlso I.Seleccionado
        End Function

        ''' <summary>
        ''' Takes the rows and their states from aOtra (rows it does not have are dropped).
        ''' </summary>
        Public Sub ActualizaSeleccion(ByVal aOtra As cSeleccionCampoFormulario)
            If aOtra Is Nothing Then Exit Sub
            pItems.Clear()
            For Each I As cItemSeleccionado In aOtra.pItems.Values
                pItems(I.Id) = New cItemSeleccionado(I.Id, I.Seleccionado)
            Next
        End Sub

    End Class

End Namespace
