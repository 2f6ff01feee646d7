' Shows a repository of structure as a tree of its nodes beside the details of the chosen node.
' OnInit loads the repository and builds the page, and it gets the tree state (pAux) from the
' session on a postback or creates it new. Each request gives pAux the current common area and
' stores it in the session, where tree expansions can reach it. Clicks and the refresh button only
' change pAux and the selected key. OnPreRender then builds the tree HTML, applies any forced
' selection, shows the chosen node and stores pAux again.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFRepositorioForm.aspx?id=: a repository of structure. At the left the tree of its elements'
''' nodes (its first Nivel2Expand levels expanded; a node expands through
''' ajxtool.DesplegarRepositorioItem, which finds this page's cWFEstructuraFormAux2_ in the session
''' under the key the tree hands it). At the right the chosen node: where it is (its path in the
''' tree) and the values of its row. &amp;els=element&amp;elsv=value choose the node of that element
''' with that value on arrival. The tab button reads the repository again.
''' The page is built in code: register it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFRepositorioForm
    Inherits cPaginaRepositorioBase_

    Private pAux As cWFEstructuraFormAux2_
    Private pArbolHtml As Literal
    Private pTitulo As HtmlGenericControl
    Private pMigas As HtmlGenericControl
    Private pDetalle As HtmlGenericControl
    ''' <summary>
    ''' These are read only when pAux is created new, so on a postback that reuses the kept tree
    ''' they stay empty and no forced choice is applied.
    ''' </summary>
    Private pForzarElemento As String = String.Empty
    Private pForzarValor As String = String.Empty

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        If Not AbrirComunArea() Then Exit Sub

        Dim IdRep As String = If(Request.QueryString("id"), String.Empty).Trim()
        Dim Repositorio As cRepositorio = cRepositorio.Cargar(pCom, IdRep)
        ConstruirEsqueleto(pCom.GetWord(If(Repositorio Is Nothing, "¬Repositorio", Repositorio.Nombre), Nothing), IdRep)
        If Repositorio Is Nothing Then
            pMensaje.InnerText = pCom.GetWord("¬El repositorio no existe", Nothing) & " [" & IdRep & "]"
            Exit Sub
        End If

        AniadirBoton("BtnRefrescar", "¬Refrescar", AddressOf BtnRefrescar_Click)
        pArbolHtml = New Literal
        pArbolHtml.EnableViewState = False
        pColumnaArbol.Controls.Add(pArbolHtml)
        pTitulo = New HtmlGenericControl("h3")
        pTitulo.Attributes("class") = " PWTitulo "
        pColumnaContenido.Controls.Add(pTitulo)
        pMigas = New HtmlGenericControl("div")
        pMigas.Attributes("class") = " PWMigasDePan "
        pColumnaContenido.Controls.Add(pMigas)
        pDetalle = New HtmlGenericControl("div")
        pDetalle.ID = "DetalleNodo"
        pColumnaContenido.Controls.Add(pDetalle)

        ' Only a postback reuses the kept tree. A first request, or a postback that finds nothing
        ' in the session, starts a new one and reads els/elsv.
        If IsPostBack Then pAux = TryCast(Session(cWFEstructuraFormAux2_.CLAVE_SESION & Repositorio.Id), cWFEstructuraFormAux2_)
        If pAux Is Nothing Then
            pAux = New cWFEstructuraFormAux2_(pCom, Repositorio)
            pForzarElemento = If(Request.QueryString("els"), String.Empty).Trim()
            pForzarValor = If(Request.QueryString("elsv"), String.Empty).Trim()
        End If
        ' The kept object may come from an earlier request, so it and its repository are given
        ' this request's common area before anything uses them.
        pAux.pb_Com = pCom
        pAux.Rep.MiCom = pCom
        ' It is stored now so that node expansions requested while the page is open can find it.
        ' OnPreRender stores it again after the tree changes.
        Session(pAux.vSesionName) = pAux
        cLimpiarVariablesDeSesionEnDesuso.Registrar(pAux.vSesionName, Me, pCom)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' pAux is Nothing when OnInit stopped early, because there was no common area or no
        ' repository.
        If pAux Is Nothing Then Exit Sub
        If Not IsPostBack Then cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ANTERIOR_RegistrarPaginaenHistorico(pCom, Me)
    End Sub

    Protected Overrides Sub NodoSeleccionado_Click(ByVal sender As Object, ByVal e As EventArgs)
        If pAux Is Nothing Then Exit Sub
        ' The hidden field holds the key of the clicked node. A key that BuscarNodo does not find
        ' leaves every node unselected.
        Dim Nodo As cMemoriaNodo = pAux.pFalsoArbol.BuscarNodo(pHdSeleccionado.Value)
        If Nodo IsNot Nothing Then Nodo.Selectedted_ = True
    End Sub

    ''' <summary>
    ''' Reads the repository's elements and nodes again (the tree starts over).
    ''' </summary>
    Private Sub BtnRefrescar_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The elements are read again and the tree starts over. Clearing the key makes the detail
        ' fall back to the repository's name.
        pAux.Rep.get_Elementos(True)
        pAux.NuevoArbol()
        pHdSeleccionado.Value = String.Empty
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        If pAux Is Nothing Then Exit Sub
        Try
            ' Both the element and the value are needed; with only one of them, no node is forced.
            Dim Forzar As Boolean = pForzarElemento <> String.Empty AndAlso pForzarValor <> String.Empty
            Dim Constructor As New cContructorDeArbolParaRepositorio(pAux.Rep.Id, pAux.vSesionName, pCom)
            Dim Contador As Integer = 0
            ' False reuses the elements already read, including those just reloaded by the refresh
            ' button.
            For Each Elemento As cRepositorioElemento In pAux.Rep.get_Elementos(False).InnerCollection
                Dim Nodos As Collection = Elemento.CargarNodosDelRepositorio(New String() {}, String.Empty, Nothing)
                Constructor.ConstruirArbol_(Elemento, pAux.pFalsoArbol, Nodos, Nothing, 0, 0, Contador, pAux.Rep.Nivel2Expand,
                                            Forzar, pForzarElemento, pForzarValor, False)
            Next
            ' The tree text is taken only after every element has been added to it.
            pArbolHtml.Text = Constructor.ToString()

            ' The forced node is looked up after the tree is built. Its key goes into the hidden
            ' field, so MostrarNodo shows it and the next postback still has it.
            If Forzar Then
                Dim Forzado As cMemoriaNodo = pAux.pFalsoArbol.BuscarNodo2(pForzarElemento, pForzarValor)
                If Forzado IsNot Nothing Then
                    Forzado.Selectedted_ = True
                    pHdSeleccionado.Value = Forzado.Clave
                End If
            End If
            ' A node that is not a repository node reaches MostrarNodo as Nothing, and the page
            ' shows the repository's title instead.
            MostrarNodo(TryCast(pAux.pFalsoArbol.BuscarNodo(pHdSeleccionado.Value), cMemoriaNodoRepositorio))
        Catch ex As Exception
            ' A failure is logged and shown in the message area, but the session is still updated
            ' below.
            cClaseBase.TrataErrorSTATIC(ex, pCom, "WFRepositorioForm.OnPreRender")
            pMensaje.InnerText = ex.Message
        End Try
        ' This stores the selection and expansion changes made during this request.
        Session(pAux.vSesionName) = pAux
    End Sub

    ''' <summary>
    ''' The chosen node: its element and text, its path (each step chooses that node) and the
    ''' columns of its row.
    ''' </summary>
    Private Sub MostrarNodo(ByVal aNodo As cMemoriaNodoRepositorio)
        pMigas.Controls.Clear()
        pDetalle.Controls.Clear()
        ' With no node, no repository node behind it, or an empty key, only the repository's name
        ' is shown, with no path and no table.
        If aNodo Is Nothing OrElse aNodo.MiRepositorioNodo Is Nothing OrElse aNodo.Clave = String.Empty Then
            pTitulo.InnerText = pCom.GetWord(pAux.Rep.Nombre, Nothing)
            Exit Sub
        End If
        Dim Nodo As cRespositorioNodo = aNodo.MiRepositorioNodo
        pTitulo.InnerText = pCom.GetWord(Nodo.MiElemento.Nombre, Nothing) & ": " & Nodo.Texto

        Dim Primero As Boolean = True
        For Each Paso As cMemoriaNodo In aNodo.NodosParaMigasDePan()
            ' A separator goes before every step except the first, so three steps show as A / B /
            ' C.
            If Not Primero Then pMigas.Controls.Add(New LiteralControl(" / "))
            Primero = False
            Dim Enlace As New HtmlAnchor
            Enlace.HRef = "javascript:void(0);"
            ' Each step passes its own key, quoted in single quotes for JavaScript, so clicking it
            ' chooses that node.
            Enlace.Attributes("onclick") = "SeleccionarItemXMgP(" & cUtilCadena.Str2JavascriptParametro(Paso.Clave, "'") & ");"
            ' Node text can hold <br /> and entities. For example, "A<br />B &amp; C" becomes "A B
            ' & C", and InnerText encodes it again.
            Enlace.InnerText = HttpUtility.HtmlDecode(Paso.Texto.Replace("<br />", " "))
            pMigas.Controls.Add(Enlace)
        Next

        ' A node without a row has a path but no table of values.
        If Nodo.Fila Is Nothing Then Exit Sub
        Dim Tabla As New Table
        Tabla.CssClass = " PWTable "
        ' Each column gets one table row: its translated name as the header and its value,
        ' formatted by aPantalla and HTML-encoded.
        For Each Columna As DataColumn In Nodo.Fila.Table.Columns
            Dim Fila As New TableRow
            Fila.Cells.Add(cUtilMisc.NewHCell(pCom.GetWord(Columna.ColumnName, Nothing), "", " PWTableCellHeader "))
            Fila.Cells.Add(cUtilMisc.NewCell(HttpUtility.HtmlEncode(cUtilCadena.aPantalla(Nodo.Fila(Columna))), "", " PWTableCell "))
            Tabla.Rows.Add(Fila)
        Next
        pDetalle.Controls.Add(Tabla)
    End Sub

End Class
