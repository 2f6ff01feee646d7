' Builds the tab bar of a form panel as HTML list items inside a container div, adds optional save
' and add image buttons, and runs the on-load calculations that set each tab's or block's
' visibility, read-only state, CSS class and title. EjecutarCalculosDeTabs runs
' pEjecutarCalculoDelTabOBloque for every tab that has a calculation. CrearBarraLinksXTab then
' reads each cached Resultado to skip hidden or static tabs and to swap in calculated titles, and
' it runs a calculation only when no result is stored yet. The bar shares state with the rest of
' the class through pControlesDeLosTabs, NombreTab2NumOrden, HiddenINFO_TabVisible, the two button
' fields and the reserved-space values.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports _Apunte
Imports _Comunes

Partial Public Class cControlFormulario
    Inherits Panel


    'Espacio reservado mínimo a widthCtrlEst.CssClass en pixels en el DIV:CONTENEDORMENUTABS_  si existe la barra de tabs
    'Espacio reservado mínimo a widthCtrlEst.CssClass en pixels para que aparezca el arbol en el DIV:CONTENEDORMENUTABS_  




    Protected Function CrearBarraLinksXTab(ByVal aTab As cCatalogFormularioTab, ByVal Num As Integer, ByRef PosicionTop As Integer, ByVal PositionLeft As Integer, ByVal Estilo As cCatalogFormulario.eEstiloTabs) As HtmlControls.HtmlControl
        ' The container is created before any check, so the caller gets a div even when the tab is
        ' not visible or there is no form.
        Dim DIVBarraMenuTabs As HtmlControls.HtmlGenericControl = pCrearDivContenedorDelTab(PosicionTop)
        If Not EsElTabVisible(aTab) Then Return DIVBarraMenuTabs
        ' Both single-action styles share one branch. Acordeon gets the grouped-button classes,
        ' and every other style gets the nav-tabs classes.
        Dim esAccionUnica As Boolean = (Estilo = cCatalogFormulario.eEstiloTabs.accion_unica_radiobut Or Estilo = cCatalogFormulario.eEstiloTabs.accionunica)
        Dim esListadoMultiple As Boolean = (Estilo = cCatalogFormulario.eEstiloTabs.Acordeon)
        If pFormulario Is Nothing Then Return DIVBarraMenuTabs

        Try
            DIVBarraMenuTabs.Style("width") = "100%"
            ' The min-width is set only when the advanced property width_style is absent (it then
            ' defaults to "width_style_tab") or equals that value. For example, an estimated width
            ' of 400 plus a PositionLeft of 20 gives "420px".
            If (Formulario.PropiedadesAvanzadas.ItemValueSTR("width_style", "width_style_tab") = "width_style_tab") Then DIVBarraMenuTabs.Style("min-width") = (EstimarAnchoMinimoDelTab() + PositionLeft).ToString & "px"

            Dim TieneTabs As Boolean = False
            Dim TieneTituloPrinc As Boolean = False
            ' The reserved tree space is divided among the tabs. With no tabs the divisor counts
            ' as 1. Editable top-level forms divide by one more slot: with a reserve of 300 and 2
            ' tabs, read-only or nested gives 150 and otherwise 100.
            Dim ContSegunEstilo As Integer
            'Si en este nivel hay algún contenido de soloLectura
            'Compararlo con el nivel 3 que casi siempre lleva grande alguna tabla dentro
            If pSoloLectura Or Not Me.CampoContenedor Is Nothing Then
                'Debe haber sitio suficiente para el arbol
                ContSegunEstilo = Truncate(ESPACIO_RESERVADO_PARA_ARBOL_MINIMO / IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1))
            Else
                ContSegunEstilo = Truncate(ESPACIO_RESERVADO_PARA_ARBOL_MINIMO / (IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1) + 1))
            End If

            Dim DIVBarraMenuTabsMnu As New HtmlControls.HtmlGenericControl("div")
            Dim ULMenu As New HtmlControls.HtmlGenericControl("ul")
            ' This second list holds the single title link and the save and add buttons, and it is
            ' shown inline beside the tab list.
            Dim UltimoLink As New HtmlControls.HtmlGenericControl("ul")

            DIVBarraMenuTabsMnu.Attributes("class") = IIf(esListadoMultiple, " btn-toolbar PWformulariolista_menu ", IIf(esAccionUnica, " PWformularioAC_menu ", " PWformulario_menu "))
            DIVBarraMenuTabsMnu.Attributes("class") &= IIf(ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive, " PWResponsive", " PWPA")
            ' The ID joins Num and NombreControl, so each bar built for a different tab position
            ' or control gets its own ID.
            DIVBarraMenuTabsMnu.ID = "TablaTabsFormulario_" & Num.ToString & "_" & NombreControl
            ULMenu.Attributes("class") = IIf(esListadoMultiple, " btn-group ", IIf(esAccionUnica, " PWformularioAC_listamenu ", " nav nav-tabs "))
            UltimoLink.Attributes("class") = " PWcabecera_toolbar "
            UltimoLink.Style("display") = "inline"
            '-----------------------------------------------------------------------------------
            'Contar el número de tabs válidos. Teniendo en cuentan los calculos de visibilidad
            '-----------------------------------------------------------------------------------
            'Si en el catalogo formulario hay tabs pero ahora no se da la condición de visibilidad.

            Dim NumTabsValidos As Integer = pFormulario.Tabs.Count
            Dim TabActivoPrevio As Integer = 0
            Dim ImprimirTabXCalculo As Boolean
            Dim AplicarCalculoTab As Boolean
            Dim Visible As Boolean
            Dim TieneIcono As Boolean
            Dim InnerTextBarra As String

            ' NumTabsValidos starts at the total tab count. It drops by one for each tab whose
            ' calculation marks it hidden or static, but only while CONFIG_FORM_OCULTAR_TAB_UNICO
            ' is enabled. With 3 tabs and one hidden, the setting on gives 2 and the normal
            ' branch; the setting off keeps 3.
            For Each aTabBq As cCatalogFormularioTab In pFormulario.Tabs
                Dim mi_xtab_resultado As cCalculoResultado_ParaTabOnload = Nothing
                If Not aTabBq.Calculo_OnLoad Is Nothing Then
                    ' The stored result is reused, and the calculation runs here only when no
                    ' result is cached yet.
                    mi_xtab_resultado = DirectCast(aTabBq.Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload)
                    If mi_xtab_resultado Is Nothing Then
                        mi_xtab_resultado = Me.pEjecutarCalculoDelTabOBloque(aTabBq)
                    End If
                    ' Not binds tighter than Or, so the test reads (not visible) or static, and
                    ' both cases need the setting enabled.
                    If Not mi_xtab_resultado Is Nothing AndAlso ((Not mi_xtab_resultado.EsUnTabVisible Or mi_xtab_resultado.EsUnTabEstatico) And MiCom.Habilitado("CONFIG_FORM_OCULTAR_TAB_UNICO")) Then
                        NumTabsValidos -= 1 'Eliminados no visibles o que son estáticos
                    End If
                End If
            Next

            TabActivoPrevio = 0

            'Si el script anterior no ha marcado ningun tag visible
            If HiddenINFO_TabVisible.Value = String.Empty Then
                ' When no earlier script has chosen a visible tab, position 0 is taken as the
                ' shown one.
                HiddenINFO_TabVisible.Value = "0"
            End If

            ' In single-action mode one list item is built, only for aTab. It holds a caret span
            ' and the title, and the click handlers go on the whole list.
            If esAccionUnica Then
                Dim ALink As New HtmlControls.HtmlGenericControl("li")
                ALink.ID = "TabsACFormulario_" & NombreControl & "_" & Num.ToString
                ALink.Attributes("class") = " PWformularioAC_menu_btn " & aTab.CssClass
                Dim aTitulo As String = aTab.Titulo_
                If Not aTab.Calculo_OnLoad Is Nothing Then
                    Dim mi_xtab_resultado As cCalculoResultado_ParaTabOnload = DirectCast(aTab.Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload)
                    If Not mi_xtab_resultado Is Nothing Then
                        ' A calculation that says Visible = 0 returns a fresh empty div. That
                        ' skips the container and leaves PosicionTop unchanged.
                        If mi_xtab_resultado.Visible = 0 Then
                            'Si estaba invisible no hace falta ver el resto
                            Return New HtmlControls.HtmlGenericControl("div")
                        Else
                            If mi_xtab_resultado.ModificarCampo Then
                                aTitulo = mi_xtab_resultado.Resultado.ToString
                            End If
                        End If
                    End If
                End If
                Dim ICONO As New HtmlControls.HtmlGenericControl("span")
                ICONO.Attributes("class") = "caret"
                ALink.Controls.Add(ICONO)
                ALink.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, aTitulo))
                ULMenu.Controls.Add(ALink)
                TieneTabs = True
                ' The title with its spaces removed is lowercased. For example, form "Pedido" and
                ' title "Datos Generales" give "pedido_datosgenerales".
                ULMenu.Attributes("data-titletab") = (Me.Formulario.Nombre & "_" & aTitulo.Replace(" ", String.Empty)).ToLower

                If Estilo = cCatalogFormulario.eEstiloTabs.accion_unica_radiobut Then
                    ' The client script receives Num + 1, the last tab index (Tabs.Count - 1) and
                    ' the hidden field ID. The AJAX call then receives Num and the record ID
                    ' escaped for use inside the quoted script string.
                    ULMenu.Attributes("onclick") = "javascript:ScriptVisibilidadTabJSAcUni('" & NombreControl & "'," & (Num + 1).ToString & "," & (pFormulario.Tabs.Count - 1).ToString & ",'" & HiddenINFO_TabVisible.ID & "');"
                    ULMenu.Attributes("onclick") &= " FORM_AJAXChanGeVisibleTabAcUni(" & Num.ToString & ",'" & NombreControl & "','" & cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(pFormulario.IdRegistroDatos) & "');"
                Else
                    ' Single action without radio buttons uses the same arguments, passed to the
                    ' AcMul script pair.
                    ULMenu.Attributes("onclick") = "javascript:ScriptVisibilidadTabJSAcMul('" & NombreControl & "'," & (Num + 1).ToString & "," & (pFormulario.Tabs.Count - 1).ToString & ",'" & HiddenINFO_TabVisible.ID & "');"
                    ULMenu.Attributes("onclick") &= " FORM_AJAXChanGeVisibleTabAcMul(" & Num.ToString & ",'" & NombreControl & "','" & cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(pFormulario.IdRegistroDatos) & "');"
                End If
                'Tabs visibles normal
            ElseIf NumTabsValidos > 1 Then
                ' The title-to-position map is rebuilt on every call, so it holds only the tabs
                ' rendered this time.
                NombreTab2NumOrden = New Collection
                Dim TotalTabsEstaticos As Integer = 0

                For Each aTabBq As cCatalogFormularioTab In pFormulario.Tabs
                    InnerTextBarra = aTabBq.Titulo_
                    ImprimirTabXCalculo = True
                    AplicarCalculoTab = False
                    ' Visible here means writable. It starts as the negation of the panel's
                    ' read-only flag and later drives the readonly class.
                    Visible = Not pSoloLectura
                    TieneIcono = False

                    'Si hay algunKX relamente y la formula ha previsto descartar pestañas
                    If Not aTabBq.Calculo_OnLoad Is Nothing Then

                        Dim mi_xtab_resultado As cCalculoResultado_ParaTabOnload = DirectCast(aTabBq.Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload)
                        'para no volver a ejecutar el calculo
                        If Not mi_xtab_resultado Is Nothing Then
                            ' Hidden and static tabs still advance TabActivoPrevio, so positions
                            ' keep matching catalog order even though these tabs get no list item.
                            If Not mi_xtab_resultado.EsUnTabVisible Then
                                TabActivoPrevio += 1
                                'Si está apagado y no hay que ver este bloque pues nada 
                                'El tab es invisible. No debe aparecer en el Bloque.
                                aTabBq.Visible = False
                                ' Only hidden tabs are marked invisible here. Static tabs are
                                ' skipped without changing their Visible flag.
                                Continue For
                            Else
                                If mi_xtab_resultado.EsUnTabEstatico Then
                                    TabActivoPrevio += 1
                                    Continue For
                                Else
                                    'Es posible que el texto del titulo esté calculado con ORACLE
                                    If mi_xtab_resultado.ModificarCampo Then
                                        InnerTextBarra = mi_xtab_resultado.Resultado.ToString
                                    End If
                                    ' A calculation that forbids writing only adds the readonly
                                    ' class. The tab link is still drawn.
                                    If mi_xtab_resultado.Escritura = cCalculoResultado.eEscritura.no Then
                                        Visible = False
                                    End If
                                End If
                            End If
                        End If
                        ' This also runs when the calculation exists but has no stored result, so
                        ' such a tab counts as visible.
                        aTabBq.Visible = True
                    End If
                    Dim ATabLinkP As New HtmlControls.HtmlGenericControl("li")
                    Dim MiATab As New HtmlControls.HtmlAnchor()
                    ATabLinkP.Controls.Add(MiATab)
                    MiATab.HRef = String.Empty


                    'Guardar los tab A para ponerles el elemento Icono o textos(Spans).
                    ' que viene despues.
                    Dim LControlesDelTab As ArrayList = Nothing
                    ' pControlesDeLosTabs is keyed by tab Id and keeps a list per tab. Each call
                    ' appends this list item, so repeated calls add to the same list.
                    If Me.pControlesDeLosTabs.Contains(aTabBq.Id) Then
                        LControlesDelTab = pControlesDeLosTabs(aTabBq.Id)
                    Else
                        LControlesDelTab = New ArrayList
                        pControlesDeLosTabs.Add(LControlesDelTab, aTabBq.Id)
                    End If
                    LControlesDelTab.Add(ATabLinkP)

                    Dim Clases As String = IIf(esListadoMultiple, " PWformulariolista_menu_btn ", " PWformulario_menu_btn ")
                    Clases &= IIf(Not Visible, " readonly ", String.Empty)

                    ATabLinkP.Attributes("class") = Clases & " " & aTabBq.CssClass
                    ' The tab whose position equals Num is drawn as pressed with its pressed CSS
                    ' class. It gets only its text, with no href, click handler or data
                    ' attributes.
                    If TabActivoPrevio = Num Then
                        Clases = IIf(esListadoMultiple, " active PWformulariolista_menu_btn_pushed ", " active PWformulario_menu_btn_pushed ")
                        ATabLinkP.Attributes("class") = Clases & aTabBq.CssClassPulsado
                        MiATab.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, InnerTextBarra))
                    Else
                        ' data-contab pairs the form name with the tab position. For example, form
                        ' "Pedido" at position 2 gives "Pedido_2".
                        ATabLinkP.Attributes("data-titletab") = (Me.Formulario.Nombre & "_" & InnerTextBarra.Replace(" ", String.Empty)).ToLower
                        ATabLinkP.Attributes("data-contab") = Me.Formulario.Nombre & "_" & TabActivoPrevio.ToString
                        Select Case Estilo
                            Case cCatalogFormulario.eEstiloTabs.Acordeon
                                ' For example, control "F1" at position 2 links to "#F1_ANCH_2".
                                ' Styles other than Acordeon and tabs get neither an href nor a
                                ' click handler.
                                MiATab.HRef = "#" & NombreControl & "_ANCH_" & TabActivoPrevio.ToString
                            Case cCatalogFormulario.eEstiloTabs.tabs
                                ' The script gets the inner div prefix, this tab's position and
                                ' the last tab index, then calls AJAX with the same position.
                                MiATab.Attributes("onclick") = "javascript:ScriptVisibilidadTabJS('INNDERDIVTAB_" & NombreControl & "_TB_'," & TabActivoPrevio.ToString & "," & (pFormulario.Tabs.Count - 1).ToString & ",'" & HiddenINFO_TabVisible.ID & "');"
                                MiATab.Attributes("onclick") &= " FORM_AJAXChanGeTaB(" & TabActivoPrevio.ToString & ",'" & NombreControl & "','" & cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(pFormulario.IdRegistroDatos) & "');"
                        End Select

                        MiATab.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, InnerTextBarra))
                    End If

                    ' A counter is appended to the link only when the tab's cont_campoform
                    ' advanced property is not empty.
                    If cUtilCadena.IsNotNull(aTabBq.PropiedadesAvanzadas.ItemValueSTR("cont_campoform", String.Empty)) Then
                        MiATab.Controls.Add(pAddContadorCampoform(aTabBq))
                    End If

                    ' The key uses the catalog title, not the calculated one. When two tabs
                    ' normalize to the same title, the first one keeps its position.
                    Dim nomtab As String = cUtilCadena.NormalizarCadenaParaComparaciones(aTabBq.Titulo_)
                    If Not NombreTab2NumOrden.Contains(nomtab) Then
                        NombreTab2NumOrden.Add(TabActivoPrevio, nomtab)
                    End If

                    ULMenu.Controls.Add(ATabLinkP)

                    TieneTabs = True
                    TabActivoPrevio += 1
                Next
            Else
                'Si no hay tabs links o solo hay uno normal
                Dim ALink As New HtmlControls.HtmlGenericControl("li")
                Dim MiATab As New HtmlControls.HtmlAnchor()
                ALink.Controls.Add(MiATab)
                MiATab.HRef = "#"
                If MostrarTituloTabUnico And Num = 0 Then
                    ' The translated title of the tab at index 1 is used. When it comes back
                    ' empty, the form title is used instead, and if that is empty too no link is
                    ' added.
                    MiATab.InnerText = MiCom.GetWord(CType(pFormulario.Tabs(1), cCatalogFormularioTab).Titulo_, Nothing)
                    If cUtilCadena.IsNull(MiATab.InnerText) Then MiATab.InnerText = MiCom.GetWord(pFormulario.Titulo, Nothing)
                    If Not cUtilCadena.IsNull(MiATab.InnerText) Then
                        UltimoLink.Controls.Add(ALink)
                        TieneTituloPrinc = True
                    End If
                End If
            End If
            'Central  CrearUltimoLink('OPERACIONES ASOCIADAS A UNA ACCION (Guardar y Aniadir)
            If Not pSoloLectura And Me.CampoContenedor Is Nothing And MostrarBotonDeGrabar And Estilo = cCatalogFormulario.eEstiloTabs.tabs Then
                ' The save button appears only on editable top-level forms with the tabs style and
                ' MostrarBotonDeGrabar set. The button must be created before it is wrapped below.
                Dim ABotonGuardarLink As New HtmlControls.HtmlGenericControl("li")
                'TABBUTTONGUARDARFORM  'CHIVATO DE CREACION DE LA ACCION GRABAR ACDE UN BLOQUE Elemento Padre
                CrearButtonGuardarForm_(Num)
                ' The wrapper ID replaces dots in the form name with underscores and ends with the
                ' tab position.
                ABotonGuardarLink.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonGuardarForm, MiCom.GetWord("¬Guardar", Nothing), "TABBUTTONGUARDARFORM_" & pFormulario.Nombre.Replace(".", "_") & "_Tab" & Num.ToString))
                ABotonGuardarLink.Attributes("align") = "center"
                UltimoLink.Controls.Add(ABotonGuardarLink)
                TieneTituloPrinc = True
            End If
            If Not pSoloLectura And Me.CampoContenedor Is Nothing And MostrarBotonDeAniadir And Estilo = cCatalogFormulario.eEstiloTabs.tabs Then
                ' The add button follows the same conditions as save, with MostrarBotonDeAniadir,
                ' and its wrapper gets an empty ID.
                Dim ABotonAniadirLink As New HtmlControls.HtmlGenericControl("li")
                'Añadiendo acción extra de crear registro cuando está formulario va ser de agrupado de tabs
                CrearButtonAniadir_(Num)
                ABotonAniadirLink.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonAniadir, MiCom.GetWord("¬Nuevo", Nothing), ""))
                ABotonAniadirLink.Attributes("align") = "center"

                UltimoLink.Controls.Add(ABotonAniadirLink)
                TieneTituloPrinc = True
            End If
            ' The menu is hidden when it has neither tabs nor title or buttons.
            DIVBarraMenuTabsMnu.Style("display") = IIf(TieneTabs Or TieneTituloPrinc, "inline", "none")
            ' The reserved tab space is kept when something is shown and otherwise falls back to
            ' the minimum. The tree reservation is cleared in both cases.
            EspacioReservadoParaTabs = IIf((TieneTabs Or TieneTituloPrinc), EspacioReservadoParaTabs, ESPACIO_RESERVADO_PARA_TABS_MINIMO)
            EspacioReservadoParaArbol = 0
            If TieneTabs Then
                DIVBarraMenuTabsMnu.Controls.Add(ULMenu)
            End If
            If TieneTituloPrinc Then
                DIVBarraMenuTabsMnu.Controls.Add(UltimoLink)
            End If
            If TieneTabs Or TieneTituloPrinc Then
                DIVBarraMenuTabs.Controls.Add(DIVBarraMenuTabsMnu)
                ' PosicionTop is ByRef, so the caller's next element moves down 60 pixels, but
                ' only when a visible bar was added in tabs or accordion style.
                If Estilo = cCatalogFormulario.eEstiloTabs.Acordeon Or Estilo = cCatalogFormulario.eEstiloTabs.tabs Then
                    PosicionTop += 60
                End If
            End If
            Return DIVBarraMenuTabs

        Catch ex As Exception
            ' Errors are logged and shown as an alert, and an empty div is returned, so the caller
            ' always receives a control.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "CrearBarraLinksModListaYTabsJS[" & NombreFormulario & "]", pPag, "MyBody")
            Return New HtmlControls.HtmlGenericControl("div")
        End Try


    End Function

    ''' <summary>
    ''' Returns the tab count minus the tabs whose calculation gives Visible = 0 while
    ''' CONFIG_FORM_OCULTAR_TAB_UNICO is enabled. Tabs without a calculation always count as valid.
    ''' </summary>
    Public Overridable Function EjecutarCalculosDeTabs() As Integer
        Dim NumTabsValidos As Integer = pFormulario.Tabs.Count
        Dim PrimeraVez As Boolean = True
        Dim xtab_seMantieneElActivo As Boolean
        Dim xtab_resultado As cCalculoResultado_ParaTabOnload

        'Ejecutar calculos OnLoad para discriminar condiciones de visibilidad de tabs en el accesorio
        For Each aTab As cCatalogFormularioTab In pFormulario.Tabs
            ' PrimeraVez stays true only while every tab with a calculation so far was static and
            ' kept. A hidden tab skips the update.
            xtab_seMantieneElActivo = False
            If Not aTab.Calculo_OnLoad Is Nothing Then
                xtab_resultado = pEjecutarCalculoDelTabOBloque(aTab)
                If Not xtab_resultado Is Nothing Then
                    If xtab_resultado.Visible = 0 And MiCom.Habilitado("CONFIG_FORM_OCULTAR_TAB_UNICO") Then
                        NumTabsValidos -= 1
                        Continue For
                    End If
                    'Este calculo se usa tb para modificar la CSSClass del tab para montar tabs 
                    'Definición de tabs normal
                    If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.tabs Then
                        ' In tabs style only a leading run of static tabs keeps Estatico. For
                        ' example, with A static, B static, C normal and D static, A and B stay
                        ' static, while D is reset to 0 because C ended the run.
                        xtab_seMantieneElActivo = ((xtab_resultado.Estatico > 0) And PrimeraVez) 'si no es el primero de los siempre-activado ---> escondido
                        If (xtab_resultado.Estatico > 0) And Not xtab_seMantieneElActivo Then xtab_resultado.Estatico = 0
                    ElseIf Not (pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.accionunica Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.accion_unica_radiobut) Then
                        ' Styles other than tabs and the two single-action ones never keep static
                        ' tabs. Single-action styles leave Estatico untouched.
                        xtab_resultado.Estatico = 0
                    End If

                End If
                ' CInt(True) is -1, so the bitwise And keeps every bit of PonerFoco when the tab
                ' is kept static. For example, -1 And 1 = 1, which clears the focus request; with
                ' CInt(False) = 0 it is left alone.
                If Not xtab_resultado Is Nothing AndAlso (CInt(xtab_seMantieneElActivo) And xtab_resultado.PonerFoco) <> 0 Then xtab_resultado.PonerFoco = 0
                ' A tab with no result leaves xtab_seMantieneElActivo false, which ends the
                ' leading static run.
                PrimeraVez = xtab_seMantieneElActivo
            End If
        Next
        ' In responsive mode the block calculations also run, so blocks get their visibility,
        ' read-only state, CSS class and title before rendering.
        If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
            For Each aDiv As cCatalogFormularioBloque In pFormulario.Bloques
                If Not aDiv.Calculo_OnLoad Is Nothing Then
                    Me.pEjecutarCalculoDelTabOBloque(aDiv)
                End If
            Next
        End If
        Return NumTabsValidos
    End Function

    'Ejecuta el calculo para saber si se tiene que pintar o no el TAB del Formulario
    'Los bloques divs pueden tener calculos estaticos, siempre visibles, modificar titulos. Hay funciones que las controlan n elProcesaXDiv
    'vcFormulario
    Protected Function pEjecutarCalculoDelTabOBloque(ByVal aTabBq As cCatalogFormularioBloque) As cCalculoResultado_ParaTabOnload
        ' Tabs are passed here as well as blocks. The calculation result is copied onto the
        ' object's Visible, SoloLectura, CssClassXCalculo and TituloXCalculo.
        If aTabBq Is Nothing Then Return Nothing
        Try
            If aTabBq.Calculo_OnLoad Is Nothing Then Return Nothing
            '---------------------------------------------------
            'Ejecutar calculo para saber si está visible el tab
            '---------------------------------------------------
            Dim miTrConOkPDF As cCatalogProceso = Nothing
            ' Process forms pass their process catalog to the calculation, and other forms pass
            ' Nothing.
            If TypeOf (pFormulario) Is cCatalogFormulario_Proceso Then
                miTrConOkPDF = DirectCast(pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso
            End If
            Dim mensajesError As String = String.Empty

            ' The calculation refreshes Resultado, and any error text it leaves in mensajesError
            ' is logged and alerted below.
            aTabBq.Calculo_OnLoad.ActualizarResultadoCalculo(Nothing, miTrConOkPDF, pFormulario _
                                                             , mensajesError, CDebugItem.eTipoCodigo.Formulario, aTabBq.TrazaParaDebug & " [ On Load ]")
            Dim mi_xtab_resultado As cCalculoResultado_ParaTabOnload = DirectCast(aTabBq.Calculo_OnLoad.Resultado, cCalculoResultado_ParaTabOnload)
            If Not cUtilCadena.IsNull(mensajesError) Then cUtilMisc.LogErrorYAlert(Me, mensajesError, MiCom, "pEjecutarCalculoDelTabOBloque[" & aTabBq.Id & "]", pPag, "MyBody")
            'Este calculo obliga a pagar los formularios que le pasa parametros ocultos
            '-----------------
            If mi_xtab_resultado.Visible = 0 Then
                ' Any Visible value other than 0 counts as visible.
                aTabBq.Visible = False
            Else
                aTabBq.Visible = True
            End If
            If mi_xtab_resultado.Escritura = cCalculoResultado.eEscritura.no Then
                aTabBq.SoloLectura = True
            Else
                aTabBq.SoloLectura = False
            End If
            ' The CSS class is always overwritten. The title changes only when ModificarCampo is
            ' set.
            aTabBq.CssClassXCalculo = mi_xtab_resultado.CssClass
            If mi_xtab_resultado.ModificarCampo Then
                aTabBq.TituloXCalculo = mi_xtab_resultado.Resultado.ToString
            End If
            Return mi_xtab_resultado
        Catch ex As Exception
            ' On an exception the error is logged and Nothing is returned, which callers treat as
            ' having no result.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "pEjecutarCalculoDelTabOBloque[" & aTabBq.Id & "]", pPag, "MyBody")
            Return Nothing
        End Try
    End Function


    Protected Sub CrearButtonGuardarForm_()
        ' The parameterless overload gives the button the suffix 0.
        CrearButtonGuardarForm_(0)
    End Sub

    Protected Sub CrearButtonGuardarForm_(ByVal num As Integer)
        Try
            pButtonGuardarForm = New ImageButton
            pButtonGuardarForm.CssClass = " PWicono PWicono_app_toolbar "
            ' A negative num omits the suffix. For example, num 2 appends "2" after the control
            ' name, and -1 appends nothing.
            pButtonGuardarForm.ID = IDButtonGuardarForm & NombreControl & IIf(num < 0, "", num.ToString)

            pButtonGuardarForm.ImageUrl = cAppIco.UrlIcoXNombre("form_save.gif", MiCom)
            cUtilMisc.faux_set_tooltip(Me.Page, pButtonGuardarForm, MiCom.GetWord("¬Guardar", Nothing), cUtilMisc.TooltipPosition.bottom, "")
            ' The client first shows the waiting screen, then the postback raises
            ' ButtonGuardar_Click on the server.
            pButtonGuardarForm.OnClientClick = "javascript:" & "PantallaEnEspera('');"
            ' Each call replaces pButtonGuardarForm with a new button, so the bar wraps whichever
            ' button was created last.
            AddHandler pButtonGuardarForm.Click, AddressOf ButtonGuardar_Click
        Catch ex As Exception
            Dim paco As Integer = 0
            Throw ex
        End Try

    End Sub

    Protected Sub CrearButtonAniadir_()
        ' The parameterless overload gives the button the suffix 0.
        CrearButtonAniadir_(0)
    End Sub

    Protected Sub CrearButtonAniadir_(ByVal Num As Integer)
        pButtonAniadir = New ImageButton()
        pButtonAniadir.CssClass = " PWicono PWicono_app_toolbar "
        ' A negative Num omits the numeric suffix, the same as the save button.
        pButtonAniadir.ID = IDButtonAniadir & NombreControl & IIf(Num < 0, "", Num.ToString)

        pButtonAniadir.ImageUrl = cAppIco.UrlIcoXNombre("form_nuevo.gif", MiCom)
        cUtilMisc.faux_set_tooltip(Me.Page, pButtonAniadir, MiCom.GetWord("¬Añadir", Nothing), cUtilMisc.TooltipPosition.bottom, "")
        pButtonAniadir.OnClientClick = "javascript:" & "PantallaEnEspera('');"
        ' The postback from this button runs ButtonAniadir_Click after the waiting screen is
        ' shown.
        AddHandler pButtonAniadir.Click, AddressOf ButtonAniadir_Click
    End Sub

End Class
