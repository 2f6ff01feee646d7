Namespace _Apunte

    ''' <summary>
    ''' Kind of an agenda activity (AGENDA.Tipo). Processes are kind 5 under every name the
    ''' program uses for them; the value also travels in URLs (WFProceso.aspx?TA=).
    ''' </summary>
    Public Enum eCatalogAgenda
        Visita = 1
        Reunion = 2
        Incidencias = 3
        Vacaciones = 4
        Proceso = 5
        Procesos = 5
        ProcesoWF = 5
        CALENDARIO = 6
    End Enum

End Namespace
