Namespace _Apunte

    ''' <summary>
    ''' The value of a combo field: the key of the chosen option (several keys joined by ";" in a
    ''' multiple combo), or an object a selector put there (a cCliente).
    ''' </summary>
    Public Class cDatoProcesoCombo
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

        ''' <summary>The text of the chosen option (the key when the data type has no such option).</summary>
        Public Overrides Function ToString() As String
            If IsNull Then Return String.Empty
            If TypeOf ObjValor Is cCliente Then Return CType(ObjValor, cCliente).RazonSocial
            Dim T As cCatalogFormularioTipoDatos = If(pCampo Is Nothing, Nothing, pCampo.Tipo(False))
            If T Is Nothing Then Return ObjValor.ToString
            Dim Texto As String = T.ObtenerTextoItemXValor(ObjValor)
            Return If(_Comunes.cUtilCadena.IsNull(Texto), ObjValor.ToString, Texto)
        End Function

    End Class

End Namespace
