' Specializes the form result-function executor for editing a single form field, keeping the field
' control beside the container form and page. It handles open-form, open-page, change-tab and
' refresh-form functions itself and passes every other function type to the base executor. When a
' button runs a nested calculation, a fresh executor of this same type is built so the
' calculation's result functions keep the field context.
Imports _Comunes.cFuncMensajes
Imports System.Net.WebRequestMethods

Public Class cEjecutorDeFuncionesResultado_ParaEdicionDeCampoFormulario
    Inherits cEjecutorDeFuncionesResultado_ParaUsarEnFormularios

    Protected MiControl_Campoformulario As cControlCampoformulario
    Public Sub New(ControlFormulariocontenedor As cControlFormulario, Pagina As System.Web.UI.Page, ControlCampoformulario As cControlCampoformulario)
        MyBase.New(ControlFormulariocontenedor, Pagina)
        Me.MiControl_Campoformulario = ControlCampoformulario
    End Sub

    ''' <summary>
    ''' For the four handled types Continuar becomes False so the caller stops after this function,
    ''' and True is returned whatever the action reports. If an exception occurs, TrataError runs
    ''' and False is returned. Any other type returns the base result and Continuar unchanged.
    ''' </summary>
    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean

        Continuar = True
        Dim EjecutarSiguientes As Boolean = False
        aMensaje = String.Empty

        Try

            Select Case aFuncResultadoCalculo.TiPoFuncion
                Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ABRIR_FORMULARIO
                    EjecutarSiguientes = MyBase.pAccionOpenForm(aFuncResultadoCalculo, aMensaje)
                    Continuar = False
                Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ABRIR_PAGINA
                    EjecutarSiguientes = MyBase.pAccionOpenUrl(aFuncResultadoCalculo, aMensaje)
                    Continuar = False
                Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.CAMBIARTAB
                    EjecutarSiguientes = pAccionChangeTab(aFuncResultadoCalculo, aMensaje)
                    Continuar = False
                Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.REFRESCAR_FORMULARIO
                    EjecutarSiguientes = pAccionRefreshForm(aFuncResultadoCalculo, aMensaje)
                    Continuar = False

                Case Else
                    Return MyBase.EjecutarFuncionResultado(aFuncResultadoCalculo, Continuar, aMensaje)


            End Select


        Catch ex As Exception
            Me.TrataError(ex, "EjecutarFuncionResultado")
            Return False
        End Try


        Return True


    End Function

    ''' <summary>
    ''' Builds the executor with the same container, page and field, so functions produced by the
    ''' calculation are dispatched through this override and not the base one.
    ''' </summary>
    Protected Overrides Function pAccionExecButton_EjecutarCalculo(Calc As _Apunte.cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean

        Dim MiEjecutorF As New cEjecutorDeFuncionesResultado_ParaEdicionDeCampoFormulario(MiControlFormularioContenedor, MiPagina, MiControl_Campoformulario)

        Return MiEjecutorF.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)

    End Function

End Class
