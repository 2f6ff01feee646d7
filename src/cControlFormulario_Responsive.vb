' Renders a catalogue form as a responsive grid of nested divs inside an ASP.NET control that
' derives from cControlFormulario. ConstruirControl rebuilds the outer frame and chooses a
' construction path from the form's tab style, and the Form2Web_* overrides build the body for
' list, script-driven tab, accordion and tree/drop-down layouts. Each builder resets the per-build
' registries, prepares a MultiView, skips tabs that Evaluar_Calculo_del_tab removes, and hands
' every other tab to ConstructorRecursivo. That walk descends through nested blocks and places
' blocks, design elements and fields through AniadirBloque, AniadirElementodiseno and
' AniadirCampo. These three share a cNcol column counter and a current cell target: each cell is
' either appended to the current target, after a clearfix when the columns overflow, or put in a
' new "row" div by InsertNewRow. HabilitarModoDiseno then adds or strips design-mode attributes
' and drag/drop handlers on each cell.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls.WebControl
Imports _Apunte
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Comunes.cUtilCadena
Imports System.Web.UI.WebControls.Image


Partial Public Class cControlFormulario_Responsive
	Inherits cControlFormulario
	''' <summary>
	''' Kinds of element passed to HabilitarModoDiseno as its type argument; the number goes as text
	''' to the client-side ShowResponsiveOptions and dropAction calls, and BLOCK also makes a block
	''' show its name in design mode and lose its drop handlers outside it.
	''' </summary>
	Enum ElementType
		CONTROL = 1
		DESIGNELEMENT = 2
		BLOCK = 3
		TAB = 4
	End Enum

	''' <summary>
	''' Hands the page, the form catalogue and the hidden touch control straight to
	''' cControlFormulario; the responsive structure is built later by ConstruirControl.
	''' </summary>
	Public Sub New(ByRef aPage As System.Web.UI.Page, ByRef aFormulario As cCatalogFormulario, ByVal aRef2HiddencontrolTouch As System.Web.UI.Control)
		MyBase.New(aPage, aFormulario, aRef2HiddencontrolTouch)
	End Sub

#Region "Estilo comun"
	''' <summary>
	''' Rebuilds the outer frame from scratch: clearing Controls first discards everything a
	''' previous build put in this control, so a second call never leaves two frames.
	''' PWFondoFormulario and PWResponsive are always set, and PWDISENO is added only when the
	''' form's XML schema is in development.
	''' </summary>
	Protected Overrides Sub Inicializar_y_Construir_Controles_Marco()
		Me.Controls.Clear()
		InnerDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
		InnerDiv.ID = "InnerDiv_" & NombreControl
		InnerDiv.Attributes("class") = " PWFondoFormulario  PWResponsive"
		If pFormulario.MiEsquemaXML.Desarrollo Then
			InnerDiv.Attributes("class") &= " PWDISENO "
		End If
		InnerDiv.Style.Item("textalign") = "left"
		Me.Controls.Add(InnerDiv)
		' IdentificarEsteformulario gets InnerDiv only after InnerDiv is attached to this control.
		IdentificarEsteformulario(InnerDiv)
	End Sub

	''' <summary>
	''' Entry point for building the whole control. The read-only flag and the top/left offsets are
	''' stored first because the Form2Web_* builders read them back through pAdicionalTop and
	''' pAdicionalLeft; with no form the method stops right after storing them. Any exception is
	''' logged and shown as an alert against MyBody instead of propagating, so a failed build keeps
	''' whatever had already been added.
	''' </summary>
	Public Overrides Sub ConstruirControl(Optional SoloLectura As Boolean = False, Optional AdicionalTop As Integer = 0, Optional AdicionalLeft As Integer = 0, Optional CambioFormularioEnPostback As Boolean = False, Optional EsUnaReconstruccionDelControl As Boolean = False)

		Dim sTab As String = ""
		Try

			sTab = NombreControl
			SetSoloLectura = SoloLectura
			pAdicionalTop = AdicionalTop
			pAdicionalLeft = AdicionalLeft
			If pFormulario Is Nothing Then Exit Sub
			' The frame is rebuilt before the submit button, tab visibility and change tracking
			' are added, the styled body is built after those, and the container for modal forms
			' comes last.
			Inicializar_y_Construir_Controles_Marco()
			ConstruirBoton_Submit()

			AniadirVisibilidadTabs(EsUnaReconstruccionDelControl)
			AniadirControlDeCambios()
			' Comparison data is fetched only for forms flagged ConDiferencias; otherwise
			' Datos2Compare keeps whatever it already held.
			If pFormulario.ConDiferencias Then Datos2Compare = pFormulario.Get_DatosComparacion

			' Arbol goes to the tree builder, which also gets the reconstruction flag; Desplegable
			' and AcordionTabs share the tab builder; every other style, listaTabsLeft for
			' example, falls through to list mode.
			Select Case pFormulario.Estilo
				Case cCatalogFormulario.eEstiloTabs.Arbol
					ConstruirFormularioYArbol(CambioFormularioEnPostback, EsUnaReconstruccionDelControl)
				Case cCatalogFormulario.eEstiloTabs.Desplegable
					ConstruirFormularioYTab(CambioFormularioEnPostback)
				Case cCatalogFormulario.eEstiloTabs.AcordionTabs
					ConstruirFormularioYTab(CambioFormularioEnPostback)
				Case Else
					ConstruirFormularioModoLista(CambioFormularioEnPostback)
			End Select

			CrearControlParaPosiblesFormulariosModales()
		Catch ex As Exception

			cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "ConstruirControl[" & NombreFormulario & "]", pPag, "MyBody")
		End Try
	End Sub
