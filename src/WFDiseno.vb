' Serves the form designer page. OnInit finds the signed-in common area and builds the whole page
' in code. OnLoad, for users allowed to design, takes the designer state from the session or makes
' a new one, loads the form named in the address or the one kept under ReloadformDesigner, and
' stores the state back. The page never posts back: the embedded script calls the ajxtoolDesigner
' and ajxtoolResponsive web methods, always sending the literal 'WFDisenoForm' as idvsesion. The
' name of a loaded form reaches the script through a hidden field, and the script opens that form
' when it starts.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFDiseno.aspx[?form=]: the form designer. It keeps the designer's state in the session, a
''' cWFDisenoAux_ under "WFDisenoForm" (the key ajxtoolDesigner reads, and the idvsesion of its
''' methods and of ajxtoolResponsive's, in the hidden field HiddenCurrentValueFormXPage), with the
''' common area of the signed-in user and the form to design: the one in the address, else the one
''' the forms asked for (ajxtool SetFormToLoad / CargarFormularioSession, "ReloadformDesigner").
''' The page shows the tree of tables and forms, the form's design, the properties of what is
''' chosen and the tools that call those methods. The designer is one of the developer tools of
''' the forms (cComunArea.DesarrolloVisible). The page is built in code: register it in
''' web.config system.web/httpHandlers.
''' </summary>
Public Class WFDiseno
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Session key for the name of the form last opened here. OnLoad falls back to it when the
    ''' address names no form, and rewrites it with each form it loads, so reloading without ?form
    ''' reopens the same form.
    ''' </summary>
    Public Const SESION_FORMULARIO_A_CARGAR As String = "ReloadformDesigner"

    ''' <summary>
    ''' Set in OnInit. When it is Nothing, OnInit builds no controls and OnLoad returns at once, so
    ''' no other member runs against an empty area.
    ''' </summary>
    Private pCom As cComunArea
    ''' <summary>
    ''' Designer state for this request. OnLoad takes it from the session or makes a new one, and
    ''' writes it back to the session at its end.
    ''' </summary>
    Private pAux As cWFDisenoAux_
    ''' <summary>
    ''' The page's only HtmlForm. ConstruirEsqueleto adds the message and the whole designer to it.
    ''' </summary>
    Private pFormularioWeb As HtmlForm
    ''' <summary>
    ''' Shows permission and loading errors. It sits outside pDisenador, so it stays visible when
    ''' the designer is hidden.
    ''' </summary>
    Private pMensaje As HtmlGenericControl
    ''' <summary>
    ''' Carries the name of the loaded form to the script. It stays empty when no form loaded.
    ''' </summary>
    Private pFormularioInicial As HiddenField
    ''' <summary>
    ''' Wraps the toolbar, panels, dialogs and script, so OnLoad can hide all of them at once.
    ''' </summary>
    Private pDisenador As HtmlGenericControl

    ''' <summary>
    ''' The skeleton is built here, before OnLoad, so the controls that OnLoad fills already exist
    ''' when it runs.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        pCom = WFFormulario.ComunAreaDeLaPagina(Me)
        ' Without a common area nothing is built, because every text goes through Palabra and
        ' Palabra needs pCom.
        If pCom Is Nothing Then Exit Sub
        ConstruirEsqueleto()
    End Sub

    ''' <summary>
    ''' The designer of the session (a new one the first time), with the user's common area and
    ''' the form to design loaded.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If pCom Is Nothing Then Exit Sub
        ' Users without DesarrolloVisible get only the message. Hidden controls are not rendered,
        ' so the script never reaches the browser, and the session state is neither read nor
        ' stored.
        If Not pCom.DesarrolloVisible Then
            pDisenador.Visible = False
            pMensaje.InnerText = pCom.GetWord("¬No tiene permiso para diseñar formularios")
            Exit Sub
        End If
        ' TryCast gives Nothing both when the key is empty and when it holds another type, and a
        ' fresh state is made in either case.
        pAux = TryCast(Session(cWFDisenoAux_.CLAVE_SESION), cWFDisenoAux_)
        If pAux Is Nothing Then pAux = New cWFDisenoAux_(pCom)
        ' A kept state gets this request's common area, so it never works with the area of an
        ' earlier request.
        pAux.pb_Com = pCom
        ' The form is cleared on every load. A missing or failed name then leaves no form from an
        ' earlier request in the state.
        pAux.Formulario = Nothing

        ' The address wins over the session: ?form=Clientes opens Clientes even if the session
        ' kept another form. Because of Trim, a blank ?form counts as empty and falls through to
        ' the kept name.
        Dim Nombre As String = If(Request.QueryString("form"), String.Empty).Trim
        ' A missing session value becomes String.Empty through If, so Trim never runs on Nothing.
        If Nombre = String.Empty Then Nombre = If(CStr(Session(SESION_FORMULARIO_A_CARGAR)), String.Empty).Trim
        If Nombre <> String.Empty Then
            Dim F As New cCatalogFormulario(pCom)
            F.DisenoDesdeWeb = True
            If F.LoadXNombre_ParaDiseno(Nombre) Then
                pAux.Formulario = F
                ' The table name is upper-cased and bracketed. For example, table clientes is
                ' stored as [CLIENTES].
                Dim Tabla As String = "[" & F.TablaDatos.ToUpper & "]"
                ' Contains keeps the list free of duplicates, so reopening a form of the same
                ' table adds nothing.
                If Not pAux.TablasDesplegadas.Contains(Tabla) Then pAux.TablasDesplegadas.Add(Tabla)
                ' The name as loaded (F.Nombre), rather than the text from the address or session,
                ' is kept and handed to the script.
                Session(SESION_FORMULARIO_A_CARGAR) = F.Nombre
                pFormularioInicial.Value = F.Nombre
            Else
                ' A failed load leaves pAux.Formulario Nothing and the hidden field empty, so the
                ' script opens no form. The name kept in the session stays as it was.
                pMensaje.InnerText = pCom.GetWord("¬El formulario no existe") & ": " & Nombre
            End If
        End If
        ' The folder of the application where LeerXML leaves the forms' XML.
        Dim Tmp As String = IO.Path.Combine(pCom.SessionAppPath, "TmpFiles")
        ' The TmpFiles folder lives under the session's application path and is made on the first
        ' visit that finds it missing.
        If Not IO.Directory.Exists(Tmp) Then IO.Directory.CreateDirectory(Tmp)
        ' The state is stored even when it came from the session, so a newly made one is in place
        ' before the script's first web-method call. The key is fixed, so every designer window in
        ' one session shares this single state.
        Session(cWFDisenoAux_.CLAVE_SESION) = pAux
        ' Registration comes after the state is stored under the key, and it passes this page and
        ' the common area with the key.
        cLimpiarVariablesDeSesionEnDesuso.Registrar(cWFDisenoAux_.CLAVE_SESION, Me, pCom)
    End Sub


    ''' <summary>
    ''' Every text the page shows passes through here into the user's language. It needs pCom, so it
    ''' can only run once OnInit has found the area.
    ''' </summary>
    Private Function Palabra(ByVal aTexto As String) As String
        Return pCom.GetWord(aTexto)
    End Function

    ''' <summary>
    ''' type=button keeps the button from submitting the form. A click runs only the aOnClick
    ''' script, and the label is translated.
    ''' </summary>
    Private Function Boton(ByVal aTexto As String, ByVal aOnClick As String) As HtmlGenericControl
        Dim B As New HtmlGenericControl("button")
        B.Attributes("type") = "button"
        B.Attributes("class") = "PWDBoton"
        B.Attributes("onclick") = aOnClick
        B.InnerText = Palabra(aTexto)
        Return B
    End Function

    ''' <summary>
    ''' The static ClientIDMode makes the rendered id equal to aId. The CSS rules (#PWDBarra,
    ''' #PWDCuerpo…) and the script's getElementById calls depend on that. When aClase is empty, no
    ''' class attribute is written.
    ''' </summary>
    Private Function Capa(ByVal aId As String, Optional ByVal aClase As String = "") As HtmlGenericControl
        Dim D As New HtmlGenericControl("div")
        D.ID = aId
        D.ClientIDMode = ClientIDMode.Static
        If aClase <> String.Empty Then D.Attributes("class") = aClase
        Return D
    End Function

    ''' <summary>
    ''' The page: the toolbar, the tree, the design, the properties, the options of the element
    ''' chosen in a responsive design and the dialogs to add a form, a field or copy a form.
    ''' </summary>
    Private Sub ConstruirEsqueleto()
        ' The page has no markup file, so the doctype, html, head and body are all written as
        ' controls here.
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
        Dim Cabecera As New HtmlHead
        Dim Titulo As New HtmlTitle
        Titulo.Text = Palabra("¬Diseñador de formularios")
        Cabecera.Controls.Add(Titulo)
        Cabecera.Controls.Add(New LiteralControl("<meta charset='utf-8'/>" & vbCrLf))
        ' The script calls LlamarAjax, showError, showWarning, showInfo and $ without defining any
        ' of them, so they have to be on the page before the script runs.
        Cabecera.Controls.Add(cScriptCliente.Cabecera(Me))
        Dim Estilo As New HtmlGenericControl("style")
        ' The fixed CSS from Css goes inline in the head.
        Estilo.InnerHtml = Css()
        Cabecera.Controls.Add(Estilo)
        Controls.Add(Cabecera)
        Controls.Add(New LiteralControl(vbCrLf & "<body id='MyBody'>" & vbCrLf))
        pFormularioWeb = New HtmlForm
        pFormularioWeb.ID = "FormWFDiseno"
        ' Everything goes through the web methods: the page never posts back.
        pFormularioWeb.Attributes("onsubmit") = "return false;"
        Controls.Add(pFormularioWeb)
        Controls.Add(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>"))

        ' The message is added before and outside pDisenador, so it still shows when OnLoad hides
        ' the designer.
        pMensaje = Capa("WFDiseno_Mensaje", " PWTextError ")
        pFormularioWeb.Controls.Add(pMensaje)

        ' The session key of the designer, where the methods and the forms' scripts look for it.
        Dim Identif As New HiddenField
        Identif.ID = "HiddenCurrentValueFormXPage"
        Identif.ClientIDMode = ClientIDMode.Static
        ' The field holds the designer's session key itself, not an id per page.
        Identif.Value = cWFDisenoAux_.CLAVE_SESION
        pFormularioWeb.Controls.Add(Identif)
        ' The field is left empty here. OnLoad fills it only when a form loads, and the script's
        ' last line opens whatever name it finds there.
        pFormularioInicial = New HiddenField
        pFormularioInicial.ID = "WFDiseno_FormularioInicial"
        pFormularioInicial.ClientIDMode = ClientIDMode.Static
        pFormularioWeb.Controls.Add(pFormularioInicial)

        ' Everything after this goes inside pDisenador, including the script, so hiding it removes
        ' every tool from the response.
        pDisenador = Capa("PWDDisenador")
        pFormularioWeb.Controls.Add(pDisenador)

        Dim Barra As HtmlGenericControl = Capa("PWDBarra", " PWcabecera_toolbar ")
        Dim TituloF As HtmlGenericControl = Capa("PWDTitulo")
        Barra.Controls.Add(TituloF)
        ' Each pair is a caption and the script for its button. nuevo(4), nuevo(3) and nuevo(2)
        ' send 4, 3 or 2 as the AddNewElem type. Type 4 needs no block, while 3 and 2 need
        ' bloqueElegido: the chosen tab or block, else the first tab in the design. The script
        ' treats a reply of null, '' or text starting with 'ERROR:' as a failure.
        For Each B As String() In {New String() {"¬Nuevo formulario", "dialogo('PWDDlgFormulario');"},
                                   New String() {"¬Copiar formulario", "dialogoCopiar();"},
                                   New String() {"¬Nuevo tab", "nuevo(4);"},
                                   New String() {"¬Nuevo bloque", "nuevo(3);"},
                                   New String() {"¬Nuevo texto", "nuevo(2);"},
                                   New String() {"¬Nuevo campo", "dialogoCampo();"},
                                   New String() {"¬Borrar", "borrar();"},
                                   New String() {"¬Actualizar XML", "actualizarXML();"},
                                   New String() {"¬Ver XML", "leerXML();"},
                                   New String() {"¬Responsive", "responsive('1');"},
                                   New String() {"¬No responsive", "responsive('0');"},
                                   New String() {"¬Ver formulario", "verFormulario();"}}
            ' B(0) is translated inside Boton, while B(1) goes in unchanged as the onclick script.
            Barra.Controls.Add(Boton(B(0), B(1)))
        Next
        ' The toolbar goes inside pDisenador, so users who cannot design never see it.
        pDisenador.Controls.Add(Barra)

        ' Three columns side by side: tree, design and right panel, at 20%, 50% and 30% wide in
        ' Css.
        Dim Cuerpo As HtmlGenericControl = Capa("PWDCuerpo")
        Dim PanelArbol As HtmlGenericControl = Capa("PWDPanelArbol")
        Dim Filtro As New HtmlInputText
        Filtro.ID = "PWDFiltro"
        Filtro.ClientIDMode = ClientIDMode.Static
        Filtro.Attributes("placeholder") = Palabra("¬Buscar tabla o formulario")
        ' Enter (keyCode 13) reloads the tree with the filter text. The form's onsubmit keeps
        ' Enter from submitting the page.
        Filtro.Attributes("onkeyup") = "if(event.keyCode==13){cargarArbol();}"
        PanelArbol.Controls.Add(Filtro)
        PanelArbol.Controls.Add(Capa("PWDArbol"))
        Cuerpo.Controls.Add(PanelArbol)
        Cuerpo.Controls.Add(Capa("PWDDiseno"))
        Dim PanelDerecho As HtmlGenericControl = Capa("PWDPanelDerecho")
        ' The responsive options come above the properties. They stay hidden until
        ' ShowResponsiveOptions or ShowPropTAB shows them.
        PanelDerecho.Controls.Add(OpcionesResponsive())
        PanelDerecho.Controls.Add(Capa("PWDPropiedades"))
        Cuerpo.Controls.Add(PanelDerecho)
        pDisenador.Controls.Add(Cuerpo)

        ' The dialogs are plain HTML with display:none, and dialogo(id) opens them.
        pDisenador.Controls.Add(New LiteralControl(Dialogos()))
        ' Textos comes first so PWDTextos exists before the script uses it. The script goes last
        ' inside pDisenador so the elements exist when its top-level lookups and cargarArbol run.
        pDisenador.Controls.Add(cUtilMisc.fAux_Script(Textos() & Script, "WFDiseno_Script"))
    End Sub

    ''' <summary>
    ''' The options of a field, design element or block chosen in a responsive design: its title,
    ''' its columns and its place.
    ''' </summary>
    Private Function OpcionesResponsive() As HtmlGenericControl
        ' Hidden until the script shows it: ShowResponsiveOptions for a field, design element or
        ' block, and ShowPropTAB for a tab.
        Dim D As HtmlGenericControl = Capa("PWDResponsive")
        D.Style("display") = "none"
        ' Translations are HtmlEncoded because they go into raw HTML. respNCol sends '-', '+' or
        ' the typed number. respOrden sends the element's order plus or minus one and skips the
        ' call below 1, so ↑ on order 1 does nothing. The tab span shows only for tabs.
        D.Controls.Add(New LiteralControl("<div id='PWDRespInfo'></div>" &
            "<input type='text' id='PWDRespTitulo'/>" &
            "<button type='button' class='PWDBoton' onclick='respTitulo();'>" & HttpUtility.HtmlEncode(Palabra("¬Título")) & "</button><br/>" &
            "<span>" & HttpUtility.HtmlEncode(Palabra("¬Columnas")) & "</span> " &
            "<button type='button' class='PWDBoton' onclick=""respNCol('-');"">-</button>" &
            "<button type='button' class='PWDBoton' onclick=""respNCol('+');"">+</button>" &
            "<input type='text' id='PWDRespNCol' size='2'/><button type='button' class='PWDBoton' onclick=""respNCol(document.getElementById('PWDRespNCol').value);"">=</button><br/>" &
            "<span>" & HttpUtility.HtmlEncode(Palabra("¬Orden")) & "</span> " &
            "<button type='button' class='PWDBoton' onclick='respOrden(-1);'>&#8593;</button>" &
            "<button type='button' class='PWDBoton' onclick='respOrden(1);'>&#8595;</button>" &
            "<span id='PWDRespTab' style='display:none'> " & HttpUtility.HtmlEncode(Palabra("¬Tab")) & " " &
            "<button type='button' class='PWDBoton' onclick='tabOrden(-2);'>&#8592;</button>" &
            "<button type='button' class='PWDBoton' onclick='tabOrden(0);'>&#8594;</button></span>"))
        Return D
    End Function

    ''' <summary>
    ''' Builds the three hidden dialogs. crearFormulario joins its four fields with '|', so Accept
    ''' sends something like CLIENTES|ID|Clientes|Client list. crearCampo joins its nine values,
    ''' checkboxes included, with '*'.
    ''' </summary>
    Private Function Dialogos() As String
        Dim H As New Text.StringBuilder
        H.Append("<div id='PWDDlgFormulario' class='PWDDialogo' style='display:none'><h4>" & HttpUtility.HtmlEncode(Palabra("¬Nuevo formulario")) & "</h4>")
        H.Append(Campo("PWDNfTabla", "¬Tabla") & Campo("PWDNfId", "¬Columna identificadora") & Campo("PWDNfNombre", "¬Nombre") & Campo("PWDNfTitulo", "¬Título"))
        H.Append(PieDialogo("crearFormulario();", "PWDDlgFormulario") & "</div>")

        H.Append("<div id='PWDDlgCopiar' class='PWDDialogo' style='display:none'><h4>" & HttpUtility.HtmlEncode(Palabra("¬Copiar formulario")) & "</h4>")
        ' The datalist gets its options only when dialogoCopiar runs: the forms that
        ' CargarListaFormulariosMismaTabla returns for the open form.
        H.Append(Campo("PWDCpOrigen", "¬Copiar el diseño de", "PWDListaFormularios"))
        H.Append("<datalist id='PWDListaFormularios'></datalist>")
        ' copiarFormulario sends each checkbox as 1 or 0, with the open form as the target of the
        ' copy.
        H.Append(Marca("PWDCpPAForm", "¬Propiedades del formulario") & Marca("PWDCpCalcForm", "¬Cálculos del formulario") &
                 Marca("PWDCpPACampo", "¬Propiedades de los campos") & Marca("PWDCpCalcCampo", "¬Cálculos de los campos"))
        H.Append(PieDialogo("copiarFormulario();", "PWDDlgCopiar") & "</div>")

        H.Append("<div id='PWDDlgCampo' class='PWDDialogo' style='display:none'><h4>" & HttpUtility.HtmlEncode(Palabra("¬Nuevo campo")) & "</h4>")
        ' Option values 2, 1 and 3 are the first part of the '*' string. For 2 and 3,
        ' columnasCampo fills the column list from CargarColumnaNoExistente or
        ' CargarCampoExistente. For 1 it leaves the list empty, and the new column is typed.
        H.Append("<label>" & HttpUtility.HtmlEncode(Palabra("¬Modo")) & "</label><select id='PWDNcModo' onchange='columnasCampo();'>" &
                 "<option value='2'>" & HttpUtility.HtmlEncode(Palabra("¬Columna de la tabla sin campo")) & "</option>" &
                 "<option value='1'>" & HttpUtility.HtmlEncode(Palabra("¬Columna nueva")) & "</option>" &
                 "<option value='3'>" & HttpUtility.HtmlEncode(Palabra("¬Otro campo de la misma columna")) & "</option></select><br/>")
        H.Append(Campo("PWDNcColumna", "¬Columna", "PWDListaColumnas") & "<datalist id='PWDListaColumnas'></datalist>")
        ' The type list is filled by dialogoCampo from CargarListaTipos, with each option's value
        ' and text taken from a pair in the reply.
        H.Append("<label>" & HttpUtility.HtmlEncode(Palabra("¬Tipo de datos")) & "</label><select id='PWDNcTipo'></select><br/>")
        H.Append(Campo("PWDNcTitulo", "¬Título") & Campo("PWDNcAyuda", "¬Ayuda") & Campo("PWDNcCatalogo", "¬Catálogo"))
        ' Only Visible starts checked, so a new field is visible unless it is unticked.
        H.Append(Marca("PWDNcVisible", "¬Visible", True) & Marca("PWDNcObligatorio", "¬Obligatorio") & Marca("PWDNcSinComentario", "¬Sin comentario"))
        H.Append(PieDialogo("crearCampo();", "PWDDlgCampo") & "</div>")
        Return H.ToString
    End Function

    ''' <summary>
    ''' The label's for attribute matches the input id, so clicking the label focuses the input. A
    ''' non-empty aLista adds a list attribute that links the input to the datalist with that id.
    ''' </summary>
    Private Function Campo(ByVal aId As String, ByVal aTexto As String, Optional ByVal aLista As String = "") As String
        Return "<label for='" & aId & "'>" & HttpUtility.HtmlEncode(Palabra(aTexto)) & "</label><input type='text' id='" & aId & "'" &
            If(aLista = String.Empty, String.Empty, " list='" & aLista & "'") & "/><br/>"
    End Function

    ''' <summary>
    ''' The checkbox sits inside its label, so clicking the text toggles it. aMarcada writes the
    ''' checked attribute.
    ''' </summary>
    Private Function Marca(ByVal aId As String, ByVal aTexto As String, Optional ByVal aMarcada As Boolean = False) As String
        Return "<label><input type='checkbox' id='" & aId & "'" & If(aMarcada, " checked", String.Empty) & "/>" & HttpUtility.HtmlEncode(Palabra(aTexto)) & "</label><br/>"
    End Function

    ''' <summary>
    ''' Accept runs aAceptar, and the dialog closes only when that call succeeds. Cancel only hides
    ''' aDialogo through cerrar and leaves the fields as they were.
    ''' </summary>
    Private Function PieDialogo(ByVal aAceptar As String, ByVal aDialogo As String) As String
        Return "<button type='button' class='PWDBoton' onclick=""" & aAceptar & """>" & HttpUtility.HtmlEncode(Palabra("¬Aceptar")) & "</button>" &
            "<button type='button' class='PWDBoton' onclick=""cerrar('" & aDialogo & "');"">" & HttpUtility.HtmlEncode(Palabra("¬Cancelar")) & "</button>"
    End Function

    ''' <summary>
    ''' The texts the script shows, in the user's language.
    ''' </summary>
    Private Function Textos() As String
        ' The keys are the names the script reads (PWDTextos.selBloque, PWDTextos.confirmBorrar…),
        ' so renaming one here breaks the matching message there.
        Dim T As New Dictionary(Of String, String)
        T("selBloque") = Palabra("¬Elija antes el tab o bloque donde añadirlo")
        T("selForm") = Palabra("¬Abra antes un formulario")
        T("confirmBorrar") = Palabra("¬¿Borrar el elemento elegido?")
        T("noBorrado") = Palabra("¬No se ha podido borrar el elemento")
        T("noMovido") = Palabra("¬No se ha podido mover el elemento")
        T("hecho") = Palabra("¬Hecho")
        ' JavaScriptSerializer writes the dictionary as a JSON object with quotes escaped, so a
        ' translation with an apostrophe cannot break the script.
        Dim J As New System.Web.Script.Serialization.JavaScriptSerializer
        Return "var PWDTextos = " & J.Serialize(T) & ";" & vbCrLf
    End Function

    ''' <summary>
    ''' Shared because the rules never change. The id selectors depend on Capa's static ids. The
    ''' script toggles .abierto to open an editable selector's list, and .PWDDialogo places the
    ''' dialogs over the page.
    ''' </summary>
    Private Shared Function Css() As String
        Return "body{font-family:sans-serif;font-size:13px;margin:0}" &
                 "#PWDBarra{padding:4px;background:#eee;border-bottom:1px solid #ccc}#PWDTitulo{display:inline-block;font-weight:bold;margin-right:12px}" &
                 ".PWDBoton{margin:2px}" &
                 "#PWDCuerpo{display:flex;align-items:flex-start}#PWDPanelArbol{width:20%;overflow:auto;padding:4px}#PWDDiseno{width:50%;padding:4px;overflow:auto;position:relative}#PWDDiseno .PWFondoFormularioIntR{position:static}" &
                 "#PWDPanelDerecho{width:30%;padding:4px}#PWDArbol ul{list-style:none;padding-left:12px;margin:0}#PWDArbol span,#PWDDiseno span[class^='PWD']{cursor:pointer}" &
                 ".PWformularioProp_menu ul{list-style:none;padding-left:8px;margin:2px 0}.PWformularioProp_menu ul.group{font-weight:bold}" &
                 ".PWTable{border-collapse:collapse;width:100%}.PWTableCell{border-bottom:1px solid #eee;padding:2px;vertical-align:top}.PWTableHeader{background:#ddd;cursor:pointer}" &
                 ".PWDprop{width:100%;box-sizing:border-box}textarea.PWDprop{height:60px}.PWDSelectorEditable ul{display:none;position:absolute;background:#fff;border:1px solid #ccc;list-style:none;padding:2px}" &
                 ".PWDSelectorEditable.abierto ul{display:block}.PWDDialogo{position:fixed;top:60px;left:30%;background:#fff;border:1px solid #888;padding:8px;z-index:10}" &
                 ".PWDDialogo label{display:inline-block;min-width:160px}"
    End Function

    ''' <summary>
    ''' The designer's script: it calls ajxtoolDesigner and ajxtoolResponsive (JSON) with the
    ''' session key of the page, and answers the calls of the HTML those methods give (the menus
    ''' of a form, its properties and its responsive design).
    ''' </summary>
    Private Const Script As String = "
var PWD = { ses: 'WFDisenoForm', form: '', sel: null, resp: null, arrastre: null };
function dis(m, p, cb) { LlamarAjax('ajxtoolDesigner.asmx/' + m, p, cb); }
function resp(m, p, cb) { LlamarAjax('ajxtoolResponsive.asmx/' + m, p, cb); }
/* The alert shown before (cScriptCliente's showError...), cleared. */
function aviso() { $('#PWAviso').hide(); }
function valor(id) { return document.getElementById(id).value; }
function marcada(id) { return document.getElementById(id).checked; }
function pintar(id, html) {
  var d = document.getElementById(id); d.innerHTML = html || '';
  Array.prototype.slice.call(d.querySelectorAll('script')).forEach(function (s) { var n = document.createElement('script'); n.text = s.text; s.parentNode.replaceChild(n, s); });
}
function esError(r) { return r === null || r === undefined || r === '' || String(r).indexOf('ERROR:') === 0; }
/* The tree of tables and forms. */
function cargarArbol() { dis('CargarTablasForm', { filtro: valor('PWDFiltro') }, function (r) { pintar('PWDArbol', r); }); }
document.getElementById('PWDArbol').addEventListener('click', function (e) {
  var s = e.target.closest('span'); if (!s) return;
  var ul = s.parentNode.querySelector('ul');
  if (ul) { Array.prototype.slice.call(ul.children).forEach(function (li) { li.style.display = li.style.display === 'none' ? '' : 'none'; }); }
  else abrir(s.textContent.trim());
});
/* The form's design. */
function abrir(nb) {
  PWD.form = nb; PWD.sel = null; PWD.resp = null;
  document.getElementById('PWDTitulo').textContent = nb;
  document.getElementById('PWDResponsive').style.display = 'none';
  pintar('PWDPropiedades', '');
  dis('CargarFormDiseno', { nbForm: nb }, function (r) { pintar('PWDDiseno', r); });
}
function refrescar(cb) {
  if (!PWD.form) return;
  dis('CargarFormDiseno', { nbForm: PWD.form }, function (r) { pintar('PWDDiseno', r); if (cb) cb(); });
}
function Refresh() { var s = PWD.sel; refrescar(function () { if (s) propiedades(s.tp, s.ref); }); }
document.getElementById('PWDDiseno').addEventListener('click', function (e) {
  var s = e.target.closest('span'); if (!s) return;
  var c = s.classList;
  if (c.contains('PWDformLink')) propiedades('F', s.getAttribute('data-objid'));
  else if (c.contains('PWDCampoLink')) propiedades('C', s.id);
  else if (c.contains('PWDedLink')) propiedades('ED', s.id);
  else if (c.contains('PWDTipoDLink')) propiedades('TD', s.id);
  else if (c.contains('PWDTabLink')) propiedades('TAB', s.id);
  else if (c.contains('PWDBloqueLink')) propiedades('BL', s.id);
});
/* The properties of what is chosen, and their changes. */
function propiedades(tp, ref) {
  var m = { F: ['CargarPropForm', 'IdE'], C: ['CargarPropCampo', 'IdCampo'], ED: ['CargarPropED', 'IdED'], TD: ['CargarPropTipoDato', 'IdTipoDato'], TAB: ['CargarPropTAB', 'IdTipoDato'], BL: ['CargarPropBloque', 'IdTipoDato'] }[tp];
  var p = {}; p[m[1]] = ref;
  dis(m[0], p, function (r) {
    pintar('PWDPropiedades', r);
    var h = document.getElementById('WFDisFormTP');
    PWD.sel = h ? { tp: h.getAttribute('data-tp'), id: h.getAttribute('data-id'), ref: ref } : null;
  });
}
function cambiar(prop, v) {
  if (!PWD.sel) return;
  dis('changeProp', { TpElem: PWD.sel.tp, IdElem: PWD.sel.id, IdProp: prop, val: v }, function (r) {
    if (r) { try { eval(r); } catch (ex) { showError(String(r)); } } else aviso('');
  });
}
var pp = document.getElementById('PWDPropiedades');
pp.addEventListener('change', function (e) { var el = e.target; if (el.classList.contains('PWDprop') && !el.readOnly) cambiar(el.id, el.value); });
pp.addEventListener('dblclick', function (e) { var el = e.target; if (el.tagName === 'TEXTAREA' && el.classList.contains('PWDprop')) { el.readOnly = false; el.setAttribute('data-antes', el.value); el.focus(); } });
pp.addEventListener('focusout', function (e) { var el = e.target; if (el.tagName === 'TEXTAREA' && el.classList.contains('PWDprop') && !el.readOnly) { el.readOnly = true; if (el.value !== el.getAttribute('data-antes')) cambiar(el.id, el.value); } });
pp.addEventListener('click', function (e) {
  var t = e.target, s = t.closest('.PWDSelectorEditable'); if (!s) return;
  if (t.tagName === 'A') { e.preventDefault(); var i = s.querySelector('input'); i.value = t.getAttribute('data-value'); s.classList.remove('abierto'); cambiar(i.id, i.value); }
  else if (t.classList.contains('dropdown-toggle') && t.tagName === 'SPAN') s.classList.toggle('abierto');
});
/* The tools. */
function dialogo(id) { document.getElementById(id).style.display = 'block'; }
function cerrar(id) { document.getElementById(id).style.display = 'none'; }
function hayFormulario() { if (!PWD.form) { showWarning(PWDTextos.selForm); return false; } return true; }
function bloqueElegido() {
  if (PWD.sel && (PWD.sel.tp === 'BL' || PWD.sel.tp === 'TAB')) return PWD.sel.id;
  var t = document.querySelector('#PWDDiseno .PWDTabLink'); if (t) return t.id.replace('TAB', '');
  var a = Array.prototype.slice.call(document.querySelectorAll('#PWDDiseno a[idtab]')).filter(function (x) { return x.getAttribute('idtab') !== '-1'; });
  return a.length ? a[0].getAttribute('idtab') : '';
}
function crearFormulario() {
  var nb = [valor('PWDNfTabla'), valor('PWDNfId'), valor('PWDNfNombre'), valor('PWDNfTitulo')].join('|');
  dis('AddNewElem', { nbelem: nb, idvsesion: PWD.ses, idbloque: '', type: 0 }, function (r) {
    if (esError(r)) { showError(r || '?'); return; }
    cerrar('PWDDlgFormulario'); cargarArbol(); abrir(r);
  });
}
function nuevo(tipo) {
  if (!hayFormulario()) return;
  var b = tipo === 4 ? '' : bloqueElegido();
  if (tipo !== 4 && !b) { showWarning(PWDTextos.selBloque); return; }
  dis('AddNewElem', { nbelem: '', idvsesion: PWD.ses, idbloque: b, type: tipo }, function (r) { if (esError(r)) showError(r || '?'); else { aviso(''); refrescar(); } });
}
function dialogoCampo() {
  if (!hayFormulario()) return;
  dis('CargarListaTipos', { idvsesion: PWD.ses }, function (r) {
    var s = document.getElementById('PWDNcTipo'); s.innerHTML = '';
    (r || []).forEach(function (t) { var o = document.createElement('option'); o.value = t[0]; o.textContent = t[1]; s.appendChild(o); });
  });
  columnasCampo(); dialogo('PWDDlgCampo');
}
function columnasCampo() {
  var l = document.getElementById('PWDListaColumnas'); l.innerHTML = '';
  var agregar = function (v, t) { var o = document.createElement('option'); o.value = v; o.textContent = t; l.appendChild(o); };
  if (valor('PWDNcModo') === '2') dis('CargarColumnaNoExistente', { idvsesion: PWD.ses, nbform: PWD.form }, function (r) { (r ? JSON.parse(r) : []).forEach(function (c) { agregar(c.value, c.label); }); });
  else if (valor('PWDNcModo') === '3') dis('CargarCampoExistente', { idvsesion: PWD.ses, nbform: PWD.form }, function (r) { (r || []).forEach(function (c) { if (c[4]) agregar(c[0], c[4] + ' ' + c[5]); }); });
}
function crearCampo() {
  var a = [valor('PWDNcModo'), valor('PWDNcColumna'), valor('PWDNcTipo'), marcada('PWDNcVisible'), valor('PWDNcTitulo'), valor('PWDNcAyuda'), valor('PWDNcCatalogo'), marcada('PWDNcObligatorio'), marcada('PWDNcSinComentario')];
  var b = bloqueElegido(); if (!b) { showWarning(PWDTextos.selBloque); return; }
  dis('AddNewElem', { nbelem: a.join('*'), idvsesion: PWD.ses, idbloque: b, type: 1 }, function (r) { if (esError(r)) showError(r || '?'); else { cerrar('PWDDlgCampo'); aviso(''); refrescar(); } });
}
function dialogoCopiar() {
  if (!hayFormulario()) return;
  dis('CargarListaFormulariosMismaTabla', { idvsesion: PWD.ses, nbform: PWD.form, same: false, value: '' }, function (r) {
    var l = document.getElementById('PWDListaFormularios'); l.innerHTML = '';
    (r ? JSON.parse(r) : []).forEach(function (c) { var o = document.createElement('option'); o.value = c.value; l.appendChild(o); });
  });
  dialogo('PWDDlgCopiar');
}
function copiarFormulario() {
  var n = function (id) { return marcada(id) ? 1 : 0; };
  dis('CopyForm', { nbformOrigen: valor('PWDCpOrigen'), nbFormDestino: PWD.form, PACampo: n('PWDCpPACampo'), CalcCampo: n('PWDCpCalcCampo'), PAForm: n('PWDCpPAForm'), CalcForm: n('PWDCpCalcForm'), idvsesion: PWD.ses }, function (r) {
    if (r) showError(r); else { cerrar('PWDDlgCopiar'); showInfo(PWDTextos.hecho); abrir(PWD.form); }
  });
}
function borrar() {
  if (!PWD.sel) return;
  var t = { F: 0, C: 1, ED: 2, BL: 3, TAB: 4 }[PWD.sel.tp]; if (t === undefined) return;
  if (!confirm(PWDTextos.confirmBorrar)) return;
  dis('DeleteElem', { idvsesion: PWD.ses, idelem: PWD.sel.id, type: t }, function (r) {
    if (r !== true) { showError(PWDTextos.noBorrado); return; }
    PWD.sel = null; pintar('PWDPropiedades', ''); aviso('');
    if (t === 0) { PWD.form = ''; pintar('PWDDiseno', ''); document.getElementById('PWDTitulo').textContent = ''; cargarArbol(); } else refrescar();
  });
}
function actualizarXML() { if (hayFormulario()) dis('ActualizarXML', { nbform: PWD.form }, function (r) { if (r) showInfo(r); }); }
function leerXML() { if (hayFormulario()) dis('LeerXML', { idvsesion: PWD.ses }, function (r) { if (r && r.charAt(0) === '/') window.open('.' + r, 'PWDXML'); else showError(r || '?'); }); }
function responsive(modo) { if (hayFormulario()) resp('ConvertToResponsive', { nbform: PWD.form, IdValue: '', idvsesion: PWD.ses, mode: modo }, function (r) { if (r === true) abrir(PWD.form); else showError('?'); }); }
function verFormulario() { if (hayFormulario()) window.open('WFFormulario.aspx?form=' + encodeURIComponent(PWD.form), 'WFFormulario'); }
/* The responsive design: choosing, titles, columns, order, tabs, dragging. */
function tipoDe(el) { var m = /(^|_)([CEB])Ncol_/.exec(el.id || ''); return m ? { C: 1, E: 2, B: 3 }[m[2]] : 0; }
function ShowResponsiveOptions(el, nbform, nbctrl, idform, type) {
  Array.prototype.slice.call(document.querySelectorAll('.PWDSel')).forEach(function (x) { x.classList.remove('PWDSel'); });
  el.classList.add('PWDSel');
  var t = parseInt(type, 10);
  /* The block of the fields in no tab is the designer's own, not the catalog's. */
  if (t === 3 && !nbctrl) return;
  PWD.resp = { el: el, nbform: nbform, nbctrl: nbctrl, idform: idform, type: t, orden: parseInt(el.getAttribute('orden'), 10) };
  document.getElementById('PWDResponsive').style.display = 'block';
  document.getElementById('PWDRespTab').style.display = 'none';
  var p = respParams();
  resp('GetLabel', p, function (r) { document.getElementById('PWDRespTitulo').value = r || ''; });
  resp('GetInformation', p, function (r) { document.getElementById('PWDRespInfo').textContent = r ? r.slice(1).join(' | ') : ''; });
  propiedades({ 1: 'C', 2: 'ED', 3: 'BL' }[t], t === 1 ? nbctrl : ({ 2: 'ED', 3: 'BL' }[t] + nbctrl));
}
function respParams() { var o = PWD.resp; return { nbform: o.nbform, nbcampo: o.nbctrl, IdValue: o.idform, idvsesion: PWD.ses, ElementType: o.type }; }
function respTitulo() { if (!PWD.resp) return; var p = respParams(); p.value = valor('PWDRespTitulo'); resp('SetLabel', p, function (r) { if (r === true) Refresh(); else showError('?'); }); }
function respNCol(v) { if (!PWD.resp) return; var p = respParams(); p.value = v; resp('ChangeNCol', p, function (r) { if (r) Refresh(); else showError('?'); }); }
function respOrden(d) {
  if (!PWD.resp || PWD.resp.type === 4) return;
  var p = respParams(); p.value = PWD.resp.orden + d; if (p.value < 1) return;
  resp('ChangeOrder', p, function (r) { if (r === true) refrescar(); else showError('?'); });
}
function ShowPropTAB(a) {
  var id = a.getAttribute('idtab'); if (!id || id === '-1') return;
  PWD.resp = { el: a, nbform: PWD.form, nbctrl: id, idform: '', type: 4, orden: 0 };
  document.getElementById('PWDResponsive').style.display = 'block';
  document.getElementById('PWDRespTab').style.display = 'inline';
  propiedades('TAB', 'TAB' + id);
}
function tabOrden(d) { if (!PWD.resp || PWD.resp.type !== 4) return; var p = respParams(); p.value = d; resp('ChangeOrder', p, function (r) { if (r === true) refrescar(); else showError('?'); }); }
function DeletePropMenuTABS() { document.getElementById('PWDRespTab').style.display = 'none'; }
function Resizable() { }
function bloqueDe(el) {
  for (var n = el.parentElement; n; n = n.parentElement) {
    if (tipoDe(n) === 3) return n.getAttribute('nbctrl');
    if (/_TB_\d+$/.test(n.id || '')) { var a = n.querySelector('li.active a[idtab]'); return a && a.getAttribute('idtab') !== '-1' ? a.getAttribute('idtab') : ''; }
  }
  return '';
}
function dragElement(ev, el) { ev.stopPropagation(); PWD.arrastre = el; ev.dataTransfer.setData('text', el.id); }
function allowDropElement(ev, el) { ev.preventDefault(); ev.stopPropagation(); el.classList.add('PWDDrop'); }
function EraseCssDragDrop(el) { el.classList.remove('PWDDrop'); }
function dropAction(ev, el, nbform, nbctrl, idform, type) {
  ev.preventDefault(); ev.stopPropagation(); EraseCssDragDrop(el);
  var o = PWD.arrastre; PWD.arrastre = null; if (!o || o === el) return;
  var destino = parseInt(type, 10) === 3 ? nbctrl : bloqueDe(el);
  resp('ChangeBlock', { nbform: nbform, nbcampo: o.getAttribute('nbctrl'), IdValue: idform, idvsesion: PWD.ses, ElementType: tipoDe(o), nbBloqueOrigen: bloqueDe(o), nbBloqueDestino: destino, orden: 0 },
    function (r) { if (r !== true) showError(PWDTextos.noMovido); refrescar(); });
}
cargarArbol();
if (valor('WFDiseno_FormularioInicial')) abrir(valor('WFDiseno_FormularioInicial'));
"

End Class
