Namespace _Apunte

    ''' <summary>
    ''' What a row of wf_catalogformulariobloque is: a tab of the form, or a block inside a tab or
    ''' inside another block.
    ''' </summary>
    Public Enum eTipoBloque
        Tabs = 0
        Bloque = 1
    End Enum

End Namespace
