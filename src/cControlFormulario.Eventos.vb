' Handles the events that change which tab of a form is shown, the save, add and delete buttons,
' and the associated form that opens as a modal inside this control. The hidden field
' HiddenINFO_TabVisible holds the index of the visible tab as text, and ActualizarEstiloDeLosTabs
' reads it to set the MultiView's active view, the tab header classes and the tree icons. Tab
' changes and saves first call Web2Form, which moves the values posted from the page into the form
' before anything else happens. The modal form is built in the model by ConstruirFormularioModal,
' hosted by pControlParaCrearFormulariosModales, and torn down by DestruirFormularioModal, which
' rebuilds this control.
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilArray
Imports _Comunes.cFecha
Imports _Comunes.cLinqUtil

Imports _UtilPactiv.cComponente
Imports _UtilPactiv.cEstado

Imports _Apunte
Imports _Apunte.cCatalog
Imports _Apunte.cCatalogCampo
Imports _Apunte.cCatalogCampoConFormularioModal
Imports _Apunte.cCatalogFormulario
Imports _Apunte.cCatalogFormularioTab
Imports _Apunte.cAplicacion
Imports _Apunte.cAplicacionTG
Imports _Apunte.cCampo
Imports _Apunte.cCampo_vME
Imports _Apunte.cCampoValor
Imports _Apunte.cCatalogCampoxCampo
Imports _Apunte.cAppuser
Imports _Apunte.cCampoOrden
Imports _Apunte.cComunArea
Imports _Apunte.cApunteGen
Imports _Apunte.cIncidenciaDeCalidad
Imports _Apunte.cOrden
Imports _Apunte.cAppIco
Imports _Apunte.cAcceso
Imports _Apunte.cMascara
Imports _Apunte.cCatalogCampoConFormularioModal.cCampoConFormularioModal

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports _UtilCaptcha
Imports System.Media

Partial Public Class cControlFormulario
    Inherits Panel