#End Region
#Region "Modo Lista"
	''' <summary>
	''' List mode: every tab is rendered one after another inside the single view of a fresh
	''' MultiView, with no per-tab wrapper divs, anchors or link bars, unlike the other builders in
	''' this class.
	''' </summary>
	Protected Overrides Sub Form2Web_Lista(Optional CambioFormularioEnPostback As Boolean = False)
		If pFormulario Is Nothing Then Return


		Dim teniaCambiosdeglobales = False
		Dim InfoTabVisible As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item()
		Try
			If Me.CambioMELVEMEX201606 Then
				' Internal calculations run before anything is built and before any tab or block
				' is evaluated.
				Me.pFormulario.EjecucionInternaDeCalculos()

				' VB gives And a higher precedence than OrElse, so this reads (Not
				' EsFormularioVacio And Not CPass) OrElse Not CBoton OrElse Not CEstilo OrElse Not
				' CResto. Example: an empty form with CBoton False still yields True, and a
				' non-empty form whose four flags are all True yields False.
				teniaCambiosdeglobales = Not Me.pFormulario.EsFormularioVacio And Not Me.pFormulario.CPass OrElse Not Me.pFormulario.CBoton OrElse Not Me.pFormulario.CEstilo OrElse Not Me.pFormulario.CResto

			End If

			' Every Form2Web_* builder in this class resets pGetFormFunction_ to GETFORM_INI
			' before building.
			Me.pGetFormFunction_ = GETFORM_INI

			Me.CssClass &= " PWFondoFormularioResponsive "


			' Both inner divs are emptied and A is nested back inside R, so each rebuild starts
			' from the same two-level container;
			' Form2Web_Aux_Construir_ContenendorGeneralDelformulario does the same for the other
			' builders.
			Me.InnerFormularioRDiv.Controls.Clear()
			Me.InnerFormularioADiv.Controls.Clear()
			Me.InnerFormularioRDiv.Controls.Add(Me.InnerFormularioADiv)

			Dim ramas As New System.Collections.ArrayList
			Me.Style.Item("width") = "100%"
			Me.InnerFormularioRDiv.Style.Item("width") = "100%"

			Dim Elementosdetabs As New Collection


			' The MultiView id depends only on NombreControl, so it stays the same on every
			' rebuild of this control.
			Me.MultiViewformulario = New System.Web.UI.WebControls.MultiView()
			Me.MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl

			Dim Nelem As Integer = Me.EjecutarCalculosDeTabs()

			Dim View As View = New View()
			View.ID = "FORM_VIEWTAB_" & NombreControl
			Me.MultiViewformulario.Views.Add(View)
			Me.MultiViewformulario.ActiveViewIndex = 0

			' When EsFlagAControlCambioContenidoTripleta is set, the MultiView is still built and
			' filled but is not attached to InnerFormularioADiv.
			If Not EsFlagAControlCambioContenidoTripleta Then
				Try
					Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)

				Catch ex As Exception
					Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)
				End Try
			End If

			' The per-build registries are replaced here. pTabsElemDiseno and
			' pControlesEDSubformularios are keyed by tab Id, and a VB Collection throws on a
			' duplicate key, so two tabs sharing an Id end the build in the outer Catch.
			' ContCamposRepetidos lives for this build only and is shared by all tabs, so repeated
			' fields are counted across the whole form.
			Me.pControlesPararaCampos = New Collection()
			Dim ContCamposRepetidos As New Collection
			Me.pTabsElemDiseno = New Collection
			Me.pControlesEDSubformularios = New Collection
			Me.pControlesEDEmbebApp = New Collection


			Dim i As Integer
			Dim j As Integer

			' Podemos DISPONER de un espacio en blanco superior 
			i = Me.pAdicionalTop
			j = Me.pAdicionalLeft


			Me.AltoformEstiloListacontinua = 0


			'Ver si el primer tab debe abrirse o  son todos cerrados
			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.listaTabsLeft Then
				Me.EspacioReservadoParaTabs = 0

			End If

			'Ocupamos espacio para el párrafo que hemos definido para Save
			If Me.MostrarBotonDeGrabar Then
				' Example: EspacioReservadoParaTabs 40 and pAdicionalTop 10 give Altoform 50 and i
				' 50. For listaTabsLeft the reserved space was zeroed above, so both become 10.
				' Without the save button, i stays at the top offset and Altoform is not touched.
				Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
				i = EspacioReservadoParaTabs + Me.pAdicionalTop
			End If



			Dim totalCol As Integer = Me.pFormulario.Tabs.Count()
			'Recorremos los tabs y sus elementos
			If Me.pFormulario.Tabs.Count > 0 Then


				Dim contTabs As Integer = 0


				' InfoTabVisible is fetched once for the whole loop; its Ntab is later written to
				' the hidden field and, in tree style, selects the matching node.
				InfoTabVisible = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, Me.pFormulario.Estilo)

				Dim addCasillasdeotrosformularios As Boolean = False
				For Each TAB As cCatalogFormularioTab In Me.pFormulario.Tabs
					contTabs = contTabs + 1
					Dim NBloquesXFormulario As Collection
					Dim ContenedoresBloquesXformulario As New Collection

					Dim ContTBloques As Integer = 0
					Dim ContInsert As Integer = 0
					Dim ControlRow As New HtmlControls.HtmlGenericControl
					Dim VControl2AddControls As System.Web.UI.Control
					Dim VControl2AddRows As System.Web.UI.Control

					Dim Tabsolololectura As Boolean = Me.pSoloLectura

					Dim DivstandardContenedor As New HtmlControls.HtmlGenericControl

					Dim Tabvisible As Boolean = False
					Dim EstiloVisible As Boolean = True
					Dim EliminarTab As Boolean = False
					' EliminarTab is read straight after the evaluation. A removed tab gets no
					' registry entries and no content, but contTabs has already counted it, so the
					' tabs after it keep their position numbers.
					Evaluar_Calculo_del_tab(TAB, contTabs, InfoTabVisible, Tabvisible, Tabsolololectura, totalCol, EliminarTab)
					If EliminarTab Then Continue For

					' A list has its one view for all its tabs.
					VControl2AddControls = Me.MultiViewformulario.Views.Item(0)


					'cCatalogFormularioTab: Coleccion de Ctrls disenno y Subformularios
					Dim EDxTAb As Collection
					Dim EDSUBFORMxTAb As Collection
					EDxTAb = New Collection
					EDSUBFORMxTAb = New Collection
					' Each kept tab gets its own design-element and subform collections, which
					' AniadirElementodiseno fills during the walk below.
					Me.pTabsElemDiseno.Add(EDxTAb, TAB.Id)
					Me.pControlesEDSubformularios.Add(EDSUBFORMxTAb, TAB.Id)


					Dim totalCamposFormularioExpandibles As New Collection
					Dim Controlescampos As Collection

					Dim bloques As Integer = 0
					Dim campos As Integer = 0
					Dim Eds As Integer = 0
					Dim ContadorNcols = 0



					Dim contNcols As New cNcol


					' The walk starts with no container block and a fresh column counter, and the
					' single view is both the cell target and the row target, so the top-level
					' rows of every tab land in the same view in tab order.
					Me.ConstructorRecursivo(TAB, Nothing, bloques, campos, Eds, contNcols, VControl2AddControls, VControl2AddControls, Tabsolololectura, EDxTAb, EDSUBFORMxTAb, ContCamposRepetidos,
											 TAB.ContieneUnElementoExpandible_, totalCamposFormularioExpandibles)


					NBloquesXFormulario = Nothing
					Dim htmltab As Integer = 1

				Next

				' Runs once after all tabs are built, using the visibility info fetched before the
				' loop.
				Me.pEstilo_EstablecerElementoVisible(InfoTabVisible)

			End If


			' The calculations wiring receives the negation of the flag that decided at the start
			' whether EjecucionInternaDeCalculos ran.
			Me.Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)


			If Me.MultiViewformulario.Views.Count > 0 Then
				' The list shows its one view; the hidden field takes the visible tab number, so it
				' carries it back on the next postback.
				Me.MultiViewformulario.ActiveViewIndex = 0
				Dim TabActual As String = HiddenINFO_TabVisible.Value
				' TabActual holds the posted-back value from before it is replaced here with
				' InfoTabVisible.Ntab.
				Me.HiddenINFO_TabVisible.Value = InfoTabVisible.Ntab.ToString
				If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Arbol Then

					If Me.pArbol IsNot Nothing AndAlso pArbol.Nodes IsNot Nothing Then
						' Only top-level tree nodes are compared, by their Value text against
						' Ntab: for example, Ntab 2 selects the node whose Value is "2". No other
						' node's Selected state is changed.
						For Each nodo As System.Web.UI.WebControls.TreeNode In pArbol.Nodes
							If nodo.Value = InfoTabVisible.Ntab.ToString Then
								nodo.Selected = True
							End If
						Next
					End If

				End If
			End If

			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Arbol Then
				Me.CargarBotoneraEnFormularioconArbol()
			End If
			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.listaTabsLeft Then
				MostrarIndicadorREquerido()
			End If


			Me.pScriptSParaCalculosAjax()
			' EnElunload runs later, at this control's PreRender, after the whole build has
			' finished.
			AddHandler Me.PreRender, AddressOf Me.EnElunload

			' The AJAX calculation script is appended last to InnerFormularioRDiv, after the
			' content container.
			Me.InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)

			' Tabs are marked for errors only once every tab and field exists.
			MarcarLosTabsConErrores()

			Exit Sub
		Catch ex As Exception
			cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web_Lista[" & NombreFormulario & "]", pPag)

		Finally
			' Runs even after an exception. When global changes were detected, the control is made
			' editable again; otherwise SetSoloLectura keeps the value it had.
			If teniaCambiosdeglobales Then
				'Si se ven cambiar las propiedades globales de Mètodo de pago, Botones o estilo hay que refrescar el formulario
				Me.SetSoloLectura = False

			End If
		End Try
	End Sub
#End Region

#Region "Modo Tabs"
	''' <summary>
	''' Tab mode driven by client script: one view holds every tab, each wrapped as DivNavegadorTab
	''' &gt; DivTabsDivs &gt; DivContenedorContenido &gt; DivContFinal. The content divs are
	''' registered in pColeccionDeDivsParaTabJS, and the visible one is set at the end from its
	''' position number.
	''' </summary>
	Protected Overrides Sub Form2Web_TABJS(Optional CambioFormularioEnPostback As Boolean = False)
		If pFormulario Is Nothing Then Return
		Dim InfoTabVisible As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item()
		Dim teniaCambiosdeglobales = False
		Try
			If Me.CambioMELVEMEX201606 Then
				Me.pFormulario.EjecucionInternaDeCalculos()
				teniaCambiosdeglobales = Not Me.pFormulario.EsFormularioVacio And Not Me.pFormulario.CPass OrElse Not Me.pFormulario.CBoton OrElse Not Me.pFormulario.CEstilo OrElse Not Me.pFormulario.CResto
			End If

			Me.pGetFormFunction_ = GETFORM_INI
			' True asks the shared container setup for a single view, which this method then fills
			' with every tab.
			Me.Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)


			Dim Nelem As Integer = Me.EjecutarCalculosDeTabs()

			Dim ramas As New System.Collections.ArrayList
			Me.Style.Item("width") = "100%"
			Me.InnerFormularioRDiv.Style.Item("width") = "100%"
			Dim Elementosdetabs As New Collection

			If Not EsFlagAControlCambioContenidoTripleta Then
				Try
					Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)

				Catch ex As Exception
					Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)
				End Try
			End If

			Me.pControlesPararaCampos = New Collection()
			Dim ContCamposRepetidos As New Collection
			Me.pTabsElemDiseno = New Collection
			Me.pControlesEDSubformularios = New Collection
			Me.pControlesEDEmbebApp = New Collection

			' Podemos DISPONER de un espacio en blanco superior 
			Dim j As Integer = Me.pAdicionalLeft


			'Añadimos el espacio resevado para los tabs y su boto grupo de acciones
			'Ocupamos espacio para el párrafo que hemos definido para Save
			Me.Anchoform = Me.pAdicionalLeft
			j = Me.pAdicionalLeft
			'Recorremos los tabs y sus elementos
			pColeccionDeDivsParaTabJS = New Collection
			Dim totalCol As Integer = Me.pFormulario.Tabs.Count()
			If Me.pFormulario.Tabs.Count > 0 Then
				Dim contTabs As Integer = 0

				InfoTabVisible = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, Me.pFormulario.Estilo)
				' The visibility script is registered at most once per page, checked by its
				' control id, so several form controls on one page share a single copy.
				If pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing Then
					pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
				End If

				Dim addCasillasdeotrosformularios As Boolean = True
				For Each TAB As cCatalogFormularioTab In Me.pFormulario.Tabs

					contTabs = contTabs + 1
					Dim Tabsolololectura As Boolean = Me.pSoloLectura

					Dim Tabvisible As Boolean = False
					Dim EstiloVisible As Boolean = True

					Dim EliminarTab As Boolean = False
					Evaluar_Calculo_del_tab(TAB, contTabs, InfoTabVisible, Tabvisible, Tabsolololectura, totalCol, EliminarTab)
					If EliminarTab Then Continue For
					' Añadir el tab formulario
					'Las variables basicas del tab
					Dim NBloquesXFormulario As Collection
					' Muchos Bloques tienen varias CATFORMULARIOELEMENTODISENO que va a usar los ncols para repartirse
					Dim NCTRLXBLOQUEBARRAS As Collection
					Dim ContenedoresBloquesXformulario As New Collection 'Relacionado con ncol para que cada clearfix pertenezca a un bloque

					Dim ContTBloques As Integer = 0
					Dim ContInsert As Integer = 0
					Dim ControlRow As New HtmlControls.HtmlGenericControl
					Dim VControl2AddControls As System.Web.UI.Control
					Dim VControl2AddRows As System.Web.UI.Control


					Dim DivstandardContenedor As New HtmlControls.HtmlGenericControl

					Dim BarraLinks As New HtmlControls.HtmlGenericControl
					'Hay al menos un tab así que lo añadimos
					VControl2AddControls = Me.MultiViewformulario.Views.Item(0)

					'Añadimos el tab
					Dim DivNavegadorTab As New HtmlControls.HtmlGenericControl("div")
					DivNavegadorTab = New HtmlControls.HtmlGenericControl("div")

					'################## ID PARA RESPONSIV 
					DivNavegadorTab.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & TAB.Id & "_" & Me.NombreControl

					' The ids combine the tab Id and NombreControl: tab Id 7 on control F gives
					' CAMPOFORM_DIVREFERENCIAALTO_7_F and CAMPOFORM_TB_7_F, while DivTabsDivs uses
					' the 1-based position, for example CAMPOFORM_DIVRREFERENCIA_AC_F_3 for the
					' third tab.
					Dim DivTabsDivs As New HtmlControls.HtmlGenericControl("div")
					Dim DivContenedorContenido As New HtmlControls.HtmlGenericControl("div")
					Dim DivContFinal As New HtmlControls.HtmlGenericControl("div")
					'Este es el Elemento que contien el <a> y el DIV contenido del tamb
					DivTabsDivs.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & contTabs.ToString
					'Este es el DIV contenido.
					'Todos los elementos de un tabs se añaden al DIV con ID CAMPOFORM_TB_
					DivContFinal.ID = "CAMPOFORM_TB_" & TAB.Id & "_" & Me.NombreControl

					' The nesting is built from the inside out and attached to the view, and then
					' all four divs are stretched to full width.
					DivContenedorContenido.Controls.Add(DivContFinal)
					DivTabsDivs.Controls.Add(DivContenedorContenido)

					DivNavegadorTab.Controls.Add(DivTabsDivs)
					VControl2AddControls.Controls.Add(DivNavegadorTab)

					DivNavegadorTab.Style.Item("width") = "100%"
					DivTabsDivs.Style.Item("width") = "100%"
					DivContenedorContenido.Style.Item("width") = "100%"
					DivContFinal.Style.Item("width") = "100%"
					DivNavegadorTab.Attributes("XXXxXXX") = "XXXXX"



					' From here on, the tab's content div rather than the view receives the
					' anchor, the link bar and every cell.
					VControl2AddControls = DivContFinal
					Dim indifadd As Boolean

					If EliminarTab = False Then

						' This replaces the CAMPOFORM_TB_ id set above on the same div with
						' INNDERDIVTAB_ plus the zero-based position: the tab in first position on
						' control F ends up as INNDERDIVTAB_F_TB_0.
						VControl2AddControls.ID = "INNDERDIVTAB_" & NombreControl & "_TB_" & (contTabs - 1).ToString
						VControl2AddControls.Controls.Add(ConstruirAnchorTipoLista(contTabs - 1, 0))

						' The anchor and the link bar use the zero-based position and a top of 0;
						' the bar is also kept in the ramas list.
						BarraLinks = Me.CrearBarraLinksXTab(TAB, (contTabs - 1), 0, Me.pAdicionalLeft, pFormulario.Estilo)
						ramas.Add(BarraLinks)
						VControl2AddControls.Controls.Add(BarraLinks)

						' The content div itself is registered, keyed by its zero-based position
						' converted to text ("0", "1", ...); the accordion and tree builders
						' register the DivTabsDivs wrapper instead.
						Me.pColeccionDeDivsParaTabJS.Add(VControl2AddControls, contTabs - 1)

					End If

					indifadd = EliminarTab
					'Cargamos los bloques de cada tab.
					'Las variables basicas del tab>
					Dim EDxTAb As Collection
					Dim EDSUBFORMxTAb As Collection
					EDxTAb = New Collection
					EDSUBFORMxTAb = New Collection
					Me.pTabsElemDiseno.Add(EDxTAb, TAB.Id)
					Me.pControlesEDSubformularios.Add(EDSUBFORMxTAb, TAB.Id)


					Dim totalCamposFormularioExpandibles As New Collection
					Dim Controlescampos As Collection

					Dim bloques As Integer = 0
					Dim campos As Integer = 0
					Dim Eds As Integer = 0

					Dim ContadorNcols = 0


					Dim contNcols As New cNcol
					' Same walk as in list mode, but the cells go into this tab's content div, so
					' each tab's rows stay inside its own container.
					Me.ConstructorRecursivo(TAB, Nothing, bloques, campos, Eds, contNcols, VControl2AddControls, VControl2AddControls, Tabsolololectura, EDxTAb, EDSUBFORMxTAb,
											ContCamposRepetidos, TAB.ContieneUnElementoExpandible_, totalCamposFormularioExpandibles)

					' Añadimos el conjunto ControlesCamposformularioExpandibles con respecto del tab al objeto pControlesCamposformularioExpandibles
					Dim htmltab As Integer = 1

					'#################################################################################################################
					'###################################   AÑADIMOS LA FUNCIONALIDAD ###########################################################
					'#################################################################################################################

					If Not EliminarTab Then

						' Expandable-field behaviour is wired per tab from the controls that
						' AniadirCampo collected in totalCamposFormularioExpandibles during the
						' walk.
						Me.form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(TAB, totalCamposFormularioExpandibles, VControl2AddControls, DivNavegadorTab, Altoform)

					End If
				Next

				' Only the visible tab's position number is passed here, whereas the other
				' builders pass the whole InfoTabVisible item.
				pEstilo_TabsJS_EstablecerElementoVisible_(InfoTabVisible.Ntab)

			End If
			Me.Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)
			Me.pScriptSParaCalculosAjax()
			AddHandler Me.PreRender, AddressOf Me.EnElunload
			Me.InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)
			MarcarLosTabsConErrores()

		Catch ex As Exception
			cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web[" & NombreFormulario & "]", pPag)
		Finally
			'Si se ven cambiar las propiedades globales de Mètodo de pago, Botones o estilo hay que refrescar el formulario
			Me.SetSoloLectura = teniaCambiosdeglobales
		End Try
	End Sub
#End Region

	''' <summary>
	''' Adds nothing to the base behaviour.
	''' </summary>
	Protected Overrides Sub Form2Web(Optional ByVal CambioFormularioEnPostback As Boolean = False)

		MyBase.Form2Web(CambioFormularioEnPostback)
	End Sub

	''' <summary>
	''' Shared container setup for the tab, accordion and tree builders: it empties and re-nests
	''' both inner divs and creates a new MultiView. With MultiviewUnico the MultiView gets one
	''' view, which is made active; otherwise it gets one view per tab, with ids ending in the tab
	''' Id and no active index set here. In both cases the MultiView is attached to
	''' InnerFormularioADiv at the end.
	''' </summary>
	Protected Overrides Sub Form2Web_Aux_Construir_ContenendorGeneralDelformulario(ByVal MultiviewUnico As Boolean)
		Me.InnerFormularioRDiv.Controls.Clear()
		Me.InnerFormularioADiv.Controls.Clear()
		Me.InnerFormularioRDiv.Controls.Add(Me.InnerFormularioADiv)
		Me.MultiViewformulario = New System.Web.UI.WebControls.MultiView()
		Me.MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl
		Me.Style.Item("width") = "100%"
		Me.InnerFormularioRDiv.Style.Item("width") = "100%"
		Me.MultiViewformulario = New System.Web.UI.WebControls.MultiView()
		Me.MultiViewformulario.ID = "CAMPOFORM_DIVFORM_MULTIVIEW" & NombreControl

		If MultiviewUnico Then
			Dim VistaUnica As View = New View()
			VistaUnica.ID = "FORM_VIEWTAB_" & NombreControl
			Me.MultiViewformulario.Views.Add(VistaUnica)
			Me.MultiViewformulario.ActiveViewIndex = 0
		ElseIf Formulario.Tabs.Count > 0 Then
			Dim contTabs As Integer = 0
			For Each TAB As cCatalogFormularioTab In Me.pFormulario.Tabs
				contTabs = contTabs + 1
				Dim VistaTab As View = New View()
				VistaTab.ID = "FORM_VIEWTAB_" & NombreControl & TAB.Id
				Me.MultiViewformulario.Views.Add(VistaTab)
			Next
		End If

		Try
			Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)
		Catch ex As Exception
			Me.InnerFormularioADiv.Controls.Add(Me.MultiViewformulario)
		End Try
	End Sub

#Region "Persianas"
	''' <summary>
	''' Accordion mode for AcordionTabsUnico and AcordionTabsMultiple. Each kept tab becomes a panel
	''' with the same four-div nesting as tab mode, inside the one view and headed by its link bar.
	''' The wrapper divs are registered for the accordion script that matches the chosen style.
	''' </summary>
	Protected Overrides Sub Form2Web_Persiana(Optional CambioFormularioEnPostback As Boolean = False)
		Dim InfoTabVisible As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item()
		Try
			If Me.CambioMELVEMEX201606 Then
				Me.pFormulario.EjecucionInternaDeCalculos()
			End If

			Me.pGetFormFunction_ = GETFORM_INI
			Me.Form2Web_Aux_Construir_ContenendorGeneralDelformulario(True)


			Dim Nelem As Integer = Me.EjecutarCalculosDeTabs()

			Dim ramas As New System.Collections.ArrayList
			Dim Elementosdetabs As New Collection


			Me.pControlesPararaCampos = New Collection()
			Dim ContCamposRepetidos As New Collection
			Me.pTabsElemDiseno = New Collection
			Me.pControlesEDSubformularios = New Collection
			Me.pControlesEDEmbebApp = New Collection

			' Podemos DISPONER de un espacio en blanco superior 
			Dim i As Integer = Me.pAdicionalTop
			Dim j As Integer = Me.pAdicionalLeft


			'Añadimos el espacio resevado para los tabs y su boto grupo de acciones
			Me.AltoformEstiloListacontinua = 0


			Me.Anchoform = Me.pAdicionalLeft
			j = Me.pAdicionalLeft

			'NO HAY RESERVA PARÁ EL MENÚ DE TABS
			Me.EspacioReservadoParaTabs = 0

			'Recorremos los tabs y sus elementos
			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.AcordionTabsUnico Then
				If pPag.FindControl("ScriptVisibilidadTabJSAcUni") Is Nothing Then
					Dim sVIsibilidad As String = ScriptVisibilidadTabJSAcUni__
					If cUtilMisc.EsChrome(pPag) Then
						sVIsibilidad = sVIsibilidad.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
					End If
					pPag.Controls.Add(cUtilMisc.fAux_Script(sVIsibilidad, "ScriptVisibilidadTabJSAcUni"))
				End If
			ElseIf pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.AcordionTabsMultiple Then
				If pPag.FindControl("ScriptVisibilidadTabJSAcMul") Is Nothing Then
					Dim sVIsibilidad As String = ScriptVisibilidadTabJSAcMul__
					If cUtilMisc.EsChrome(pPag) Then
						sVIsibilidad = sVIsibilidad.Replace("/*SUSTITUIR_EN_CHROME*/", " ")
					End If

					pPag.Controls.Add(cUtilMisc.fAux_Script(sVIsibilidad, "ScriptVisibilidadTabJSAcMul"))
				End If
			End If


			pColeccionDeDivsParaTabJS = New Collection
			' Height bookkeeping starts from the top offset. After each panel,
			' AltoformEstiloListacontinua keeps the largest altotamañotabs seen and Altoform takes
			' the current value; for example, pAdicionalTop 20 with altotamañotabs still 20 after
			' a panel sets both to 20.
			Dim altotamañotabs As Integer = i
			Dim totalCol As Integer = Me.pFormulario.Tabs.Count()


			If Me.pFormulario.Tabs.Count > 0 Then
				Dim contTabs As Integer = 0
				InfoTabVisible = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, Me.pFormulario.Estilo)

				Dim addCasillasdeotrosformularios As Boolean = False
				For Each TAB As cCatalogFormularioTab In Me.pFormulario.Tabs

					contTabs = contTabs + 1
					Dim Tabsolololectura As Boolean = Me.pSoloLectura

					Dim Tabvisible As Boolean = False
					Dim EstiloVisible As Boolean = True

					Dim EliminarTab As Boolean = False
					Evaluar_Calculo_del_tab(TAB, contTabs, InfoTabVisible, Tabvisible, Tabsolololectura, totalCol, EliminarTab)
					If EliminarTab Then Continue For
					'Añadimos el tab
					Dim VControl As Control
					Dim VControltitulo As Control

					Dim VControl2AddControls As System.Web.UI.Control
					Dim VControl2AddRows As System.Web.UI.Control


					Dim BarraLinks As New HtmlControls.HtmlGenericControl

					'################################################################################################################################
					'## El elemento VControl2AddControls es quien recibe los elementos
					'################################################################################################################################

					VControl2AddControls = Me.MultiViewformulario.Views.Item(0)

					'###############################################################################################################################
					'Añadimos el tab

					Dim DivNavegadorTab As New HtmlControls.HtmlGenericControl("div")
					DivNavegadorTab = New HtmlControls.HtmlGenericControl("div")

					'DivNavegadorTab: Div contenedor del tab 
					'BarraLinks: Barra de botones de las acciones de campos.
					'Creamos el Div contenedor
					Dim DivContenedorTabArbol As New HtmlControls.HtmlGenericControl("div")

					DivNavegadorTab = New HtmlControls.HtmlGenericControl("div")

					'- ################## ID PARA RESPONSIV 
					DivNavegadorTab.ID = "CAMPOFORM_DIVREFERENCIAALTO_" & TAB.Id & "_" & Me.NombreControl
					Dim DivTabsDivs As New HtmlControls.HtmlGenericControl("div")
					Dim DivContenedorContenido As New HtmlControls.HtmlGenericControl("div")
					Dim DivContFinal As New HtmlControls.HtmlGenericControl("div")


					'- Este es el Elemento que contien el <a> y el DIV contenido del tamb
					DivTabsDivs.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & contTabs.ToString
					'- Este es el DIV contenido.
					'Todos los elementos de un tabs se añaden al DIV con ID CAMPOFORM_TB_
					DivContFinal.ID = "CAMPOFORM_TB_" & TAB.Id & "_" & Me.NombreControl

					DivContenedorContenido.Controls.Add(DivContFinal)
					DivTabsDivs.Controls.Add(DivContenedorContenido)
					DivNavegadorTab.Controls.Add(DivTabsDivs)


					VControl2AddControls.Controls.Add(DivNavegadorTab)

					DivNavegadorTab.Style.Item("width") = "100%"
					DivTabsDivs.Style.Item("width") = "100%"
					DivContenedorContenido.Style.Item("width") = "100%"
					DivContFinal.Style.Item("width") = "100%"

					DivNavegadorTab.Attributes("XXXxXXX") = "XXXPERSIANAXXX"

					'< - ############################ ID PARA RESPONSIV 
					VControl2AddControls = DivContFinal
					If EliminarTab = False Then

						' The wrapper that holds the panel's content area is registered, keyed by
						' its zero-based position as text.
						Me.pColeccionDeDivsParaTabJS.Add(DivTabsDivs, contTabs - 1)

						' The link bar goes into the content div before any cell, so it heads the
						' panel's content.
						BarraLinks = Me.CrearBarraLinksXTab(TAB, (contTabs - 1), altotamañotabs, Me.pAdicionalLeft, pFormulario.Estilo)
						ramas.Add(BarraLinks)
						VControl2AddControls.Controls.Add(BarraLinks)

					End If

					If altotamañotabs > Me.AltoformEstiloListacontinua Then
						Me.AltoformEstiloListacontinua = altotamañotabs
					End If

					Me.Altoform = altotamañotabs

					'Cargamos los bloques de cada tab.
					'Las variables basicas del tab>
					Dim contNcols As New cNcol
					' Muchos Bloques tienen varias CATFORMULARIOELEMENTODISENO que va a usar los ncols para repartirse
					Dim EDxTAb As Collection
					Dim EDSUBFORMxTAb As Collection

					EDxTAb = New Collection
					EDSUBFORMxTAb = New Collection
					Me.pTabsElemDiseno.Add(EDxTAb, TAB.Id)
					Me.pControlesEDSubformularios.Add(EDSUBFORMxTAb, TAB.Id)

					Dim totalCamposFormularioExpandibles As New Collection
					Dim Controlescampos As Collection

					Dim bloques As Integer = 0
					Dim campos As Integer = 0
					Dim Eds As Integer = 0

					Dim ContadorNcols = 0


					Me.ConstructorRecursivo(TAB, Nothing, bloques, campos, Eds, contNcols, VControl2AddControls, VControl2AddControls, Tabsolololectura, EDxTAb, EDSUBFORMxTAb,
											 ContCamposRepetidos, TAB.ContieneUnElementoExpandible_, totalCamposFormularioExpandibles)


					'#################################################################################################################
					'###################################   AÑADIMOS LA FUNCIONALIDAD ###########################################################
					'#################################################################################################################


					Me.form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(TAB, totalCamposFormularioExpandibles, VControl2AddControls, DivNavegadorTab, Altoform)


				Next
				Me.pEstilo_EstablecerElementoVisible(InfoTabVisible)

			End If
			Me.Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)
			If Me.MultiViewformulario.Views.Count > 0 Then
				Me.MultiViewformulario.ActiveViewIndex = 0
				' The hidden field normally carries the visible panel number; for
				' AcordionTabsMultiple it is overwritten with the text form of the InfoTabVisible
				' item.
				Me.HiddenINFO_TabVisible.Value = InfoTabVisible.Ntab.ToString
				If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.AcordionTabsMultiple Then
					Me.HiddenINFO_TabVisible.Value = InfoTabVisible.ToString
				End If
			End If
			AddHandler Me.PreRender, AddressOf Me.EnElunload
			Me.InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)
			MarcarLosTabsConErrores()

		Catch ex As Exception
			cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web_Persiana[" & NombreFormulario & "]", pPag)
		End Try
	End Sub
