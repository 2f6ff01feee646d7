Namespace _Apunte

    ''' <summary>
    ''' A form embedded in another: its on-load calculation names the form, the record, the
    ''' parent record and whether it is read-only (cCalculoFormularioResultadoSubformulario).
    ''' </summary>
    Public Class cCatalogFormularioElementoDiseno_SubFormulario
        Inherits cCatalogFormularioElementoDiseno

        Protected pFormularioIncrustado As cCatalogFormulario = Nothing
        Protected pSLValue As Boolean = False

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        Protected Overrides Function NuevoCalculoOnLoad(ByVal aTexto As String) As Object
            Return New cCalculo_ParaDefinirUnSubformulario(MiCom, aTexto)
        End Function

        Public ReadOnly Property CalculoSubformulario As cCalculo_ParaDefinirUnSubformulario
            Get
                Return TryCast(pCalculoOnLoad, cCalculo_ParaDefinirUnSubformulario)
            End Get
        End Property

        ''' <summary>
        ''' The embedded form, with its record loaded (after ActualizaFormularioIncrustado).
        ''' </summary>
        Public ReadOnly Property FormularioIncrustado As cCatalogFormulario
            Get
                Return pFormularioIncrustado
            End Get
        End Property

        ''' <summary>
        ''' Whether the embedded form is shown read-only.
        ''' </summary>
        Public Property SLValue As Boolean
            Get
                Return pSLValue
            End Get
            Set(ByVal value As Boolean)
                pSLValue = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the form and record that the last run of the calculation named. When they are
        ''' another form or record than the one loaded before, aCambio is set (the control then
        ''' builds the embedded form again). Nothing when the calculation named no form or it
        ''' could not be loaded.
        ''' </summary>
        Public Function ActualizaFormularioIncrustado(ByRef aCambio As Boolean) As cCatalogFormulario
            Dim Cal As cCalculo_ParaDefinirUnSubformulario = CalculoSubformulario
            If Cal Is Nothing Then Return Nothing
            Dim Res As cCalculoFormularioResultadoSubformulario = TryCast(Cal.Resultado, cCalculoFormularioResultadoSubformulario)
            If Res Is Nothing OrElse cUtilCadena.IsNull(Res.NbFormulario) Then Return Nothing
            If pFormularioIncrustado IsNot Nothing AndAlso String.Equals(pFormularioIncrustado.Nombre, Res.NbFormulario, StringComparison.OrdinalIgnoreCase) _
               AndAlso pFormularioIncrustado.IdRegistroDatos = If(Res.IdValue, String.Empty) AndAlso pFormularioIncrustado.IdRegistroDatosPadre = If(Res.PadreIDValue, String.Empty) Then
                pFormularioIncrustado.CargarDatosDelformularioXId(pFormularioIncrustado.IdRegistroDatos)
                Return pFormularioIncrustado
            End If
            Dim F As New cCatalogFormulario(MiCom)
            If Not F.LoadXNombre(Res.NbFormulario, Nothing, True, Not cUtilCadena.IsNull(Res.IdValue), Res.IdValue, Res.PadreIDValue) Then Return Nothing
            F.IdRegistroDatosPadre = If(Res.PadreIDValue, String.Empty)
            pFormularioIncrustado = F
            aCambio = True
            Return F
        End Function

    End Class

End Namespace
