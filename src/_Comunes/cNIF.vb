Namespace _Comunes

    ''' <summary>
    ''' NIF de persona física: hasta 8 dígitos y la letra de control. Se ignoran espacios, guiones y
    ''' puntos, y da igual mayúscula o minúscula.
    ''' </summary>
    Public Class cNIF

        Public Const LETRAS_NIF As String = "TRWAGMYFPDXBNJZSQVHLCKE"

        Private ReadOnly pNumero As String

        Public Sub New(ByVal Numero As String)
            pNumero = Normalizar(Numero)
        End Sub

        ''' <summary>
        ''' La letra del número: la de LETRAS_NIF en la posición del resto de dividirlo entre 23.
        ''' </summary>
        Public Shared Function CalculaLetraNIF(ByVal Numero As Double) As String
            Return LETRAS_NIF(CInt(CLng(Math.Truncate(Math.Abs(Numero))) Mod 23)).ToString
        End Function

        Public Function EsValido() As Boolean
            Return EsNumeroConLetra(pNumero, 8)
        End Function

        ''' <summary>
        ''' Entre 1 y MaxDigitos dígitos seguidos de la letra que les corresponde.
        ''' </summary>
        Friend Shared Function EsNumeroConLetra(ByVal Texto As String, ByVal MaxDigitos As Integer) As Boolean
            If Texto.Length < 2 OrElse Texto.Length > MaxDigitos + 1 Then Return False
            Dim Digitos As String = Texto.Substring(0, Texto.Length - 1)
            For Each c As Char In Digitos
                If c < "0"c OrElse c > "9"c Then Return False
            Next
            Return CalculaLetraNIF(CDbl(Digitos)) = Texto.Substring(Texto.Length - 1)
        End Function

        Friend Shared Function Normalizar(ByVal Texto As String) As String
            Return If(Texto, String.Empty).Replace(" ", String.Empty).Replace("-", String.Empty).Replace(".", String.Empty).ToUpper
        End Function

    End Class

End Namespace
