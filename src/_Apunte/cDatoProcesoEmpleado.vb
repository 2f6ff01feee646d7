Namespace _Apunte

    ''' <summary>
    ''' The value of an employee selector: the employee's contract id, or the employee
    ''' (cEmpleadoBase) the selector chose.
    ''' </summary>
    Public Class cDatoProcesoEmpleado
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

        ''' <summary>
        ''' The chosen employee (Nothing when there is none or the contract does not exist).
        ''' </summary>
        Public ReadOnly Property Empleado As cEmpleadoBase
            Get
                If IsNull Then Return Nothing
                If TypeOf ObjValor Is cEmpleadoBase Then Return CType(ObjValor, cEmpleadoBase)
                Dim E As New cEmpleado(MiCom)
                If Not E.LoadXContrato(ObjValor.ToString) Then Return Nothing
                Return E
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim E As cEmpleadoBase = Empleado
            If E Is Nothing Then Return String.Empty
            Return E.NombreCompleto
        End Function

    End Class

End Namespace
