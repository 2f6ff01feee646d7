Namespace _Apunte

    ''' <summary>
    ''' A field that holds an employee (his contract), chosen by searching his name.
    ''' </summary>
    Public Class cCatalogProcesoCampo_Empleado
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The employees whose name contains aTexto: active ones unless property inactivos, of the
        ''' contracts of property contratos when it has them, at most property maxregistros (50).
        ''' </summary>
        Public Function BuscarEmpleados(ByVal aTexto As String) As Collection
            Return cEmpleado.EmpleadosXTextoBusqueda(MiCom, If(aTexto, String.Empty),
                                                     pPropiedadesAvanzadas.ItemValueBool("inactivos", False),
                                                     pPropiedadesAvanzadas.ItemValueSTR("contratos", String.Empty),
                                                     pPropiedadesAvanzadas.ItemValueInt("maxregistros", 50),
                                                     pPropiedadesAvanzadas.ItemValueSTR("modo", String.Empty))
        End Function

    End Class

End Namespace
