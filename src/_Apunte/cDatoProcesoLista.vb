Namespace _Apunte

    ''' <summary>
    ''' The value of a list field: the keys of the checked options, joined by ";".
    ''' </summary>
    Public Class cDatoProcesoLista
        Inherits cDatoProceso

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>Whether the field has no value.</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return SinValor()
            End Get
        End Property

    End Class

End Namespace
