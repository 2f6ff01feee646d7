' Builds the server-side control tree of a form panel, with ConstruirControl as the entry point.
' It clears and frames the panel, adds the hidden tab-state field, hidden button and per-control
' script, and adds the change-tracking field. It then lays out the form as a section tree, an
' extension tab bar or a plain list, according to pFormulario.Estilo. The builders share fields
' such as InnerDiv, HiddenINFO_TabVisible, InnerFormularioRDiv, pControlesDeLosTabs and
' NombreTab2NumOrden. AniadirVisibilidadTabs must run before CargarTabs, because CargarTabs reads
' and defaults the hidden tab value.
Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports _Apunte
Imports _Comunes


Partial Public Class cControlFormulario
    Inherits System.Web.UI.WebControls.Panel








    Protected Overridable Sub Inicializar_y_Construir_Controles_Marco()

        ' Clearing first lets a rebuild of the same control start from an empty tree instead of
        ' piling duplicate children and IDs onto the previous ones.
        Me.Controls.Clear()
        Me.CssClass = " PWFondoFormularioExt " 'El contenedor  del formulario debe mostrarse con el estilo del contenedor tipico del PW

        InnerDiv = New HtmlGenericControl("div")
        InnerDiv.ID = "InnerDiv_" & Me.NombreControl

        InnerDiv.Attributes("class") = " PWFondoFormulario  PWFondoFormularioInt  PWPA"

        ' Forms opened in design mode get an extra class so they render differently from normal
        ' runtime forms.
        If pFormulario.MiEsquemaXML.Desarrollo Then

            InnerDiv.Attributes("class") &= " PWDISENO "

        End If


        InnerDiv.Style("textalign") = "left"
        Me.Controls.Add(InnerDiv)
        ' Tagging runs after InnerDiv is in the tree, so the designer buttons it may create land
        ' inside the inner frame.
        IdentificarEsteformulario(InnerDiv)


    End Sub


    Protected Overridable Sub IdentificarEsteformulario(InnerDivcontrol As HtmlGenericControl)

        If pFormulario Is Nothing Then Exit Sub

        ' The lowercased, trimmed form name is the key client script can use to match this panel
        ' with the designer buttons, which carry the same attribute.
        Me.Attributes("data-nbform") = pFormulario.Nombre.ToLower.Trim

        Me.Attributes("class") &= " PWFormulario "



        ' The designer shortcuts appear only when design tools are visible to the user and the
        ' form is not already in design mode; the top padding makes room for them.
        If Me.MiCom.DesarrolloVisible AndAlso Not Me.pFormulario.MiEsquemaXML.Desarrollo Then
            InnerDivcontrol.Style("padding-top") = "5px"

            Me.CrearBotonDiseniaEsteFormulario(InnerDivcontrol, pFormulario)

            cUtilDiseno.AniadeScript_DiseniarEsteFormulario(Me.pPag)
        End If


    End Sub


    Protected Sub CrearBotonDiseniaEsteFormulario(ByVal Contenedor As HtmlControl, aForm As cCatalogFormulario)

        ' The ID joins the control name, "F" and the hash of the normalized form name, with "-"
        ' turned into "_" because the hash can be negative: hash -4711 gives "..._Fx_4711" style
        ' suffix "F_4711". If such a button already exists in the container, the whole pair is
        ' skipped, so repeated calls add nothing twice.
        If Contenedor.FindControl("DisthisForm_" & Me.NombreControl & "F" & aForm.Nombre.ToLower.Trim.GetHashCode.ToString.Replace("-", "_")) IsNot Nothing Then Exit Sub
        Dim InnerA As New HtmlGenericControl("span")
        InnerA.ID = "DisthisForm_" & Me.NombreControl & "F" & aForm.Nombre.ToLower.Trim.GetHashCode.ToString.Replace("-", "_")
        InnerA.Attributes("data-nbform") = aForm.Nombre.ToLower.Trim
        ' A " cond " class marks buttons that belong to a conditional form, so they can be styled
        ' apart from the main form's buttons.
        InnerA.Attributes("class") = " PWDiseniar form " & IIf(aForm.SoyFormularioCondicionalDe IsNot Nothing, " cond ", String.Empty)

        Dim Mensaje As String = IIf(aForm.SoyFormularioCondicionalDe IsNot Nothing, "¬Diseñar el formulario condicional", "¬Diseñar este formulario")

        cUtilMisc.faux_set_tooltip(pPag, InnerA, Me.MiCom.GetWord(Mensaje) & vbCrLf & "[" & aForm.Nombre & "]", cUtilMisc.TooltipPosition.bottom)

        Contenedor.Controls.Add(InnerA)

        Dim InnerB As New HtmlGenericControl("span")
        InnerB.ID = "ActXMLForm_" & Me.NombreControl & "F" & aForm.Nombre.ToLower.Trim.GetHashCode.ToString.Replace("-", "_")
        InnerB.Attributes("data-nbform") = aForm.Nombre.ToLower.Trim
        ' The record id lets the XML-refresh button identify the stored form record, not just its
        ' name.
        InnerB.Attributes("data-idform") = aForm.IdRegistroDatos
        InnerB.Attributes("class") = " PWDiseniar xml " & IIf(aForm.SoyFormularioCondicionalDe IsNot Nothing, " cond ", String.Empty)

        cUtilMisc.faux_set_tooltip(pPag, InnerB, MiCom.GetWord("¬Actualizar esquema XML") & vbCrLf & "[" & aForm.Nombre & "]", cUtilMisc.TooltipPosition.bottom)

        Contenedor.Controls.Add(InnerB)

        ' Recursion adds a designer/XML button pair for each form in the conditional chain; the
        ' empty Literal sits between the pairs as a separator.
        If aForm.FormularioCondicional IsNot Nothing Then
            Contenedor.Controls.Add(New Literal)
            CrearBotonDiseniaEsteFormulario(Contenedor, aForm.FormularioCondicional)
        End If


    End Sub


    ''' <summary>
    ''' Entry point for building the whole form; every failure is logged and alerted through the
    ''' Catch and not rethrown, so a half-built tree can remain on the page.
    ''' </summary>
    Public Overridable Sub ConstruirControl(Optional ByVal SoloLectura As Boolean = False, Optional AdicionalTop As Integer = 0, Optional AdicionalLeft As Integer = 0, Optional CambioFormularioEnPostback As Boolean = False, Optional EsUnaReconstruccionDelControl As Boolean = False)
        Try

            Dim IdFormTemp As String = Me.NombreControl


            Me.SetSoloLectura = SoloLectura
            pAdicionalTop = AdicionalTop
            pAdicionalLeft = AdicionalLeft

            ' Without a catalog form there is nothing to build; the read-only flag and offsets are
            ' still stored.
            If Me.pFormulario Is Nothing Then Exit Sub
            If Not EsUnaReconstruccionDelControl Then
                ' The visit is audited only on a first build, not on rebuilds of the same control.
                ' The last argument is True when the form is opened editable.
                cAuditoria.LogAudit_Formulario_(Me.MiCom, cAuditoria.eAuditoriaAccion.Visita, Me.pFormulario, IIf(SoloLectura, False, True))
            End If
            Inicializar_y_Construir_Controles_Marco()
            ConstruirBoton_Submit()
            ' On a rebuild the currently selected tab is carried over; on a first build it starts
            ' empty.
            AniadirVisibilidadTabs(EsUnaReconstruccionDelControl)
            AniadirControlDeCambios()

            ' Comparison data is loaded only for forms flagged to show differences, before the
            ' layout builders run and render the fields.
            If pFormulario.ConDiferencias Then
                Datos2Compare = pFormulario.Get_DatosComparacion
            End If

            Select Case pFormulario.Estilo

                Case cCatalogFormulario.eEstiloTabs.Arbol_de_secciones
                    ConstruirFormularioYArbol(CambioFormularioEnPostback, EsUnaReconstruccionDelControl)
                Case cCatalogFormulario.eEstiloTabs.Tabs_En_Extension
                    ConstruirFormularioYTab(CambioFormularioEnPostback)
                Case Else
                    ConstruirFormularioModoLista(CambioFormularioEnPostback)
            End Select


            ' The modal-forms container is created for every form except editable field-embedded
            ' forms.
            If Not TypeOf (Me) Is cControlFormularioCampoformularioEditable Then
                Me.CrearControlParaPosiblesFormulariosModales()
            Else
                Dim aa As Integer = 0
            End If

        Catch ex As Exception

            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "ConstruirControl[" & Me.NombreFormulario & "]", pPag, "MyBody")

        End Try
    End Sub
    ''' <summary>
    ''' Lays out a one-row table whose left cell holds the section tree and whose right cell holds
    ''' the form div. The table is added to the panel before CargarArbol and Form2Web fill it.
    ''' </summary>
    Protected Sub ConstruirFormularioYArbol(CambioFormularioEnPostback As Boolean, EsUnaReconstruccionDelControl As Boolean)
        Try

            InnerTablaParaArbol.Rows.Add(TRParaArbol)
            TRParaArbol.Cells.Add(TDParaArbol)
            TRParaArbol.Cells.Add(TDParaFormularioArbol)

            TRParaArbol.Style("height") = "100%"
            TRParaArbol.Style("vertical-align") = "top"

            TDParaArbol.Style("height") = "100%"
            TDParaFormularioArbol.Style("height") = "100%"
            InnerTablaParaArbol.Style("height") = "100%"
            InnerTablaParaArbol.Style("text-align ") = "left"
            InnerTablaParaArbol.Style("width") = "100%"

            InnerFormularioRDiv.Style("height") = "100%"
            InnerFormularioRDiv.Style("width") = "100%"

            TDParaFormularioArbol.Controls.Add(InnerFormularioRDiv)

            Me.pControlsAdd_(InnerTablaParaArbol)

            CargarArbol(CambioFormularioEnPostback, EsUnaReconstruccionDelControl)
            Form2Web(CambioFormularioEnPostback)

            ' Sizing runs after CargarArbol because pArbol may only exist then, and it may still
            ' be Nothing. In a normal window the form cell is Anchoform px wide and the tree is
            ' 15px taller than the form: Altoform 500 gives 515px.
            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.TodoElFormularioVisibleEnUnaVentana Then
                TDParaFormularioArbol.Style("width") = "100%"
                If pArbol IsNot Nothing Then pArbol.Style("height") = "100%"
            Else
                TDParaFormularioArbol.Style("width") = Anchoform.ToString & "px"
                If pArbol IsNot Nothing Then pArbol.Style("height") = (Altoform + 15).ToString & "px"
            End If

        Catch ex As Exception

            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "ConstruirFormularioYArbol[" & Me.NombreFormulario & "]", pPag, "MyBody")

        End Try
    End Sub
    Protected Sub ConstruirFormularioYTab(CambioFormularioEnPostback As Boolean)

        ' The tab bar is built before Form2Web, and CargarTabs adds it to the panel first, so the
        ' toolbar comes before the form div.
        Me.CargarTabs()
        Me.Form2Web(CambioFormularioEnPostback)

        Me.pControlsAdd_(InnerFormularioRDiv)

    End Sub
    Protected Sub ConstruirFormularioModoLista(CambioFormularioEnPostback As Boolean)

        Form2Web(CambioFormularioEnPostback)

        Me.pControlsAdd_(InnerFormularioRDiv)

    End Sub
    ''' <summary>
    ''' On the first build the hidden field is created and added. On a rebuild the panel was cleared
    ''' but the field reference survives, so the page is searched for its ID and the field is
    ''' re-added only if no control with that ID is found, which avoids duplicate IDs.
    ''' </summary>
    Public Overridable Sub AniadirControlDeCambios()
        If pRef2HiddenControlTouch Is Nothing And IncluirControlDeCambiosPropioAlCrearElFormulario Then
            pRef2HiddenControlTouch = New HiddenField
            pRef2HiddenControlTouch.ID = IDHiddenINFO_TouchedForm & Me.NombreControl
            Me.pControlsAdd_(pRef2HiddenControlTouch)
        ElseIf Not Me.pControlsContains(pRef2HiddenControlTouch) And IncluirControlDeCambiosPropioAlCrearElFormulario Then

            Dim temp As Control = Me.pPag
            Dim HcambiosTemp As Control = cUtilMisc.MyFindControl(temp, Me.pRef2HiddenControlTouch.ID)
            Me.pPag = temp
            If HcambiosTemp Is Nothing Then
                Me.pControlsAdd_(pRef2HiddenControlTouch)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The hidden field is recreated on every build because Inicializar_y_Construir_Controles_Marco
    ''' cleared the old one. When ConservarValorTabVisible is set, the previous selected-tab index
    ''' is copied over first.
    ''' </summary>
    Public Overridable Sub AniadirVisibilidadTabs(ConservarValorTabVisible As Boolean)


        Dim TabVisibleValue As String = ""
        If ConservarValorTabVisible And HiddenINFO_TabVisible IsNot Nothing Then
            TabVisibleValue = HiddenINFO_TabVisible.Value
        End If

        HiddenINFO_TabVisible = New HiddenField
        HiddenINFO_TabVisible.ID = IDHiddenINFO_TabVisible & Me.NombreControl
        HiddenINFO_TabVisible.Value = TabVisibleValue
        Me.pControlsAdd_(HiddenINFO_TabVisible)


        ' The invisible button gives client script a server Click to trigger, which is handled by
        ' BTCambiaTab_Click.
        ButtonTouchedTab.ID = IDButtonTouchedTab & Me.NombreControl
        ButtonTouchedTab.Style("display") = "none"
        AddHandler ButtonTouchedTab.Click, AddressOf BTCambiaTab_Click
        Me.pControlsAdd_(ButtonTouchedTab)

        ' The script template gets the control name in place of *SUSTITUIR*, producing the
        ' per-control VisibilidadTab function that the tab items call in CargarTabs.
        Me.pControlsAdd_(cUtilMisc.fAux_Script(ScriptVisibilidadTab.Replace("*SUSTITUIR*", Me.NombreControl)))


    End Sub


    ''' <summary>
    ''' Builds the toolbar of tab items plus Save/New buttons. It uses the onload calculation of
    ''' each tab to decide its visibility and caption, and records the tab-to-ordinal maps used
    ''' elsewhere.
    ''' </summary>
    Protected Sub CargarTabs()

        If pFormulario Is Nothing Then Exit Sub

        Try

            pControlesDeLosTabs = New Collection

            Dim EsEstiloConTabs As Boolean = (pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Tabs_Normal Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Scroll_Zona_ID Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Scroll_Zona_Nombre Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.No_Consolidar_Tabs Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Tabs_Ninguno)
            Dim Tabs_Toolbar_InsideHead As Boolean = (pFormulario.Estilo <> cCatalogFormulario.eEstiloTabs.Tabs_En_Extension)
            InnerTabDiv.Controls.Clear()
            Dim TieneTABs As Boolean = False
            Dim TieneBotones As Boolean = False

            ' Read-only or nested forms split the reserved space by the tab count, minimum 1.
            ' Editable forms add one extra share for the buttons: with 3 tabs the divisor is 3 or
            ' 4.
            If pSoloLectura Or Me.CampoContenedor IsNot Nothing Then
                Dim EspacioReservadoParaTabs As Integer = Math.Truncate(ESPACIO_RESERVADO_PARA_ARBOL_MINIMO / IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1))

            Else

                Dim EspacioReservadoParaTabs As Integer = Math.Truncate(ESPACIO_RESERVADO_PARA_ARBOL_MINIMO / (IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1) + 1))

            End If

            Dim TablaTab As New HtmlGenericControl("div")
            Dim UL_Tabs As New HtmlGenericControl("ul")
            Dim UL_Buttons As New HtmlGenericControl("ul")

            ' Tab styles get a leading named anchor "_ANCH_0" that in-page links can jump to.
            If EsEstiloConTabs Then
                Dim AnchLink As New HtmlAnchor

                AnchLink.ID = Me.NombreControl & "_ANCH_0"
                AnchLink.Name = Me.NombreControl & "_ANCH_0"
                TablaTab.Controls.Add(AnchLink)
            End If


            TablaTab.Attributes("class") = IIf(Tabs_Toolbar_InsideHead, " PWformulario_menu ", " btn-toolbar PWformulariolista_menu ")
            TablaTab.ID = "TablaTabsFormulario_" & Me.NombreControl
            UL_Tabs.Attributes("class") = IIf(Tabs_Toolbar_InsideHead, " nav nav-tabs ", " btn-group ")
            UL_Buttons.Attributes("class") = " PWcabecera_toolbar "
            UL_Buttons.Style("display") = "inline"

            ' CountVisibles starts at the tab count and drops once for each tab whose onload
            ' result is static, or hidden while CONFIG_FORM_OCULTAR_TAB_UNICO is enabled. Example:
            ' 3 tabs with one hidden and the flag on gives 2, so a tab strip is built.
            ' Calculations with no cached result are run here once.
            Dim CountVisibles As Integer
            CountVisibles = pFormulario.Tabs.Count
            For Each aTabBasico As cCatalogFormularioTab In pFormulario.Tabs
                If aTabBasico.Calculo_OnLoad IsNot Nothing Then
                    Dim RES As cCalculoResultado_ParaTabOnload = aTabBasico.Calculo_OnLoad.Resultado
                    If RES Is Nothing Then
                        RES = pEjecutarCalculoDelTabOBloque(aTabBasico)

                    End If
                    If RES IsNot Nothing Then
                        If RES.Visible = cTabOnLoad_Actions.Tab_not_visible And Me.MiCom.Habilitado("CONFIG_FORM_OCULTAR_TAB_UNICO") Then
                            CountVisibles -= 1
                        ElseIf RES.Estatico = cTabOnLoad_Actions.No_Desvanecer Then
                            CountVisibles -= 1
                        End If
                    End If
                End If

            Next

            Dim CountEnViewOrd As Integer = 0
            ' An empty selection defaults to "0", so the first tab is marked active on a first
            ' load.
            If HiddenINFO_TabVisible.Value = String.Empty Then HiddenINFO_TabVisible.Value = "0"

            If CountVisibles > 1 Then

                NombreTab2NumOrden = New Collection
                Dim NombreTabOfTab As String
                For Each aTab As cCatalogFormularioTab In pFormulario.Tabs

                    Dim MStrNombre As String = aTab.Titulo_
                    Dim VALTRUE As Boolean = True
                    Dim RESVALFALSE As Boolean = False

                    Dim VALCanModificar As Boolean = Not pSoloLectura

                    If aTab.Calculo_OnLoad IsNot Nothing Then

                        Dim RES As cCalculoResultado_ParaTabOnload = aTab.Calculo_OnLoad.Resultado

                        If RES IsNot Nothing Then
                            ' Hidden or static tabs are skipped but still consume an ordinal. Tabs
                            ' A, B hidden, C get ordinals 0, 1, 2, so C's onclick passes 2 and
                            ' stays aligned with its position in pFormulario.Tabs.
                            If RES.Visible = cTabOnLoad_Actions.Tab_not_visible Or RES.Estatico = cTabOnLoad_Actions.No_Desvanecer Then
                                CountEnViewOrd += 1
                                aTab.Visible = False
                                Continue For

                            ElseIf RES.ModificarCampo Then

                                ' A calculation that modifies the field supplies the caption in
                                ' place of the catalog title.
                                MStrNombre = CStr(RES.Resultado)

                            End If
                        End If

                        aTab.Visible = True

                    End If
                    Dim LI_Tab As New HtmlGenericControl("li")
                    Dim AnchLink As New HtmlAnchor()
                    AnchLink.HRef = "#"
                    LI_Tab.Controls.Add(AnchLink)
                    If Tabs_Toolbar_InsideHead Then

                        LI_Tab.Attributes("onclick") = "javascript:VisibilidadTab" & Me.NombreControl & "(" & CountEnViewOrd.ToString & ");"
                        LI_Tab.ID = IDTdTab & Me.NombreControl & CountEnViewOrd.ToString
                        Dim ControlesDeEste_TAB As New ArrayList


                        ControlesDeEste_TAB.Add(LI_Tab)

                        ' Keyed by tab Id, so a duplicate Id raises an error that the outer Catch
                        ' logs, abandoning the rest of the toolbar.
                        pControlesDeLosTabs.Add(ControlesDeEste_TAB, aTab.Id)

                        LI_Tab.Attributes("class") = " PWformulario_menu_btn " & aTab.CssClass

                        ' Only the item whose ordinal equals the hidden field value gets the
                        ' active classes plus the tab's own pushed class.
                        If HiddenINFO_TabVisible.Value = CountEnViewOrd.ToString Then
                            LI_Tab.Attributes("class") &= " active PWformulario_menu_btn_pushed " & aTab.CssClassPulsado
                        End If

                        AnchLink.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, MStrNombre))
                    Else
                        If EsEstiloConTabs Then
                            AnchLink.HRef = "#" & Me.NombreControl & "_ANCH_" & (CountEnViewOrd + 1).ToString()
                            AnchLink.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, MStrNombre))
                        End If
                    End If

                    ' The map uses the normalized catalog title, not the calculated caption, and
                    ' keeps the first ordinal when two titles normalize alike.
                    NombreTabOfTab = _Comunes.cUtilCadena.NormalizarCadenaParaComparaciones(aTab.Titulo_)

                    If Not NombreTab2NumOrden.Contains(NombreTabOfTab) Then
                        NombreTab2NumOrden.Add(CountEnViewOrd, NombreTabOfTab)
                    End If


                    UL_Tabs.Controls.Add(LI_Tab)
                    TieneTABs = True


                    CountEnViewOrd += 1
                Next


            Else
                ' With at most one visible tab no strip is drawn. The single title, falling back
                ' to the form title, appears as a plain link in the button list only when
                ' MostrarTituloTabUnico is set and the bar sits in the head.
                Dim LI_Tab As New HtmlGenericControl("li")
                Dim AnchLink As New HtmlAnchor()
                AnchLink.HRef = "#"
                LI_Tab.Controls.Add(AnchLink)
                If Me.MostrarTituloTabUnico And Tabs_Toolbar_InsideHead Then
                    AnchLink.InnerText = Me.MiCom.GetWord(CType(pFormulario.Tabs.Item(1), cCatalogFormularioTab).Titulo_)
                    If cUtilCadena.IsNull(AnchLink.InnerText) Then
                        AnchLink.InnerText = Me.MiCom.GetWord(pFormulario.Titulo)
                    End If
                    If cUtilCadena.IsNull(AnchLink.InnerText) = False Then
                        UL_Buttons.Controls.Add(AnchLink)
                        TieneBotones = True
                    End If
                End If

            End If


            ' Save and New buttons appear only on editable, top-level forms whose flags allow
            ' them.
            If Me.pSoloLectura = False And Me.CampoContenedor Is Nothing And MostrarBotonDeGrabar Then


                Dim LI_BotonGuardar As New HtmlGenericControl("li")
                Me.CrearButtonGuardarForm_()
                LI_BotonGuardar.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonGuardarForm, MiCom.GetWord("¬Guardar"), "TABBUTTONGUARDARFORM_" & pFormulario.Nombre.Replace(".", "_")))
                LI_BotonGuardar.Attributes("align") = "center"

                UL_Buttons.Controls.Add(LI_BotonGuardar)
                TieneBotones = True

            End If

            If Me.pSoloLectura = False And Me.CampoContenedor Is Nothing And MostrarBotonDeAniadir Then
                Dim LI_BotonAniadir As New HtmlGenericControl("li")
                Me.CrearButtonAniadir_()
                LI_BotonAniadir.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonAniadir, MiCom.GetWord("¬Nuevo")))
                LI_BotonAniadir.Attributes("align") = "center"
                UL_Buttons.Controls.Add(LI_BotonAniadir)
                TieneBotones = True

            End If
            ' The toolbar is hidden when it holds neither tabs nor buttons, and the reserved space
            ' then falls back to the minimum.
            TablaTab.Style("display") = IIf(TieneTABs Or TieneBotones, "inline", "none")

            Me.EspacioReservadoParaTabs = IIf(TieneTABs Or TieneBotones, EspacioReservadoParaTabs, ESPACIO_RESERVADO_PARA_TABS_MINIMO)
            Me.EspacioReservadoParaArbol = 0

            If TieneTABs Then
                TablaTab.Controls.Add(UL_Tabs)
            End If
            If TieneBotones Then
                TablaTab.Controls.Add(UL_Buttons)
            End If

            If Me.Controls.Contains(InnerTabDiv) = False Then

                Me.pControlsAdd_(TablaTab)
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "CargarTabs[" & Me.NombreFormulario & "]", pPag, "MyBody")
        End Try

    End Sub

    ''' <summary>
    ''' Reports a tab hidden only when an already computed onload result says Tab_not_visible. It
    ''' never runs the calculation and, unlike CargarTabs, treats static tabs as visible.
    ''' </summary>
    Protected Function EsElTabVisible(aTab As cCatalogFormularioTab) As Boolean
        If aTab.Calculo_OnLoad IsNot Nothing Then
            If aTab.Calculo_OnLoad.Resultado IsNot Nothing Then
                Dim Resultado As cCalculoResultado_ParaTabOnload = aTab.Calculo_OnLoad.Resultado
                If Resultado.Visible = cTabOnLoad_Actions.Tab_not_visible Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Returns a new absolutely positioned div pinned to the left edge: PosicionTop 120 gives
    ''' top:120px. The caller adds it to the tree.
    ''' </summary>
    Protected Overridable Function pCrearDivContenedorDelTab(PosicionTop As Integer) As HtmlGenericControl
        Dim InnerTabDiv As New HtmlGenericControl("div")
        InnerTabDiv.Attributes("class") = " PWFondoFormularioIntR "
        InnerTabDiv.Style("position") = "absolute"
        InnerTabDiv.Style("top") = PosicionTop.ToString & "px"
        InnerTabDiv.Style("left") = "0px"
        Return InnerTabDiv
    End Function

End Class
