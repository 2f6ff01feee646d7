Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The OnLoad calculation of a design element (label, image, line, iframe, HTML, ...): its
    ''' result says whether the element is visible (VISIBLE), its text (RESULTADO) and CSS class; for
    ''' an iframe (a result with a URL column) which page it shows.
    ''' </summary>
    Public Class cCalculo_ElementoDiseno
        Inherits cCalculo_Campo

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

        ''' <summary>
        ''' A cCalculoResultado_ParaTabOnload, or a cCalculoFormularioResultadoIframe for a result
        ''' with a URL column; the subclasses give their own. Nothing before the first run.
        ''' </summary>
        Public Shadows ReadOnly Property Resultado As cCalculoResultado
            Get
                Return TryCast(pResultado, cCalculoResultado)
            End Get
        End Property

        Protected Overrides Function ConstruirResultado(ByVal aDatos As DataTable, ByVal aTipoDebug As _Comunes.CDebugItem.eTipoCodigo) As Object
            If aDatos.Columns.Contains("url") Then Return New cCalculoFormularioResultadoIframe(aDatos)
            Return New cCalculoResultado_ParaTabOnload(aDatos)
        End Function

    End Class

End Namespace
