Namespace _Apunte

    ''' <summary>
    ''' A component that lays out the form rather than holding data: a tab, a block or a design
    ''' element.
    ''' </summary>
    Public MustInherit Class cCatalogFormularioElementoGenerico
        Inherits cCatalogComponentePlan

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

    End Class

End Namespace
