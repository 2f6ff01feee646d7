' Runs the actions that a calculation returns (open a form, run a URL, change tab, update,
' rebuild, refresh, recalculate, close, press a button) against a form control on an ASP.NET page.
' It offers two paths. EjecutarFuncionResultadoAsincrona returns JavaScript text for the browser
' to run. EjecutarFuncionResultado acts directly on the server-side form controls. Both set a
' by-ref continuar flag that tells the caller whether later actions in the same list should still
' run. Several handlers read a first parameter that redirects the work to a parent form located by
' pEncontrarElControlFormularioPadre. ExecButton nests a fresh executor on the same container and
' guards against repeated keys through pControlRecursividadParaExecButton.
Imports _Comunes
Imports _Apunte
Imports System.Web.UI.HtmlControls

Public Class cEjecutorDeFuncionesResultado_ParaUsarEnFormularios
	Inherits cEjecutorDeFuncionesResultado_Para_Usar_En_Web


    ''' <summary>
    ''' The catalog form whose design elements, record ids, name and XML schema the handlers read.
    ''' Either constructor sets it, and MiEsquemaXML falls back to the base schema while it is
    ''' Nothing.
    ''' </summary>
    Public MiFormulario As _Apunte.cCatalogFormulario = Nothing
    ''' <summary>
    ''' No siempre sera asignado, si no hay un contenedor explicito = Nothing.
    ''' </summary>
    Public MiControlFormularioContenedor As cControlFormulario = Nothing


    ''' <summary>
    ''' Constructor used inside a rendered form control. It takes the common area from the control
    ''' and the form from its pFormulario, so ControlFormulariocontenedor must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal ControlFormulariocontenedor As cControlFormulario, _
                   ByVal Pagina As System.Web.UI.Page)
        MyBase.New(ControlFormulariocontenedor.MiCom, Pagina, Nothing)
        Me.MiControlFormularioContenedor = ControlFormulariocontenedor
        Me.MiFormulario = Me.MiControlFormularioContenedor.pFormulario
    End Sub

    ''' <summary>
    ''' Returns the form's own schema when a form is set, otherwise the schema the base executor
    ''' provides.
    ''' </summary>
    Public Overrides ReadOnly Property MiEsquemaXML() As _Apunte.cSys_EsquemaXMLBase
        Get
            If MiFormulario Is Nothing Then
                Return MyBase.MiEsquemaXML
            Else
                Return MiFormulario.MiEsquemaXML
            End If
        End Get
    End Property


    ''' <summary>
    ''' Constructor with no container control and no page. MiControlFormularioContenedor stays
    ''' Nothing, so the modal branches of the open-form handlers are skipped and the new-window path
    ''' is used instead.
    ''' </summary>
    Public Sub New(ByVal aCom As _Apunte.cComunArea, _
                   ByVal formulario As _Apunte.cCatalogFormulario)
        MyBase.New(aCom, Nothing, Nothing)
        Me.MiFormulario = formulario
    End Sub


    ''' <summary>
    ''' Script-producing path. Each action becomes JavaScript text, and continuar decides whether
    ''' the caller goes on to the next action. For example, a ChangeTab yields a click script with
    ''' continuar True, while an AbreFormulario yields its script and stops the chain.
    ''' </summary>
    Public Overrides Function EjecutarFuncionResultadoAsincrona(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, ByRef aMensaje As String, ByRef continuar As Boolean, ByVal url As String) As String
        Dim Res As String = String.Empty
        Dim Accion_Realizada = True
        aMensaje = String.Empty

        ' Types not listed here fall through to the base executor, which sets continuar itself.
        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.AbreFormulario
                Res = getJavascript_AccionOpenForm(aFuncResultadoCalculo, aMensaje)
                continuar = False
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ExecUrl

                Res = getJavascript_pAccionExecUrl(aFuncResultadoCalculo, aMensaje)

                continuar = True

            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ChangeTab
                Res = getJavascript_pAccionChangeTab(aFuncResultadoCalculo, aMensaje)

                continuar = True

            ' A recalculation produces no script on this path, but the following actions still
            ' run.
            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ReCalculaFormulario

                continuar = True

            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.RefreshForm,
                 _Apunte.cAccionResultadoCalculo.eTipoFuncion.RebuildForm,
                 _Apunte.cAccionResultadoCalculo.eTipoFuncion.CloseForm, _
                 _Apunte.cAccionResultadoCalculo.eTipoFuncion.ExecButton

                ' Ninguna de estas acciones las proceso
                ' ESTAS ACCIONES NO SE PUEDEN EJECUTAR AUTOMATICAMENTE EN UN PROCESO
                Res = String.Empty
                ' Stopping here means that actions queued after one of these four are never turned
                ' into script.
                continuar = False

            Case Else
                ' El resto de acciones las proceso
                Res = MyBase.EjecutarFuncionResultadoAsincrona(aFuncResultadoCalculo, aMensaje, continuar, url)

        End Select


        Return Res

    End Function


    ''' <summary>
    ''' Server-side path. Continuar starts as True and each branch overrides it. Handled types other
    ''' than ExecButton return True once their handler has run. ExecButton returns the button's own
    ''' result, and unlisted types return whatever the base executor returns.
    ''' </summary>
    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean
        Continuar = True
        Dim Accion_Realizada As Boolean = False

        aMensaje = String.Empty

        Select Case aFuncResultadoCalculo.TiPoFuncion

            Case cAccionResultadoCalculo.eTipoFuncion.AbreFormulario

                Accion_Realizada = pAccionOpenForm(aFuncResultadoCalculo, aMensaje)
                Continuar = False

            Case cAccionResultadoCalculo.eTipoFuncion.ExecUrl
                Accion_Realizada = pAccionExecUrl(aFuncResultadoCalculo, aMensaje)
                Continuar = True
            Case cAccionResultadoCalculo.eTipoFuncion.ACtualizaFormulario
                ' The chain continues only when the update handler reports success. With explicit
                ' validation, a save that leaves an error message stops the remaining actions.
                Accion_Realizada = pAccionUpdateForm(aFuncResultadoCalculo, aMensaje)

                Continuar = Accion_Realizada
            Case cAccionResultadoCalculo.eTipoFuncion.RebuildForm
                Accion_Realizada = pAccionRebuildForm(aFuncResultadoCalculo, aMensaje)

                ' Dado que va a producir un refresco se coloca a falso
                ' quiere decir que se va a cerrar la vonata
                Continuar = False
            Case cAccionResultadoCalculo.eTipoFuncion.RefreshForm
                Accion_Realizada = pAccionRefreshForm(aFuncResultadoCalculo, aMensaje)

                ' A refresh rebuilds the control as well, so the following actions are not run.
                Continuar = False

            Case cAccionResultadoCalculo.eTipoFuncion.ReCalculaFormulario
                Accion_Realizada = pAccionExecCalc(aFuncResultadoCalculo, aMensaje)
                Continuar = True

            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ChangeTab

                Accion_Realizada = pAccionChangeTab(aFuncResultadoCalculo, aMensaje)

                Continuar = True

            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.CloseForm

                Accion_Realizada = pAccionCloseForm(aFuncResultadoCalculo, aMensaje)

                Continuar = False

            Case _Apunte.cAccionResultadoCalculo.eTipoFuncion.ExecButton
                ' The same value drives both Continuar and the return value, so a failed or
                ' recursive button stops the chain.
                Dim valor = pAccionExecButton(aFuncResultadoCalculo, aMensaje)
                Continuar = valor
                Return valor
            Case Else
                Return MyBase.EjecutarFuncionResultado(aFuncResultadoCalculo, Continuar, aMensaje)
        End Select
        Return True
    End Function


    ''' <summary>
    ''' Parameters are field id, record id and parent record id. The click is handled here only when
    ''' the field is a design element of this form, the record id matches, and the parent id is
    ''' empty or also matches. Every other case, including MiFormulario being Nothing, goes to the
    ''' base implementation.
    ''' </summary>
    Protected Overrides Function pAccionExecButton(ByRef aResultadoAccion As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim IdCampo As String = aResultadoAccion.Parametro(0, Nothing)
        Dim IdRegistro As String = aResultadoAccion.Parametro(1, Nothing)
        Dim IdRegistroPadre As String = aResultadoAccion.Parametro(2, Nothing)

        If MiFormulario IsNot Nothing Then
            If MiFormulario.ElementosDiseno.Contains(IdCampo) AndAlso MiFormulario.IdRegistroDatos = IdRegistro AndAlso (cUtilCadena.IsNull(IdRegistroPadre) Or MiFormulario.IdRegistroDatosPadre = IdRegistroPadre) Then
                Dim objElementoDisenoformulario As _Apunte.cCatalogFormularioElementoDiseno
                objElementoDisenoformulario = CType(MiFormulario.ElementosDiseno(IdCampo), _Apunte.cCatalogFormularioElementoDiseno)
                Dim Calc As _Apunte.cCalculo_ConFuncionesComoResultados

                Calc = objElementoDisenoformulario.EjecutarInterna_EtiquetaClick(False, MensajeError)
                ' A label click that yields no calculation counts as success and executes nothing.
                If Calc Is Nothing Then
                    Return True
                End If
                ' Joining the three ids with "|" makes the same button on another record a
                ' distinct key. For example, field B1, record 10 and parent 5 give "B1|10|5".
                Dim IdExecButton As String = IdCampo & "|" & IdRegistro & "|" & IdRegistroPadre
                ' A key already present is reported as a recursive call with a translated message
                ' and returns False. Nothing in this class removes keys once they are added.
                If pControlRecursividadParaExecButton.Contains(IdExecButton) Then
                    MensajeError = MiCom.GetWord("¬Llamada recursiva a ExecButton", Nothing) & ":" & IdExecButton
                    Return False
                Else
                    pControlRecursividadParaExecButton.Add(IdExecButton)
                    Return pAccionExecButton_EjecutarCalculo(Calc, MensajeError)
                End If
            End If
        End If

        Return MyBase.pAccionExecButton(aResultadoAccion, MensajeError)
    End Function


    ''' <summary>
    ''' A modal open (fourth parameter "1", "2", "modal" or "modal2") that has a container cannot be
    ''' expressed as script. It returns a throw statement that aborts the client script at that
    ''' point. Any other open uses the new-window script.
    ''' </summary>
    Protected Overrides Function getJavascript_AccionOpenForm(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, ByRef aMensaje As String) As String
        If aFuncResultadoCalculo.Parametros.Length >= 4 AndAlso
            (aFuncResultadoCalculo.Parametros(3).Trim = "1" Or
             aFuncResultadoCalculo.Parametros(3).Trim = "2" Or
             aFuncResultadoCalculo.Parametros(3).Trim.ToLower = "modal" Or
             aFuncResultadoCalculo.Parametros(3).Trim.ToLower = "modal2") _
             AndAlso Me.MiControlFormularioContenedor IsNot Nothing Then

            Return " throw 'fin'; "
        End If

        Return pAUX_AccionOpenForm_NewWindow_JAVASCRIPT(aFuncResultadoCalculo, aMensaje, Nothing)


    End Function

    'Funcion de abrir formulario a traves de la llamada ajax
    Protected Overrides Function pAccionOpenForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        ' This uses the same modal test as the script version, but here the modal form is actually
        ' built on the server through the container. Fewer than four parameters, or no container,
        ' means a new window.
        If aFuncResultadoCalculo.Parametros.Length >= 4 AndAlso
            (aFuncResultadoCalculo.Parametros(3).Trim = "1" Or
             aFuncResultadoCalculo.Parametros(3).Trim = "2" Or
             aFuncResultadoCalculo.Parametros(3).Trim.ToLower = "modal" Or
             aFuncResultadoCalculo.Parametros(3).Trim.ToLower = "modal2") _
             AndAlso Me.MiControlFormularioContenedor IsNot Nothing Then

            Return pAux_OpenFormEnModoModal(aFuncResultadoCalculo, Me.MiControlFormularioContenedor, MensajeError)
        End If
        'Funcion de abrir formulario a traves de open window, sin llamadas ajax
        Return pAUX_AccionOpenForm_NewWindow(aFuncResultadoCalculo, MensajeError, Nothing)
    End Function

    ''' <summary>
    ''' A relative URL becomes a hidden zero-size iframe rendered to HTML and appended to the body
    ''' with jQuery. The markup is passed as a single-quoted JavaScript literal. Other URLs are
    ''' handed to the server-side base handler and the returned script is empty. Exceptions are
    ''' logged, copied to MensajeError, and leave the script empty.
    ''' </summary>
    Protected Function getJavascript_pAccionExecUrl(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef MensajeError As String) As String
        Dim script As String = String.Empty
        Try
            Dim url As String = aResultadoAccion.Parametro(0, Nothing).Trim

            If url.IndexOf("./") = 0 Or url.IndexOf("../") = 0 Then
                Dim ifrm As New HtmlGenericControl("iframe")
                ifrm.Attributes("src") = url
                ifrm.Style("width") = "0px"
                ifrm.Style("height") = "0px"
                ifrm.Style("display") = "none"
                Dim sw As New System.IO.StringWriter()
                ifrm.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
                Dim str = sw.ToString()
                script = " $('body').append(" & cUtilCadena.Str2JavascriptParametro(str, "'") & ");"
            Else
                MyBase.pAccionExecUrl(aResultadoAccion, MensajeError)
            End If
        Catch ex As Exception
            MensajeError = ex.Message
            MiCom.Log("EjecutarResultadoDeLaAccion:" & MensajeError, "ERROR", "", "")

        End Try
        Return script
    End Function


    ''' <summary>
    ''' Same relative-URL test as the script version, but the hidden iframe is added to MiPagina's
    ''' controls so it renders with the page. Exceptions are logged and return False.
    ''' </summary>
    Protected Overrides Function pAccionExecUrl(ByRef aResultadoAccion As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Try
            Dim url As String = aResultadoAccion.Parametro(0, Nothing).Trim

            If url.IndexOf("./") = 0 Or url.IndexOf("../") = 0 Then
                Dim ifrm As New HtmlGenericControl("iframe")
                ifrm.Attributes("src") = url
                ifrm.Style("width") = "0px"
                ifrm.Style("height") = "0px"
                ifrm.Style("display") = "none"
                MiPagina.Controls.Add(ifrm)
            Else
                MyBase.pAccionExecUrl(aResultadoAccion, MensajeError)
            End If

            Return True
        Catch ex As Exception
            MensajeError = ex.Message
            pAccionExecUrl = False
            MiCom.Log("EjecutarResultadoDeLaAccion:" & MensajeError, "ERROR", "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parameter 0 is the validate flag (default "1") and parameter 1 is the level (default "0"). A
    ''' level above zero saves an enclosing form instead of this one. It looks in order at the
    ''' subform's owner, then a campo formulario shown in a new tab, then the owner of an editable
    ''' formula field. When none of these applies, this form's container is saved.
    ''' </summary>
    Protected Overridable Function pAccionUpdateForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim nivel As Integer = 0

        Dim sValidar As String = "1"
        Dim sNivel As String = "0"
        Dim Ret As Boolean = False
        Dim validacionExplicita As Boolean = False

        If aFuncResultadoCalculo.Parametros IsNot Nothing Then
            If aFuncResultadoCalculo.Parametros.Length > 0 Then
                sValidar = aFuncResultadoCalculo.Parametros(0).Trim.ToLower
                ' Explicit validation holds only when parameter 0 is exactly "1". With no
                ' parameters it stays False even though Validar_ is True, so success then does not
                ' depend on the error message.
                validacionExplicita = sValidar = "1"
            End If
            If aFuncResultadoCalculo.Parametros.Length > 1 Then
                sNivel = aFuncResultadoCalculo.Parametros(1).Trim.ToLower
            End If
        End If

        ' Validation is off only for an empty value, "0" or "no". For example, "No" lowercases to
        ' "no" and turns it off, while "si" keeps it on.
        Dim Validar_ As Boolean = Not (cUtilCadena.IsNull(sValidar) Or sValidar = "0" Or sValidar = "no")

        nivel = 0
        ' The level comes from a number or from "true"/"false". For example, "2" gives 2, "true"
        ' gives 1, and any other text gives 0, which saves this form itself.
        If IsNumeric(sNivel) Then
            nivel = sNivel
        ElseIf sNivel.ToLower.Trim = "true" Then
            nivel = 1
        ElseIf sNivel.ToLower.Trim = "false" Then
            nivel = 0
        End If

        Me.Continuar = True

        If nivel > 0 Then
            If Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor IsNot Nothing AndAlso Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor.MiControlFormularioContenedor IsNot Nothing Then

                Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor.MiControlFormularioContenedor.VolcarDatosYGuardar_("", MensajeError, Validar_, False, True, True)
                Return pAccionUpdateFormReturn_return(validacionExplicita, MensajeError)
            ElseIf Me.MiControlFormularioContenedor.pCampoContenedor IsNot Nothing AndAlso
                 Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario IsNot Nothing AndAlso TypeOf Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario Is cCatalogProcesoCampo_Formulario Then
                Dim eDef As cCatalogProcesoCampo_Formulario = CType(Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario, cCatalogProcesoCampo_Formulario)
                If eDef.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.EnTabNuevo AndAlso Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor IsNot Nothing Then

                    Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor.VolcarDatosYGuardar_("", MensajeError, Validar_, False, True, True)
                    Return pAccionUpdateFormReturn_return(validacionExplicita, MensajeError)
                End If
            End If

            If TypeOf Me.MiControlFormularioContenedor Is cControlFormularioCampoformularioEditable Then
                Dim ycuf As cControlFormularioCampoformularioEditable = CType(Me.MiControlFormularioContenedor, cControlFormularioCampoformularioEditable)
                If ycuf.MiControlCampoformularioEditableContenedor IsNot Nothing AndAlso TypeOf ycuf.MiControlCampoformularioEditableContenedor Is cControlCampoFormularioEditable Then
                    Dim ycfe As cControlCampoFormularioEditable = ycuf.MiControlCampoformularioEditableContenedor
                    If ycfe.MiControlFormularioContenedor IsNot Nothing Then
                        ycfe.MiControlFormularioContenedor.VolcarDatosYGuardar_("", MensajeError, Validar_, False, True, True)
                        Return pAccionUpdateFormReturn_return(validacionExplicita, MensajeError)
                    End If
                End If
            End If
        End If

        ' Only the fallback save ties its fifth argument to the validate flag. The parent saves
        ' above always pass True in that position.
        Dim sinValidacion = Not Validar_

        Ret = Me.MiControlFormularioContenedor.VolcarDatosYGuardar_("", MensajeError, Validar_, False, sinValidacion, True)

        Return pAccionUpdateFormReturn_return(validacionExplicita, MensajeError)

    End Function

    ''' <summary>
    ''' With explicit validation, success means the save left no error message. Otherwise the update
    ''' always counts as success. On success the Tocado mark is cleared on this executor's own
    ''' container, even when it was a parent form that got saved.
    ''' </summary>
    Protected Function pAccionUpdateFormReturn_return(validacionExplicita As Boolean, MensajeError As String) As Boolean
        Dim Ret As Boolean = False

        If (validacionExplicita) Then
            Ret = cUtilCadena.IsNull(MensajeError)
        Else
            Ret = True
        End If

        If (Ret AndAlso MiControlFormularioContenedor.Tocado) Then
            MiControlFormularioContenedor.Tocado = False
        End If

        Return Ret
    End Function


    ''' <summary>
    ''' Chooses the form that parent-directed actions work on. It tries in order the subform's
    ''' owning form, then the form holding a campo formulario, then the owner of an editable formula
    ''' field. Otherwise it returns this container. It can return Nothing when the editable field
    ''' has no owning form.
    ''' </summary>
    Protected Overridable Function pEncontrarElControlFormularioPadre() As cControlFormulario
        If Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor IsNot Nothing AndAlso
            Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor.MiControlFormularioContenedor IsNot Nothing Then
            Return Me.MiControlFormularioContenedor.pControlElementoDisenoSubformularioContenedor.MiControlFormularioContenedor
        ElseIf Me.MiControlFormularioContenedor.pCampoContenedor IsNot Nothing AndAlso
             Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario IsNot Nothing AndAlso TypeOf Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario Is cCatalogProcesoCampo_Formulario Then
            Dim eDef As cCatalogProcesoCampo_Formulario = CType(Me.MiControlFormularioContenedor.pCampoContenedor.CampoFormulario, cCatalogProcesoCampo_Formulario)
            ' A campo formulario opened in a new tab always defers to its owner. In other display
            ' modes it defers only when the form was created from a button of a normal form field.
            If eDef.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.EnTabNuevo Then
                If Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor IsNot Nothing Then
                    Return Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor
                End If
            Else
                If Me.MiControlFormularioContenedor.CreadoDesdeBotonDeCampoFormularioNormal Then
                    If Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor IsNot Nothing Then
                        Return Me.MiControlFormularioContenedor.pCampoContenedor.MiControlFormularioContenedor
                    End If
                End If
            End If
        End If

        If TypeOf Me.MiControlFormularioContenedor Is cControlFormularioCampoformularioEditable Then

            Dim ycuf As cControlFormularioCampoformularioEditable = CType(Me.MiControlFormularioContenedor, cControlFormularioCampoformularioEditable)
            If ycuf.MiControlCampoformularioEditableContenedor IsNot Nothing AndAlso TypeOf ycuf.MiControlCampoformularioEditableContenedor Is cControlCampoFormularioEditable Then
                Dim ycfe As cControlCampoFormularioEditable = ycuf.MiControlCampoformularioEditableContenedor
                Return ycfe.MiControlFormularioContenedor
            End If
        End If

        Return Me.MiControlFormularioContenedor
    End Function

    ''' <summary>
    ''' Parameter 0 ("no cerrar") selects the target. A number above zero or "true" rebuilds the
    ''' parent form, while "0", "false" or anything else rebuilds this form. The rebuild passes
    ''' False as its first argument, unlike the refresh.
    ''' </summary>
    Protected Overridable Function pAccionRebuildForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        Dim sNoCerrar As String = "0"
        Dim NoCerrar As Integer = 0

        If aFuncResultadoCalculo.Parametros IsNot Nothing AndAlso aFuncResultadoCalculo.Parametros.Length > 0 Then
            sNoCerrar = aFuncResultadoCalculo.Parametros(0).Trim.ToLower
        End If

        NoCerrar = 0
        If IsNumeric(sNoCerrar) Then
            NoCerrar = sNoCerrar
        ElseIf sNoCerrar.ToLower.Trim = "true" Then
            NoCerrar = 1
        ElseIf sNoCerrar.ToLower.Trim = "false" Then
            NoCerrar = 0
        End If


        ' Editable formula forms with no explicit flag are redirected to the parent. An explicit
        ' value above zero also keeps them on the parent.
        If TypeOf Me.MiControlFormularioContenedor Is cControlFormularioCampoformularioEditable And NoCerrar = 0 Then
            ''por defecto si es formulario de formula siempre se queda
            NoCerrar = 1
        End If

        If NoCerrar > 0 Then
            Dim ctrlFormularioContenedorPadre = pEncontrarElControlFormularioPadre()
            If (ctrlFormularioContenedorPadre IsNot Nothing) Then
                ctrlFormularioContenedorPadre.ReConstruirControl(False, True, True)
            End If
        Else
            Me.MiControlFormularioContenedor.ReConstruirControl(False, True, True)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same parent-or-self choice as the rebuild, but without the default for editable formula
    ''' forms, and with True as the first argument to ReConstruirControl.
    ''' </summary>
    Protected Overridable Function pAccionRefreshForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        Dim sNoCerrar As String = "0"
        Dim NoCerrar As Integer = 0
        If aFuncResultadoCalculo.Parametros IsNot Nothing AndAlso aFuncResultadoCalculo.Parametros.Length > 0 Then
            sNoCerrar = aFuncResultadoCalculo.Parametros(0).Trim.ToLower
        End If
        NoCerrar = 0
        If IsNumeric(sNoCerrar) Then
            NoCerrar = sNoCerrar
        ElseIf sNoCerrar.ToLower.Trim = "true" Then
            NoCerrar = 1
        ElseIf sNoCerrar.ToLower.Trim = "false" Then
            NoCerrar = 0
        End If
        If NoCerrar > 0 Then
            Dim ctrlFormularioContenedorPadre = pEncontrarElControlFormularioPadre()
            If ctrlFormularioContenedorPadre IsNot Nothing Then
                ctrlFormularioContenedorPadre.ReConstruirControl(True, True, True)
            End If
        Else
            Me.MiControlFormularioContenedor.ReConstruirControl(True, True, True)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Runs the form's calculations on the parent or on this form, chosen by the same flag. It does
    ''' so only when the target is a Web2Form control, and otherwise does nothing. It always returns
    ''' True and leaves Continuar set.
    ''' </summary>
    Protected Overridable Function pAccionExecCalc(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        Dim sNoCerrar As String = "0"


        Dim NoCerrar As Integer = 0
        If aFuncResultadoCalculo.Parametros IsNot Nothing AndAlso aFuncResultadoCalculo.Parametros.Length > 0 Then
            sNoCerrar = aFuncResultadoCalculo.Parametros(0).Trim.ToLower
        End If
        NoCerrar = 0
        If IsNumeric(sNoCerrar) Then
            NoCerrar = sNoCerrar
        ElseIf sNoCerrar.ToLower.Trim = "true" Then
            NoCerrar = 1
        ElseIf sNoCerrar.ToLower.Trim = "false" Then
            NoCerrar = 0
        End If

        If NoCerrar > 0 Then

            Dim ctrlFormularioContenedorPadre = pEncontrarElControlFormularioPadre()
            If ctrlFormularioContenedorPadre IsNot Nothing AndAlso ctrlFormularioContenedorPadre.Web2Form Then
                ctrlFormularioContenedorPadre.EjecutarCalculosDelFormulario()
            End If
        Else
            If Me.MiControlFormularioContenedor.Web2Form Then
                Me.MiControlFormularioContenedor.EjecutarCalculosDelFormulario()
            End If


        End If

        Me.Continuar = True

        Return True
    End Function

    ''' <summary>
    ''' Builds a click on the element whose data-titletab is the form name, an underscore, and the
    ''' lowercased parameter with spaces removed. For example, form "Pedidos" with "Datos Cliente"
    ''' gives "Pedidos_datoscliente". An empty parameter array yields an empty title, and a Nothing
    ''' array yields no script.
    ''' </summary>
    Protected Overridable Function getJavascript_pAccionChangeTab(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As String
        Dim tabTitle As String = String.Empty

        If aFuncResultadoCalculo.Parametros IsNot Nothing Then
            If aFuncResultadoCalculo.Parametros.Length > 0 Then
                tabTitle = Me.MiFormulario.Nombre & "_" & aFuncResultadoCalculo.Parametros(0).Trim.ToLower.Replace(" ", String.Empty)
            End If
        Else
            Return String.Empty
        End If

        Dim res As String = "$(""[data-titletab='" & tabTitle & "']"").click(); "
        Return res
    End Function

    ''' <summary>
    ''' Server-side tab change. The raw first parameter is passed to the container's tab lookup by
    ''' name, and the result is always True.
    ''' </summary>
    Protected Overridable Function pAccionChangeTab(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        MiControlFormularioContenedor.CambiarTabXNombreTab(aFuncResultadoCalculo.Parametro(0, Nothing))
        Return True

    End Function

    ''' <summary>
    ''' Closes the parent form when the flag is above zero and a parent is found. Otherwise it
    ''' closes this form's container.
    ''' </summary>
    Protected Overridable Function pAccionCloseForm(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean

        Dim sNoCerrar As String = "0"
        Dim NoCerrar As Integer = 0
        If aFuncResultadoCalculo.Parametros IsNot Nothing AndAlso aFuncResultadoCalculo.Parametros.Length > 0 Then
            sNoCerrar = aFuncResultadoCalculo.Parametros(0).Trim.ToLower
        End If
        NoCerrar = 0
        If IsNumeric(sNoCerrar) Then
            NoCerrar = sNoCerrar
        ElseIf sNoCerrar.ToLower.Trim = "true" Then
            NoCerrar = 1
        ElseIf sNoCerrar.ToLower.Trim = "false" Then
            NoCerrar = 0
        End If
        If NoCerrar > 0 Then
            Dim ctrlFormularioContenedorPadre = pEncontrarElControlFormularioPadre()
            If ctrlFormularioContenedorPadre IsNot Nothing Then
                Return pAccionCloseForm_Accion(ctrlFormularioContenedorPadre)
            End If
        End If

        Return pAccionCloseForm_Accion(Me.MiControlFormularioContenedor)

    End Function

    ''' <summary>
    ''' Closing works by invoking the container's close delegate with a dummy image click at (0,0).
    ''' Without a delegate nothing closes, the result is False and Continuar stays True.
    ''' </summary>
    Protected Overridable Function pAccionCloseForm_Accion(ByVal aControlFormulario As cControlFormulario) As Boolean
        If aControlFormulario IsNot Nothing AndAlso aControlFormulario.DelegadoParaCerrarVentana IsNot Nothing Then
            aControlFormulario.DelegadoParaCerrarVentana.Invoke(Nothing, New System.Web.UI.ImageClickEventArgs(0, 0))

            Continuar = False

            Return True
        Else
            Continuar = True

            Return False
        End If
    End Function

    ''' <summary>
    ''' Funcion para Mostrar un nuevo formulario cuando se ejecuta un resultado("abrirformulario") estando en modo modal.
    ''' </summary>
    ''' <param name="aFuncResultadoCalculo">Parametros de la funcion abrirformulario</param>
    ''' <param name="MiControlContenedor">Control formulario que es el que lo solicita</param>
    Public Overridable Function pAux_OpenFormEnModoModal(ByRef aFuncResultadoCalculo As _Apunte.cAccionResultadoCalculo, MiControlContenedor As cControlFormulario, Optional ByRef MensajeError As String = "") As Boolean
        'Creamos objetos y asignamos los parametros que necesita la funcion abrirformulario en modo modal
        Dim IdFormulario As String = aFuncResultadoCalculo.Parametros(0).Trim
        ' Parameters 0 to 3 (form id, record id, mode, modal kind) must all be present here.
        ' Parameter 4, the target tab, is optional.
        Dim IdRegistro As String = aFuncResultadoCalculo.Parametros(1).Trim
        Dim TargetTab As String
        Dim Modal As Boolean
        Dim ModoApertura As String
        Dim ModoAperturaParam As String = aFuncResultadoCalculo.Parametros(2).ToLower.Trim
        ModoApertura = aFuncResultadoCalculo.Parametros(2).ToLower.Trim
        Dim Waiting As Boolean = False
        Modal = True

        ' A numeric mode maps as follows: 0 or below waits and is modal, 1 is modal without
        ' waiting, and 2 or above is neither. For example, "1" gives Waiting False and Modal True.
        If IsNumeric(ModoAperturaParam) Then
            Dim Modo As Integer = CInt(Val(ModoAperturaParam))
            If Modo <= 0 Then
                Waiting = True
                Modal = True
            ElseIf Modo = 1 Then
                Waiting = False
                Modal = True
            Else
                Waiting = False
                Modal = False
            End If
        Else
            Waiting = IIf(ModoAperturaParam = "w", 0, 1)
            Modal = Not Waiting
        End If

        ' A modal kind of "2" or "modal2" opens the form in an emergent tab rather than a plain
        ' modal.
        Dim AbriEnPestannaEmergente As Boolean = IIf(aFuncResultadoCalculo.Parametros(3).Trim = "2" Or aFuncResultadoCalculo.Parametros(3).Trim.ToLower = "modal2", True, False)

        'Comprobamos si se le pasa una pestaña en especial para abrir el formulario, sino sera standart
        If aFuncResultadoCalculo.Parametros.Length > 4 Then
            TargetTab = aFuncResultadoCalculo.Parametros(4).Trim
        Else
            TargetTab = String.Empty
        End If

        Dim tabId As String = String.Empty

        ' When the container belongs to a subform, that subform's tab id is passed along.
        ' Otherwise tabId is empty.
        If MiControlContenedor IsNot Nothing AndAlso MiControlContenedor.pControlElementoDisenoSubformularioContenedor IsNot Nothing Then
            tabId = MiControlContenedor.pControlElementoDisenoSubformularioContenedor.IdTab
        End If
        'Y con esos parametros llamamos a la funcion para construir el formulario modal
        Dim Ret As Boolean = MiControlContenedor.ConstruirFormularioModal(IdFormulario, IdRegistro, Waiting, Modal, MiControlContenedor.ControlParaCrearFormulariosModales, AbriEnPestannaEmergente, TargetTab, tabId)

        Return Ret

    End Function

    Protected Overrides Function pAccionExecButton_EjecutarCalculo(ByVal Calc As _Apunte.cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
        ' The button's result functions run in a new executor on the same container and page, so
        ' their Continuar and message are kept apart from the ones in this call.
        Dim Eje As cEjecutorDeFuncionesResultado_ParaUsarEnFormularios = New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(Me.MiControlFormularioContenedor, Me.MiPagina)
        Dim anterior As Boolean = Eje.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)
        Return anterior

    End Function

End Class
