Namespace _Apunte

    ''' <summary>
    ''' The kinds of the buttons of a process page (WF_CATALOGBOTON.IDTIPO) that the program knows;
    ''' a process may define more with numbers of its own.
    ''' </summary>
    Public Enum eCatalogProceso
        Proceso_AsumirControlProceso = 0
    End Enum

End Namespace
