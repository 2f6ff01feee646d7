Namespace _Apunte

    ''' <summary>
    ''' The form of one row of a form field whose rows are edited in place, in the table.
    ''' </summary>
    Public Class cCatalogFormulario_ParaTabla
        Inherits cCatalogFormulario

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

    End Class

End Namespace
