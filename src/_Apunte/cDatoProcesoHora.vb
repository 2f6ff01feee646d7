Namespace _Apunte

    ''' <summary>
    ''' The value of a time field.
    ''' </summary>
    Public Class cDatoProcesoHora
        Inherits cDatoProcesoFechaBase

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>The value in the user's format (system time zone).</summary>
        Public Overrides Function ToString() As String
            If IsNull Then Return String.Empty
            Return ToStringSoloHora(False)
        End Function

    End Class

End Namespace
