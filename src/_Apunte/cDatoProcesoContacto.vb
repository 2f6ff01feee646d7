Namespace _Apunte

    ''' <summary>
    ''' The value of a contact selector: the contact's id, or the contact (cContacto) the
    ''' selector chose.
    ''' </summary>
    Public Class cDatoProcesoContacto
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
        ''' The chosen contact (Nothing when there is none or it does not exist).
        ''' </summary>
        Public Function Contacto() As Object
            If IsNull Then Return Nothing
            If TypeOf ObjValor Is cContacto Then Return ObjValor
            Dim C As New cContacto(MiCom.BaseDatos)
            If Not C.LoadXId(ObjValor.ToString) Then Return Nothing
            Return C
        End Function

        Public Overrides Function ToString() As String
            Dim C As Object = Contacto()
            If C Is Nothing Then Return String.Empty
            Return C.ToString
        End Function

    End Class

End Namespace
