Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The OnLoad calculation of a report element: its result names the report to show and its
    ''' parameters (cCalculoFormularioResultadoReport).
    ''' </summary>
    Public Class cCalculo_ParaDefinirUnReport
        Inherits cCalculo_ElementoDiseno

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

        Public Shadows ReadOnly Property Resultado As cCalculoFormularioResultadoReport
            Get
                Return TryCast(pResultado, cCalculoFormularioResultadoReport)
            End Get
        End Property

        Protected Overrides Function ConstruirResultado(ByVal aDatos As DataTable, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo) As Object
            Return New cCalculoFormularioResultadoReport(MiCom, aDatos)
        End Function

    End Class

End Namespace
