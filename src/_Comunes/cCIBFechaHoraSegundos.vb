Namespace _Comunes

    ''' <summary>
    ''' Fecha y hora con segundos que puede estar vacía. ToString() da "dd/MM/yyyy HH:mm:ss".
    ''' </summary>
    <Serializable()>
    Public Class cCIBFechaHoraSegundos
        Inherits cCIBFechaBase

        Public Sub New(ByVal Valor As Object)
            MyBase.New(Valor)
        End Sub

        Protected Overrides ReadOnly Property FormatoPorDefecto As String
            Get
                Return "dd/MM/yyyy HH:mm:ss"
            End Get
        End Property

    End Class

End Namespace
