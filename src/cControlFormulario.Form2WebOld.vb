' Builds the server-side control tree for a catalog-defined form by creating a MultiView and
' placing each tab's design elements and fields at absolute positions, following the form's
' eEstiloTabs style. Two running sizes, Altoform for height and Anchoform for width, only grow as
' each placed control reports its MaxTop and MaxLeft, and their final values size the panel and
' InnerDiv. Field controls are kept by name in pControlesPararaCampos and design-element controls
' per tab in pTabsElemDiseno; after layout these are linked through the Calculo_ dependency lists,
' and only then does EjecutarCalculosDelFormulario run. The method ends by choosing the active
' view, writing visible-tab state to a hidden field, hooking EnElunload to PreRender and marking
' tabs with errors, and any exception is logged and alerted.
#Region "Imports"

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Apunte.cCatalogFormulario
Imports _Apunte.cCatalogProcesoCampo
Imports _Apunte.cControlDatoConTabla
Imports _Comunes

#End Region


Partial Public Class cControlFormulario
    Inherits Panel

#Region "Persistent properties"


#End Region

#Region "Construccion de formulario - Form2Web  "

    ''' <summary>
    ''' Reads pFormulario, pPag and MiCom throughout, so these must be set before the call. A
    ''' failure at any point is handled by the outer Catch, which leaves the controls built so far
    ''' in place.
    ''' </summary>
    Protected Overridable Sub Form2Web_OLD(Optional ByVal CambioFormularioEnPostback As Boolean = False)

        ' Holds the visible-tab state. It is replaced by the GetFListaTabs result once tabs exist.
        ' Ntab picks the active view and the tree node. In Acordeon_universal the object is also
        ' used as a set of open tab positions through Add, Remove and Contains.
        Dim MiCInfoTabsVisiblesParaControlFormulario As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        Dim NumeroDeRepesticionesEnElFormulario As Integer
        Dim iNTabInicial As Integer

        ' Starts from the EjecutarCalculosDeTabs result and is decremented for each tab that its
        ' onload calculation hides in the final Else branch. At the end it scales the extra bottom
        ' margin for the Acordeon_universal_sin_link_superior and Acordeon_popup styles.
        Dim iNumeroDeTabsTotales As Integer

        ' Maps a field name to how many times that field has reappeared after its first placement.
        ' For a field found in three tabs, the first copy is registered normally, the second gets
        ' count 1 and the third gets count 2.
        Dim ColeccionCamposConRepeticiones As Microsoft.VisualBasic.Collection


        Try
            pGetFormFunction_ = GETFORM_INI

            ' Both divs are emptied so that a rebuild, for example on a postback, does not stack a
            ' second copy of the form on top of the first.
            InnerFormularioRDiv.Controls.Clear()

            ' Clearing InnerFormularioRDiv detaches InnerFormularioADiv, so the A div is cleared
            ' and then re-attached as RDiv's only child before anything else is added.
            InnerFormularioADiv.Controls.Clear()
            InnerFormularioRDiv.Controls.Add(InnerFormularioADiv)

            InnerFormularioRDiv.Attributes("class") = " PWFondoFormularioIntR "
            InnerFormularioADiv.Attributes("class") = " PWFondoFormularioIntA "

            ' Collects every link bar made by CrearBarraLinksXTab. Their widths can only be set
            ' after all tabs are measured, because Anchoform keeps growing during the tab loop.
            Dim ArrayLinksX As New ArrayList


            ColeccionCamposConRepeticiones = New Microsoft.VisualBasic.Collection
            MultiViewformulario = New MultiView

            ' The NombreControl suffix keeps the ID unique when several form controls share one
            ' page; the view IDs below follow the same scheme.
            MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl

            ' The returned count is kept in iNumeroDeTabsTotales, which later drives the margin
            ' arithmetic for the accordion styles.
            iNumeroDeTabsTotales = EjecutarCalculosDeTabs

            ' True for every style outside this list, such as Tabs_clasicos. In those styles each
            ' tab gets its own View and only the view at Ntab is shown.
            Dim ElEstiloMuestraSoloUnTab As Boolean = (pFormulario.Estilo <> eEstiloTabs.Todos_los_tabs_a_la_vez) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.lista_continua_Con_caja_de_titulo) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.Tipico_tabs_sin_cajas) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.Acordeon_universal) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.Acordeon_popup) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.Acordeon_universal_sin_link_superior) _
                                                      And (pFormulario.Estilo <> eEstiloTabs.A_la_vez_todos_los_tabs_con_barra_de_links_arboles_o_tabs_sin_titulo_ni_cajas)

            ' Selects the branch in the tab loop that nests each tab in its own boxed div inside
            ' the single View 0, so all tabs render together.
            Dim ElEstiloMuestraLosTabsTodosAUnTiempo As Boolean = (pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez) _
                                                                  Or (pFormulario.Estilo = eEstiloTabs.A_la_vez_todos_los_tabs_con_barra_de_links_arboles_o_tabs_sin_titulo_ni_cajas) _
                                                                  Or (pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo) _
                                                                  Or (pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas) _
                                                                  Or (pFormulario.Estilo = eEstiloTabs.Acordeon_universal) _
                                                                  Or (pFormulario.Estilo = eEstiloTabs.Acordeon_popup)

            ' Covers the three accordion styles, which get a fixed-height header div holding the
            ' link bar before each tab body and register each body div for the client script.
            Dim ElEstiloEsAcordeon As Boolean = pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior _
                                                Or pFormulario.Estilo = eEstiloTabs.Acordeon_universal _
                                                Or pFormulario.Estilo = eEstiloTabs.Acordeon_popup

            ' The subset of accordions in which a tab hidden by its onload calculation is still
            ' built instead of being skipped or moving the current tab forward.
            Dim ElEstiloEsAcordeonMulti As Boolean = pFormulario.Estilo = eEstiloTabs.Acordeon_universal _
                                                     Or pFormulario.Estilo = eEstiloTabs.Acordeon_popup

            Dim ElEstiloEsListaContinua As Boolean = (pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez) _
                                                     Or (pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo) _
                                                     Or (pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas)

            '---------------------añadir los elementos de control de multiview
            If ElEstiloMuestraSoloUnTab Then
                ' Views are added in the order of pFormulario.Tabs, so a view's index equals the
                ' tab's zero-based position. Ntab and the per-tab placement later rely on this.
                If Formulario.Tabs.Count > 0 Then
                    Dim i As Integer = 0

                    For Each mTab As cCatalogFormularioTab In pFormulario.Tabs
                        i += 1
                        Dim miview As New View

                        miview.ID = "FORM_VIEWTAB_" & NombreControl & CStr(mTab.Id)
                        MultiViewformulario.Views.Add(miview)
                    Next
                End If
            Else

                ' Non-single-tab styles use exactly one View. Index 0 is the parent for all tab
                ' containers and is always made active at the end.
                Dim miview As New View

                miview.ID = "FORM_VIEWTAB_" & NombreControl
                MultiViewformulario.Views.Add(miview)

            End If
            'en lista continua o estilos tabs clasico a la vez todos los tabs en lista continua
            Try
                ' If the first Add throws, the same Add is attempted once more. A second failure
                ' is not caught here and goes to the outer handler.
                InnerFormularioADiv.Controls.Add(MultiViewformulario)

            Catch ex As Exception
                InnerFormularioADiv.Controls.Add(MultiViewformulario)
            End Try

            ' All four collections are rebuilt on each call. pControlesPararaCampos is keyed by
            ' field name, pTabsElemDiseno and pControlesEDSubformularios each hold one collection
            ' per tab keyed by tab Id, and pControlesEDEmbebApp is an unkeyed list.
            pControlesPararaCampos = New Collection
            pTabsElemDiseno = New Collection

            pControlesEDEmbebApp = New Collection
            pControlesEDSubformularios = New Collection

            ' These offsets are passed to every AddControls_ParaProporcionesAbsolutas call and
            ' added to every height and width check. The style branches below set them, and the
            ' type is inferred from pAdicionalTop.
            Dim miAdiconalTop = Me.pAdicionalTop
            Dim miAdiconalLeft = Me.pAdicionalLeft

            ' Running total for the styles that stack tabs vertically. Each laid-out tab adds its
            ' own height plus 15 to it.
            AltoformEstiloListacontinua = 0

            If pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez Then
                Me.Anchoform = Me.EstimarAnchoMinimoDelTab() + pAdicionalLeft
                miAdiconalLeft = pAdicionalLeft
                If pFormulario.Tabs.Count > 1 Or Me.MostrarTituloTabUnico = True Or Me.MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    miAdiconalTop = pAdicionalTop

                Else
                    Me.Altoform = pAdicionalTop
                    miAdiconalTop = pAdicionalTop
                End If
            ElseIf pFormulario.Estilo = eEstiloTabs.A_la_vez_todos_los_tabs_con_barra_de_links_arboles_o_tabs_sin_titulo_ni_cajas Then
                ' Reserves the tree width. With a save button, both the starting height and the
                ' controls' top offset move down by EspacioReservadoParaTabs.
                Me.Anchoform = EspacioReservadoParaArbol + pAdicionalLeft
                miAdiconalLeft = pAdicionalLeft
                If Me.MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    miAdiconalTop = pAdicionalTop + EspacioReservadoParaTabs

                Else
                    Me.Altoform = pAdicionalTop
                    miAdiconalTop = pAdicionalTop
                End If
            Else
                Me.Anchoform = pAdicionalLeft
                miAdiconalLeft = pAdicionalLeft
                ' Zeroing this member drops the tab-strip term from every later height formula in
                ' this build, which suits the stacked and boxed styles.
                If pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo Or pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas Or pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior Then
                    EspacioReservadoParaTabs = 0
                End If
                ' Here the reserved strip, if any is left, is added to both the starting height
                ' and the controls' top offset, but only when a save button is shown.
                If Me.MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    miAdiconalTop = EspacioReservadoParaTabs + pAdicionalTop
                Else
                    Me.Altoform = pAdicionalTop
                    miAdiconalTop = pAdicionalTop
                End If

            End If


            '-----------------------------------inicio script visibilidad de divs de tabs
            If pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez Then


            ElseIf pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior Then
                If pPag.FindControl("ScriptVisibilidadTabJSAcUni") Is Nothing Then
                    Dim mJs As String = ScriptVisibilidadTabJSAcUni__
                    ' When cUtilMisc.EsChrome returns true, the marker comment in the script text
                    ' is replaced with a space before the script is emitted.
                    If cUtilMisc.EsChrome(pPag) Then
                        mJs = mJs.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
                    End If

                    pPag.Controls.Add(cUtilMisc.fAux_Script(mJs, "ScriptVisibilidadTabJSAcUni"))
                End If
            Else

                If pFormulario.Estilo = eEstiloTabs.Acordeon_universal Then
                    ' The same once-per-page registration for Acordeon_universal, using its own
                    ' script text and ID.
                    If pPag.FindControl("ScriptVisibilidadTabJSAcMul") Is Nothing Then
                        Dim mJs As String = ScriptVisibilidadTabJSAcMul__

                        If cUtilMisc.EsChrome(pPag) Then
                            mJs = mJs.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
                        End If

                        pPag.Controls.Add(cUtilMisc.fAux_Script(mJs, "ScriptVisibilidadTabJSAcMul"))
                    End If


                End If

            End If


            ' Maps the zero-based tab position, as a string, to the div that a tab's visibility
            ' script works on. Keys come from positions, so each one is unique.
            pColeccionDeDivsParaTabJS = New Collection

            '---------------------añadir los elementos de control de cada view del multiview
            'la view del multiview es el control padre de los controles que forman el tab

            NumeroDeRepesticionesEnElFormulario = pFormulario.Tabs.Count

            ' Holds the current tab's outer div. After the tab's controls are placed it is sized
            ' to that tab's own bottom.
            Dim miDiv As HtmlControls.HtmlGenericControl

            Dim miListaLinksSuperiores As HtmlControls.HtmlGenericControl

            iNTabInicial = miAdiconalTop

            ' With no tabs, all tab building, sizing and visible-tab setup is skipped, and the
            ' form keeps only the empty views made above.
            If pFormulario.Tabs.Count > 0 Then
                ' One-based loop position. Keys, view indexes and visible-tab numbers all use
                ' TabDinActual - 1.
                Dim TabDinActual As Integer = 0
                MiCInfoTabsVisiblesParaControlFormulario.Formname = Me.pPag.Request.ServerVariables("SCRIPT_NAME") & MiCom.IdEmpresa & MiCom.IdExpediente & MiCom.IdTareaWEB
                ' Replaces the object made at declaration. From here on its contents decide which
                ' tabs start visible, and ModificadoXElUsuario stops onload focus from overriding
                ' a choice the user already made.
                MiCInfoTabsVisiblesParaControlFormulario = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, Me.pPag, MiCom, pFormulario.Estilo)


                If pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez Then
                    If pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
                        pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
                    End If
                End If
                Dim ModoTabInici As Boolean = False

                For Each mTab As cCatalogFormularioTab In pFormulario.Tabs
                    TabDinActual += 1
                    Dim miCalcRes As cCalculoResultado_ParaTabOnload
                    ' This flag and B_NoInici keep their initial values throughout the loop, so
                    ' the conditions that test them reduce to the style checks alone.
                    Dim B_InclusionTab As Boolean = True
                    Dim B_NoInici As Boolean = False
                    ' Names of fields in this tab that can expand. Matching field controls are
                    ' gathered into colElementosEmbebidos so a resize script can be generated for
                    ' the tab.
                    Dim colelementosExpandibles As Microsoft.VisualBasic.Collection = mTab.ContieneUnElementoExpandible_

                    Dim colElementosEmbebidos As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                    Dim miElemento As Integer = 0
                    Dim ValorDeSololectura As Boolean
                    Dim ControlView As System.Web.UI.Control


                    Dim MultiViewLinkVert4IE7 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("div")
                    ' Read-only state for this tab only. It starts from the form-wide flag and
                    ' becomes True when the tab's onload calculation forbids writing.
                    ValorDeSololectura = Me.pSoloLectura


                    ''''Separador multiview superior
                    Dim MultiViewLinkSuperior As New HtmlControls.HtmlGenericControl
                    ''''Seguir construyendo
                    If ElEstiloMuestraLosTabsTodosAUnTiempo Then


                        Dim PadreControl As System.Web.UI.Control = Me.MultiViewformulario.Views(0)

                        ' Starts at the single View and is then pointed at the tab's innermost
                        ' div, so every field and element of the tab is added inside the nested
                        ' boxes.
                        ControlView = Me.MultiViewformulario.Views(0)


                        ' Accordion header: four nested divs with fixed height
                        ' DEFAULTPERSIANAHEIGHT, placed before the tab body, hold the tab's link
                        ' bar. Its outer ID uses the loop position and its inner ID uses the tab
                        ' Id.
                        If (ElEstiloEsAcordeon) And (Not B_NoInici) And (B_InclusionTab) Then

                            Dim DivExternoAc As New HtmlControls.HtmlGenericControl("div")
                            DivExternoAc.ID = "CAMPOFORM_DIVREFERENCIAALTO_AC_" & NombreControl & "_" & TabDinActual.ToString
                            Dim DivInterAc As New HtmlControls.HtmlGenericControl("div")

                            Dim DivInnaAc As New HtmlControls.HtmlGenericControl("div")
                            Dim DivIntb As New HtmlControls.HtmlGenericControl("div")
                            DivIntb.ID = "CAMPOFORM_ACTB_" & CStr(mTab.Id) & "_" & NombreControl

                            DivInnaAc.Controls.Add(DivIntb)
                            DivInterAc.Controls.Add(DivInnaAc)


                            DivExternoAc.Controls.Add(DivInterAc)
                            ControlView.Controls.Add(DivExternoAc)

                            DivExternoAc.Attributes("class") = " PWFondoFormularioExt "
                            DivInterAc.Attributes("class") = " PWFondoFormularioInt "
                            DivInnaAc.Attributes("class") = " PWFondoFormularioIntR "
                            DivIntb.Attributes("class") = " PWFondoFormularioIntA "

                            DivExternoAc.Style.Add("height", DEFAULTPERSIANAHEIGHT.ToString & "px")
                            DivExternoAc.Style.Add("min-height", DEFAULTPERSIANAHEIGHT.ToString & "px")


                            ' The bar is also kept in ArrayLinksX so its width can be set to the
                            ' final form width.
                            miListaLinksSuperiores = CrearBarraLinksXTab(mTab, TabDinActual - 1, miAdiconalTop, miAdiconalLeft, pFormulario.Estilo)

                            ArrayLinksX.Add(miListaLinksSuperiores)

                            DivIntb.Controls.Add(miListaLinksSuperiores)
                        End If


                        ' Tab body wrapper: miDiv, identified by tab Id, contains DivExterno,
                        ' identified by position, then DivInter, then DivInna, where the controls
                        ' go. The CSS classes go from outer to inner boxes.
                        miDiv = New HtmlControls.HtmlGenericControl("div")

                        miDiv.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & CStr(mTab.Id) & "_" & NombreControl


                        Dim DivExterno As New HtmlControls.HtmlGenericControl("div")
                        Dim DivInter As New HtmlControls.HtmlGenericControl("div")

                        Dim DivInna As New HtmlControls.HtmlGenericControl("div")
                        DivExterno.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & NombreControl & "_" & TabDinActual.ToString
                        DivInna.ID = "CAMPOFORM_TB_" & CStr(mTab.Id) & "_" & NombreControl

                        DivInter.Controls.Add(DivInna)
                        DivExterno.Controls.Add(DivInter)
                        miDiv.Controls.Add(DivExterno)


                        ControlView.Controls.Add(miDiv) 'un tab 

                        miDiv.Attributes("class") = " PWFondoFormularioExt "
                        ' Only the two multi-open accordion styles get this extra class on the
                        ' tab's outer div.
                        If pFormulario.Estilo = eEstiloTabs.Acordeon_universal Or pFormulario.Estilo = eEstiloTabs.Acordeon_popup Then
                            miDiv.Attributes("class") += "  PWFondoFormularioExt_AuxAc "

                        End If
                        DivExterno.Attributes("class") = " PWFondoFormularioInt "
                        DivInter.Attributes("class") = " PWFondoFormularioIntR "
                        DivInna.Attributes("class") = " PWFondoFormularioIntA "

                        miDiv.Attributes("XXXxXXX") = "XXXXX"
                        ' From this point the tab's placement target is the innermost div rather
                        ' than the View.
                        ControlView = DivInna


                        ' For lista_continua_Con_caja_de_titulo, an anchor built from the tab
                        ' position and the current Altoform, followed by the link bar, opens each
                        ' box.
                        If pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo Then
                            ControlView.Controls.Add(Me.ConstruirAnchorTipoLista((TabDinActual - 1), Me.Altoform))

                            miListaLinksSuperiores = CrearBarraLinksXTab(mTab, TabDinActual - 1, miAdiconalTop, miAdiconalLeft, pFormulario.Estilo)

                            ArrayLinksX.Add(miListaLinksSuperiores)

                            ControlView.Controls.Add(miListaLinksSuperiores)


                        End If
                        '------Tabs Ac uni Tabs Ac multi------------------------------------Tabs ac uni o Tabs ac Multi-------------------------::::::SCRIPT PARA DIVS TABS Ac uni TAbs Ac Mult?
                        If (ElEstiloEsAcordeon) And (Not B_NoInici) Then
                            ' Accordion styles register the tab's DivExterno under its zero-based
                            ' position, and the accordion scripts use this collection.
                            pColeccionDeDivsParaTabJS.Add(DivExterno, CStr(TabDinActual - 1))

                        End If


                        'si es listacontinua con tabs o ac uni o Ac multi
                        If miAdiconalTop > AltoformEstiloListacontinua Then
                            AltoformEstiloListacontinua = miAdiconalTop
                        End If

                        ' Resets the height measure to the top offset, so Altoform now measures
                        ' only this tab. The stacked total takes that value after the tab's
                        ' controls are placed.
                        Altoform = miAdiconalTop
                        '-----------------------------------------fin estilo 6,4,8
                    ElseIf pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez Then
                        'si es el estilo que muestra todos los tabs a la vez

                        Dim PadreControl As System.Web.UI.Control = Me.MultiViewformulario.Views(0)

                        'cada tab se define en un div hijo de la view correspondiente que se llame como el tab

                        ControlView = New HtmlControls.HtmlGenericControl("div")
                        ControlView.ID = "INNDERDIVTAB_" & NombreControl & "_TB_" & (TabDinActual - 1).ToString()

                        PadreControl.Controls.Add(ControlView)

                        miAdiconalTop = iNTabInicial


                        ControlView.Controls.Add(Me.ConstruirAnchorTipoLista((TabDinActual - 1), miAdiconalTop))

                        miListaLinksSuperiores = CrearBarraLinksXTab(mTab, TabDinActual - 1, miAdiconalTop, miAdiconalLeft, pFormulario.Estilo)

                        ArrayLinksX.Add(miListaLinksSuperiores)

                        ControlView.Controls.Add(miListaLinksSuperiores)

                        If miAdiconalTop > Altoform Then
                            Altoform = miAdiconalTop
                        End If

                        pColeccionDeDivsParaTabJS.Add(ControlView, CStr(TabDinActual - 1))

                    Else  'estilo listacontinua sin cajas
                        '---------------------------hasta aqui este div es general

                        'si es el tradicional se añade directamente al multiview

                        ControlView = Me.MultiViewformulario.Views((TabDinActual - 1))
                    End If

                    '--------------------------------MOSTRATR TAB--------------------INIcio
                    If Not mTab.Calculo_OnLoad Is Nothing Then
                        If Not mTab.Calculo_OnLoad.Resultado Is Nothing Then
                            miCalcRes = mTab.Calculo_OnLoad.Resultado
                            ' If this tab is in the visible set but its calculation hides it,
                            ' visibility moves to the next tab. With three tabs and tab 0 hidden,
                            ' tab 1 becomes visible instead. The last tab has no next tab, so it
                            ' stays in the set.
                            If MiCInfoTabsVisiblesParaControlFormulario.Contains(TabDinActual - 1) = True Then
                                If miCalcRes.Visible = CampoVisibleSi.NO Then
                                    If pFormulario.Tabs.Count > TabDinActual Then
                                        MiCInfoTabsVisiblesParaControlFormulario.Remove(TabDinActual - 1)
                                        MiCInfoTabsVisiblesParaControlFormulario.Add(TabDinActual)
                                    End If
                                End If
                            End If


                            ' A visible tab that asks for focus opens in Acordeon_universal or
                            ' becomes Ntab in other styles, unless the user already changed the
                            ' tab. When several tabs ask for focus, the last one sets Ntab.
                            If (miCalcRes.Visible <> CampoVisibleSi.NO) And (miCalcRes.PonerFoco = CampoPonerFoco.SI_) AndAlso MiCInfoTabsVisiblesParaControlFormulario.ModificadoXElUsuario = False Then

                                If pFormulario.Estilo = eEstiloTabs.Acordeon_universal Then
                                    MiCInfoTabsVisiblesParaControlFormulario.Add(TabDinActual - 1)
                                Else
                                    MiCInfoTabsVisiblesParaControlFormulario.Ntab = (TabDinActual - 1)
                                End If

                            End If
                            ' Single-tab styles skip a hidden tab completely: none of its elements
                            ' or fields are built, and it gets no entries in the per-tab
                            ' collections, but its View remains.
                            If (ElEstiloMuestraSoloUnTab) And (miCalcRes.Visible = CampoVisibleSi.NO) Then
                                Continue For
                            ElseIf (ElEstiloEsAcordeonMulti) And (miCalcRes.Visible = CampoVisibleSi.NO) Then

                            ElseIf (ElEstiloEsAcordeon) And (miCalcRes.Visible = CampoVisibleSi.NO) And (TabDinActual = MiCInfoTabsVisiblesParaControlFormulario.Ntab + 1) Then
                                MiCInfoTabsVisiblesParaControlFormulario.Ntab = MiCInfoTabsVisiblesParaControlFormulario.Ntab + 1

                            Else
                                ' Visible tabs always end up here, so a tab marked not writable
                                ' becomes read-only. Hidden tabs that reach this branch are still
                                ' built, and they reduce the tab count.
                                If miCalcRes.Escritura = CampoEscritura.NO Then
                                    ValorDeSololectura = True
                                End If
                                If miCalcRes.Visible = CampoVisibleSi.NO Then
                                    iNumeroDeTabsTotales -= 1
                                End If

                            End If
                        End If
                    End If
                    '--------------------------------VER SI DEBEN APARECER EL TAB---------------Final
                    ''Controles para Elemntos, guarda una referencia a cada control 
                    Dim ColeccionControlesSubFormularios As New Microsoft.VisualBasic.Collection

                    ' The per-tab collections are registered under the tab Id before anything is
                    ' added to them. A repeated tab Id makes Collection.Add raise an error, which
                    ' ends the build in the outer handler.
                    Dim ColElemDisenos As New Microsoft.VisualBasic.Collection

                    pTabsElemDiseno.Add(ColElemDisenos, CStr(mTab.Id))

                    pControlesEDSubformularios.Add(ColeccionControlesSubFormularios, CStr(mTab.Id))
                    ' First pass over design elements, placed before the fields and using the
                    ' tab's read-only state. A second pass after the fields places them again
                    ' read-only.
                    For Each miElemDi As cCatalogFormularioElementoDiseno In mTab.ElementosDiseno
                        Try
                            'primero preguntar que tipo
                            'es un elem embebido elem html o subform
                            'que tipo de control
                            'que tipo de campo formulario

                            'aqui hay  que definir que tipo de controles son
                            Dim MiControlElementoDisenoActual As cControlElementoDiseno = cControlElementoDiseno. _
                                                                              ObtenerElementodisenoApropiado(miElemDi, pPag, CampoContenedor, mTab.Id)

                            ' HTML design elements are not built in either pass. In this pass
                            ' Continue For skips to the next element.
                            Select Case True
                                Case TypeOf MiControlElementoDisenoActual Is cControlElementoHtml
                                    Continue For
                                Case Else
                                    'guardar la lista de todos los elementos de diseno a los que pertenecen los controles
                                    '' de esta forma podemos ver si primero y ultimo , e inicial y ultimo tienen el mismo tabPadre
                                    '' si no es asi se viosualizan todos los elementos a la vez
                                    MiControlElementoDisenoActual.IdTab = mTab.Id

                                    If Not MiControlElementoDisenoActual Is Nothing Then
                                        ' Subformularios are kept once per element Id within the
                                        ' tab. A repeat, including the same element in the second
                                        ' pass, is skipped.
                                        If TypeOf MiControlElementoDisenoActual Is cControlElementoSubformulario Then
                                            If ColeccionControlesSubFormularios.Contains(miElemDi.Id) Then
                                                Continue For
                                            Else
                                                ColeccionControlesSubFormularios.Add(MiControlElementoDisenoActual, CStr(miElemDi.Id))
                                            End If

                                        ElseIf TypeOf MiControlElementoDisenoActual Is cControlElementoEmbedApp Then
                                            ' Embedded-app controls are appended without a key, so
                                            ' the list follows placement order.
                                            pControlesEDEmbebApp.Add(MiControlElementoDisenoActual)
                                        End If


                                        MiControlElementoDisenoActual.MiControlFormularioContenedor = Me
                                        MiControlElementoDisenoActual.ElementoDiseno = miElemDi


                                        ' Adds the element's child controls into the tab
                                        ' container, offset by the current top and left values.
                                        MiControlElementoDisenoActual.AddControls_ParaProporcionesAbsolutas(ControlView,
                                                               ValorDeSololectura, True, False, miAdiconalTop, miAdiconalLeft, True)


                                        ' Only the first control placed for an element Id is kept
                                        ' for the tab, and the dependency wiring looks it up
                                        ' there.
                                        If Not ColElemDisenos.Contains(miElemDi.Id) Then
                                            ColElemDisenos.Add(MiControlElementoDisenoActual, miElemDi.Id)
                                        End If

                                        ' Height grows to the element's bottom plus offsets, with
                                        ' 15 px of slack on the panel. With MaxTop 300, offset 10
                                        ' and a 30 px strip, Altoform becomes 340 and the style
                                        ' height 355px.
                                        If MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs > Altoform Then

                                            Altoform = MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs
                                            Me.Style("height") = CStr(Altoform + 15) & "px"
                                        End If

                                        ' Width grows the same way, adding the tree space and
                                        ' ESPACIO_RESERVADO_MARGEN_RAZONABLE to the element's
                                        ' right edge.
                                        If MiControlElementoDisenoActual.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE > Anchoform Then

                                            Anchoform = MiControlElementoDisenoActual.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE
                                            Me.Style("width") = Anchoform & "px"
                                        End If


                                        ' Tracks this tab's own lowest bottom. It sizes the tab's
                                        ' outer div and is the base height in the expand script.
                                        If MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs > miElemento Then


                                            miElemento = MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs

                                        End If
                                    End If
                            End Select
                        Catch ex As Exception
                            ' A failure while building one element skips only that element, and
                            ' the loop goes on with the next one.
                            Dim i As Integer = 0
                        End Try
                    Next

                    '' FIN DE BUCLE RECORRIENDO ELEMNTOS DE DISENO

                    'BUCLE PARA EMPEZAR RECORRIENDO CAMPOS
                    For Each mCampo As cCatalogProcesoCampo In mTab.Campos

                        Dim TotalRepeticiones As Integer = 0

                        ' The control is created before the repetition check, so repeated copies
                        ' are separate controls.
                        Dim ControlCampo As cControlCampo = cControlCampo.ObtenerControlCampoApropiado(mCampo, pPag, CampoContenedor, mTab.Id, MiCom)


                        ' A name already registered means this is a repeat. The stored count is
                        ' read, removed and re-added incremented, since a Collection item cannot
                        ' be overwritten by key.
                        If pControlesPararaCampos.Contains(mCampo.Nombre) Then


                            If ColeccionCamposConRepeticiones.Contains(mCampo.Nombre) Then

                                TotalRepeticiones = ColeccionCamposConRepeticiones(mCampo.Nombre)
                                ColeccionCamposConRepeticiones.Remove(mCampo.Nombre)
                            End If
                            ''solo lectura podria ser
                            TotalRepeticiones = TotalRepeticiones + 1
                            ColeccionCamposConRepeticiones.Add(TotalRepeticiones, mCampo.Nombre)
                        End If
                        ' If the factory returns Nothing, the field is not placed, but any
                        ' repetition count has already been incremented.
                        If Not ControlCampo Is Nothing Then
                            Try
                                'vamos a obtener el dato proceso corresdpondiente y lo asignamos

                                Dim MiNombreCampoActual As String = mCampo.Nombre
                                ' A field without data in DatosFormulario is neither placed nor
                                ' registered. A later copy of the same field is then treated as
                                ' the first one.
                                If pFormulario.DatosFormulario.Contains(mCampo.Nombre) Then
                                    ControlCampo.DatoProceso = pFormulario.DatosFormulario(mCampo.Nombre)
                                Else
                                    Continue For
                                End If


                                ControlCampo.MiControlFormularioContenedor = Me


                                ' Read-only sources combine here: the form-wide flag, the tab's
                                ' flag, and being a repeat. Copies 1, 2 and so on are always
                                ' read-only and carry their repetition number.
                                ControlCampo.ForzarSiempreSoloLectura = Me.pSoloLectura
                                If ControlCampo.ForzarSiempreSoloLectura = False And ValorDeSololectura = True Then
                                    ControlCampo.ForzarSiempreSoloLectura = True
                                End If
                                If TotalRepeticiones > 0 Then
                                    ControlCampo.ForzarSiempreSoloLectura = True
                                    ControlCampo.NumeralRepeticion = TotalRepeticiones
                                End If


                                If mCampo.Nombre.ToLower = "tplazo" Then
                                    Dim AAA As Integer = 0
                                End If


                                ' Effective read-only is the tab flag or, when that is False, the
                                ' field's own Sololectura_ value. The field's Visible_ value is
                                ' passed on as well.
                                ControlCampo.AddControls_ParaProporcionesAbsolutas(ControlView,
                                                                            IIf(ValorDeSololectura, True, mCampo.Sololectura_),
                                                                            True, True, miAdiconalTop, miAdiconalLeft, mCampo.Visible_)


                                ' Only the first copy is registered, so dependency wiring and
                                ' calculations always refer to that copy.
                                If TotalRepeticiones = 0 Then
                                    ControlesPararaCampos.Add(ControlCampo, mCampo.Nombre)
                                End If

                                ' Each expandable field name is collected at most once per tab,
                                ' for the resize script.
                                If (colelementosExpandibles.Contains(mCampo.Nombre) AndAlso Not colElementosEmbebidos.Contains(mCampo.Nombre)) Then
                                    colElementosEmbebidos.Add(ControlCampo, mCampo.Nombre)

                                End If

                                ' Same height and width growth rules as for design elements,
                                ' applied to the field's bottom and right edges.
                                If (ControlCampo.MaxTop + miAdiconalTop + EspacioReservadoParaTabs) > Altoform Then

                                    Altoform = ControlCampo.MaxTop + miAdiconalTop + EspacioReservadoParaTabs

                                    Me.Style("height") = CStr(Altoform + 15) & "px"
                                End If


                                If (ControlCampo.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE) > Anchoform Then

                                    Anchoform = ControlCampo.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE
                                    Me.Style("width") = Anchoform & "px"
                                End If
                                If (ControlCampo.MaxTop + miAdiconalTop + EspacioReservadoParaTabs) > miElemento Then
                                    miElemento = ControlCampo.MaxTop + miAdiconalTop + EspacioReservadoParaTabs

                                End If

                            Catch ex As Exception
                                ' A failure while placing one field skips only that field, and the
                                ' loop goes on with the rest.
                                Dim i As Integer = 0

                            End Try
                        End If
                    Next

                    ' Second element pass. It places elements that the first pass did not consume,
                    ' this time always read-only. Subformularios from the first pass are skipped
                    ' by Id.
                    For Each miElemDi As cCatalogFormularioElementoDiseno In mTab.ElementosDiseno
                        Try
                            'primero preguntar que tipo
                            'es un elem embebido elem html o subform
                            'que tipo de control
                            'que tipo de campo formulario

                            'aqui hay  que definir que tipo de controles son
                            Dim MiControlElementoDisenoActual As cControlElementoDiseno = cControlElementoDiseno.
                                                              ObtenerElementodisenoApropiado(miElemDi, pPag, CampoContenedor, mTab.Id)

                            Select Case True

                                ' The HTML case has no body, so such elements simply go on to the
                                ' next item without being built.
                                Case TypeOf MiControlElementoDisenoActual Is cControlElementoHtml
                                    'no es necesario incluir elementos html por ahora

                                Case Else

                                    MiControlElementoDisenoActual.IdTab = mTab.Id
                                    If Not MiControlElementoDisenoActual Is Nothing Then
                                        If TypeOf MiControlElementoDisenoActual Is cControlElementoSubformulario Then
                                            If ColeccionControlesSubFormularios.Contains(miElemDi.Id) Then
                                                Continue For
                                            Else
                                                ColeccionControlesSubFormularios.Add(MiControlElementoDisenoActual, CStr(miElemDi.Id))
                                            End If

                                        ElseIf TypeOf MiControlElementoDisenoActual Is cControlElementoEmbedApp Then
                                            pControlesEDEmbebApp.Add(MiControlElementoDisenoActual)
                                        End If
                                        MiControlElementoDisenoActual.MiControlFormularioContenedor = Me

                                        MiControlElementoDisenoActual.ElementoDiseno = miElemDi
                                        ' Unlike the first pass, read-only is forced to True here,
                                        ' whatever the tab's state.
                                        MiControlElementoDisenoActual.AddControls_ParaProporcionesAbsolutas(ControlView,
                                                                  True, True, False, miAdiconalTop, miAdiconalLeft, True)

                                        If Not ColElemDisenos.Contains(miElemDi.Id) Then
                                            ColElemDisenos.Add(MiControlElementoDisenoActual, miElemDi.Id)
                                        End If
                                        If MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs > Altoform Then
                                            Altoform = MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs
                                            Me.Style("height") = CStr(Altoform + 15) & "px"

                                        End If
                                        If MiControlElementoDisenoActual.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE > Anchoform Then
                                            Anchoform = MiControlElementoDisenoActual.MaxLeft + miAdiconalLeft + EspacioReservadoParaArbol + ESPACIO_RESERVADO_MARGEN_RAZONABLE
                                            Me.Style("width") = Anchoform & "px"

                                        End If

                                        If MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs > miElemento Then
                                            miElemento = MiControlElementoDisenoActual.MaxTop + miAdiconalTop + EspacioReservadoParaTabs
                                        End If

                                    End If

                            End Select
                        Catch ex As Exception
                            Dim i As Integer = 0
                        End Try
                    Next
                    'TERMINA FOR EACH ELEMENTOS DISENO


                    '=============================================================================
                    'La parte de style mas arriba hay que ponerla de otra forma
                    'en función de los diferentes estilos

                    If (pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo) Or
                        (pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas) Or
                        (pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior) Or
                        pFormulario.Estilo = eEstiloTabs.Acordeon_universal Or
                        pFormulario.Estilo = eEstiloTabs.Acordeon_popup Then


                        AltoformEstiloListacontinua += (Altoform + 15)
                        Me.Style("height") = CStr(AltoformEstiloListacontinua + 15) & "px"

                        ' The tab's outer div is sized to its own lowest control plus 15 px, not
                        ' to the cumulative height.
                        miDiv.Style("height") = CStr(miElemento + 15) & "px"

                        ' A resize script is generated only when the tab holds at least one
                        ' expandable field.
                        If colElementosEmbebidos.Count > 0 Then
                            ' The function name includes the tab Id and NombreControl, so every
                            ' tab of every form on the page defines its own function. The function
                            ' is called right after it is defined.
                            Dim mJavaFExpEx As String = "function fAjustarTabExpandible_TB" & mTab.Id & "_" & NombreControl & "() {  " & vbNewLine _
                                        & " var ELEMENT2Expand=document.getElementById('" & miDiv.ID & "');" & vbNewLine _
                                        & " var DiFMax=0;" & vbNewLine
                            ' Numbers the JavaScript variables, so each expandable field in the
                            ' function gets distinct names.
                            Dim c_ontExpand As Integer = 0

                            Dim ExpEx7 As Boolean = False

                            ' Chooses which of the two script bodies is emitted, based on what
                            ' cUtilMisc.EsLaMierdaDelExplorer7 returns for this page.
                            ExpEx7 = cUtilMisc.EsLaMierdaDelExplorer7(pPag)


                            For Each coExpEx As cControlCampoformulario In colElementosEmbebidos

                                If Not cUtilCadena.IsNull(ControlView.ID) Then
                                    c_ontExpand += 1
                                    If ExpEx7 Then

                                        ' For each field, the script subtracts the stored height
                                        ' in HdDefinnedHeight from the rendered height of
                                        ' DivTablaDatos. When the growth is at least the largest
                                        ' so far, the tab div becomes miElemento + 15 + growth,
                                        ' and the form div, its parent and InnerDiv each grow by
                                        ' it with overflow visible. With miElemento 400 and growth
                                        ' 60, the tab div becomes 475px. This variant finds the
                                        ' form by Me.ID and saves InnerDiv's HTML, clears it and
                                        ' then restores it around the resize.
                                        mJavaFExpEx &= "var ELEMENT2Check" & c_ontExpand & "=document.getElementById('" & coExpEx.DivTablaDatos.ID & "');" & vbNewLine _
                             & "var ELEMENT2Ref" & c_ontExpand & "=document.getElementById('" & coExpEx.HdDefinnedHeight.ID & "');" & vbNewLine _
                             & " if (ELEMENT2Check" & c_ontExpand & " && ELEMENT2Ref" & c_ontExpand & ") {" & vbNewLine _
                             & "     var Diferencia= ELEMENT2Check" & c_ontExpand & ".offsetHeight - parseInt(ELEMENT2Ref" & c_ontExpand & ".value); " & vbNewLine _
                             & "     if (Diferencia >= 0 && Diferencia >= DiFMax) { " & vbNewLine _
                             & "         DiFMax=Diferencia;  " & vbNewLine _
                             & "         var SuperForIn=document.getElementById('" & InnerDiv.ID & "'); " & vbNewLine _
                             & "         var SuperForEx=document.getElementById('" & Me.ID & "'); " & vbNewLine _
                             & "         var SuperForPN=SuperForEx.parentNode; " & vbNewLine _
                             & "         var HHPN=SuperForPN.offsetHeight; " & vbNewLine _
                             & "         var HHIn=SuperForIn.offsetHeight; " & vbNewLine _
                             & "         /*AQUI ES DONDE FALLA EN EXPLORER7 */" & vbNewLine _
                             & "         ELEMENT2Expand.style.height = (" & CStr(miElemento + 15) & " + Diferencia)+'px'; " & vbNewLine _
                             & "         var H=SuperForIn.innerHTML; " & vbNewLine _
                             & "         SuperForIn.innerHTML=''; " & vbNewLine _
                             & "         SuperForPN.style.height=(HHPN+Diferencia)+'px'; " & vbNewLine _
                             & "         SuperForEx.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine _
                             & "         SuperForIn.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine _
                             & "         SuperForPN.style.overflow='visible'; " & vbNewLine _
                             & "         SuperForEx.style.overflow='visible'; " & vbNewLine _
                             & "         SuperForIn.style.overflow='visible'; " & vbNewLine _
                             & "         SuperForIn.innerHTML=H; " & vbNewLine _
                             & "     } " & vbNewLine _
                             & " } " & vbNewLine
                                    Else
                                        ' Same measurement and resize, but the form div is found
                                        ' as InnerDiv's parent, InnerDiv's content is left in
                                        ' place, and DiFMax is recorded before the resize.
                                        mJavaFExpEx &= "var ELEMENT2Check" & c_ontExpand & "=document.getElementById('" & coExpEx.DivTablaDatos.ID & "');" & vbNewLine _
                                          & "var ELEMENT2Ref" & c_ontExpand & "=document.getElementById('" & coExpEx.HdDefinnedHeight.ID & "');" & vbNewLine _
                                          & " if (ELEMENT2Check" & c_ontExpand & " && ELEMENT2Ref" & c_ontExpand & ") {" & vbNewLine _
                                          & "     var Diferencia= ELEMENT2Check" & c_ontExpand & ".offsetHeight - parseInt(ELEMENT2Ref" & c_ontExpand & ".value); " & vbNewLine _
                                       & "     if (Diferencia >= 0 && Diferencia >= DiFMax) {  " & vbNewLine _
                                       & "         var SuperForIn=document.getElementById('" & InnerDiv.ID & "'); " & vbNewLine _
                                       & "         var SuperForEx=SuperForIn.parentNode; " & vbNewLine _
                                       & "         var SuperForPN=SuperForEx.parentNode; " & vbNewLine _
                                       & "         var HHPN=SuperForPN.offsetHeight; " & vbNewLine _
                                       & "         var HHIn=SuperForIn.offsetHeight; " & vbNewLine _
                                       & "         DiFMax=Diferencia;  " & vbNewLine _
                                       & "         ELEMENT2Expand.style.height = (" & CStr(miElemento + 15) & " + Diferencia)+'px'; " & vbNewLine _
                                          & "         SuperForPN.style.height=(HHPN+Diferencia)+'px'; " & vbNewLine _
                                          & "         SuperForEx.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine _
                                             & "         SuperForIn.style.height=(HHIn+Diferencia)+'px'; " & vbNewLine _
                                          & "         SuperForPN.style.overflow='visible'; " & vbNewLine _
                                          & "         SuperForEx.style.overflow='visible'; " & vbNewLine _
                                          & "         SuperForIn.style.overflow='visible'; " & vbNewLine _
                                       & "     } " & vbNewLine _
                                       & " } " & vbNewLine

                                    End If

                                End If

                            Next
                            ' Closes the function body and adds the call. The script is added to
                            ' this panel, so it runs where the panel's markup is rendered.
                            mJavaFExpEx &= "} " & vbNewLine _
                                          & "fAjustarTabExpandible_TB" & mTab.Id & "_" & NombreControl & "(); "
                            Me.Controls.Add(cUtilMisc.fAux_Script(mJavaFExpEx))

                        End If
                    End If
                Next

                ' For the stacking styles the final height is the accumulated total of all tabs
                ' instead of the last tab's measure.
                If (pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo) Or
                   (pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas) Or
                   (pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior) Or
                   pFormulario.Estilo = eEstiloTabs.Acordeon_universal Or
                   pFormulario.Estilo = eEstiloTabs.Acordeon_popup Then

                    Altoform = AltoformEstiloListacontinua

                End If

                ' One margin is added by default. For Acordeon_universal_sin_link_superior and
                ' Acordeon_popup the margin is multiplied by the tab count plus one: with a 20 px
                ' margin and 4 tabs left, 100 px is added.
                Dim iEspacioReservadoMargenExtra As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE
                'añadido para multibarra expandible
                If pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior Or pFormulario.Estilo = eEstiloTabs.Acordeon_popup Then

                    iEspacioReservadoMargenExtra = ESPACIO_RESERVADO_MARGEN_RAZONABLE * (iNumeroDeTabsTotales + 1)
                    AltoformEstiloListacontinua += iEspacioReservadoMargenExtra
                End If
                Altoform += iEspacioReservadoMargenExtra
                Me.Style("height") = CStr(Altoform) & "px"

                Me.Style("width") = CStr(Anchoform) & "px"

                ' InnerDiv takes the panel's final width and height, so both boxes have the same
                ' size.
                Me.InnerDiv.Style("width") = Me.Style("width")
                Me.InnerDiv.Style("height") = Me.Style("height")



                ' Gets the visible-tab state after all onload adjustments made during the loop.
                Me.pEstilo_EstablecerElementoVisible(MiCInfoTabsVisiblesParaControlFormulario)


            End If

            '''' FIN DE BUCLE RECORRIENDO ELEMNTOS DE DISENO

            'es lista continua de caja simple a caja doble
            If (pFormulario.Estilo = eEstiloTabs.lista_continua_Con_caja_de_titulo) Or
                (pFormulario.Estilo = eEstiloTabs.Tipico_tabs_sin_cajas) Or
                (pFormulario.Estilo = eEstiloTabs.Acordeon_universal_sin_link_superior) Or
                pFormulario.Estilo = eEstiloTabs.Acordeon_universal Or
                pFormulario.Estilo = eEstiloTabs.Acordeon_popup Or
                (pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez) Or
                (pFormulario.Estilo = eEstiloTabs.Tabs_clasicos) Then

                ' Every collected link bar is set to the final form width, so the bars line up
                ' with the widest tab.
                For Each mlk As HtmlControls.HtmlGenericControl In ArrayLinksX
                    mlk.Style("width") = CStr(Anchoform) & "px" 'si todos los tabs se ensenan
                Next

            End If

            'Estimar data actual
            If Not pFormulario.DatosFormulario Is Nothing Then

                ' Links only fields that have a placed control, always the first copy. References
                ' to fields without a control are skipped.
                For Each actCampo As cCatalogProcesoCampo In pFormulario.CamposFormulario

                    Try
                        If ControlesPararaCampos.Contains(actCampo.Nombre) Then

                            '     Actua sobre el control del campo pero continua sobre los controles relacionados
                            Dim campoForm As cControlCampo = ControlesPararaCampos.Item(actCampo.Nombre)

                            ' Each list is cleared before it is refilled, so a rebuild does not
                            ' keep controls from an earlier build.
                            campoForm.ControlCalculo_SoyModificadoPor.Clear()
                            'se puede calcular luego que otro campo ha sido modificado
                            For Each sbCampo As cCatalogProcesoCampo In actCampo.Calculo_SoyModificadoPor
                                ' Fields this field depends on are stored under the dependent
                                ' control's NombreControl.
                                If Not ControlesPararaCampos.Contains(sbCampo.Nombre) Then Continue For

                                Dim cont As cControlCampo = ControlesPararaCampos.Item(sbCampo.Nombre)
                                'cada campo form diferente
                                'se almacenan los campos q se van a recalcular' 
                                campoForm.ControlCalculo_SoyModificadoPor.Add(cont, cont.NombreControl)

                            Next
                            'se almacenan los campos q se van a recalcular'
                            campoForm.ControlCalculo_ModificoA.Clear()
                            ' The reverse direction: controls this field changes. These are filled
                            ' the same way from Calculo_ModificoA.
                            For Each crCampo As cCatalogProcesoCampo In actCampo.Calculo_ModificoA
                                If Not ControlesPararaCampos.Contains(crCampo.Nombre) Then Continue For

                                Dim cont As cControlCampo = ControlesPararaCampos.Item(crCampo.Nombre)
                                campoForm.ControlCalculo_ModificoA.Add(cont, cont.NombreControl)

                            Next

                            If actCampo.Nombre = "enviosap" Then
                                Dim IMTRY As Integer = 1
                            End If

                            'se almacenan los campos q se sabe qe se empezaran a mostrar
                            'en modo bl 
                            campoForm.ControlCalculo_ModificoAElemDisOnclick.Clear()
                            ' A design element conditioned on click is searched for in every tab's
                            ' collection, so an Id present in several tabs is linked in each. The
                            ' back-reference on the element is added once per field name.
                            For Each crElemDiseno As cCatalogFormularioElementoDiseno In actCampo.Calculo_CondicionoAElemDisOnClick
                                For Each ColElementos As Microsoft.VisualBasic.Collection In pTabsElemDiseno
                                    If Not ColElementos.Contains(crElemDiseno.Id) Then Continue For

                                    Dim cont As cControlElementoDiseno = ColElementos.Item(crElemDiseno.Id)
                                    campoForm.ControlCalculo_ModificoAElemDisOnclick.Add(cont)

                                    If Not cont.ControlCalculo_SoyModificadoOnClickPor.Contains(actCampo.Nombre) Then
                                        cont.ControlCalculo_SoyModificadoOnClickPor.Add(campoForm, actCampo.Nombre)
                                    End If

                                Next

                            Next
                            campoForm.ControlCalculo_ModificoAElemDisOnLoad.Clear()
                            ' The same two-way linking for design elements that the field changes
                            ' on load.
                            For Each crElemDiseno As cCatalogFormularioElementoDiseno In actCampo.Calculo_ModificoAElemDisOnload
                                For Each ColElementos As Microsoft.VisualBasic.Collection In pTabsElemDiseno
                                    If Not ColElementos.Contains(crElemDiseno.Id) Then Continue For

                                    Dim cont As cControlElementoDiseno = ColElementos.Item(crElemDiseno.Id)
                                    campoForm.ControlCalculo_ModificoAElemDisOnLoad.Add(cont)

                                    If Not cont.ControlCalculo_SoyModificadoOnLoadPor.Contains(actCampo.Nombre) Then
                                        cont.ControlCalculo_SoyModificadoOnLoadPor.Add(campoForm, actCampo.Nombre)
                                    End If

                                Next
                            Next
                        End If

                    Catch ex As Exception
                        ' A failure while linking one field leaves that field's lists partly
                        ' filled and moves on to the next field.
                        Dim j As Integer = 0

                    End Try
                Next

                ' Runs only after every control exists and is linked, so calculations can reach
                ' the controls they affect.
                EjecutarCalculosDelFormulario()

            End If

            ' Single-tab styles show the view at Ntab, which is valid because there is one view
            ' per tab in tab order. All other styles show their single view.
            If MultiViewformulario.Views.Count > 0 Then

                If ElEstiloMuestraSoloUnTab Then
                    MultiViewformulario.ActiveViewIndex = MiCInfoTabsVisiblesParaControlFormulario.Ntab
                Else
                    MultiViewformulario.ActiveViewIndex = 0
                End If

                Dim trpp As String = HiddenINFO_TabVisible.Value
                ' The hidden field carries the visible tab to the client and back on postback. For
                ' Acordeon_universal it holds the ToString of the whole visible-tab object instead
                ' of a single number.
                HiddenINFO_TabVisible.Value = MiCInfoTabsVisiblesParaControlFormulario.Ntab.ToString
                If pFormulario.Estilo = eEstiloTabs.Acordeon_universal Then
                    HiddenINFO_TabVisible.Value = MiCInfoTabsVisiblesParaControlFormulario.ToString
                End If

                ' With classic tabs and a tree, the node whose Value equals Ntab is selected.
                ' Other nodes are not deselected here.
                If pFormulario.Estilo = eEstiloTabs.Tabs_clasicos And Not pArbol Is Nothing Then
                    If Not pArbol.Nodes Is Nothing Then

                        For Each mNode As System.Web.UI.WebControls.TreeNode In pArbol.Nodes
                            If mNode.Value = MiCInfoTabsVisiblesParaControlFormulario.Ntab.ToString() Then
                                mNode.Selected = True
                            End If
                        Next

                    End If

                End If
            End If
            'mostrar u ocultar los tabs en funcion de obtener visibilidad

            If pFormulario.Estilo = eEstiloTabs.Tabs_clasicos Or pFormulario.Estilo = eEstiloTabs.Todos_los_tabs_a_la_vez Then

                ' The button bar with tree is loaded only for the classic and all-tabs-at-once
                ' styles.
                CargarBotoneraEnFormularioconArbol()

            End If
            '-------------------------------- MENSAJE DE DESCARTAR CAMBIOS DE UNLOAD-------------------------------
            AddHandler Me.PreRender, AddressOf EnElunload

            ' Added after all form content, so the calculation scripts follow the form markup
            ' inside InnerFormularioRDiv.
            InnerFormularioRDiv.Controls.Add(pScriptSParaCalculosAjax)

            ' Runs last, once all tab views, links and field controls exist.
            MarcarLosTabsConErrores()


        Catch ex As Exception
            ' Any failure is logged and alerted with the form name, and the build stops at that
            ' point.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web[" & NombreFormulario & "]", pPag, "MyBody")
        End Try

    End Sub
#End Region

End Class
