Namespace _Apunte

    ''' <summary>
    ''' Converts the sizes and positions kept in the form catalog into pixels. The catalog keeps
    ''' them in design units; CONFIG_SIZECONVERSION_ANCHO and CONFIG_SIZECONVERSION_ALTO give the
    ''' pixels of one unit (1 when not set, so the catalog then holds pixels), and
    ''' CONFIG_SIZECONVERSION_FUENTE the pixels of one font point (4/3 by default).
    ''' </summary>
    Public Class ConvertDim

        Private Shared Function Factor(ByVal aCom As cComunArea, ByVal aClave As String, ByVal aDefecto As Double) As Double
            If aCom Is Nothing Then Return aDefecto
            Dim s As String = aCom.Get_ConfigValue2String(aClave, String.Empty)
            If String.IsNullOrEmpty(s) Then Return aDefecto
            Dim d As Double
            If Double.TryParse(s.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) AndAlso d > 0 Then Return d
            Return aDefecto
        End Function

        Private Shared Function Numero(ByVal aValor As Object) As Double
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return 0
            If TypeOf aValor Is String Then Return Val(CStr(aValor).Replace(",", "."))
            Return CDbl(aValor)
        End Function

        Public Shared Function Ancho2Px(ByVal aAncho As Object, ByVal aCom As cComunArea) As Integer
            Return CInt(Math.Round(Numero(aAncho) * Factor(aCom, "CONFIG_SIZECONVERSION_ANCHO", 1)))
        End Function

        Public Shared Function Alto2Px(ByVal aAlto As Object, ByVal aCom As cComunArea) As Integer
            Return CInt(Math.Round(Numero(aAlto) * Factor(aCom, "CONFIG_SIZECONVERSION_ALTO", 1)))
        End Function

        Public Shared Function Fuente2Px(ByVal aPuntos As Double, ByVal aCom As cComunArea) As Integer
            Return CInt(Math.Round(aPuntos * Factor(aCom, "CONFIG_SIZECONVERSION_FUENTE", 4.0 / 3.0)))
        End Function

    End Class

End Namespace
