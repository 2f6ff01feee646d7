Namespace _Apunte

    ''' <summary>
    ''' The value of a date and time field.
    ''' </summary>
    Public Class cDatoProcesoFechaHora
        Inherits cDatoProcesoFechaBase

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>The value in the user's format (system time zone).</summary>
        Public Overrides Function ToString() As String
            If IsNull Then Return String.Empty
            Return (ToStringSoloFecha(False) & " " & ToStringSoloHora(False)).Trim
        End Function

    End Class

End Namespace
