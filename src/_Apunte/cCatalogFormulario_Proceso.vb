Namespace _Apunte

    ''' <summary>
    ''' The form of a phase of a process: a form that knows the process it belongs to, for the
    ''' calculations that read the process.
    ''' </summary>
    Public Class cCatalogFormulario_Proceso
        Inherits cCatalogFormulario

        Private ReadOnly pCatalogProceso As cCatalogProceso

        Public Sub New(ByVal aCom As cComunArea, ByVal aCatalogProceso As cCatalogProceso)
            MyBase.New(aCom)
            pCatalogProceso = aCatalogProceso
        End Sub

        Public ReadOnly Property MiCatalogProceso As cCatalogProceso
            Get
                Return pCatalogProceso
            End Get
        End Property

    End Class

End Namespace
