' Renders a catalog form definition as an ASP.NET panel, with tab, tree and button containers, and
' emits the JavaScript that switches tabs and collects field values for ajax saving.
' GetApropiateControlFormulario picks the responsive subclass or this class from the form's
' rendering mode. The constructor stores the page, the form and the hidden "touched" field, and
' turns off view state. AddFormulario and ReConstruirControl both build through ConstruirControl;
' a rebuild first reloads data or runs Web2Form, then restores the visible tab. NombreControl
' gives each instance a unique suffix for its DOM ids and also copies it into the form's
' AjaxJSInfoNombreControl.
Imports Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes


Imports _Definiciones.cBasicEnumerados


Partial Public Class cControlFormulario
    Inherits Panel

    ''' <summary>
    ''' Root container for generated children: pControlsAdd_ adds to it and pControlsContains checks
    ''' only it, so a control added straight to the panel is not found by pControlsContains.
    ''' </summary>
    Public InnerDiv As New HtmlControls.HtmlGenericControl("div")


    Public InnerTabDiv As New HtmlControls.HtmlGenericControl("div")
    Public InnerFormularioRDiv As New HtmlControls.HtmlGenericControl("div")
    Public InnerFormularioADiv As New HtmlControls.HtmlGenericControl("div")
    ''' <summary>
    ''' One table with one row and two cells, kept apart from the tab and form divs above.
    ''' </summary>
    Public InnerTablaParaArbol As New HtmlControls.HtmlTable
    Public TRParaArbol As New HtmlControls.HtmlTableRow
    Public TDParaArbol As New HtmlControls.HtmlTableCell
    Public TDParaFormularioArbol As New HtmlControls.HtmlTableCell

#Region "::: PARA MONTAR LOS DOM ::::"

    'DOM necesarios para montar el formulario

#Region "Constantes para identificar los doms del formulario"


    ''' <summary>
    ''' Id prefixes for generated DOM elements; the instance's NombreControl is appended, so for a
    ''' form named "ventas.pedido" the submit button id is "FORM_ButtonSubmitFormventas_pedido".
    ''' This keeps several forms on one page from clashing.
    ''' </summary>
    Protected Const IDHiddenINFO_TabVisible As String = "FORM_HiddenINFO_TabVisible"
    Protected Const IDHiddenINFO_TouchedForm As String = "FORM_HiddenINFO_TouchedForm"
    Protected Const IDButtonTouchedTab As String = "FORM_ButtonTouchedTab"
    Protected Const IDButtonGuardarForm As String = "FORM_ButtonGuardarForm"
    Protected Const IDButtonAniadir As String = "FORM_ButtonAniadir"
    Protected Const IDButtonBorrar As String = "FORM_ButtonBorrarForm"

    Protected Const IDButtonSubmit As String = "FORM_ButtonSubmitForm"

    Protected Const IDTdTab As String = "FORM_TDTAB"
    Protected Const IDViewTab As String = "FORM_VIEWTAB"
    Protected Const IDLabelTab As String = "FORM_LABELTAB"
    Protected Const IDDivFormularioModal As String = "FORM_DIVfORMULARIOMODAL"

    ''' <summary>
    ''' EspacioReservadoParaTabs starts from DEFAULTTABHEIGHT, 60.
    ''' </summary>
    Protected Const DEFAULTTABHEIGHT As Integer = 60
    Protected Const DEFAULTPERSIANAHEIGHT As Integer = 40

    Protected Const TABBUTTONGUARDARFORM As String = "TABBUTTONGUARDARFORM"

#End Region

    Protected MultiViewformulario As MultiView = Nothing
    Protected MultiViewformularioNPBK As Panel = Nothing

    ''' <summary>
    ''' HiddenINFO_TabVisible holds the tab id that the client tab scripts write. ButtonTouchedTab
    ''' is the button those scripts click to post the change back to the server.
    ''' </summary>
    Protected HiddenINFO_TabVisible As HiddenField = New HiddenField,
              ButtonTouchedTab As Web.UI.WebControls.Button = New Web.UI.WebControls.Button(),
              NombreTab2NumOrden As Collection = New Collection
    ''' <summary>
    ''' Form definition being rendered. MaxAnchoform, MinAnchoform, Altoform_ and Expandible read it
    ''' without a null check, so it must be set before they are used.
    ''' </summary>
    Public pFormulario As _Apunte.cCatalogFormulario
    ''' <summary>
    ''' When set, its NombreControlUnico prefixes NombreControl, and setting Tocado notifies it.
    ''' </summary>
    Public pCampoContenedor As cControlCampoConFormularioModal = Nothing


    'BOTONES PRINCIPALES
    Protected pButtonGuardarForm As ImageButton = New ImageButton
    Protected pButtonAniadir As ImageButton = New ImageButton
    Protected pButtonBorrar As ImageButton = New ImageButton

    'PARA TABS y Arbol
    Protected pArbol As TreeView = Nothing
    Protected pTreeNodePrincipal As Web.UI.WebControls.TreeNode = Nothing
    Protected pPag As Page = Nothing
    Protected pViewState As StateBag = Nothing
    ''' <summary>
    ''' Expandible loops over this with a cControlCampo loop variable, so every item must be of that
    ''' type or the loop throws an InvalidCastException.
    ''' </summary>
    Protected pControlesPararaCampos As Collection = New Collection
    ''' <summary>
    ''' Keyed by the design element's Id through ControlesPararaElementosDisenio_ADD, so each Id has
    ''' at most one entry.
    ''' </summary>
    Protected pControlesPararaElementosDisenio As Collection = New Collection
    Protected pTabsElemDiseno As Collection = New Collection
    Protected pColeccionDeDivsParaTabJS As Collection = New Collection
    ''' <summary>
    ''' Set through SetSoloLectura and passed to ConstruirControl on both the first build and every
    ''' rebuild.
    ''' </summary>
    Protected pSoloLectura As Boolean = False
    ''' <summary>
    ''' Offsets that ReConstruirControl passes to ConstruirControl. AddFormulario passes 0 and 0
    ''' instead.
    ''' </summary>
    Protected pAdicionalTop As Integer = 0, pAdicionalLeft As Integer = 0
    ''' <summary>
    ''' Backing value for Altoform, which ignores it in responsive mode.
    ''' </summary>
    Protected pAltoform As Integer = 0
    ''' <summary>
    ''' Backing value for Anchoform; it is public, so reading it directly skips the min and max
    ''' clamping.
    ''' </summary>
    Public pAnchoform As Integer = 0
    ''' <summary>
    ''' Separate height that Altoform_ uses for the Listacontinua, Acordeon, DiscoSinTabs and
    ''' Persiana styles.
    ''' </summary>
    Protected AltoformEstiloListacontinua As Integer = 0

    Protected pArbol_SelectedNodeChanged As Boolean = False

#End Region 'Para montar los doms

    ''' <summary>
    ''' Hidden button created by ConstruirBoton_Submit and made the panel's DefaultButton.
    ''' </summary>
    Protected pBotonSubmit As Web.UI.WebControls.Button

    Public IncluirControlDeCambiosPropioAlCrearElFormulario As Boolean = False 'En las apps antiguas casi siempre habrá que poner esta propiedad a true para que se nos cree el form de cambios dentro del formulario.
    ''' <summary>
    ''' Hidden field whose value "1" marks the form as touched. See Tocado and
    ''' ComprobarCambiosAntesDeSalir.
    ''' </summary>
    Protected pRef2HiddenControlTouch As HiddenField = Nothing


    'Botones
    Public MostrarBotonDeGrabar As Boolean = False
    Public MostrarBotonDeAniadir As Boolean = False
    Public MostrarBotonDeBorrar As Boolean = False
    Public MostrarTituloTabUnico As Boolean = False

    Public EspacioReservadoParaTabs As Integer = DEFAULTTABHEIGHT
    Public EspacioReservadoParaArbol As Integer = ESPACIO_RESERVADO_PARA_ARBOL_MINIMO
    Protected Const ESPACIO_RESERVADO_PARA_TABS_X_DEFECTO As Integer = 60
    Protected Const ESPACIO_RESERVADO_PARA_TABS_MINIMO As Integer = 10
    ''' <summary>
    ''' Besides the tree minimum, Ancho_Para_responsive_Modal uses this as the width per form
    ''' column.
    ''' </summary>
    Protected Const ESPACIO_RESERVADO_PARA_ARBOL_MINIMO As Integer = 100
    Protected Const ESPACIO_RESERVADO_MARGEN_RAZONABLE As Integer = 30

    Public Datos2Compare As Collection = Nothing

    Public DivParaformularioModal As HtmlControls.HtmlGenericControl = Nothing 'Sólo se incializa en caso de que haya iconos de seleción en listas que va
    'a provocar la creación de formularios asociados.

    Protected pControlParaCrearFormulariosModales As cControlFormularioAsociado = Nothing
    Public pControlesEDSubformularios As Collection = New Collection 'Sólo guardara los controles que sean subformularios.
    Public pControlesEDEmbebApp As Collection = New Collection 'Sólo guardara los controles que sean subformularios que tengan embebidas app.
    Public pControlElementoDisenoSubformularioContenedor As cControlElementoSubformulario = Nothing 'Sólo lo alimentara el subformulario con su control contenedor.
    ''' <summary>
    ''' Shared backing string for GetFormFunction and GetFormFunctionCall.
    ''' </summary>
    Protected pGetFormFunction_ As String = String.Empty
    Public AuxControlParaNoSeguirCreandoformulariosModales As Boolean = False
    Public pControlesDeLosTabs As Collection = New Collection 'control embebido en cada tab.

    Public DelegadoParaCerrarVentana As DelCerrarVentana = Nothing
    Public CreadoDesdeBotonDeCampoFormularioNormal As Boolean = False
    ''' <summary>
    ''' Stored already normalised by the SecuencialParalDiferenciarFormularios setter, and appended
    ''' to NombreControl as "_SEC" plus this value.
    ''' </summary>
    Public pSecuencialParalDiferenciarFormularios As String = Nothing


#Region "Script para cambiar la visibilidad de los tabs"
    ''' <summary>
    ''' The marker *SUSTITUIR* appears in the function name and in both element ids, so one
    ''' substitution must fill all three the same way. At runtime the function stores the tab id in
    ''' the hidden field and clicks the hidden button to post back.
    ''' </summary>
    Protected Const ScriptVisibilidadTab As String = " function VisibilidadTab*SUSTITUIR*(IdDiv)" & vbCrLf _
                                                     & " { " & vbCrLf _
                                                     & "   HiddenTabVisto=document.getElementById('" & IDHiddenINFO_TabVisible & "*SUSTITUIR*') " & vbCrLf _
                                                     & "   HiddenTabVisto.value=IdDiv; " & vbCrLf _
                                                     & "   document.getElementById('" & IDButtonTouchedTab & "*SUSTITUIR*').click(); " & vbCrLf _
                                                     & " };" & vbCrLf
    ''' <summary>
    ''' Same body as ScriptVisibilidadTab under a different function name, so both tab layouts can
    ''' call their own entry point.
    ''' </summary>
    Protected Const ScriptVisibilidadTabNPBK As String = " function VisibilidadTabNPBK*SUSTITUIR*(IdDiv)" & vbCrLf _
                                                         & " { " & vbCrLf _
                                                        & "   HiddenTabVisto=document.getElementById('" & IDHiddenINFO_TabVisible & "*SUSTITUIR*') " & vbCrLf _
                                                         & "   HiddenTabVisto.value=IdDiv; " & vbCrLf _
                                                         & "   document.getElementById('" & IDButtonTouchedTab & "*SUSTITUIR*').click(); " & vbCrLf _
                                                         & " };" & vbCrLf
    ''' <summary>
    ''' Client-only tab switch with no postback. It hides every element with id IdDiv+0 through
    ''' IdDiv+Maxtabs, inclusive, then shows IdDiv+ThisDiv. For example, "T_" with ThisDiv 2 and
    ''' Maxtabs 3 hides T_0 to T_3, then shows T_2. It records ThisDiv in the hidden field if that
    ''' exists and calls PostChangeTab, which the page must define.
    ''' </summary>
    Protected Const ScriptVisibilidadTabJS As String = " function ScriptVisibilidadTabJS(IdDiv,ThisDiv,Maxtabs,HDIdCtRl_Id)" & vbCrLf _
                                                         & "{TabVisto=document.getElementById(IdDiv+ThisDiv); " & vbCrLf _
                                                         & " for (i=0; i<=Maxtabs; i++) { " & vbCrLf _
                                                         & "  UNTab=document.getElementById(IdDiv+i); " & vbCrLf _
                                                         & "  if (UNTab) { UNTab.style.display='none'; }" & vbCrLf _
                                                         & "  }" & vbCrLf _
                                                         & " TabVisto.style.display='block'; " & vbCrLf _
                                                         & " HDIdCtRl=document.getElementById(HDIdCtRl_Id);" & vbCrLf _
                                                         & " if (HDIdCtRl) { HDIdCtRl.value=ThisDiv; }" & vbCrLf _
                                                         & " PostChangeTab();" & vbCrLf _
                                                         & " };" & vbCrLf

