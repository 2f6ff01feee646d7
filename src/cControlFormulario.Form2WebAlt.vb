#Region "   Imports "

Imports _Apunte
Imports System.Web.UI.WebControls
Imports _Comunes

#End Region

Partial Public Class cControlFormulario
    Inherits Panel

#Region "   Form2Web_ALT"

    Protected Overridable Sub Form2Web_ALT(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        'Formulario a Pantalla (Construir Formulario)
        Dim DefaultsTabs As cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item = New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        Try
            'Establecer Variable que controla función llamante a GetForm
            pGetFormFunction_ = GETFORM_INI

            'Limpiar las DIV internas y establecer clases CSS
            InnerFormularioRDiv.Controls.Clear()
            InnerFormularioADiv.Controls.Clear()
            '
            InnerFormularioRDiv.Controls.Add(InnerFormularioADiv)
            InnerFormularioRDiv.Attributes("class") = " PWFondoFormularioIntR "
            InnerFormularioADiv.Attributes("class") = " PWFondoFormularioIntA "

            'En el caso del estilo formulario Tabs en estilo acordeón tabs multiple mantendré una disposición horizontal de los tabs
            '   para lo que emplearé links <A, en estos links a diferencia de los links en menu en estilo tab JS mantengo también las clases de la Barra de botones
            '   (ej: La verificación de firma de un tab la realizo con eventhandler con codebehind).
            Dim ColeccionCModificacionBotonesBarra As ArrayList = New ArrayList

            'Colección de Controles para los Tabs
            Dim MyTabsControles As Collection = New Collection
            MultiViewformulario = New System.Web.UI.WebControls.MultiView
            ' The ID includes NombreControl so that several forms on one page get distinct IDs.
            MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl

            'Nota:
            '               Estudio el número de veces que he ejecutado Calculos_Form a la hora de determinar el alto del formulario.
            Dim pNumTabEjec As Integer = Me.EjecutarCalculosDeTabs()

            'Determinar presentación a partir de estilo
            Dim fEstiloTabs As Boolean = Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.ArbolLateral And _
                                            Me.pFormulario.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.TabArbol

            Dim fEstiloTabArbol As Boolean = Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabArbol Or _
                                            Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ArbolLateral
            Dim fEstiloListaContinua As Boolean = Not fEstiloTabArbol
            ' In these styles all tabs live in View 0, and visibility is handled per tab container
            ' rather than by switching Views.
            Dim fEstilo_CamposVisiblesXTabActivo As Boolean = Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs Or _
                                                            Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua Or _
                                                            Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Or _
                                                            Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple
            Dim fEstiloTabsColapsables As Boolean = Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple
            Dim fEstiloListaContinua_Cont0 As Boolean = Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs Or _
                                                        Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua



            'Si el estilo del formulario es tabs tipo pestaña, se añade un Multiview y views
            If fEstiloTabArbol Then
                ' One View per tab in tab order. With no tabs no View is added, and the
                ' ActiveViewIndex block below is skipped.
                If Me.Formulario.Tabs.Count > 0 Then
                    Dim i As Integer = 0
                    For Each MiTab As cCatalogFormularioTab In pFormulario.Tabs
                        i += 1
                        Dim myview As System.Web.UI.WebControls.View = New System.Web.UI.WebControls.View
                        myview.ID = "FORM_VIEWTAB_" & NombreControl & MiTab.Id

                        MultiViewformulario.Views.Add(myview)
                    Next
                End If
            Else
                ' All non-tree styles share a single View, and each tab's content goes into
                ' containers inside it.
                Dim myview As System.Web.UI.WebControls.View = New System.Web.UI.WebControls.View
                myview.ID = "FORM_VIEWTAB_" & NombreControl
                'Si el estilo del formulario es de lista continua se añade solo un view
                MultiViewformulario.Views.Add(myview)
            End If

            'Se Añade el Multiview al panel General Internamente.
            Try
                Me.InnerFormularioADiv.Controls.Add(MultiViewformulario)
            Catch ex As Exception
                InnerFormularioADiv.Controls.Add(MultiViewformulario)
            End Try


            '20140910
            'Esta es la colección donde cada Id de Elemento de diseño 
            'está con una colección de controles creados para él.
            pControlesPararaCampos = New Collection
            pTabsElemDiseno = New Collection
            pControlesEDSubformularios = New Collection
            pControlesEDEmbebApp = New Collection


            'Se construye los contenedores para los tabs y se recupera las 
            '   coleccion de Colecciones de visible/No visible de cada TAB
            Dim pWebTop As Integer = pAdicionalTop
            Dim pWebLeft As Integer = pAdicionalLeft

            ' This is reset because it accumulates across tabs in the list styles.
            AltoformEstiloListacontinua = 0

            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabArbol Then
                'Obtener Ancho minimo del formulario en estilo TabArbol
                Me.Anchoform = EstimarAnchoMinimoDelTab() + pAdicionalLeft
                pWebLeft = pAdicionalLeft

                ' The tab strip space is reserved only when more than one tab, a single tab title
                ' or the save button is shown. In both branches fields start at pAdicionalTop.
                If pFormulario.Tabs.Count > 1 Or Me.MostrarTituloTabUnico Or MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    pWebTop = pAdicionalTop
                Else
                    Me.Altoform = pAdicionalTop
                    pWebTop = pAdicionalTop
                End If

            ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ArbolLateral Then
                Me.Anchoform = EspacioReservadoParaArbol + pAdicionalLeft
                pWebLeft = pAdicionalLeft
                If MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    ' With the save button, fields start below the reserved strip. For example, a
                    ' top margin of 10 and a reserved space of 30 give Altoform 40 and pWebTop 40.
                    pWebTop = pAdicionalTop + EspacioReservadoParaTabs
                Else
                    Me.Altoform = pAdicionalTop
                    pWebTop = pAdicionalTop
                End If

            Else
                Me.Anchoform = pAdicionalLeft
                pWebLeft = pAdicionalLeft
                If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
                    ' This overwrites the member, not a local, so any later read of
                    ' EspacioReservadoParaTabs on this instance sees 0 for these styles.
                    EspacioReservadoParaTabs = 0
                End If
                If MostrarBotonDeGrabar = True Then
                    Me.Altoform = EspacioReservadoParaTabs + pAdicionalTop
                    pWebTop = EspacioReservadoParaTabs + pAdicionalTop
                Else
                    Me.Altoform = pAdicionalTop
                    pWebTop = pAdicionalTop
                End If

            End If


            'Formularios con estilo Acordeon único deben de tener su scriptvisibilida Capturado 
            'script capturado en _Tabs.vb
            If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
            ElseIf Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Then
                ' The script is added once per page and located by its control ID. In Chrome the
                ' marker comment is replaced by a blank.
                If Me.pPag.FindControl("ScriptVisibilidadTabJSAcUni") Is Nothing Then
                    Dim ScriptVisibilidadTab As String = 
                        If(_Comunes.cUtilMisc.EsChrome(Me.pPag), Me.ScriptVisibilidadTabJSAcUni__.Replace("/*SUSTITUIR_EN_CHROME*/", " "), Me.ScriptVisibilidadTabJSAcUni__)

                    Me.pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTab, "ScriptVisibilidadTabJSAcUni"))
                End If
            ElseIf Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
                If Me.pPag.FindControl("ScriptVisibilidadTabJSAcMul") Is Nothing Then
                    Dim ScriptVisibilidadTab As String = 
                        If(_Comunes.cUtilMisc.EsChrome(Me.pPag), Me.ScriptVisibilidadTabJSAcMul__.Replace("/*SUSTITUIR_EN_CHROME*/", " "), Me.ScriptVisibilidadTabJSAcMul__)

                    Me.pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTab, "ScriptVisibilidadTabJSAcMul"))
                End If
            End If

            Dim myNumTabs As Integer

            '20140910
            'Es posible que hubiese que hacer esto para cada Elemento de Diseño.
            'Abrirlo.
            pColeccionDeDivsParaTabJS = New Microsoft.VisualBasic.Collection
            'Posición Top del Form para Tabs en Estilo ListaContinua
            Dim pWebTopEstElemDef0 As Integer = pWebTop
            myNumTabs = Me.pFormulario.Tabs.Count

            If Me.pFormulario.Tabs.Count > 0 Then
                Dim myNumTab As Integer = 0
                'Leer los datos de los tabs
                '-----------------------------
                DefaultsTabs = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, pFormulario.Estilo)


                'Si Estilo de formulario TabsJS, añadimos el script de control de visibilidad del tab
                '-----------------------------------------------------------------------------------------------'
                '-----------------------------------------------------------------------------------------------'
                If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
                    '   Si no existe el script de visibilidad de tabs en Formulario añadirlo al final de la pag
                    '   para que esté disponible para todos los formularios de la página
                    If Me.pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
                        ' The script is added once per page, so it is shared by every form that
                        ' uses this style.
                        Me.pPag.Controls.Add(cUtilMisc.fAux_Script(Me.ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
                    End If
                End If

                'Tabs con estilo tabs colapsables
                'Variable para evitar usar variable DefaultsTabs.FirstTab_colapsado_EstilTabCollapsible que es una lista
                Dim fRegistroXEstiloTabCollapsible_Mostrado As Boolean = False



                ' myNumTab counts from 1, but every key, ID and index built from it uses myNumTab
                ' - 1. That 0-based number must match DefaultsTabs.Ntab, the tree node values and
                ' the div IDs searched in pEstilo_TabsJS_EstablecerElementoVisible_.
                For Each MiTab As cCatalogFormularioTab In pFormulario.Tabs
                    myNumTab += 1
                    'Si el estilo de formulario es TabsJs y el tab tiene un calculo de visiblidad 

                    'Comprobar visiblidad del tab (Documentación: ControlFormularioTab_onLoad)
                    Dim fTabConCalculodeOnLoad As Boolean = False
                    Dim fTabConCalculoConVisibilidad As Boolean = True

                    ' Onload calculations are read here only for AcordeonMultiple and
                    ' CriterioEstandar.
                    If (Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Or _
                        Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar) AndAlso _
                        MiTab.Calculo_OnLoad IsNot Nothing _
                        Then

                        ' Resultado must be a cCalculoResultado_ParaTabOnload. Any other type
                        ' throws InvalidCastException, which is caught by the outer handler and
                        ' stops the build.
                        Dim myResultadoTabOnload As _Apunte.cCalculoResultado_ParaTabOnload = CType(DirectCast(MiTab.Calculo_OnLoad, _Apunte.cCalculo).Resultado, _Apunte.cCalculoResultado_ParaTabOnload)

                        If myResultadoTabOnload IsNot Nothing Then
                            'Si no hay valor para controlfoco es porque no tiene un valor definido, valdra en este caso 1 √
                            If myResultadoTabOnload.Estatico >= 1 And myResultadoTabOnload.Visible <> 0 Then
                                fTabConCalculodeOnLoad = True
                                myResultadoTabOnload.PonerFoco = 1
                            End If

                            If myResultadoTabOnload.Visible = 0 Then
                                fTabConCalculoConVisibilidad = False
                            End If
                        End If
                    End If


                    'Verificar obtencion de items de campos epandibles en los tab (controles asp para expansión)
                    Dim colElemFModuloExp As Microsoft.VisualBasic.Collection = MiTab.ContieneUnElementoExpandible_
                    Dim colControlesExpandibles As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                    Dim AltoTab As Integer = 0

                    'Si el estilo del formulario es TABS PESTAÑA o TABS LISTA TIPO CONTINUA 
                    '---------------------------------------------------------------------------------------------
                    '---------------------------------------------------------------------------------------------
                    'Para un estilo de tabs tipo pestaña por cada MiTab , adicionalmente obtenemos 1 control donde meteremos los campos del tab
                    'Un panel
                    'div 1 -> Div_Tab + _ + MiTab.ID  , Dentro de cada uno de estos div (donde meteremos los controles / labels )
                    '
                    Dim tabContainer As System.Web.UI.Control
                    Dim Div_Tab_0_Container As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                    Dim SoloLectura_Tab As Boolean = pSoloLectura
                    Dim div_Tab_Ac As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl


                    'Para el estilo de formulario tabs gris en tipo lista no continua, obtenemos 2 controles por cada Mitab
                    '       Uno donde meteremos el lenguete de los tabs y un segundo Contenedor para incluir otro contenedor
                    '       Un contenedor para
                    '       La suma de este contenedor debera tener un tamaño igual al tamaño del formulario
                    If fEstilo_CamposVisiblesXTabActivo Then
                        tabContainer = MultiViewformulario.Views(0)

                        'Se incluye a ambas los estilos de lista continua gris y 
                        Dim aux_tabContainer As System.Web.UI.Control = MultiViewformulario.Views(0)

                        'Para el estilo de formulario tabs en acordeón tabs múltiple:
                        '   se construye un nuevo contenedor para la barra de botones
                        'Estilo formulario: AcordeonTabsColapsables
                        '---------------------------------------- 
                        If fEstiloTabsColapsables AndAlso Not fTabConCalculodeOnLoad AndAlso fTabConCalculoConVisibilidad Then
                            Dim cDiv_Parent As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            cDiv_Parent.ID = "CAMPOFORM_DIVREFERENCIAALTO_AC_" & NombreControl & "_" & myNumTab.ToString
                            Dim cDiv_Child As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            Dim tDiv_Child As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                            Dim cDiv_Child1 As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                            cDiv_Child1.ID = "CAMPOFORM_ACTB_" & MiTab.Id & "_" & NombreControl
                            tDiv_Child.Controls.Add(cDiv_Child1)
                            cDiv_Child.Controls.Add(tDiv_Child)
                            cDiv_Parent.Controls.Add(cDiv_Child)
                            aux_tabContainer.Controls.Add(cDiv_Parent)
                            cDiv_Parent.Attributes("class") = " PWFondoFormularioExt "
                            cDiv_Child.Attributes("class") = " PWFondoFormularioInt "
                            tDiv_Child.Attributes("class") = " PWFondoFormularioIntR "
                            cDiv_Child1.Attributes("class") = " PWFondoFormularioIntA "
                            ' The accordion header block gets a fixed height and min-height,
                            ' independent of the tab content.
                            cDiv_Parent.Style("height") = DEFAULTPERSIANAHEIGHT.ToString & "px"
                            cDiv_Parent.Style("min-height") = DEFAULTPERSIANAHEIGHT.ToString & "px"

                            'Insertar Barra de botones con links (ancho = pWebLeft , alto =  pWebTop )
                            div_Tab_Ac = CType(CrearBarraLinksXTab(MiTab, myNumTab - 1, pWebTop, pAdicionalLeft, pFormulario.Estilo), System.Web.UI.HtmlControls.HtmlGenericControl)

                            'Añadir la barra de botones a la coleccion de obj. para modificar su estilo
                            ColeccionCModificacionBotonesBarra.Add(div_Tab_Ac)
                            cDiv_Child1.Controls.Add(div_Tab_Ac)
                        End If


                        '--------------------------------------------------------------------------------------
                        '--------------------------------------------------------------------------------------
                        'Div de referencia
                        Div_Tab_0_Container = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        Div_Tab_0_Container.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & MiTab.Id & "_" & NombreControl

                        Dim div_Tab0_Div1Child As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        Dim div_Tab0_Div2Child As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        Dim div_Tab0_Div3Child As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                        div_Tab0_Div1Child.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & NombreControl & "_" & myNumTab.ToString
                        div_Tab0_Div3Child.ID = "CAMPOFORM_TB_" & MiTab.Id & "_" & NombreControl
                        div_Tab0_Div2Child.Controls.Add(div_Tab0_Div3Child)
                        div_Tab0_Div1Child.Controls.Add(div_Tab0_Div2Child)
                        Div_Tab_0_Container.Controls.Add(div_Tab0_Div1Child)

                        aux_tabContainer.Controls.Add(Div_Tab_0_Container)
                        Div_Tab_0_Container.Attributes("class") = " PWFondoFormularioExt "

                        If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Or _
                                Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Then
                            Div_Tab_0_Container.Attributes("class") &= "  PWFondoFormularioExt_AuxAc "
                        End If

                        div_Tab0_Div1Child.Attributes("class") = " PWFondoFormularioInt "
                        div_Tab0_Div2Child.Attributes("class") = " PWFondoFormularioIntR "
                        div_Tab0_Div3Child.Attributes("class") = " PWFondoFormularioIntA "
                        Div_Tab_0_Container.Attributes("XXXxXXX") = "XXXXX"

                        'Control de los campos expandibles
                        tabContainer = div_Tab0_Div3Child

                        'Añadir los anchor a estilo de lista tipo pestaña
                        If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua Then
                            'Cargaremos links y por cada link incluiremos el calculo de visibilidad SW
                            tabContainer.Controls.Add(Me.ConstruirAnchorTipoLista(myNumTab - 1, Me.Altoform))

                            div_Tab_Ac = CType(CrearBarraLinksXTab(MiTab, myNumTab - 1, pWebTop, pAdicionalLeft, pFormulario.Estilo), System.Web.UI.HtmlControls.HtmlGenericControl)

                            'Añadir la barra de botones a la coleccion de obj. para modificar su estilo
                            ColeccionCModificacionBotonesBarra.Add(div_Tab_Ac)

                            tabContainer.Controls.Add(div_Tab_Ac)

                        End If

                        '20150203 añado contenedor para estilos tabs acordeón 
                        'para estilo de formulario, acordeón tabs único en tab dinámico 
                        'definición de función JS(AccordionFuncion) de tabsJS en _Tabs.vb
                        'y script de construcción del TabsJS en la constante ScriptTabsJS en _Tabs.vb
                        '20150219 sólo Tabs Dinámicos 
                        '--------------------------------
                        '================================
                        If fEstiloTabsColapsables AndAlso Not fTabConCalculodeOnLoad Then
                            ' Keys are the 0-based tab index as a string, so there is one entry
                            ' per tab. Tabs created by their onload calculation are left out of
                            ' this collection.
                            pColeccionDeDivsParaTabJS.Add(div_Tab0_Div1Child, CStr(myNumTab - 1))

                        End If

                        If pWebTop > AltoformEstiloListacontinua Then
                            AltoformEstiloListacontinua = pWebTop
                        End If

                        ' Altoform is overwritten with the current top for each tab. The
                        ' accumulated height is kept in AltoformEstiloListacontinua, and that
                        ' value replaces Altoform after the loop.
                        Altoform = pWebTop

                    ElseIf Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
                        Dim aux_tabContainerForm As System.Web.UI.WebControls.View = MultiViewformulario.Views(0)
                        tabContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                        tabContainer.ID = "INNDERDIVTAB_" & Me.NombreControl & "_TB_" & (myNumTab - 1).ToString
                        aux_tabContainerForm.Controls.Add(tabContainer)
                        ' In this style only one tab div is displayed at a time, so every tab
                        ' starts at the top recorded before the loop. Altoform keeps the tallest
                        ' tab and not the sum.
                        pWebTop = pWebTopEstElemDef0
                        tabContainer.Controls.Add(Me.ConstruirAnchorTipoLista(myNumTab - 1, pWebTop))

                        div_Tab_Ac = CType(CrearBarraLinksXTab(MiTab, myNumTab - 1, pWebTop, pAdicionalLeft, pFormulario.Estilo), System.Web.UI.HtmlControls.HtmlGenericControl)

                        'Añadir la barra de botones a la coleccion de obj. para modificar su estilo
                        ColeccionCModificacionBotonesBarra.Add(div_Tab_Ac)

                        tabContainer.Controls.Add(div_Tab_Ac)

                        If pWebTop > Altoform Then
                            Altoform = pWebTop
                        End If

                        ' Registering the div here lets pEstilo_TabsJS_EstablecerElementoVisible_
                        ' hide every tab div except the one for the default tab.
                        pColeccionDeDivsParaTabJS.Add(tabContainer, CStr(myNumTab - 1))
                    Else

                        'Meterá el resto de campos
                        'Ej: Tabs tipo pestaña
                        tabContainer = MultiViewformulario.Views(myNumTab - 1)
                    End If
                    'Si el calculo tabs onload del tab se ha ejecutado (ya que hay calculo onload y el tab es del estilo AcordeonTabsColapsablesMultiple o es el primer tab)
                    'el tab se creará en proceso de carga (Calculos_Form) por lo que en Form2Web no se crea el tab
                    Dim fTabYaCreado As Boolean = False

                    'PASO10
                    Evaluar_Calculo_del_tab(MiTab, _
                                            myNumTab, _
                                            DefaultsTabs, _
                                            fTabConCalculodeOnLoad, _
                                            SoloLectura_Tab, _
                                            myNumTabs, _
                                            fTabYaCreado)


                    'PASO20
                    If fTabYaCreado Then Continue For

                    'Plataforma para Elementos de Diseño:
                    '20140910
                    'Creamos para cada tab una collection de Controles de Campos para cada elemnto de diseño.

                    'Leer los datos de los Campos y Grupos de Campos (Subformularios / Matrices) :
                    '---------------------------------------------------------------------------------------------
                    '---------------------------------------------------------------------------------------------
                    Dim colControlesDeCampos As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                    Dim colEstiloVisibleDelControlDeCampos As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection

                    ' Tab Ids are used as keys in both collections, so they must be unique within
                    ' the form. A repeated Id makes Collection.Add throw, and the outer Catch then
                    ' stops the build at that tab.
                    pTabsElemDiseno.Add(colControlesDeCampos, MiTab.Id, Nothing, Nothing)
                    pControlesEDSubformularios.Add(colEstiloVisibleDelControlDeCampos, MiTab.Id, Nothing, Nothing)

                    'Formlarios con estilo TabArbol son aquellos que sus tabs en edición se representan como una matriz de 0..n por cada grupo definido
                    'PASO30
                    '20140908:
                    Form2Web_AddElementosdisenio_Al_Tab(MiTab,
                                                        colEstiloVisibleDelControlDeCampos,
                                                        colControlesDeCampos,
                                                        tabContainer,
                                                        SoloLectura_Tab,
                                                        pWebTop,
                                                        pWebLeft,
                                                        AltoTab,
                                                        False)


                    ' Fields must be added between the two design-element passes. The pass with
                    ' False runs first, and the pass with True runs afterwards, once field heights
                    ' and widths are known.
                    Form2Web_AddCampo_Al_Tab(MiTab,
                                             MyTabsControles,
                                             colElemFModuloExp,
                                             colControlesExpandibles,
                                             tabContainer,
                                             SoloLectura_Tab,
                                             pWebTop,
                                             pWebLeft,
                                             AltoTab)

                    'Si Form2Web_AddElementosdisenio_Al_Tab(MiTab, colControlesDeCampos , tabContainer, SoloLectura_Tab, pWebTop , pWebLeft , AltoTab ) AddCheck funcionase antes que Form2Web_AddCampo_Al_Tab
                    'tendría problemas de alto y ancho el control ya que en colControlesDeCampos no están todos los campos y solo los elementos de diseño
                    'Lo que haría Form2Web_PonerUltimoElementoDeSubformularioComoControlReferencia sería cambiar el alto y ancho dado a colControlesDeCampos
                    'al solo tomar el valor de los elemento de diseño
                    'Añadimos los marcos despues de pueda cambiar el ancho y alto de colControlesDeCampos ...

                    'PASO40
                    Form2Web_AddElementosdisenio_Al_Tab(MiTab, _
                                                        colEstiloVisibleDelControlDeCampos, _
                                                        colControlesDeCampos, _
                                                        tabContainer, _
                                                        SoloLectura_Tab, _
                                                        pWebTop, _
                                                        pWebLeft, _
                                                        AltoTab, _
                                                        True)

                    If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs _
                        Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua _
                        Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico _
                        Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then

                        ' List styles stack their tabs, so each tab's height plus a 15px gap is
                        ' added to the running total. For example, tabs of 200 and 300 give 215 +
                        ' 315 = 530, and the panel style becomes 545px.
                        AltoformEstiloListacontinua += Altoform + 15
                        Me.Style("height") = AltoformEstiloListacontinua + 15 & "px"


                        'el ID el mismo que se le establece en la función sobre los elementos sobre los que se hace una llamada AJAX
                        Div_Tab_0_Container.Style("height") = (AltoTab + 15).ToString & "px"


                        'añadir botón para expandir y retraer lista de campos expandibles y lista de campos no visibles
                        'PASO50:
                        form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(MiTab, _
                                                              colControlesExpandibles, _
                                                              tabContainer, _
                                                              Div_Tab_0_Container, _
                                                              AltoTab)

                    End If
                Next

                'Si el estilo es de lista continua establecemos el alto total
                If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
                    ' For stacked styles the final height is the accumulated sum of all tabs, not
                    ' the last tab's value.
                    Altoform = AltoformEstiloListacontinua
                End If

                'Añadir espacio reservado para gif que mostraremos en el proceso asincrono de cambio de opción de burbuja que afecta más de un campo.
                Dim auxAltoform As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE
                If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
                    ' Accordion styles reserve one margin per onload calculation run plus one. If
                    ' the margin were 20 and pNumTabEjec were 2, 60 would be added.
                    auxAltoform = ESPACIO_RESERVADO_MARGEN_RAZONABLE * (pNumTabEjec + 1)
                    AltoformEstiloListacontinua += auxAltoform
                End If
                Altoform = Altoform + auxAltoform
                Me.Style("height") = Altoform.ToString & "px"
                Me.Style("width") = Anchoform.ToString & "px"

                'al los controles de tipo div que contienen el MultiView les establecemos el mismo tamaño que al PanelFormulario
                InnerDiv.Style("width") = Me.Style("width")
                InnerDiv.Style("height") = Me.Style("height")

                'Establecer la visibilidad de los tabs en el formlario
                '---------------------------------------------------
                'SIN TENER EN CUENTA SI EL TAB ES estatico

                pEstilo_EstablecerElementoVisible(DefaultsTabs)


            End If

            '20150210
            'Formularios con estilo Acordeon único deben de tener su scriptvisibilida Capturado 
            'Formularios con estilo Acordeon múltiple deben de tener su scriptvisibilida Capturado --> rotarle los títulos de los Tabs (script capturado en _Tabs.vb)
            'Si no lo comprobé al establecer la visibilidad de los tabs debido a que en ese momento el scriptvisibilidad de los tabs no había sido construido.
            'Ahora que el script ya existe y puedo comprobar si es de algún estilo colapsable o no, le establecer el estilo horizontalmente a todos

            'Formularios con estilo Pestañas Acordeón Múltiple le cambio la alineación para que no aparezcan en vertical
            If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.SinTabs _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
                For Each divbarraBotones As System.Web.UI.HtmlControls.HtmlGenericControl In ColeccionCModificacionBotonesBarra
                    ' Bar widths are set after the loop, once Anchoform has its final value.
                    divbarraBotones.Style("width") = Anchoform.ToString & "px"
                Next
            End If

            '20160511: Aparecen obsoletos los eventos: _TextBox_onchange y _TextBox_onkeyup así como la resolución de los calculos de contenido de los tabs
            'Esto es una cuestión de optimización
            Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)

            'Incluir información del tab visible
            If MultiViewformulario.Views.Count > 0 Then
                If fEstiloTabArbol Then
                    ' For tree styles there is one View per tab, so Ntab must be a 0-based index
                    ' below Views.Count. Any other value throws and the outer handler catches it.
                    MultiViewformulario.ActiveViewIndex = DefaultsTabs.Ntab
                Else
                    MultiViewformulario.ActiveViewIndex = 0
                End If


                Dim TabVisibleActual As String = HiddenINFO_TabVisible.Value
                ' The hidden field carries the visible tab index back on postback.
                ' AcordeonMultiple stores the string form of the whole item instead of a single
                ' index.
                HiddenINFO_TabVisible.Value = DefaultsTabs.Ntab.ToString
                If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
                    HiddenINFO_TabVisible.Value = DefaultsTabs.ToString
                End If

                If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ArbolLateral And Me.pArbol IsNot Nothing Then
                    If Me.pArbol.Nodes IsNot Nothing Then
                        For Each MiNodo As System.Web.UI.WebControls.TreeNode In Me.pArbol.Nodes
                            ' Tree nodes are matched by Value, so each node's Value must hold the
                            ' 0-based tab index as text.
                            If MiNodo.Value = DefaultsTabs.Ntab.ToString Then
                                MiNodo.Selected = True
                            End If
                        Next
                    End If
                End If

            End If

            If Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ArbolLateral _
                    Or Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua Then
                CargarBotoneraEnFormularioconArbol()
            End If
            ' Each call attaches the handler again, so building the same instance twice makes
            ' EnElunload run twice at PreRender.
            AddHandler Me.PreRender, AddressOf EnElunload

            'incluir el script con los calculos no evaluados hasta que la página archive los datos del POST
            InnerFormularioRDiv.Controls.Add(pScriptSParaCalculosAjax())

            ' Error marking runs last, after every tab control has been created and registered.
            MarcarLosTabsConErrores()

        Catch ex As Exception
            ' Any exception from the build is logged and alerted here and not rethrown, so the
            ' page goes on rendering whatever part of the form had been built before the failure.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web[" & NombreFormulario & "]", pPag, "MyBody")
        End Try

    End Sub


    ''' <summary>
    ''' Only visible fields with errors mark a tab. The error class is removed before it may be
    ''' added again, so repeated calls never stack the class.
    ''' </summary>
    Protected Sub MarcarLosTabsConErrores()
        If Me.pControlesDeLosTabs Is Nothing Then Exit Sub

        If pControlesDeLosTabs.Count > 0 Then
            For Each MiTab As cCatalogFormularioTab In Me.pFormulario.Tabs
                Dim ClassCSSExtra As String
                Dim ExistenErrores As Boolean

                ExistenErrores = False
                For Each MiCampo As cCatalogProcesoCampo In MiTab.Campos
                    If MiCampo.ConError.EsError And MiCampo.Visible_ Then
                        ExistenErrores = True
                        Exit For
                    End If
                Next

                ' The class name is padded with spaces so that both the Replace and the append
                ' below match and insert a whole token.
                ClassCSSExtra = CStr(IIf(Me.pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ListaContinua, " PWformulariolista_menu_err ", " PWformulario_menu_err "))

                If Me.pControlesDeLosTabs.Contains(MiTab.Id) Then
                    Dim MiColeccionDiv As ArrayList = CType(Me.pControlesDeLosTabs(MiTab.Id), ArrayList)

                    For Each myDIv As System.Web.UI.HtmlControls.HtmlControl In MiColeccionDiv
                        'Primero limpiar el tab de su estilo "Con/Sin" errores
                        myDIv.Attributes("class") = myDIv.Attributes("class").Replace(ClassCSSExtra, String.Empty)

                        If ExistenErrores = True Then
                            myDIv.Attributes("class") &= ClassCSSExtra
                        End If

                    Next

                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Dispatches by style. Only this overload passes the whole item, which AcordeonMultiple needs.
    ''' Other styles do nothing here.
    ''' </summary>
    Protected Sub pEstilo_EstablecerElementoVisible(ByVal DefaultsTabs As cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item)

        If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
            pEstilo_TabsJS_EstablecerElementoVisible_(DefaultsTabs.Ntab)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Then
            pEstilo_TabsAcordeonUnico_EstablecerElementoVisible(DefaultsTabs.Ntab)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
            pEstilo_TabsAcordeonMultiple_EstablecerElementoVisible(DefaultsTabs)
        End If


    End Sub
    ''' <summary>
    ''' This overload does nothing for AcordeonMultiple or for styles without tab scripts.
    ''' </summary>
    Protected Sub pEstilo_EstablecerElementoVisible(ByVal DefaultTab As Integer)

        If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CriterioEstandar Then
            pEstilo_TabsJS_EstablecerElementoVisible_(DefaultTab)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonUnico Then
            pEstilo_TabsAcordeonUnico_EstablecerElementoVisible(DefaultTab)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.AcordeonMultiple Then
        End If


    End Sub



    ''' <summary>
    ''' Shows only the default tab's div. If the default tab is hidden, it falls back to the first
    ''' tab that is visible and not static. For example, with visibility False, True, True and
    ''' DefaultTab 0, the div ending in _TB_1 is shown.
    ''' </summary>
    Protected Sub pEstilo_TabsJS_EstablecerElementoVisible_(ByVal DefaultTab As Integer)
        Dim FirstTab_visible As Integer = -1
        Dim NumTab_Mostrados As Integer = 0
        Dim pTab_o_PrimerTabVisible_Encontrado As Boolean = False
        Dim pTabEstadoVisible As Integer = 0
        Dim pTab_Por_Defecto_Es_Visible As Boolean = True

        For Each MiTab As cCatalogFormularioTab In pFormulario.Tabs


            'Si el tabs no es estatico y el contador del primer tab no ha avanzado 
            If FirstTab_visible < 0 AndAlso MiTab.Visible AndAlso Not MiTab.Estatico Then
                FirstTab_visible = pTabEstadoVisible
            End If

            'Determinar si el tab por defecto es Visible o no
            If DefaultTab = pTabEstadoVisible Then
                ' A DefaultTab outside the tab range never matches, so it is treated as visible
                ' and kept unchanged.
                pTab_Por_Defecto_Es_Visible = MiTab.Visible
            End If

            pTabEstadoVisible += 1

            If MiTab.Visible = True Then NumTab_Mostrados += 1
        Next

        'Si el tab por defecto no es Visible hay que determinar el menor tab numerico que este Visible
        If pTab_Por_Defecto_Es_Visible = False Then
            ' When no tab is both visible and non-static, FirstTab_visible stays -1 and no div is
            ' matched.
            DefaultTab = FirstTab_visible
        End If

        Dim MiInnerDiv As System.Web.UI.HtmlControls.HtmlGenericControl
        For Each MiInnerDiv In pColeccionDeDivsParaTabJS
            ' Every div is hidden first, so at most the div whose ID ends with the default index
            ' ends up displayed.
            MiInnerDiv.Style("display") = "none"
            If MiInnerDiv.ID = "INNDERDIVTAB_" & Me.NombreControl & "_TB_" & DefaultTab.ToString Then
                MiInnerDiv.Style("display") = "block"
                ' View state is turned off for the displayed div.
                MiInnerDiv.EnableViewState = False
                pTab_o_PrimerTabVisible_Encontrado = True
            End If
        Next

        ' When no div was shown but some tab is visible, the chosen index is recorded in the
        ' session list of visible tabs for this form and record.
        If pTab_o_PrimerTabVisible_Encontrado = False And NumTab_Mostrados > 0 Then
            Dim strA As String = String.Empty
            Dim NewColl As Collection = CType(System.Web.HttpContext.Current.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS"), Collection)
            cInfoTabsVisiblesParaControlFormulario.AddFtabXNombre(Me.MiCom, Me.NombreControl, Me.pFormulario.IdRegistroDatos, DefaultTab, NewColl, True, strA)
            If NewColl IsNot Nothing Then System.Web.HttpContext.Current.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS") = NewColl
        End If


    End Sub


#End Region

End Class
