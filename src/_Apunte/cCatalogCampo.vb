Namespace _Apunte

    ''' <summary>
    ''' Names of the kinds of field that some controls test; each value is the
    ''' eTipoCampoformulario of that kind.
    ''' </summary>
    Public Class cCatalogCampo

        Public Enum eCatalogCampoTipo
            tcampo_combo = eTipoCampoformulario.Combo_desplegable
        End Enum

    End Class

End Namespace
