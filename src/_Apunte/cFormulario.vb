Namespace _Apunte

    ''' <summary>
    ''' Ids of the basic data types of wf_catalogtipodatos, for code that tests a field's data type
    ''' by its id. The basic types keep the id of their eTipoCampoformulario.
    ''' </summary>
    Public Class cFormulario

        Public Enum eTipoCampoFormulario
            bool = Global._Apunte.eTipoCampoformulario.Logico
        End Enum

    End Class

End Namespace