#Region "Para posibles formularios modales"
    ''' <summary>
    ''' Returns True only when the visible tab actually changed. It returns False when the name is
    ''' not in NombreTab2NumOrden, when the hidden field does not exist, when the style is not
    ''' handled here, when the tab is already visible, or when the tree node found is a "NO" node.
    ''' </summary>
    Public Function CambiarTabXNombreTab(ByVal NombreTab As String) As Boolean

        ' The keys of NombreTab2NumOrden must be stored in this same normalized form, or the
        ' lookup fails and the method returns False.
        NombreTab = _Comunes.cUtilCadena.NormalizarCadenaParaComparaciones(NombreTab)

        If NombreTab2NumOrden.Contains(NombreTab) Then
            Dim iOrden As Integer = NombreTab2NumOrden.Item(NombreTab)
            If HiddenINFO_TabVisible IsNot Nothing Then

                Select Case Formulario.Estilo
                    Case eEstiloTabs.Arbol
                        ' Setting this flag stops ActualizarEstiloDeLosTabs from replacing the
                        ' hidden field with the tree's previous selection during this request.
                        pArbol_SelectedNodeChanged = True
                        ' Tree node values are searched as iOrden - 1, so a tab with order 3
                        ' selects the node whose value is "2".
                        Dim Nodo As TreeNode = cUtilTreeView.FindInTreeView(pArbol.Nodes, CStr(iOrden - 1), True)
                        If Nodo IsNot Nothing Then
                            Nodo.Select()
                        End If

                        ' Nodes valued "NO" do not stand for a tab, so selecting one changes
                        ' nothing and the method falls through to return False.
                        If pArbol.SelectedValue <> "NO" Then
                            HiddenINFO_TabVisible.Value = pArbol.SelectedValue
                            ' Posted values are pulled into the form before the visible tab
                            ' changes, so edits made on the tab being left are kept.
                            Web2Form()
                            ActualizarEstiloDeLosTabs()

                            Return True
                        End If

                    Case eEstiloTabs.DivYTab

                        ' Selecting the tab that is already visible does no work and returns
                        ' False.
                        If HiddenINFO_TabVisible.Value <> CStr(iOrden) Then
                            HiddenINFO_TabVisible.Value = CStr(iOrden)
                            Web2Form()
                            ActualizarEstiloDeLosTabs()
                            Return True
                        End If

                    Case eEstiloTabs.DivDesplegables, eEstiloTabs.DivDesplegablesRWD

                        If HiddenINFO_TabVisible.Value <> CStr(iOrden) Then
                            HiddenINFO_TabVisible.Value = CStr(iOrden)
                            Web2Form()

                            ' The drop-down styles record the opened tab through AddFtab and show
                            ' it with pEstilo_EstablecerElementoVisible, instead of calling
                            ' ActualizarEstiloDeLosTabs.
                            Call cInfoTabsVisiblesParaControlFormulario.AddFtab(Me, pPag, iOrden)
                            pEstilo_EstablecerElementoVisible(iOrden)

                            Return True
                        End If

                    Case eEstiloTabs.TemplateMelvivik

                        If HiddenINFO_TabVisible.Value <> CStr(iOrden) Then
                            HiddenINFO_TabVisible.Value = CStr(iOrden)
                            Web2Form()

                            ' TemplateMelvivik shows the element whose index AddFtab_ACx returns,
                            ' not iOrden.
                            pEstilo_EstablecerElementoVisible(cInfoTabsVisiblesParaControlFormulario.AddFtab_ACx(Me, pPag, iOrden))
                            Return True
                        End If
                End Select



            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Event handler for the tree used by the Arbol style. It follows the same steps as the Arbol
    ''' branch of CambiarTabXNombreTab and also records the tab through AddFtab, which needs the
    ''' selected node's value to be numeric for CInt.
    ''' </summary>
    Protected Sub Arbol_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs)
        pArbol_SelectedNodeChanged = True
        Dim TV As TreeView = sender
        If TV.SelectedValue <> "NO" Then
            HiddenINFO_TabVisible.Value = TV.SelectedValue
            Web2Form()
            ActualizarEstiloDeLosTabs()

            Call cInfoTabsVisiblesParaControlFormulario.AddFtab(Me, pPag, CInt(HiddenINFO_TabVisible.Value))

        End If
    End Sub

    ''' <summary>
    ''' Brings the MultiView, the tab header CSS classes and the tree icons into line with the tab
    ''' index in HiddenINFO_TabVisible. It does nothing while that field is empty.
    ''' </summary>
    Public Sub ActualizarEstiloDeLosTabs()
        If HiddenINFO_TabVisible.Value = "" Then Exit Sub

        If pArbol IsNot Nothing Then
            ' Unless the tab was chosen through a tree node change in this request, the tree's
            ' current selection overrides the hidden field.
            If pArbol.SelectedValue <> HiddenINFO_TabVisible.Value And Not pArbol_SelectedNodeChanged Then
                HiddenINFO_TabVisible.Value = pArbol.SelectedValue
            End If
        End If

        If MultiViewformulario.Views.Count > 0 Then
            ' For these styles, and for a form built in a single view (its tabs are divs that the
            ' page's script shows), the MultiView stays on view 0, whatever tab is recorded.
            If MultiViewformulario.Views.Count > 1 And _
                Formulario.Estilo <> eEstiloTabs.DivPuroLScroll And _
                pFormulario.Estilo <> eEstiloTabs.ModoReordenacionDeTabs And _
                pFormulario.Estilo <> eEstiloTabs.DivDesplegablesRWD And _
                pFormulario.Estilo <> eEstiloTabs.TemplateMelvivik And _
                pFormulario.Estilo <> eEstiloTabs.DivDesplegables Then

                ' Val turns the stored text into the view index, so "2" shows the third view and
                ' text that is not a number gives 0.
                MultiViewformulario.ActiveViewIndex = Val(HiddenINFO_TabVisible.Value)

            Else
                MultiViewformulario.ActiveViewIndex = 0
            End If

            ' i counts tabs in the order of pFormulario.Tabs, which matches the view order built
            ' in Form2Web_Aux_Construir_ContenendorGeneralDelformulario and the index suffix of
            ' the header controls.
            Dim i As Integer = 0
            Dim T As cCatalogFormularioTab
            For Each T In pFormulario.Tabs
                If pFormulario.Estilo = eEstiloTabs.DivYTab Or pFormulario.Estilo = eEstiloTabs.DivDesplegablesSobreAcordeon Then
                    ' The header of tab i has the ID IDTdTab & NombreControl & i; for
                    ' NombreControl "F1", the header of tab 1 ends in "F11". Headers that are not
                    ' found are skipped.
                    Dim TD As HtmlGenericControl = DirectCast(Me.FindControl(IDTdTab & NombreControl & i), HtmlGenericControl)
                    If TD IsNot Nothing Then
                        Dim clase As String = " PWformulario_menu_btn " & T.CssClass
                        If i = Val(HiddenINFO_TabVisible.Value) Then
                            ' Only the header whose index equals the stored tab gets the active
                            ' and pushed classes, plus the tab's own CssClassPulsado.
                            clase &= " active PWformulario_menu_btn_pushed " & T.CssClassPulsado
                        End If
                        TD.Attributes("class") = clase
                    End If

                ElseIf pFormulario.Estilo = eEstiloTabs.DivDesplegables Then

                ElseIf pFormulario.Estilo = eEstiloTabs.Arbol Then
                    If pArbol IsNot Nothing Then
                        ' Every node first goes back to the dot icon, and then only the selected
                        ' node gets the selected icon. Nodes with another icon keep it.
                        pPonerIconos_rec(pArbol.Nodes)
                        If pArbol.SelectedNode IsNot Nothing Then
                            pArbol.SelectedNode.ImageUrl = IIf( _
                                pArbol.SelectedNode.ImageUrl = UrlIcoXNombre("form_arbol_sel.gif", MiCom) Or _
                                pArbol.SelectedNode.ImageUrl = UrlIcoXNombre("form_arbol_dot.gif", MiCom), _
                                UrlIcoXNombre("form_arbol_sel.gif", MiCom), pArbol.SelectedNode.ImageUrl)
                        End If

                    End If
                End If
                i += 1
            Next
        End If
    End Sub
    ''' <summary>
    ''' Walks the whole tree depth first and swaps the selected icon for the dot icon. A "NO" node
    ''' keeps its own icon, but its children are still visited.
    ''' </summary>
    Private Sub pPonerIconos_rec(ByVal C As TreeNodeCollection)
        For Each CC As TreeNode In C
            If CC.Value <> "NO" Then CC.ImageUrl = IIf(CC.ImageUrl = UrlIcoXNombre("form_arbol_sel.gif", MiCom), UrlIcoXNombre("form_arbol_dot.gif", MiCom), CC.ImageUrl)
            pPonerIconos_rec(CC.ChildNodes)
        Next
    End Sub
    ''' <summary>
    ''' Returns the form to its first tab and refreshes the tab styles at once.
    ''' </summary>
    Public Sub ResetHiddenINFO_TabVisible()
        HiddenINFO_TabVisible.Value = "0"
        ActualizarEstiloDeLosTabs()
    End Sub

    ''' <summary>
    ''' Returns the stored tab index, converted from the hidden field's text, or -1 when the hidden
    ''' field has not been created yet.
    ''' </summary>
    Public ReadOnly Property TabVisible() As Integer
        Get
            If HiddenINFO_TabVisible IsNot Nothing Then
                Return HiddenINFO_TabVisible.Value
            End If
            Return -1
        End Get
    End Property
#End Region

    Protected Sub ButtonGuardar_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs)
        ' Records whether the record was new before saving, because saving gives it an identifier.
        Dim LbIdentificadorVacio As Boolean = pFormulario.IdRegistroDatos = ""

        If Me.VolcarDatosYGuardar_(, , , False) Then
            If LbIdentificadorVacio Then
                ' Only a record that was new when the save began causes a rebuild, so the control
                ' shows the record just stored. Validation after the save is switched off for this
                ' button.
                ConstruirControl(pSoloLectura, pAdicionalTop, pAdicionalLeft, False, False)
            End If
        End If
    End Sub
    Protected Sub ButtonAniadir_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs)
        pNuevo()
    End Sub
    ''' <summary>
    ''' Deletes the current record and then hides the control, whether the delete succeeded or not.
    ''' </summary>
    Protected Sub ButtonBorrar_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs)

        ' With no record loaded there is nothing to delete, so the button acts as "new".
        If pFormulario.IdRegistroDatos = "" Then

            pNuevo()
            Exit Sub
        End If

        Dim MsgError As String = String.Empty

        If Not Me.pFormulario.EliminarRegistroDelFormulario(pFormulario.IdRegistroDatos, MsgError, False) Then
            ' A failed delete is reported only when it returns a message; a silent failure shows
            ' no alert.
            If Not cUtilCadena.IsNull(MsgError) Then
                cUtilMisc.LogErrorYAlert(Me, MsgError, MiCom, "ButtonBorrar_Click[" & Me.NombreFormulario & "]", pPag, "MyBody")
            End If
        End If
        Me.Visible = False
    End Sub
    Public Sub LinkButtonGuardar_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.VolcarDatosYGuardar_(, , , False)
    End Sub
    ''' <summary>
    ''' Clears the form data and rebuilds the control only if the clearing succeeded. Exceptions are
    ''' logged and shown as an alert, not passed on to the caller.
    ''' </summary>
    Private Sub pNuevo()
        Try

            If pFormulario.LimpiarDatosDelFormulario(True) Then
                ConstruirControl(pSoloLectura, pAdicionalTop, pAdicionalLeft, False, False)
            End If
        Catch exc As Exception
            cUtilMisc.LogExcepcionYAlert(Me, exc, MiCom, "pNuevo[" & Me.NombreFormulario & "]", pPag, "MyBody")
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Moves the posted values into the form with Web2Form and saves it with SaveForm_, both
    ''' writing into the same message buffer. Any message from either step is logged, copied into
    ''' Mensaje and makes the function return False, even when the save itself went through.
    ''' </summary>
    Public Function VolcarDatosYGuardar_( _
            Optional ByVal aIdRegistroDatos As String = "", _
            Optional ByRef Mensaje As String = "", _
            Optional ByVal SeValidaElFormularioAntesDeGuardar As Boolean = True, _
            Optional ByVal SeValidaElFormularioDEspuesDeGuardar As Boolean = True, _
            Optional ByVal GrabarSiempre As Boolean = False, _
            Optional ByVal InsertarNuevoRegistro As Boolean = True) As Boolean

        Dim Res As Boolean = False
        Try
            Dim LsMsg As String = String.Empty
            If Me.Web2Form(LsMsg) Then
                If Me.SaveForm_(aIdRegistroDatos, LsMsg, SeValidaElFormularioAntesDeGuardar, SeValidaElFormularioDEspuesDeGuardar, GrabarSiempre, InsertarNuevoRegistro, False) Then
                    ' Clearing the touch marker tells the unsaved-changes check on the page that
                    ' nothing is pending after a successful save.
                    If ComprobarCambiosAntesDeSalir Then Ref2HiddenControlTouch.Value = String.Empty

                    ' Field after-save actions run only once SaveForm_ has succeeded.
                    AccionesDepuesDeGuardarElformulario()

                    Res = True
                End If
            End If
            If Not cUtilCadena.IsNull(LsMsg) Then
                cUtilMisc.LogErrorYAlert(Me, LsMsg, MiCom, "cControlFormulario.VolcarDatosYGuardar", pPag, "MyBody")
                Mensaje = LsMsg
                Return False
            End If

            Res = True
        Catch exc As Exception
            cUtilMisc.LogExcepcionYAlert(Me, exc, MiCom, "VolcarDatosYGuardar[" & Me.NombreFormulario & "]", pPag, "MyBody")
            ' The exception text is added to any text already in Mensaje, separated by CR LF; when
            ' Mensaje is empty it becomes the whole message.
            Mensaje &= IIf(Mensaje = "", "", Chr(13) & Chr(10)) & exc.Message
            Return False
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Lets each field control run its own after-save step, in the order of ControlesPararaCampos.
    ''' </summary>
    Public Sub AccionesDepuesDeGuardarElformulario()
        Dim Campo As cControlCampo
        For Each Campo In ControlesPararaCampos
            Campo.AccionesDespuesDeGuardar()
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string unless an associated form exists and its hosting control has been
    ''' created.
    ''' </summary>
    Public Function IDControlFormularioModal() As String
        If pFormulario.FormularioAsociado Is Nothing Then Return String.Empty
        If pControlParaCrearFormulariosModales Is Nothing Then Return String.Empty
        Return pControlParaCrearFormulariosModales.IDContenedorGeneral
    End Function
    ''' <summary>
    ''' Creates the hidden control that will host the associated form when one is set. Inside a
    ''' subform design element it is created only if that element's tab matches the associated
    ''' form's AuxTab_. The bifurcation variant is used when FormularioAsociado_Bifurcacion is set,
    ''' and the rendering mode decides whether the controls are added in responsive or generic
    ''' layout. Exceptions are shown as an alert.
    ''' </summary>
    Public Overridable Sub CrearControlParaPosiblesFormulariosModales()
        Try
            If pFormulario.FormularioAsociado IsNot Nothing Then
                'sobre que TAB?

                If pControlElementoDisenoSubformularioContenedor IsNot Nothing Then
                    Dim aTab As String = pControlElementoDisenoSubformularioContenedor.IdTab

                    If aTab <> pFormulario.FormularioAsociado.AuxTab_ Then Exit Sub

                End If


                If pFormulario.FormularioAsociado_Bifurcacion Is Nothing Then
                    pControlParaCrearFormulariosModales = New cControlFormularioAsociado(pPag, pFormulario.FormularioAsociado)
                Else
                    pControlParaCrearFormulariosModales = New cControlFormularioAsociado_Bifurcacion(pPag, pFormulario.FormularioAsociado)
                End If

                pControlParaCrearFormulariosModales.MiControlFormularioContenedor = Me

                pControlParaCrearFormulariosModales.CampoFormulario = Nothing
                pControlParaCrearFormulariosModales.CampoContenedor = Me.CampoContenedor
                pControlParaCrearFormulariosModales.NombreCampoDatos = String.Empty
                pControlParaCrearFormulariosModales.NombreControl = "ControlParaCrearFormulariosModales_" & NombreControl
                pControlParaCrearFormulariosModales.Visible = False

                ' This control gets an ID only when it has none, so any ID it already has is kept.
                If cUtilCadena.IsNull(Me.ID) Then Me.ID = "ControlParaCrearFormulariosModalesP_" & NombreControl


                Select Case ModoRenderizacion
                    Case eModoRenderizacion.Tablas_RWDSL
                        pControlParaCrearFormulariosModales.AddControls_ParaResponsive(Me, pFormulario.FormularioAsociadoSL, True, True)
                    Case Else
                        pControlParaCrearFormulariosModales.AddControls_Generico(Me, pFormulario.FormularioAsociadoSL, True, True, 0, 0, True)
                End Select


            End If
        Catch exc As Exception
            cUtilMisc.MensajeAlert(New cCIBException(exc.Message), MiCom, "VolcarDatosYGuardar", eTiposDeAlert.Excepcion, pPag, "MyBody")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the associated form in the model first and then its hosting control. It returns False
    ''' if the model build fails, if no associated form results, or if no hosting control exists
    ''' afterwards.
    ''' </summary>
    Public Function ConstruirFormularioModal(ByVal aNbForm As String, ByVal aIdForm As String, ByVal SL As Boolean, ByVal MostrarBotonDeGrabar As Boolean, ByVal MiControlContenedor As cControlCampoConFormularioModal, ByVal RefrescarformularioPadreAlSalir As Boolean, ByVal aIdFormPadre As String, ByVal aTab As String) As Boolean
        Try
            If Not pFormulario.ConstruirFormularioAsociado(aNbForm, aIdForm, SL, MostrarBotonDeGrabar, RefrescarformularioPadreAlSalir, aIdFormPadre, aTab) Then Return False

            If pFormulario.FormularioAsociado Is Nothing Then Return False
            CrearControlParaPosiblesFormulariosModales()
            If pControlParaCrearFormulariosModales Is Nothing Then Return False
            Return True
        Catch exc As Exception
            cUtilMisc.MensajeAlert(New cCIBException(exc.Message), MiCom, "ConstruirFormularioModal", eTiposDeAlert.Excepcion, pPag, "MyBody")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks up through containing cControlFormularioAsociado controls until it finds the control
    ''' whose Formulario is the same instance (a reference comparison). It returns Nothing when the
    ''' chain ends without a match.
    ''' </summary>
    Public Function pBuscarControlFormularioAReordenar(ByVal FormularioAReordenar As cCatalogFormulario) As cControlFormulario
        Dim CFA As cControlFormularioAsociado
        If Formulario Is FormularioAReordenar Then Return Me
        If TypeOf CampoContenedor Is cControlFormularioAsociado Then
            CFA = CampoContenedor
            Return CFA.MiControlFormularioContenedor.pBuscarControlFormularioAReordenar(FormularioAReordenar)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops the associated form and rebuilds this control, passing on whether the parent was asked
    ''' to refresh when the modal closes.
    ''' </summary>
    Public Overridable Function DestruirFormularioModal() As Boolean
        pFormulario.FormularioAsociado = Nothing
        ReConstruirControl(pFormulario.FormularioAsociado_RefrescarPadreAlSalir, True, True)
        Return True
    End Function


    ''' <summary>
    ''' Works on a container whose ID contains the marker. For the ID "CAMPOFORM_DIVFORM7" the
    ''' suffix is "7" and the table searched for is "CAMPOFORM_TABLACONTROLESFORM7". It offsets that
    ''' table by the modal layer's width, marks the li of the stored tab as active, and shows the
    ''' matching view. Any exception becomes an alert with no MiCom.
    ''' </summary>
    Public Shared Sub CosasQueHacerSiEsUnCampoFormulario(ByRef C As Control, ByRef P As Page)
        Try

            If Not C.ID.Contains("CAMPOFORM_DIVFORM") Then Exit Sub
            Dim IDF As String = C.ID.Replace("CAMPOFORM_DIVFORM", String.Empty)
            Dim Tabla As Table
            Tabla = DirectCast(C.FindControl("CAMPOFORM_TABLACONTROLESFORM" & IDF), Table)

            If Tabla IsNot Nothing Then
                Tabla.Style("left") = DirectCast(P.Form.FindControl("DivCapaModal"), HtmlGenericControl).Style("width")
            End If

            Dim divtabsFO As HtmlGenericControl = C.FindControl("TablaTabsFormulario_" & IDF)
            If divtabsFO IsNot Nothing Then
                For Each CCT As HtmlGenericControl In divtabsFO.Controls
                    If CCT.TagName.ToLower = "ul" Then
                        ' Tab headers are restyled only when the list has more than one child
                        ' control.
                        If CCT.Controls.Count > 1 Then
                            Dim Hidden As HiddenField = C.FindControl("CAMPOFORM_HIDDENTABVISIBLE" & IDF)
                            If Hidden IsNot Nothing Then
                                ' An empty hidden value is treated as tab 0 and stored as "0".
                                If cUtilCadena.IsNull(Hidden.Value) Then Hidden.Value = "0"
                                Dim i As Integer = 0
                                For Each CLI As HtmlGenericControl In CCT.Controls
                                    If CLI.TagName.ToLower = "li" Then
                                        CLI.Attributes("class") = IIf(Val(Hidden.Value) = i, " active PWformulario_menu_btn_pushed ", " PWformulario_menu_btn ")
                                        ' Only li elements are counted, so other children of the
                                        ' list do not shift the tab indexes.
                                        i += 1
                                    End If
                                Next

                                Dim Multiview As MultiView = C.FindControl("CAMPOFORM_DIVFORM_MULTIVIEW" & IDF)
                                ' With no views the index is set to 0; otherwise the view follows
                                ' the stored tab.
                                If Multiview.Views.Count = 0 Then
                                    Multiview.ActiveViewIndex = 0
                                Else
                                    Multiview.ActiveViewIndex = Val(Hidden.Value)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Catch exc As Exception
            cUtilMisc.MensajeAlert(New cCIBException(exc.Message), Nothing, "CosasQueHAcerSiEsUncampoformulario", eTiposDeAlert.Excepcion, P, "MyBody")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the script for asynchronous calculations. When the feature is disabled it returns an
    ''' empty div, so callers can always add the result. The template's placeholders receive the
    ''' control name, form name, record identifier and session ID, then every field's and design
    ''' element's calculation script is appended before GETFORM_FIN.
    ''' </summary>
    Protected Function pScriptSParaCalculosAjax() As Control
        If Not cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) Then Return New System.Web.UI.HtmlControls.HtmlGenericControl("div") 'no toca 

        Dim AuxiliarForm As String = pGetFormFunction_.Replace("[SUSTITUIR_X_NOMBRECONTROL]", NombreControl)
        AuxiliarForm = AuxiliarForm.Replace("[SUSTITUIR_X_NOMBREFORMULARIO]", pFormulario.Nombre)
        AuxiliarForm = AuxiliarForm.Replace("[SUSTITUIR_X_ID]", Me.pFormulario.IdRegistroDatos)
        AuxiliarForm = AuxiliarForm.Replace("[SUSTITUIR_X_IDSESSION]", pPag.Session.SessionID)

        Dim sB As New System.Text.StringBuilder(AuxiliarForm)
        Dim Campo As cControlCampo
        For Each Campo In ControlesPararaCampos
            sB.AppendLine(Campo.ControlCalculo_JsParaAjax)
        Next
        Dim ElDiseño As cControlElementoDiseno
        For Each ElDiseño In ControlesPararaElementosDisenio
            sB.AppendLine(ElDiseño.ControlCalculo_JsParaAjax)
        Next
        sB.AppendLine(GETFORM_FIN)
        Return cUtilMisc.fAux_Script(sB.ToString)
    End Function

    ''' <summary>
    ''' Rebuilds the outer container: the A div is nested in the R div, and a new MultiView is added
    ''' to the A div.
    ''' </summary>
    Protected Overridable Sub Form2Web_Aux_Construir_ContenendorGeneralDelformulario(ByVal MultiviewUnico As Boolean)
        InnerFormularioRDiv.Controls.Clear()
        InnerFormularioADiv.Controls.Clear()

        InnerFormularioRDiv.Controls.Add(InnerFormularioADiv)
        InnerFormularioRDiv.Attributes("class") = " PWFondoFormularioIntR "
        InnerFormularioADiv.Attributes("class") = " PWFondoFormularioIntA "

        MultiViewformulario = New MultiView
        MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & Me.NombreControl

        ' In single-view mode every tab shares one view that stays active. Otherwise views are
        ' added one per tab in the order of Tabs, with IDs taken from each tab's Id.
        If MultiviewUnico Then
            Dim pVistaUnica As New View
            pVistaUnica.ID = "FORM_VIEWTAB_" & Me.NombreControl
            MultiViewformulario.Views.Add(pVistaUnica)
            MultiViewformulario.ActiveViewIndex = 0
        Else
            If Me.Formulario.Tabs.Count > 0 Then
                Dim VistaTemp As View
                For Each TabTemp As _Apunte.cCatalogFormularioTab In Me.pFormulario.Tabs
                    VistaTemp = New View
                    VistaTemp.ID = "FORM_VIEWTAB_" & Me.NombreControl & CType(TabTemp, cCatalogFormularioElementoGenerico).Id
                    MultiViewformulario.Views.Add(VistaTemp)
                Next
            End If
        End If
        Try
            InnerFormularioADiv.Controls.Add(MultiViewformulario)
        Catch exc As Exception
            InnerFormularioADiv.Controls.Add(MultiViewformulario)
        End Try


    End Sub
End Class
