' Builds a form's web layout as a vertical stack of panels, one per catalog tab that is not ruled
' out. Each panel gets an optional link-bar header and a body made of nested divs inside the first
' view of the form's MultiView, and design elements and fields fill the innermost div while the
' running top, left and tallest extent are handed to the per-tab builders. After the loop,
' accumulated heights plus a reserved margin size the control and its inner div, the visible-tab
' state goes into a hidden field, and client calculation scripts are attached. A lightweight
' design-element control renders a titled span styled as a button or as an empty box.
Option Strict On
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports _Apunte
Imports System.Web
Imports _Comunes


Partial Public Class cControlFormulario
    Inherits Panel


    Public Delegate Sub DelCerrarVentana(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Every collection this method fills (field controls, design-element groups, the JS div map)
    ''' is recreated near the start, so calling it again replaces earlier content instead of
    ''' extending it.
    ''' </summary>
    Protected Overridable Sub Form2Web_Persiana(Optional ByVal CambioFormularioEnPostback As Boolean = False)
        ' When the form has no tabs this default item is kept, and its Ntab is what gets written
        ' to the hidden field further down.
        Dim Tabvisible As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item()
        Dim Ntabs As Integer
        Dim ArrayViews As ArrayList
        Dim AltoRamaJuego As Boolean
        Dim LInicialDiv As Integer
        Dim IControl As Integer
        Dim AltoMxRamas As Integer
        Dim coleccioncamposmx As Collection
        Dim GenericControl As Control
        Dim Ovista As Control
        Dim idmaximointerno As Integer
        Dim Tab_SoloLectura As Boolean
        Dim SoloLecturaFormulario As Boolean
        Dim AjusteMaster As Boolean
        Dim tmpCurrentView As HtmlGenericControl
        Dim tmpLinksView As HtmlGenericControl
        Dim CollectionControlesEDTab As Collection
        Dim CollectionControlesEDSubformTab As Collection
        Dim divExt As HtmlGenericControl
        Dim divExtVisible As HtmlGenericControl
        Dim divInt As HtmlGenericControl
        Dim divGeneral As HtmlGenericControl
        Dim tTabsupuestaltura As Integer

        Try

            ' When CambioMELVEMEX201606 is set, the form's calculations run before any control is
            ' built, and the same flag is passed to the client calculation setup further down.
            If CambioMELVEMEX201606 Then pFormulario.EjecucionInternaDeCalculos()

            Me.pGetFormFunction_ = GETFORM_INI

            Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)
            ' The returned maximum of columns per row is used only after the loop, to reserve
            ' ESPACIO_RESERVADO_MARGEN_RAZONABLE * (MaxColPorFila + 1) of extra height.
            Dim MaxColPorFila As Integer = EjecutarCalculosDeTabs()
            ArrayViews = New ArrayList
            coleccioncamposmx = New Collection
            Me.pControlesPararaCampos = New Collection
            Me.pTabsElemDiseno = New Collection

            Me.pControlesEDSubformularios = New Collection
            Me.pControlesEDEmbebApp = New Collection

            ' LInicialDiv and IControl are the running top and left positions handed to each tab's
            ' builders.
            LInicialDiv = Me.pAdicionalTop
            IControl = Me.pAdicionalLeft

            AltoformEstiloListacontinua = 0

            Me.Anchoform = Me.pAdicionalLeft
            IControl = Me.pAdicionalLeft


            ' The reservation is zeroed just before the branch, so both branches currently start
            ' the height at pAdicionalTop.
            EspacioReservadoParaTabs = 0
            Dim NTabVisible As Integer
            If Me.MostrarBotonDeGrabar Then
                Me.Altoform = EspacioReservadoParaTabs + Me.pAdicionalTop
                LInicialDiv = EspacioReservadoParaTabs + Me.pAdicionalTop
            Else
                Me.Altoform = Me.pAdicionalTop
                LInicialDiv = Me.pAdicionalTop
            End If

            ' Styles 8 and 7 each add their own visibility script, at most once per page because
            ' FindControl looks for the script's ID first; on Chrome a marker comment in the
            ' script text is replaced by a space.
            If pFormulario.Estilo = 8 Then
                If pPag.FindControl("ScriptVisibilidadTabJSAcUni") Is Nothing Then
                    Dim scriptvisibilidadtab As String = ScriptVisibilidadTabJSAcUni__
                    If cUtilMisc.EsChrome(Me.pPag) Then
                        scriptvisibilidadtab = scriptvisibilidadtab.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
                    End If
                    pPag.Controls.Add(cUtilMisc.fAux_Script(scriptvisibilidadtab, "ScriptVisibilidadTabJSAcUni"))
                End If

            ElseIf (pFormulario.Estilo = 7) Then
                If pPag.FindControl("ScriptVisibilidadTabJSAcMul") Is Nothing Then
                    Dim scriptvisibilidadtab As String = ScriptVisibilidadTabJSAcMul__
                    If cUtilMisc.EsChrome(Me.pPag) Then
                        scriptvisibilidadtab = scriptvisibilidadtab.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
                    End If
                    pPag.Controls.Add(cUtilMisc.fAux_Script(scriptvisibilidadtab, "ScriptVisibilidadTabJSAcMul"))
                End If
            End If

            ' Maps the zero-based tab position, as a string key, to that tab's inner div for
            ' client script.
            Me.pColeccionDeDivsParaTabJS = New Collection

            idmaximointerno = LInicialDiv

            Ntabs = pFormulario.Tabs.Count
            If pFormulario.Tabs.Count > 0 Then
                NTabVisible = 0
                ' Decides which tab starts visible; the result later goes to
                ' pEstilo_EstablecerElementoVisible and to the hidden field.
                Tabvisible = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, Me.pPag, MiCom, Me.pFormulario.Estilo)

                AltoRamaJuego = False
                For Each tab As cCatalogFormularioTab In pFormulario.Tabs
                    ' The counter rises for every tab, skipped ones included, so element IDs and
                    ' JS keys follow catalog position rather than a count of shown tabs.
                    NTabVisible = NTabVisible + 1
                    ' Reset for each tab so that one tab's read-only outcome does not carry over
                    ' to the next.
                    Tab_SoloLectura = False
                    AjusteMaster = True
                    SoloLecturaFormulario = Me.pSoloLectura
                    CollectionControlesEDTab = tab.ContieneUnElementoExpandible_
                    CollectionControlesEDSubformTab = New Collection
                    AltoMxRamas = 0
                    tmpCurrentView = New HtmlGenericControl("div")
                    tmpLinksView = New HtmlGenericControl

                    Dim EsTabPosibleOculto As Boolean = False
                    Evaluar_Calculo_del_tab(tab, NTabVisible, Tabvisible, Tab_SoloLectura, SoloLecturaFormulario, Ntabs, EsTabPosibleOculto)
                    ' A tab flagged as possibly hidden gets no divs, no design-element collections
                    ' and no entry in the JS map.
                    If EsTabPosibleOculto Then
                    Else
                        ' Every tab is added to view 0, so the MultiView holds a single view used
                        ' as a vertical stack of panels.
                        Ovista = MultiViewformulario.Views(0)
                        GenericControl = MultiViewformulario.Views(0)

                        ' AjusteMaster is set to True on each pass, so only a read-only tab loses
                        ' its link-bar header.
                        If Not (Tab_SoloLectura) And AjusteMaster Then

                            divExtVisible = New HtmlGenericControl("div")
                            ' The ID joins the control name with the 1-based tab position, keeping
                            ' it distinct per control instance and per tab.
                            divExtVisible.ID = "CAMPOFORM_DIVREFERENCIAALTO_AC_" + Me.NombreControl + "_" + NTabVisible.ToString()


                            Dim divextvisiblecontent As New HtmlGenericControl("div")
                            Dim divextvisiblecontentExt As New HtmlGenericControl("div")

                            Dim divcontentLinks As New HtmlGenericControl("div")


                            divcontentLinks.ID = "CAMPOFORM_ACTB_" & tab.Id & "_" & Me.NombreControl

                            divextvisiblecontentExt.Controls.Add(divcontentLinks)
                            divextvisiblecontent.Controls.Add(divextvisiblecontentExt)
                            divExtVisible.Controls.Add(divextvisiblecontent)

                            Ovista.Controls.Add(divExtVisible)

                            divExtVisible.Attributes("class") = " PWFondoFormularioExt "
                            divextvisiblecontent.Attributes("class") = " PWFondoFormularioInt "
                            divextvisiblecontentExt.Attributes("class") = " PWFondoFormularioIntR "
                            divcontentLinks.Attributes("class") = " PWFondoFormularioIntA "

                            ' Height and min-height both use DEFAULTPERSIANAHEIGHT, giving the
                            ' header a fixed size whatever the link bar holds.
                            divExtVisible.Style("height") = DEFAULTPERSIANAHEIGHT.ToString & "px"

                            divExtVisible.Style("min-height") = DEFAULTPERSIANAHEIGHT.ToString & "px"

                            ' The bar receives the zero-based tab index; it is also kept in
                            ' ArrayViews so its width can be set to the final Anchoform once all
                            ' tabs are built.
                            tmpLinksView = DirectCast(CrearBarraLinksXTab(tab, NTabVisible - 1, LInicialDiv, Me.pAdicionalLeft, Me.pFormulario.Estilo), HtmlGenericControl)

                            ArrayViews.Add(tmpLinksView)

                            divcontentLinks.Controls.Add(tmpLinksView)

                        End If

                        ' The body nests divExt, divInt, an unnamed content div and divGeneral;
                        ' fields and design elements go into divGeneral.
                        divExt = New HtmlGenericControl("div")
                        divExt.ID = "CAMPOFORM_DIVREFERENCIAALTO_" + tab.Id + "_" + Me.NombreControl
                        Dim divextcontent As New HtmlGenericControl("div")

                        divInt = New HtmlGenericControl("div")
                        divInt.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" + Me.NombreControl + "_" + NTabVisible.ToString()


                        divGeneral = New HtmlGenericControl("div")
                        divGeneral.ID = "CAMPOFORM_TB_" + tab.Id + "_" + Me.NombreControl

                        divextcontent.Controls.Add(divGeneral)
                        divInt.Controls.Add(divextcontent)
                        divExt.Controls.Add(divInt)
                        Ovista.Controls.Add(divExt)

                        divExt.Attributes("class") = " PWFondoFormularioExt "
                        ' Styles 7 and 8 append an extra class to the outer body div on top of the
                        ' common one.
                        If Me.pFormulario.Estilo = 7 Or Me.pFormulario.Estilo = 8 Then
                            divExt.Attributes("class") += "  PWFondoFormularioExt_AuxAc "
                        End If
                        divInt.Attributes("class") = " PWFondoFormularioInt "
                        divextcontent.Attributes("class") = " PWFondoFormularioIntR "
                        divGeneral.Attributes("class") = " PWFondoFormularioIntA "
                        divExt.Attributes("XXXxXXX") = "XXXXX"

                        GenericControl = divGeneral

                        If Not (Tab_SoloLectura) Then
                            ' The Contains check avoids the exception Collection.Add throws on a
                            ' duplicate key; only editable tabs are registered.
                            If Not (Me.pColeccionDeDivsParaTabJS.Contains((NTabVisible - 1).ToString)) Then
                                Me.pColeccionDeDivsParaTabJS.Add(divInt, (NTabVisible - 1).ToString)
                            End If
                        End If

                        ' Keeps the highest starting top seen so far, then resets the form height
                        ' to the current top before this tab's content is added.
                        If LInicialDiv > AltoformEstiloListacontinua Then
                            AltoformEstiloListacontinua = LInicialDiv
                        End If
                        Me.Altoform = LInicialDiv

                        Dim CollectionControlesED As Collection
                        Dim CollectionControlesEDSubform As Collection
                        CollectionControlesED = New Collection
                        CollectionControlesEDSubform = New Collection
                        ' Both collections are keyed by tab.Id; two tabs sharing an Id make Add
                        ' throw, and the outer Catch then stops the build of the remaining tabs.
                        Me.pTabsElemDiseno.Add(CollectionControlesED, tab.Id)
                        Me.pControlesEDSubformularios.Add(CollectionControlesEDSubform, tab.Id)

                        ' The last argument splits design elements into two passes, one before and
                        ' one after the fields, so both can be positioned around them; AltoMxRamas
                        ' carries the tallest extent across all three calls.
                        Form2Web_AddElementosdisenio_Al_Tab(tab, CollectionControlesEDSubform, CollectionControlesED, GenericControl, SoloLecturaFormulario, LInicialDiv, IControl, AltoMxRamas, False)
                        Form2Web_AddCampo_Al_Tab(tab, coleccioncamposmx, CollectionControlesEDTab, CollectionControlesEDSubformTab, GenericControl, SoloLecturaFormulario, LInicialDiv, IControl, AltoMxRamas)
                        Form2Web_AddElementosdisenio_Al_Tab(tab, CollectionControlesEDSubform, CollectionControlesED, GenericControl, SoloLecturaFormulario, LInicialDiv, IControl, AltoMxRamas, True)

                        ' Example: a running total of 0 with Altoform 40 becomes 55, and the
                        ' control's height is set to 70px.
                        AltoformEstiloListacontinua = AltoformEstiloListacontinua + Me.Altoform + 15
                        Me.Style("height") = (AltoformEstiloListacontinua + 15).ToString & "px"


                        ' The outer body div takes the tallest extent plus 15, so an AltoMxRamas
                        ' of 300 gives 315px.
                        divExt.Style("height") = (AltoMxRamas + 15).ToString & "px"


                        ' Expandable fields collected for this tab get their behaviour wired here,
                        ' with divExt passed so the body's height can follow them.
                        form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(tab, CollectionControlesEDSubformTab, GenericControl, divExt, AltoMxRamas)
                    End If
                Next

                Altoform = AltoformEstiloListacontinua

                tTabsupuestaltura = ESPACIO_RESERVADO_MARGEN_RAZONABLE

                ' Example: with MaxColPorFila 2, three reserved margins are added to both the
                ' running total and Altoform.
                tTabsupuestaltura = ESPACIO_RESERVADO_MARGEN_RAZONABLE * (MaxColPorFila + 1)
                AltoformEstiloListacontinua = AltoformEstiloListacontinua + tTabsupuestaltura
                Me.Altoform = Me.Altoform + tTabsupuestaltura

                Me.Style("height") = Me.Altoform.ToString & "px"
                Me.Style("width") = Me.Anchoform.ToString & "px"
                ' The inner div mirrors the outer size so both render at the same width and
                ' height.
                Me.InnerDiv.Style("width") = Me.Style("width")
                Me.InnerDiv.Style("height") = Me.Style("height")
                pEstilo_EstablecerElementoVisible(Tabvisible)
            End If

            ' ArrayViews stays empty when there are no tabs or no editable tabs, and then this
            ' loop does nothing.
            For Each htmlg As HtmlGenericControl In ArrayViews
                htmlg.Style("width") = Me.Anchoform.ToString & "px"
            Next

            Form2Web_Aniadir_funcionalidad_calculos_(CambioMELVEMEX201606)


            If Me.MultiViewformulario.Views.Count > 0 Then
                Me.MultiViewformulario.ActiveViewIndex = 0
                ' Style 7 stores the full text form of the visible-tab item instead of only its
                ' tab number.
                Me.HiddenINFO_TabVisible.Value = Tabvisible.Ntab.ToString
                If (pFormulario.Estilo = 7) Then Me.HiddenINFO_TabVisible.Value = Tabvisible.ToString
            End If

            ' The handler is attached to PreRender, so it runs before rendering on every request
            ' that builds the form.
            AddHandler Me.PreRender, AddressOf Me.EnElunload


            Me.InnerFormularioRDiv.Controls.Add(pScriptSParaCalculosAjax())

            MarcarLosTabsConErrores()

        Catch ex As Exception
            ' Any failure is logged and alerted against the page body; controls already added stay
            ' in place.
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "Form2Web[" & Me.NombreFormulario & "]", pPag, "MyBody")
        End Try

    End Sub

    '------------


End Class


''' <summary>
''' Stands in for a design element by showing its title and type in a span, either as a button-like
''' label or as an empty box.
''' </summary>
Public Class cControlElementoDisenoFalso
    Inherits cControlElementoDiseno

    ''' <summary>
    ''' Backing value for pMinsize; it stays 100 unless set through the property.
    ''' </summary>
    Protected MINSIZE As Integer = 100

    ''' <summary>
    ''' The constructor always overwrites this default according to the element type.
    ''' </summary>
    Protected TIPO As eTipoControl = cControlElementoDisenoFalso.eTipoControl.Cajavacia

    ''' <summary>
    ''' Overloads hides base members of the same name instead of overriding them.
    ''' </summary>
    Public Overloads Property pMinsize As Integer
        Get
            pMinsize = MINSIZE
        End Get
        Set(ByVal value As Integer)
            MINSIZE = value
        End Set
    End Property

    Public Overloads Property pTipo As eTipoControl
        Get
            pTipo = TIPO
        End Get
        Set(ByVal value As eTipoControl)
            TIPO = value
        End Set
    End Property

    Public ReadOnly Property pTitulo As String
        Get
            ' Example: an element titled "Total" yields "Total(" followed by its type enum name
            ' and ")".
            pTitulo = ElementoDiseno.Titulo & "(" & ElementoDiseno.TipoElementoDiseno.ToString() & ")"
        End Get
    End Property

    Protected span As HtmlGenericControl = New HtmlGenericControl("span")
    Protected Titulo As String = String.Empty

    Public Sub New(ByRef Pag As Page, ByVal aED As _Apunte.cCatalogFormularioElementoDiseno, ByVal CampoContenedor As cControlCampo, ByVal idtab As String)
        MyBase.New(Pag)
        ' The placeholder is always created in responsive mode; only Control_LabelInfo elements
        ' become a label, and any other type becomes an empty box.
        Me.pModoCreacion = eModoCreacionControl.Responsive

        If aED.TipoElementoDiseno = cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Control_LabelInfo Then
            TIPO = cControlElementoDisenoFalso.eTipoControl.Label
        Else
            TIPO = cControlElementoDisenoFalso.eTipoControl.Cajavacia
        End If
        Me.CampoContenedor = CampoContenedor
        Me.IdTab = idtab
    End Sub
    ''' <summary>
    ''' CreateControls is called with only True, so that value lands in its SoloLectura parameter
    ''' and positions keep their defaults; the label is then created with empty text.
    ''' ViewState-related exceptions are dropped silently, others get context added.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        Try
            Me.CreateControls(True)
            Me.pTopBase = TopBase
            Me.pLeftBase = LeftBase
            Ctrl.Controls.Add(Me.span)
            Me.fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, "")
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoDisenoFalso.AddControls[" & Titulo & "]")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Height applies to every design element except label-info, and is off when no element is
    ''' attached.
    ''' </summary>
    Public ReadOnly Property UsarHeight As Boolean
        Get
            If Me.ElementoDiseno Is Nothing Then
                UsarHeight = False
            Else
                Select Case Me.ElementoDiseno.TipoElementoDiseno
                    Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.Control_LabelInfo
                        UsarHeight = False
                    Case Else
                        UsarHeight = True
                End Select
            End If


        End Get
    End Property

    ''' <summary>
    ''' Safe to run more than once for the span's children, which are cleared before the title is
    ''' added again.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        Try
            If (Me.span Is Nothing) Then
                Me.span = New HtmlGenericControl("span")
            End If
            Me.span.Style.Remove("display")
            ' The ID embeds the control type's name, and it is written back to the element so
            ' client calculation script can locate this span.
            Me.span.ID = "DisElement_" & TIPO.ToString & "_" & Me.NombreControl
            Me.ElementoDiseno.AjaxJSInfoNombreControl = Me.span.ID


            ' Without clearing, each call would add another title span.
            Me.span.Controls.Clear()

            Dim spanHijo As New HtmlGenericControl("span")
            spanHijo.InnerText = Me.pTitulo
            Me.span.Controls.Add(spanHijo)
            'uso un span  asi xq los compoentes visibles pueden ser mas complejos que el propio label
            'ejemplo: papelera, cuenta pwimer espacio de  fichero, numero icon, contro de hora, etcetc
            If Me.TIPO = eTipoControl.Label Then
                ' ElementoDiseno is cast to cCatalogComponentePlan here; any other type throws and
                ' the Catch below adds context to the exception. A true "disabled_sl" advanced
                ' property adds the disabled button class.
                Me.span.Attributes("class") += " btn btn-default PWButton  " + CType(IIf(CType(Me.ElementoDiseno, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("disabled_sl", False), " PWButtonDisabled ", String.Empty), String)
            Else
                Me.span.Attributes("class") += " PWCaja "
            End If
            ' A non-null CssClass_Actual on the element replaces everything composed above;
            ' otherwise the composed classes stay, and because they are appended with +=, repeated
            ' calls accumulate them.
            Me.span.Attributes("class") = CType(IIf(_Comunes.cUtilCadena.IsNotNull(Me.ElementoDiseno.CssClass_Actual), Me.ElementoDiseno.CssClass_Actual, Me.span.Attributes("class")), String)

            If Me.UsarHeight Then
                ' Only min-height is set, so the box can still grow with its content.
                Me.span.Style("min-height") = Me.ControlHeight & "px"
            End If

            Me.pVisible = True
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoDisenoFalso.CreateControls[" & Titulo & "]")
        End Try
    End Sub
    Public Enum eTipoControl
        Label = 1
        Cajavacia = 2
    End Enum
End Class
