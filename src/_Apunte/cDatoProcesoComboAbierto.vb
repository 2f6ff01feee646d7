Namespace _Apunte

    ''' <summary>
    ''' The value of an open combo: an option of the list, or a text the user typed that is not
    ''' in it yet (ValorEstablecido), added to the list when the form is saved.
    ''' </summary>
    Public Class cDatoProcesoComboAbierto
        Inherits cDatoProcesoCombo

        Private pValorEstablecido As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>The text the user typed for a new option (empty: none).</summary>
        Public Property ValorEstablecido As String
            Get
                Return pValorEstablecido
            End Get
            Set(ByVal value As String)
                pValorEstablecido = If(value, String.Empty).Trim
            End Set
        End Property

        Public ReadOnly Property HayUnValorEstablecido As Boolean
            Get
                Return pValorEstablecido <> String.Empty
            End Get
        End Property

        Public Overrides Function ToString() As String
            If HayUnValorEstablecido AndAlso IsNull Then Return pValorEstablecido
            Return MyBase.ToString()
        End Function

    End Class

End Namespace
