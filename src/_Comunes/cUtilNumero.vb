Namespace _Comunes

    Public Class cUtilNumero

        ''' <summary>
        ''' Número con separador de miles de la cultura actual y, con ConDecimales, dos decimales;
        ''' p. ej. 1234567 da "1.234.567" en español. Lo que no es numérico se devuelve como texto.
        ''' </summary>
        Public Shared Function Numero2FormatoBonito(ByVal Numero As Object, ByVal ConDecimales As Boolean) As String
            If Numero Is Nothing OrElse Numero Is DBNull.Value Then Return String.Empty
            If Not IsNumeric(Numero) Then Return Numero.ToString
            Return CDbl(Numero).ToString(IIf(ConDecimales, "N2", "N0"))
        End Function

    End Class

End Namespace
