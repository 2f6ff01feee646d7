' Integration tests that run against the live site at Host and its database. Each test seeds its
' own rows through Ejecutar and Escalar, then drives pages in one of three ways: by GET, by
' postbacks rebuilt from the last HTML, or by JSON calls to ASMX services, sharing one
' CookieContainer. It then reads the answers with regular expressions, or reads the xlsx bytes
' with NPOI. Many services answer only after the page they belong to was opened with the same
' cookies, so tests call Get first. Seeded ids are random or GUID-based and are deleted in Finally
' blocks. The seed helpers store the first item id in pIdItem for the test to use.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Xunit

''' <summary>
''' Repositories, plans and reports: the first glance and the repository trees (J26), the Gantt
''' plan of a repository (J27), the reports (J28) and the Excel exports and template service (J29).
''' </summary>
Public Class RepositorioTests

    ''' <summary>
    ''' Page paths that the request helpers join to Host; FICHA_INFORME ends in "id=" so that a
    ''' record id can be appended.
    ''' </summary>
    Private Const PRIMER_VISTAZO As String = "/WFPrimerVistazoForm.aspx?Id=1"
    Private Const REPOSITORIO As String = "/WFRepositorioForm.aspx?id=2"
    Private Const FICHA_INFORME As String = "/WFFormulario.aspx?form=ej_ficha.informe&id="

