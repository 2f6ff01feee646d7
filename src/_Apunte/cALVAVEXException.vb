Namespace _Apunte

    ''' <summary>
    ''' An error whose text is meant for the user, with a second message for the user beside it
    ''' (for example the last error the common area kept for the user).
    ''' </summary>
    Public Class cALVAVEXException
        Inherits cCIBException

        Public Property MensajeUsuario As String = String.Empty

        Public Sub New(ByVal Mensaje As String, ByVal MensajeUsuario As String)
            MyBase.New(Mensaje)
            Me.ParaElUsuario = True
            Me.MensajeUsuario = If(MensajeUsuario, String.Empty)
        End Sub

        ''' <summary>
        ''' The message, followed by MensajeUsuario on a new line when it adds something.
        ''' </summary>
        Public Overrides Function MensajeDeErrorAlUsuario(Optional ByVal Avanzado As Boolean = False) As String
            Dim Texto As String = MyBase.MensajeDeErrorAlUsuario(Avanzado)
            If String.IsNullOrEmpty(MensajeUsuario) OrElse Texto.Contains(MensajeUsuario) Then Return Texto
            Return Texto & Environment.NewLine & MensajeUsuario
        End Function

    End Class

End Namespace
