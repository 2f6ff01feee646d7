Namespace _Apunte

    ''' <summary>
    ''' The value of a diagram field: the form's column keeps the id of the diagram (WF_DIAGRAMA);
    ''' the control puts the diagram (cDiagrama) itself in ObjValor when it makes a new one.
    ''' </summary>
    Public Class cDatoProcesoDiagrama
        Inherits cDatoProceso

        Private pDiagrama As cDiagrama

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>
        ''' The diagram: the one in ObjValor, or the one whose id it holds (read once); Nothing
        ''' while the field has none.
        ''' </summary>
        Public ReadOnly Property Diagrama As cDiagrama
            Get
                If TypeOf ObjValor Is cDiagrama Then Return CType(ObjValor, cDiagrama)
                If SinValor() Then Return Nothing
                If pDiagrama Is Nothing OrElse pDiagrama.Id <> ObjValor.ToString Then
                    Dim D As New cDiagrama(MiCom)
                    pDiagrama = If(D.LoadXId(ObjValor.ToString), D, Nothing)
                End If
                Return pDiagrama
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim D As cDiagrama = Diagrama
            If D Is Nothing Then Return String.Empty
            Return D.Id
        End Function

    End Class

End Namespace
