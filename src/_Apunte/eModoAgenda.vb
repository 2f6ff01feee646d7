Namespace _Apunte

    ''' <summary>
    ''' How a person takes part in an activity (AGENDA_TRABAJO.Modo). A normal participant
    ''' (Participante, Entidad) works on it; a notified one (Notificar, notificado) receives it as
    ''' a message; Informado has marked it as informative; ParaTomarInteres follows it to take an
    ''' interest; Espera is waiting and cannot be switched.
    ''' </summary>
    Public Enum eModoAgenda
        Normal = 0
        Participante = 0
        Entidad = 0
        Notificar = 1
        notificado = 1
        Informado = 2
        ParaTomarInteres = 3
        Espera = 4
    End Enum

End Namespace
