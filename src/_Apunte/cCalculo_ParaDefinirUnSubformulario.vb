Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The calculation of a subform element: its result says which form it embeds, for which
    ''' record and whether read-only (cCalculoFormularioResultadoSubformulario).
    ''' </summary>
    Public Class cCalculo_ParaDefinirUnSubformulario
        Inherits cCalculo_ElementoDiseno

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

        Public Shadows ReadOnly Property Resultado As cCalculoFormularioResultadoSubformulario
            Get
                Return TryCast(pResultado, cCalculoFormularioResultadoSubformulario)
            End Get
        End Property

        Protected Overrides Function ConstruirResultado(ByVal aDatos As DataTable, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo) As Object
            Return New cCalculoFormularioResultadoSubformulario(aDatos)
        End Function

    End Class

End Namespace
