Namespace _Apunte

    ''' <summary>
    ''' State of an activity for one participant: pending, finished (time spent recorded),
    ''' informative (a message for that participant; BorrarMensaje is the same state seen as the
    ''' action that dismisses the message), or cancelled for everyone.
    ''' </summary>
    Public Enum eEstadoActividad
        Pendiente = 0
        Finalizada = 1
        Informativa = 2
        BorrarMensaje = 2
        Anulada = 3
    End Enum

End Namespace
