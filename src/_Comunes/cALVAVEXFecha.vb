Namespace _Comunes

    ''' <summary>
    ''' Fecha y hora de un registro (archivo, solicitud) que puede estar vacía. ToString() da
    ''' "dd/MM/yyyy HH:mm:ss".
    ''' </summary>
    <Serializable()>
    Public Class cALVAVEXFecha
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