#Region "paraelformulariomodals"
    ''' <summary>
    ''' Accordion with one section open. Content divs are numbered 1 to Maxtabs+1, but header
    ''' buttons use i-1, so with Maxtabs 2 the headers are _0 to _2 and the divs _1 to _3. Each
    ''' section is collapsed through maxHeight 0 and overflow hidden, and only the parent of the
    ''' chosen div stays displayed. The double class replace turns "pushed" back to plain before
    ''' pushing, so a header never ends up as "_pushed_pushed".
    ''' </summary>
    Protected Const ScriptVisibilidadTabJSAcUni__ As String = " function ScriptVisibilidadTabJSAcUni(NControl,ThisDiv,Maxtabs,HDIdCtRl_Id)" & vbCrLf _
                                                          & " { " & vbCrLf _
                                                          & "   var IdDiv='CAMPOFORM_DIVRREFERENCIA_AC_' + NControl + '_';" & vbCrLf _
                                                          & "   TabVisto=document.getElementById(IdDiv+ThisDiv).parentNode; " & vbCrLf _
                                                          & "   var ponervisible=true; " & vbCrLf _
                                                          & "   var elementovisible = null; " & vbCrLf _
                                                          & "   for (i=1; i<=Maxtabs+1; i++) { " & vbCrLf _
                                                          & "       UNcTab=document.getElementById('TabsACFormulario_'+ NControl +'_'+(i-1));" & vbCrLf _
                                                          & "       UNTab=document.getElementById(IdDiv+i); UNTab=UNTab.parentNode; " & vbCrLf _
                                                          & "       if (UNTab) { " & vbCrLf _
                                                          & "        UNTab.style.maxHeight=0; " & vbCrLf _
                                                          & "        UNTab.style.overflow='hidden'; " & vbCrLf _
                                                          & "        if (UNTab.id==TabVisto.id) { UNTab.style.display='block'; } " & vbCrLf _
                                                          & "         else {UNTab.style.display='none';}" & vbCrLf _
                                                          & "       }" & vbCrLf _
                                                          & "       if (UNcTab && UNTab) { " & vbCrLf _
                                                          & "        if (UNTab.id==TabVisto.id) { UNcTab.className=UNcTab.className.replace('PWformularioAC_menu_btn_pushed','PWformularioAC_menu_btn').replace('PWformularioAC_menu_btn','PWformularioAC_menu_btn_pushed'); } " & vbCrLf _
                                                          & "        else { UNcTab.className=UNcTab.className.replace('PWformularioAC_menu_btn_pushed','PWformularioAC_menu_btn'); }" & vbCrLf _
                                                          & "       } " & vbCrLf _
                                                          & "    }" & vbCrLf _
                                                          & "   TabVisto.style.display='block';" & vbCrLf _
                                                          & "   TabVisto.style.overflow='visible';" & vbCrLf _
                                                          & "   TabVisto.style.maxHeight=TabVisto.style.height; " & vbCrLf _
                                                          & "   HDIdCtRl=document.getElementById(HDIdCtRl_Id);" & vbCrLf _
                                                          & "   if (HDIdCtRl) { HDIdCtRl.value=ThisDiv; }" & vbCrLf _
                                                          & "   /*SUSTITUIR_EN_CHROME*/ " & vbCrLf _
                                                          & "   PostChangeTab();" & vbCrLf _
                                                          & " };" & vbCrLf

#End Region

    ''' <summary>
    ''' Single space, with no effect on the script wherever it is used.
    ''' </summary>
    Protected Const ScriptPartSustituirEnChrome As String = " "

