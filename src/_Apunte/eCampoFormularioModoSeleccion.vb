Namespace _Apunte

    ''' <summary>
    ''' How the rows of a form field (a table of child records) are selected.
    ''' </summary>
    Public Enum eCampoFormularioModoSeleccion
        PorDefecto = 0
        Ninguno = 1
        SinSeleccion = 1
        Unico = 2
        Check = 3
        MultipleConCeldaSeleccionar = 4
    End Enum

End Namespace
