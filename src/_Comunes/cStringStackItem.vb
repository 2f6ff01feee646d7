' Holds one cStringStack value, never Nothing, so Peek on an empty stack and Push can compare it
' with the empty string.
Namespace _Comunes

    ''' <summary>
    ''' Elemento de un cStringStack.
    ''' </summary>
    <Serializable()>
    Public Class cStringStackItem

        Public Sub New(ByVal Valor As String)
            ' Nothing becomes the empty string, which Push then skips instead of stacking.
            Value = If(Valor, String.Empty)
        End Sub

        Public ReadOnly Property Value As String

        Public Overrides Function ToString() As String
            Return Value
        End Function

    End Class

End Namespace
