Namespace _Apunte

    ''' <summary>
    ''' An advanced field: a summary of a related record, edited in a form of its own that the
    ''' field opens (cDatoProcesoCampoAvanzado holds it).
    ''' </summary>
    Public Class cCatalogProcesoCampo_Avanzado
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' Size of the field's form, in design units (properties altoformulario and
        ''' anchoformulario).
        ''' </summary>
        Public ReadOnly Property AltoFormulario As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("altoformulario", 400)
            End Get
        End Property

        Public ReadOnly Property AnchoFormulario As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("anchoformulario", 600)
            End Get
        End Property

    End Class

End Namespace
