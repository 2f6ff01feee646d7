Namespace _Comunes

    ''' <summary>
    ''' Código cuenta cliente español de 20 dígitos: banco (4), sucursal (4), dígitos de control (2)
    ''' y número de cuenta (10). Se ignoran espacios, guiones y puntos.
    ''' </summary>
    Public Class cCCC

        Private Shared ReadOnly Pesos() As Integer = {1, 2, 4, 8, 5, 10, 9, 7, 3, 6}

        Private ReadOnly pCuenta As String

        Public Sub New(ByVal Cuenta As String)
            pCuenta = If(Cuenta, String.Empty).Replace(" ", String.Empty).Replace("-", String.Empty).Replace(".", String.Empty)
        End Sub

        Public ReadOnly Property Banco As String
            Get
                Return Parte(0, 4)
            End Get
        End Property

        Public ReadOnly Property Sucursal As String
            Get
                Return Parte(4, 4)
            End Get
        End Property

        Public ReadOnly Property DC As String
            Get
                Return Parte(8, 2)
            End Get
        End Property

        Public ReadOnly Property NumCta As String
            Get
                Return Parte(10, 10)
            End Get
        End Property

        ''' <summary>
        ''' 20 dígitos cuyo primer dígito de control corresponde a "00" + banco + sucursal y el
        ''' segundo al número de cuenta.
        ''' </summary>
        Public ReadOnly Property EsValido As Boolean
            Get
                If pCuenta.Length <> 20 Then Return False
                For Each c As Char In pCuenta
                    If c < "0"c OrElse c > "9"c Then Return False
                Next
                Return DC = DigitoControl("00" & Banco & Sucursal) & DigitoControl(NumCta)
            End Get
        End Property

        ''' <summary>
        ''' Los 10 dígitos por los pesos 1, 2, 4, 8, 5, 10, 9, 7, 3, 6; el dígito es 11 menos el
        ''' resto de dividir la suma entre 11, con 11 → 0 y 10 → 1.
        ''' </summary>
        Private Shared Function DigitoControl(ByVal Diez As String) As String
            Dim Suma As Integer = 0
            For i As Integer = 0 To 9
                Suma += (AscW(Diez(i)) - AscW("0"c)) * Pesos(i)
            Next
            Dim d As Integer = 11 - (Suma Mod 11)
            If d = 11 Then d = 0
            If d = 10 Then d = 1
            Return d.ToString
        End Function

        Private Function Parte(ByVal Inicio As Integer, ByVal Longitud As Integer) As String
            If pCuenta.Length <= Inicio Then Return String.Empty
            Return pCuenta.Substring(Inicio, Math.Min(Longitud, pCuenta.Length - Inicio))
        End Function

    End Class

End Namespace
