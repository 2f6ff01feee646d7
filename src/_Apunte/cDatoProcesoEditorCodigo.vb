Namespace _Apunte

    ''' <summary>
    ''' The value of a code field: the text of the script or query.
    ''' </summary>
    Public Class cDatoProcesoEditorCodigo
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
