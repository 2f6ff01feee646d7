' Builds the server-side control tree of a catalog form for three layout families: top or
' left-tree tabs with one MultiView view per tab, script-switched tabs that all share view 0, and
' lists that stack tabs in view 0. The three Form2Web methods follow the same order. They run the
' internal calculations, build the general container and run the tab calculations. They then reset
' the per-render collections and set the starting TopForm, LeftForm, Altoform and Anchoform. For
' each tab they evaluate its calculation, register per-tab collections under the tab Id, and add
' design elements, then fields, then the second pass of design elements. Finally they size the
' control and InnerDiv, pick the visible tab, and attach the calculation script, the PreRender
' handler and the error marks. TabVisibleAc reads back the visible-tab value these methods store
' in HiddenINFO_TabVisible, and InsertarClearFix supports responsive column layout.
#Region "Imports"

Imports _Comunes
Imports _Comunes.cTrazaDatos
Imports _Apunte
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes.utiLidades
Imports _Comunes.Extensiones
Imports _Formularios

#End Region

Partial Public Class cControlFormulario
    Inherits System.Web.UI.WebControls.Panel

#Region "Constantes y Variables"

#End Region

#Region "Construccion del Formulario"

#Region "Constantes para posicionamiento contenido en el formulario"

#End Region
    ''' <summary>
    ''' Decides which Bootstrap 3 style breakpoints need a row break before elemNcol. For each size
    ''' it checks whether the running total in ContadorNcol plus the element's columns would exceed
    ''' cNcol.MAXNCOL. If so, it adds that size's visible-*-block class and resets the counter to 0.
    ''' It never adds elemNcol to the counter itself. With a limit of 12, a large-size counter at 8
    ''' and an element of 6 gives 14 &gt; 12, so visible-lg-block is added and NcolLg becomes 0.
    ''' </summary>
    Protected Function InsertarClearFix(ByRef ContadorNcol As cNcol, elemNcol As cNcol) As HtmlControls.HtmlGenericControl
        Dim ClearFix As New HtmlControls.HtmlGenericControl("div")

        ' The class value is padded with spaces so the later &= appends always produce a valid
        ' space-separated class list.
        ClearFix.Attributes("class") = " clearfix "

        ' Each size is tested on its own, so one clearfix div can carry several visible classes,
        ' or none if nothing overflows.
        If ContadorNcol.NcolLg + elemNcol.NcolLg > cNcol.MAXNCOL Then
            ClearFix.Attributes("class") &= " visible-lg-block "
            ContadorNcol.NcolLg = 0
        End If
        If ContadorNcol.NcolMd + elemNcol.NcolMd > cNcol.MAXNCOL Then
            ClearFix.Attributes("class") &= " visible-md-block "
            ContadorNcol.NcolMd = 0
        End If

        If ContadorNcol.NcolSm + elemNcol.NcolSm > cNcol.MAXNCOL Then
            ClearFix.Attributes("class") &= " visible-sm-block "
            ContadorNcol.NcolSm = 0
        End If

        If ContadorNcol.NcolXs + elemNcol.NcolXs > cNcol.MAXNCOL Then
            ClearFix.Attributes("class") &= " visible-xs-block "
            ContadorNcol.NcolXs = 0
        End If
        InsertarClearFix = ClearFix
    End Function

#Region "Almacen de los controles de la Pagina"


#End Region

#Region "Propiedades que almacenan elementos del formulario"

#End Region



#End Region

#Region "Calculo de Posiciones/Tamaño"


#End Region

#Region "Propiedades para obtener info del form "

#End Region

#Region "Funciones privadas renderizar Form2webs"


#Region "Propiedades para obtener info del form "



#Region "Funciones privadas renderizar Form2webs para los diferentes estilos de formulario"
#Region "Form2Web de los formularios de catalogo"


    ''' <summary>
    ''' Renders the top-tab and left-tree styles. Tab number _j (1-based) is placed into
    ''' MultiViewformulario.Views(_j - 1), so the MultiView must already hold a view for every tab.
    ''' Any exception stops the build at that point and is logged through LogExcepcionYAlert.
    ''' </summary>
    Protected Overridable Sub Form2Web_ArbolTabsNet(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        Dim cInfoTab As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        Dim tmpAltoFijo As Integer
        Dim Coleccion_ As Microsoft.VisualBasic.Collection
        Dim CantTabs As Integer
        Dim Contador_ As Integer
        Dim AlgunCampoExpandible As Boolean
        Dim Max_Tabi_orden As Integer
        Dim EsteCampoTieneUnCalculo As Boolean
        Try

            ' CambioMELVEMEX201606 always returns True, so the calculations always run before
            ' building. The calculation functionality below is always called with False.
            If CambioMELVEMEX201606 Then
                ' Runs before any control is created, so the per-tab evaluation below sees values
                ' that are already calculated.
                pFormulario.EjecucionInternaDeCalculos()
            End If


            ' Set before the container is built, so everything created afterwards runs under the
            ' initial GetForm state.
            Me.pGetFormFunction_ = GETFORM_INI
            ' False here, whereas the script-tab and list renderers pass True.
            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(False)
            'Ejecuto el JS de los calculos de los tabs
            Max_Tabi_orden = EjecutarCalculosDeTabs()
            Dim listaNcol As New ArrayList
            Coleccion_ = New Microsoft.VisualBasic.Collection
            ' These collections are recreated on every render. Later keyed Add calls would
            ' otherwise collide with entries from a previous build, because Collection.Add throws
            ' on a duplicate key.
            Me.pControlesPararaCampos = New Microsoft.VisualBasic.Collection
            Me.pTabsElemDiseno = New Microsoft.VisualBasic.Collection
            pControlesEDSubformularios = New Collection
            pControlesEDEmbebApp = New Collection


            'Variables para para controlar los tamaños y los valores por defecto
            'Del formulario 
            Dim TopForm As Integer = Me.pAdicionalTop
            Dim LeftForm As Integer = Me.pAdicionalLeft
            ' Only the list and script-tab renderers accumulate into this value; it is zeroed so
            ' that a previous build leaves nothing behind.
            AltoformEstiloListacontinua = 0

            ' In top-tab style the width starts from the estimated minimum tab width plus the left
            ' margin. The tab strip height is reserved only when there are several tabs, a
            ' single-tab title or a save button. TopForm stays at pAdicionalTop in both branches,
            ' so only Altoform grows. For example, with pAdicionalTop 10 and
            ' EspacioReservadoParaTabs 30 this gives Altoform 40 and TopForm 10.
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabTopAutomatico Then

                ' Permite ampliar hasta la anchura maxima del contenedor del formulario
                Me.Anchoform = EstimarAnchoMinimoDelTab() + Me.pAdicionalLeft

                LeftForm = Me.pAdicionalLeft
                If pFormulario.Tabs.Count > 1 Or Me.MostrarTituloTabUnico Or Me.MostrarBotonDeGrabar Then
                    Me.Altoform = EspacioReservadoParaTabs + Me.pAdicionalTop
                    TopForm = Me.pAdicionalTop
                Else
                    Me.Altoform = Me.pAdicionalTop
                    TopForm = Me.pAdicionalTop
                End If
            ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabLeftAutomatico Then

                ' In left-tree style the tree's width is reserved on the left. With a save button,
                ' both Altoform and TopForm are pushed down by EspacioReservadoParaTabs, so the
                ' fields start below the buttons.
                Me.Anchoform = Me.EspacioReservadoParaArbol + Me.pAdicionalLeft
                LeftForm = Me.pAdicionalLeft
                'Se define aqui porque este espacio se añade cuando se dibuja el arbol por arriba
                If Me.MostrarBotonDeGrabar Then
                    Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
                    TopForm = Me.pAdicionalTop + Me.EspacioReservadoParaTabs
                Else
                    Me.Altoform = Me.pAdicionalTop
                    TopForm = Me.pAdicionalTop
                End If

            End If
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.NoTabs Then
            End If

            pColeccionDeDivsParaTabJS = New Collection


            'Top para los objetos de cada tab
            tmpAltoFijo = TopForm
            'Recuperamos la lista de tabs visibles
            CantTabs = pFormulario.Tabs.Count

            If CInt(pFormulario.Tabs.Count) > 0 Then

                Dim _j As Integer = 0

                ' The returned item's Ntab later chooses the active view, the hidden tab value and
                ' the selected tree node.
                cInfoTab = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, pFormulario.Estilo)

                'Añado código js que renderiza el despliegue de tabs
                If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.NoTabs Then
                    ' The script is added to the page once, found by its fixed ID. This keeps
                    ' several form controls on one page from registering it again.
                    If pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
                        pPag.Controls.Add(_Comunes.cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
                    End If
                End If

                Dim miTab2 As _Apunte.cCatalogFormularioTab

                AlgunCampoExpandible = False
                ' _j counts tab positions from 1; it feeds both Evaluar_Calculo_del_tab and the
                ' view index.
                For Each miTab2 In pFormulario.Tabs
                    _j = _j + 1

                    ' Evaluacion del calculo del tab actual y de todos los siguientes de este y si alcanza un tab final de los siguientes va actualizar la CantTabs
                    ' comprueba el CantTabs 

                    'Obtengo la colleccion de los expandibles 
                    Dim ColeccionDeExpandibles_ As Microsoft.VisualBasic.Collection = miTab2.ContieneUnElementoExpandible_
                    'Almacenan los controles que estan en modo expandido
                    Dim Coleccion_ControlesModoExpandido_ As New Collection
                    Contador_ = 0
                    Dim tmpcSoloLectura As Boolean

                    Dim PnControlFormularioAuxiliar As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                    tmpcSoloLectura = Me.pSoloLectura
                    Dim tmpDiv_CONTENEDORcAMPO As New HtmlControls.HtmlGenericControl()

                    EsteCampoTieneUnCalculo = False

                    'MostrarElTab
                    'Si el tab que le corresponde al orden no es visible pasamos de renderizar el tab y sus elementos 
                    Dim mostrarEltab As Boolean = True
                    Dim TabOculto As Boolean = False

                    ' Can change tmpcSoloLectura and CantTabs for this tab, so the read-only state
                    ' passed to the add calls below is decided per tab.
                    Evaluar_Calculo_del_tab(miTab2, _j, cInfoTab, EsteCampoTieneUnCalculo, tmpcSoloLectura, CantTabs, TabOculto)
                    'Calculo de la pagina actual 
                    'Los multiview deben de estar contruidos

                    Dim ElMiultiView As Control = MultiViewformulario.Views(_j - 1)


                    Dim tmpColeccionElementosdisenoEsteTab As New Collection
                    Dim tmpColeccionControles_subformularioEsteTab As New Collection

                    ' Both collections are keyed by the tab Id as a string. Two tabs sharing an Id
                    ' make Add throw, and the whole build falls into the Catch.
                    pTabsElemDiseno.Add(tmpColeccionElementosdisenoEsteTab, CStr(miTab2.Id))
                    pControlesEDSubformularios.Add(tmpColeccionControles_subformularioEsteTab, CStr(miTab2.Id))

                    ' The order matters: the first design-element pass (False), then the fields,
                    ' then the second pass (True). All three share TopForm, LeftForm and
                    ' Contador_, so each continues the layout of the one before.
                    Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, ElMiultiView, tmpcSoloLectura, TopForm, LeftForm, Contador_, False)

                    Form2Web_AddCampo_Al_Tab(miTab2, Coleccion_, ColeccionDeExpandibles_, Coleccion_ControlesModoExpandido_, ElMiultiView, tmpcSoloLectura, TopForm, LeftForm, Contador_)
                    ' el valor de Topform antes de evaluar los subformularios , actuaiza el TopForm necesario para evitar que se tapen los formularios  Limites inferior del form 
                    Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, ElMiultiView, tmpcSoloLectura, TopForm, LeftForm, Contador_, True)

                Next miTab2
                ' The bottom margin is added once after all tabs, then the same size is copied to
                ' InnerDiv so the inner and outer boxes match.
                Dim ElemMargenRazonableInferior As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE
                Me.Altoform += ElemMargenRazonableInferior

                Me.Style("height") = Me.Altoform.ToString & "px"
                Me.Style("width") = Me.Anchoform.ToString() & "px"
                Me.InnerDiv.Style("width") = Me.Style("width")
                Me.InnerDiv.Style("height") = Me.Style("height")

                pEstilo_EstablecerElementoVisible(cInfoTab)

            End If


            ' Because CambioMELVEMEX201606 is always True, this always receives False.
            Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)

            ' With FormularioConMultiView the active view is Ntab, so Ntab must be a valid view
            ' index; otherwise view 0 is shown.
            If MultiViewformulario.Views.Count > 0 Then
                If FormularioConMultiView Then
                    Me.MultiViewformulario.ActiveViewIndex = cInfoTab.Ntab
                Else
                    Me.MultiViewformulario.ActiveViewIndex = 0


                End If
                Dim Vieja As String
                Vieja = HiddenINFO_TabVisible.Value

                ' Stores the visible tab index for the next postback; TabVisibleAc parses this
                ' same value.
                HiddenINFO_TabVisible.Value = cInfoTab.Ntab.ToString

                ' Only top-level tree nodes are checked. A node is selected when its Value text
                ' equals Ntab, so tree node values must hold tab indexes as strings.
                If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabLeftAutomatico And pArbol IsNot Nothing Then
                    If pArbol.Nodes Is Nothing Then

                    Else
                        For Each Nodo As System.Web.UI.WebControls.TreeNode In pArbol.Nodes
                            If Nodo.Value = cInfoTab.Ntab.ToString Then
                                Nodo.Selected = True
                            End If
                        Next
                    End If


                End If
            End If
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.TabLeftAutomatico Then
                Me.CargarBotoneraEnFormularioconArbol()
            End If
            ' Each call attaches EnElunload again, so building the same instance twice makes the
            ' handler run twice on PreRender.
            AddHandler Me.PreRender, AddressOf EnElunload
            ' Added after all tabs are built, so the calculation scripts collected during the loop
            ' are rendered together inside InnerFormularioRDiv.
            InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)
            Me.MarcarLosTabsConErrores()
        Catch ex As Exception
            ' The tag names the failing renderer and form. Controls already added stay on the
            ' page.
            _Comunes.cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "Form2Web[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
        End Try

    End Sub

    ''' <summary>Permite ver los taps en formato JS. Por estilo
    ''' ---------------------------------------------------------------------------
    ''' Form2Web que genera un unico div y muestra uno a uno los tabs tipo lista/ o uno a la vez tipo Javascript
    ''' ---------------------------------------------------------------------------</summary>
    Protected Overridable Sub Form2Web_TABJS(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        ' Returns before the Try when there is no form definition, so nothing is built and no
        ' error is logged.
        Dim cInfoTab As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        If pFormulario Is Nothing Then
            Exit Sub
        End If

        Try
            If CambioMELVEMEX201606 Then
                pFormulario.EjecucionInternaDeCalculos()
            End If


            Me.pGetFormFunction_ = GETFORM_INI
            ' Every tab in this style goes into Views(0), and the script shows one tab's div at a
            ' time.
            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)
            'Ejecuto el JS de los calculos de los tabs
            Dim Max_Tabi_orden = EjecutarCalculosDeTabs()
            Dim Coleccion_ As New Microsoft.VisualBasic.Collection
            Dim listaNcol As New ArrayList

            Me.pControlesPararaCampos = New Microsoft.VisualBasic.Collection
            Me.pTabsElemDiseno = New Microsoft.VisualBasic.Collection
            pControlesEDSubformularios = New Collection
            pControlesEDEmbebApp = New Collection

            'Variables para para controlar los tamaños y los valores por defecto
            'Del formulario 

            Dim TopForm As Integer = Me.pAdicionalTop
            Dim TopFormPuroParaPaginasIncrustadasEjExp As Integer = Me.pAdicionalTop
            Dim LeftForm As Integer = Me.pAdicionalLeft
            Me.Anchoform = Me.pAdicionalLeft
            LeftForm = Me.pAdicionalLeft
            AltoformEstiloListacontinua = 0
            ' With a save button, both the starting height and the field top move down by the
            ' reserved tab space.
            If Me.MostrarBotonDeGrabar Then
                Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
                TopForm = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
            Else
                Me.Altoform = Me.pAdicionalTop
                TopForm = Me.pAdicionalTop
            End If

            pColeccionDeDivsParaTabJS = New Collection


            'Top para los objetos de cada tab
            Dim tmpAltoFijo As Integer = TopForm

            Dim cantelems_rTab As Integer = pFormulario.Tabs.Count


            If pFormulario.Tabs.Count > 0 Then

                Dim _j As Integer = 0

                cInfoTab = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, pFormulario.Estilo)

                ' Unlike the tree renderer, this style always needs the visibility script, because
                ' tab switching happens in the browser.
                If pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
                    pPag.Controls.Add(_Comunes.cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
                End If

                'Creacion de links
                Dim itemCreado_ As Boolean = True
                ' Keeps the original reserved space, because the loop overwrites
                ' EspacioReservadoParaTabs for each tab and must be able to restore it.
                Dim Sumar_SI_SPERIOR_A_VENTANA_ACTUAL_TAMANIO = Me.EspacioReservadoParaTabs
                Dim miTab2 As _Apunte.cCatalogFormularioTab
                For Each miTab2 In pFormulario.Tabs
                    _j = _j + 1

                    '' Evaluacion del calculo del tab actual y de todos los siguientes de este y si alcanza un tab final de los siguientes va actualizar la cantelems_rTab comprueba el cantelems_rTab 
                    Dim EsteCampoTieneUnCalculo As Boolean = False

                    Dim tmpcSoloLectura As Boolean = Me.pSoloLectura
                    Dim TabOculto As Boolean = False

                    Evaluar_Calculo_del_tab(miTab2, _j, cInfoTab, EsteCampoTieneUnCalculo, tmpcSoloLectura, cantelems_rTab, TabOculto)

                    ' la variable EsteCampoTieneUnCalculo la sobreescribe la funcion Evaluar_Calculo_del_tab
                    If TabOculto Then

                    Else

                        'Obtengo la colleccion de los expandibles 
                        Dim ColeccionDeExpandibles_ As Microsoft.VisualBasic.Collection = miTab2.ContieneUnElementoExpandible_
                        'Almacenan los controles que estan en modo expandido
                        Dim Coleccion_ControlesModoExpandido_ As New Collection
                        Dim Contador_ As Integer = 0
                        'Variables para para controlar los tamaño, los valores por defecto
                        'Del formulario 
                        Dim ElDiv As New HtmlControls.HtmlGenericControl("div")
                        Dim tmpDiv_CONTENEDORcAMPO As New HtmlControls.HtmlGenericControl()

                        Dim tmpControlAlQueVanAParar As Control
                        'Almaceno el div de pagina que engloba todo el tab
                        tmpControlAlQueVanAParar = MultiViewformulario.Views(0)

                        ElDiv = New HtmlControls.HtmlGenericControl("div")
                        ' IDs combine the tab Id, NombreControl and the tab position, so they stay
                        ' distinct per tab and per form on a page. For tab Id 7, NombreControl F1
                        ' and _j 2 they read CAMPOFORM_DIVREFERENCIAALTO_7_F1 and
                        ' CAMPOFORM_DIVRREFERENCIA_AC_F1_2.
                        ElDiv.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & miTab2.Id & "_" & Me.NombreControl
                        Dim ElDiv_ As New HtmlControls.HtmlGenericControl("div")
                        Dim ElDiv_INT As New HtmlControls.HtmlGenericControl("div")
                        Dim ElDiv_gruposCampos As New HtmlControls.HtmlGenericControl("div")


                        ElDiv_.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & _j.ToString
                        ElDiv_gruposCampos.ID = "CAMPOFORM_TB_" & miTab2.Id & "_" & Me.NombreControl

                        ' Four nested divs: outer, inner, inner R, and the fields group. Fields
                        ' are later added only to the innermost one.
                        ElDiv_INT.Controls.Add(ElDiv_gruposCampos)
                        ElDiv_.Controls.Add(ElDiv_INT)
                        ElDiv.Controls.Add(ElDiv_)
                        tmpControlAlQueVanAParar.Controls.Add(ElDiv)


                        ElDiv.Attributes("class") = " PWFondoFormularioExt "
                        ' The two AC list styles get an extra outer class on top of the common
                        ' one.
                        If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.listaInicialDesplegable_yAC Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.listaMultiDesplegableAC Then
                            ElDiv.Attributes("class") &= "  PWFondoFormularioExt_AuxAc "
                        End If

                        ElDiv_.Attributes("class") = " PWFondoFormularioInt "
                        ElDiv_INT.Attributes("class") = " PWFondoFormularioIntR "

                        ElDiv_gruposCampos.Attributes("class") = " PWFondoFormularioIntA "

                        ElDiv.Attributes("XXXxXXX") = "XXXXX"
                        tmpControlAlQueVanAParar = ElDiv_gruposCampos


                        ' For tabs without a calculation, the innermost div's ID is replaced with
                        ' INNDERDIVTAB_<control>_TB_<zero-based index>. TopForm restarts at
                        ' tmpAltoFijo, because only one such tab shows at a time. The anchor and
                        ' link bar are added, and the div is registered under that index for the
                        ' script.
                        If Not EsteCampoTieneUnCalculo Then
                            tmpControlAlQueVanAParar.ID = "INNDERDIVTAB_" & Me.NombreControl & "_TB_" & (_j - 1).ToString

                            TopForm = tmpAltoFijo 'Iniciamos el tamaño que eleva el formulario 
                            tmpControlAlQueVanAParar.Controls.Add(ConstruirAnchorTipoLista(_j - 1, TopForm))


                            'Creamos la barra de links
                            tmpDiv_CONTENEDORcAMPO = CType(CrearBarraLinksXTab(miTab2, _j - 1, TopForm, Me.pAdicionalLeft, pFormulario.Estilo), HtmlControls.HtmlGenericControl)
                            ' The link bars are gathered so they can all be given the final form
                            ' width once the loop has finished.
                            listaNcol.Add(tmpDiv_CONTENEDORcAMPO)
                            tmpControlAlQueVanAParar.Controls.Add(tmpDiv_CONTENEDORcAMPO)

                            ' Altoform keeps the tallest TopForm reached by any tab's link bar.
                            If TopForm > Me.Altoform Then
                                Me.Altoform = TopForm
                            End If
                            pColeccionDeDivsParaTabJS.Add(tmpControlAlQueVanAParar, CStr(_j - 1))
                        End If
                        ' itemCreado_ just copies EsteCampoTieneUnCalculo, so the branch below
                        ' runs exactly when the tab has a calculation.
                        itemCreado_ = EsteCampoTieneUnCalculo
                        If EsteCampoTieneUnCalculo Or itemCreado_ Then
                            If TopForm > Me.AltoformEstiloListacontinua Then
                                Me.AltoformEstiloListacontinua = TopForm
                            End If
                            ' Calculated tabs reserve no tab-strip space; other tabs get back the
                            ' value saved before the loop.
                            Me.EspacioReservadoParaTabs = 0
                        Else
                            Me.EspacioReservadoParaTabs = Sumar_SI_SPERIOR_A_VENTANA_ACTUAL_TAMANIO
                        End If


                        Dim tmpColeccionElementosdisenoEsteTab As New Collection

                        Dim tmpColeccionControles_subformularioEsteTab As New Collection

                        pTabsElemDiseno.Add(tmpColeccionElementosdisenoEsteTab, CStr(miTab2.Id))
                        pControlesEDSubformularios.Add(tmpColeccionControles_subformularioEsteTab, CStr(miTab2.Id))


                        Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_, False)

                        Form2Web_AddCampo_Al_Tab(miTab2, Coleccion_, ColeccionDeExpandibles_, Coleccion_ControlesModoExpandido_, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_)
                        ' el valor de Topform antes de evaluar los subformularios , actuaiza el TopForm necesario para evitar que se tapen los formularios  Limites inferior del form 

                        Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_, True)

                        ' Tabs with a calculation stack below the others. For example, with
                        ' AltoformEstiloListacontinua 100 and Altoform 200 the running total
                        ' becomes 315 and the style height 330px. The outer div takes Contador_
                        ' plus 15 as its height, using the value the add calls left behind.
                        If EsteCampoTieneUnCalculo Then
                            Me.AltoformEstiloListacontinua = Me.AltoformEstiloListacontinua + (Me.Altoform + 15)
                            Me.Style("height") = (AltoformEstiloListacontinua + 15) & "px"
                            ElDiv.Style("height") = (Contador_ + 15).ToString & "px"

                            ' The expandable-field behaviour is wired only for calculated tabs in
                            ' this style, using the expanded controls gathered by the field pass.
                            Me.Form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(miTab2, Coleccion_ControlesModoExpandido_, tmpControlAlQueVanAParar, ElDiv, Contador_)
                        End If

                    End If
                Next miTab2
                ' The final height is the tallest single tab plus the stacked height of the
                ' calculated tabs, followed by the standard bottom margin.
                Me.Altoform = Me.Altoform + Me.AltoformEstiloListacontinua

                Dim ElemMargenRazonableInferior As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE
                Me.Altoform += ElemMargenRazonableInferior

                Me.Style("height") = Me.Altoform.ToString & "px"
                Me.Style("width") = Me.Anchoform.ToString() & "px"
                Me.InnerDiv.Style("width") = Me.Style("width")
                Me.InnerDiv.Style("height") = Me.Style("height")
                ' Width limits are applied only when they are positive; 0 means no limit.
                If Me.MaxAnchoform > 0 Then
                    Me.TDParaFormularioArbol.Style("max-width") = Me.MaxAnchoform.ToString & "px"
                End If
                If Me.MinAnchoform > 0 Then
                    Me.TDParaFormularioArbol.Style("min-width") = Me.MinAnchoform.ToString & "px"
                End If
                pEstilo_TabsJS_EstablecerElementoVisible_(cInfoTab.Ntab)
            End If

            ' Runs after the loop because Anchoform and the TD limits are only final then. Each
            ' link bar takes the same width and the same min and max widths as the form cell.
            For Each itm As System.Web.UI.HtmlControls.HtmlGenericControl In listaNcol
                itm.Style("width") = Me.Anchoform.ToString & "px"
                itm.Style("max-width") = TDParaFormularioArbol.Style("max-width")
                itm.Style("min-width") = TDParaFormularioArbol.Style("min-width")
            Next
            Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)

            AddHandler Me.PreRender, AddressOf EnElunload
            InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)
            Me.MarcarLosTabsConErrores()
        Catch ex As Exception
            _Comunes.cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "Form2Web_TABSJS[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
        End Try
    End Sub
    ''' <summary>
    ''' The single switch read by all three renderers: it decides whether internal calculations run
    ''' first and which flag the calculation functionality receives.
    ''' </summary>
    Protected ReadOnly Property CambioMELVEMEX201606 As Boolean
        Get
            Return True
        End Get
    End Property

    '''<Summary>Renderiza un formulario en modo lista</Summary>
    Protected Overridable Sub Form2Web_Lista(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        Dim cInfoTab As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        If pFormulario Is Nothing Then
            Exit Sub
        End If
        Try

            If CambioMELVEMEX201606 Then
                pFormulario.EjecucionInternaDeCalculos()
            End If


            Me.pGetFormFunction_ = GETFORM_INI
            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)
            'Ejecuto el JS de los calculos de los tabs
            Dim Max_Tabi_orden = EjecutarCalculosDeTabs()
            Dim Coleccion_ As New Microsoft.VisualBasic.Collection
            Dim listaNcol As New ArrayList
            Me.pControlesPararaCampos = New Microsoft.VisualBasic.Collection
            Me.pTabsElemDiseno = New Microsoft.VisualBasic.Collection

            pControlesEDSubformularios = New Collection
            pControlesEDEmbebApp = New Collection

            'Variables para para controlar los tamaños y los valores por defecto
            'Del formulario 
            Dim TopForm As Integer = Me.pAdicionalTop
            Dim LeftForm As Integer = Me.pAdicionalLeft
            Me.AltoformEstiloListacontinua = 0
            ' Zeroed before the save-button check below, so in this style the button adds only
            ' pAdicionalTop. Because the value is instance state, it stays 0 for later uses on
            ' this control.
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.listaInicialDesplegable Then
                Me.EspacioReservadoParaTabs = 0
            End If

            ' Without a save button, TopForm stays at pAdicionalTop.
            If Me.MostrarBotonDeGrabar Then
                Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
                TopForm = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
            End If
            Dim cantelems_rTab As Integer = pFormulario.Tabs.Count
            If pFormulario.Tabs.Count > 0 Then


                Dim _j As Integer = 0

                cInfoTab = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, pFormulario.Estilo)
                'Creacion de links
                Dim itemCreado_ As Boolean = False

                Dim miTab2 As _Apunte.cCatalogFormularioTab
                For Each miTab2 In pFormulario.Tabs
                    _j = _j + 1
                    ' Evaluacion del calculo del tab actual y de todos los siguientes de este y si alcanza un tab final de los siguientes va actualizar la cantelems_rTab 
                    ' comprueba el cantelems_rTab 
                    Dim mostrarEltab As Boolean = True
                    'Obtengo la colleccion de los expandibles 
                    Dim ColeccionDeExpandibles_ As Microsoft.VisualBasic.Collection = miTab2.ContieneUnElementoExpandible_
                    'Almacenan los controles que estan en modo expandido
                    Dim Coleccion_ControlesModoExpandido_ As New Collection
                    Dim Contador_ As Integer = 0
                    'Variables para para controlar los tamaños y los valores por defecto
                    Dim ElDiv As New HtmlControls.HtmlGenericControl("div")
                    Dim tmpcSoloLectura As Boolean = Me.pSoloLectura
                    Dim tmpDiv_CONTENEDORcAMPO As New HtmlControls.HtmlGenericControl()

                    Dim tmpControlAlQueVanAParar As Control
                    Dim ControlPadreCaptura As Control
                    'Almaceno el div de pagina que engloba todo el tab
                    tmpControlAlQueVanAParar = MultiViewformulario.Views(0)
                    ControlPadreCaptura = MultiViewformulario.Views(0)

                    Dim ItemCreado_tmp As Boolean

                    ElDiv = New HtmlControls.HtmlGenericControl("div")
                    ElDiv.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & miTab2.Id & "_" & Me.NombreControl
                    Dim ElDiv_ As New HtmlControls.HtmlGenericControl("div")
                    Dim ElDiv_INT As New HtmlControls.HtmlGenericControl("div")
                    Dim ElDiv_gruposCampos As New HtmlControls.HtmlGenericControl("div")


                    ElDiv_.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & _j.ToString
                    ElDiv_gruposCampos.ID = "CAMPOFORM_TB_" & miTab2.Id & "_" & Me.NombreControl

                    ElDiv_INT.Controls.Add(ElDiv_gruposCampos)
                    ElDiv_.Controls.Add(ElDiv_INT)
                    ElDiv.Controls.Add(ElDiv_)
                    ' The wrapper divs are attached before the tab is evaluated, so they exist
                    ' even for tabs that are skipped later.
                    ControlPadreCaptura.Controls.Add(ElDiv)


                    ElDiv.Attributes("class") = " PWFondoFormularioExt "
                    ElDiv_.Attributes("class") = " PWFondoFormularioInt "
                    ElDiv_INT.Attributes("class") = " PWFondoFormularioIntR "
                    ElDiv_gruposCampos.Attributes("class") = " PWFondoFormularioIntA "

                    ElDiv.Attributes("XXXxXXX") = "XXXXX"

                    tmpControlAlQueVanAParar = ElDiv_gruposCampos


                    ' Only the multi-drop list gets an anchor and a link bar per tab. The anchor
                    ' is placed at Altoform, while the bar starts at TopForm.
                    If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.listaMultiDesplegable Then
                        tmpControlAlQueVanAParar.Controls.Add(ConstruirAnchorTipoLista(_j - 1, Me.Altoform))
                        'Creamos la barra de links
                        tmpDiv_CONTENEDORcAMPO = CType(CrearBarraLinksXTab(miTab2, _j - 1, TopForm, Me.pAdicionalLeft, pFormulario.Estilo), HtmlControls.HtmlGenericControl)
                        listaNcol.Add(tmpDiv_CONTENEDORcAMPO)
                        tmpControlAlQueVanAParar.Controls.Add(tmpDiv_CONTENEDORcAMPO)

                    End If
                    ' Before each tab, the running list height is raised to at least TopForm, and
                    ' Altoform is reset to TopForm as the tab's base.
                    If TopForm > Me.AltoformEstiloListacontinua Then
                        Me.AltoformEstiloListacontinua = TopForm
                    End If

                    Me.Altoform = TopForm
                    ItemCreado_tmp = False
                    Dim visibilidad As Boolean = True
                    ' Here the last argument plays the hidden-tab role: when it comes back True
                    ' the tab gets no fields or collections. The flag passed in the calculation
                    ' slot is a local named visibilidad.
                    Evaluar_Calculo_del_tab(miTab2, _j, cInfoTab, visibilidad, tmpcSoloLectura, cantelems_rTab, ItemCreado_tmp)
                    'Calculo de la pagina actual 
                    If ItemCreado_tmp Then
                    Else
                        Dim tmpColeccionElementosdisenoEsteTab As New Collection
                        Dim tmpColeccionControles_subformularioEsteTab As New Collection
                        pTabsElemDiseno.Add(tmpColeccionElementosdisenoEsteTab, CStr(miTab2.Id))
                        pControlesEDSubformularios.Add(tmpColeccionControles_subformularioEsteTab, CStr(miTab2.Id))


                        Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_, False)

                        Form2Web_AddCampo_Al_Tab(miTab2, Coleccion_, ColeccionDeExpandibles_, Coleccion_ControlesModoExpandido_, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_)
                        ' el valor de Topform antes de evaluar los subformularios , actuaiza el TopForm necesario para evitar que se tapen los formularios  Limites inferior del form 

                        Form2Web_AddElementosdisenio_Al_Tab(miTab2, tmpColeccionControles_subformularioEsteTab, tmpColeccionElementosdisenoEsteTab, tmpControlAlQueVanAParar, tmpcSoloLectura, TopForm, LeftForm, Contador_, True)
                        ' Each rendered tab adds its Altoform plus 15. For example, 40 already
                        ' accumulated and an Altoform of 40 give 95, and the control's height
                        ' style is set to 110px.
                        Me.AltoformEstiloListacontinua = Me.AltoformEstiloListacontinua + (Me.Altoform + 15)

                        Me.Style("height") = (AltoformEstiloListacontinua + 15) & "px"
                        ElDiv.Style("height") = (Contador_ + 15).ToString & "px"

                        Me.Form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(miTab2, Coleccion_ControlesModoExpandido_, tmpControlAlQueVanAParar, ElDiv, Contador_)

                    End If

                Next miTab2
                ' The final height is the accumulated list height alone; unlike the other
                ' renderers, no bottom margin is added here.
                Me.Altoform = AltoformEstiloListacontinua

                Me.Style("height") = Me.Altoform.ToString & "px"
                Me.Style("width") = Me.Anchoform.ToString() & "px"
                Me.InnerDiv.Style("width") = Me.Style("width")
                Me.InnerDiv.Style("height") = Me.Style("height")

                pEstilo_EstablecerElementoVisible(cInfoTab)
            End If

            For Each itm As System.Web.UI.HtmlControls.HtmlGenericControl In listaNcol
                itm.Style("width") = Me.Anchoform.ToString & "px"
            Next

            Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)

            If MultiViewformulario.Views.Count > 0 Then
                ' The list style always shows view 0, because every tab lives there, but the
                ' visible tab index is still stored for the postback.
                MultiViewformulario.ActiveViewIndex = 0

                HiddenINFO_TabVisible.Value = cInfoTab.Ntab.ToString
            End If

            ' The button bar is loaded only for the multi-drop list style.
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.listaMultiDesplegable Then
                Me.CargarBotoneraEnFormularioconArbol()
            End If
            AddHandler Me.PreRender, AddressOf EnElunload
            InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)
            Me.MarcarLosTabsConErrores()
        Catch ex As Exception
            _Comunes.cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "Form2Web_Lista[" & Me.NombreFormulario & "]", Me.pPag, "MyBody")
        End Try
    End Sub

    ''' <summary>Devuelve el numero del tab visible . Construido para el formulario de catalogo/3p</summary>
    ''' <remarks>09/12/2016</remarks>
    Public ReadOnly Property TabVisibleAc As String()
        Get
            ' Used when the hidden field does not exist.
            Dim result As String() = {"-1"}
            If Me.HiddenINFO_TabVisible IsNot Nothing Then
                result = Me.HiddenINFO_TabVisible.Value.Replace("][", ",").TrimStart("["c).TrimEnd("]"c).Split(","c)
            End If
            Return result
        End Get
    End Property



#End Region
#End Region
#End Region
#End Region


End Class
