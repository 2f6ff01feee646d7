Namespace _Apunte

    ''' <summary>
    ''' The forms of a process; eEstadoDeCarga says how far a form of the process is loaded, on the scale of
    ''' cCatalogFormulario.EstadoDecarga (1: its structure and fields, 2: its data).
    ''' </summary>
    Public Class cProcesoFormularios

        Public Enum eEstadoDeCarga
            SinCargar = 0
            ConCamposGenerados = 1
            ConDatos = 2
        End Enum

    End Class

End Namespace
