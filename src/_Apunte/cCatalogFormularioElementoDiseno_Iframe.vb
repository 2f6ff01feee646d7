Namespace _Apunte

    ''' <summary>
    ''' An iframe of a form: its address is the catalog's (url) or the one its on-load calculation
    ''' gives, with the parameters, user and domain it adds.
    ''' </summary>
    Public Class cCatalogFormularioElementoDiseno_Iframe
        Inherits cCatalogFormularioElementoDiseno

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Runs the on-load calculation, whose result (cCalculoFormularioResultadoIframe) the
        ''' control then reads from Calculo_Onload.
        ''' </summary>
        Public Sub Ejecuta_Calculo_OnLoad_ParaIframe()
            If pCalculoOnLoad Is Nothing Then Exit Sub
            Dim Mensaje As String = String.Empty
            EjecutarCalculo(CType(pCalculoOnLoad, cCalculo), Mensaje, "On Load")
            If Not cUtilCadena.IsNull(Mensaje) Then TrataError(Mensaje, "Ejecuta_Calculo_OnLoad_ParaIframe", TrazaParaDebug, False)
        End Sub

    End Class

End Namespace
