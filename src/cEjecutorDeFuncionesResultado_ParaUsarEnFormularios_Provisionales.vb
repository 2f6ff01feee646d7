Imports System.Web.UI
Imports _PWResources.cVocabulario
Imports _Apunte
Imports _Comunes
''' <summary>
''' Clase que ejecuta las acciones resultado de calculo de un calculo del formulario
''' tiene metodos protegidos que se pueden redefinir para cada ejecucion dependiendo del formulario
''' desde donde se ejecute la accion, como el OPEN de formulario que se debe ejecutar de una manera en el FORMULARIO FIJO y de otra en el FORMULARIO TEMPORAL
'''   </summary>
''' <remarks>
''' Esta clase se usa para la ejecucion de las funciones resultado en FORMULARIOS Y QUE AFECTAN AL FORMULARIO COMO EL SELECT, CREACION AUTO DE DOCUMENTOS, ET C
''' Se diferencia de funciones ahora de cEjecutorDeFuncionesResultado generl que solo sirve para ejecutar cosas en base de datos
''' 
''' Esta clase se creó para ejecutar funciones desde el formulario temporal según se pone en página top/right para que el contenido se vea en formulario temporal pero la acciones las ejecute el formulario fijo
''' en vez de usar cEjecutorDeFuncionesResultado_ParaUsarEnFormularios que ejecuta en el formulario contenedor que sirve en el mismo formulario
''' </remarks>
Public Class cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Provisionales
    Inherits cEjecutorDeFuncionesResultado_ParaUsarEnFormularios

    Protected Const ERRORNOCONTEXT As String = "La acción [ACCION] no tiene aplicación en este contexto"
    ''' <summary>
    ''' This stays Nothing until the constructor sets it. Rebuild and modal open depend on it.
    ''' </summary>
    Protected MiControlformulariofijoReferencia As cControlFormulario = Nothing

    Public Sub New(ByVal ControlFormulariocontenedor As cControlFormulario, ByVal ControlFormularioFijoReferencia As cControlFormulario, Pagina As System.Web.UI.Page)
        MyBase.New(ControlFormulariocontenedor, Pagina)
        MiControlformulariofijoReferencia = ControlFormularioFijoReferencia
    End Sub

    Protected Function ErrNoContext(ByVal Accion As String) As String
        ' For example, Accion "changetab" gives "La acción changetab no tiene aplicación en este
        ' contexto".
        Dim msg As String = ERRORNOCONTEXT.Replace("[ACCION]", Accion)
        Return msg
    End Function
    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean
        ' The output values are reset first, so values left from an earlier call never leak into
        ' this result.
        Continuar = True
        Dim MiResultado As Boolean = False
        aMensaje = String.Empty
        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case cAccionResultadoCalculo.eTipoFuncion.OPENFORM
                MiResultado = MyBase.pAccionOpenForm(aFuncResultadoCalculo, aMensaje)

                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.UPDATEFORM
                MiResultado = pAccionUpdateForm(aFuncResultadoCalculo, aMensaje)

                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.REBUILDFORM
                MiResultado = pAccionRebuildForm(aFuncResultadoCalculo, aMensaje)

                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.REFRESHFORM
                MiResultado = pAccionRefreshForm(aFuncResultadoCalculo, aMensaje)

                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.EXECCALC
                MiResultado = pAccionExecCalc(aFuncResultadoCalculo, aMensaje)

                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.CHANGETAB
                ' CHANGETAB is not carried out from the pop-up. It only reports an info message.
                MiResultado = pAccionInfo(ErrNoContext("changetab"), aMensaje)
                Continuar = True
            ' Other action types go to the base executor, and its result and Continuar value are
            ' returned as they are.
            Case Else
                Return MyBase.EjecutarFuncionResultado(aFuncResultadoCalculo, Continuar, aMensaje)
        End Select

        ' Every case handled here returns True, even when its action returned False. Failures show
        ' only through aMensaje.
        Return True

    End Function

    'OPEN
    Public Overrides Function pAux_OpenFormEnModoModal(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, MiControlContenedor As cControlFormulario, Optional ByRef MensajeError As String = "") As Boolean

        'estamos en la ventana temp así que es el Contenedor, se cambia aquí MiControlFormularioContenedor por MiControlFormulariofijoreferencia,
        'que es el formulario padre del temp donde se pondrá el Top, es decir que el Open se hará para el fijo que se refresca como modal
        Return MyBase.pAux_OpenFormEnModoModal(aFuncResultadoCalculo, MiControlformulariofijoReferencia, MensajeError)
    End Function

    Protected Overrides Function pAccionRebuildForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        ' The rebuild runs on the fixed parent form behind the pop-up, not on the pop-up's own
        ' container, because the parent is the form that must show the result.
        MiControlformulariofijoReferencia.ReConstruirControl(False, True, True)

        ' This always returns True and leaves MensajeError unchanged.
        Return True
    End Function


    Protected Overrides Function pAccionRefreshForm(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Return MyBase.pAccionRefreshForm(aFuncResultadoCalculo, MensajeError)
    End Function
    Protected Overrides Function pAccionExecCalc(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Return MyBase.pAccionExecCalc(aFuncResultadoCalculo, MensajeError)
    End Function
    Protected Overrides Function pAccionExecButton_EjecutarCalculo(ByVal Calc As _Apunte.cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean

        ' A new executor of this same provisional type is used, so actions raised by the button's
        ' calculation also act on the fixed parent form.
        Dim aEMiEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Provisionales(MiControlFormularioContenedor, MiControlformulariofijoReferencia, MiPagina)

        Return aEMiEjecutor.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)

    End Function

End Class
