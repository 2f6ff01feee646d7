Namespace _Apunte

    ''' <summary>
    ''' A calculation whose result is a list of actions: a button's or label's OnClick, an
    ''' OnHover, the actions of a subform's rows. Its text returns the result functions
    ''' ("SELECT '[@PGSFunc!OpenForm(clientes.ficha, ' || [@PGS!idcliente] || ')]'"), which
    ''' FuncionesResultadoCalculo holds after the run for an executor to carry out.
    ''' </summary>
    Public Class cCalculo_ConFuncionesComoResultados
        Inherits cCalculo_Campo

        Public Sub New(ByVal aCom As cComunArea, ByVal aStrCalculo As String, Optional ByVal aCampo As cCatalogProcesoCampo = Nothing, Optional ByVal aAsincrono As Boolean = False)
            MyBase.New(aCom, aStrCalculo, aCampo, aAsincrono)
        End Sub

    End Class

End Namespace
