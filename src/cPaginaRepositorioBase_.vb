Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte

''' <summary>
''' What the repository pages (WFPrimerVistazoForm, WFRepositorioForm) share: the document, the
''' header with the menu of repositories (cCabBarraRepositorio; each entry opens its repository's
''' page, the current one marked), the bar of tab buttons (cDynTabbuttonNet), the two columns (tree
''' and content), with the program's script (cScriptCliente), by which the trees ask ajxtool.asmx
''' (under /ws/) to expand a node.
''' The pages are built in code: register them in web.config system.web/httpHandlers.
''' </summary>
Public MustInherit Class cPaginaRepositorioBase_
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected pCom As cComunArea
    Protected pFormulario As HtmlForm
    Protected pCabecera As HtmlGenericControl
    Protected pBotones As HtmlGenericControl
    Protected pMensaje As HtmlGenericControl
    Protected pColumnaArbol As HtmlGenericControl
    Protected pColumnaContenido As HtmlGenericControl
    Protected pHdSeleccionado As HiddenField
    Protected pBtnSeleccionar As Button

    ''' <summary>
    ''' The common area of the session, as the other pages take it (WFFormulario.ComunAreaDeLaPagina:
    ''' reopened, the request's thread in the user's culture); Nothing sends the user to sign in.
    ''' </summary>
    Protected Function AbrirComunArea() As Boolean
        pCom = WFFormulario.ComunAreaDeLaPagina(Me)
        Return pCom IsNot Nothing
    End Function

    ''' <summary>
    ''' The skeleton of the page: header with the menu of repositories (aIdActual marked), the
    ''' bar of tab buttons, the message line, the tree column with the node selector
    ''' (HiddenSelected and HiddenSelector, as the trees' script expects them) and the content
    ''' column.
    ''' </summary>
    Protected Sub ConstruirEsqueleto(ByVal aTitulo As String, ByVal aIdActual As String)
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))
        Dim Cabeza As New HtmlHead
        Dim Titulo As New HtmlTitle
        Titulo.Text = aTitulo
        Cabeza.Controls.Add(Titulo)
        Cabeza.Controls.Add(New LiteralControl("<meta charset='utf-8'/>" & vbCrLf))
        Cabeza.Controls.Add(cScriptCliente.Cabecera(Me))
        Cabeza.Controls.Add(New LiteralControl("<style>" & ESTILO & "</style>" & vbCrLf))
        Controls.Add(Cabeza)
        Controls.Add(New LiteralControl(vbCrLf & "<body>" & vbCrLf))

        pFormulario = New HtmlForm
        pFormulario.ID = "FormRepositorio"
        Controls.Add(pFormulario)
        pFormulario.Controls.Add(New LiteralControl("<script type='text/javascript'>" & SCRIPT & "</script>"))

        Dim Cuerpo As New HtmlGenericControl("div")
        Cuerpo.ID = "MyBody"
        Cuerpo.ClientIDMode = ClientIDMode.Static
        pFormulario.Controls.Add(Cuerpo)

        pCabecera = New HtmlGenericControl("div")
        pCabecera.Attributes("class") = " PWcabecera_menu_principal "
        Cuerpo.Controls.Add(pCabecera)
        ConstruirMenu(aIdActual)

        pBotones = New HtmlGenericControl("ul")
        pBotones.Attributes("class") = " PWcabecera_menu_proceso "
        Cuerpo.Controls.Add(pBotones)

        pMensaje = New HtmlGenericControl("div")
        pMensaje.Attributes("class") = " PWTextError "
        Cuerpo.Controls.Add(pMensaje)

        pColumnaArbol = New HtmlGenericControl("div")
        pColumnaArbol.ID = "ColumnaArbol"
        pColumnaArbol.Attributes("class") = " PWColumnaArbol "
        Cuerpo.Controls.Add(pColumnaArbol)

        pHdSeleccionado = New HiddenField
        pHdSeleccionado.ID = "HiddenSelected"
        pHdSeleccionado.ClientIDMode = ClientIDMode.Static
        Cuerpo.Controls.Add(pHdSeleccionado)
        pBtnSeleccionar = New Button
        pBtnSeleccionar.ID = "HiddenSelector"
        pBtnSeleccionar.ClientIDMode = ClientIDMode.Static
        pBtnSeleccionar.Style("display") = "none"
        AddHandler pBtnSeleccionar.Click, AddressOf NodoSeleccionado_Click
        Cuerpo.Controls.Add(pBtnSeleccionar)

        pColumnaContenido = New HtmlGenericControl("div")
        pColumnaContenido.ID = "ColumnaContenido"
        pColumnaContenido.Attributes("class") = " PWColumnaContenido "
        Cuerpo.Controls.Add(pColumnaContenido)

        Controls.Add(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>"))
    End Sub

    ''' <summary>
    ''' The menu of the repositories (not the development ones), each entry with its children.
    ''' </summary>
    Private Sub ConstruirMenu(ByVal aIdActual As String)
        Dim Entradas As New List(Of WUCBarraPrincipal3_Tab)
        For Each Rep As cRepositorio In cRepositorio.Repositorios(pCom, False)
            Entradas.Add(EntradaMenu(Rep))
        Next
        Dim Barra As cCabBarraRepositorio = cCabBarraRepositorio.GetApropitate_cCabBarraRepositorio(pCom, Me, String.Empty, "CabeceraRepositorios")
        Barra.generarHtmlMenu_("CabRep", ClaveMenu(aIdActual), Entradas, pCabecera, 0, 0)
    End Sub

    Private Function EntradaMenu(ByVal aRep As cRepositorio) As WUCBarraPrincipal3_Tab
        Dim E As New WUCBarraPrincipal3_Tab(ClaveMenu(aRep.Id), pCom.GetWord(aRep.Nombre, Nothing),
                                             "javascript:location.href=" & _Comunes.cUtilCadena.Str2JavascriptParametro(aRep.UrlPagina, "'") & ";",
                                             aRep.Descripcion)
        E.Tipo = aRep.Tipo
        E.Exposicion = aRep.ModoPresentacionHijos
        E.OrdenGrupo = aRep.OrdenGrupo
        E.Imagen = aRep.IdIcono
        E.Descripcion = aRep.Descripcion
        For Each Hijo As cRepositorio In aRep.Hijos
            E.AddHijo(EntradaMenu(Hijo))
        Next
        Return E
    End Function

    Private Shared Function ClaveMenu(ByVal aIdRepositorio As String) As String
        Return "R" & aIdRepositorio
    End Function

    ''' <summary>
    ''' A tab button of the bar that posts back to aManejador.
    ''' </summary>
    Protected Function AniadirBoton(ByVal aId As String, ByVal aTexto As String, ByVal aManejador As EventHandler) As cDynTabbuttonNet
        Dim B As New cDynTabbuttonNet(aId, pCom, Me)
        B.Text = pCom.GetWord(aTexto, Nothing)
        AddHandler B.HiddenButton.Click, aManejador
        pBotones.Controls.Add(B)
        Return B
    End Function

    ''' <summary>
    ''' The user chose a node of the tree (its key is in pHdSeleccionado).
    ''' </summary>
    Protected MustOverride Sub NodoSeleccionado_Click(ByVal sender As Object, ByVal e As EventArgs)

    Private Const ESTILO As String = "body{font-family:Verdana,Arial,sans-serif;font-size:12px;margin:0}" _
        & ".PWcabecera_menu_principal ul{list-style:none;margin:0;padding:6px;background:#336}" _
        & ".PWcabecera_menu_principal li{display:inline-block;position:relative;margin-right:8px}" _
        & ".PWcabecera_menu_principal a{color:#fff;text-decoration:none;cursor:pointer}" _
        & ".PWcabecera_menu_principal .dropdown-menu{display:none;position:absolute;background:#336;padding:4px;z-index:10}" _
        & ".PWcabecera_menu_principal li:hover>.dropdown-menu{display:block}.btn-menu-active>a{font-weight:bold;text-decoration:underline}" _
        & ".PWcabecera_menu_proceso{list-style:none;margin:0;padding:4px;background:#eee}" _
        & ".PWcabecera_menu_proceso_btn{display:inline-block;margin-right:10px}" _
        & ".PWColumnaArbol{float:left;width:28%;padding:8px;overflow:auto}.PWColumnaContenido{margin-left:31%;padding:8px}" _
        & ".PWColumnaArbol ul{list-style:none;padding-left:14px;margin:0}.PWArbolOculto>div,.PWArbolOculto>ul{display:none}" _
        & ".PWArbolIconoExpandir{display:inline-block;width:12px;cursor:pointer}.PWArbolIconoExpandir:before{content:'\25BE'}" _
        & ".PWArbolOculto>.PWArbolIconoExpandir:before{content:'\25B8'}.PWArbolFinal>.PWArbolIconoExpandir:before{content:''}" _
        & ".PWArbolTitulo{cursor:pointer}.PWTxtConIcono{padding-left:20px}.PWArbolSeleccionado>.PWArbolTitulo{font-weight:bold;background-color:#dde}"

    ''' <summary>
    ''' What the trees' script calls that is the repository pages' own.
    ''' </summary>
    Private Const SCRIPT As String = "
function MostrarArbolSiempre() { }
"

End Class
