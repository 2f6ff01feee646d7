Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Collections
Imports System.Linq

Imports _Apunte
Imports _Apunte.cApunteGen
Imports _Comunes

Partial Public Class cControlFormulario
    Inherits System.Web.UI.WebControls.Panel


#Region "Local Vars"

#End Region

#Region "Estilo Acordeon"

    Protected Sub pEstilo_TabsAcordeonUnico_EstablecerElementoVisible(ByVal DefaultTab As Integer)
        Dim loTab As cCatalogFormularioTab
        Dim lDivInfoTab As HtmlControls.HtmlGenericControl

        ' Para gestionar los cambios de tab por js
        Dim lPrimerTab As Integer = -1
        Dim lPrimerTab_Id As String = String.Empty
        Dim lTab_Id As String = String.Empty
        Dim i As Integer = 0
        Dim TabVisible As Boolean = True


        'Obtener la id del div que va a estar visible 
        For Each loTab In pFormulario.Tabs
            ' The lPrimerTab < 0 test keeps the first visible tab; later visible tabs do not
            ' overwrite it.
            If loTab.Visible And lPrimerTab < 0 Then
                lPrimerTab = i
                lPrimerTab_Id = loTab.Id
            End If

            If DefaultTab = i Then
                TabVisible = loTab.Visible
                lTab_Id = loTab.Id
            End If

            i += 1
        Next

        ' Que no este vacio 
        If Not TabVisible Then
            DefaultTab = lPrimerTab
            lTab_Id = lPrimerTab_Id
        End If


        i = 0

        ' Every div is hidden and every button reset before the matching one is shown. Buttons are
        ' found by position i, so this collection must hold the divs in tab order.
        For Each lDivInfoTab In pColeccionDeDivsParaTabJS
            'Ocultar todos
            If lDivInfoTab.Parent IsNot Nothing Then
                CType(lDivInfoTab.Parent, HtmlControls.HtmlGenericControl).Style("display") = "none"
            End If

            'mostrar el seleccionado
            Dim ltmp_controlBoton As HtmlControls.HtmlControl = cUtilMisc.MyFindControl(Me.MultiViewformulario.Views(0), "TabsACFormulario_" & NombreControl & "_" & i.ToString)

            If ltmp_controlBoton IsNot Nothing Then
                ltmp_controlBoton.Attributes.Item("class") = " PWformularioAC_menu_btn "
            End If

            ' Div IDs end in a 1-based tab number, while button IDs use the 0-based position i. So
            ' DefaultTab 2 shows div "..._3" and pushes button "..._2".
            If lDivInfoTab.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & NombreControl & "_" & (DefaultTab + 1).ToString AndAlso lDivInfoTab.Parent IsNot Nothing Then
                CType(lDivInfoTab.Parent, HtmlControls.HtmlGenericControl).Style("display") = "block"
                ' With view state off on the shown container, its display style is not carried in
                ' view state, so each request sets visibility again.
                lDivInfoTab.Parent.EnableViewState = False

                If ltmp_controlBoton IsNot Nothing Then
                    ltmp_controlBoton.Attributes.Item("class") = " PWformularioAC_menu_btn_pushed "
                End If

            End If

            i += 1
        Next

        Dim resultado As String = String.Empty
        ' Records the tab actually shown, after any fallback, for this record.
        cInfoTabsVisiblesParaControlFormulario.AddFtabNTab(Me.MiCom, pPag, NombreControl, pFormulario.IdRegistroDatos, DefaultTab, resultado)
    End Sub

    Protected Sub pEstilo_TabsAcordeonMultiple_EstablecerElementoVisible(ByVal DefaultsTabs As cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item)
        Dim lTabDiv As String = String.Empty
        Dim lDivInfoTab As HtmlControls.HtmlGenericControl
        Dim lHtmlControlBoton As HtmlControls.HtmlControl
        Dim lTabin As Integer
        Dim Ltb As Integer

        'para el nuevo estilo de acordeon
        For Each lDivInfoTab In pColeccionDeDivsParaTabJS

            ' Ocultar todos
            If lDivInfoTab.Parent IsNot Nothing Then
                CType(lDivInfoTab.Parent, HtmlControls.HtmlGenericControl).Style("display") = "none"
            End If

            ' Strips the prefix to get the 1-based tab number and turns it into the 0-based button
            ' index, e.g. div "..._4" gives button "..._3". A non-numeric suffix is used
            ' unchanged.
            lTabDiv = lDivInfoTab.ID.Replace("CAMPOFORM_DIVRREFERENCIA_AC_" & NombreControl & "_", String.Empty)

            If IsNumeric(lTabDiv) Then
                Ltb = CInt(lTabDiv) - 1
                lTabDiv = Ltb.ToString
            End If

            lHtmlControlBoton = cUtilMisc.MyFindControl(Me.MultiViewformulario.Views(0), "TabsACFormulario_" & NombreControl & "_" & lTabDiv)

            If lHtmlControlBoton IsNot Nothing Then
                lHtmlControlBoton.Attributes.Item("class") = " PWformularioAC_menu_btn "
            End If

            ' mostrat el seleccionado 
            For Each lTabin In DefaultsTabs.Ntabs
                If lDivInfoTab.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & NombreControl & "_" & (lTabin + 1).ToString AndAlso lDivInfoTab.Parent IsNot Nothing Then
                    CType(lDivInfoTab.Parent, HtmlControls.HtmlGenericControl).Style("display") = "block"
                    lDivInfoTab.Parent.EnableViewState = False

                    If lHtmlControlBoton IsNot Nothing Then
                        lHtmlControlBoton.Attributes.Item("class") = " PWformularioAC_menu_btn_pushed "
                    End If

                End If

            Next
        Next

        ' Only defaults the user has not modified are stored here.
        If DefaultsTabs.ModificadoXElUsuario = False Then
            cInfoTabsVisiblesParaControlFormulario.AddFtabItem(Me.MiCom, pPag, NombreControl, DefaultsTabs.Id, DefaultsTabs)
        End If
    End Sub

    Protected Overridable Function ConstruirAnchorTipoLista(ByVal Numero As Integer, ByVal Posicion As Integer) As HtmlControls.HtmlAnchor
        Dim lAnchor As New HtmlControls.HtmlAnchor
        Dim lTop As Integer = 25
        lAnchor.ID = Me.NombreControl & "_ANCH_" & Numero.ToString
        lAnchor.Name = Me.NombreControl & "_ANCH_" & Numero.ToString
        lAnchor.Style("position") = "absolute"
        lAnchor.Style("left") = "0px"

        If TypeOf Me.Formulario() Is cCatalogFormulario_Proceso Then
            If Numero = 0 Then
                lTop = 200
            Else
                lTop = 35

            End If
        End If

        lAnchor.InnerHtml = "&nbsp;"


        ConstruirAnchorTipoLista = lAnchor

    End Function

    Protected Sub EnElunload(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ltabs As String = Me.HiddenINFO_TabVisible.Value
        ActualizarEstiloDeLosTabs()
    End Sub
#End Region

#Region "Formulario DiNamico"

    Public Sub EjecutarCalculosDelFormulario()
        Dim loCampoDelFormulario As cCatalogProcesoCampo
        Dim loControlDeCampo As cControlCampo
        Dim loControlCampoFormEdit As cControlCampoFormularioEditable
        Dim loControlCampoFormRow As cControlFormularioCampoformularioEditable

        Dim loCalculoCampo As cCalculo_Campo
        Dim loControlRLComponente As cControlCampo
        Dim CambiosEnElFormulario As String

        Try
            ' Ejecutar calculos de los formularioeditables

            For Each loCampoDelFormulario In pFormulario.CamposFormulario

                ' Editable-form rows run their calculations first, before any field calculation.
                If Not (Me.ControlesPararaCampos.Contains(loCampoDelFormulario.Nombre)) Then
                    Continue For
                End If

                loControlDeCampo = CType(pControlesPararaCampos.Item(loCampoDelFormulario.Nombre), cControlCampo)

                ' es un formularioeditable
                If TypeOf loControlDeCampo Is cControlCampoFormularioEditable Then
                    loControlCampoFormEdit = loControlDeCampo

                    If Not (loControlCampoFormEdit.ControlesFormularioPorRow Is Nothing) Then
                        For Each loControlCampoFormRow In loControlCampoFormEdit.ControlesFormularioPorRow
                            loControlCampoFormRow.EjecutarCalculosDelFormulario()
                        Next
                    End If
                End If
            Next

            CambiosEnElFormulario = String.Empty
            ' With CONFIG_FORM_ORDENAR_CALCULOS the order of pFormulario.Calculos sets the
            ' sequence; otherwise the order of CamposFormulario does. Every calculation in the run
            ' receives the same CambiosEnElFormulario string.
            If Me.MiCom.Habilitado("CONFIG_FORM_ORDENAR_CALCULOS") Then
                For Each loCalculoCampo In pFormulario.Calculos
                    ' Entries without a field are skipped.
                    If loCalculoCampo.MiCampo Is Nothing Then
                    ElseIf Not (Me.ControlesPararaCampos.Contains(loCalculoCampo.MiCampo.Nombre)) Then
                        ' Aqui estan todos los campos de evaluacion y el resto
                        loCalculoCampo.MiCampo.EjecutarCalculo()
                    Else
                        loControlRLComponente = CType(Me.ControlesPararaCampos.Item(loCalculoCampo.MiCampo.Nombre), cControlCampo)

                        ' Ejecucion del calculo
                        Dim Nombre As String = loCalculoCampo.MiCampo.Nombre
                        Dim loResultado As Object = Nothing
                        ' Se actualiza en función de la obtención de resultados de cálculo por referencia.
                        If TypeOf Me.pFormulario Is cCatalogFormulario_Proceso Then
                            ' Process forms also pass their process catalog to the calculation;
                            ' other forms pass Nothing.
                            loResultado = CType(loCalculoCampo.MiCampo.Calculo, cCalculo).ResultadoCalculo(Nothing, CType(Me.pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, Me.pFormulario, CambiosEnElFormulario, CDebugItem.eTipoCodigo.Calculo, loCalculoCampo.MiCampo.TrazaParaDebug & " [ Calculo ]")
                        Else
                            loResultado = CType(loCalculoCampo.MiCampo.Calculo, cCalculo).ResultadoCalculo(Nothing, Nothing, Me.pFormulario, CambiosEnElFormulario, CDebugItem.eTipoCodigo.Calculo, loCalculoCampo.MiCampo.TrazaParaDebug & " [ Calculo ]")
                        End If

                        ' Evaluacion y ejecucion de resultados de la definicion de calculo
                        If TypeOf loResultado Is cCalculoResultado Then
                            ' Only a cCalculoResultado result is applied to the control; other
                            ' results are ignored.
                            Call EvaluaryEjecutarResultadoDelCalculo(loCalculoCampo.MiCampo, loControlRLComponente, CType(loResultado, cCalculoResultado))

                        End If
                    End If
                Next
            Else
                'Ejecutar Calculo del Campo
                '  si no tiene control continuar
                For Each loCampoDelFormulario In pFormulario.CamposFormulario
                    ' Aqui estan todos los campos de evaluacion y el resto
                    If loCampoDelFormulario.Calculo Is Nothing Then

                    ElseIf Not (Me.ControlesPararaCampos.Contains(loCampoDelFormulario.Nombre)) Then
                        ' Aqui estan todos los campos de evaluacion y el resto
                        loCampoDelFormulario.EjecutarCalculo()
                    Else
                        loControlRLComponente = CType(pControlesPararaCampos.Item(loCampoDelFormulario.Nombre), cControlCampo)


                        ' EJECUTAR CALCULO DEL CAMPO 
                        Dim loResultado As Object = Nothing
                        If TypeOf Me.pFormulario Is cCatalogFormulario_Proceso Then
                            loResultado = CType(loCampoDelFormulario.Calculo, cCalculo).ResultadoCalculo(Nothing, CType(Me.pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, Me.pFormulario, CambiosEnElFormulario, CDebugItem.eTipoCodigo.Calculo, loCampoDelFormulario.TrazaParaDebug & " [ Calculo ]")
                        Else
                            loResultado = CType(loCampoDelFormulario.Calculo, cCalculo).ResultadoCalculo(Nothing, Nothing, Me.pFormulario, CambiosEnElFormulario, CDebugItem.eTipoCodigo.Calculo, loCampoDelFormulario.TrazaParaDebug & " [ Calculo ]")
                        End If

                        If TypeOf loResultado Is cCalculoResultado Then
                            Call EvaluaryEjecutarResultadoDelCalculo(loCampoDelFormulario, loControlRLComponente, CType(loResultado, cCalculoResultado))

                        End If
                    End If
                Next
            End If

            ' en este punto se deberin de ejecutar los calculos de los campos proceso:
            '   los calculos son independientes de los Tabs, los controles de los campos proceso estan almacenados en otra tabla
            '   necesitamos el campo formulario para pasarlo al evaluador de control
            '   El resultado de cada campo es asignado al control que esta en la coleccion
            ' FIN  Ejecutar Calculo del Campo
            Dim loColumnasEnLaFila As Collection

            Dim NumeroDeColumnas As Integer
            Dim loControlElementoDeDiseno As cControlElementoDiseno

            ' Los elementos HTML son ejecutados arriba
            For Each loColumnasEnLaFila In Me.pTabsElemDiseno
                For Each loControlElementoDeDiseno In loColumnasEnLaFila
                    If TypeOf loControlElementoDeDiseno Is cControlElementoHtml Then
                        loControlElementoDeDiseno.ActualizarCampoXCalculo()
                    End If
                Next
            Next


            ' CALCULO GENERAL
            Me.EjecutarCalculoGeneralDelFormulario()

        Catch ex As Exception
            ' The general calculation runs after all field and HTML calculations. An exception
            ' anywhere stops the rest, including the general one, and is logged and shown as an
            ' alert.
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "EjecutarCalculosDelFormulario[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
        End Try
    End Sub

    Public Sub EjecutarCalculoGeneralDelFormulario()
        ' Forms without a general calculation are left as they are.
        If Me.pFormulario.CalculoGeneralDelFormulario Is Nothing Then Exit Sub

        ' si tiene resultados entonces se le recorre y asigna el resultado
        Dim loResultado As Object = Nothing
        Dim CambiosEnFormulario As String = String.Empty

        ' Se añade el nuevo parámetro de reultados por referencia
        If TypeOf Me.pFormulario Is cCatalogFormulario_Proceso Then
            loResultado = CType(Me.pFormulario.CalculoGeneralDelFormulario, cCalculo).ResultadoCalculo(Nothing, CType(Me.pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, Me.pFormulario, CambiosEnFormulario, CDebugItem.eTipoCodigo.CalculoGeneralFormulario, "[ Calculo General ]")
        Else
            loResultado = CType(Me.pFormulario.CalculoGeneralDelFormulario, cCalculo).ResultadoCalculo(Nothing, Nothing, Me.pFormulario, CambiosEnFormulario, CDebugItem.eTipoCodigo.CalculoGeneralFormulario, "[ Calculo General ]")
        End If

        EvaluaryEjecutarResultadoDelCalculo(CType(loResultado, cCalculoFormularioResultado))


    End Sub

    Protected Sub EvaluaryEjecutarResultadoDelCalculo(ByVal aCampo As cCatalogProcesoCampo, ByVal aControl As cControlCampo, ByVal aResultado As cCalculoResultado)

        ' Nothing is applied when the result, field or control is missing.
        If aResultado Is Nothing Or aCampo Is Nothing Or aControl Is Nothing Then Exit Sub

        Dim lSelvedValue As String

        ' CAMBIARVISIBILIDADDELCONTROL
        If aResultado.Visible >= 0 Then
            aControl.CambiarModoVisible(IIf(aResultado.Visible = 0, False, True))
        End If

        If aResultado.ModificarCampo Then
            ' Cuando se modifica el valor del campo, este control no se ha de pintar de amarillo ni ponerse a no
            aControl.DatoProceso.ObjValor = aResultado.Resultado
            ' The new value is already in DatoProceso here, so a combo's refreshed list is built
            ' against it.
            If TypeOf aCampo Is cCatalogProcesoCampo_Combo Then
                aControl.RefreshControls(False)
            End If
            aControl.AsignarValor("")
        Else
            ' Cuando no se modifica el campo, es por que el control campo ya tiene el valor por lo
            'tanto para que se pinte de amarillo  hay que asociar los valores fuente del control  fuente al destino
            ' y si es una combo apt, se actualiza las lista para que pueda hacerse un sort  de los elementos como toca. 
            ' y se pintan de amarillo
            If TypeOf aCampo Is cCatalogProcesoCampo_Formulario Or TypeOf aCampo Is cCatalogProcesoCampo_Avanzado Then
                If aResultado.Visible <> 0 Then
                    aControl.RefreshControls(False)
                End If
            End If

            If TypeOf aCampo Is cCatalogProcesoCampo_Combo Then
                lSelvedValue = aControl.DatoProceso.ToString
                aControl.RefreshControls(False)
            End If
        End If

        'CAMBIARSOLOLECTURA
        If aResultado.Escritura >= 0 Then
            aControl.CambiarModoSoloLectura(IIf(aResultado.Escritura = 0, True, False))
        End If

        ' CAMBIARMODOOBLIGATORIO
        If aResultado.Obligatorio >= 0 Then
            aControl.CambiarModoObligatorio(IIf(aResultado.Obligatorio = 0, False, True))
        End If

        ' CODIGO CSS
        Try
            ' A failing CSS change is logged and does not undo the changes already applied.
            aControl.CambiarCSSXCalculo(aResultado.CssClass)
        Catch ex As System.Exception
            _Apunte.cClaseBase.TrataErrorSTATIC(ex, Me.MiCom, "EvaluaryEjecutarResultadoDelCalculo", False)
        End Try

    End Sub

    '  se ejecua solo en el caso de los calculoresultados de los formularios dinamicos
    Protected Sub EvaluaryEjecutarResultadoDelCalculo(ByVal aResultadoForm As cCalculoFormularioResultado)
        ' Each item of the list is applied as a field result to the field whose column it names.
        If aResultadoForm Is Nothing OrElse aResultadoForm.ListaDeResultados Is Nothing Then Exit Sub

        ' tienes que buscar todos los campos del resultado
        Dim loCampoDelFormulario As cCatalogProcesoCampo
        Dim loCalResult As cCalculoFormularioResultado_Item
        Dim loControlDeCampo As cControlCampo

        For Each loCalResult In aResultadoForm.ListaDeResultados
            For Each loCampoDelFormulario In Me.pFormulario.CamposFormulario
                ' ColumnName is lower-cased and trimmed, but NombreCampo is compared as it is, so
                ' it must already be lower case and trimmed to match. Fields without a control are
                ' skipped.
                If loCampoDelFormulario.ColumnName.ToLower.Trim = loCalResult.NombreCampo Then
                    If pControlesPararaCampos.Contains(loCampoDelFormulario.Nombre) Then
                        loControlDeCampo = CType(Me.pControlesPararaCampos(loCampoDelFormulario.Nombre), cControlCampo)
                        If Not loControlDeCampo Is Nothing Then
                            EvaluaryEjecutarResultadoDelCalculo(loCampoDelFormulario, loControlDeCampo, loCalResult)
                        End If
                    End If
                End If

            Next
        Next

    End Sub
#End Region


#Region "Web2form"
    Public Overridable Function Web2Form() As Boolean
        Return Web2Form(Nothing)
    End Function

    ''' <summary>
    ''' Passing Nothing means errors are handled here: an alert is shown and the caller gets no
    ''' text. Any other string, even an empty one, returns the errors in Mensaje without an alert.
    ''' </summary>
    Public Overridable Function Web2Form(ByRef Mensaje As String) As Boolean
        If Mensaje Is Nothing Then
            Return Web2Form(String.Empty, True)
        Else
            Return Web2Form(Mensaje, False)
        End If
    End Function

    Public Overridable Function Web2Form(ByRef Mensaje As String, ByVal GestionarMensajeError As Boolean) As Boolean
        Try
            Mensaje = String.Empty

            If Me.pFormulario Is Nothing Then
                Mensaje = "No Hay formulario"
                Return False
            End If

            Dim loCCF As cCatalogProcesoCampo
            Dim lid As String
            Dim lMsgError As String
            Dim loControlCampo As cControlCampo

            'Traspasamos los datos de los controles al objeto
            ' IMPORTANTE 
            ' NO SE PUEDE USAR EL Me.pFormulario.CamposFormulario(i) Puede que no existe para todos los controles
            '  ( los de formularioeditable no estan, se sacan de la coleccion ya que la definicion tectual del control 
            'es distintas de la tabular
            For Each loCCF In Me.pFormulario.CamposFormulario
                lid = String.Empty

                If Not (Me.pControlesPararaCampos.Contains(loCCF.Nombre)) Then
                    Continue For
                End If

                loControlCampo = CType(pControlesPararaCampos.Item(loCCF.Nombre), cControlCampo)
                lMsgError = String.Empty

                ' An exception from one control is caught so the remaining fields are still
                ' copied; its message is added like any other field error.
                Try
                    If Not (loControlCampo.ModificarDatoProceso(lMsgError)) Then

                        ' Each message is prefixed with a line break unless Mensaje already ends
                        ' in one, so the first gets one too: errors "A" and "B" give vbCrLf & "A"
                        ' & vbCrLf & "B".
                        Mensaje &= IIf(Mensaje.EndsWith(vbCrLf), String.Empty, vbCrLf) & lMsgError

                    End If
                Catch ex As System.Exception
                    Dim lSinUso As Integer = 0
                    Mensaje &= IIf(Mensaje.EndsWith(vbCrLf), String.Empty, vbCrLf) & ex.Message
                End Try
            Next

            ' los controles que son tablas, son subformularios, son ejecutados aparte
            Dim lColControlElemento As Collection
            Dim loCES As cControlElementoSubformulario
            ' The touched flag reaches the form before the subforms copy their own data.
            Me.pFormulario.LoHanTocado = Me.Tocado

            For Each lColControlElemento In Me.pControlesEDSubformularios
                For Each loCES In lColControlElemento
                    If Not (loCES.MyControlSubformulario Is Nothing) Then
                        'Los Tabs inactivos no se actualizan 
                        If loCES.SLValue = False Then
                            Dim lMsgError_ElementoFormulario As String = String.Empty

                            If Not (loCES.MyControlSubformulario.Web2Form(lMsgError_ElementoFormulario)) Then
                                ' Subform errors are appended without a separator.
                                Mensaje += lMsgError_ElementoFormulario
                            End If
                        End If
                    End If

                Next
            Next

            Dim loCol As cControlElementoEmbedApp
            For Each loCol In Me.pControlesEDEmbebApp
                Dim lMsgError_ElementoFormulario As String = String.Empty
                Dim lresult As String = loCol.ModificarValor(lMsgError_ElementoFormulario)
                ' Embedded-app messages are appended as returned, with no separator.
                Mensaje += lMsgError_ElementoFormulario
            Next


            ' The load state is only raised to Datos_Cargados here, never lowered from a later
            ' state.
            If Me.pFormulario.EstadoDeCarga_ConFormularioCondicional <= cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_Cargados Then
                Me.pFormulario.EstadoDeCarga_ConFormularioCondicional = cCatalogFormulario.eEstadoDeCargaDelFormulario.Datos_Cargados
            End If

            ' Success means no error text was collected from fields, subforms or embedded apps.
            Web2Form = cUtilCadena.IsNull(Mensaje)

            ' When errors are handled here, the alert is shown and Mensaje cleared, so the caller
            ' sees False with an empty message.
            If cUtilCadena.IsNotNull(Mensaje) And GestionarMensajeError Then
                cUtilMisc.MensajeAlert(New cALVAVEXException(Mensaje, Me.MiCom.MensajeErrorUsuario), Me.MiCom, String.Empty, eTiposDeAlert.Inicio, Me.pPag, "MyBody")
                Mensaje = String.Empty
            End If

            Return Web2Form
        Catch ex As System.Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "Web2Form[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
            Return False
        End Try
    End Function
#End Region

#Region "SaveForm"

    Public Overridable Function SaveForm_(Optional ByVal aIdRegistroDatos As String = "", Optional ByRef Mensaje As String = "", Optional ByVal SeValidaElFormularioAntesDeGuardar As Boolean = True, Optional ByVal SeValidaElFormularioDespuesDeGuardar As Boolean = False, Optional ByVal GrabarSiempre As Boolean = False, Optional ByVal InsertarNuevoRegistro As Boolean = False, Optional ByVal FormaParteDeUnaTransaccion As Boolean = False) As Boolean
        Try
            If Me.pFormulario Is Nothing Then
                ' Without a form there is nothing to save, so success is reported.
                Return (True)
            End If

            ' Captured before saving, so a switch to another conditional form can be detected
            ' afterwards. An empty aIdRegistroDatos falls back to the form's own record id.
            Dim lFormularioActual As String = Me.pFormulario.FormularioMostrado_Nombre

            'NO se obtiene el primer campo sino el primer formulario condicional 

            If aIdRegistroDatos = "" Then aIdRegistroDatos = Me.pFormulario.IdRegistroDatos

            ' Ejecutar los calculos del formularioCombo, y formularioEditable  se ejecutan ven el campo,
            ' Pero desde el web los tabs inactivos no se vuelcan al formulario del negocio
            ' por lo tanto los controles qu eno han ejecutado su calculo desde 
            ' el salvado de datos. Por lo tanto no los han pedido siempre les ejecutan su calculo 
            'cambiando el valor, esto hacia que no se guarde el formulario. 
            Call EjecutarCalculosDelFormulario()

            ' Measured after the calculations, so values they change count as modifications for
            ' the after-modify action.
            Dim SiTocado As Boolean = Me.pFormulario.check_HaCambiado Or Tocado()

            If Tocado Then
                Me.pFormulario.LoHanTocado = True
            End If

            SaveForm_ = Me.pFormulario.GuardarValoresDelFormulario_(aIdRegistroDatos, Mensaje, SeValidaElFormularioAntesDeGuardar, SeValidaElFormularioDespuesDeGuardar, False, GrabarSiempre, InsertarNuevoRegistro, "", "", True, FormaParteDeUnaTransaccion, True)

            ' Tocado is cleared only after a successful save, so a failed save leaves fields and
            ' tabs marked as modified.
            If SaveForm_ = True Then

                ' DAMOS VALOR ( TIPO DE Tocado ) AL CONTROL PARA QUE MARQUE TABS MODIFICADOS Y YA NO LO ESTE, 
                ' Sirve para que se puedan ver los campos modificados  y los tabs tocado.         
                Tocado = False

                If SiTocado = True Then
                    Dim loResultadoDeAccion As cCalculoAccionResultados

                    ' Runs only when the form or this control changed; its resulting functions
                    ' execute against this control and page.
                    loResultadoDeAccion = Me.pFormulario.EjecutarAccionDespuesDeModificar(Mensaje)

                    If Not loResultadoDeAccion Is Nothing Then
                        Dim loDescriptor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(Me, pPag)

                        loDescriptor.EjecutarFuncionesResultado(loResultadoDeAccion, Mensaje)
                    End If
                End If

                ' A different shown form needs a full build; the same form only needs a rebuild.
                If lFormularioActual <> pFormulario.FormularioMostrado_Nombre Then
                    ConstruirControl(pSoloLectura, 0, 0, False, False)
                Else
                    ReConstruirControl(True, True, True)
                End If

            Else
                ' On failure each field and its tab are marked from the field's ConError.
                MarcarCamposconError()
                Dim ltabs As String = Me.HiddenINFO_TabVisible.Value

            End If

            Return (SaveForm_)

        Catch ex As System.Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "SaveForm_[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")

            Return (False)
        End Try
    End Function

    Public Sub MarcarCamposconError()

        For Each loControlDeCampo As cControlCampo In Me.ControlesPararaCampos
            If Not (loControlDeCampo.CampoFormulario Is Nothing) Then
                loControlDeCampo.CambiarModoConError_(loControlDeCampo.CampoFormulario.ConError.EsError, False, loControlDeCampo.CampoFormulario.ConError.NivelDeError)

                Dim lArrC As ArrayList

                ' The class is stripped of PWTextError before being added again, so repeated calls
                ' do not stack it.
                If Me.pControlesDeLosTabs.Contains(loControlDeCampo.IdTab) Then
                    lArrC = CType(Me.pControlesDeLosTabs.Item(loControlDeCampo.IdTab), ArrayList)
                    For Each lCTRLTab As HtmlControls.HtmlControl In lArrC
                        ' primer se le quita el texto en color rojo
                        lCTRLTab.Attributes("class") = lCTRLTab.Attributes("class").Replace(" PWTextError ", "")

                        If loControlDeCampo.CampoFormulario.ConError.EsError Then
                            lCTRLTab.Attributes("class") += "  PWTextError "
                        End If
                    Next
                End If
            End If
        Next
    End Sub


#End Region

#Region "Validar"
    Public Overridable Function ComprobarSiFormularioEstaCompleto(ByRef Mensaje As String) As Boolean
        Try
            Dim ltabs As String

            If Me.pFormulario Is Nothing Then
                ' Without a form there is nothing to check, so it counts as complete.
                Return (True)
            End If

            Return Me.pFormulario.ComprobarSiFormularioEstaCompleto(Mensaje, False)
        Catch ex As System.Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "ComprobarSiFormularioEstaCompleto[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
            Return (False)
        End Try
    End Function


    Public Function ValidarFormulario(ByRef Mensaje As String, Optional ByVal ValidarTodosiempre As Boolean = False, Optional ByVal EsNuevoRegistro As Boolean = False, Optional ByVal ComprobarSiformularioCompleto As Boolean = True) As Boolean
        Try
            If Me.pFormulario Is Nothing Then
                Return (True)
            End If

            ValidarFormulario = Me.pFormulario.ValidarFormulario_(Mensaje, ValidarTodosiempre, EsNuevoRegistro, ComprobarSiformularioCompleto)

            ' Failed validation marks the tabs that hold errors.
            If ValidarFormulario = False Then
                MarcarLosTabsConErrores()
            End If

            Return (ValidarFormulario)
        Catch ex As System.Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "ValidarFormulario[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
            Return (False)
        End Try
    End Function
#End Region

#Region " Cambiar Estilo "


    Protected Sub BTCambiaTab_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            'grabar valores 
            Web2Form()
            ' Web2Form has already copied the current tab's input into the form, alerting its own
            ' errors, before the tab styles change.
            ActualizarEstiloDeLosTabs()
            ' A non-numeric HiddenINFO_TabVisible makes CInt throw, which is logged and alerted.
            cInfoTabsVisiblesParaControlFormulario.AddFtab(Me, Me.pPag, CInt(Me.HiddenINFO_TabVisible.Value))

        Catch ex As System.Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "BTCambiaTab_Click[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
        End Try
    End Sub

#End Region

End Class
