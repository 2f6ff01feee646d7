Namespace _Apunte

    ''' <summary>
    ''' The form of a rule, loaded for the rule: its definition gives the fields the conditions
    ''' name and the controls the rule's editor shows to enter values; loaded with a record, its
    ''' data are what a rule's execution evaluates.
    ''' </summary>
    Public Class cReglaFormularioParaCampo
        Inherits cCatalogFormulario

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

    End Class

End Namespace
