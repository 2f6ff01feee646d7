Namespace _Comunes

    ''' <summary>
    ''' CIF de persona jurídica: letra de organización, 7 dígitos y el carácter de control (dígito o
    ''' letra de "JABCDEFGHI"). Se ignoran espacios, guiones y puntos.
    ''' </summary>
    Public Class cCIF

        Private Const LETRAS_ORGANIZACION As String = "ABCDEFGHJNPQRSUVW"
        Private Const LETRAS_CONTROL As String = "JABCDEFGHI"

        Private ReadOnly pNumero As String

        Public Sub New(ByVal Numero As String)
            pNumero = cNIF.Normalizar(Numero)
        End Sub

        ''' <summary>
        ''' Suma de los dígitos en posición par más, por cada dígito en posición impar, las cifras
        ''' de su doble; el control es (10 - suma mod 10) mod 10. Las organizaciones P, Q, R, S, N y
        ''' W llevan el control en letra, las A, B, E y H en dígito, y las demás en cualquiera.
        ''' </summary>
        Public Function EsValido() As Boolean
            If pNumero.Length <> 9 Then Return False
            Dim Organizacion As Char = pNumero(0)
            If LETRAS_ORGANIZACION.IndexOf(Organizacion) < 0 Then Return False
            Dim Suma As Integer = 0
            For i As Integer = 1 To 7
                Dim c As Char = pNumero(i)
                If c < "0"c OrElse c > "9"c Then Return False
                Dim d As Integer = AscW(c) - AscW("0"c)
                If i Mod 2 = 1 Then
                    d *= 2
                    Suma += d \ 10 + d Mod 10
                Else
                    Suma += d
                End If
            Next
            Dim Control As Integer = (10 - Suma Mod 10) Mod 10
            Dim Digito As String = Control.ToString
            Dim Letra As String = LETRAS_CONTROL(Control).ToString
            Dim Dado As String = pNumero(8).ToString
            If "PQRSNW".IndexOf(Organizacion) >= 0 Then Return Dado = Letra
            If "ABEH".IndexOf(Organizacion) >= 0 Then Return Dado = Digito
            Return Dado = Digito OrElse Dado = Letra
        End Function

    End Class

End Namespace
