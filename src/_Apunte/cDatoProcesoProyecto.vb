Namespace _Apunte

    ''' <summary>
    ''' The value of a project selector: the project's id, or the project (cProyecto) the
    ''' selector chose.
    ''' </summary>
    Public Class cDatoProcesoProyecto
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
        ''' The chosen project (Nothing when there is none or it does not exist).
        ''' </summary>
        Public ReadOnly Property Proyecto As cProyecto
            Get
                If IsNull Then Return Nothing
                If TypeOf ObjValor Is cProyecto Then Return CType(ObjValor, cProyecto)
                Dim P As New cProyecto(MiCom)
                If Not P.LoadXId(ObjValor.ToString) Then Return Nothing
                Return P
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim P As cProyecto = Proyecto
            If P Is Nothing Then Return String.Empty
            Return P.Nombre
        End Function

    End Class

End Namespace
