Imports _Apunte
Imports _Comunes

''' <summary>
''' Design element that embeds another form inside MyDiv. A calculation rebuilds or refreshes that
''' form whenever it runs.
''' </summary>
Public Class cControlElementoSubformulario
    Inherits cControlElementoDisenioAvanzado

    Public MyControlSubformulario As cControlFormulario
    '''<resumen>
    ''' Conserva el SLValue que tenia el SubFormulario en la anterior llamada a "Calculo2ControlFormulario". 
    ''' Esto sirve para avisar a quien quiera que se haya producido un cambio de modo.
    '''</resumen>
    Protected AntSLvalue As Boolean = False

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="Pag"></param>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            ' This replaces the whole class. It includes the nesting level, so a second-level
            ' subform with CssClass "x" gets " PWFondoSubFormulario 2 x".
            MyDiv.Attributes("class") = " PWFondoSubFormulario " & NivelDeAnidamiento.ToString & IIf(cUtilCadena.IsNotNull(ElementoDiseno.CssClass_Actual), " " & ElementoDiseno.CssClass_Actual, String.Empty)
            ' The ID prefix plus the unique name keeps nested subform containers from sharing an
            ' ID.
            MyDiv.ID = "SUBFORM_" & NombreControlUnico
            Ctrl.Controls.Add(MyDiv)
            CambiarModoVisible(EsVisible)
        Catch ex As Exception
            ' Exceptions recognised as ViewState ones get no extra context.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoSubformulario.AddControls[" & Me.NombreControl & "]")
            End If
        End Try
    End Sub

    '''<resumen>
    ''' Le indica que nivel de anidamiento, en caso de que sea un subformulario dentro de un subformulario, tiene el subformulario del control actual.
    ''' Cuando no es un subformulario dentro de un subformulario devuelve 1.
    ''' </resumen>
    Public ReadOnly Property NivelDeAnidamiento As Integer
        Get
            If MiControlFormularioContenedor Is Nothing Then
                'Sin formulario contenedor se entiende que es el elemento origen del subformulario (primer nivel)
                Return 1
            Else
                ' Level is the containing subform's level plus one. A subform inside a top-level
                ' subform is 1 + 1 = 2.
                If MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor IsNot Nothing Then
                    Return MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor.NivelDeAnidamiento + 1
                Else
                    Return 1
                End If
            End If
        End Get
    End Property
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        'para asegurarme que no se me quede ningun control con el mismo nombre
        MyDiv.Controls.Clear()
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        If pElementoDiseno.Calculo_Onload IsNot Nothing Then
            Dim C As cCalculo_ParaDefinirUnSubformulario = pElementoDiseno.Calculo_Onload
            If C Is Nothing Then Exit Sub
            ' A blank calculation leaves MyDiv with no subform and without the " empty " class.
            If C.StrCalculo.Trim <> "" Then
                'INCRUSTAR UN FORMULARIO DENTRO DE OTRO
                MyControlSubformulario = Calculo2ControlFormulario(False)
                If MyControlSubformulario IsNot Nothing Then
                    MyDiv.Controls.Add(MyControlSubformulario)
                Else
                    ' The " empty " marker is removed again in ActualizarCampoXCalculo once a form
                    ' is returned.
                    MyDiv.Attributes("class") &= " empty "
                End If
            End If
        End If
        CambiarModoVisible(EsVisible)
    End Sub

    '''<resumen>
    '''Aquí se trata el problema de la generación de los subformularios.
    '''Para caso en que sea SLValue=True y el contenedor devuelva un control diferente, se induce un cambio de modo (se reconstruye el subformulario)
    '''Queda contemplada la generación del subformulario desde el OnLoad
    '''</resumen>
    Protected Function Calculo2ControlFormulario(ByVal RefrescoXCalculo As Boolean) As cControlFormulario
        Try
            Dim Cal As _Apunte.cCalculo_ParaDefinirUnSubformulario = pElementoDisenoSubformulario.CalculoSubformulario
            If Cal Is Nothing Then Return Nothing

            Dim CodigoXML As String = String.Empty
            If TypeOf (MiFormulario) Is cCatalogFormulario_Proceso Then
                Cal.ActualizarResultadoCalculo(Nothing, CType(MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, MiFormulario, CodigoXML, CDebugItem.eTipoCodigo.CalculoFormularioAdHoc, pElementoDiseno.TrazaParaDebug & "[ On Load ]")
            Else
                Cal.ActualizarResultadoCalculo(Nothing, Nothing, MiFormulario, CodigoXML, CDebugItem.eTipoCodigo.CalculoFormularioAdHoc, pElementoDiseno.TrazaParaDebug & "[ On Load ]")
            End If

            If TypeOf Cal.Resultado IsNot cCalculoFormularioResultadoSubformulario Then Return Nothing
            Dim Res As cCalculoFormularioResultadoSubformulario = Cal.Resultado
            Dim Id1 As String = Res.NbFormulario
            Dim Id2 As String = Res.IdValue
            Dim Id3 As String = Res.SLValue
            Dim Id4 As String = Res.PadreIDValue

            ' A read-only page forces the subform read-only, whatever the calculation returned.
            Me.pElementoDisenoSubformulario.SLValue = IIf(pSoloLectura, True, Res.SLValue)

            Dim ProduceModoDeEdicion As Boolean = False
            ' ActualizaFormularioIncrustado can itself set ProduceModoDeEdicion through the ByRef
            ' argument.
            If pElementoDisenoSubformulario.ActualizaFormularioIncrustado(ProduceModoDeEdicion) Is Nothing Then Return Nothing
            ' Going from editable to read-only forces a rebuild. Going the other way does not
            ' trigger one by this test.
            If Not ProduceModoDeEdicion AndAlso Not AntSLvalue And pElementoDisenoSubformulario.SLValue Then
                ProduceModoDeEdicion = True
            End If
            ' Outside a mode change or initial build, the existing instance is refreshed in place.
            ' ActualizarCampoXCalculo then sees the same reference and leaves MyDiv alone.
            If ProduceModoDeEdicion Or Not RefrescoXCalculo Or MyControlSubformulario Is Nothing Then ' <-- xa lo recargo
                MyControlSubformulario = cUtilForm.CrearControlFormulario_(pElementoDisenoSubformulario.FormularioIncrustado, MyDiv, pPag, pElementoDisenoSubformulario.SLValue, "DivcontrolformularioSub" & NombreControlUnico, MiControlFormularioContenedor.Ref2HiddenControlTouch, False, False, False, False, Me, Nothing)
                DimensionarControl()
                ' SLValue is remembered only after a rebuild, so the next mode change is measured
                ' against the mode actually built.
                AntSLvalue = pElementoDisenoSubformulario.SLValue
            Else
                ' Only reached when a control was built before; it is refreshed in place.
                MyControlSubformulario.SetSoloLectura = Me.pElementoDisenoSubformulario.SLValue
                MyControlSubformulario.ReConstruirControl(False, True, True)
                Dim melvemex As Integer = 1
            End If
            Return MyControlSubformulario
        Catch ex As Exception
            ' Errors end up as a page alert and a Nothing result, never as an exception to the
            ' caller.
            cUtilMisc.MensajeAlert(ex, MiCom, "Cargarformulario", cApunteGen.eTiposDeAlert.Danger, pPag, "MyBody")
            Return Nothing
        End Try
    End Function

    Protected ReadOnly Property pElementoDisenoSubformulario As cCatalogFormularioElementoDiseno_SubFormulario
        Get
            Try
                ' Any element that is not a subform design element yields Nothing instead of a
                ' cast exception.
                Return CType(pElementoDiseno, cCatalogFormularioElementoDiseno_SubFormulario)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property SLValue As Boolean
        Get
            Try
                Return pElementoDisenoSubformulario.SLValue
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    '''<resumen>
    '''Aquí se sustituye en el Div contenedor el control de formulario anterior por el que devuelve el cálculo
    '''</resumen>
    Public Overrides Function ActualizarCampoXCalculo() As Boolean
        Try
            Dim CtrlAnterior As System.Web.UI.Control = MyControlSubformulario

            Dim NuevoControlSubFormulario As cControlFormulario = Calculo2ControlFormulario(True)

            ' Reference comparison: the same instance means it was refreshed in place and needs no
            ' swap.
            If Not NuevoControlSubFormulario Is CtrlAnterior Then
                If Not CtrlAnterior Is Nothing Then
                    MyDiv.Controls.Remove(CtrlAnterior)
                End If
                If NuevoControlSubFormulario Is Nothing Then
                    MyDiv.Attributes("class") &= " empty "
                Else
                    ' Replace strips every " empty " occurrence, even if it was appended more than
                    ' once.
                    MyDiv.Attributes("class") = MyDiv.Attributes("class").Replace(" empty ", String.Empty)
                    MyDiv.Controls.Add(NuevoControlSubFormulario)
                End If
            End If
            Return True
        Catch ex As Exception
            cUtilMisc.MensajeAlert(ex, MiCom, "ActualizarCampoXCalculo", cApunteGen.eTiposDeAlert.Danger, pPag, "MyBody")
            Return False
        End Try
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        If MyControlSubformulario Is Nothing Then
            Return MyBase.ControlCalculo_JsParaAjax()
        ElseIf MyControlSubformulario.Formulario Is Nothing Then
            Return MyBase.ControlCalculo_JsParaAjax()
        ElseIf MyControlSubformulario.Formulario.EstadoDecarga <= cCatalogFormulario.eEstadoDeCarga.VENTANA0 Then
            Return MyBase.ControlCalculo_JsParaAjax()
        Else
            'NO SE PUEDE PONER ENTRE COMENTARIOS <![CDATA[  ]]> PARA PODER LANZAR JS/jQuery :-(
            Dim Js As String = "GetForm[SUSTITUIR_X_NOMBRECONTROL]".Replace("[SUSTITUIR_X_NOMBRECONTROL]", MyControlSubformulario.NombreControl)
            ' For NombreControl "F1" this calls GetFormF1 only if it is defined, and pushes its
            ' result into Bloque.Formulario.subform.
            Js = "if(typeof " & Js & "==='function') { var cSubF=" & Js & "(null); if(cSubF){ Bloque.Formulario.subform.push(cSubF);} }" & vbCrLf
            Return Js
        End If
    End Function
End Class
