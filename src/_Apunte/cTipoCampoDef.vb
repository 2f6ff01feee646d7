Namespace _Apunte

    ''' <summary>
    ''' Names of the kinds of field under which some controls test a field's data type; each value
    ''' is the eTipoCampoformulario of that kind.
    ''' </summary>
    Public Class cTipoCampoDef

        Public Enum eTipoCampo
            Combo = eTipoCampoformulario.Combo_desplegable
        End Enum

    End Class

End Namespace
