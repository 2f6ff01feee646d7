Namespace _Apunte

    ''' <summary>
    ''' Names of the text-format options (FORMATO_*) as the controls ask for them through
    ''' cComunArea.Habilitado.
    ''' </summary>
    Public Class cFO_Modo

        ''' <summary>
        ''' The option that shows every text in capitals.
        ''' </summary>
        Public Shared ReadOnly Property TEXTOS_SOLO_MAYUSCULAS As String
            Get
                Return "FORMATO_TEXTO_MAYUSCULAS"
            End Get
        End Property

    End Class

End Namespace
