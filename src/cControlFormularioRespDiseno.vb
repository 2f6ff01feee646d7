' Renders a catalog form as an editable, design-mode HTML layout. Each tab becomes a nested set of
' divs inside `MultiViewformulario.Views(0)`, and `ConstructorRecursivo` walks the tab's ordered
' elements, sending blocks, design elements and fields to `AniadirBloque`, `AniadirElementodiseno`
' and `AniadirCampo`. Those three share a `cNcol` column counter and a pair of "current target"
' containers. When the counter is empty or there is no target, `InsertNewRow` opens a "row" div
' and redirects later siblings into it; otherwise an overflow first inserts a clearfix and the div
' joins the current row. Every rendered div is then tagged by `HabilitarModoDiseno` with
' identifying attributes and click, drag and drop handlers. `Form2Web_TABJS` does not create the
' MultiView it writes into, so `MultiViewformulario` must already hold a view when it runs.
Option Explicit On

Imports _Apunte
Imports _Comunes
Imports _PWResources
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls

Imports _UtilCr
Imports System.Web.UI.HtmlControls
Imports _INVOX

''' <summary>
''' Design-time form control: fields come from `cControlCampoFalsoDiseno` forced to read-only, and
''' design elements from `cControlElementoDisenoFalso`, so the layout can be shown and rearranged in
''' the browser.
''' </summary>
Public Class cControlFormularioRespDiseno
    Inherits cControlFormulario

    ''' <summary>
    ''' Reads the inner markup of `InnerFormularioRDiv`, the outer responsive wrapper that
    ''' `Form2Web_Lista` rebuilds around `InnerFormularioADiv`.
    ''' </summary>
    Public ReadOnly Property HTML As String
        Get
            Dim Valor As String = Me.InnerFormularioRDiv.InnerHtml
            Return Valor
        End Get
    End Property

    ''' <summary>
    ''' Passes the page, the catalog form and the hidden-control reference unchanged to the base
    ''' constructor; this class keeps no extra constructor state.
    ''' </summary>
    Sub New(ByRef aPage As System.Web.UI.Page, ByRef aFormulario As cCatalogFormulario, ByVal aRef2HiddencontrolTouch As System.Web.UI.Control)
        MyBase.New(aPage, aFormulario, aRef2HiddencontrolTouch)
    End Sub

    Public Overrides Sub ConstruirControl(Optional ByVal SoloLectura As Boolean = False, Optional ByVal AdicionalTop As Integer = 0, Optional ByVal AdicionalLeft As Integer = 0, Optional ByVal CambioFormularioEnPostback As Boolean = False, Optional ByVal EsUnaReconstruccionDelControl As Boolean = False)
        MyBase.ConstruirControl(SoloLectura, AdicionalTop, AdicionalLeft, CambioFormularioEnPostback, EsUnaReconstruccionDelControl)
    End Sub


    ''' <summary>
    ''' Always renders through the tab-JS path, whatever style the form declares, then widens both
    ''' inner containers to 100% so the responsive column classes size against the full available
    ''' width.
    ''' </summary>
    Protected Overloads Overrides Sub Form2Web(Optional ByVal CambioFormularioEnPostback As Boolean = False)

        Form2Web_TABJS(CambioFormularioEnPostback)
        Me.InnerDiv.Style("width") = "100%"
        Me.InnerFormularioADiv.Style("width") = "100%"
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so nothing is added to the inner div at this point.
    ''' </summary>
    Protected Overrides Sub IdentificarEsteformulario(ByVal InnerDivcontrol As System.Web.UI.HtmlControls.HtmlGenericControl)

    End Sub

    ''' <summary>
    ''' Walks `TabOBloque.ControlesOrdenados` in order and dispatches each element by type.
    ''' `bloques`, `campos` and `Eds` are ByRef running totals shared by the whole recursion for one
    ''' tab. `aVControl2AddControls` is ByVal here, so a new target chosen at this level only
    ''' affects later siblings at this level. Each element is wrapped in its own Try, so one failing
    ''' element is logged and the rest still render.
    ''' </summary>
    Protected Sub ConstructorRecursivo(ByVal TabOBloque As cCatalogFormularioBloque _
                                       , ByRef ControlBloquecontenedor As cControlBloque _
                                       , ByRef bloques As Integer _
                                       , ByRef campos As Integer _
                                       , ByRef Eds As Integer _
                                       , ByRef ContadorNcols As cNcol _
                                       , ByVal aVControl2AddControls As System.Web.UI.Control, ByVal aVControl2AddRows As System.Web.UI.Control _
                                       , ByRef ElemDisXTab As Collection _
                                       , ByVal CamposFormularioExpandibles As Collection, ByVal ControlesCamposformularioExpandibles As Collection)



        ' One-based position passed as the element's order. It is incremented before anything can
        ' fail, so an element keeps its position even when an earlier one threw; for example, the
        ' third element gets order 3 even if the second raised.
        Dim cont_elem As Integer = 0
        For Each Elemento In TabOBloque.ControlesOrdenados
            Try


                cont_elem += 1
                Dim ElementoId As String = Elemento.ToString
                If TypeOf Elemento Is cCatalogFormularioBloque Then
                    bloques = bloques + 1
                    ' `bloques` is incremented before the call, so the first block of the whole
                    ' tab arrives with `nbloques` 1, which is the case `AniadirBloque` marks as
                    ' "principal".
                    Dim ControlBloqueHijo As cControlBloque = AniadirBloque(CType(Elemento, cCatalogFormularioBloque), TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows, ContadorNcols, bloques, cont_elem)
                    ' The child block gets its own empty counter, so its first child always opens
                    ' a fresh row inside the block instead of continuing the parent's columns.
                    Dim ContadorNcolsHijo As New cNcol
                    ' `AniadirBloque` receives the target ByVal, so a row it creates is not handed
                    ' back. The last row recorded in the container block's `MisDivRows` is picked
                    ' up instead, and later siblings at this level continue in it.
                    If ControlBloquecontenedor IsNot Nothing Then
                        If ControlBloquecontenedor.MisDivRows.Count > 0 Then
                            Dim row As Control = ControlBloquecontenedor.MisDivRows(ControlBloquecontenedor.MisDivRows.Count - 1)
                            If row IsNot Nothing Then aVControl2AddControls = row
                        End If
                    End If
                    ' Recurses with `Nothing` as the control target and the child's `MyDiv` as the
                    ' row parent, so every child element lands inside the block's own rows. If
                    ' `AniadirBloque` returned `Nothing`, reading `MyDiv` raises here and the
                    ' Catch below logs it.
                    ConstructorRecursivo(CType(Elemento, cCatalogFormularioBloque), ControlBloqueHijo, bloques, campos, Eds, ContadorNcolsHijo, Nothing, ControlBloqueHijo.MyDiv, ElemDisXTab, CamposFormularioExpandibles, ControlesCamposformularioExpandibles)
                ElseIf TypeOf Elemento Is cCatalogFormularioElementoDiseno Then
                    Eds = Eds + 1
                    ' The returned control is the row or container that received the element; it
                    ' becomes the target for the next sibling. A `Nothing` result keeps the
                    ' previous target.
                    Dim tmp As Control = AniadirElementodiseno(CType(Elemento, cCatalogFormularioElementoDiseno), TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows _
                                                              , True, ElemDisXTab, Nothing, ContadorNcols, cont_elem)
                    If tmp IsNot Nothing Then aVControl2AddControls = tmp

                ElseIf TypeOf Elemento Is cCatalogProcesoCampo Then
                    campos = campos + 1
                    ' Same placement contract as design elements: the returned container, usually
                    ' the row just used, is where the next sibling goes.
                    Dim tmpCampo As Control = AniadirCampo(CType(Elemento, cCatalogProcesoCampo), TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows _
                                                            , CamposFormularioExpandibles, ControlesCamposformularioExpandibles, ContadorNcols, cont_elem)
                    If tmpCampo IsNot Nothing Then aVControl2AddControls = tmpCampo
                End If
            Catch ex As Exception
                ' Logs the exception and raises an alert tagged with the form name, then the loop
                ' continues with the next element.
                cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "ConstructorRecursivo[" & NombreFormulario & "]", pPag, "MyBody")
            End Try

        Next

        ' When there is no owning tab, or it is the hidden tab with Id "-1", the form-level design
        ' elements that have no tab assigned are also rendered here, after the ordered elements.
        If TabOBloque.MiTab Is Nothing OrElse DirectCast(TabOBloque.MiTab, cCatalogFormularioTab).Id = "-1" Then

            For Each Elementodiseno As cCatalogFormularioElementoDiseno In pFormulario._ElementosDiseno
                If cUtilCadena.IsNull(Elementodiseno.IdFormularioTab) Then
                    Eds = Eds + 1

                    ' An IMAGEN element with `DLDatos` equal to 0 is skipped; any other type, or
                    ' an image with a nonzero `DLDatos`, is rendered. `cont_elem` is not advanced
                    ' in this loop, so every element added here gets the same order: after five
                    ' ordered elements, each one receives 5.
                    If Elementodiseno.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.IMAGEN And Elementodiseno.DLDatos = 0 Then
                        'Nada
                    Else
                        Dim Elem_Html As Control = AniadirElementodiseno(Elementodiseno, TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows _
                                                                             , True, ElemDisXTab, Nothing, ContadorNcols, cont_elem)
                        If Elem_Html IsNot Nothing Then aVControl2AddControls = Elem_Html

                    End If

                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Builds one panel per tab inside the first view of `MultiViewformulario`. The nesting is
    ''' DivDeLinea &gt; DivAux &gt; DivMoAux &gt; DivR; DivR holds the tab's anchor, its link bar
    ''' and its content. Each DivR is registered in `pColeccionDeDivsParaTabJS` under its zero-based
    ''' index, and the panel chosen by `GetFListaTabs` is made visible at the end.
    ''' </summary>
    Protected Overrides Sub Form2Web_TABJS(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        ' Without a catalog form there is nothing to render, so no container is touched.
        If pFormulario Is Nothing Then Exit Sub

        Dim InfoTab_activo As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        Try
            'Indicamos que comienza la contrucción de html con FORM2WEB para asignarles un Id unico a los DIV que se crean
            pGetFormFunction_ = GETFORM_INI

            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)

            Dim BarraLinksArrayListChildControl As New ArrayList
            ' Fresh keyed collections are created for each render, because `Collection.Add` throws
            ' when a key already exists and the same field names and tab Ids are added again.
            pControlesPararaCampos = New Collection
            pTabsElemDiseno = New Collection
            Dim IniciolineaHorizontal As Integer = pAdicionalLeft
            Anchoform = pAdicionalLeft

            ' Maps the zero-based tab index, as a string key ("0", "1", ...), to that tab's
            ' content div.
            pColeccionDeDivsParaTabJS = New Collection
            ' A form with no tabs gets no panels from this method, and the hidden tab below is not
            ' added either.
            If pFormulario.Tabs.Count > 0 Then

                Dim cont_tabs As Integer = 0

                InfoTab_activo = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, cCatalogFormulario.eEstiloTabs.S_TABSJS)

                'Aniadimos un Tab temporal con los campos que no estan asociados a ningun tab
                'NOTA. Este tab no es visible, el objeto no se guarda en memoria asi que podemos hacerlo asi
                Dim Tmp_tab As cCatalogFormularioTab = CrearTabParaCamposSinTAB(MiCom)
                ' The hidden tab (Id -1) is removed if a previous render left it, then appended,
                ' so it always sits after every real tab. With three real tabs, `Tabs.Count`
                ' becomes 4 and the hidden tab gets index 3; `CrearBarraLinksXTab` counts it too.
                If pFormulario.Tabs.Contains(Tmp_tab.Id) Then pFormulario.Tabs.Remove(Tmp_tab.Id)
                pFormulario.Tabs.Add(Tmp_tab, Tmp_tab.Id)

                ' The visibility script is looked up by ID and added only once, so rebuilding the
                ' panels does not duplicate it.
                If InnerDiv.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
                    InnerDiv.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
                End If
                For Each Tab As cCatalogFormularioTab In pFormulario.Tabs
                    ' Orden is overwritten with the zero-based loop position, the same numbering
                    ' used in the panel IDs and by the tab links built in `CrearBarraLinksXTab`.
                    Tab.Orden = cont_tabs
                    cont_tabs += 1
                    'Obtenemos los campos que son expandibles y que se deben ver en el TAB
                    'Estos control se deben recuperar como expandibles y rotarlos para que sean controles de lectura o escritura 
                    Dim CamposFormularioExpandibles As Collection = Tab.ContieneUnElementoExpandible_
                    Dim ControlesCamposformularioExpandibles As New Collection

                    'Cada TAB es una pestaña de la barra inferior

                    'Según el modo de renderizar añadimos 30 al toop del contenedor del TAB, para que no se sobrepongan los elementos en vista responsive'
                    Dim PositionTop As Integer = CInt(IIf(CType(Tab, cCatalogFormularioElementoGenerico).Id = -1, 30, 0))

                    'Elegimos la linea que servira para aniadir la fila, y creamos un div que la contendra 
                    Dim DivDeLinea As New HtmlGenericControl("div")

                    'Si el tab tiene un codigo distinto de 0
                    'almacenamos el flujo para poder crearlo segun el modo click
                    Dim curr_obj As Control = Nothing

                    Dim li_Click As New HtmlGenericControl
                    'Añadimos el contenedor del tab 
                    curr_obj = MultiViewformulario.Views(0)

                    'Si estamos en modo rederizacion reponsive renderizamos un DIV extra para poder introducir el campo tamaño
                    DivDeLinea = New HtmlGenericControl("div")
                    ' The outer div ID embeds the tab Id and the control name, so panels of
                    ' different tabs in the same control get different IDs.
                    Dim idcontrol As String = "CAMPOFORM_DIVREFERENCIAALTO_" & CType(Tab, cCatalogFormularioElementoGenerico).Id & "_" & NombreControl
                    DivDeLinea.ID = idcontrol


                    'Añadimos un div extra para que contenga los controles que el usuario no asociado a un tab
                    Dim DivAux As New HtmlGenericControl("div")
                    Dim DivMoAux As New HtmlGenericControl("div")
                    Dim DivR As New HtmlGenericControl("div")
                    ' `cont_tabs` has already been incremented, so DivAux uses one-based numbering
                    ' (first tab gives "_1"), while DivR below uses `cont_tabs - 1` (first tab
                    ' gives "_TB_0").
                    Dim idcontrolAux As String = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & (cont_tabs).ToString
                    DivAux.ID = idcontrolAux

                    Dim idcontrol_ As String = "CAMPOFORM_TB_" & CType(Tab, cCatalogFormularioElementoGenerico).Id & "_" & NombreControl
                    DivR.ID = idcontrol_
                    ' Builds the chain DivDeLinea > DivAux > DivMoAux > DivR and attaches it to
                    ' the view; all later content goes into DivR.
                    DivMoAux.Controls.Add(DivR)
                    DivAux.Controls.Add(DivMoAux)
                    DivDeLinea.Controls.Add(DivAux)
                    curr_obj.Controls.Add(DivDeLinea)

                    DivDeLinea.Style("width") = "100%"
                    DivAux.Style("width") = "100%"
                    DivMoAux.Style("width") = "100%"
                    ' Only this tab-JS path pushes the panel content down by 70px;
                    ' `Form2Web_Lista` leaves the margin unset.
                    DivMoAux.Style("margin-top") = "70px"
                    DivR.Style("width") = "100%"


                    curr_obj = DivR
                    ' Replaces DivR's ID with "INNDERDIVTAB_<NombreControl>_TB_<index>". The tab
                    ' links pass exactly this prefix and an index to `ScriptVisibilidadTabJS`, so
                    ' the two formats must stay in step.
                    curr_obj.ID = "INNDERDIVTAB_" & Me.NombreControl & "_TB_" & (cont_tabs - 1).ToString

                    'Añadimos el anchor con la posicion 
                    curr_obj.Controls.Add(ConstruirAnchorTipoLista(cont_tabs - 1, 0))

                    'aniadimos el flujo para el modo click
                    li_Click = CrearBarraLinksXTab(Tab, cont_tabs - 1, 0, pAdicionalLeft, cCatalogFormulario.eEstiloTabs.S_TABSJS)
                    BarraLinksArrayListChildControl.Add(li_Click)
                    'Añadimos el boton Anterior Siguiente
                    curr_obj.Controls.Add(li_Click)

                    'Coleccion que usarenmos para mapera los objetos que componen la ventana visual de un tab
                    pColeccionDeDivsParaTabJS.Add(curr_obj, CType(cont_tabs - 1, String))

                    'Creamos la colección que almacena los controles que pertenecen al TAB, para añadirlos a pTabsControlesXtab
                    Dim ColDiseno As New Collection

                    ' `ColDiseno` collects the design-element controls of this tab through
                    ' `ElemDisXTab` and is stored in `pTabsElemDiseno` under the tab Id.
                    pTabsElemDiseno.Add(ColDiseno, CType(Tab, cCatalogFormularioElementoGenerico).Id)


                    Dim Bloques As Integer = 0
                    Dim campos = 0
                    Dim Eds As Integer = 0
                    Dim ContadorNcolsPadre As New cNcol
                    ' Top-level call: no container block, an empty counter, and DivR as both the
                    ' control target and the row parent. Because the counter starts empty, the
                    ' tab's first element opens a new row in DivR.
                    ConstructorRecursivo(Tab, Nothing, Bloques, campos, Eds, ContadorNcolsPadre, curr_obj, curr_obj, ColDiseno, CamposFormularioExpandibles, ControlesCamposformularioExpandibles)


                Next


                ' Runs only after every panel exists, because it selects the visible one among all
                ' the panels just built.
                pEstilo_TabsJS_EstablecerElementoVisible_(InfoTab_activo.Ntab)


            End If

        Catch ex As Exception
            ' Any exception stops the remaining tabs and is logged with this method's tag.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Dis_Form2Web_TABSJS[" & NombreFormulario & "]", pPag, "MyBody")
        End Try
    End Sub

    ''' <summary>
    ''' List-style rendering. It resets `InnerFormularioRDiv` so that it holds only
    ''' `InnerFormularioADiv`, creates a MultiView with a single active view, and stacks one panel
    ''' per tab inside that view. Only the S_LISTACONTINUA style adds an anchor and a link bar per
    ''' tab. Unlike the tab-JS path, no hidden tab is appended to `pFormulario.Tabs` here.
    ''' </summary>
    Protected Overloads Overrides Sub Form2Web_Lista(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        If pFormulario Is Nothing Then Exit Sub
        Dim InfoTab_activo As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item
        Try

            'Indicamos que comienza la contrucción de html con FORM2WEB para asignarles un Id unico a los DIV que se crean
            pGetFormFunction_ = GETFORM_INI

            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)

            Me.CssClass = Me.CssClass & " PWFondoFormularioResponsive "

            ' Clearing both containers and re-adding ADiv makes it the only child of RDiv, which
            ' discards the output of any earlier render.
            InnerFormularioADiv.Controls.Clear()
            InnerFormularioRDiv.Controls.Clear()
            InnerFormularioRDiv.Controls.Add(InnerFormularioADiv)

            Dim BarraLinksArrayListChildControl As New ArrayList

            Me.Style.Item("width") = "100%"
            InnerFormularioRDiv.Style("width") = "100%"

            ' A single view with `ActiveViewIndex` 0 means every tab panel is rendered together;
            ' the tab-JS path later writes into this same `Views(0)`.
            MultiViewformulario = New System.Web.UI.WebControls.MultiView
            MultiViewformulario.ID = "DIS_CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl

            Dim NumTabs As Integer = pFormulario.Tabs.Count
            Dim View As New View
            View.ID = "FORM_VIEWTAB_" & NombreControl
            MultiViewformulario.Views.Add(View)
            MultiViewformulario.ActiveViewIndex = 0
            Try
                InnerFormularioADiv.Controls.Add(MultiViewformulario)
            Catch ex As Exception
                InnerFormularioADiv.Controls.Add(MultiViewformulario)
            End Try

            pControlesPararaCampos = New Collection
            pTabsElemDiseno = New Collection
            Dim IniciolineaHorizontal As Integer = pAdicionalTop
            Dim PosicionLeft = pAdicionalLeft
            'Variable que almacenara la longuitud maxima de labels en modo lista
            Me.AltoformEstiloListacontinua = 0

            ' Only the S_LISTA style sets the reserved tab space to 0; other styles keep the
            ' current value.
            If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.S_LISTA Then EspacioReservadoParaTabs = 0

            'La barra de botones al final del tab la dibujaremos segun lo necesitemos
            MostrarBotonDeGrabar = False
            MostrarBotonDeBorrar = False
            MostrarBotonDeAniadir = False

            Dim iTabVisible = pFormulario.Tabs.Count


            Dim cont_tabs As Integer = 0


            If pFormulario.Tabs.Count > 0 Then

                cont_tabs = 0

                InfoTab_activo = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, pFormulario.Estilo)


                Dim ActualizarOptionTabEscogidoEnController As Boolean = False

                ' Items are read as the generic type and cast to `cCatalogFormularioTab` below; a
                ' non-tab entry would raise there, and the outer Catch would end the render.
                For Each Tab As cCatalogFormularioElementoGenerico In pFormulario.Tabs
                    ' Incremented first, so the container IDs built below use one-based numbering,
                    ' while the anchor and the link bar receive the zero-based `cont_tabs - 1`.
                    cont_tabs += 1

                    'Obtenemos los campos que son expandibles y que se deben ver en el TAB
                    'Estos control se deben recuperar como expandibles y rotarlos para que sean controles de lectura o escritura 
                    Dim CamposFormularioExpandibles As Collection = CType(Tab, cCatalogFormularioTab).ContieneUnElementoExpandible_
                    Dim ControlesCamposformularioExpandibles As New Collection

                    'Cada TAB es una pestaña de la barra inferior
                    Dim PositionTop As Integer = pAdicionalTop
                    Dim PositionLeft As Integer = pAdicionalLeft

                    'Si el tab tiene un codigo distinto de 0
                    'almacenamos el flujo para poder crearlo segun el modo lista
                    Dim ElModAsCcurr_obj As Control

                    'Elegimos la linea que servira para aniadir la fila, y creamos un div que la contendra 
                    Dim DivDeLinea As New HtmlGenericControl("div")
                    Dim curr_obj As Control

                    'Añadimos el contenedor del tab 
                    ElModAsCcurr_obj = MultiViewformulario.Views(0)

                    'Si estamos en modo rederizacion reponsive renderizamos un DIV extra para poder introducir el campo tamaño
                    DivDeLinea = New HtmlGenericControl("div")
                    ' "DIS_" prefixed IDs differ from the "CAMPOFORM_" IDs of the tab-JS path, so
                    ' panels built by the two methods never share an ID.
                    Dim str_tmp = "DIS_CAMPOFORM_DIVEREFERENCIAALTO_" & CType(Tab, cCatalogFormularioElementoGenerico).Id & "_" & NombreControl
                    DivDeLinea.ID = str_tmp


                    'Añadimos un div extra en modo lista para que contenga los controles que el usuario no asociado a un tab
                    Dim DivAux As New HtmlGenericControl("div")
                    Dim DivMoAux As New HtmlGenericControl("div")
                    Dim DivR As New HtmlGenericControl("div")
                    Dim idcontrolAux As String = "DIS_CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & (cont_tabs).ToString
                    DivAux.ID = idcontrolAux


                    Dim idcontrol_ As String = "DIS_CAMPOFORM_TB_" & CType(Tab, cCatalogFormularioElementoGenerico).Id & "_" & NombreControl
                    DivR.ID = idcontrol_
                    DivMoAux.Controls.Add(DivR)
                    DivAux.Controls.Add(DivMoAux)
                    DivDeLinea.Controls.Add(DivAux)

                    ElModAsCcurr_obj.Controls.Add(DivDeLinea)

                    'Tornamos a cambiar el estilo
                    DivDeLinea.Style("width") = "100%"
                    DivAux.Style("width") = "100%"
                    DivMoAux.Style("width") = "100%"
                    DivR.Style("width") = "100%"


                    curr_obj = DivR

                    'Fusiono estos botones con el boton flotante
                    If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.S_LISTACONTINUA Then
                        'Si tiene mas de un tab el formulario aniado el anchor para desplazarse mas tarde
                        curr_obj.Controls.Add(ConstruirAnchorTipoLista(cont_tabs - 1, Altoform))

                        'aniadimos el flujo para el modo lista
                        Dim li_Lista As HtmlControl = CrearBarraLinksXTab(Tab, cont_tabs - 1, PositionTop, PositionLeft, pFormulario.Estilo)
                        BarraLinksArrayListChildControl.Add(li_Lista)
                        curr_obj.Controls.Add(li_Lista)
                    End If

                    'Aunque no funcione aun la lista continua necesitamos saber el alto del form para ajustar el formulario

                    If PositionTop > Me.AltoformEstiloListacontinua Then Me.AltoformEstiloListacontinua = PositionTop
                    Altoform = PositionTop


                    'Creamos la colección que almacena los controles que pertenecen al TAB, para añadirlos a pTabsControlesXtab
                    Dim ColDiseno As New Collection

                    ' Keyed by tab Id, the same key scheme as the tab-JS path.
                    pTabsElemDiseno.Add(ColDiseno, CType(Tab, cCatalogFormularioElementoGenerico).Id)

                    Dim Bloques As Integer = 0
                    Dim campos = 0
                    Dim Eds As Integer = 0
                    Dim ContadorNcolsPadre As New cNcol
                    ConstructorRecursivo(Tab, Nothing, Bloques, campos, Eds, ContadorNcolsPadre, curr_obj, curr_obj, ColDiseno, CamposFormularioExpandibles, ControlesCamposformularioExpandibles)

                Next
            End If


            ' `EnElunload` runs during this control's PreRender, after the layout has been built.
            AddHandler Me.PreRender, AddressOf EnElunload

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Dis_Form2Web_Lista[" & NombreFormulario & "]", pPag, "MyBody")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a design field control, wraps it in a div carrying its responsive column class,
    ''' places the div, then binds data and design attributes. Returns the container now holding the
    ''' div, which the caller uses as the next target. A field missing from `DatosFormulario` still
    ''' gets its placed, empty div, but it is neither registered nor filled. An exception from the
    ''' inner block is logged and the target is returned; any other failure returns `Nothing`.
    ''' </summary>
    Public Function AniadirCampo(ByVal Campo As cCatalogProcesoCampo _
                                 , ByVal Bloque As cCatalogFormularioBloque _
                                 , ByVal ControlBloqueContenedor As cControlBloque _
                                 , ByRef aVControl2AddControls As System.Web.UI.Control, ByRef aVControl2AddRows As System.Web.UI.Control, ByVal CamposFormularioExpandibles As Collection, ByVal ControlesCamposformularioExpandibles As Collection, ByRef ContadorNcols As cNcol, ByVal orden As Integer) As System.Web.UI.HtmlControls.HtmlControl
        Try


            Dim NcolLg As Integer = 0
            Dim control As HtmlControl = Nothing

            If Campo Is Nothing Then
                Return Nothing
            End If

            'creamos el control
            Dim Campo_Control As New cControlCampoFalsoDiseno(pPag, Campo, Bloque.Id, CampoContenedor)

            ' The field's order is set to its one-based position in the parent block or tab.
            Campo.Orden = orden

            If Campo_Control IsNot Nothing Then
                Try



                    Dim Campodiv As New HtmlGenericControl("div")
                    Dim NcolLgtmp As Integer = Campo_Control.Ncol.NcolLg
                    Dim ncolMdtmp As Integer = Campo_Control.Ncol.NcolMd
                    Dim ncolSmtmp As Integer = Campo_Control.Ncol.NcolSm
                    Dim ncolXstmp As Integer = Campo_Control.Ncol.NcolXs

                    Campodiv.Attributes("class") = Campo_Control.Ncol.ResponsiveClass
                    ' A random suffix is appended to the field's unique name so the div ID does
                    ' not repeat when the same field is rendered again.
                    Campodiv.ID = "CNcol_" & Campo_Control.NombreControlUnico & pAuxRandomN()

                    ' Resizable fields are given the PWResizable class and an "h" attribute
                    ' holding the catalog height.
                    If Campo_Control.Cambiar_Height Then
                        Campodiv.Attributes("class") = Campodiv.Attributes("class") & " PWResizable "
                        Campodiv.Attributes("h") = CType(Campo_Control.CampoFormulario.Height, String)
                    End If

                    ' LD fields expose their sub-form name and column-form name as data-edform and
                    ' data-colform attributes.
                    If Campo_Control.CampoFormulario.Tipo(False).TipoCampo = eTipoCampoformulario.LD Then
                        Campodiv.Attributes("data-edform") = CType(Campo_Control.CampoFormulario, cCatalogProcesoCampo_Formulario).NombreFormulario
                        Campodiv.Attributes("data-colform") = CType(Campo_Control.CampoFormulario, cCatalogProcesoCampo_Formulario).NombreFormularioColumnas
                    End If


                    ' Placement rule shared by the three builders: an empty counter or no target
                    ' opens a new row through `InsertNewRow`, which also retargets
                    ' `aVControl2AddControls`. Otherwise, if `DesbordamientoNcol` reports that
                    ' this column width overflows the row, a clearfix goes in first and the div
                    ' joins the same container.
                    If ContadorNcols.isNull Or aVControl2AddControls Is Nothing Then
                        InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, Campodiv)
                    Else
                        If ContadorNcols.DesbordamientoNcol(Campo_Control.Ncol) Then
                            aVControl2AddControls.Controls.Add(InsertarClearFix(ContadorNcols, Campo_Control.Ncol))
                        End If
                        'Si el control cabe
                        aVControl2AddControls.Controls.Add(Campodiv)
                    End If
                    ' The counter is advanced for all four breakpoints after every placement,
                    ' including the new-row case.
                    ContadorNcols.Incrementa(NcolLgtmp, ncolMdtmp, ncolSmtmp, ncolXstmp)

                    'SoloLectura: no deberia existir ningun DatoProceso asociado al campo, en todo caso seria un Dato Predeterminado
                    Dim NombreCampo = Campo.Nombre
                    ' The early return happens after the div is placed and the counter is
                    ' advanced, so a field without data still occupies its columns but stays empty
                    ' and is left out of `ControlesPararaCampos`.
                    If pFormulario.DatosFormulario.Contains(Campo.Nombre) Then
                        Campo_Control.DatoProceso = pFormulario.DatosFormulario.Item(Campo.Nombre)
                    Else
                        'Si no existe no lo aniadimos
                        Return aVControl2AddControls
                    End If

                    Campo_Control.MiControlFormularioContenedor = Me
                    ' Design rendering never allows editing, whatever the field's own settings.
                    Campo_Control.ForzarSiempreSoloLectura = True

                    CType(Campo_Control, cControlCampo).AddControls_ParaResponsive(Campodiv, True, True, True)

                    ' Keyed by field name. A second field with the same name makes
                    ' `Collection.Add` throw; the inner Catch then logs the error and returns the
                    ' target, leaving the div in place.
                    ControlesPararaCampos.Add(Campo_Control, Campo.Nombre)

                    'Colección de control actualizado 
                    'Necesitamos esta colección para sincroniza
                    If CamposFormularioExpandibles.Contains(Campo.Nombre) Then
                        If Not ControlesCamposformularioExpandibles.Contains(Campo.Nombre) Then
                            ControlesCamposformularioExpandibles.Add(Campo_Control, Campo.Nombre)
                        End If
                    End If


                    'Senializar el modo dieno activo
                    HabilitarModoDiseno(Campodiv, Campo_Control.MiFormulario, Campo_Control.CampoFormulario.ColumnName, Campo_Control.Ncol, 1, Campo.Orden, True)


                Catch ex As Exception
                    ' This path logs the error and keeps building from the same target; the outer
                    ' Catch below returns `Nothing` without logging.
                    cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web[" & NombreFormulario & "][" & Campo_Control.NombreControl & "]", pPag, "Mybody")
                    Return aVControl2AddControls
                End Try


            End If

            Return aVControl2AddControls
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of `AniadirCampo` for design elements. It places the element's div by the same
    ''' row and clearfix rule and marks it with design type 2, keyed by the element Id. It registers
    ''' the control in `ElemDisXTab` and through `ControlesPararaElementosDisenio_ADD`. Returns the
    ''' container that received the div, or `Nothing` on an exception.
    ''' </summary>
    Public Function AniadirElementodiseno(ByVal Elem As cCatalogFormularioElementoDiseno _
                                          , ByVal Bloque As cCatalogFormularioBloque _
                                          , ByVal ControlBloqueContenedor As cControlBloque _
                                          , ByRef aVControl2AddControls As System.Web.UI.Control, ByRef aVControl2AddRows As System.Web.UI.Control _
                                          , ByVal ind_TabSoloLectura As Boolean, ByRef ElemDisXTab As Collection, ByRef EDSubformulariosXTab As Collection, ByRef ContadorNcols As cNcol, ByVal orden As Integer) As System.Web.UI.HtmlControls.HtmlControl
        Try


            Dim Ediseno As cControlElementoDisenoFalso = New cControlElementoDisenoFalso(Me.Page, Elem, CampoContenedor, Bloque.Id)

            If Ediseno Is Nothing Or Elem Is Nothing Then Return aVControl2AddControls
            Ediseno.MiControlFormularioContenedor = Me
            Ediseno.ElementoDiseno = Elem
            Dim Elem_Html As HtmlControl = Nothing
            ' The element's order is set to its position in the parent; form-level elements added
            ' at the end of `ConstructorRecursivo` all share the last position.
            Ediseno.ElementoDiseno.Orden = orden


            Dim ElementoDisenoMyDiv As New HtmlGenericControl("div")
            Dim NcolLgtmp As Integer = Ediseno.Ncol.NcolLg
            Dim ncolMdtmp As Integer = Ediseno.Ncol.NcolMd
            Dim ncolSmtmp As Integer = Ediseno.Ncol.NcolSm
            Dim ncolXstmp As Integer = Ediseno.Ncol.NcolXs

            ElementoDisenoMyDiv.Attributes("class") = ElementoDisenoMyDiv.Attributes("class") & Ediseno.Ncol.ResponsiveClass
            ElementoDisenoMyDiv.ID = "ENcol_" & Ediseno.NombreControlUnico & pAuxRandomN()

            ' With `UsarHeight`, the div gets a fixed inline height in pixels taken from
            ' `ControlHeight`; a value of 120 gives "120px". The "h" attribute stores the catalog
            ' height, and PWResizable is added.
            If Ediseno.UsarHeight Then
                ElementoDisenoMyDiv.Style("height") = ElementoDisenoMyDiv.Style("height") & CType(Ediseno.ControlHeight, String) & "px"
                ElementoDisenoMyDiv.Attributes("h") = CType(Ediseno.ElementoDiseno.Height, String)
                ElementoDisenoMyDiv.Attributes("class") = ElementoDisenoMyDiv.Attributes("class") & " PWResizable "
            End If

            If ContadorNcols.isNull Or aVControl2AddControls Is Nothing Then
                InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, ElementoDisenoMyDiv)
            Else
                If ContadorNcols.DesbordamientoNcol(Elem.NCol) Then
                    aVControl2AddControls.Controls.Add(InsertarClearFix(ContadorNcols, Elem.NCol))
                End If
                'Si el control cabe
                aVControl2AddControls.Controls.Add(ElementoDisenoMyDiv)
            End If
            ContadorNcols.Incrementa(NcolLgtmp, ncolMdtmp, ncolSmtmp, ncolXstmp)

            ' `IdTab` is set to the Id of the parent passed in as `Bloque`, which is the tab
            ' itself for top-level elements.
            Ediseno.IdTab = Bloque.Id
            CType(Ediseno, cControlElementoDisenoFalso).AddControls_ParaResponsive(ElementoDisenoMyDiv, True, True, True)


            ' Elements whose Id is already in the tab's collection are not added again, so a
            ' duplicate Id never raises here.
            If Not ElemDisXTab.Contains(Elem.Id) Then
                ElemDisXTab.Add(Ediseno, CType(Elem, cCatalogFormularioElementoGenerico).Id)
            End If

            ' Type 2 marks a design element; `nbctrl` is the element Id, and design elements are
            ' always draggable.
            HabilitarModoDiseno(ElementoDisenoMyDiv, Ediseno.MiFormulario, Ediseno.ElementoDiseno.Id, Ediseno.Ncol, 2, Elem.Orden, True)

            ControlesPararaElementosDisenio_ADD(Ediseno)

            Return aVControl2AddControls

        Catch ex As Exception

            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Builds a `cControlBloque` for a block, places its `MyDiv` by the shared row and clearfix
    ''' rule, and marks it as design type 3. The returned control's `MyDiv` is where
    ''' `ConstructorRecursivo` puts the block's children. `aVControl2AddControls` is ByVal, so a row
    ''' opened here is only visible to the caller through the container's `MisDivRows`. Any
    ''' exception returns `Nothing`.
    ''' </summary>
    Protected Function AniadirBloque(ByVal Bloque As cCatalogFormularioBloque _
                                     , ByVal BloqueOTabContenedor As cCatalogFormularioBloque _
                                     , ByVal ControlBloqueContenedor As cControlBloque _
                                     , ByVal aVControl2AddControls As System.Web.UI.Control, ByVal aVControl2AddRows As System.Web.UI.Control _
                                     , ByRef contadorNcols As cNcol, ByVal nbloques As Integer, ByVal orden As Integer) As cControlBloque
        Try
            Dim BloquedivMyDiv As New HtmlGenericControl("div")

            Dim ControlBloque As New cControlBloque(Me.Page)
            ControlBloque.IdTab = BloqueOTabContenedor.Id

            ControlBloque.MiControlFormularioContenedor = Me
            ControlBloque.Bloque = Bloque
            ControlBloque.AddControls_ParaResponsive(aVControl2AddControls, False, False, True)

            ' An existing min-height has "!important" appended with no space, so "200px" becomes
            ' "200px!important"; an empty value is left untouched.
            If cUtilCadena.IsNotNull(ControlBloque.MyDiv.Style("min-height")) Then
                ControlBloque.MyDiv.Style("min-height") = ControlBloque.MyDiv.Style("min-height") & "!important"
            End If

            ' The block's order is set to its one-based position inside its parent.
            ControlBloque.Bloque.ChangeOrder(orden)
            Dim NcolLg As Integer = Bloque.ncol.NcolLg
            Dim ncolMd As Integer = Bloque.ncol.NcolMd
            Dim ncolSm As Integer = Bloque.ncol.NcolSm
            Dim ncolXs As Integer = Bloque.ncol.NcolXs

            'Añadimos la clase principal al primer bloque del formulario cuando hay mas de 1 bloque 
            'Esta clase sirve para asegurar el tamaño completo del bloque si se añaden mas bloques hijos por diseño
            If nbloques = 1 Then
                ControlBloque.MyDiv.Attributes("class") = ControlBloque.MyDiv.Attributes("class") & " principal "
                ControlBloque.MyDiv.Attributes("idtab") = ControlBloque.IdTab.ToString
            End If

            ControlBloque.MyDiv.Attributes("class") = ControlBloque.MyDiv.Attributes("class") & Bloque.ncol.ResponsiveClass()
            ControlBloque.MyDiv.ID = "BNcol_" & Bloque.Id & pAuxRandomN()
            If contadorNcols.isNull Or aVControl2AddControls Is Nothing Then
                InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, ControlBloque.MyDiv)
            Else
                If contadorNcols.DesbordamientoNcol(Bloque.ncol) Then
                    aVControl2AddControls.Controls.Add(InsertarClearFix(contadorNcols, Bloque.ncol))
                End If
                'Si el control cabe
                aVControl2AddControls.Controls.Add(ControlBloque.MyDiv)
            End If

            contadorNcols.Incrementa(NcolLg, ncolMd, ncolSm, ncolXs)

            'Ciertas instrucciones son gestionadas por el ControlFormularioRespDiseno
            'En este caso si nbloques > 1 significa que el formulario tiene bloques hijos de diseno
            'Si no solo hay un bloque principal o nada
            HabilitarModoDiseno(ControlBloque.MyDiv, ControlBloque.MiFormulario, ControlBloque.Bloque.Id, ControlBloque.Ncol, 3, Bloque.Orden, nbloques > 1)

            Return ControlBloque

        Catch ex As Exception

            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Marks a div for the browser-side designer. It adds the PWDISENO class and identifying
    ''' attributes, and sets a click handler that calls `ShowResponsiveOptions` with the form name,
    ''' control name, record Id and type, then calls `Resizable()`. The handler stops propagation so
    ''' a click on a nested div does not also fire on its parents. Each argument is wrapped by
    ''' `Str2JavascriptParametro` with single quotes. Callers in this file pass type 1 for fields, 2
    ''' for design elements and 3 for blocks.
    ''' </summary>
    Protected Overridable Sub HabilitarModoDiseno(ByRef Mydiv As HtmlGenericControl, ByVal form As cCatalogFormulario, ByVal nbctrl As String, ByVal Ncols As cNcol, ByVal type As Integer, ByVal orden As Integer, ByVal draggable As Boolean)
        'Este elemento sirve para que se se identificado por el programa
        Mydiv.Attributes("class") = Mydiv.Attributes("class") & " PWDISENO "
        Mydiv.Attributes("nbform") = form.Nombre
        Mydiv.Attributes("idform") = form.IdRegistroDatos
        Mydiv.Attributes("nbctrl") = nbctrl
        Mydiv.Attributes("orden") = CStr(orden)
        Mydiv.Attributes("Responsive") = CStr(Formulario.Responsive_Status)
        Mydiv.Attributes("draggable") = draggable.ToString.ToLower
        Mydiv.Attributes("onclick") = "javascript:ShowResponsiveOptions(this," & cUtilCadena.Str2JavascriptParametro(form.Nombre, "'") & "," &
                cUtilCadena.Str2JavascriptParametro(nbctrl, "'") & "," &
                cUtilCadena.Str2JavascriptParametro(form.IdRegistroDatos, "'") & "," &
                cUtilCadena.Str2JavascriptParametro(CType(type, String), "'") & ");" &
                " Resizable(); " &
                "event.stopPropagation();"


        ' Only draggable divs can start a drag, but every div, the first block included, accepts
        ' dragover, dragleave and drop.
        If draggable Then Mydiv.Attributes("ondragstart") = "javascript:dragElement(event,this);"
        Mydiv.Attributes("ondragover") = "javascript:allowDropElement(event,this);"
        Mydiv.Attributes("ondragleave") = "javascript:EraseCssDragDrop(this); event.stopPropagation();"
        ' For blocks, setting `InnerText` replaces any existing children of the div with the
        ' encoded block Id; the children that `ConstructorRecursivo` adds afterwards follow that
        ' text.
        If type = 3 Then Mydiv.InnerText = nbctrl
        Mydiv.Attributes("ondrop") = "javascript:dropAction(event,this, " & cUtilCadena.Str2JavascriptParametro(form.Nombre, "'") & "," & cUtilCadena.Str2JavascriptParametro(nbctrl, "'") & "," & cUtilCadena.Str2JavascriptParametro(form.IdRegistroDatos, "'") & "," & cUtilCadena.Str2JavascriptParametro(CType(type, String), "'") & "); "

    End Sub

    ''' <summary>
    ''' Takes the hash code of a new GUID string and replaces the minus sign with "X", so a negative
    ''' hash such as -123 becomes "_X123" and stays usable inside a control ID.
    ''' </summary>
    Private Function pAuxRandomN() As String
        'Genera un identificador de control único para las tabulaciones del diseñador 
        Return "_" & Guid.NewGuid.ToString.GetHashCode.ToString.Replace("-", "X")
    End Function

    ''' <summary>
    ''' Opens a new row div, puts `Mydiv` in it and appends the row to `aVControl2AddRows`. Inside a
    ''' block, the row gets a one-based sequence in its ID and is recorded in `MisDivRows`: a block
    ''' with Id 7 that already has two rows produces "row_Bloque7_N_3_...". Outside a block the row
    ''' gets no ID and is not recorded.
    ''' </summary>
    Private Sub InsertNewRow(ByVal ControlBloquecontenedor As cControlBloque, ByVal Bloque As cCatalogFormularioBloque, ByRef aVControl2AddControls As System.Web.UI.Control, ByRef aVControl2AddRows As System.Web.UI.Control, ByVal Mydiv As HtmlGenericControl)
        Dim Divrow As New HtmlGenericControl("div")
        Divrow.Attributes("class") = "row"
        If ControlBloquecontenedor IsNot Nothing Then
            Divrow.ID = "row_Bloque" & Bloque.Id & "_N_" & CType(ControlBloquecontenedor.MisDivRows.Count + 1, String) & pAuxRandomN()
            ControlBloquecontenedor.MisDivRows.Add(Divrow)
        End If

        ' `aVControl2AddRows` must be set, since the row is always appended to it.
        aVControl2AddRows.Controls.Add(Divrow)
        Divrow.Controls.Add(Mydiv)

        'Marca importante puede hcer que cambie el ordern 
        aVControl2AddControls = Divrow

    End Sub


    ''' <summary>
    ''' Builds the tab bar for one panel: a container div from `pCrearDivContenedorDelTab` holding a
    ''' "nav nav-tabs" list with one item per entry of `pFormulario.Tabs`. The item at index `Num`
    ''' is drawn active; the others get click scripts that switch the visible panel and notify the
    ''' server side. Each item is also recorded in `pControlesDeLosTabs`, `NombreTab2NumOrden` is
    ''' rebuilt, and `PosicionTop` grows by 60 when the bar has content.
    ''' </summary>
    Protected Function CrearBarraLinksXTab(ByVal aFormTab As cCatalogFormularioTab, ByVal Num As Integer, ByRef PosicionTop As Integer, ByVal PositionLeft As Integer, ByVal Estilo As cCatalogFormulario.eEstiloTabs) As HtmlControl

        Dim mydiv As HtmlGenericControl = Me.pCrearDivContenedorDelTab(PosicionTop)

        If pFormulario Is Nothing Then Return mydiv

        Try


            'Querremos que el DIV tenga también los valores minimos
            'Para que se adapte a la construcción de formularios responsive
            'Importante min-width!
            'De manera que su valor sea igual al valores con los que se renderiza 
            'El formulario. 
            'De manera que el valor del min-width siempre sea el más grande, el del principio
            'o el del responsive
            mydiv.Style("width") = "100%"
            ' The minimum width is the estimated tab width plus the left offset, and it is always
            ' written in pixels.
            mydiv.Style("min-width") = (EstimarAnchoMinimoDelTab() + PositionLeft).ToString & "px"

            Dim AnchoTabsbarrainferiror As Integer = 0

            Dim hayTAB As Boolean = False
            Dim hayNOTAB As Boolean = False

            If pSoloLectura Or Not Me.CampoContenedor Is Nothing Then
                AnchoTabsbarrainferiror = CInt(Math.Truncate(100 / IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1)))
            Else
                AnchoTabsbarrainferiror = CInt(Math.Truncate(100 / (IIf(pFormulario.Tabs.Count > 0, pFormulario.Tabs.Count, 1) + 1)))
            End If

            'Colocamos las divisiones obligatorias para mantener las del módiulo vientdo en los formularios dinamicos
            Dim BarraInferiorDIV_del_Tab_Aras As New HtmlGenericControl("div")
            Dim Tabs_y_Botones_UL_AccionDelFormulario As New HtmlGenericControl("ul")
            Dim UL_OpcionesFormulario As New HtmlGenericControl("ul")

            BarraInferiorDIV_del_Tab_Aras.Attributes("class") = " PWformulario_menu "
            BarraInferiorDIV_del_Tab_Aras.Attributes("class") = BarraInferiorDIV_del_Tab_Aras.Attributes("class") & IIf(ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive, " PWResponsive", " PWPA")

            BarraInferiorDIV_del_Tab_Aras.ID = "TablaTabsFormulario_" & Num.ToString & "_" & NombreControl

            Tabs_y_Botones_UL_AccionDelFormulario.Attributes("class") = " nav nav-tabs "
            ' `numtabs` holds the last zero-based index. On the tab-JS path the hidden tab is
            ' counted, so three real tabs give "3".
            Tabs_y_Botones_UL_AccionDelFormulario.Attributes("numtabs") = CStr(pFormulario.Tabs.Count - 1)

            UL_OpcionesFormulario.Attributes("class") = " PWcabecera_toolbar "
            UL_OpcionesFormulario.Style("display") = "inline"


            Dim cont_tabs As Integer = 0
            Dim NumTabs As Integer = pFormulario.Tabs.Count

            If NumTabs >= 1 Then

                ' Recreated on every call, so it only reflects the most recently built bar.
                NombreTab2NumOrden = New Collection

                Dim lispace = 0

                For Each Tab As cCatalogFormularioTab In pFormulario.Tabs
                    Tab.Orden = cont_tabs
                    Dim Ind_Tabinvisible As Boolean = False

                    'Creamos el encabezado de la tabulación con los botones de control
                    'Barra visible debajo de datos generales
                    Dim liTab As New HtmlGenericControl("li")
                    Dim Atab As New HtmlAnchor
                    liTab.Controls.Add(Atab)
                    Atab.HRef = String.Empty

                    Dim ControlesAVerCuandoSeElijeORenderizaElTab_EnNormal As ArrayList = Nothing

                    ' `pControlesDeLosTabs` is not reset here. Each call adds one list item per
                    ' tab, so after rendering N panels, each tab's list holds N items.
                    If pControlesDeLosTabs.Contains(Tab.Id) Then
                        ControlesAVerCuandoSeElijeORenderizaElTab_EnNormal = pControlesDeLosTabs.Item(Tab.Id)
                    Else
                        ControlesAVerCuandoSeElijeORenderizaElTab_EnNormal = New ArrayList
                        pControlesDeLosTabs.Add(ControlesAVerCuandoSeElijeORenderizaElTab_EnNormal, Tab.Id)
                    End If

                    ControlesAVerCuandoSeElijeORenderizaElTab_EnNormal.Add(liTab)

                    ' Tabs without a title show their Id between "#" signs; the hidden tab shows
                    ' its fixed title "#Elementos no visibles#".
                    Dim TextoAVer As String = IIf(cUtilCadena.IsNull(Tab.Titulo_), "#" & Tab.Id.ToString & "#", Tab.Titulo_)

                    If cont_tabs = Num Then

                        Dim cName As String = " active PWformulario_menu_btn_pushed "

                        liTab.Attributes("class") = cName
                        'Creamos el anchor y el icono

                        If Tab.Id <> -1 Then
                            Atab.Attributes("onclick") = Atab.Attributes("onclick") & " ShowPropTAB(this); "
                        End If
                        Atab.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, TextoAVer))

                    Else
                        Dim cName As String = " PWformulario_menu_btn "

                        liTab.Attributes("class") = cName
                        'Creamos el anchor y el icono

                        Atab.Attributes("onclick") = "javascript:ScriptVisibilidadTabJS('INNDERDIVTAB_" & NombreControl & "_TB_'," & cont_tabs.ToString & "," & (pFormulario.Tabs.Count - 1).ToString & ",'" & Me.HiddenINFO_TabVisible.ID & "');"

                        ' The record Id is escaped with `CambiarCaracteresEspecialesHtmlAlert`
                        ' before it is placed between quotes in the script.
                        Atab.Attributes("onclick") = Atab.Attributes("onclick") & " FORM_AJAXChanGeTaB(" & cont_tabs.ToString & ",'" & NombreControl & "','" &
                            cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(pFormulario.IdRegistroDatos) & "');"
                        Atab.Attributes("onclick") = Atab.Attributes("onclick") & " DeletePropMenuTABS();"
                        ' Dragging over an inactive tab clicks its link through jQuery, so an
                        ' element can be carried into another panel during a drag.
                        liTab.Attributes("ondragover") = "javascript:$(this).find('a').click();"
                        Atab.Controls.Add(cUtilMisc.fAuxGrupoTexto_Icono(MiCom, TextoAVer))

                    End If
                    Atab.Attributes("idtab") = Tab.Id
                    ' The hidden tab gets no order attribute, so it is not treated as a
                    ' reorderable tab.
                    If Tab.Id <> -1 Then
                        Atab.Attributes("order") = CType(cont_tabs, String)
                    End If

                    ' The normalized title is the key, and the first tab with a given normalized
                    ' title keeps the mapping; later duplicates are not added.
                    Dim ClaveTmp = cUtilCadena.NormalizarCadenaParaComparaciones(TextoAVer)


                    If Not NombreTab2NumOrden.Contains(ClaveTmp) Then
                        NombreTab2NumOrden.Add(cont_tabs, ClaveTmp)
                    End If

                    Tabs_y_Botones_UL_AccionDelFormulario.Controls.Add(liTab)
                    hayTAB = True

                    cont_tabs += 1

                Next
            Else

                'Será el tab del formulario monobloque
                Dim liTab As New HtmlGenericControl("li")
                Dim Atab As New HtmlAnchor


                liTab.Controls.Add(Atab)
                Atab.HRef = "#"
                If MostrarTituloTabUnico And Num = 0 Then
                    Atab.InnerText = MiCom.GetWord(CType(pFormulario.Tabs.Item(1), cCatalogFormularioTab).Titulo_, Nothing)
                    If cUtilCadena.IsNull(Atab.InnerText) Then Atab.InnerText = MiCom.GetWord(pFormulario.Titulo, Nothing)
                    If cUtilCadena.IsNull(Atab.InnerText) Then
                        UL_OpcionesFormulario.Controls.Add(liTab)
                        hayNOTAB = True
                    End If
                End If
            End If

            If hayTAB Then BarraInferiorDIV_del_Tab_Aras.Controls.Add(Tabs_y_Botones_UL_AccionDelFormulario)
            If hayNOTAB Then BarraInferiorDIV_del_Tab_Aras.Controls.Add(UL_OpcionesFormulario)

            ' Only when something was added to the bar is it attached and the top position moved
            ' 60px down.
            If hayTAB Or hayNOTAB Then
                mydiv.Controls.Add(BarraInferiorDIV_del_Tab_Aras)


                PosicionTop = PosicionTop + 60

            End If

            Return mydiv

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "DIS_CrearBarraLinksModListaYTabsJS[" & NombreFormulario & "]", pPag, "MyBody")
            ' On error, the partly built bar is dropped and an empty div is returned, so the panel
            ' still receives a control.
            Return New HtmlGenericControl("div")
        End Try

    End Function


    ''' <summary>
    ''' Builds a hidden tab with Id -1, full width (12 columns) and one unnamed block. The block
    ''' collects every form field whose `idbloque` is empty or "-1", so fields that belong to no
    ''' block still appear in the design view.
    ''' </summary>
    Private Function CrearTabParaCamposSinTAB(ByVal aCom As cComunArea) As cCatalogFormularioTab
        Dim rTab As New _Apunte.cCatalogFormularioTab(aCom)
        rTab.setID = -1
        rTab.ncol = New cNcol(12)
        rTab.SetTitulo = "#Elementos no visibles#"
        rTab.MiFormulario = Formulario

        Dim BloqueSinTab As New cCatalogFormularioBloque(aCom)
        rTab.AddBloqueHijo(BloqueSinTab, False)

        For Each Campo As cCatalogProcesoCampo In Formulario.CamposFormulario
            If cUtilCadena.IsNull(Campo.idbloque) Or Campo.idbloque = "-1" Then
                BloqueSinTab.AddCampo(Campo, False)
            End If
        Next
        Return rTab
    End Function


End Class
