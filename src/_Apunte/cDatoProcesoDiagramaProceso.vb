Namespace _Apunte

    ''' <summary>
    ''' The value of a process diagram field: the diagram (JointJS JSON) the page drew.
    ''' </summary>
    Public Class cDatoProcesoDiagramaProceso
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

        Public ReadOnly Property HayDiagrama As Boolean
            Get
                Return Not IsNull
            End Get
        End Property

    End Class

End Namespace