#Region " J26 First glance and repository trees "

    <Fact>
    Public Sub J26_the_first_glance_page_shows_the_tree_the_menu_and_the_list_of_its_first_attribute()
        ' Sesion() with no arguments signs in the default user, whose activities belong to
        ' contract 1, the contract that ArbolDelPrimerVistazo(1) and Cuenta(1, …) count.
        Dim html As String = [Get](PRIMER_VISTAZO, Sesion())
        Assert.Equal(ArbolDelPrimerVistazo(1), TextosDelArbol(html))
        ' The HTML is not decoded here, so the apostrophes of the script appear as &#39; entities.
        Assert.Contains("location.href=&#39;./WFRepositorioForm.aspx?id=2&#39;", html)
        Assert.Contains("BtnExportarExcel_pImageButton", html)
        ' The expected numbers come from the same view the page reads, so the test holds whatever
        ' the sample data contains.
        Dim pendientes As Integer = Cuenta(1, "ESTADO = 0")
        Assert.Equal("Mis actividades / Pendientes (" & pendientes & ")", Titulo(html))
        ' The list shows at most twenty rows per page: with 27 pending activities it shows 20, and
        ' with 5 it shows 5.
        Assert.Equal(Math.Min(pendientes, 20), Filas(html).Length)
    End Sub

    ' In headless Chromium: a collapsed item of either tree is seen, and a folder closed by its
    ' arrow stays, its children hidden. A second click on the chosen item folds it as its arrow
    ' does, a third unfolds it.
    <Fact>
    Public Sub J26_in_the_browser_the_collapsed_items_of_both_trees_are_seen_a_closed_folder_stays_and_the_chosen_item_folds()
        Using N As New Navegador()
            ' Builds a string with the id of each li of the tree columns in document order,
            ' writing "-" for one that is hidden. A hidden child therefore keeps its place, while
            ' an item that is not drawn at all shortens the string.
            Dim Vistos = Function() CStr(N.Script("return $('.PWColumnaArbol li').map(function () { return $(this).is(':visible') ? this.id : '-'; }).get().join(' ');"))
            ' getElementById is used because the repository ids contain colons, which a jQuery
            ' "#id" selector would read as pseudo-classes.
            Dim Pulsar = Sub(aId As String) N.Script("$(document.getElementById('" & aId & "')).children('.PWArbolTitulo')[0].click();")
            ' Clicks the title and then waits until the item carries PWArbolSeleccionado, so the
            ' next assertion does not run before the choice has been drawn.
            Dim Elegir = Sub(aId As String)
                             Pulsar(aId)
                             Assert.True(N.Esperar(Function() CBool(N.Script("return $(document.getElementById('" & aId & "')).hasClass('PWArbolSeleccionado');"))))
                         End Sub
            N.Abrir(PRIMER_VISTAZO)
            ' At first every item of the first-glance tree is visible, including C5's child A6.
            Assert.Equal("C1 A2 A3 A4 C5 A6 A7", Vistos())
            Elegir("C5")
            ' C5 is already chosen after Elegir, so this second click folds it and A6 turns into
            ' "-".
            Pulsar("C5")
            ' Only A6 is hidden; A7 is outside C5 and stays visible.
            Assert.Equal("C1 A2 A3 A4 C5 - A7", Vistos())
            Pulsar("C5")
            Assert.Equal("C1 A2 A3 A4 C5 A6 A7", Vistos())
            ' Repository ids read level:parent:id, so 2:1:2 is a second-level item under 1::1.
            N.Abrir(REPOSITORIO)
            Assert.Equal("1::1 2:1:2 2:1:1 1::2 2:2:5 2:2:3 1::3 2:3:4", Vistos())
            ' The colons are escaped twice: once for the VB string's backslash and once for
            ' jQuery, so the selector reaches the element id 1::1 and its expander arrow.
            N.Script("$('#1\\:\\:1>.PWArbolIconoExpandir').click();")
            Assert.Equal("1::1 - - 1::2 2:2:5 2:2:3 1::3 2:3:4", Vistos())
            ' Choosing 1::2 redraws the tree. 1::1 stays closed and its two children are no longer
            ' drawn, so the string drops from eight entries to six.
            Elegir("1::2")
            Assert.Equal("1::1 1::2 2:2:5 2:2:3 1::3 2:3:4", Vistos())
            ' A second click on the chosen 1::2 hides its two children, just as its arrow would.
            Pulsar("1::2")
            Assert.Equal("1::1 1::2 - - 1::3 2:3:4", Vistos())
            ' A third click unfolds 1::2 again.
            Pulsar("1::2")
            Assert.Equal("1::1 1::2 2:2:5 2:2:3 1::3 2:3:4", Vistos())
        End Using
    End Sub

    <Fact>
    Public Sub J26_the_first_glance_counts_the_activities_of_the_signed_in_user()
        ' A second user sees the same tree shape, with counts taken from contract 2.
        Dim html As String = [Get](PRIMER_VISTAZO, Sesion("agarcia", "agarcia"))
        Assert.Equal(ArbolDelPrimerVistazo(2), TextosDelArbol(html))
    End Sub

    <Fact>
    Public Sub J26_a_menu_entry_shown_as_a_panel_gives_a_column_to_each_group_of_its_children()
        ' A random ten-character suffix keeps the panel id apart from other runs. The children get
        ' the same id with "a" and "b" appended.
        Dim Id As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' MODOPRESENTACIONHIJOS = 1 makes the entry a panel. ORDEN 99 places it after the other
        ' menu entries.
        Ejecutar("INSERT INTO REPOSITORIO (ID, NOMBRE, TIPO, ORDEN, MODOPRESENTACIONHIJOS) VALUES (@p0, 'Panel de prueba', 'ESTRUCTURA', 99, 1)", Id)
        Ejecutar("INSERT INTO REPOSITORIO (ID, NOMBRE, DESCRIPCION, TIPO, IDPADRE, ORDEN, ORDENGRUPO) VALUES " &
                 "(@p1, 'Hijo A', 'Primero', 'PRIMERVISTAZO', @p0, 1, 0), (@p2, 'Hijo B', NULL, 'DIAGRAMA', @p0, 1, 1)", Id, Id & "a", Id & "b")
        Try
            Dim html As String = HttpUtility.HtmlDecode([Get](PRIMER_VISTAZO, Sesion()))
            ' The regex takes the panel's dropdown div up to the first closing li. Singleline lets
            ' ".*?" cross line breaks.
            Dim panel As String = Regex.Match(html, "<div id=""DDMn_R" & Id & """ class="" dropdown-menu PWMenuExposicion col2 floatCenter "">.*?</li>", RegexOptions.Singleline).Value
            ' Splitting on the column div leaves the text before the first column in element 0,
            ' which Skip(1) drops. One piece per ORDENGRUPO value (0 and 1) gives two columns.
            Dim columnas As String() = Regex.Split(panel, "<div class="" col-lg-6 col-md-6 col-sm-6 col-xs-12 "">").Skip(1).ToArray()
            Assert.Equal(2, columnas.Length)
            ' A PRIMERVISTAZO child links to the first-glance page with its own id.
            Assert.Contains("location.href='./WFPrimerVistazoForm.aspx?Id=" & Id & "a'", columnas(0))
            Assert.Contains("<div class="" PWExpoItemTitulo "">Hijo A</div><div class="" PWExpoItemDescripcion "">Primero</div>", columnas(0))
            ' A DIAGRAMA child links to the Gantt page.
            Assert.Contains("location.href='./WFGantt.aspx?id=" & Id & "b'", columnas(1))
        Finally
            ' The children go before the parent row.
            Ejecutar("DELETE FROM REPOSITORIO WHERE IDPADRE = @p0", Id)
            Ejecutar("DELETE FROM REPOSITORIO WHERE ID = @p0", Id)
        End Try
    End Sub

    <Fact>
    Public Sub J26_the_repository_pages_send_a_visitor_without_a_session_to_the_start_page()
        For Each ruta As String In {PRIMER_VISTAZO, REPOSITORIO}
            Dim req As HttpWebRequest = CType(WebRequest.Create(Host & ruta), HttpWebRequest)
            ' With redirects off, the 302 itself is returned instead of the start page it points
            ' to.
            req.AllowAutoRedirect = False
            Using r As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                ' HttpWebRequest does not throw for a 302, so the status can be checked inside the
                ' Using block.
                Assert.Equal(HttpStatusCode.Found, r.StatusCode)
                Assert.EndsWith("/Default.aspx", r.Headers("Location"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub J26_DesplegarPrimerVistazoItem_loads_the_groupings_of_an_attribute_once()
        Dim cookies As CookieContainer = Sesion()
        [Get](PRIMER_VISTAZO, cookies)
        Dim arbol As String = CStr(DesplegarPrimerVistazo("1", "A6", True, cookies))
        Dim textos As String() = TextosDelArbol(arbol)
        ' The root shows the attribute's total count; the first child shows the count for the
        ' first client value.
        Assert.Equal("Por cliente y proyecto[" & Cuenta(1, "TRUE") & "]", textos(0))
        Assert.Equal("Construcciones Norte S.L. [" & Cuenta(1, "NBCLIENTE = 'Construcciones Norte S.L.'") & "]", textos(1))
        Assert.Contains("<li id='A6_1_1'", arbol)
        ' The same node asked again answers an empty string, because its children were already
        ' sent.
        Assert.Equal(String.Empty, DesplegarPrimerVistazo("1", "A6", True, cookies))
    End Sub

    <Fact>
    Public Sub J26_the_groupings_split_by_each_column_in_turn_with_a_node_for_no_value()
        Dim IdRep As String = NuevoPrimerVistazoDeMuestra()
        Try
            Dim cookies As CookieContainer = Sesion()
            [Get]("/WFPrimerVistazoForm.aspx?Id=" & IdRep, cookies)
            ' pIdItem + 2 is the "Por cliente y proyecto" attribute of
            ' NuevoPrimerVistazoDeMuestra, and attribute nodes are named "A" plus the item id.
            Dim nodo As String = "A" & (pIdItem + 2).ToString()
            Dim arbol As String = CStr(DesplegarPrimerVistazo(IdRep, nodo, True, cookies))
            ' SQLGROUP "NBCLIENTE;NBPROYECTO" splits first by client and then by project. The
            ' three client counts 2 + 3 + 1 add up to the root's 6. The second client has a
            ' project with an empty value, shown as "(Sin valor)".
            Assert.Equal({"Por cliente y proyecto[6]", "Construcciones Norte S.L. [2]", "Reforma de oficinas [2]", "Distribuciones Levante S.A. [3]",
                          "Catálogo online [2]", "(Sin valor) [1]", "Hotel Mirador [1]", "Renovación de la web [1]"}, TextosDelArbol(arbol))
            ' Node ids append the position at each level: _2_2 is the second project of the second
            ' client. The root itself is not an li in this answer.
            Assert.Equal({nodo & "_1", nodo & "_1_1", nodo & "_2", nodo & "_2_1", nodo & "_2_2", nodo & "_3", nodo & "_3_1"}, NodosDelArbol(arbol))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J26_DesplegarPrimerVistazoItem_answers_nothing_without_the_page_and_empty_for_an_unknown_node()
        Dim cookies As CookieContainer = Sesion()
        ' Without opening the page first, the service answers Nothing rather than an empty string.
        Assert.Null(DesplegarPrimerVistazo("1", "A6", True, cookies))
        [Get](PRIMER_VISTAZO, cookies)
        ' An item id that does not exist in the repository gives an empty string.
        Assert.Equal(String.Empty, DesplegarPrimerVistazo("1", "A99", True, cookies))
    End Sub

    <Fact>
    Public Sub J26_the_page_keeps_a_node_expanded_or_collapsed_as_the_tree_left_it()
        Dim IdRep As String = NuevoPrimerVistazoDeMuestra()
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?Id=" & IdRep
            Dim nodo As String = "A" & (pIdItem + 2).ToString()
            Dim html As String = [Get](ruta, cookies)
            ' Before expanding, the grouping node is drawn with PWArbolOculto.
            Assert.Contains(" PWArbolOculto ", ClaseDelNodo(html, nodo))
            DesplegarPrimerVistazo(IdRep, nodo, True, cookies)
            ' Choosing another item (pIdItem + 3, "Todas") makes the page redraw the tree from its
            ' stored state.
            html = PostBack(ruta, html, cookies, "HiddenSelected=A" & (pIdItem + 3).ToString(), "HiddenSelector=")
            Assert.DoesNotContain("PWArbolOculto", ClaseDelNodo(html, nodo))
            Assert.Contains("<li id='" & nodo & "_3_1'", html)
            ' Collapsing through the service answers an empty string and only records the state;
            ' the next postback draws the node hidden again.
            Assert.Equal(String.Empty, DesplegarPrimerVistazo(IdRep, nodo, False, cookies))
            html = PostBack(ruta, html, cookies, "HiddenSelected=A" & (pIdItem + 3).ToString(), "HiddenSelector=")
            ' The expanded node is closed again in the redrawn page.
            Assert.Contains(" PWArbolOculto ", ClaseDelNodo(html, nodo))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J26_choosing_a_grouping_lists_its_activities_and_sorting_by_a_column_turns_round()
        Dim IdRep As String = NuevoPrimerVistazoDeMuestra()
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?Id=" & IdRep
            Dim nodo As String = "A" & (pIdItem + 2).ToString()
            Dim html As String = [Get](ruta, cookies)
            DesplegarPrimerVistazo(IdRep, nodo, True, cookies)
            ' nodo_2_1 is the first project of the second client. The title joins the path from
            ' the attribute down, followed by the row count.
            html = PostBack(ruta, html, cookies, "HiddenSelected=" & nodo & "_2_1", "HiddenSelector=")
            Assert.Equal("Por cliente y proyecto / Distribuciones Levante S.A. / Catálogo online (2)", Titulo(html))
            ' Filas keeps the document order, so these are the ids as the list's own SQLORDEN
            ' sorts them.
            Assert.Equal({"2", "4"}, Filas(html))
            ' The export button exports the grouping that is currently chosen; data rows start at
            ' row 1, after the header.
            Dim hoja As ISheet = Libro(PostBackFichero(ruta, html, cookies, "BtnExportarExcel_pImageButton=")).GetSheetAt(0)
            Assert.Equal({"2", "4"}, Enumerable.Range(1, hoja.LastRowNum).Select(Function(i) Celdas(hoja.GetRow(i))(0)))
            html = PostBack(ruta, html, cookies, "HiddenSelected=" & nodo & "_2_2", "HiddenSelector=")
            ' The second project of the same client lists a single activity.
            Assert.Equal({"6"}, Filas(html))

            ' "Todas" has no SQLGROUP, so it lists all six activities of the user's contract with
            ' ids up to 7.
            html = PostBack(ruta, html, cookies, "HiddenSelected=A" & (pIdItem + 3).ToString(), "HiddenSelector=")
            Assert.Equal({"1", "7", "2", "3", "4", "6"}, Filas(html))
            ' Posting the column name in HdOrdenListaActividades together with the sort button
            ' sorts the list by Asunto.
            html = PostBack(ruta, html, cookies, "HdOrdenListaActividades=Asunto", "BtnOrdenListaActividades=")
            Assert.Equal({"7", "3", "4", "2", "6", "1"}, Filas(html))
            ' Sorting by the same column again turns the order round: 7,3,4,2,6,1 becomes
            ' 1,6,2,4,3,7.
            html = PostBack(ruta, html, cookies, "HdOrdenListaActividades=Asunto", "BtnOrdenListaActividades=")
            Assert.Equal({"1", "6", "2", "4", "3", "7"}, Filas(html))
            ' A folder has no list of its own.
            html = PostBack(ruta, html, cookies, "HiddenSelected=C" & pIdItem, "HiddenSelector=")
            ' The title of a folder is its name alone, with no count.
            Assert.Equal("Mis actividades", Titulo(html))
            Assert.Empty(Filas(html))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    ' The value of a grouping goes to the list's query as a parameter that compares as the column's
    ' own type: a time with a fraction of a second and a char(n) text find their activities. The
    ' groupings are named in the user's culture.
    <Fact>
    Public Sub J26_a_grouping_by_a_time_with_a_fraction_of_a_second_lists_its_activities()
        Dim IdRep As String = NuevoRepositorio("PRIMERVISTAZO")
        ' A random id between 900000000 and 998999999 stays inside Integer and clear of ordinary
        ' ids.
        Dim Id As Integer = 900000000 + New Random().Next(0, 99000000)
        ' The five rows fall into two timestamps through g % 2: the even rows 2 and 4 keep the
        ' .25-second fraction, and the odd rows 1, 3 and 5 are one second later. CLAVE is a
        ' char(5) padded with blanks.
        Ejecutar("INSERT INTO PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ORDEN, SQLSELECT, SQLORDEN, SQLGROUP) VALUES (@p0, @p1, NULL, 'A', 'Por momento', 1, @p2, 'ORDER BY ID', 'MOMENTO;CLAVE')", Id, IdRep,
                 "SELECT * FROM (SELECT g AS ID, 'Asunto ' || g AS ASUNTO, TIMESTAMP '2027-03-01 10:00:00.25' + (g % 2) * INTERVAL '1 second' AS MOMENTO, CAST('ab' AS char(5)) AS CLAVE, 0 AS MARCA, 1 AS VISTO FROM generate_series(1, 5) g) T")
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?Id=" & IdRep
            Dim html As String = [Get](ruta, cookies)
            Dim arbol As String = CStr(DesplegarPrimerVistazo(IdRep, "A" & Id, True, cookies))
            ' The labels drop the fraction of a second. The char(5) value keeps its trailing
            ' blanks ("ab" plus three spaces), because TextosDelArbol trims only the ends of the
            ' text.
            Assert.Equal({"Por momento[5]", "01/03/2027 10:00:00 [2]", "ab   [2]", "01/03/2027 10:00:01 [3]", "ab   [3]"}, TextosDelArbol(arbol))
            ' Choosing the first timestamp's CLAVE node finds rows 2 and 4. The fraction and the
            ' padded text are therefore matched as stored.
            Assert.Equal({"2", "4"}, Filas(PostBack(ruta, html, cookies, "HiddenSelected=A" & Id & "_1_1", "HiddenSelector=")))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J26_an_attribute_lists_its_rows_by_pages_and_a_failing_one_shows_its_error()
        Dim IdRep As String = NuevoPrimerVistazo()
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?Id=" & IdRep
            Dim html As String = [Get](ruta, cookies)
            ' "Rota" cannot be counted, so it shows [?]. The empty folder "Vacía" is not drawn.
            Assert.Equal({"Muchas [25]", "Rota [?]"}, TextosDelArbol(html))
            Assert.Equal("Muchas (25)", Titulo(html))
            Assert.Equal(Enumerable.Range(1, 20).Select(Function(i) i.ToString()).ToArray(), Filas(html))
            ' The pager's "next" link moves to the second page of twenty, leaving the last five of
            ' the 25 rows.
            html = PostBack(ruta, html, cookies, "__EVENTTARGET=CONTROLDEPAGINACION_PRIMERVISTAZO_LINKBUTTON_PAGINACION_POSTERIOR2", "__EVENTARGUMENT=")
            Assert.Equal({"21", "22", "23", "24", "25"}, Filas(html))

            ' pIdItem + 1 is "Rota", whose SQLCOND names a column that does not exist.
            html = PostBack(ruta, html, cookies, "HiddenSelected=A" & (pIdItem + 1).ToString(), "HiddenSelector=")
            Assert.Empty(Filas(html))
            ' The failure is reported inside the page rather than as an error response.
            Assert.Contains("Error al cargar la lista de actividades", html)
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J26_the_address_chooses_the_attribute_and_Refrescar_reads_the_first_glance_again()
        Dim IdRep As String = NuevoPrimerVistazo()
        Try
            Dim cookies As CookieContainer = Sesion()
            ' With "attribute=" in the address, the page finds the repository from the item. It
            ' chooses "Rota", whose title carries no count.
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?attribute=" & (pIdItem + 1).ToString()
            Dim html As String = [Get](ruta, cookies)
            Assert.Equal({"Muchas [25]", "Rota [?]"}, TextosDelArbol(html))
            Assert.Equal("Rota", Titulo(html))
            ' Both new items go under the folder "Vacía" (pIdItem + 2). ACTUALIZARNUMERO decides
            ' whether a count is shown.
            Ejecutar("INSERT INTO PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ORDEN, SQLSELECT, ACTUALIZARNUMERO) VALUES " &
                     "(@p0, @p2, @p3, 'A', 'Nueva', 1, 'SELECT 1 AS ID', true), (@p1, @p2, @p3, 'A', 'Sin número', 2, 'SELECT 1 AS ID', false)", pIdItem + 3, pIdItem + 4, IdRep, pIdItem + 2)
            ' An ordinary postback keeps the tree it already built, so the new rows do not appear
            ' yet.
            Assert.Equal({"Muchas [25]", "Rota [?]"}, TextosDelArbol(PostBack(ruta, html, cookies, "HiddenSelected=A" & pIdItem.ToString(), "HiddenSelector=")))
            ' Refrescar reads the first glance again from the database.
            html = PostBack(ruta, html, cookies, "BtnRefrescar_pImageButton=")
            ' "Vacía" now has children and is drawn. "Nueva" shows its count, while "Sin número"
            ' has none.
            Assert.Equal({"Muchas [25]", "Rota [?]", "Vacía", "Nueva [1]", "Sin número"}, TextosDelArbol(html))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J26_primerVistazoSelecionar_opens_the_activity_as_the_list_was_opened()
        Dim cookies As CookieContainer = Sesion()
        ' modo 0 and busqueda 0 navigate the parent frame.
        Assert.Equal(New Object() {Nothing, "CerrarSiAbierta('Proceso_2'); parent.location.href='./WFProceso.aspx?id=2&navigate=1';"}, Seleccionar("2", 0, 0, cookies))
        ' busqueda 1 goes one frame further up, to parent.parent.
        Assert.Equal(New Object() {Nothing, "CerrarSiAbierta('Proceso_2'); parent.parent.location.href='./WFProceso.aspx?id=2&navigate=1';"}, Seleccionar("2", 0, 1, cookies))
        ' modo 1 opens the activity in a window named after the process instead.
        Dim seguimiento() As Object = Seleccionar("2", 1, 0, cookies)
        Assert.StartsWith("window.open('./WFProceso.aspx?id=2','Proceso_2',", CStr(seguimiento(1)))
        ' An empty activity id answers two Nothing values.
        Assert.Equal(New Object() {Nothing, Nothing}, Seleccionar("", 0, 0, cookies))
        ' A new, empty CookieContainer has no session, so the first element reports "end session".
        Assert.Equal(New Object() {"end session", Nothing}, Seleccionar("2", 0, 0, New CookieContainer()))
    End Sub

    <Fact>
    Public Sub J26_the_repository_page_draws_its_first_level_expanded_and_DesplegarRepositorioItem_opens_a_node()
        Dim cookies As CookieContainer = Sesion()
        Dim html As String = [Get](REPOSITORIO, cookies)
        ' The order of the second-level nodes comes from the server (2:1:2 before 2:1:1).
        Assert.Equal({"1::1", "2:1:2", "2:1:1", "1::2", "2:2:5", "2:2:3", "1::3", "2:3:4"}, NodosDelArbol(html))
        Assert.DoesNotContain("PWArbolOculto", ClaseDelNodo(html, "1::2"))
        Assert.Contains("PWArbolOculto", ClaseDelNodo(html, "2:2:3"))

        ' Expanding a second-level node answers the li items of its third-level children.
        Dim rama As String = CStr(DesplegarRepositorio("2:2:3", True, cookies))
        Assert.Contains("3:3:2", NodosDelArbol(rama))
        Assert.Contains("3:3:4", NodosDelArbol(rama))
        Assert.All(NodosDelArbol(rama), Sub(n) Assert.StartsWith("3:3:", n))
        Assert.Contains("Presentación del catálogo", HttpUtility.HtmlDecode(rama))
        ' 2:2:5 has no children, so it answers an empty string.
        Assert.Equal(String.Empty, DesplegarRepositorio("2:2:5", True, cookies))
        ' Collapsing answers an empty string.
        Assert.Equal(String.Empty, DesplegarRepositorio("2:2:3", False, cookies))
    End Sub

    <Fact>
    Public Sub J26_DesplegarRepositorioItem_refuses_a_wrong_session_key_or_node()
        Dim cookies As CookieContainer = Sesion()
        [Get](REPOSITORIO, cookies)
        ' The session key must be the one stored by the page of repository 2; "_9" answers
        ' Nothing.
        Assert.Null(DesplegarRepositorio("2:2:3", True, cookies, "WFRepositorioForm_9"))
        ' An id with only two parts is refused with Nothing.
        Assert.Null(DesplegarRepositorio("2:3", True, cookies))
        ' A well-formed id at a level that does not exist answers an empty string.
        Assert.Equal(String.Empty, DesplegarRepositorio("9:2:3", True, cookies))
    End Sub

    <Fact>
    Public Sub J26_the_repository_page_shows_the_chosen_node_with_its_path_and_row_until_Refrescar()
        Dim cookies As CookieContainer = Sesion()
        Dim html As String = [Get](REPOSITORIO, cookies)
        DesplegarRepositorio("2:2:3", True, cookies)
        ' 3:3:4 is only drawn after its branch is expanded through the service; the postback then
        ' chooses it.
        html = PostBack(REPOSITORIO, html, cookies, "HiddenSelected=3:3:4", "HiddenSelector=")
        ' The date is read from the database, so the expected text matches whatever the sample row
        ' holds.
        Dim Fecha As Date = CDate(Escalar("SELECT FECHA FROM AGENDA WHERE IDAGENDA = 4"))
        Assert.StartsWith("Actividad: Presentación del catálogo Distribuciones Levante S.A. / Catálogo online / Presentación del catálogo id 4 descripcion Presentación del catálogo" &
                     " fecha " & Fecha.ToString("dd/MM/yyyy") & " 0:00:00 hora " & Fecha.ToString("dd/MM/yyyy") & " 9:30:00", Contenido(html))
        Assert.Contains("PWArbolSeleccionado", ClaseDelNodo(html, "3:3:4"))

        ' Refrescar clears the choice and the expanded branch: the content goes back to the
        ' repository's name, and 3:3:4 is no longer drawn.
        html = PostBack(REPOSITORIO, html, cookies, "BtnRefrescar_pImageButton=")
        Assert.Equal("Clientes y proyectos", Contenido(html))
        Assert.DoesNotContain("<li id='3:3:4'", html)

        ' els and elsv in the address choose an element directly: level 2, id 4.
        html = [Get](REPOSITORIO & "&els=2&elsv=4", cookies)
        Assert.StartsWith("Proyecto: Renovación de la web Hotel Mirador / Renovación de la web id 4", Contenido(html))
        ' An unknown repository id is reported in the page with its id in brackets.
        Assert.Contains("El repositorio no existe [77]", [Get]("/WFRepositorioForm.aspx?id=77", cookies))
    End Sub

#End Region

#Region " J27 Gantt plan "

    <Fact>
    Public Sub J27_GuardarMiProject_keeps_the_plan_in_place_of_the_one_before_and_LeerMiProject_gives_it_back()
        Dim IdRep As String = NuevoRepositorio("DIAGRAMA")
        Try
            ' A repository with no plan reads as an empty string.
            Assert.Equal(String.Empty, LeerPlan(IdRep))
            Assert.Equal("OK", GuardarPlan(IdRep, "{""tasks"":[{""id"":1,""name"":""Fase 1""}]}"))
            ' The second save replaces the first, so the read returns only the two-task plan.
            Assert.Equal("OK", GuardarPlan(IdRep, "{""tasks"":[{""id"":1,""name"":""Fase 1""},{""id"":2,""name"":""Fase 2""}]}"))
            Assert.Equal("{""tasks"":[{""id"":1,""name"":""Fase 1""},{""id"":2,""name"":""Fase 2""}]}", LeerPlan(IdRep))
            ' A single GANTT_PROYECTO row remains for the repository after both saves.
            Assert.Equal(1L, Convert.ToInt64(Escalar("SELECT COUNT(*) FROM GANTT_PROYECTO WHERE IDREPOSITORIO = @p0", IdRep)))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J27_GuardarMiProject_answers_the_error_for_a_repository_that_does_not_exist()
        Dim IdRep As String = "DEVNO" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The id begins with "DEVNO" plus eight hex characters and is never inserted, so the save
        ' fails and the answer starts with "ERROR: ".
        Assert.StartsWith("ERROR: ", GuardarPlan(IdRep, "{""tasks"":[]}"))
        Assert.Equal(String.Empty, LeerPlan(IdRep))
    End Sub

#End Region

#Region " J28 Reports "

    <Fact>
    Public Sub J28_JasperVisualize4Plan_keeps_the_reports_of_the_token_user()
        Dim identidad As String = Token()
        ' newreport answers the new report's id as a string of digits.
        Dim id As String = CStr(Jasper("newreport", identidad, "name", "Ventas J28", "content", "{""x"":1}"))
        Assert.Matches("^[0-9]+$", id)
        Try
            ' The list leaves out the content (null), which only "report" returns.
            Assert.Contains("{""id"":" & id & ",""name"":""Ventas J28"",""content"":null}", CStr(Jasper("reports", identidad)))
            Assert.Equal("{""id"":" & id & ",""name"":""Ventas J28"",""content"":""{\""x\"":1}""}", Jasper("report", identidad, "id", id))
            ' updreport answers the text "True" or "False", while remreport answers a Boolean.
            Assert.Equal("True", Jasper("updreport", identidad, "id", id, "name", "Ventas J28 bis", "content", "c"))
            Assert.Equal("{""id"":" & id & ",""name"":""Ventas J28 bis"",""content"":""c""}", Jasper("report", identidad, "id", id))
        Finally
            ' The removal is asserted in Finally, so a failed check above still deletes the
            ' report.
            Assert.Equal(True, Jasper("remreport", identidad, "id", id))
        End Try
        ' A removed report reads as the message, not as JSON.
        Assert.Equal("El informe no existe", Jasper("report", identidad, "id", id))
        Assert.Equal(False, Jasper("remreport", identidad, "id", id))
        ' Updating a report that no longer exists answers "False".
        Assert.Equal("False", Jasper("updreport", identidad, "id", id, "name", "Otra", "content", "c"))
    End Sub

    <Fact>
    Public Sub J28_JasperVisualize4Plan_refuses_a_wrong_or_ended_identity_and_other_users_reports()
        Dim identidad As String = Token()
        Dim id As String = CStr(Jasper("newreport", identidad, "name", "Privado J28", "content", "c"))
        Try
            Dim cookies As New CookieContainer()
            ' The second user's token is signed in with its own cookies so that WSPlan_End below
            ' can end that session.
            Dim otro As String = Token("agarcia", "agarcia", cookies)
            Assert.DoesNotContain("Privado J28", CStr(Jasper("reports", otro)))
            Assert.Equal("El informe no existe", Jasper("report", otro, "id", id))
            Assert.Equal("False", Jasper("updreport", otro, "id", id, "name", "Mío", "content", "c"))
            Assert.Equal(False, Jasper("remreport", otro, "id", id))
            ' A name made only of a blank is refused with an empty string.
            Assert.Equal(String.Empty, Jasper("newreport", identidad, "name", " ", "content", "c"))

            ' Ending the second user's session invalidates its token.
            Post("/WSPlan.asmx/WSPlan_End", "{""aControlInfo"":""" & otro & """}", True, cookies)
            Assert.Equal("Identidad no válida", Jasper("reports", otro))
            Assert.Equal("Identidad no válida", Jasper("reports", "no-es-un-token"))
            Assert.Equal(String.Empty, Jasper("newreport", "no-es-un-token", "name", "X", "content", "c"))
            ' An application without a database of its own is refused with its reason.
            Assert.Contains("ConexionBD_NOEXISTE", CStr(Respuesta(Post("/JasperVisualize4Plan.asmx/reports", "{""app"":""NOEXISTE"",""identity"":""" & identidad & """}"))))
            ' The report still holds its first name, so the other user's refused update changed
            ' nothing.
            Assert.Equal("Privado J28", Convert.ToString(Escalar("SELECT NOMBRE FROM JASPER_INFORME WHERE ID = @p0", CInt(id))))
        Finally
            Jasper("remreport", identidad, "id", id)
        End Try
    End Sub

    <Fact>
    Public Sub J28_the_report_element_of_a_form_shows_the_report_of_its_record_in_ReportViewer()
        Dim id As String = NuevaFicha()
        Try
            Dim html As String = HttpUtility.HtmlDecode([Get](FICHA_INFORME & id, Sesion()))
            ' The regex takes the report element of the form's tab, up to the label of the next
            ' field.
            Dim informe As String = Regex.Match(html, "<div id=""ReportViewer_ej_ficha_informe__INFORME__TAB_80"".*?<span id=""LBL_ej_ficha_informe__nombre""", RegexOptions.Singleline).Value
            Assert.Contains("<span class='ReportViewerTitulo'>/Fichas/Resumen</span>", informe)
            ' The record's fields go to the report address as parameters; the name "Librería J28"
            ' is percent-encoded as UTF-8.
            Assert.Contains("/stubs/ReportServer.ashx?/Fichas/Resumen&rs:Command=Render&rs:Format=PDF&ficha=" & id & "&nombre=Librer%C3%ADa%20J28", informe)
            Assert.Contains("<p>Solicitado por: informes</p>", informe)
            ' The rendered report lists each parameter with its value in a table row.
            Assert.Matches("<td>ficha</td>\s*<td>" & id & "</td>\s*</tr>\s*<tr>\s*<td>nombre</td>\s*<td>Librería J28</td>", informe)
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J28_a_report_element_with_a_format_sends_the_report_as_a_file_named_after_its_title()
        ' The element's script is read first so that Finally can write it back unchanged.
        Dim calculo As String = CStr(Escalar("SELECT CALCULO_ONLOAD FROM WF_CATALOGELEMENTODISENO WHERE IDFORMULARIO = 80 AND NOMBRE = 'INFORME'"))
        ' Replacing the toolbar option with a format makes the element send the report as a file
        ' instead of showing it.
        Ejecutar("UPDATE WF_CATALOGELEMENTODISENO SET CALCULO_ONLOAD = @p0 WHERE IDFORMULARIO = 80 AND NOMBRE = 'INFORME'", calculo.Replace("'showtoolbar=1'", "'format=EXCELOPENXML'"))
        Dim id As String = NuevaFicha()
        Try
            ' The request is built by hand because the form is answered by GET, and the headers
            ' and bytes are needed.
            Dim req As HttpWebRequest = CType(WebRequest.Create(Host & FICHA_INFORME & id), HttpWebRequest)
            req.CookieContainer = Sesion()
            Dim respuesta As Fichero
            ' The whole body is copied before the response is closed.
            Using r As WebResponse = req.GetResponse(), m As New MemoryStream()
                r.GetResponseStream().CopyTo(m)
                respuesta = New Fichero With {.Tipo = r.ContentType, .Disposicion = r.Headers("Content-Disposition"), .Datos = m.ToArray()}
            End Using
            ' The file name is the report's title with .xlsx appended.
            Assert.Contains("filename=""Resumen de la ficha.xlsx""", respuesta.Disposicion)
            Dim hoja As ISheet = Libro(respuesta).GetSheetAt(0)
            ' LastRowNum is the last index, so Range takes LastRowNum + 1 rows. Rows that NPOI has
            ' no object for are skipped before their cells are read.
            Dim textos As String() = Enumerable.Range(0, hoja.LastRowNum + 1).Where(Function(i) hoja.GetRow(i) IsNot Nothing).SelectMany(Function(i) Celdas(hoja.GetRow(i))).ToArray()
            Assert.Contains("/Fichas/Resumen", textos)
            Assert.Contains("Librería J28", textos)
        Finally
            BorrarFicha(id)
            ' The element's script is restored even if the checks above fail.
            Ejecutar("UPDATE WF_CATALOGELEMENTODISENO SET CALCULO_ONLOAD = @p0 WHERE IDFORMULARIO = 80 AND NOMBRE = 'INFORME'", calculo)
        End Try
    End Sub

    <Fact>
    Public Sub J28_with_Jasper_the_report_element_loads_visualize_js_signed_by_user_or_by_token()
        Dim id As String = NuevaFicha()
        Try
            ' The checks run with two sessions: one signed in while the password option was on,
            ' and one while it was off.
            ComprobarJasperConUsuarioYConToken(id)
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J28_the_open_report_action_shows_the_report_in_a_page_of_its_own()
        Dim id As String = NuevaFicha()
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim url As String = AbrirInforme(id, cookies)
            ' With the default reporting setting, the action opens the xls report page.
            Assert.StartsWith("./xls/WFReport.aspx?identif=", url)
            ' Substring(1) drops the leading "." so that the path can be joined to Host.
            Dim html As String = HttpUtility.HtmlDecode([Get](url.Substring(1), cookies))
            Assert.Matches("<title>\s*Resumen de la ficha\s*</title>", html)
            Assert.Contains("<p>Solicitado por: informes</p>", html)
            Assert.Matches("<td>ficha</td>\s*<td>" & id & "</td>\s*</tr>\s*<tr>\s*<td>nombre</td>\s*<td>Librería J28</td>", html)

            ' With Jasper as the reporting type, the same action opens a different page, which
            ' loads the visualize script.
            cookies = SesionConOpciones({"CONFIG_REPORTING_TIPO", "jasper reports"})
            url = AbrirInforme(id, cookies)
            Assert.StartsWith("./WFJRView2.aspx?identif=", url)
            html = HttpUtility.HtmlDecode([Get](url.Substring(1), cookies))
            Assert.Contains("<script id=""JasperLib"" type=""text/javascript"" src=""" & Host & "/stubs/ReportServer.ashx?v=20181128"">", html)
            Assert.Contains("<div id=""WFJRView2_Informe"">", html)
            Assert.Contains("v('#WFJRView2_Informe').report({", html)
            Assert.Contains("resource: '/Fichas/Resumen'", html)
            Assert.Contains("'nombre':['Librería J28']", html)
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    Private Shared Sub ComprobarJasperConUsuarioYConToken(ByVal id As String)
        Dim cookies As CookieContainer = SesionConOpciones({"CONFIG_REPORTING_TIPO", "jasper reports"})
        Dim html As String = HttpUtility.HtmlDecode([Get](FICHA_INFORME & id, cookies))
        ' The report element becomes a div that the script below fills in.
        Assert.Contains("<div id=""JasperDiv_ej_ficha_informe__INFORME__TAB_80""", html)
        Assert.Contains("<script id=""JasperLib"" type=""text/javascript"" src=""" & Host & "/stubs/ReportServer.ashx?v=20181128"">", html)
        Dim script As String = Regex.Match(html, "<script id=""ScRJasperRpt_ej_ficha_informe__INFORME__TAB_80"".*?</script>", RegexOptions.Singleline).Value
        ' While the password option is on, the script signs in with a name and a password.
        Assert.Contains("auth: {name:'informes',password:'informes'}", script)
        Assert.Contains("v('#JasperDiv_ej_ficha_informe__INFORME__TAB_80').report({", script)
        Assert.Contains("resource: '/Fichas/Resumen'", script)
        Assert.Contains("'ficha':['" & id & "']", script)
        Assert.Contains("'nombre':['Librería J28']", script)

        ' Setting the password option to Nothing turns it off while keeping its stored value.
        cookies = SesionConOpciones({"CONFIG_REPORTING_TIPO", "jasper reports"}, {"CONFIG_REPORTING_PASSWORD", Nothing})
        html = HttpUtility.HtmlDecode([Get](FICHA_INFORME & id, cookies))
        ' Without the password, the script carries a pre-authentication token whose exp field has
        ' fourteen digits in yyyyMMddHHmmss form.
        Dim caduca As String = Regex.Match(html, "auth: \{ token: encodeURIComponent\('u=informes_admin\|r=ROLE_USER\|o=\|exp=([0-9]{14})'\),preAuth:true,tokenName:'pp'\}").Groups(1).Value
        Dim fecha As Date = Date.ParseExact(caduca, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
        ' The database clock is used rather than the test machine's, because the server's clock is
        ' the one that sets the expiry.
        Dim ahora As Date = CDate(Escalar("SELECT LOCALTIMESTAMP"))
        ' The expiry must fall between 55 and 65 minutes after the database time, which allows for
        ' clock drift and slow requests.
        Assert.InRange(fecha, ahora.AddMinutes(55), ahora.AddMinutes(65))
    End Sub

#End Region

#Region " J29 Excel "

    <Fact>
    Public Sub J29_the_subform_button_and_its_page_send_its_rows_as_an_Excel_workbook()
        Dim id As String = NuevaFicha()
        Try
            Using N As New Navegador()
                N.Abrir(FICHA_INFORME & id)
                ' The subform's title reads as written, and its button stands above the grid: a click reaches it.
                Assert.Equal("Líneas", N.Script("return $('input[id^=CAMPOFORM_BTEXPXLS]').prev('span').text();"))
                ' The click must reach the button rather than a covering element; Selenium throws
                ' when another element takes the click.
                N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("input[id^=CAMPOFORM_BTEXPXLS]")).Click()
            End Using
            Dim cookies As CookieContainer = Sesion()
            Dim html As String = [Get](FICHA_INFORME & id, cookies)
            ' The button's name carries a generated suffix, so it is read from the page.
            Dim boton As String = Regex.Match(html, "name=""(CAMPOFORM_BTEXPXLS[^""]*)""").Groups(1).Value
            ' An image button posts the click coordinates as name.x and name.y, and the server
            ' sees the click through them.
            Dim respuesta As Fichero = PostBackFichero(FICHA_INFORME & id, html, cookies, boton & ".x=5", boton & ".y=5")
            Assert.Equal("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", respuesta.Tipo)
            Dim hoja As ISheet = Libro(respuesta).GetSheetAt(0)
            Assert.Equal({"Concepto", "Cantidad", "Precio"}, Celdas(hoja.GetRow(0)))
            Assert.Equal({"Cuadernos", "4", "21"}, Celdas(hoja.GetRow(1)))
            Assert.Equal({"Lápices", "2", "6.5"}, Celdas(hoja.GetRow(2)))
            ' The price is written as a number, not as text.
            Assert.Equal(CellType.Numeric, hoja.GetRow(2).GetCell(2).CellType)
            ' LastRowNum 2 means a header plus the two lines of NuevaFicha.
            Assert.Equal(2, hoja.LastRowNum)
            ' "Líneas a Excel" of ej_ficha.calculos opens the page that sends the same workbook.
            Dim pagina As Fichero = PostBackFichero(AbrirInforme(id, cookies, "ej_ficha.calculos", "ED_EXCEL").Substring(1), "", cookies)
            ' The page is posted with an empty HTML, so no form fields are sent, yet it answers
            ' the same workbook.
            Assert.Equal({"Lápices", "2", "6.5"}, Celdas(Libro(pagina).GetSheetAt(0).GetRow(2)))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J29_the_first_glance_button_sends_the_chosen_attribute_as_an_Excel_workbook()
        Dim cookies As CookieContainer = Sesion()
        Dim html As String = [Get](PRIMER_VISTAZO, cookies)
        Dim respuesta As Fichero = PostBackFichero(PRIMER_VISTAZO, html, cookies, "BtnExportarExcel_pImageButton=")
        ' The file name is the chosen attribute's name.
        Assert.Contains("filename=""Pendientes.xlsx""", respuesta.Disposicion)
        Dim hoja As ISheet = Libro(respuesta).GetSheetAt(0)
        Assert.Equal({"Id", "Fecha", "Asunto", "Proyecto", "Cliente", "Creador", "F.Actualización", "Detalle"}, Celdas(hoja.GetRow(0)))
        ' The data rows start at 1, so ids(k) sits on sheet row k + 1.
        Dim ids As String() = Enumerable.Range(1, hoja.LastRowNum).Select(Function(i) Celdas(hoja.GetRow(i))(0)).ToArray()
        ' Array.IndexOf finds the row of activity 7 wherever other tests' rows have placed it.
        Dim fila As String() = Celdas(hoja.GetRow(Array.IndexOf(ids, "7") + 1))
        Assert.Equal({"7", "Compra de material de oficina", "Reforma de oficinas", "Construcciones Norte S.L.", "Administrador del Sistema", "Proceso"}, {fila(0), fila(2), fila(3), fila(4), fila(5), fila(7)})
        ' The Fecha cell starts with the date in DD/MM/YYYY followed by a space and the time.
        Assert.StartsWith(CStr(Escalar("SELECT TO_CHAR(FECHA, 'DD/MM/YYYY') FROM AGENDA WHERE IDAGENDA = 7")) & " ", fila(1))
        ' The workbook takes every pending row, not just the first page of twenty.
        Assert.Equal(Cuenta(1, "ESTADO = 0"), hoja.LastRowNum)
        ' Other tests add activities to the list, so only the sample rows are compared, in their
        ' order.
        Assert.Equal({"7", "2", "3", "4"}, ids.Where(AddressOf DeMuestra).Take(4))
    End Sub

    <Fact>
    Public Sub J29_the_first_glance_workbook_takes_every_row_keeps_decimals_and_needs_an_attribute()
        Dim IdRep As String = NuevoPrimerVistazo()
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim ruta As String = "/WFPrimerVistazoForm.aspx?Id=" & IdRep
            Dim html As String = [Get](ruta, cookies)
            ' Opening the page chooses "Muchas", which is exported without choosing it first.
            Dim hoja As ISheet = Libro(PostBackFichero(ruta, html, cookies, "BtnExportarExcel_pImageButton=")).GetSheetAt(0)
            ' All 25 rows are exported, past the page size of twenty.
            Assert.Equal(25, hoja.LastRowNum)
            Assert.Equal({"Id", "Asunto", "precio"}, Celdas(hoja.GetRow(0)))
            ' The header "precio" and the decimal come from the field of ej_ficha.ficha: 25 × 1.25
            ' = 31.25.
            Assert.Equal({"25", "Asunto 25", "31.25"}, Celdas(hoja.GetRow(25)))
            Assert.Equal(31.25, hoja.GetRow(25).GetCell(2).NumericCellValue)

            ' Choosing the folder leaves no attribute to export.
            html = PostBack(ruta, html, cookies, "HiddenSelected=C" & (pIdItem + 2).ToString(), "HiddenSelector=")
            Dim respuesta As Fichero = PostBackFichero(ruta, html, cookies, "BtnExportarExcel_pImageButton=")
            ' The export then answers an HTML page that asks for an attribute, not a workbook.
            Assert.StartsWith("text/html", respuesta.Tipo)
            Assert.Contains("Seleccione un atributo", Text.Encoding.UTF8.GetString(respuesta.Datos))
        Finally
            BorrarRepositorio(IdRep)
        End Try
    End Sub

    <Fact>
    Public Sub J29_the_template_service_fills_a_template_with_the_data_sets_and_works_out_its_formulas()
        ' The name is a GUID in hex plus .xlsx, so it needs no quoting inside the DataTable
        ' filters below.
        Dim plantilla As String = "j29_" & Guid.NewGuid().ToString("N") & ".xlsx"
        ' GALVERIX is a SOAP client proxy, here pointed at the service path on Host.
        Dim servicio As New GALVERIX With {.Url = Host & "/stubs/Galverix.ashx"}
        servicio.InsertarPlantilla(plantilla, "Ventas por mes", PlantillaDeVentas())
        Try
            Dim lista As DataTable = servicio.ListarPlantillas()
            ' OBSERVACIONES holds the description given when the template was inserted.
            Assert.Equal("Ventas por mes", lista.Select("NOMBRE = '" & plantilla & "'").Single()("OBSERVACIONES"))

            ' The values fill the sheet Datos, with the column names as a header row.
            Dim datos As New DatosHoja With {.Hoja = "Datos", .CorrecionFila = 0, .Valores = New DataTable("Ventas")}
            datos.Valores.Columns.Add("Mes", GetType(String))
            datos.Valores.Columns.Add("Importe", GetType(Double))
            datos.Valores.Rows.Add("Enero", 1200.5)
            datos.Valores.Rows.Add("Febrero", 800)
            Dim juego() As DatosHoja = {datos}

            ' Resumen!B1 sums Datos!B2:B10, which after the fill hold 1200.5 and 800, so it works
            ' out to 2000.5.
            Assert.Equal("2000.5", servicio.RecuperaValorHoja(plantilla, juego, "Resumen", "B1"))
            Dim resumen As DataTable = servicio.RecuperaValoresHoja(plantilla, juego, "Datos")
            Assert.Equal({"Mes", "Importe"}, resumen.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            ' Row 1 of the returned table is the second data row.
            Assert.Equal({"Febrero", "800"}, resumen.Rows(1).ItemArray.Select(Function(v) CStr(v)).ToArray())

            Dim libro As IWorkbook = New XSSFWorkbook(New MemoryStream(servicio.RecuperaArchivo(plantilla, juego)))
            ' Sheet row 2 is Febrero, after the header at row 0 and Enero at row 1.
            Assert.Equal("Febrero", libro.GetSheet("Datos").GetRow(2).GetCell(0).StringCellValue)
            Assert.Equal(2000.5, libro.GetSheet("Resumen").GetRow(0).GetCell(1).NumericCellValue)

            ' RecuperaURL answers an address from which the filled workbook can be downloaded.
            Dim url As String = servicio.RecuperaURL(plantilla, juego)
            Using cliente As New WebClient()
                Dim descargado As IWorkbook = New XSSFWorkbook(New MemoryStream(cliente.DownloadData(url)))
                Assert.Equal(2000.5, descargado.GetSheet("Resumen").GetRow(0).GetCell(1).NumericCellValue)
            End Using
        Finally
            ' Removal is asserted in Finally, so the template is deleted even when a check fails.
            Assert.True(servicio.BorrarPlantilla(plantilla))
        End Try
    End Sub

    <Fact>
    Public Sub J29_the_template_service_changes_and_removes_only_templates_it_has()
        Dim plantilla As String = "j29_" & Guid.NewGuid().ToString("N") & ".xlsx"
        Dim servicio As New GALVERIX With {.Url = Host & "/stubs/Galverix.ashx"}
        ' Changing a template that was never inserted answers False.
        Assert.False(servicio.ModificarPlantilla(plantilla, "x", PlantillaDeVentas()))
        Assert.False(servicio.BorrarPlantilla(plantilla))
        ' Reading an unknown template throws a SoapException instead of answering nothing.
        Assert.Throws(Of Web.Services.Protocols.SoapException)(Function() servicio.RecuperarPlantilla(plantilla))

        servicio.InsertarPlantilla(plantilla, "Primera", PlantillaDeVentas())
        ' Inserting a name that already exists throws.
        Assert.Throws(Of Web.Services.Protocols.SoapException)(Sub() servicio.InsertarPlantilla(plantilla, "Otra", PlantillaDeVentas()))
        Dim nueva() As Byte = PlantillaDeVentas("SUM(B2:B10)*2")
        Assert.True(servicio.ModificarPlantilla(plantilla, "Segunda", nueva))
        ' After the change, the stored bytes are exactly the new template's bytes.
        Assert.Equal(nueva, servicio.RecuperarPlantilla(plantilla))
        Assert.Equal("Segunda", servicio.ListarPlantillas().Select("NOMBRE = '" & plantilla & "'").Single()("OBSERVACIONES"))
        Assert.True(servicio.BorrarPlantilla(plantilla))
        Assert.Empty(servicio.ListarPlantillas().Select("NOMBRE = '" & plantilla & "'"))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Holds the content type, the Content-Disposition header and the body bytes of a response. The
    ''' empty-string defaults let a missing header be checked with Contains.
    ''' </summary>
    Private Class Fichero
        Public Tipo As String = String.Empty
        Public Disposicion As String = String.Empty
        Public Datos As Byte()
    End Class

    ''' <summary>The id of the first item of the first glance that NuevoPrimerVistazo makes.</summary>
    Private pIdItem As Integer

    ''' <summary>
    ''' Starts a fresh area from the web configuration (Ajustes). It throws with the startup message
    ''' when the start fails, rather than returning Nothing to the caller.
    ''' </summary>
    Private Shared Function Com() As _Apunte.cComunArea
        Dim mensaje As String = String.Empty
        ' mensaje is filled by ArrancarDesdeWebConfig when the start fails.
        Dim c As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        If c Is Nothing Then Throw New InvalidOperationException("ArrancarDesdeWebConfig: " & mensaje)
        Return c
    End Function

    Private Shared Function Escalar(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As Object
        ' Each query gets its own area and closes its database connection in Finally, even when
        ' the query throws.
        Dim c As _Apunte.cComunArea = Com()
        Try
            Return c.BaseDatos.Escalar(aSQL, aValores)
        Finally
            c.BaseDatos.Cerrar()
        End Try
    End Function

    Private Shared Sub Ejecutar(ByVal aSQL As String, ByVal ParamArray aValores() As Object)
        Dim c As _Apunte.cComunArea = Com()
        Try
            c.BaseDatos.Ejecutar(aSQL, aValores)
        Finally
            c.BaseDatos.Cerrar()
        End Try
    End Sub

    ''' <summary>
    ''' A development repository (kept out of the menu) of the kind aTipo; its id.
    ''' </summary>
    Private Shared Function NuevoRepositorio(ByVal aTipo As String) As String
        ' "DEVT" plus twelve hex characters gives a fresh id for every repository.
        Dim Id As String = "DEVT" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Ejecutar("INSERT INTO REPOSITORIO (ID, NOMBRE, TIPO, DESARROLLO) VALUES (@p0, @p1, @p2, true)", Id, "Prueba " & Id, aTipo)
        Return Id
    End Function

    ''' <summary>
    ''' A first glance of its own: an attribute of 25 rows (with a decimal column described by a
    ''' field of the form ej_ficha.ficha), an attribute whose condition fails and a folder with
    ''' nothing in it.
    ''' </summary>
    Private Function NuevoPrimerVistazo() As String
        Dim Id As String = NuevoRepositorio("PRIMERVISTAZO")
        ' The item ids are taken from a random block at 900000000 and up. pIdItem, pIdItem + 1 and
        ' pIdItem + 2 are Muchas, Rota and Vacía.
        pIdItem = 900000000 + New Random().Next(0, 99000000)
        Ejecutar("INSERT INTO PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ORDEN, SQLSELECT, SQLCOND, SQLORDEN, FORMULARIO) VALUES " &
                 "(@p0, @p3, NULL, 'A', 'Muchas', 1, 'SELECT g AS ID, ''Asunto '' || g AS ASUNTO, g * 1.25 AS PRECIO, 0 AS MARCA, 1 AS VISTO FROM generate_series(1, 25) g', NULL, 'ORDER BY ID', 'ej_ficha.ficha'), " &
                 "(@p1, @p3, NULL, 'A', 'Rota', 2, NULL, 'WHERE NOEXISTE = 1', NULL, NULL), " &
                 "(@p2, @p3, NULL, 'C', 'Vacía', 3, NULL, NULL, NULL, NULL)", pIdItem, pIdItem + 1, pIdItem + 2, Id)
        Return Id
    End Function

    ''' <summary>
    ''' A first glance of its own over the sample activities (ids up to 7) of the user: a folder
    ''' with the pending ones, the ones split by client and project, and all of them.
    ''' </summary>
    Private Function NuevoPrimerVistazoDeMuestra() As String
        Dim Id As String = NuevoRepositorio("PRIMERVISTAZO")
        pIdItem = 900000000 + New Random().Next(0, 99000000)
        ' [@PGSCte!IDCONTRATO] is left in the SQL for the server to fill with the signed-in user's
        ' contract. ID <= 7 keeps to the sample activities.
        Const MIAS As String = "WHERE IDCONTRATO = [@PGSCte!IDCONTRATO] AND ID <= 7"
        ' pIdItem is the folder, pIdItem + 1 the Pendientes attribute inside it, pIdItem + 2 "Por
        ' cliente y proyecto" and pIdItem + 3 "Todas".
        Ejecutar("INSERT INTO PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ORDEN, SQLCOND, SQLGROUP) VALUES " &
                 "(@p0, @p4, NULL, 'C', 'Mis actividades', 1, NULL, NULL), (@p1, @p4, @p0, 'A', 'Pendientes', 1, @p5, NULL), " &
                 "(@p2, @p4, NULL, 'A', 'Por cliente y proyecto', 2, @p6, 'NBCLIENTE;NBPROYECTO'), (@p3, @p4, NULL, 'A', 'Todas', 3, @p6, NULL)",
                 pIdItem, pIdItem + 1, pIdItem + 2, pIdItem + 3, Id, MIAS & " AND ESTADO = 0", MIAS)
        Return Id
    End Function

    ''' <summary>
    ''' The rows of the short view of the activities of a contract that meet aCondicion.
    ''' </summary>
    Private Shared Function Cuenta(ByVal aIdContrato As Integer, ByVal aCondicion As String) As Integer
        ' aCondicion is pasted into the SQL as written; the contract goes as a parameter.
        Return CInt(Escalar("SELECT COUNT(*) FROM VW_TAREA_TRABAJO_CORTA WHERE IDCONTRATO = @p0 AND " & aCondicion, aIdContrato))
    End Function

    ''' <summary>
    ''' The texts of the tree of the sample first glance (repository 1) for a contract: its
    ''' folders and attributes, each attribute with its number of activities.
    ''' </summary>
    Private Shared Function ArbolDelPrimerVistazo(ByVal aIdContrato As Integer) As String()
        ' "TRUE" as a condition counts all of the contract's activities. "Para hoy" and
        ' "Atrasadas" split the pending rows by ATRASADAHOYPLANIFICADA.
        Return {"Mis actividades", "Pendientes [" & Cuenta(aIdContrato, "ESTADO = 0") & "]",
                "Para hoy [" & Cuenta(aIdContrato, "ESTADO = 0 AND ATRASADAHOYPLANIFICADA = 1") & "]",
                "Atrasadas [" & Cuenta(aIdContrato, "ESTADO = 0 AND ATRASADAHOYPLANIFICADA = 0") & "]", "Clientes",
                "Por cliente y proyecto [" & Cuenta(aIdContrato, "TRUE") & "]", "Todas [" & Cuenta(aIdContrato, "TRUE") & "]"}
    End Function

    ''' <summary>
    ''' A record of ej_ficha of its own, with two lines; its id.
    ''' </summary>
    Private Shared Function NuevaFicha() As String
        ' RETURNING hands back the new id as text in the same statement.
        Dim Id As String = CStr(Escalar("INSERT INTO EJ_FICHA (NOMBRE) VALUES ('Librería J28') RETURNING CAST(ID AS varchar(20))"))
        ' Each line uses @p0 twice, so both rows take the same record id.
        Ejecutar("INSERT INTO EJ_FICHALINEA (IDFICHA, CONCEPTO, CANTIDAD, PRECIO) VALUES (@p0, 'Cuadernos', 4, 21), (@p0, 'Lápices', 2, 6.5)", CInt(Id))
        Return Id
    End Function

    Private Shared Sub BorrarFicha(ByVal aId As String)
        Ejecutar("DELETE FROM EJ_FICHA WHERE ID = @p0", CInt(aId))
    End Sub

    Private Shared Sub BorrarRepositorio(ByVal aId As String)
        ' Child items are deleted first and the top-level items after them. Two passes suffice
        ' because the seeded first glances have no more than one level of nesting.
        Ejecutar("DELETE FROM PRIMERVISTAZO_ITEM WHERE IDREPOSITORIO = @p0 AND IDPADRE IS NOT NULL", aId)
        Ejecutar("DELETE FROM PRIMERVISTAZO_ITEM WHERE IDREPOSITORIO = @p0", aId)
        ' Rows of a Gantt plan are deleted before the repository row they belong to.
        Ejecutar("DELETE FROM GANTT_PROYECTO WHERE IDREPOSITORIO = @p0", aId)
        Ejecutar("DELETE FROM REPOSITORIO WHERE ID = @p0", aId)
    End Sub

    ''' <summary>
    ''' A session signed in while the options had the given values (Nothing: off); they are put
    ''' back at once.
    ''' </summary>
    Private Shared Function SesionConOpciones(ByVal ParamArray aOpciones As String()()) As CookieContainer
        ' The current HABILITADO and VALOR of every key are read before anything is changed. Each
        ' key must exist, since Rows(0) is read.
        Dim antes As New List(Of Object())
        For Each o As String() In aOpciones
            Dim c As _Apunte.cComunArea = Com()
            Try
                ' Each read gets its own area, closed in Finally.
                Dim fila As DataTable = c.BaseDatos.Tabla("SELECT HABILITADO, VALOR FROM SYS_OPCION WHERE CLAVE = @p0", o(0))
                antes.Add({o(0), fila.Rows(0)("HABILITADO"), fila.Rows(0)("VALOR")})
            Finally
                c.BaseDatos.Cerrar()
            End Try
        Next
        Try
            For Each o As String() In aOpciones
                ' Nothing turns the option off and COALESCE keeps its stored value; a string turns
                ' it on and stores that string.
                Ejecutar("UPDATE SYS_OPCION SET HABILITADO = @p1, VALOR = COALESCE(@p2, VALOR) WHERE CLAVE = @p0", o(0), o(1) IsNot Nothing, If(CObj(o(1)), DBNull.Value))
            Next
            ' The sign-in happens while the new values are in place; Finally puts the old ones
            ' back before the cookies reach the caller.
            Return Sesion()
        Finally
            ' Restores every option read above, whether the sign-in succeeded or failed.
            For Each a As Object() In antes
                Ejecutar("UPDATE SYS_OPCION SET HABILITADO = @p1, VALOR = @p2 WHERE CLAVE = @p0", a(0), a(1), a(2))
            Next
        End Try
    End Function

    Private Shared Function Respuesta(ByVal aJson As String) As Object
        ' ASMX services answering JSON wrap the result in a "d" property, which this returns as
        ' deserialized objects.
        Dim r As Dictionary(Of String, Object) = CType(New Script.Serialization.JavaScriptSerializer().DeserializeObject(aJson), Dictionary(Of String, Object))
        Return r("d")
    End Function

    Private Shared Function DesplegarPrimerVistazo(ByVal aIdRep As String, ByVal aIdItem As String, ByVal aExpandir As Boolean, ByVal aCookies As CookieContainer) As Object
        ' Boolean.ToString gives "True", so it is lowercased to make valid JSON.
        Return Respuesta(Post("/ws/ajxtool.asmx/DesplegarPrimerVistazoItem", "{""IdRepositorio"":""" & aIdRep & """,""IdItem"":""" & aIdItem & """,""Expandir"":" & aExpandir.ToString().ToLower() & ",""CONFIG_ARBOL_MAXCHAR_LINEA"":100}", True, aCookies))
    End Function

    Private Shared Function DesplegarRepositorio(ByVal aIdItem As String, ByVal aExpandir As Boolean, ByVal aCookies As CookieContainer, Optional ByVal aClave As String = "WFRepositorioForm_2") As Object
        ' The default key names the session of the page of repository 2, the only repository these
        ' calls use.
        Return Respuesta(Post("/ws/ajxtool.asmx/DesplegarRepositorioItem", "{""IdRepositorio"":""2"",""NBPagSession"":""" & aClave & """,""IdItem"":""" & aIdItem & """,""Expandir"":" & aExpandir.ToString().ToLower() & "}", True, aCookies))
    End Function

    Private Shared Function Seleccionar(ByVal aAg As String, ByVal aModo As Integer, ByVal aBusqueda As Integer, ByVal aCookies As CookieContainer) As Object()
        ' The service name is spelled primerVistazoSelecionar as the server exposes it. URLOrigen
        ' tells the service where the list was opened.
        Return CType(Respuesta(Post("/ajxtool.asmx/primerVistazoSelecionar", "{""ag"":""" & aAg & """,""modo"":" & aModo & ",""busqueda"":" & aBusqueda & ",""URLOrigen"":""" & Host & PRIMER_VISTAZO & """}", True, aCookies)), Object())
    End Function

    ''' <summary>
    ''' The address the button aElemento (ED_INFORME) of form aForm (ej_ficha.informe) opens for
    ''' record aId, clicked as the page's script does once the form is shown.
    ''' </summary>
    Private Shared Function AbrirInforme(ByVal aId As String, ByVal aCookies As CookieContainer, Optional ByVal aForm As String = "ej_ficha.informe", Optional ByVal aElemento As String = "ED_INFORME") As String
        ' Opens the form first so that the session holds it before the element's action runs.
        [Get]("/WFFormulario.aspx?form=" & aForm & "&id=" & aId, aCookies)
        Dim s As New Script.Serialization.JavaScriptSerializer()
        ' The element's numeric id is looked up by form name and element name, and is sent as the
        ' trigger.
        Dim elemento As String = CStr(Escalar("SELECT CAST(E.ID AS text) FROM WF_CATALOGELEMENTODISENO E JOIN WF_CATALOGFORMULARIO F ON F.ID = E.IDFORMULARIO WHERE F.NOMBRE = @p0 AND E.NOMBRE = @p1", aForm, aElemento))
        ' @idvsesion follows the form's session key: "WFFormulario_", the form name with dots
        ' replaced by underscores, "_" and the id. With no field or subform values, the action
        ' runs on the stored record.
        Dim datos As New Dictionary(Of String, Object) From {{"Formulario", New Dictionary(Of String, Object) From {
            {"@url", Host & "/WFFormulario.aspx?form=" & aForm & "&id=" & aId}, {"@nbform", aForm}, {"@idvalue", aId}, {"@idvsesion", "WFFormulario_" & aForm.Replace(".", "_") & "_" & aId},
            {"@disparador", elemento}, {"campo", New List(Of Object)}, {"subform", New List(Of Object)}}}}
        ' JSONDatos is itself serialized JSON inside the JSON body, so the data is serialized
        ' twice.
        Dim r As String = CStr(Respuesta(Post("/ajxtool.asmx/EjecutarCalculoAsincronoElemDiseno", s.Serialize(New Dictionary(Of String, Object) From {{"JSONDatos", s.Serialize(datos)}, {"Confirm", False}}), True, aCookies)))
        ' The answer is a JSON string in turn; the first item of "resultado" is the script the
        ' page would run.
        Dim script As String = CStr(CType(CType(s.DeserializeObject(r), Dictionary(Of String, Object))("resultado"), Object())(0))
        ' Takes the first argument of window.open, or an empty string when the script opens
        ' nothing.
        Return Regex.Match(script, "window\.open\('([^']*)'").Groups(1).Value
    End Function

    Private Shared Function LeerPlan(ByVal aIdRep As String) As String
        ' The parameter name idRespositorio is spelled as the service expects it; values are
        ' form-encoded.
        Return Post("/WSGantt.asmx/LeerMiProject", "idRespositorio=" & HttpUtility.UrlEncode(aIdRep), False)
    End Function

    Private Shared Function GuardarPlan(ByVal aIdRep As String, ByVal aJson As String) As String
        ' The plan's JSON and the repository id are URL-encoded as form fields.
        Return Post("/WSGantt.asmx/GuardarMiProject", "json=" & HttpUtility.UrlEncode(aJson) & "&idRespositorio=" & HttpUtility.UrlEncode(aIdRep), False)
    End Function

    ''' <summary>
    ''' A sign-in token (SYS_TOKEN key) from WSPlan_JSON_Login.
    ''' </summary>
    Private Shared Function Token(Optional ByVal aUsuario As String = "admin", Optional ByVal aPassword As String = "admin", Optional ByVal aCookies As CookieContainer = Nothing) As String
        ' The JSON body carries the user and password as parametro1 and parametro2.
        Dim r As String = Post("/WSPlan.asmx/WSPlan_JSON_Login", "{""parametro1"":""" & aUsuario & """,""parametro2"":""" & aPassword & """,""parametro3"":1,""app"":"""",""idioma"":""es""}", True, aCookies)
        ' Returns the hex strValue of the answer, or an empty string when the sign-in answers
        ' none.
        Return Regex.Match(r, """strValue"":""([0-9a-f]+)""").Groups(1).Value
    End Function

    ''' <summary>
    ''' A call of JasperVisualize4Plan with app "" and the identity, then name and value pairs.
    ''' </summary>
    Private Shared Function Jasper(ByVal aMetodo As String, ByVal aIdentidad As String, ByVal ParamArray aArgumentos() As String) As Object
        Dim s As New Script.Serialization.JavaScriptSerializer()
        Dim cuerpo As New Dictionary(Of String, String) From {{"app", ""}, {"identity", aIdentidad}}
        ' The arguments are read in pairs, so their count must be even; a later pair with the same
        ' name replaces the earlier one.
        For i As Integer = 0 To aArgumentos.Length - 1 Step 2
            cuerpo(aArgumentos(i)) = aArgumentos(i + 1)
        Next
        ' Post is called here with only a path and a body, unlike the other service calls.
        Return Respuesta(Post("/JasperVisualize4Plan.asmx/" & aMetodo, s.Serialize(cuerpo)))
    End Function

    ''' <summary>
    ''' The fields a browser posts back from the page aHtml (hidden and text inputs), with aCampos
    ''' ("name=value") over them.
    ''' </summary>
    Private Shared Function CuerpoPostBack(ByVal aHtml As String, ByVal aCampos() As String) As String
        Dim campos As New Dictionary(Of String, String)
        ' Only hidden and text inputs are taken, so buttons and checkboxes are sent only when the
        ' caller names them in aCampos.
        For Each m As Match In Regex.Matches(aHtml, "<input[^>]*>")
            Dim tipo As String = Regex.Match(m.Value, "type=""([^""]*)""").Groups(1).Value
            Dim nombre As Match = Regex.Match(m.Value, "name=""([^""]*)""")
            ' Names and values are HTML-decoded because they come from markup; they are
            ' URL-encoded again when the body is built.
            If nombre.Success AndAlso (tipo = "hidden" OrElse tipo = "text") Then
                ' An input without a value attribute is sent with an empty value.
                campos(HttpUtility.HtmlDecode(nombre.Groups(1).Value)) = HttpUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
            End If
        Next
        ' The caller's fields override page fields of the same name. A field such as
        ' "BtnRefrescar_pImageButton=" adds the button with an empty value, which is how the press
        ' is posted.
        For Each c As String In aCampos
            Dim i As Integer = c.IndexOf("="c)
            ' Splits at the first "=", so the value may itself contain "="; every entry must
            ' contain one.
            campos(c.Substring(0, i)) = c.Substring(i + 1)
        Next
        ' Keys overridden above keep the place where they first appeared.
        Return String.Join("&", campos.Select(Function(p) HttpUtility.UrlEncode(p.Key) & "=" & HttpUtility.UrlEncode(p.Value)))
    End Function

    Private Shared Function PostBack(ByVal aRuta As String, ByVal aHtml As String, ByVal aCookies As CookieContainer, ByVal ParamArray aCampos() As String) As String
        Return Post(aRuta, CuerpoPostBack(aHtml, aCampos), False, aCookies)
    End Function

    Private Shared Function PostBackFichero(ByVal aRuta As String, ByVal aHtml As String, ByVal aCookies As CookieContainer, ByVal ParamArray aCampos() As String) As Fichero
        ' The request is built by hand, as PostBack's Post gives only text and a workbook needs
        ' the bytes and headers.
        Dim req As HttpWebRequest = CType(WebRequest.Create(Host & aRuta), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        req.CookieContainer = aCookies
        ' The body is sent as UTF-8 bytes of the URL-encoded fields.
        Dim datos As Byte() = Text.Encoding.UTF8.GetBytes(CuerpoPostBack(aHtml, aCampos))
        Using s As Stream = req.GetRequestStream()
            s.Write(datos, 0, datos.Length)
        End Using
        ' The body is copied before the response is closed.
        Using r As WebResponse = req.GetResponse(), m As New MemoryStream()
            r.GetResponseStream().CopyTo(m)
            ' A missing Content-Disposition becomes an empty string.
            Return New Fichero With {.Tipo = r.ContentType, .Disposicion = If(r.Headers("Content-Disposition"), String.Empty), .Datos = m.ToArray()}
        End Using
    End Function

    Private Shared Function Libro(ByVal aFichero As Fichero) As IWorkbook
        ' Reads the bytes as an xlsx workbook; an HTML answer would fail to open here.
        Return New XSSFWorkbook(New MemoryStream(aFichero.Datos))
    End Function

    Private Shared Function Celdas(ByVal aFila As IRow) As String()
        ' The invariant culture writes decimals with a point, so 6.5 reads as "6.5" whatever the
        ' machine's culture.
        Dim formato As New DataFormatter(System.Globalization.CultureInfo.InvariantCulture)
        ' Cells lists only the cells that exist, so a row with gaps gives fewer strings than
        ' columns.
        Return aFila.Cells.Select(Function(c) formato.FormatCellValue(c)).ToArray()
    End Function

    ''' <summary>
    ''' A template with a sheet Datos and a sheet Resumen whose B1 is aFormula over Datos.
    ''' </summary>
    Private Shared Function PlantillaDeVentas(Optional ByVal aFormula As String = "SUM(Datos!B2:B10)") As Byte()
        ' The sheet Datos is left empty for the service to fill.
        Dim libro As New XSSFWorkbook()
        libro.CreateSheet("Datos")
        Dim fila As IRow = libro.CreateSheet("Resumen").CreateRow(0)
        fila.CreateCell(0).SetCellValue("Total")
        ' Only the formula is stored; the template service is what works it out.
        fila.CreateCell(1).SetCellFormula(aFormula)
        Using m As New MemoryStream()
            libro.Write(m)
            Return m.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The texts of the nodes of a tree (its titles), in order.
    ''' </summary>
    Private Shared Function TextosDelArbol(ByVal aHtml As String) As String()
        ' Every node title sits after its SeleccionarItem onclick. The text is decoded and trimmed
        ' at its ends only, so inner blanks such as those of a char(n) value survive.
        Return Regex.Matches(aHtml, "onclick='javascript:SeleccionarItem\(this\);' [^>]*>([^<]*)<").Cast(Of Match).
            Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value).Trim()).ToArray()
    End Function

    Private Shared Function NodosDelArbol(ByVal aHtml As String) As String()
        Return Regex.Matches(aHtml, "<li id='([^']*)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function ClaseDelNodo(ByVal aHtml As String, ByVal aClave As String) As String
        ' Regex.Escape lets ids with colons match as written. A node that is not drawn gives an
        ' empty string.
        Return Regex.Match(aHtml, "<li id='" & Regex.Escape(aClave) & "' class='([^']*)'").Groups(1).Value
    End Function

    Private Shared Function Titulo(ByVal aHtml As String) As String
        ' The title is decoded so that the accented text compares as written.
        Return HttpUtility.HtmlDecode(Regex.Match(aHtml, "<h3 class="" PWTitulo "">(.*?)</h3>").Groups(1).Value)
    End Function

    ''' <summary>
    ''' An activity of the sample data (db/070_agenda.sql): other tests add their own to the lists.
    ''' </summary>
    Private Shared Function DeMuestra(ByVal aId As String) As Boolean
        ' The sample activities have ids 1 to 7; anything above comes from other tests.
        Return CInt(aId) <= 7
    End Function

    ''' <summary>
    ''' The ids of the rows of the list of activities, in order: a row whose click opens another
    ''' activity is left out.
    ''' </summary>
    Private Shared Function Filas(ByVal aHtml As String) As String()
        ' \1 requires the row's onclick to select the same id as the row itself. The tempered
        ' "(?!</tr>)" keeps the match inside one row, so a row that opens another activity is not
        ' counted.
        Return Regex.Matches(aHtml, "<tr id=""TRListaActiv([^""]*)""(?:(?!</tr>).)*?primerVistazoSelecionar\(&#39;\1&#39;\)", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' The text of the content column of a repository page.
    ''' </summary>
    Private Shared Function Contenido(ByVal aHtml As String) As String
        ' Reads from the content column to the end of the page; the column must be present, as
        ' IndexOf −1 would make Substring throw.
        Dim i As Integer = aHtml.IndexOf("<div id=""ColumnaContenido""")
        ' Scripts are removed whole before other tags become spaces, so script code never reaches
        ' the text.
        Dim texto As String = Regex.Replace(Regex.Replace(aHtml.Substring(i), "<script.*?</script>", " ", RegexOptions.Singleline), "<[^>]+>", " ")
        ' Runs of whitespace collapse to one space, so the text compares as one line.
        Return Regex.Replace(HttpUtility.HtmlDecode(texto), "\s+", " ").Trim()
    End Function

#End Region

End Class