#End Region
#Region "Persiana UNICA"

#End Region

#Region "Modo Arbol"

	''' <summary>
	''' Tree and drop-down builder. It asks the shared setup for one view per tab, but each tab
	''' below starts from view 0. Width and starting height depend on the style, and in Arbol style
	''' each tab also gets a container holding an anchor and a link bar ahead of its content div.
	''' </summary>
	Protected Overrides Sub Form2Web_ArbolTabsNet(Optional ByVal CambioFormularioEnPostback As Boolean = False)
		Dim InfoTabVisible As New cInfoTabsVisiblesParaControlFormulario.cInfoTabVisibleParaControlFormulario_Item()
		Try

			Me.pGetFormFunction_ = GETFORM_INI
			Me.Form2Web_Aux_Construir_ContenendorGeneralDelformulario(False)
			Dim Nelem As Integer = Me.EjecutarCalculosDeTabs()
			Dim ramas As New System.Collections.ArrayList

			'---------------------------------------------------
			'Creamos los grupos de Tabs para las Secciones 
			Dim SeccionesXformulario As New Collection
			Dim Elementosdetabs As New Collection
			'---------------------------------------------------
			Me.pControlesPararaCampos = New Collection()
			Dim ContCamposRepetidos As New Collection
			Me.pTabsElemDiseno = New Collection
			Me.pControlesEDSubformularios = New Collection
			Me.pControlesEDEmbebApp = New Collection

			' Podemos DISPONER de un espacio en blanco superior 
			Dim i As Integer = Me.pAdicionalTop
			Dim j As Integer = Me.pAdicionalLeft

			'Añadimos el espacio resevado para los tabs y su boto grupo de acciones
			Me.AltoformEstiloListacontinua = 0
			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Arbol Then

				' Arbol: the width is the estimated minimum tab width plus the left offset. Tab
				' space is reserved in Altoform when there is more than one tab, a single-tab
				' title is shown, or the save button is shown, while i stays at the top offset
				' either way. Example: one tab, no title, no save button and top 10 give Altoform
				' 10.
				Me.Anchoform = Me.EstimarAnchoMinimoDelTab() + Me.pAdicionalLeft
				j = Me.pAdicionalLeft
				If (Me.pFormulario.Tabs.Count > 1) Or Me.MostrarTituloTabUnico Or Me.MostrarBotonDeGrabar Then
					Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
					i = Me.pAdicionalTop
				Else
					Me.Altoform = Me.pAdicionalTop
					i = Me.pAdicionalTop

				End If
			ElseIf pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Desplegable Then

				' Desplegable: the width is the reserved tree space plus the left offset, and with
				' the save button both Altoform and i include the reserved tab space. Reserved 40
				' and top 10 give 50 for both, whereas in Arbol style i would stay at 10.
				Me.Anchoform = Me.EspacioReservadoParaArbol + Me.pAdicionalLeft
				j = Me.pAdicionalLeft
				If (Me.MostrarBotonDeGrabar) Then
					Me.Altoform = Me.EspacioReservadoParaTabs + Me.pAdicionalTop
					i = Me.pAdicionalTop + Me.EspacioReservadoParaTabs
				Else
					Me.Altoform = Me.pAdicionalTop
					i = Me.pAdicionalTop
				End If

			End If

			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.AcordionTabs Then

			End If


			'Recorremos los tabs y sus elementos
			pColeccionDeDivsParaTabJS = New Collection
			Dim altotamañotabs As Integer = i
			Dim totalCol As Integer = Me.pFormulario.Tabs.Count()


			'Hay Cambios en los que hay que redibujar todo el formulario. Cambio Tipo Tabs o Cambio de seccion
			InfoTabVisible = cInfoTabsVisiblesParaControlFormulario.GetFListaTabs(Me, pPag, MiCom, Me.pFormulario.Estilo)

			If Me.pFormulario.Tabs.Count > 0 Then
				Dim contTabs As Integer = 0


				' Registers the shared visibility script only when the page does not have it yet.
				If Not (pPag.FindControl("ScriptVisibilidadTabJS") Is Nothing) Then

				Else
					pPag.Controls.Add(cUtilMisc.fAux_Script(ScriptVisibilidadTabJS, "ScriptVisibilidadTabJS"))
				End If

				For Each TAB As cCatalogFormularioTab In Me.pFormulario.Tabs

					contTabs = contTabs + 1
					Dim Tabsolololectura As Boolean = Me.pSoloLectura

					Dim Tabvisible As Boolean = False
					Dim EstiloVisible As Boolean = True
					Dim EliminarTab As Boolean = False
					Evaluar_Calculo_del_tab(TAB, contTabs, InfoTabVisible, Tabvisible, Tabsolololectura, totalCol, EliminarTab)
					If EliminarTab Then Continue For

					'Añadimos el tab
					Dim VControl As Control

					Dim VControl2AddControls As System.Web.UI.Control
					Dim VControl2AddRows As System.Web.UI.Control


					'Añadimos el tab formulario
					'Las variables basicas del tab
					Dim ContTBloques As Integer = 0
					Dim ContInsert As Integer = 0
					Dim ControlRow As New HtmlControls.HtmlGenericControl


					'Hay al menos un tab así que lo añadimos
					VControl2AddControls = Me.MultiViewformulario.Views.Item(0)

					'Añadimos el tab
					Dim DivNavegadorTab As New HtmlControls.HtmlGenericControl("div")
					DivNavegadorTab = New HtmlControls.HtmlGenericControl("div")


					Dim DivContenedorTabArbol As New HtmlControls.HtmlGenericControl("div")

					DivNavegadorTab = New HtmlControls.HtmlGenericControl("div")

					Dim BarraLinks As New HtmlControls.HtmlGenericControl

					'Solo para el modo de Formulario , hay que crear el conenedor 
					If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Arbol Then


						' In Arbol style only, a per-tab container is added to the view and
						' receives the anchor, placed at the current Altoform, and the link bar.
						VControl2AddControls.Controls.Add(DivContenedorTabArbol)
						VControl2AddControls = DivContenedorTabArbol
						VControl2AddControls.Controls.Add(ConstruirAnchorTipoLista(contTabs - 1, Altoform))


						BarraLinks = Me.CrearBarraLinksXTab(TAB, (contTabs - 1), altotamañotabs, Me.pAdicionalLeft, pFormulario.Estilo)
						ramas.Add(BarraLinks)
						VControl2AddControls.Controls.Add(BarraLinks)

					End If
					DivNavegadorTab.Style.Item("width") = "100%"

					Dim DivTabsDivs As New HtmlControls.HtmlGenericControl("div")
					Dim DivContenedorContenido As New HtmlControls.HtmlGenericControl("div")
					Dim DivContFinal As New HtmlControls.HtmlGenericControl("div")


					'- Este es el Elemento que contien el <a> y el DIV contenido del tamb
					DivTabsDivs.ID = "CAMPOFORM_DIVRREFERENCIA_AC_" & Me.NombreControl & "_" & contTabs.ToString
					'- Este es el DIV contenido.
					'Todos los elementos de un tabs se añaden al DIV con ID CAMPOFORM_TB_
					DivContFinal.ID = "CAMPOFORM_TB_" & TAB.Id & "_" & Me.NombreControl

					DivContenedorContenido.Controls.Add(DivContFinal)
					DivTabsDivs.Controls.Add(DivContenedorContenido)
					DivNavegadorTab.Controls.Add(DivTabsDivs)

					DivNavegadorTab.Style.Item("width") = "100%"
					DivTabsDivs.Style.Item("width") = "100%"
					DivContenedorContenido.Style.Item("width") = "100%"
					DivContFinal.Style.Item("width") = "100%"

					DivNavegadorTab.Attributes("XXXxXXX") = "XXXXX"

					'< - ############################ ID PARA RESPONSIV 

					VControl2AddControls = DivContFinal

					If EliminarTab = False Then

						' Registers the DivTabsDivs wrapper, keyed by its zero-based position as
						' text.
						Me.pColeccionDeDivsParaTabJS.Add(DivTabsDivs, contTabs - 1)

					End If
					' Same height bookkeeping as in accordion mode.
					If altotamañotabs > Me.AltoformEstiloListacontinua Then
						Me.AltoformEstiloListacontinua = altotamañotabs
					End If
					Me.Altoform = altotamañotabs


					'Cargamos los bloques de cada tab.
					'Las variables basicas del tab>


					Dim contNcols As New cNcol
					' Muchos Bloques tienen varias CATFORMULARIOELEMENTODISENO que va a usar los ncols para repartirse
					Dim EDxTAb As Collection
					Dim EDSUBFORMxTAb As Collection

					EDxTAb = New Collection
					EDSUBFORMxTAb = New Collection
					Me.pTabsElemDiseno.Add(EDxTAb, TAB.Id)
					Me.pControlesEDSubformularios.Add(EDSUBFORMxTAb, TAB.Id)

					Dim totalCamposFormularioExpandibles As New Collection
					Dim Controlescampos As Collection


					Dim bloques As Integer = 0
					Dim campos As Integer = 0
					Dim Eds As Integer = 0

					Dim ContadorNcols = 0

					Me.ConstructorRecursivo(TAB, Nothing, bloques, campos, Eds, contNcols, VControl2AddControls, VControl2AddControls, Tabsolololectura, EDxTAb, EDSUBFORMxTAb,
											ContCamposRepetidos, TAB.ContieneUnElementoExpandible_, totalCamposFormularioExpandibles)


					'#################################################################################################################
					'###################################   AÑADIMOS LA FUNCIONALIDAD ###########################################################
					'#################################################################################################################


					Me.form2Web_Aniadir_Al_Tab_Funcionalidad_para_CamposFormularioExpandibles(TAB, totalCamposFormularioExpandibles, VControl2AddControls, DivNavegadorTab, Altoform)


				Next


				Me.pEstilo_EstablecerElementoVisible(InfoTabVisible)

			End If
			Me.Form2Web_Aniadir_funcionalidad_calculos_(Not CambioMELVEMEX201606)

			If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Arbol Then
				' The tree's button bar is loaded only after all tabs and calculations are in
				' place.
				Me.CargarBotoneraEnFormularioconArbol()
			End If

			AddHandler Me.PreRender, AddressOf Me.EnElunload
			Me.InnerFormularioRDiv.Controls.Add(Me.pScriptSParaCalculosAjax)

			MarcarLosTabsConErrores()

			Exit Sub
		Catch ex As Exception
			cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Form2Web_Lista[" & NombreFormulario & "]", pPag)

		End Try
	End Sub
#End Region
#Region "Auxiliares"

	''' <summary>
	''' Depth-first walk over the ordered contents of a tab or block. A block is evaluated, placed
	''' by AniadirBloque, and then recursed into with a fresh column counter, no cell target and the
	''' new block's div as row target, so its first child always opens a row in that block through
	''' InsertNewRow. Design elements and fields go into the current cell target, and each placement
	''' may replace that target. bloques, campos and Eds are ByRef running counts over the whole
	''' tab, not per level.
	''' </summary>
	Protected Sub ConstructorRecursivo(ByVal TabOBloque As cCatalogFormularioBloque, ByRef ControlBloquecontenedor As cControlBloque, ByRef bloques As Integer, ByRef campos As Integer, ByRef Eds As Integer, ByRef ContadorNcols As _Apunte.cNcol, ByVal aVControl2AddControls As System.Web.UI.Control,
										ByVal aVControl2AddRows As System.Web.UI.Control, ByVal ind_TabSoloLectura As Boolean, ByRef ElemDisXTab As Collection, ByRef EDSubformulariosXTab As Collection,
										ByVal ContCamposRepetidos As Collection, ByVal CamposFormularioExpandibles As Collection, ByVal ControlesCamposformularioExpandibles As Collection)


		Dim Orden As Integer = 0

		' Orden is 1-based and counts every item at this level, removed blocks included: for
		' contents [block, field, element] with the block removed, the field still gets 2 and the
		' element 3.
		For Each objectotabBloque_contenido As Object In TabOBloque.ControlesOrdenados()
			' Each item has its own handler, so a failure is logged and alerted against MyBody and
			' the walk carries on with the next item.
			Try
				Orden = Orden + 1
				If TypeOf objectotabBloque_contenido Is cCatalogFormularioBloque Then


					' The count is raised before evaluation, so a removed block still uses up a
					' number; AniadirBloque marks the block that sees 1 as principal and makes
					' only later blocks draggable.
					bloques = bloques + 1

					Dim sDe As Boolean = ind_TabSoloLectura
					Dim eliminaBloque As Boolean = False
					' Evaluar_Calculo_del_bloque may turn sDe on or remove the block. Read-only
					' passes downward as the tab flag ORed with sDe, so a block can add read-only
					' for its contents but never lift it.
					Evaluar_Calculo_del_bloque(objectotabBloque_contenido, sDe, eliminaBloque)
					If eliminaBloque Then Continue For


					'El bloque es por defecto ShowGrupoAc = False
					Dim ControlBloquecontenedornuevo As cControlBloque = AniadirBloque(objectotabBloque_contenido, TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows, ContadorNcols, bloques, Orden)
					Dim NewcontadorNcols = New cNcol

					' When the parent block already has rows, the target for the following
					' siblings moves to its last row. aVControl2AddControls is ByVal here, so the
					' move affects only this level of the walk.
					If ControlBloquecontenedor IsNot Nothing AndAlso ControlBloquecontenedor.MisDivRows.Count > 0 Then
						Dim colindice As Integer = ControlBloquecontenedor.MisDivRows.Count - 1
						Dim newVControl2AddControls As System.Web.UI.Control = ControlBloquecontenedor.MisDivRows.Item(colindice)
						If (newVControl2AddControls IsNot Nothing) Then
							aVControl2AddControls = newVControl2AddControls
						End If
					End If

					ConstructorRecursivo(objectotabBloque_contenido, ControlBloquecontenedornuevo, bloques, campos, Eds, NewcontadorNcols, Nothing, ControlBloquecontenedornuevo.MyDiv,
										 ind_TabSoloLectura Or sDe, ElemDisXTab, EDSubformulariosXTab, ContCamposRepetidos, CamposFormularioExpandibles, ControlesCamposformularioExpandibles)
				ElseIf TypeOf objectotabBloque_contenido Is cCatalogFormularioElementoDiseno Then

					Eds = Eds + 1

					Dim newVControl2AddControls As System.Web.UI.Control
					' aVControl2AddControls is passed ByRef, so a row opened by InsertNewRow
					' updates it directly; the returned value is also adopted unless it is
					' Nothing, in which case the previous target stays.
					newVControl2AddControls = AniadirElementodiseno(objectotabBloque_contenido, TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows, ind_TabSoloLectura, ElemDisXTab, EDSubformulariosXTab, ContadorNcols, Orden)


					If (newVControl2AddControls IsNot Nothing) Then
						aVControl2AddControls = newVControl2AddControls
					End If

				ElseIf TypeOf objectotabBloque_contenido Is cCatalogProcesoCampo Then

					campos = campos + 1

					Dim newVControl2AddControls As System.Web.UI.Control
					' Same handoff as for design elements: the field may open a row, and the
					' returned target is used for the next item at this level.
					newVControl2AddControls = AniadirCampo(objectotabBloque_contenido, TabOBloque, ControlBloquecontenedor, aVControl2AddControls, aVControl2AddRows, ind_TabSoloLectura, ContCamposRepetidos, CamposFormularioExpandibles, ControlesCamposformularioExpandibles,
														   ContadorNcols, Orden)

					If (newVControl2AddControls IsNot Nothing) Then
						aVControl2AddControls = newVControl2AddControls
					End If

				End If
			Catch ex As Exception

				cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "ConstructorRecursivo[" & NombreFormulario & "]", pPag, "MyBody")
			End Try

		Next

	End Sub


#End Region

#Region "Controles Campo"

#End Region

#Region "controles Dise#Region"

	Public Sub AniadirRelleno(ByRef aVControl As System.Web.UI.Control, ByRef ContadorNcols As cNcol)

	End Sub

#End Region

#Region "Nuevos elementos Responsive y modelo Tabs"

	''' <summary>
	''' Ignores PosicionTop and returns a bare div, so responsive tab containers carry no position
	''' or size styling.
	''' </summary>
	Protected Overrides Function pCrearDivContenedorDelTab(ByVal PosicionTop As Integer) As System.Web.UI.HtmlControls.HtmlGenericControl
		Dim oDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
		Return oDiv
	End Function

	''' <summary>
	''' Id suffix made from the hash of a fresh GUID's text, with a leading minus turned into X; a
	''' hash of -12345 gives _X12345. Apart from rare hash collisions the suffix differs on every
	''' call, so cell and row ids change on every build.
	''' </summary>
	Private Function pAuxRandomN() As String
		Return "_" & System.Guid.NewGuid().ToString().GetHashCode().ToString.Replace("-", "X")
	End Function

	''' <summary>
	''' Creates the cControlBloque for a block and places its div in the grid; IdTab takes the Id of
	''' the containing tab or block. The returned control's MyDiv becomes the row target for the
	''' block's contents in ConstructorRecursivo, and Nothing comes back when anything here fails.
	''' </summary>
	Public Function AniadirBloque(ByVal Bloque As cCatalogFormularioBloque, ByVal BloqueOTabContenedor As cCatalogFormularioBloque,
								  ByVal ControlBloqueContenedor As cControlBloque, ByVal aVControl2AddControls As System.Web.UI.Control,
								  ByVal aVControl2AddRows As System.Web.UI.Control, ByRef contadorNcols As cNcol, ByVal nbloques As Integer, ByVal orden As Integer) As cControlBloque

		Try


			'Añadimos el Bloque con su contenido de campos segun Ncol a toda la anchura
			Dim ControlBloqueNuevo As cControlBloque
			Dim MyElementParent As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

			ControlBloqueNuevo = New cControlBloque(Me.Page)
			With ControlBloqueNuevo
				.IdTab = BloqueOTabContenedor.Id
				.MiControlFormularioContenedor = Me
				.Bloque = Bloque
				.AddControls_ParaResponsive(aVControl2AddControls, False, False, True)

				If contadorNcols.isNull = False Then
					Me.AniadirRelleno(aVControl2AddControls, contadorNcols)
				End If

				.Bloque.ChangeOrder(orden) 'Al coger el bloque en un formulario Modal el orden de muestra es uno

				Dim NcolLg As Integer = Bloque.ncol.NcolLg
				Dim NcolMd As Integer = Bloque.ncol.NcolMd
				Dim nColSm As Integer = Bloque.ncol.NcolSm

				Dim NcolXs As Integer = Bloque.ncol.NcolXs

				' The class is " PWBloque", plus " principal " only for the first block counted in
				' the tab walk, then the control's cssclass and the ncol responsive class; IIf
				' returns Object, and & joins it as text.
				.MyDiv.Attributes("class") = " PWBloque" & IIf(nbloques = 1, " principal ", String.Empty) & .cssclass
				.MyDiv.Attributes("class") &= Bloque.ncol.ResponsiveClass

				' The id is BNcol_ plus the block Id and a random suffix, so it is different on
				' every build.
				.MyDiv.ID = "BNcol_" & Bloque.Id & Me.pAuxRandomN

				If .pVisible = False Then
					.MyDiv.Style.Item("display") = "none"
				End If
				' Placement rule shared with design elements and fields: with a null counter or no
				' current target, the div goes into a new row. Otherwise, when DesbordamientoNcol
				' reports an overflow for this cell's widths, a clearfix from InsertarClearFix is
				' added first, and then the div is appended to the current target.
				If contadorNcols.isNull Or aVControl2AddControls Is Nothing Then
					Me.InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, .MyDiv)
				Else
					If contadorNcols.DesbordamientoNcol(.Ncol) Then
						aVControl2AddControls.Controls.Add(Me.InsertarClearFix(contadorNcols, .Ncol))
					End If

					aVControl2AddControls.Controls.Add(.MyDiv)
				End If


				' The counter advances only after placement, so the next overflow check includes
				' this block's four breakpoint widths.
				contadorNcols.Incrementa(NcolLg, NcolMd, nColSm, NcolXs)
				' Draggable only when nbloques > 1, so the first block of a tab can be selected in
				' design mode but not dragged.
				Me.HabilitarModoDiseno(.MyDiv, .MiFormulario, .Bloque.Id, .Ncol, ElementType.BLOCK, Bloque.Orden, (nbloques > 1))

			End With
			Return ControlBloqueNuevo
		Catch ex As Exception

			Dim i As Integer = 0
		End Try
		Return Nothing
	End Function


	''' <summary>
	''' Places a design element in its own responsive cell and registers it. The factory chooses the
	''' concrete control; when it returns Nothing the element is skipped and the current target
	''' comes back unchanged.
	''' </summary>
	Public Function AniadirElementodiseno(ByVal Elem As cCatalogFormularioElementoDiseno, ByVal Bloque As cCatalogFormularioBloque,
										  ByVal ControlBloqueContenedor As cControlBloque, ByRef aVControl2AddControls As System.Web.UI.Control,
										   ByRef aVControl2AddRows As System.Web.UI.Control, ByVal ind_TabSoloLectura As Boolean,
											ByRef ElemDisXTab As Collection, ByRef EDSubformulariosXTab As Collection, ByRef ContadorNcols As _Apunte.cNcol,
												ByVal orden As Integer) As System.Web.UI.HtmlControls.HtmlControl

		Try
			'#########################################################################################################################
			Dim ControlElementoDiseno As cControlElementoDiseno = cControlElementoDiseno.ObtenerElementodisenoApropiado(Elem, pPag, CampoContenedor, Bloque.Id)
			If ControlElementoDiseno Is Nothing Then Return aVControl2AddControls
			ControlElementoDiseno.MiControlFormularioContenedor = Me
			'########################################################################################################################
			ControlElementoDiseno.ElementoDiseno = Elem
			Dim newVControl2AddControls As System.Web.UI.Control = Nothing

			If ContadorNcols.isNull = False Then
				Me.AniadirRelleno(aVControl2AddControls, ContadorNcols)
			End If

			ControlElementoDiseno.ElementoDiseno.ChangeOrder(orden)

			Dim MyElementParent As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

			Dim NcolLg As Integer = ControlElementoDiseno.Ncol.NcolLg
			Dim NcolMd As Integer = ControlElementoDiseno.Ncol.NcolMd
			Dim nColSm As Integer = ControlElementoDiseno.Ncol.NcolSm

			Dim NcolXs As Integer = ControlElementoDiseno.Ncol.NcolXs

			' &= on an absent attribute starts from an empty value, so the class is the ncol
			' responsive class followed by PWResponsiveCell.
			MyElementParent.Attributes("class") &= ControlElementoDiseno.Ncol.ResponsiveClass & " PWResponsiveCell "

			MyElementParent.ID = "ENcol_" & ControlElementoDiseno.NombreControlUnico & pAuxRandomN()
			If ControlElementoDiseno.pVisible = False Then
				MyElementParent.Style.Item("display") = "none"
			End If

			' Same placement rule as in AniadirBloque; the cell is placed before the element's own
			' controls are built into it.
			If ContadorNcols.isNull Or aVControl2AddControls Is Nothing Then
				Me.InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, MyElementParent)
			Else
				If ContadorNcols.DesbordamientoNcol(ControlElementoDiseno.Ncol) Then
					aVControl2AddControls.Controls.Add(Me.InsertarClearFix(ContadorNcols, ControlElementoDiseno.Ncol))
				End If
				aVControl2AddControls.Controls.Add(MyElementParent)
			End If
			ContadorNcols.Incrementa(NcolLg, NcolMd, nColSm, NcolXs)

			' IdTab gets the containing block's Id, which equals the tab's Id only for top-level
			' elements.
			ControlElementoDiseno.IdTab = Bloque.Id

			' A subform whose element Id is already registered for this tab returns here after its
			' cell was placed and counted, so a repeat leaves an empty cell and the first one is
			' kept. Embedded apps are collected for the whole form without a key, so every repeat
			' is kept.
			If TypeOf (ControlElementoDiseno) Is cControlElementoSubformulario Then
				If EDSubformulariosXTab.Contains(Elem.Id) Then
					Return aVControl2AddControls
				End If
				EDSubformulariosXTab.Add(ControlElementoDiseno, Elem.Id)

			ElseIf TypeOf (ControlElementoDiseno) Is cControlElementoEmbedApp Then

				pControlesEDEmbebApp.Add(ControlElementoDiseno)
			End If


			' The contents go into the wrapper cell, not the row, and receive the tab's read-only
			' flag.
			ControlElementoDiseno.AddControls_ParaResponsive(MyElementParent, ind_TabSoloLectura, True, True)


			' Only the first design element with a given Id is registered for the tab.
			If ElemDisXTab.Contains(Elem.Id) = False Then
				ElemDisXTab.Add(ControlElementoDiseno, Elem.Id)

			End If
			' Design elements are always draggable in design mode.
			Me.HabilitarModoDiseno(MyElementParent, ControlElementoDiseno.MiFormulario, ControlElementoDiseno.ElementoDiseno.Id, ControlElementoDiseno.Ncol, ElementType.DESIGNELEMENT, Elem.Orden, True)


			ControlesPararaElementosDisenio_ADD(ControlElementoDiseno)

			Return aVControl2AddControls

		Catch ex As Exception
			Dim i As Integer = 0
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Places a field in a responsive cell, binds it to its data and registers it. A field name
	''' already seen in this build counts as a repetition: it is numbered, forced read-only and not
	''' registered again, so the registry keeps the first occurrence.
	''' </summary>
	Public Function AniadirCampo(ByVal Campo As cCatalogProcesoCampo, ByVal Bloque As cCatalogFormularioBloque,
								 ByVal ControlBloqueContenedor As cControlBloque, ByRef aVControl2AddControls As System.Web.UI.Control,
								  ByRef aVControl2AddRows As System.Web.UI.Control, ByVal ind_TabSoloLectura As Boolean, ByVal ContCamposRepetidos As Collection,
								   ByVal CamposFormularioExpandibles As Collection, ByVal ControlesCamposformularioExpandibles As Collection,
									ByRef ContadorNcols As _Apunte.cNcol, ByVal orden As Integer) As System.Web.UI.HtmlControls.HtmlControl

		Try


			Dim numerorepeticiones As Integer = 0
			Dim VControl2AddRows As System.Web.UI.HtmlControls.HtmlControl = Nothing
			Dim ControlCampo As cControlCampo = cControlCampo.ObtenerControlCampoApropiado(Campo, pPag, CampoContenedor, Bloque.Id, Me.MiCom)

			'Comprobación de que no existan dos campos repetidos
			If pControlesPararaCampos.Contains(Campo.Nombre) Then
				' Counting relies on pControlesPararaCampos holding first occurrences. A
				' Collection item cannot be updated in place, so the count is removed and added
				' again: the third appearance of X reads 1, stores 2, and gets NumeralRepeticion
				' 2.
				If ContCamposRepetidos.Contains(Campo.Nombre) Then
					numerorepeticiones = ContCamposRepetidos.Item(Campo.Nombre)
					ContCamposRepetidos.Remove(Campo.Nombre)
				End If
				numerorepeticiones = numerorepeticiones + 1
				ContCamposRepetidos.Add(numerorepeticiones, Campo.Nombre)
			End If


			Campo.ChangeOrder(orden)

			If ControlCampo Is Nothing = False Then

				Try

					If ContadorNcols.isNull = False Then

						'********************************************************************************************************
						'*************   AÑADIMOS EL GAP RELLENO
						'^NOTA: La llamada debe ir primero antes que cualquier cambio en ContadorNcols
						'y antes que los cambios en el ncol del control que da error de sobredesbordamiento de ncol.
						Me.AniadirRelleno(aVControl2AddControls, ContadorNcols)
					End If

					ControlCampo.MyResponsiveCell = New System.Web.UI.HtmlControls.HtmlGenericControl("div")


					Dim NcolLg As Integer = ControlCampo.Ncol.NcolLg
					Dim NcolMd As Integer = ControlCampo.Ncol.NcolMd
					Dim nColSm As Integer = ControlCampo.Ncol.NcolSm

					Dim NcolXs As Integer = ControlCampo.Ncol.NcolXs
					ControlCampo.MyResponsiveCell.Attributes("class") = ControlCampo.Ncol.ResponsiveClass & " PWResponsiveCell "
					ControlCampo.MyResponsiveCell.ID = "CNcol_" & ControlCampo.NombreControlUnico & pAuxRandomN()
					If ControlCampo.Visible = False Then
						ControlCampo.MyResponsiveCell.Style.Item("display") = "none"
					End If


					' Same placement rule as for blocks and design elements.
					If ContadorNcols.isNull Or aVControl2AddControls Is Nothing Then
						Me.InsertNewRow(ControlBloqueContenedor, Bloque, aVControl2AddControls, aVControl2AddRows, ControlCampo.MyResponsiveCell)
					Else
						If ContadorNcols.DesbordamientoNcol(ControlCampo.Ncol) Then
							aVControl2AddControls.Controls.Add(Me.InsertarClearFix(ContadorNcols, ControlCampo.Ncol))
						End If
						aVControl2AddControls.Controls.Add(ControlCampo.MyResponsiveCell)
					End If

					ContadorNcols.Incrementa(NcolLg, NcolMd, nColSm, NcolXs)

					Dim NBCampo As String = Campo.Nombre


					' A field with no entry in DatosFormulario stops here; its cell is already
					' placed and counted but stays empty, and the field is neither registered nor
					' used to mark the tab as required.
					If pFormulario.DatosFormulario.Contains(Campo.Nombre) Then
						ControlCampo.DatoProceso = CType(pFormulario.DatosFormulario.Item(Campo.Nombre), _Apunte.cDatoProceso)
					Else
						Return aVControl2AddControls
					End If


					ControlCampo.MiControlFormularioContenedor = Me

					' Read-only is forced by this control's pSoloLectura, by a read-only tab or
					' block, or, just below, by being a repetition.
					ControlCampo.ForzarSiempreSoloLectura = pSoloLectura
					If ControlCampo.ForzarSiempreSoloLectura = False And ind_TabSoloLectura = True Then
						ControlCampo.ForzarSiempreSoloLectura = True

					End If


					If numerorepeticiones > 0 Then
						'Estamos tratando el caso en que el campo se repite.
						ControlCampo.ForzarSiempreSoloLectura = True
						ControlCampo.NumeralRepeticion = numerorepeticiones

					End If

					' el ind_TabSoloLectura = True provoca que todos los ssubcontrlos del cControlElementoTabla sean de Solo lectura
					ControlCampo.AddControls_ParaResponsive(ControlCampo.MyResponsiveCell, IIf(ind_TabSoloLectura, True, Campo.Sololectura_), True, Campo.Visible_)

					' Only first occurrences are registered by field name.
					If numerorepeticiones = 0 Then
						ControlesPararaCampos.Add(ControlCampo, Campo.Nombre)
					End If

					' Each expandable field named for this tab is collected once for the tab's
					' expandable-field wiring.
					If CamposFormularioExpandibles.Contains(Campo.Nombre) Then
						If Not ControlesCamposformularioExpandibles.Contains(Campo.Nombre) Then
							ControlesCamposformularioExpandibles.Add(ControlCampo, Campo.Nombre)
						End If
					End If
					Me.HabilitarModoDiseno(ControlCampo.MyResponsiveCell, ControlCampo.MiFormulario, ControlCampo.NombreControl, ControlCampo.Ncol, ElementType.CONTROL, Campo.Orden, True)


				Catch ex As Exception
					Dim Valor As Integer = 0

					' A failure while building the field is logged with the form name and the
					' field title, and the current target is returned so the walk goes on.
					cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "AniadirCampo [" & Me.NombreFormulario & "][" & ControlCampo.Titulo & "]", pPag, "Mybody")

					Return aVControl2AddControls

				End Try


			End If

			' The tab is marked as required when the field is mandatory or
			' ObligatorioCalculo_HasValue holds True.
			ControlCampo.setMiTabObligatorio(Campo.Obligatorio_ Or Campo.ObligatorioCalculo_HasValue.Value)
			Return aVControl2AddControls

		Catch ex As Exception
			Dim i As Integer = 0
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Adds or strips design-mode markup on a cell. It is active only when MiCom.ResaltarBloques is
	''' set and the schema version is 4; the cell then gets PWDISENO, data attributes, a click
	''' handler that opens ShowResponsiveOptions, and drag/drop handlers, each argument quoted by
	''' Str2JavascriptParametro. Every caller sets the class attribute first, which the off branch
	''' relies on when it calls Replace.
	''' </summary>
	Protected Overridable Sub HabilitarModoDiseno(ByRef Mydiv As System.Web.UI.HtmlControls.HtmlGenericControl, ByVal form As cCatalogFormulario, ByVal nbctrl As String, ByVal Ncols As _Apunte.cNcol, ByVal type As Integer, ByVal orden As Integer, ByVal draggable As Boolean)
		If Me.MiCom.ResaltarBloques _
		And Me.MiCom.MiEsquemaXML.Version = 4 Then
			Mydiv.Attributes("class") &= " PWDISENO "

			Mydiv.Attributes("nbform") = form.Nombre
			Mydiv.Attributes("idform") = form.IdRegistroDatos
			Mydiv.Attributes("nbctrl") = nbctrl
			Mydiv.Attributes("orden") = orden
			Mydiv.Attributes("draggable") = draggable.ToString.ToLower
			' stopPropagation stops a click on a nested cell from also firing the click handler of
			' the enclosing block.
			Mydiv.Attributes("onclick") = "javascript:ShowResponsiveOptions(this," &
				Str2JavascriptParametro(form.Nombre, "'") & "," &
				Str2JavascriptParametro(nbctrl, "'") & "," &
				Str2JavascriptParametro(form.IdRegistroDatos, "'") & "," &
				Str2JavascriptParametro(type, "'") & "); event.stopPropagation();"

			'Añadimos el tratamiento de drag and drop
			If draggable Then
				Mydiv.Attributes("ondragstart") = "javascript:dragElement(event,this);"
			End If
			Mydiv.Attributes("ondragover") = "javascript:allowDropElement(event,this);"
			Mydiv.Attributes("ondragleave") = "javascript:EraseCssDragDrop(this); event.stopPropagation();"

			'Visualizamos en el bloque su nombre de control
			If type = ElementType.BLOCK Then
				' Setting InnerText replaces any child controls the div holds at this moment; the
				' block's own contents are added later, after this call, by ConstructorRecursivo.
				Mydiv.InnerText = nbctrl
			End If

			Mydiv.Attributes("ondrop") = "javascript:dropAction(event,this, " &
				Str2JavascriptParametro(form.Nombre, "'") & "," &
				Str2JavascriptParametro(nbctrl, "'") & "," &
				Str2JavascriptParametro(form.IdRegistroDatos, "'") & "," &
				Str2JavascriptParametro(type, "'") & "); "

		Else
			Mydiv.Attributes("class") = Mydiv.Attributes("class").Replace(" PWDISENO ", "")
			Mydiv.Attributes.Remove("nbform")
			Mydiv.Attributes.Remove("idform")
			Mydiv.Attributes.Remove("nbctrl")
			Mydiv.Attributes.Remove("orden")
			Mydiv.Attributes.Remove("onclick")
			Mydiv.Attributes.Remove("onmousedown")

			' Outside design mode only blocks lose their drop handlers; the cells of design
			' elements and fields keep theirs.
			If type = ElementType.BLOCK Then
				Mydiv.Attributes.Remove("ondrop")
				Mydiv.Attributes.Remove("ondragover")
				Mydiv.Attributes.Remove("ondragleave")
			End If

		End If
	End Sub

	''' <summary>
	''' Opens a new div with class "row": the row is appended to the row target, the cell goes
	''' inside it, and the ByRef cell target becomes the row, so the following items at this level
	''' join it. Rows inside a block are also recorded in its MisDivRows, with ids holding the
	''' 1-based row number: the second row of block 5 is row_Bloque5_N_2 plus a suffix. Top-level
	''' rows get no explicit id.
	''' </summary>
	Private Sub InsertNewRow(ByVal ControlBloquecontenedor As cControlBloque, ByVal Bloque As cCatalogFormularioBloque, ByRef aVControl2AddControls As System.Web.UI.Control, ByRef aVControl2AddRows As System.Web.UI.Control, ByVal Mydiv As System.Web.UI.HtmlControls.HtmlGenericControl)

		Dim MyNewRow As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
		MyNewRow.Attributes("class") = "row"
		If ControlBloquecontenedor IsNot Nothing Then
			MyNewRow.ID = "row_Bloque" & Bloque.Id & "_N_" & (ControlBloquecontenedor.MisDivRows.Count + 1).ToString & pAuxRandomN()
			ControlBloquecontenedor.MisDivRows.Add(MyNewRow)
		End If

		aVControl2AddRows.Controls.Add(MyNewRow)
		MyNewRow.Controls.Add(Mydiv)
		aVControl2AddControls = MyNewRow
	End Sub

#End Region


End Class
