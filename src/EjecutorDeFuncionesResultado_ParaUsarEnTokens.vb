' Runs the actions produced by a result calculation in a web page that is reached through a token.
' Each action type is sent to a token-aware handler, to the base web executor, or is skipped with
' success. The token stored at construction is passed to the URL, agenda, upload and form
' handlers. It also decides whether the repository may be opened. Nested button calculations get a
' new executor with the same area, page and token, so the same dispatch rules apply to them.
Imports System.Web.UI

Imports _Apunte


Public Class cEjecutorDeFuncionesResultado_ParaUsarEnTokens
    Inherits cEjecutorDeFuncionesResultado_Para_Usar_En_Web

    ''' <summary>
    ''' Set once in the constructor and read by every token-aware branch; the OpenRepositorio branch
    ''' reads its AccesoCompleto, so a token must be supplied.
    ''' </summary>
    Protected MiToken As _Apunte.cToken = Nothing

    Public Sub New(ByVal acom As cComunArea, ByVal Pagina As Page, ByVal Tk As cToken)
        ' The base receives Nothing as its third argument; the token is kept locally instead.
        MyBase.New(acom, Pagina, Nothing)
        MiToken = Tk
    End Sub

    ''' <summary>
    ''' Continuar starts True, and most branches set it False to stop further actions. OpenReport
    ''' lets its handler decide. Types handed to the base leave it to the base. Types returned early
    ''' keep it True.
    ''' </summary>
    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean
        Continuar = True
        Dim aResultado As Boolean = False
        aMensaje = String.Empty

        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case cAccionResultadoCalculo.eTipoFuncion.OpenAgenda
                aResultado = pAccionOpenAgenda(aFuncResultadoCalculo, aMensaje, MiToken)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.UploadOpenPreview
                aResultado = pAccionUploadOpenPreview(aFuncResultadoCalculo, aMensaje, MiToken)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.OpenForm
                aResultado = pAccionOpenForm_Para_ToKen(aFuncResultadoCalculo, aMensaje)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.OpenReport
                aResultado = pAccionOpenReport(aFuncResultadoCalculo, aMensaje, True, Continuar)
            Case cAccionResultadoCalculo.eTipoFuncion.ExeMacro
                aResultado = pAccionExeMacro(aFuncResultadoCalculo, aMensaje, Nothing)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.OpenUrl
                aResultado = pAccionOpenUrl(aFuncResultadoCalculo, aMensaje, MiToken)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.Url
                aResultado = pAccionUrl(aFuncResultadoCalculo, aMensaje, MiToken)
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.Info
                aResultado = pAccionInfo_Para_ToKen(aFuncResultadoCalculo, aMensaje)
                Continuar = False
            ' This value counts as success without doing anything and stops further actions.
            Case 999
                aResultado = True
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.Refrescar, cAccionResultadoCalculo.eTipoFuncion.ExecButton, cAccionResultadoCalculo.eTipoFuncion.SetValor, cAccionResultadoCalculo.eTipoFuncion.CerrarFormulario, cAccionResultadoCalculo.eTipoFuncion.Descargar, cAccionResultadoCalculo.eTipoFuncion.Imprimir, cAccionResultadoCalculo.eTipoFuncion.Alert, cAccionResultadoCalculo.eTipoFuncion.EnviarMail, cAccionResultadoCalculo.eTipoFuncion.ExportarExcel, cAccionResultadoCalculo.eTipoFuncion.Navegar, cAccionResultadoCalculo.eTipoFuncion.Confirmar
                aResultado = MyBase.EjecutarFuncionResultado(aFuncResultadoCalculo, Continuar, aMensaje)
            Case cAccionResultadoCalculo.eTipoFuncion.OpenRepositorio
                ' Without full access, aResultado stays False, so the call reports failure and
                ' still stops.
                If MiToken.AccesoCompleto Then
                    aResultado = pAccionOpenRepositorio(aFuncResultadoCalculo, aMensaje, False)
                End If
                Continuar = False
            ' These types, and any unlisted one, return True at once with Continuar still True, so
            ' later actions keep running.
            Case cAccionResultadoCalculo.eTipoFuncion.Guardar, cAccionResultadoCalculo.eTipoFuncion.Copiar, cAccionResultadoCalculo.eTipoFuncion.Borrar, cAccionResultadoCalculo.eTipoFuncion.Nuevo
                Return True
            Case Else
                Return True
        End Select

        Return aResultado
    End Function

    ''' <summary>
    ''' Forms open through the same URL helper used for links, carrying the token.
    ''' </summary>
    Protected Overridable Function pAccionOpenForm_Para_ToKen(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Return pAUX_AccionOpenUrl(aFuncResultadoCalculo, MensajeError, MiToken)
    End Function

    Private Function pAccionInfo_Para_ToKen(ByVal aFuncResultadoCalculo As cAccionResultadoCalculo, ByVal Mensaje As String) As Boolean
        ' The first parameter is saved in session under UltimoMensaje for the info page to read.
        ' The redirect with True ends the response, so the Return is normally not reached.
        MiPagina.Session("UltimoMensaje") = aFuncResultadoCalculo.Parametro(0, Nothing)
        MiPagina.Response.Redirect("./WFinfo.aspx?abandon=1", True)
        Return True
    End Function

    Protected Overrides Function pAccionExecButton_EjecutarCalculo(ByVal Calc As cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
        ' A fresh token executor runs the button's own actions, so they follow the same rules as
        ' the outer ones.
        Dim aEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnTokens(Me.MiCom, MiPagina, MiToken)
        Return aEjecutor.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)
    End Function
End Class


''' <summary>
''' Builds a web executor for calendar events that keeps all behaviour of the base class and passes
''' Nothing as its third argument.
''' </summary>
Public Class cEjecutorDeFuncionesResultado_ParaUsarEnEventosDeCalendario
    Inherits cEjecutorDeFuncionesResultado_Para_Usar_En_Web

    Public Sub New(ByVal acom As cComunArea, ByVal Pagina As Page, ByVal Tk As cToken)
        MyBase.New(acom, Pagina, Nothing)
    End Sub
End Class
