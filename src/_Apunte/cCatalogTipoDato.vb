Namespace _Apunte

    ''' <summary>
    ''' Names of the kinds of data type that some controls test; each value is the
    ''' eTipoCampoformulario of that kind.
    ''' </summary>
    Public Class cCatalogTipoDato

        Public Enum eTipoDato
            Combo = eTipoCampoformulario.Combo_desplegable
        End Enum

    End Class

End Namespace