#Region "paraelformulariomultiples"
    ''' <summary>
    ''' Accordion where each click toggles one section and others stay as they are. Open sections
    ''' are listed in the hidden field as bracketed numbers: opening 3 when the value is "[1]" gives
    ''' "[1][3]", and closing removes "[3]". On opening it calls a function whose name comes from
    ''' the section id by swapping CAMPOFORM_DIVREFERENCIAALTO_ for fAjustarTabExpandible_TB; any
    ''' error from that call is ignored.
    ''' </summary>
    Protected Const ScriptVisibilidadTabJSAcMul__ As String = " function ScriptVisibilidadTabJSAcMul(NControl,ThisDiv,Maxtabs,HDIdCtRl_Id)" & vbCrLf _
                                                  & " {  " & vbCrLf _
                                                  & "   var IdDiv='CAMPOFORM_DIVRREFERENCIA_AC_' + NControl + '_'; " & vbCrLf _
                                                  & "   TabVisto=document.getElementById(IdDiv+ThisDiv).parentNode; " & vbCrLf _
                                                  & "   var ponervisible=true; " & vbCrLf _
                                                  & "   var elementovisible = null; " & vbCrLf _
                                                  & "   HDIdCtRl=document.getElementById(HDIdCtRl_Id);" & vbCrLf _
                                                  & "   " & vbCrLf _
                                                  & "   UNcTab=document.getElementById('TabsACFormulario_'+ NControl +'_'+ (ThisDiv-1) );" & vbCrLf _
                                                  & "   " & vbCrLf _
                                                  & "   if (TabVisto.style.display=='none') {" & vbCrLf _
                                                  & "      TabVisto.style.display='block';" & vbCrLf _
                                                  & "      TabVisto.style.overflow='visible';" & vbCrLf _
                                                   & "      try { var f = TabVisto.id; f = f.replace('CAMPOFORM_DIVREFERENCIAALTO_', 'fAjustarTabExpandible_TB'); eval(f+'();');} catch (err) {}; " & vbCrLf _
                                                  & "      TabVisto.style.maxHeight=TabVisto.style.height; " & vbCrLf _
                                                  & "      if (HDIdCtRl){ HDIdCtRl.value +='['+ThisDiv+']'; } " & vbCrLf _
                                                  & "      if (UNcTab) { " & vbCrLf _
                                                  & "        UNcTab.className=UNcTab.className.replace('PWformularioAC_menu_btn','PWformularioAC_menu_btn_pushed'); " & vbCrLf _
                                                  & "      } }" & vbCrLf _
                                                  & "   else { " & vbCrLf _
                                                  & "      TabVisto.style.maxHeight=0; " & vbCrLf _
                                                  & "      TabVisto.style.overflow='hidden'; " & vbCrLf _
                                                  & "      TabVisto.style.display='none'; " & vbCrLf _
                                                  & "      if (HDIdCtRl){ HDIdCtRl.value = HDIdCtRl.value.replace('['+ThisDiv+']',''); } " & vbCrLf _
                                                  & "      if (UNcTab) { " & vbCrLf _
                                                  & "        UNcTab.className=UNcTab.className.replace('PWformularioAC_menu_btn_pushed','PWformularioAC_menu_btn'); " & vbCrLf _
                                                  & "      } }" & vbCrLf _
                                                  & "   /*SUSTITUIR_EN_CHROME*/ " & vbCrLf _
                                                  & "   PostChangeTab();" & vbCrLf _
                                                  & " };" & vbCrLf

#End Region
#End Region

#Region "Funciones para compilar en javascript un get form del formulario y subformularios para ser llamada con el intuito de recoger datos de cara a una grabacion por ajax."

    ''' <summary>
    ''' jQuery plugin "limiter(limit, elem)". On keyup, on focus and once at setup it cuts the text
    ''' to limit characters and writes the remaining count into elem. With limit 10 and 12 typed
    ''' characters the text is cut to 10 and the counter shows 0. An empty value returns early, so
    ''' the counter is not updated then.
    ''' </summary>
    Public Const fContadorRegistrosTextbox As String = "(function ($) {" _
                                                          & "    $.fn.extend({" _
                                                          & "        limiter: function (limit, elem) {" _
                                                          & "            $(this).on('keyup focus', function () {" _
                                                          & "                setCount(this, elem);" _
                                                          & "            });" _
                                                          & "            function setCount(src, elem) {" _
                                                          & "                if (!src) return; " _
                                                          & "                if (!src.value) return; " _
                                                          & "                var chars = src.value.length;" _
                                                          & "                if (chars > limit) {" _
                                                          & "                    src.value = src.value.substr(0, limit);" _
                                                          & "                    chars = limit;" _
                                                          & "                }" _
                                                          & "                elem.html(limit - chars);" _
                                                          & "            }" _
                                                          & "            setCount($(this)[0], elem);" _
                                                          & "        }" _
                                                          & "    });" _
                                                          & "})(jQuery);"

    ''' <summary>
    ''' Name of the generated getter; the control-name placeholder keeps one function per form
    ''' instance.
    ''' </summary>
    Public Const GETFORM_NAME = "GetForm[SUSTITUIR_X_NOMBRECONTROL]"
    ''' <summary>
    ''' Start of a JS function that builds Bloque.Formulario with page url, form name, record id,
    ''' the value of element HiddenCurrentValueFormXPage (which must exist on the page) and the
    ''' trigger. Field and subform entries are filled in by script placed between this text and
    ''' GETFORM_FIN, which returns Bloque and closes the function, so the two must always be used as
    ''' a pair.
    ''' </summary>
    Public Const GETFORM_INI As String = "function GetForm[SUSTITUIR_X_NOMBRECONTROL](disparador) { var CValue=null;" & vbCrLf _
                                       & " var Bloque=new Object(); " & vbCrLf _
                                       & " Bloque.Formulario=new Object(); " & vbCrLf _
                                       & " Bloque.Formulario['@url']=window.location.href;" & vbCrLf _
                                       & " Bloque.Formulario['@nbform']='[SUSTITUIR_X_NOMBREFORMULARIO]';" & vbCrLf _
                                       & " Bloque.Formulario['@idvalue']='[SUSTITUIR_X_ID]';" & vbCrLf _
                                       & " Bloque.Formulario['@idvsesion']=document.getElementById('HiddenCurrentValueFormXPage').value; " & vbCrLf _
                                       & " Bloque.Formulario['@disparador']=disparador;" & vbCrLf _
                                       & " Bloque.Formulario.campo=[]; " & vbCrLf _
                                       & " Bloque.Formulario.subform=[]; "
    Public Const GETFORM_FIN As String = " return Bloque; } " & vbCrLf

