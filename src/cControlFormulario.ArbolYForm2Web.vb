' Lays out a multi-tab form inside a web panel. It builds the tab navigation tree and the Save/New
' toolbar, estimates widths for the tree, tabs and form, and picks a rendering routine by tab
' style. Form2Web chooses the renderer from pFormulario.Estilo, then adds the rebuild timer and
' calculation button and stores this control's name on the form object. CargarArbol sets
' EspacioReservadoParaArbol, and CargarBotoneraEnFormularioconArbol reads it to place its toolbar,
' so the toolbar lines up with the tree only when the tree was loaded first. Width estimates may
' enlarge the shared Anchoform, and the selected tab is kept in HiddenINFO_TabVisible.
Imports _Apunte
Imports _Apunte.cCatalogFormularioEntidadesExtend
Imports _Apunte.cCampoFormularioConOrigenExtend
Imports _Apunte.cCatalogFormularioItem
Imports _Apunte.cCampoFormulario
Imports _Apunte.cCatalogFormularioTabExtend
Imports _Comunes
Imports _Apunte.cCatalogFormularioBloque
Imports _Apunte.cCalculoResultado
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class cControlFormulario
    Inherits System.Web.UI.WebControls.Panel


#Region "Variables para el control con Formulario modal"

#End Region




    '////Anchos del formulario//////


