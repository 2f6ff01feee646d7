Namespace _Comunes

    ''' <summary>
    ''' Fecha y hora que puede estar vacía. ToString() da "dd/MM/yyyy HH:mm".
    ''' </summary>
    <Serializable()>
    Public Class cCIBFechaHora
        Inherits cCIBFechaBase

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor)
        End Sub

        ''' <summary>
        ''' El día sin la hora (las 00:00); vacía, Date.MinValue.
        ''' </summary>
        Public ReadOnly Property Truncar As Date
            Get
                Return Fecha.Date
            End Get
        End Property

        Protected Overrides ReadOnly Property FormatoPorDefecto As String
            Get
                Return "dd/MM/yyyy HH:mm"
            End Get
        End Property

    End Class

End Namespace
