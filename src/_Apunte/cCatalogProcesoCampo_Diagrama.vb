Namespace _Apunte

    ''' <summary>
    ''' A diagram (mind map) field: its style sheets and the default texts of its topics.
    ''' </summary>
    Public Class cCatalogProcesoCampo_Diagrama
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The style sheets the diagram loads (property cssfiles, separated by ";").
        ''' </summary>
        Public ReadOnly Property CssFiles As List(Of String)
            Get
                Dim Res As New List(Of String)
                For Each S As String In pPropiedadesAvanzadas.ItemValueSTR("cssfiles", String.Empty).Split(";"c)
                    If S.Trim <> String.Empty Then Res.Add(S.Trim)
                Next
                Return Res
            End Get
        End Property

        Public ReadOnly Property TemaCentral_X_Defecto As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("tema_central", "¬Tema central")
            End Get
        End Property

        Public ReadOnly Property TemaPrincipal_X_Defecto As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("tema_principal", "¬Tema principal")
            End Get
        End Property

        Public ReadOnly Property Tema_X_Defecto As String
            Get
                Return pPropiedadesAvanzadas.ItemValueSTR("tema", "¬Subtema")
            End Get
        End Property

    End Class

End Namespace