#End Region


    ''' <summary>
    ''' After [SUSTITUIRXMS] milliseconds it clicks element [SUSTITUIRXID]. If the modal layer
    ''' DivCapaModal is visible, the click only happens when the element is inside that layer;
    ''' otherwise nothing is clicked.
    ''' </summary>
    Private Const TIMERSCRIPT As String = "setTimeout(function(){ if($('#DivCapaModal').is(':visible')) { var M=$('#DivCapaModal').find('#[SUSTITUIRXID]'); if(M.length > 0) {$('#[SUSTITUIRXID]').click();}else{/*OtroModal*/}} else { $('#[SUSTITUIRXID]').click(); }},[SUSTITUIRXMS]);"


#Region "funciones crear control"

    Private FormularioConMultiView As Boolean

    ''' <summary>
    ''' The touch control goes through the Ref2HiddenControlTouch property, which is a HiddenField,
    ''' so passing any other kind of control fails the conversion. With view state off, nothing in
    ''' this panel survives a postback through view state, so it has to be rebuilt on each request.
    ''' </summary>
    Public Sub New(ByRef aPage As Page, ByRef aFormulario As _Apunte.cCatalogFormulario, aRef2HiddenControlTouch As Control)
        MyBase.New()

        Me.pPag = aPage
        Me.pFormulario = aFormulario
        Ref2HiddenControlTouch = aRef2HiddenControlTouch

        Me.EnableViewState = False
    End Sub

    ''' <summary>
    ''' Returns Nothing when the page or the form is missing. Responsive forms get
    ''' cControlFormulario_Responsive; every other mode gets this class.
    ''' </summary>
    Public Shared Function GetApropiateControlFormulario(ByRef aPage As Page, ByRef aFormulario As _Apunte.cCatalogFormulario, aRef2HiddenControlTouch As Control) As cControlFormulario
        If aFormulario Is Nothing Or aPage Is Nothing Then
            Return Nothing
        End If

        Select Case aFormulario.Modorenderizacion
            Case cCatalogFormulario.eModoRenderizacion.responsive
                Return New cControlFormulario_Responsive(aPage, aFormulario, aRef2HiddenControlTouch)
            Case Else
                Return New cControlFormulario(aPage, aFormulario, aRef2HiddenControlTouch)
        End Select

    End Function

    Public Property GetFormFunction As String
        Get
            Return pGetFormFunction_
        End Get
        Set(ByVal value As String)
            pGetFormFunction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same string as GetFormFunction; there is no separate call text.
    ''' </summary>
    Public ReadOnly Property GetFormFunctionCall As String
        Get
            Return pGetFormFunction_
        End Get
    End Property

    ''' <summary>
    ''' In responsive mode the form's own Alto is returned and any value set here is ignored.
    ''' </summary>
    Public Shadows Property Altoform As Integer
        Get

            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.responsive Then
                Return Alto_Para_responsive_Modal
            End If

            Return pAltoform
        End Get
        Set(ByVal value As Integer)
            pAltoform = value
        End Set
    End Property


    ''' <summary>
    ''' Responsive mode returns Ancho_Para_responsive_Modal. Otherwise the stored width is clamped,
    ''' with a limit of zero meaning no limit, and the max is checked first. With max 800 and min
    ''' 300, 900 gives 800 and 200 gives 300. If min is 600 and max 400, a stored 500 gives 400.
    ''' </summary>
    Public Shadows Property Anchoform As Integer
        Get

            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.responsive Then
                Return Ancho_Para_responsive_Modal
            End If

            If MaxAnchoform > 0 AndAlso pAnchoform > MaxAnchoform Then
                Return MaxAnchoform
            ElseIf MinAnchoform > 0 AndAlso pAnchoform < MinAnchoform Then
                Return MinAnchoform
            Else
                Return pAnchoform
            End If

        End Get
        Set(ByVal value As Integer)
            pAnchoform = value
        End Set
    End Property


    ''' <summary>
    ''' Read from the form's advanced properties on each access. See also MinAnchoform.
    ''' </summary>
    Public ReadOnly Property MaxAnchoform As Integer
        Get
            Return Me.pFormulario.PropiedadesAvanzadas.ItemValueInt("maxwidth_px")
        End Get
    End Property
    Public ReadOnly Property MinAnchoform As Integer
        Get
            Return Me.pFormulario.PropiedadesAvanzadas.ItemValueInt("minwidth_px")
        End Get
    End Property


    ''' <summary>
    ''' Empty when there is no form, unlike NombreControl, which falls back to "cControlFormulario".
    ''' </summary>
    Public ReadOnly Property __NombreFormulario As String
        Get
            If pFormulario Is Nothing Then Return String.Empty
            Return pFormulario.__Nombre
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Same as NombreControl, including its side effect of writing AjaxJSInfoNombreControl.
    ''' </summary>
    Public ReadOnly Property __Nombre As String
        Get
            Return Me.NombreControl
        End Get
    End Property


    ''' <summary>
    ''' Returns the live collection, so changes made by callers change this control's field list.
    ''' </summary>
    Public ReadOnly Property ControlesPararaCampos As Collection
        Get
            ControlesPararaCampos = pControlesPararaCampos
        End Get
    End Property

    Public ReadOnly Property ControlesPararaElementosDisenio As Collection
        Get
            ControlesPararaElementosDisenio = pControlesPararaElementosDisenio
        End Get
    End Property


    ''' <summary>
    ''' Ignores a null control or one without a design element. An existing entry with the same Id
    ''' is removed first, so the latest control replaces it instead of making Add fail on a
    ''' duplicate key.
    ''' </summary>
    Public Sub ControlesPararaElementosDisenio_ADD(ByVal C As cControlElementoDiseno)
        If C Is Nothing Then
            Exit Sub
        End If
        If C.ElementoDiseno Is Nothing Then
            Exit Sub
        End If


        Dim StrId As String = C.ElementoDiseno.Id
        If pControlesPararaElementosDisenio.Contains(StrId) Then pControlesPararaElementosDisenio.Remove(StrId)
        pControlesPararaElementosDisenio.Add(C, StrId)
    End Sub


    Public Overridable ReadOnly Property MiCom As _Apunte.cComunArea
        Get
            If pFormulario Is Nothing Then Return Nothing
            Return pFormulario.MiCom
        End Get
    End Property


    Public Overridable Property CampoContenedor As cControlCampoConFormularioModal

        Get
            Return pCampoContenedor
        End Get
        Set(ByVal value As cControlCampoConFormularioModal)
            pCampoContenedor = value
        End Set
    End Property

    Public Overridable ReadOnly Property NombreFormulario As String
        Get
            If pFormulario Is Nothing Then Return ""
            Return pFormulario.Nombre
        End Get
    End Property

    Public Overridable ReadOnly Property Ref2ButtonGuardarForm As ImageButton
        Get
            Return pButtonGuardarForm
        End Get
    End Property
    Public Overridable ReadOnly Property Ref2ButtonAniadir As ImageButton
        Get
            Return pButtonAniadir
        End Get
    End Property
    Public Overridable ReadOnly Property Ref2ButtonBorrar As ImageButton
        Get
            Return pButtonBorrar
        End Get
    End Property
    Public Overridable ReadOnly Property Formulario As _Apunte.cCatalogFormulario
        Get
            Return pFormulario
        End Get
    End Property
    Public Overridable ReadOnly Property TabsElemDiseno As Collection
        Get
            TabsElemDiseno = pTabsElemDiseno
        End Get
    End Property

    Public Property aViewState As StateBag
        Get
            Return pViewState
        End Get
        Set(ByVal value As StateBag)
            pViewState = value
        End Set
    End Property

    ''' <summary>
    ''' Touched state is only the hidden field's value "1". With no hidden field, the getter returns
    ''' False and the setter does nothing at all. Otherwise the setter writes "1" or empty, then
    ''' calls CampoContenedor.Tocado() for both True and False.
    ''' </summary>
    Public Overridable Property Tocado As Boolean
        Get
            If Ref2HiddenControlTouch IsNot Nothing Then
                Return Ref2HiddenControlTouch.Value = "1"
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            If Ref2HiddenControlTouch IsNot Nothing Then
                Ref2HiddenControlTouch.Value = IIf(value, "1", String.Empty)
                If CampoContenedor IsNot Nothing Then
                    CampoContenedor.Tocado()
                End If
            End If
        End Set

    End Property

    Public Overridable Property Ref2HiddenControlTouch As HiddenField
        Get
            Return pRef2HiddenControlTouch
        End Get
        Set(ByVal value As HiddenField)
            pRef2HiddenControlTouch = value
        End Set
    End Property

    ''' <summary>
    ''' True only when a hidden touch field exists and has a non-empty ID.
    ''' </summary>
    Public Overridable ReadOnly Property ComprobarCambiosAntesDeSalir As Boolean
        Get
            If Me.pRef2HiddenControlTouch Is Nothing Then Return False
            If Me.pRef2HiddenControlTouch.ID = "" Or Me.pRef2HiddenControlTouch.ID Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Normalises the value for use inside ids. Numeric text goes through CInt with "-" replaced,
    ''' so "-12" becomes "_12" and "3.7" becomes "4". A number outside Int32 range throws
    ''' OverflowException. Non-numeric text is replaced by its hash code, treated the same way.
    ''' </summary>
    Public Overridable Property SecuencialParalDiferenciarFormularios As String
        Get
            Return pSecuencialParalDiferenciarFormularios
        End Get
        Set(value As String)
            If value Is Nothing Then
                pSecuencialParalDiferenciarFormularios = Nothing
            ElseIf Not (IsNumeric(value)) Then
                pSecuencialParalDiferenciarFormularios = value.GetHashCode.ToString.Replace("-", "_")
            Else
                pSecuencialParalDiferenciarFormularios = CInt(value).ToString.Replace("-", "_")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built from the inside out: the form name with "." and "-" turned into "_", then the
    ''' container field's unique name plus "__", then the subform prefix, then the sequence. Form
    ''' "ventas.pedido" in field "C1" inside subform "S" (tab 2, element 7) with sequence "5" gives
    ''' "S_Subf_2_7_C1__ventas_pedido_SEC5". Each read also stores the result in the form's
    ''' AjaxJSInfoNombreControl.
    ''' </summary>
    Public Overridable ReadOnly Property NombreControl As String
        Get
            Dim Res As String = String.Empty
            If pFormulario Is Nothing Then
                Res = "cControlFormulario"
            Else
                Res = pFormulario.Nombre.Replace(".", "_").Replace("-", "_")
            End If

            If CampoContenedor IsNot Nothing Then
                Res = IIf(CampoContenedor.NombreControlUnico = "", "", CampoContenedor.NombreControlUnico & "__") & Res
            End If

            If pControlElementoDisenoSubformularioContenedor IsNot Nothing Then
                Res = pControlElementoDisenoSubformularioContenedor.NombreControlUnico & "_Subf_" & pControlElementoDisenoSubformularioContenedor.IdTab.ToString & "_" & pControlElementoDisenoSubformularioContenedor.ElementoDiseno.Id & "_" & Res
            End If
            If SecuencialParalDiferenciarFormularios IsNot Nothing Then
                Res = Res & "_SEC" & SecuencialParalDiferenciarFormularios
            End If

            If pFormulario IsNot Nothing Then
                pFormulario.AjaxJSInfoNombreControl = Res
            End If

            Return Res
        End Get
    End Property


    ''' <summary>
    ''' For the four continuous styles the getter reads AltoformEstiloListacontinua instead of
    ''' Altoform. The setter always writes Altoform too, so both heights stay in step.
    ''' </summary>
    Public Overridable Property Altoform_ As Integer
        Get
            If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Listacontinua _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Acordeon _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.DiscoSinTabs _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Persiana Then
                Return AltoformEstiloListacontinua
            End If
            Return Altoform
        End Get
        Set(ByVal value As Integer)
            If pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Listacontinua _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Acordeon _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.DiscoSinTabs _
                Or pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Persiana Then
                AltoformEstiloListacontinua = value
            End If
            Altoform = value

        End Set
    End Property
    ''' <summary>
    ''' Returns the first positive value among the form's Ancho, minwidth_px and maxwidth_px.
    ''' Failing those, 2 to 11 columns give ncol times 100, for example 4 columns give 400. Any
    ''' other case returns Nothing, which is 0 for an Integer; -1 means there is no form.
    ''' </summary>
    Public Overridable ReadOnly Property Ancho_Para_responsive_Modal As Integer
        Get
            If Me.pFormulario Is Nothing Then Return -1

            If pFormulario.Ancho > 0 Then

                Return pFormulario.Ancho

            ElseIf pFormulario.PropiedadesAvanzadas.ItemValueInt("minwidth_px") > 0 Then

                Return pFormulario.PropiedadesAvanzadas.ItemValueInt("minwidth_px")

            ElseIf pFormulario.PropiedadesAvanzadas.ItemValueInt("maxwidth_px") > 0 Then

                Return pFormulario.PropiedadesAvanzadas.ItemValueInt("maxwidth_px")

            ElseIf pFormulario.ncol > 1 And pFormulario.ncol < 12 Then

                Return pFormulario.ncol * cControlFormulario.ESPACIO_RESERVADO_PARA_ARBOL_MINIMO

            End If
            Return Nothing
        End Get
    End Property


    Public Overridable ReadOnly Property Alto_Para_responsive_Modal As Integer
        Get
            If Me.pFormulario Is Nothing Then Return -1
            Return pFormulario.Alto
        End Get
    End Property


    ''' <summary>
    ''' Only Listacontinua forms can be expandable. The result is True as soon as any field control
    ''' is a cControlCampoformulario whose field has ExpandirALoAlto.
    ''' </summary>
    Public ReadOnly Property Expandible As Boolean
        Get
            If Me.pFormulario.Estilo = cCatalogFormulario.eEstiloTabs.Listacontinua Then
                For Each Ctrl As cControlCampo In Me.ControlesPararaCampos
                    If TypeOf (Ctrl) Is cControlCampoformulario AndAlso _
                        CType(Ctrl, cControlCampoformulario).CampoForm.ExpandirALoAlto Then

                        Return True
                    End If
                Next
            End If

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when there is no form, which is the enum member with value 0.
    ''' </summary>
    Public ReadOnly Property ModoRenderizacion As cCatalogFormulario.eModoRenderizacion
        Get
            If Me.pFormulario Is Nothing Then Return 0
            Return (CType(Me.pFormulario.Modorenderizacion, cCatalogFormulario.eModoRenderizacion))
        End Get

    End Property

    ''' <summary>
    ''' Also marks the form itself as rendered read-only, so code that only holds the form sees the
    ''' same flag.
    ''' </summary>
    Public WriteOnly Property SetSoloLectura As Boolean
        Set(ByVal value As Boolean)
            Me.pSoloLectura = value
            If Me.pFormulario IsNot Nothing Then
                Me.pFormulario.Formulario_Renderizado_En_Solo_Lectura = value
            End If
        End Set
    End Property


    Public Overridable ReadOnly Property ControlParaCrearFormulariosModales As cControlFormularioAsociado
        Get
            Return pControlParaCrearFormulariosModales
        End Get

    End Property


