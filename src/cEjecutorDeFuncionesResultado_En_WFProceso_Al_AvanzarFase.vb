' Runs calculation result actions while a workflow process advances a phase, turning URL actions
' into either a pending redirect or a popup script, and collecting user messages. URL actions set
' URL2Redirect and IdAgenda2Redirect, or append a window.open call to a session entry keyed by the
' agenda's id. The caller then reads RedireccionarAOtraPagina and MensajeDeInformacionAlUsuario.
' Other action types go to the base executor, and button calculations run through a fresh executor
' of this same type.
Imports _Comunes.cUtilAl
Imports _Apunte.cAccionResultadoCalculo
Imports _Apunte.cFuncionesCommomResultado
Imports System.Web

Public Class cEjecutorDeFuncionesResultado_En_WFProceso_Al_AvanzarFase
    Inherits cEjecutorDeFuncionesResultado_Para_Usar_En_Web

    ''' <summary>
    ''' Agenda whose IdAgenda keys the session script entry; it is also handed on to nested
    ''' executors.
    ''' </summary>
    Public MiAgenda As _Apunte.cAgenda = Nothing
    Public IndAbiertoEnNuevaVentana As Boolean

    Public ReadOnly Property RedireccionarAOtraPagina() As Boolean
        Get
            ' True once a URL has been recorded as the redirect.
            Return Not _Comunes.cUtilCadena.IsNull(URL2Redirect)
        End Get
    End Property

    Private _mensajeAlUsuario As String = String.Empty
    ''' <summary>
    ''' Cadena de texto con lo que queremos informarle al usuario
    ''' </summary>
    Public Property MensajeDeInformacionAlUsuario As String
        Get
            Return _mensajeAlUsuario
        End Get
        Set(ByVal value As String)
            _mensajeAlUsuario = value
        End Set
    End Property

    Public URL2Redirect As String = String.Empty
    Public IdAgenda2Redirect As String = String.Empty

    ''' <summary>
    ''' Passes Nothing as the base's third argument.
    ''' </summary>
    Public Sub New(ByVal acom As _Apunte.cComunArea, ByVal Pagina As System.Web.UI.Page, ByVal aAgenda As _Apunte.cAgenda, ByVal aIndAbiertoEnNuevaVentana As Boolean)
        MyBase.New(acom, Pagina, Nothing)
        MiAgenda = aAgenda
        IndAbiertoEnNuevaVentana = aIndAbiertoEnNuevaVentana
    End Sub

    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo,
                                                       ByRef Continuar As Boolean,
                                                       ByRef aMensaje As String) As Boolean
        Continuar = True
        Dim _isCalculoURL As Boolean = False
        aMensaje = ""

        ' Every handled branch leaves Continuar True and returns True; only the base fallback can
        ' report otherwise.
        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.AccionExecUrl
                pAccionExecUrl(aFuncResultadoCalculo, aMensaje)
                Continuar = True
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.AccionExecDirecturl, _Apunte.cAccionResultadoCalculo.eTipoFuncion.AccionExecDirecturl_Desdetarea
                Dim _Url As String = cUtil_ElemtForm.CalculoElementodisenoResultado2Url(aFuncResultadoCalculo)

                If _Url <> "" Then
                    Dim indDirecto As Boolean = False

                    ' A URL opens in a new window when a redirect is already pending or
                    ' Parametro(1) is "1". For example, a first direct URL with Parametro(1) "0"
                    ' becomes the redirect and a second one becomes a popup, so the first redirect
                    ' is kept.
                    If Not _Comunes.cUtilCadena.IsNull(Me.URL2Redirect) Then
                        indDirecto = True
                    End If

                    If aFuncResultadoCalculo.Parametro(1) = "1" Then
                        indDirecto = True
                    End If

                    If indDirecto Then
                        '..procedemos a abrir en otra pestaña, la página. Para ello necesitaremos crear credencial, puesto que la pag en teoria 
                        '	tendra que recuperar datos 
                        Me.MiCom.CrearCredencial(_Url, "")

                        ' The script is appended to whatever the session entry already holds, so
                        ' several popups can accumulate for one agenda.
                        MiPagina.Session("UltimoMensaje" & MiAgenda.IdAgenda) &= " window.open('" & _Url & "','','" & _
                                                "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1" & _
                                                ",width=1000,height=800'); "
                        Continuar = True
                    Else
                        ' When the page was not opened in a new window, "&navigate=1" is appended
                        ' before the credential is created.
                        _Url &= IIf(Me.IndAbiertoEnNuevaVentana, "", "&navigate=1")

                        Me.MiCom.CrearCredencial(_Url, "")

                        Me.URL2Redirect = _Url
                        ' The agenda to redirect to comes from Parametro(0) and is set only for
                        ' the from-task type.
                        If aFuncResultadoCalculo.TiPoFuncion = eTipoFuncion.AccionExecDirecturl_Desdetarea And _Comunes.cUtilCadena.IsNull(aMensaje) Then
                            Me.IdAgenda2Redirect = aFuncResultadoCalculo.Parametro(0)
                        End If
                        Continuar = True
                        Return True
                    End If
                Else
                    'No ha rescatado ninguna URL del cálculo así que la ejecución no realiza nada
                End If
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.MensajeAlUsuario
                ' Messages are concatenated with a leading space after translation through
                ' GetWord.
                Me.MensajeDeInformacionAlUsuario &= " " & MiCom.GetWord(aFuncResultadoCalculo.Parametro(0))
                Continuar = True
            Case Else
                Return MyBase.EjecutarFuncionResultado(aFuncResultadoCalculo, Continuar, aMensaje)
        End Select

        Return True
    End Function


    Protected Overloads Overrides Function pAccionExecButton_EjecutarCalculo(ByVal Calc As _Apunte.cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
        ' Nested calculations run in a new executor that shares the communication object, page,
        ' agenda and window flag; its redirect and message fields belong to that new instance.
        Dim miej As New cEjecutorDeFuncionesResultado_En_WFProceso_Al_AvanzarFase(Me.MiCom, Me.MiPagina, Me.MiAgenda, Me.IndAbiertoEnNuevaVentana)
        Return miej.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)
    End Function
End Class
