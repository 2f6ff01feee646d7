Namespace _Apunte

    ''' <summary>
    ''' The OnLoad calculation of a label: its result gives the label's text (RESULTADO) and
    ''' whether it is shown (VISIBLE); in a table of records it runs once per row
    ''' (ActualizarResultadoCalculoParaEtiquetaEnTabla).
    ''' </summary>
    Public Class cCalculo_EtiquetaOnLoad
        Inherits cCalculo_ElementoDiseno

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

    End Class

End Namespace