#Region "Funciones Privadas de Soporte de Acciones..."

    ''' <summary>
    ''' Función que añade al formulario una cabecera con una botonera. EN el formulario separado del form, únicamente con botón de grabar.
    ''' En el tab integrado le añadimos un botón de 'Nuevo'
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub CargarBotoneraEnFormularioconArbol()
#Region "Certeza respecto a otros modos de invocación"
        '//Si el formulario no es modal y el tab tampoco lo es: cargar
        '//Si es modal debería cargarse la botonera en el tabDialog, pero este nunca se ve, y las operaciones
        '// de edición posteriores se realizan directamente desde la página exterior. Por eso no se muestra


#End Region

        ' The toolbar is built only for editable forms that are not nested inside a container
        ' field; otherwise nothing is added and EspacioReservadoParaTabs is left unchanged.
        If Not Me.pSoloLectura And Me.CampoContenedor Is Nothing Then
            '//Por defecto el formulario no tiene botonera. Si gestiono que la tenga hay que hacer espacio para los botones
            Dim lHayBotonera As Boolean = False

            'hago una tabla de anchos completos. Si quiero borrar la botonera, no le pongo botones y funciona igual el div general  que hay más abajo

            Dim NuevaTablaEnBotonera As New System.Web.UI.HtmlControls.HtmlTable

            ' The table is pinned to the top and starts where the tree area ends. For example,
            ' with Anchoform 800 and EspacioReservadoParaArbol 200, it sits at left 200px with
            ' width 600px.
            NuevaTablaEnBotonera.Style("position") = "absolute"
            NuevaTablaEnBotonera.Style("top") = "0px"
            NuevaTablaEnBotonera.Style("left") = EspacioReservadoParaArbol.ToString + "px"
            NuevaTablaEnBotonera.Style("width") = (Anchoform - EspacioReservadoParaArbol).ToString + "px"


            ' The row starts with an empty cell, and each button cell added below is appended
            ' after it.
            Dim pRowOpcionesTab As New System.Web.UI.HtmlControls.HtmlTableRow

            Dim col As System.Web.UI.HtmlControls.HtmlTableCell

            col = New System.Web.UI.HtmlControls.HtmlTableCell

            pRowOpcionesTab.Cells.Add(col)
            NuevaTablaEnBotonera.Rows.Add(pRowOpcionesTab)


            '//Sólo creo el botón de grabar si no se grababá al salir del tab
            If Not pSoloLectura And Me.CampoContenedor Is Nothing And MostrarBotonDeGrabar Then
                ' This inner check repeats the outer condition and adds the MostrarBotonDeGrabar
                ' flag, so the Save button appears only when that flag is set.
                CrearButtonGuardarForm_()

                col = New System.Web.UI.HtmlControls.HtmlTableCell
                col.Width = "50px"
                col.Style("max-width") = "50px"

                ' The button id is the constant prefix plus the form name with dots turned into
                ' underscores, which keeps the generated id free of dots.
                col.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonGuardarForm, MiCom.GetWord("¬Guardar"), TABBUTTONGUARDARFORM & Me.pFormulario.Nombre.Replace(".", "_")))

                pRowOpcionesTab.Cells.Add(col)

                lHayBotonera = True
            End If


            If Not pSoloLectura And Me.CampoContenedor Is Nothing And MostrarBotonDeAniadir Then
                ' The New button gets an empty third argument to CreaTablaBoton1, unlike Save,
                ' which gets a form-specific id.
                CrearButtonAniadir_()


                col = New System.Web.UI.HtmlControls.HtmlTableCell
                col.Width = "50px"
                col.Style("max-width") = "50px"

                col.Controls.Add(cUtilMisc.CreaTablaBoton1(pButtonAniadir, MiCom.GetWord("¬Nuevo"), ""))

                pRowOpcionesTab.Cells.Add(col)

                lHayBotonera = True
            End If

            ' The trailing spacer cell, the reserved tab space and the insertion of the table
            ' happen only when at least one button was created, so a form with neither flag set
            ' gets no toolbar at all.
            If lHayBotonera Then


                col = New System.Web.UI.HtmlControls.HtmlTableCell
                col.Width = "50px"
                col.Style("max-width") = "50px"
                col.InnerHtml = "&nbsp"
                pRowOpcionesTab.Cells.Add(col)

                'Y reservo espacio en el formulario
                EspacioReservadoParaTabs = ESPACIO_RESERVADO_PARA_TABS_X_DEFECTO

                Me.pControlsAdd_(NuevaTablaEnBotonera)

            End If
        End If ' If Not pSoloLectura And Me.CampoContenedor Is Nothing Then

    End Sub
    ''' <summary>
    ''' Empty body: calling it has no effect.
    ''' </summary>
    Protected Sub CargarBotonAniadir()
    End Sub
    ''' <summary>
    ''' CambioFormularioEnPostback and EsUnaReconstruccionDelControl force the tree nodes to be
    ''' rebuilt on a postback, where they would otherwise be skipped.
    ''' </summary>
    Protected Sub CargarArbol(Optional ByVal CambioFormularioEnPostback As Boolean = False, Optional ByVal EsUnaReconstruccionDelControl As Boolean = False)
        Dim relleno_ As String
        Dim relleno_select As String
        Dim Titulo As String

        If pFormulario Is Nothing Then
            Exit Sub
        End If

        Try

            ' If no tab is selected yet, the first tab (index "0") is treated as selected.
            If HiddenINFO_TabVisible.Value = "" Then HiddenINFO_TabVisible.Value = "0"

            ' A tree appears only with two or more tabs. With one tab, or none, the cell is hidden
            ' and the reserved tree width is zero.
            If pFormulario.Tabs.Count > 1 Then

                ' A new TreeView replaces the previous one on every call, and the selection
                ' handler is attached again each time.
                Me.TDParaArbol.Controls.Clear()

                Me.TDParaArbol.Style("display") = "block"
                Me.EspacioReservadoParaArbol = EstimarAnchoDelArbol()
                pArbol = New System.Web.UI.WebControls.TreeView

                Me.TDParaArbol.Controls.Add(pArbol)
                pArbol.CssClass = " PWCajaArbol "
                pArbol.ImageSet = TreeViewImageSet.Custom
                pArbol.NodeStyle.CssClass = " PWTextArbol "
                pArbol.HoverNodeStyle.CssClass = " PWTextArbolHover "
                pArbol.SelectedNodeStyle.CssClass = " PWTextArbol PWTextArbolSelected "

                pArbol.SelectedNodeStyle.ImageUrl = _Apunte.cAppIco.UrlIcoXNombre("form_arbol_sel.gif", MiCom)

                AddHandler pArbol.SelectedNodeChanged, AddressOf Arbol_SelectedNodeChanged

                pArbol.ID = "TreeviewTabsFormulario_" & NombreControl

                Dim ItemArbol As System.Web.UI.WebControls.TreeNode
                Dim nTab As Integer = 0
                Dim Cargar As Boolean = True
                ' Without a page, nodes are always loaded. On an ordinary postback no nodes are
                ' added here, so the new tree gets its nodes only from ASP.NET view state
                ' restoring them.
                If Not Me.Page Is Nothing Then Cargar = (Not Me.Page.IsPostBack Or CambioFormularioEnPostback) Or EsUnaReconstruccionDelControl

                If Cargar Then
                    pArbol.Nodes.Clear()

                    For Each Tab As _Apunte.cCatalogFormularioTab In pFormulario.Tabs
                        Titulo = Tab.Titulo_
                        ' A load-time calculation can hide a tab or rename it. Tabs without one
                        ' keep their current Visible value.
                        If Not Tab.Calculo_OnLoad Is Nothing Then
                            Dim Calculo As _Apunte.cCalculoResultado_ParaTabOnload = pEjecutarCalculoDelTabOBloque(Tab)
                            If Not Calculo Is Nothing Then
                                If Calculo.Visible = 0 Then
                                    Tab.Visible = False
                                    ' A hidden tab still advances nTab, so node values stay equal
                                    ' to tab indexes. With tab 1 hidden out of three, the nodes
                                    ' carry values "0" and "2".
                                    nTab += 1
                                    Continue For
                                Else
                                    If Calculo.ModificarCampo Then
                                        ' When the calculation asks for it, its result replaces
                                        ' the tab title shown in the tree.
                                        Titulo = Calculo.Resultado.ToString
                                    End If
                                End If
                            End If 'If Not Calculo Is Nothing Then
                            Tab.Visible = True
                        End If


                        relleno_ = _Apunte.cAppIco.UrlIcoXNombre("form_arbol_dot.gif", MiCom)
                        relleno_select = _Apunte.cAppIco.UrlIcoXNombre("form_arbol_sel.gif", MiCom)

                        ' This may swap both icons for one named inside the title and strip that
                        ' marker from Titulo.
                        Me.Aux_TituloEIcono(relleno_, relleno_select, Titulo)

                        ' The node text is the translated title and the node value is the tab
                        ' index, which is compared against HiddenINFO_TabVisible.
                        ItemArbol = New System.Web.UI.WebControls.TreeNode(MiCom.GetWord(Titulo), nTab.ToString)
                        ItemArbol.ImageUrl = relleno_

                        ' The node whose index matches the stored tab is marked selected and given
                        ' the selected icon.
                        If Me.HiddenINFO_TabVisible.Value = nTab.ToString Then
                            ItemArbol.Selected = True
                            ItemArbol.ImageUrl = relleno_select
                        End If

                        pArbol.Nodes.Add(ItemArbol)
                        nTab += 1
                    Next

                End If


                ' This map is rebuilt on every call, whatever the value of Cargar. It maps each
                ' normalized title to its 1-based position and counts hidden tabs too. A duplicate
                ' title keeps its first position: titles "A","B","A" give A→1 and B→2.
                NombreTab2NumOrden = New Collection

                nTab = 0
                For Each Tab As _Apunte.cCatalogFormularioTab In pFormulario.Tabs
                    Dim NombreNormalizado = _Comunes.cUtilCadena.NormalizarCadenaParaComparaciones(Tab.Titulo_)
                    nTab += 1
                    If Not NombreTab2NumOrden.Contains(NombreNormalizado) Then
                        NombreTab2NumOrden.Add(nTab, NombreNormalizado)
                    End If
                Next

            Else 'If pFormulario.Tabs.Count > 1 Then
                Me.EspacioReservadoParaArbol = 0
                Me.TDParaArbol.Style("display") = "none"
                Me.TDParaArbol.Style("width") = "0px"
            End If 'If pFormulario.Tabs.Count > 1 Then
        Catch ex As Exception
            ' Errors are logged and shown as an alert instead of being rethrown, so the page keeps
            ' rendering, possibly without a tree.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "CargarArbol[" & Me.NombreFormulario & "]", pPag, "MyBody")
        End Try
    End Sub ' Sub CargarArbol()

    ''' <summary>
    ''' All three arguments are ByRef outputs. If the title carries no icon id, all three are left
    ''' unchanged; if it does, both icons get the same URL and the marker is removed from the title.
    ''' </summary>
    Private Sub Aux_TituloEIcono(ByRef IconoNormal As String, ByRef IconoSeleccionado As String, ByRef Titulo As String)

        Dim Id As String = _Apunte.cUtilCaracteresEspeciales.IdDeIcono(Titulo)

        If Id <> "" Then
            IconoNormal = cAppIco.UrlIcoXId_html(_Apunte.cUtilCaracteresEspeciales.IdDeIcono(Titulo), MiCom)
            IconoSeleccionado = IconoNormal
            Titulo = _Apunte.cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Titulo)
        End If
    End Sub

    ''' <summary>
    ''' Responsive mode gives a width in characters, while absolute mode gives a width in pixels and
    ''' may widen Anchoform as a side effect.
    ''' </summary>
    Protected Function EstimarAnchoMinimoDelTab() As Integer
        If Me.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.responsive Then
            Return EstimarAnchoMinimoDelTab_Responsive()
        Else
            Return EstimarAnchoMinimoDelTab_ProporcionesAbsolutas()
        End If
    End Function
    ''' <summary>
    ''' For each visible, non-static tab, this adds the length of its longest word plus one. For
    ''' example, "Datos generales" gives 9+1 and "Notas" gives 5+1, for 16 in total. Accordion
    ''' styles and single-tab forms return 0.
    ''' </summary>
    Protected Function EstimarAnchoMinimoDelTab_Responsive() As Integer

        If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_ABIERTO Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_CERRADO Then

            Return 0
        Else

            If pFormulario.Tabs.Count > 1 Then
                Dim Longitud As Integer = 0

                For Each Tab As _Apunte.cCatalogFormularioTab In pFormulario.Tabs
                    ' Tabs hidden by calculation or by flag, and static tabs, add nothing to the
                    ' width.
                    If Not Tab.VisibleByCalculo Or Not Tab.Visible Or Tab.Estatico Then Continue For

                    Dim palabras As String() = Tab.Titulo_.Split(" ")
                    Dim LongitudAcumulada As Integer = 0
                    For Each palabra In palabras
                        If palabra.Length > LongitudAcumulada Then
                            LongitudAcumulada = palabra.Length
                        End If
                    Next
                    Longitud += LongitudAcumulada + 1

                Next

                Return Longitud
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses the same character sum as the responsive version, scaled at 12 pixels per character.
    ''' Anchoform can only grow here: a sum of 16 gives 192, so a width of 150 becomes 192 while 300
    ''' stays. It returns Anchoform even for a single tab.
    ''' </summary>
    Protected Function EstimarAnchoMinimoDelTab_ProporcionesAbsolutas() As Integer


        If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_ABIERTO Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_CERRADO Then

            Return EstimarAnchoDelTab_EstiloAcordeon()

        Else

            If pFormulario.Tabs.Count > 1 Then
                Dim Longitud As Integer = 0

                For Each Tab As _Apunte.cCatalogFormularioTab In pFormulario.Tabs
                    If Not Tab.VisibleByCalculo Or Not Tab.Visible Or Tab.Estatico Then Continue For

                    Dim palabras As String() = Tab.Titulo_.Split(" ")
                    Dim LongitudAcumulada As Integer = 0
                    For Each palabra In palabras
                        If palabra.Length > LongitudAcumulada Then
                            LongitudAcumulada = palabra.Length
                        End If
                    Next
                    Longitud += LongitudAcumulada + 1

                Next

                If Me.Anchoform < Longitud * 12 Then
                    Me.Anchoform = Longitud * 12
                End If

            End If

            Return Me.Anchoform
        End If
    End Function
    ''' <summary>
    ''' Takes the longest title line across all tabs, including hidden ones, and widens Anchoform to
    ''' 12 pixels per character of it. For example, 20 characters gives at least 240.
    ''' </summary>
    Protected Function EstimarAnchoDelTab_EstiloAcordeon() As Integer


        If pFormulario.Tabs.Count > 1 Then

            Dim Longitud As Integer = 0

            For Each Tab As cCatalogFormularioTab In pFormulario.Tabs
                Dim palabras As String() = Tab.Titulo_.Split(vbCrLf)
                For Each palabra In palabras
                    If palabra.Length > Longitud Then
                        Longitud = palabra.Length
                    End If
                Next
            Next

            If Me.Anchoform < Longitud * 12 Then
                Me.Anchoform = Longitud * 12
            End If
        End If

        Return Me.Anchoform
    End Function
    ''' <summary>
    ''' Each tab's width is the margin plus the length of the resolved title times a configurable
    ''' factor (default 8.5), and the largest one is used. A 20-character title gives margin + 170.
    ''' </summary>
    Protected Function EstimarAnchoDelArbol() As Integer

        If pFormulario.Tabs.Count > 1 Then

            Dim Longitud As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE ' Para separrar del control adjacente a la derecha
            Dim Titulo As String = ""
            Dim Icono As String = ""

            For Each Tab As cCatalogFormularioTab In pFormulario.Tabs
                ' The display title is taken from the Titulo argument after this call, not from
                ' the raw Tab.Titulo_.
                _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Tab.Titulo_, Icono, Titulo)
                Dim LongitudDeEste As Integer = ESPACIO_RESERVADO_MARGEN_RAZONABLE + Titulo.Length * MiCom.Get_ConfigValue2DoubleValue("CONFIG_SIZECONVERSION_ESTIMARTEXTO", 8.5)
                If LongitudDeEste > Longitud Then
                    Longitud = LongitudDeEste
                End If
            Next
            ' Never returns less than the minimum tree width, even when every title is short.
            Return IIf(Longitud < ESPACIO_RESERVADO_PARA_ARBOL_MINIMO, ESPACIO_RESERVADO_PARA_ARBOL_MINIMO, Longitud)
        Else
            Return 0
        End If
    End Function
    '/////Función para forzar el formulario en un tipo de visualización u otro./////
    Protected Overridable Sub Form2Web(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        If pFormulario Is Nothing Then Exit Sub

        ' Each style gets its own renderer, and any style not listed falls back to the JavaScript
        ' tabs layout.
        If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.CLASICO_TABS_ARRIBA_JS Then
            Form2Web_TABJS(CambioFormularioEnPostback)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.LISTA_VERTICAL_CONSECUTIVA Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.LISTA_VERTICAL_TAB1_OCULTO Then
            Form2Web_Lista(CambioFormularioEnPostback)
        ElseIf pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_ABIERTO Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ACORDEON_PLEGADO_PRIMERO_CERRADO Then
            Form2Web_Persiana(CambioFormularioEnPostback)
        Else
            ' Only these two tree styles use the ASP.NET TreeView layout.
            If pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ARBOL_CLASICO_TABS_VERTICAL_A_DERECHA_NET Or pFormulario.Estilo = _Apunte.cCatalogFormulario.eEstiloTabs.ARBOL_TABS_VERTICAL_A_DERECHA_NET_SIN_BOTONES Then
                Form2Web_ArbolTabsNet(CambioFormularioEnPostback)
            Else
                Form2Web_TABJS(CambioFormularioEnPostback)
            End If
        End If


        ' These steps run after whichever renderer was chosen, so every style gets the timer, the
        ' calculation button and the control-name link.
        Me.AddTimerRebuildControl()
        Me.AddBtnEjecutarResultadoCalculo()
        Me.pFormulario.IdentificadorControlFormulario = Me.NombreControl

    End Sub

#End Region

End Class