#Region "nuevo"

    ''' <summary>
    ''' The read-only flag is stored even when there is no form; the build itself is skipped in that
    ''' case. The build always starts at offset 0 and 0.
    ''' </summary>
    Public Overloads Sub AddFormulario(ByRef C As Control, Optional ByVal SoloLectura As Boolean = False)

        Me.SetSoloLectura = SoloLectura
        If Me.pFormulario Is Nothing Then
            Exit Sub
        End If

        ConstruirControl(Me.pSoloLectura, 0, 0, False, False)

    End Sub


    Protected Sub pControlsAdd_(ByVal C As Control)


        InnerDiv.Controls.Add(C)
    End Sub
    Protected Function pControlsContains(ByVal C As Control) As Boolean

        Return InnerDiv.Controls.Contains(C)
    End Function

    ''' <summary>
    ''' The visible tab is read before anything else because the rebuild may reset
    ''' HiddenINFO_TabVisible. When reloading, a null record id clears the form and marks it not
    ''' initialised; any other id reloads that record. Without a reload, Web2Form runs unless
    ''' HacerWeb2Form is False. After the rebuild, a saved tab that differs from the new value is
    ''' written back and the tab styles are refreshed.
    ''' </summary>
    Public Overridable Sub ReConstruirControl(ByVal VolverACargarLosDatos As Boolean, ByVal ConservarPosicionTabs As Boolean, Optional ByVal HacerWeb2Form As Boolean = True)

        Dim valtm As String = HiddenINFO_TabVisible.Value


        If VolverACargarLosDatos Then
            If cUtilCadena.IsNull(pFormulario.IdRegistroDatos) Then
                pFormulario.LimpiarDatosDelFormulario(True)
                pFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.noinicializado
            Else
                pFormulario.CargarDatosDelformularioXId(pFormulario.IdRegistroDatos, False, True, True)
            End If
        ElseIf HacerWeb2Form Then
            Web2Form()
        End If

        ConstruirControl(Me.pSoloLectura, Me.pAdicionalTop, Me.pAdicionalLeft, False, True)

        If ConservarPosicionTabs And Not cUtilCadena.IsNull(valtm) Then
            If Not (HiddenINFO_TabVisible.Value = valtm) Then
                HiddenINFO_TabVisible.Value = valtm
                ActualizarEstiloDeLosTabs()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The hidden button becomes the panel's DefaultButton, so pressing Enter in a field targets
    ''' it, and its OnClientClick returns false, so Enter does not submit the page. Any exception is
    ''' caught, so the build goes on without the default button.
    ''' </summary>
    Protected Overridable Sub ConstruirBoton_Submit()
        Try
            pBotonSubmit = New Web.UI.WebControls.Button
            pBotonSubmit.ID = cControlFormulario.IDButtonSubmit & Me.NombreControl

            pBotonSubmit.OnClientClick = "return false;"
            pBotonSubmit.Style("display") = "none"
            pBotonSubmit.UseSubmitBehavior = True
            Me.pControlsAdd_(pBotonSubmit)

            Me.DefaultButton = pBotonSubmit.ID

        Catch ex As Exception
            Dim Co As Boolean = True
        End Try

    End Sub

#End Region

End Class
