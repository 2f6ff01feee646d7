Namespace _Comunes

    ''' <summary>
    ''' Hora del día ("10:30", "1030") que puede estar vacía. ToString() da "HH:mm".
    ''' </summary>
    <Serializable()>
    Public Class cCIBHora
        Inherits cCIBFechaBase

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor)
        End Sub

        Protected Overrides ReadOnly Property FormatoPorDefecto As String
            Get
                Return "HH:mm"
            End Get
        End Property

    End Class

End Namespace
