Namespace _Apunte

    ''' <summary>
    ''' The OnLoad calculation of an HTML element: its result (RESULTADO) is the HTML the element
    ''' shows.
    ''' </summary>
    Public Class cCalculo_ParaDefinirUnEdHTML
        Inherits cCalculo_ElementoDiseno

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

    End Class

End Namespace
