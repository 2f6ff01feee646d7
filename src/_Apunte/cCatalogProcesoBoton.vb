Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A button of the process page (WF_CATALOGBOTON): its kind (eCatalogProceso or one of the
    ''' process), text and visibility, the calculation that validates it (it may refuse or ask
    ''' for a confirmation) and the one that gives the actions it runs.
    ''' </summary>
    Public Class cCatalogProcesoBoton
        Inherits cClaseBaseConCCom

        Private ReadOnly pFila As DataRow
        Private ReadOnly pCatalogProceso As cCatalogProceso

        Public Sub New(ByVal aCom As cComunArea, ByVal aCatalogProceso As cCatalogProceso, ByVal aFila As DataRow)
            MyBase.New(aCom)
            pCatalogProceso = aCatalogProceso
            pFila = aFila
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "id")
            End Get
        End Property

        Public ReadOnly Property IdTipo As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "idtipo", 0)
            End Get
        End Property

        ''' <summary>The phase it belongs to (empty: every phase).</summary>
        Public ReadOnly Property IdFase As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "idfase")
            End Get
        End Property

        Public ReadOnly Property Texto As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombre")
            End Get
        End Property

        Public ReadOnly Property Orden As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "orden", 0)
            End Get
        End Property

        Public ReadOnly Property Visible As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "visible", True)
            End Get
        End Property

        Private Function Traza(ByVal aQue As String) As String
            Return "[BOTON " & Id & "] " & Texto & " [ " & aQue & " ]"
        End Function

        ''' <summary>
        ''' Runs the validation of the button for activity aAgenda and form aFormulario (Nothing
        ''' when the button has none); its ResultadoValidacion says whether to go on.
        ''' </summary>
        Public Function EjecutarCalculo_ValidarAccion(ByVal aAgenda As cAgenda, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As cCalculo_ValidacionDeEtiqueta
            Dim Texto As String = cCatalogComponentePlan.Texto(pFila, "calculo_validar")
            If _Comunes.cUtilCadena.IsNull(Texto) Then Return Nothing
            Dim C As New cCalculo_ValidacionDeEtiqueta(MiCom, Texto)
            C.ActualizarResultadoCalculo(aAgenda, pCatalogProceso, aFormulario, aMensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, Traza("Validar"))
            Return C
        End Function

        ''' <summary>
        ''' Runs the action of the button: its calculation, whose result functions the caller
        ''' runs (none when the button has no calculation).
        ''' </summary>
        Public Function EvaluarYEjecutaraccion(ByVal aAgenda As cAgenda, ByVal aFormulario As cCatalogFormulario, ByRef aMensaje As String) As cCalculo_ConFuncionesComoResultados
            Dim C As New cCalculo_ConFuncionesComoResultados(MiCom, cCatalogComponentePlan.Texto(pFila, "calculo_accion"))
            C.ActualizarResultadoCalculo(aAgenda, pCatalogProceso, aFormulario, aMensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, Traza("Accion"))
            Return C
        End Function

    End Class

End Namespace
