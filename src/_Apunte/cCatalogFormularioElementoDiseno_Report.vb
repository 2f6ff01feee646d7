Namespace _Apunte

    ''' <summary>
    ''' A report of a form: its on-load calculation names the report and its parameters.
    ''' </summary>
    Public Class cCatalogFormularioElementoDiseno_Report
        Inherits cCatalogFormularioElementoDiseno

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        Protected Overrides Function NuevoCalculoOnLoad(ByVal aTexto As String) As Object
            Return New cCalculo_ParaDefinirUnReport(MiCom, aTexto)
        End Function

        Public Shadows ReadOnly Property Calculo_Onload As cCalculo_ParaDefinirUnReport
            Get
                Return CType(pCalculoOnLoad, cCalculo_ParaDefinirUnReport)
            End Get
        End Property

    End Class

End Namespace
