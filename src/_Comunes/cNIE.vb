Namespace _Comunes

    ''' <summary>
    ''' NIE (tarjeta de residente): X, Y o Z, 7 dígitos y la letra de control, que se calcula como la
    ''' de un NIF tras cambiar X por 0, Y por 1 y Z por 2.
    ''' </summary>
    Public Class cNIE

        Private ReadOnly pNumero As String

        Public Sub New(ByVal Numero As String)
            pNumero = cNIF.Normalizar(Numero)
        End Sub

        Public Function EsValido() As Boolean
            If pNumero.Length <> 9 Then Return False
            Dim Prefijo As Integer = "XYZ".IndexOf(pNumero(0))
            If Prefijo < 0 Then Return False
            Return cNIF.EsNumeroConLetra(Prefijo.ToString & pNumero.Substring(1), 8)
        End Function

    End Class

End Namespace
