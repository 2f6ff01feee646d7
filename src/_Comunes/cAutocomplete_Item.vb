Namespace _Comunes

    ''' <summary>
    ''' Elemento de una lista de autocompletar que se envía al cliente en JSON: texto mostrado
    ''' (label, puede llevar HTML), valor, si está activo y si ya existe en la lista de destino.
    ''' </summary>
    Public Class cAutocomplete_Item

        Public Property label As String
        Public Property value As String
        Public Property active As Boolean
        Public Property exist As Boolean

    End Class

End Namespace
