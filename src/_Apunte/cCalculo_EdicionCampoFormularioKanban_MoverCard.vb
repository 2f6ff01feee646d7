Namespace _Apunte

    ''' <summary>
    ''' The actions of a Kanban board field when a card is moved to another column: its text returns the result functions to carry out.
    ''' </summary>
    Public Class cCalculo_EdicionCampoFormularioKanban_MoverCard
        Inherits cCalculo_ConFuncionesComoResultados

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

    End Class

End Namespace
