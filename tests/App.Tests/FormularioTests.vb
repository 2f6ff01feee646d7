' Drives the web application from outside, the way a browser or a caller of its services would,
' and checks the results both in the pages it answers and in the database. A test usually inserts
' its own ej_ficha rows through Bd, opens a session, and fetches WFFormulario.aspx so that the
' form is held in that session. It then calls ajxtool methods or posts the page back with the same
' cookies, and deletes its rows in a Finally block. The Helpers region rebuilds what the page's
' scripts send: browser-style postbacks (Campos, PostBack), the calculation JSON (FormJson) and
' the JSON wrappers of the ajax and WSagenda calls. Browser tests use Navegador and wait on its
' scripts through N.Esperar.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' Forms: the form page WFFormulario.aspx (shown from its definition for a record, edited and
''' saved on its postback) and the ajax methods of ajxtool that the page's scripts call on the same
''' session (tabs, combos, autocompletes, selections, calculations, buttons, rules, the code
''' editor's help, the step debugger); the form as a service (WSagenda). Each test makes the
''' records it changes (in the sample tables EJ_FICHA and EJ_FICHALINEA) and removes them.
''' </summary>
Public Class FormularioTests

    ''' <summary>
    ''' Form names as the server knows them; FormJson and the sesion keys turn the dot into an
    ''' underscore, e.g. ej_ficha.ficha becomes WFFormulario_ej_ficha_ficha_&lt;id&gt;.
    ''' </summary>
    Private Const FICHA As String = "ej_ficha.ficha"
    Private Const CALCULOS As String = "ej_ficha.calculos"

#Region "J14 Form page"

    ''' <summary>
    ''' Reads the page in the user's culture: 2.5 is shown as "2,50", and the posted "1.500" is
    ''' stored as 1500, the dot being a thousands separator.
    ''' </summary>
    <Fact>
    Public Sub J14_the_page_shows_a_record_and_saves_what_its_postback_changes()
        ' The row is made with 3 units and price 2.5 so that the shown price and the untouched
        ' price after the save can both be checked.
        Dim id As String = NuevaFicha("Ficha J14", 3, 2.5D)
        Try
            ' descripcion is set only in the database and is not among the posted changes, so its
            ' value after the save shows that the textarea value sent back by Campos came through
            ' unchanged.
            Bd.Ejecutar("UPDATE ej_ficha SET descripcion = @p0 WHERE id = @p1", "Proveedor de la J14.", CInt(id))
            ' Each GET or postback on a form must share this cookie container, because the page
            ' keeps the form for the record in that session.
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & FICHA & "&id=" & id
            Dim html As String = [Get](ruta, c)
            Assert.Equal("Ficha J14", Campo(html, "TXT_ej_ficha_ficha__nombre"))
            Assert.Equal("2,50", Campo(html, "TXT_ej_ficha_ficha__precio"))

            ' The long text goes back as the browser sends it (a textarea's value), untouched.
            PostBack(ruta, html, New Dictionary(Of String, String) From {
                     {"TXT_ej_ficha_ficha__nombre", "Ficha J14 guardada"}, {"TXT_ej_ficha_ficha__unidades", "1.500"},
                     {"TXT_ej_ficha_ficha__telefono", "600123123"}, {"WFFormulario_Tocado", "1"}},
                     "FORM_ButtonGuardarFormej_ficha_ficha0", c)

            ' After the save, columns that were not posted (descripcion, precio) must still hold
            ' their old values alongside the changed ones.
            Dim fila As DataRow = Bd.Tabla("SELECT nombre, unidades, telefono, descripcion, precio FROM ej_ficha WHERE id = @p0", CInt(id)).Rows(0)
            Assert.Equal("Ficha J14 guardada", fila("nombre"))
            Assert.Equal(1500, CInt(fila("unidades")))
            Assert.Equal("600123123", fila("telefono"))
            Assert.Equal("Proveedor de la J14.", fila("descripcion"))
            Assert.Equal(2.5D, CDec(fila("precio")))

            ' A date, date and time or time that is no such value is marked with the error class.
            html = PostBack(ruta, [Get](ruta, c), New Dictionary(Of String, String) From {
                     {"DATTXT_ej_ficha_ficha__fecha", "32/13/2024"}, {"DATTXT_ej_ficha_ficha__fechahora", "32/13/2024"},
                     {"DATTXT_ej_ficha_ficha__hora", "99:99"}, {"WFFormulario_Tocado", "1"}},
                     "FORM_ButtonGuardarFormej_ficha_ficha0", c)
            ' Each of the three date controls must keep its name and also carry the PWTextBoxError
            ' class in its rendered input tag.
            For Each nombre As String In {"fecha", "fechahora", "hora"}
                Assert.Matches("<input name=""DATTXT_ej_ficha_ficha__" & nombre & """[^>]*class=""[^""]* PWTextBoxError ", html)
            Next

            ' With the option of capitals, a text is saved in capitals and a password as typed.
            Bd.Ejecutar("INSERT INTO sys_opcion (clave, habilitado) VALUES ('FORMATO_TEXTO_MAYUSCULAS', true)")
            Try
                ' A new session is opened after the option row is in place, so this postback runs
                ' against a page fetched while the option exists.
                c = Sesion()
                PostBack(ruta, [Get](ruta, c), New Dictionary(Of String, String) From {
                         {"TXT_ej_ficha_ficha__nombre", "Ficha j14"}, {"TXT_ej_ficha_ficha__clave", "Secreto1"}, {"WFFormulario_Tocado", "1"}},
                         "FORM_ButtonGuardarFormej_ficha_ficha0", c)
            Finally
                Bd.Ejecutar("DELETE FROM sys_opcion WHERE clave = 'FORMATO_TEXTO_MAYUSCULAS'")
            End Try
            ' nombre and clave are joined into one value so that a single query checks both:
            ' "Ficha j14" is saved uppercased, while the password keeps its case.
            Assert.Equal("FICHA J14|Secreto1", Bd.Escalar("SELECT nombre || '|' || clave FROM ej_ficha WHERE id = @p0", CInt(id)))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_an_image_field_shows_the_picture_stored_for_the_record()
        ' The record needs no units or price; only its foto column and the stored file matter
        ' here.
        Dim id As String = NuevaFicha("Ficha J14 imagen")
        ' The picture bytes that are stored in wf_archivocampo and later compared with the bytes
        ' downloaded from the page's src.
        Dim png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC")
        Try
            ' The file name in ej_ficha.foto and the nombre of the wf_archivocampo row are both
            ' 'punto.png', and the row is keyed by table, column and record id.
            Bd.Ejecutar("UPDATE ej_ficha SET foto = 'punto.png' WHERE id = @p0", CInt(id))
            ' The row's tamano is png.Length, so the stored size matches the content exactly.
            Bd.Ejecutar("INSERT INTO wf_archivocampo (tabla, columna, idregistro, nombre, tamano, contenido) VALUES ('ej_ficha', 'foto', @p0, 'punto.png', @p1, @p2)", id, png.Length, png)
            Dim html As String = [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=" & id, Sesion())
            Dim img As String = Regex.Match(html, "<img id=""CTRLIMAGEN_ej_ficha_ficha__foto""[^>]*>").Value
            ' The group stops at a quote or a question mark, so any query string after the path is
            ' left out, and the leading "./" is dropped before Host is prefixed.
            Dim src As String = Regex.Match(img, " src=""\./([^""?]+)").Groups(1).Value
            Assert.StartsWith("TmpFiles/", src)
            ' The picture is sized to its box: the file was opened where it was written.
            Assert.Contains("width:", img)
            Using cliente As New WebClient()
                ' The temporary file is fetched with no session cookies at all, and its bytes must
                ' equal the stored ones exactly.
                Assert.Equal(png, cliente.DownloadData(Host & "/" & src))
            End Using
        Finally
            ' The file row is removed before the record, and by the same three keys it was
            ' inserted with.
            Bd.Ejecutar("DELETE FROM wf_archivocampo WHERE tabla = 'ej_ficha' AND columna = 'foto' AND idregistro = @p0", id)
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_a_new_record_is_inserted_by_the_page_without_an_id()
        Dim c As CookieContainer = Sesion()
        ' No id in the query string, so the save inserts a new row instead of updating one.
        Dim ruta As String = "/WFFormulario.aspx?form=" & FICHA
        Try
            PostBack(ruta, [Get](ruta, c), New Dictionary(Of String, String) From {
                     {"TXT_ej_ficha_ficha__nombre", "Alta J14"}, {"TXT_ej_ficha_ficha__precio", "1.234,5"}, {"WFFormulario_Tocado", "1"}},
                     "FORM_ButtonGuardarFormej_ficha_ficha0", c)
            ' The new row has no known id, so it is found, and in Finally deleted, by its unique
            ' name; the delete runs even when an assert fails.
            Dim fila As DataRow = Bd.Tabla("SELECT precio, activo FROM ej_ficha WHERE nombre = 'Alta J14'").Rows(0)
            ' "1.234,5" in the user's culture, with a dot for thousands and a comma for decimals,
            ' is stored as 1234.5.
            Assert.Equal(1234.5D, CDec(fila("precio")))
            ' activo was never posted, so the value read here is the one the insert left, false.
            Assert.False(CBool(fila("activo")))
        Finally
            Bd.Ejecutar("DELETE FROM ej_ficha WHERE nombre = 'Alta J14'")
        End Try
    End Sub

    <Fact>
    Public Sub J14_in_a_browser_the_page_has_its_libraries_and_a_tab_click_reaches_the_server()
        Dim id As String = NuevaFicha("Ficha J14 navegador")
        Try
            Using N As New Navegador()
                N.Abrir("/WFFormulario.aspx?form=" & FICHA & "&id=" & id)
                ' The !! turns the chained check into a boolean: jQuery UI, the modal and tooltip
                ' plug-ins and the page's tab function FORM_AJAXChanGeTaB must all be loaded.
                Assert.True(CBool(N.Script("return !!($.ui && $.fn.modal && $.fn.tooltip && window.FORM_AJAXChanGeTaB);")))
                ' The tabs are a bar, not a list.
                Assert.Equal("left", N.Script("return $('#TablaTabsFormulario_0_ej_ficha_ficha .nav-tabs > li').css('float');"))
                ' The link text is the caption of the tab; clicking it must show tab 2's inner div
                ' by setting its display to block.
                N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Listas")).Click()
                Assert.Equal("block", N.Script("return document.getElementById('INNDERDIVTAB_ej_ficha_ficha_TB_2').style.display;"))
                ' The server keeps it: the next visit opens that tab.
                Assert.True(N.Esperar(Function() TabVisible([Get]("/WFFormulario.aspx?form=" & FICHA & "&id=" & id, N.Cookies)) = 2))
            End Using
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_ChanGeTaB_keeps_the_tab_the_user_opened_for_the_next_visit()
        Dim id As String = NuevaFicha("Ficha J14 pestañas")
        Try
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & FICHA & "&id=" & id
            ' A record with no stored tab opens on tab 0.
            Assert.Equal(0, TabVisible([Get](ruta, c)))
            ' NbF is the form name with underscores, RidF the record id, and Value the tab index
            ' to keep.
            Ajax("ChanGeTaB", New With {.NbF = "ej_ficha_ficha", .RidF = id, .Value = 2}, c)
            Dim html As String = [Get](ruta, c)
            Assert.Equal(2, TabVisible(html))
            ' A postback from it (Save) carries it in the hidden field, as the tab's click writes it.
            Assert.Equal(2, TabVisible(PostBack(ruta, html, New Dictionary(Of String, String) From {{"FORM_HiddenINFO_TabVisibleej_ficha_ficha", "2"}}, "FORM_ButtonGuardarFormej_ficha_ficha2", c)))
            ' Opened for another record, the tab is not this record's.
            Ajax("ChanGeTaB", New With {.NbF = "ej_ficha_ficha", .RidF = "1", .Value = 3}, c)
            ' Once a tab has been stored for record 1 in the same session, this record's page
            ' opens on tab 0 again.
            Assert.Equal(0, TabVisible([Get](ruta, c)))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_in_a_browser_towns_follow_the_province_and_dates_autocompletes_and_the_HTML_editor_work()
        Dim id As String = NuevaFicha("Ficha J14 campos")
        Try
            ' Seeds a province, a town code, a full account number in ccc and a localidad, which
            ' the steps below then read back through the browser.
            Bd.Ejecutar("UPDATE ej_ficha SET provincia = '28', municipio = '28079', ccc = '20800001181100000000', localidad = 'Villanueva de la J14' WHERE id = @p0", CInt(id))
            Using N As New Navegador()
                N.Abrir("/WFFormulario.aspx?form=" & FICHA & "&id=" & id)
                ' A key that types nothing (Ctrl+A) leaves the cursor in a full account box.
                N.Driver.FindElement(OpenQA.Selenium.By.Id("TXTBANCO_ej_ficha_ficha__ccc")).SendKeys(OpenQA.Selenium.Keys.Control & "a")
                ' The pause lets any handler fired by the key press finish before the focused
                ' element is read.
                Threading.Thread.Sleep(300)
                Assert.Equal("TXTBANCO_ej_ficha_ficha__ccc", N.Script("return document.activeElement.id;"))
                Dim localidad = N.Driver.FindElement(OpenQA.Selenium.By.Id("TXT_ej_ficha_ficha__localidad"))
                localidad.Clear()
                ' A prefix of the seeded localidad, so the autocomplete's only suggestion must be
                ' the full value.
                localidad.SendKeys("Villanueva de la J")
                Assert.True(N.Esperar(Function() CStr(N.Script("return $('ul.ui-autocomplete:visible li').text();")) = "Villanueva de la J14"))
                N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Listas")).Click()
                ' The edit icon is clicked through jQuery; the employee's text box it reveals is
                ' then typed into.
                N.Script("$('#IMGBTOEDIT_ej_ficha_ficha__responsable').click();")
                N.Driver.FindElement(OpenQA.Selenium.By.Id("TXTEDIT_ej_ficha_ficha__responsable")).SendKeys("ana")
                Assert.True(N.Esperar(Function() CStr(N.Script("return $('ul.ui-autocomplete:visible li').text();")) = "Ana García López"))
                ' The suggestion element comes back from the script as a WebElement and is clicked
                ' like a real user would, which must fill the visible responsable box.
                CType(N.Script("return $('ul.ui-autocomplete:visible li')[0];"), OpenQA.Selenium.IWebElement).Click()
                Assert.True(N.Esperar(Function() CStr(N.Script("return $('#TXT_ej_ficha_ficha__responsable').val();")) = "Ana García López"))
                ' Opens the province combo that municipio depends on and picks province 08; the
                ' child list must then hold only that province's towns, and the hidden value of
                ' municipio must be cleared.
                N.Script("$('#DROPDTXTDDTGL_ej_ficha_ficha__municipio_PadreDe_municipio').click(); $('#LI_ej_ficha_ficha__municipio_PadreDe_municipio_08 a').click();")
                Assert.True(N.Esperar(Function() CStr(N.Script("return $('#DROPD_ej_ficha_ficha__municipio li').map(function () { return $(this).attr('value'); }).get().join();")) = "08019,08101,08279"))
                Assert.Equal("", N.Script("return $('#DROPDHID_ej_ficha_ficha__municipio').val();"))

                N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Números y fechas")).Click()
                ' The date field's calendar opens from the trigger button that the datepicker puts
                ' right after the input.
                N.Script("$('#DATTXT_ej_ficha_ficha__fecha').next('.ui-datepicker-trigger').click();")
                Assert.True(N.Esperar(Function() CBool(N.Script("return $('#ui-datepicker-div').is(':visible');"))))
                ' The HTML editor keeps to its field's height, over none of the fields under it.
                N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Documentos")).Click()
                ' The editor is checked only once the Documentos tab is shown; exactly one editor
                ' must be visible, and its outer height must equal the height of the notas field's
                ' container.
                Assert.True(N.Esperar(Function() CBool(N.Script("var e = $('.tox-tinymce:visible'); return e.length == 1 && e.outerHeight() == $('#CONT_ej_ficha_ficha__notas').height();"))))
                ' No function or plug-in that the field controls call is missing.
                Assert.Empty(N.Errores().Where(Function(e) Regex.IsMatch(e, "\b(" & FUNCIONES_CAMPOS & ") is not (defined|a function)")))
            End Using
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_a_dependent_combo_lists_the_options_of_its_parent_only()
        Dim id As String = NuevaFicha("Ficha J14 combos")
        Try
            Bd.Ejecutar("UPDATE ej_ficha SET provincia = '28', municipio = '28079' WHERE id = @p0", CInt(id))
            Dim c As CookieContainer = Sesion()
            Dim html As String = [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=" & id, c)
            ' Collects the town codes rendered as LI items of the municipio combo for the seeded
            ' province 28.
            Dim municipios = Regex.Matches(html, "id=""LI_ej_ficha_ficha__municipio_(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
            Assert.Equal({"28005", "28065", "28079"}, municipios.OrderBy(Function(m) m).ToArray())

            ' The same session key that the page registers for this form and record, which the
            ' combo methods need to find the form.
            Dim sesionForm As String = "WFFormulario_ej_ficha_ficha_" & id
            ' The dropdown variant answers the child's new LI items as an array of HTML strings
            ' for the new parent value; joining them lets one Contains check look across all of
            ' them.
            Dim lis As Object() = CType(Ajax("CargaListaComboHijoDD", New With {.nbform = FICHA, .nbcampoHijo = "municipio", .IdValue = id, .idvsesion = sesionForm, .ValueNuevoDelPadre = "08", .ValueActualDelHijo = ""}, c), Object())
            Assert.Contains("data-value=""08101""", String.Concat(lis))
            Assert.DoesNotContain("28079", String.Concat(lis))

            ' The other variant answers a JSON string whose resultado is itself a JSON array of
            ' items with a value, so it is parsed twice.
            Dim r = Json(CStr(Ajax("CargaListaComboHijo", New With {.IdVsesion = sesionForm, .NbForm = FICHA, .IdValueForm = id, .PCampo = "provincia", .Value = "46"}, c)))
            Assert.Equal("", r("mensajeError"))
            ' Json(…, True) is used because resultado is an array and not an object; each item's
            ' value is then read from its dictionary.
            Dim valores = CType(Json(CStr(r("resultado")), True), Object()).Select(Function(o) CStr(CType(o, Dictionary(Of String, Object))("value"))).ToList()
            Assert.Equal({"46102", "46220", "46250"}, valores.OrderBy(Function(v) v).ToArray())
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_a_tree_combo_keeps_the_node_the_user_opened_on_the_postback()
        Dim id As String = NuevaFicha("Ficha J14 árbol")
        Try
            ' Catalog 102 is switched to tree view and item V is given the parent R, so R is shown
            ' as a node that can be opened; Finally undoes both changes.
            Bd.Ejecutar("UPDATE wf_catalogtipodatos SET vistaenarbol = true WHERE id = 102")
            Bd.Ejecutar("UPDATE wf_catalogtipodatositem SET clavepadre = 'R' WHERE idtipodatos = 102 AND clave = 'V'")
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & FICHA & "&id=" & id
            Dim html As String = [Get](ruta, c)
            ' Before any action, the node is rendered with the closed class.
            Assert.Matches("id=""LI_ej_ficha_ficha__color_R""[^>]*PWArbolCerrado", html)
            ' Opening the node is told to the server only through the ajax call, without a
            ' postback; the postback that follows must then render it with the open class.
            Ajax("DesplegarDropDownItem", New With {.nbform = FICHA, .nbcampo = "color", .IdValue = id, .idvsesion = "WFFormulario_ej_ficha_ficha_" & id, .Nodeid = "R", .Value = True}, c)
            html = PostBack(ruta, html, New Dictionary(Of String, String), "FORM_ButtonGuardarFormej_ficha_ficha0", c)
            Assert.Matches("id=""LI_ej_ficha_ficha__color_R""[^>]*PWArbolAbierto", html)
        Finally
            Bd.Ejecutar("UPDATE wf_catalogtipodatositem SET clavepadre = NULL WHERE idtipodatos = 102 AND clave = 'V'")
            Bd.Ejecutar("UPDATE wf_catalogtipodatos SET vistaenarbol = false WHERE id = 102")
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_autocompletes_suggest_the_values_a_field_takes()
        Dim id As String = NuevaFicha("Ficha J14 sugerencias")
        Try
            Bd.Ejecutar("UPDATE ej_ficha SET localidad = 'Villanueva de la J14' WHERE id = @p0", CInt(id))
            Dim c As CookieContainer = Sesion()
            ' The GET is made only for its side effect, which puts the form in the session that
            ' the autocomplete calls below use.
            [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=" & id, c)
            ' The query is in lower case, and the suggestion still carries the stored casing, so
            ' the match ignores case.
            Dim p = New With {.query = "villanueva de la j", .nbForm = FICHA, .IdValue = id, .IdVsesion = "WFFormulario_ej_ficha_ficha_" & id, .nbcampo = "localidad"}
            Assert.Contains("""value"":""Villanueva de la J14""", CStr(Ajax("autocompleteUiText", p, c)))
            ' A list field's autocomplete answers its catalog items with label and value; the
            ' whole JSON is compared, so its field order and flags are part of the check.
            Assert.Equal("[{""label"":""Verde"",""value"":""V"",""active"":true,""exist"":false}]", CStr(Ajax("autocompleteUiListDD", New With {.query = "ver", .nbForm = FICHA, .IdValue = id, .IdVsesion = p.IdVsesion, .nbcampo = "color"}, c)))
            ' Employees: the active ones whose name holds the text (Marta's contract has ended).
            Dim empleados As String = CStr(Ajax("autocompleteUiList", New With {.query = "ar", .nbForm = FICHA, .IdValue = id, .IdVsesion = p.IdVsesion, .nbcampo = "responsable"}, c))
            Assert.Contains("""label"":""Ana García López"",""value"":""2""", empleados)
            Assert.Contains("""value"":""3""", empleados)
            Assert.DoesNotContain("Marta", empleados)
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_an_employee_chosen_in_the_autocomplete_is_saved_and_an_unknown_one_refused()
        Dim id As String = NuevaFicha("Ficha J14 responsable")
        Try
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & FICHA & "&id=" & id
            Dim html As String = [Get](ruta, c)
            ' An employee id with no matching employee must be refused with the error text that
            ' the assert checks.
            Dim p = New With {.value = "99", .Name = "Nadie", .nbForm = FICHA, .IdValue = id, .IdVsesion = "WFFormulario_ej_ficha_ficha_" & id, .nbcampo = "responsable"}
            Assert.Equal("Usuario o password incorrecto", CStr(Ajax("autocompleteUiSelected", p, c)))
            ' The anonymous type reuses nbForm, IdValue, IdVsesion and nbcampo from p by their
            ' inferred names, and changes only value and Name.
            Assert.Equal("", CStr(Ajax("autocompleteUiSelected", New With {.value = "2", .Name = "Ana García López", p.nbForm, p.IdValue, p.IdVsesion, p.nbcampo}, c)))
            ' The chosen employee reaches the saved record through the hidden HIDDCONTRATO field
            ' of the postback, not through the autocomplete call.
            PostBack(ruta, html, New Dictionary(Of String, String) From {{"HIDDCONTRATO_ej_ficha_ficha__responsable", "2"}, {"WFFormulario_Tocado", "1"}}, "FORM_ButtonGuardarFormej_ficha_ficha0", c)
            Assert.Equal("2", Bd.Escalar("SELECT responsable FROM ej_ficha WHERE id = @p0", CInt(id)))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_GetTableColumnsList_lists_tables_columns_fields_and_forms()
        Dim c As CookieContainer = Sesion()
        ' Record 1 is only read, to put the form in the session; nothing is changed.
        [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=1", c)
        Dim s As String = "WFFormulario_ej_ficha_ficha_1"
        ' type selects what is listed: T tables matching pattern, C columns of nbtabla with their
        ' type, F form fields of nbtabla with their form, R forms.
        Assert.Contains("""value"":""ej_fichalinea""", CStr(Ajax("GetTableColumnsList", New With {.idvsesion = s, .type = "T", .pattern = "ej_ficha", .nbtabla = ""}, c)))
        Assert.Contains("""label"":""precio [numeric]", CStr(Ajax("GetTableColumnsList", New With {.idvsesion = s, .type = "C", .pattern = "", .nbtabla = "ej_ficha"}, c)))
        Assert.Contains("""label"":""municipio [Municipio]  ej_ficha.ficha""", CStr(Ajax("GetTableColumnsList", New With {.idvsesion = s, .type = "F", .pattern = "", .nbtabla = "ej_ficha"}, c)))
        Assert.Contains("""value"":""ej_ficha.calculos""", CStr(Ajax("GetTableColumnsList", New With {.idvsesion = s, .type = "R", .pattern = "", .nbtabla = ""}, c)))
        ' Without the page's form in the session there is no list.
        Assert.Null(Ajax("GetTableColumnsList", New With {.idvsesion = "WFFormulario_otro", .type = "T", .pattern = "", .nbtabla = ""}, c))
    End Sub

    <Fact>
    Public Sub J14_SeleccionaEnBD_keeps_at_once_the_row_picked_in_a_subform()
        ' One unit is enough; the lines and their selection are what is tested.
        Dim id As String = NuevaFicha("Ficha J14 selección", 1)
        Try
            Dim linea1 As String = NuevaLinea(id, "Grapas")
            Dim linea2 As String = NuevaLinea(id, "Clips")
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id
            ' Maps each line id to the key its selection box passes, as read from the page of the
            ' calculos form.
            Dim claves As Dictionary(Of String, String) = ClavesDeSeleccion([Get](ruta, c))

            ' An empty answer means the selection was written; the line's seleccionada column is
            ' true at once, while the other line keeps false.
            Assert.Equal("", CStr(Ajax("SeleccionaEnBD", New With {.ClaveInsercion = claves(linea2), .Value = True}, c)))
            Assert.True(CBool(Bd.Escalar("SELECT seleccionada FROM ej_fichalinea WHERE id = @p0", CInt(linea2))))
            Assert.False(CBool(Bd.Escalar("SELECT seleccionada FROM ej_fichalinea WHERE id = @p0", CInt(linea1))))
            ' A fresh GET must render the picked line's box as checked.
            Assert.Matches("<input[^>]*CHKSELEC\w*_" & linea2 & """[^>]*checked=""checked""", [Get](ruta, c))

            ' Sending Value False clears the stored flag in the same way.
            Ajax("SeleccionaEnBD", New With {.ClaveInsercion = claves(linea2), .Value = False}, c)
            Assert.False(CBool(Bd.Escalar("SELECT seleccionada FROM ej_fichalinea WHERE id = @p0", CInt(linea2))))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J14_the_form_put_in_the_session_is_the_one_the_designer_opens()
        Dim c As CookieContainer = Sesion()
        ' The form page offers admin its "design this form" buttons; it is not drawn as in design.
        Dim html As String = [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=1", c)
        ' The design button carries the form's name in data-nbform, and the page must not be
        ' rendered in design mode.
        Assert.Matches("<span id=""DisthisForm_\w+"" data-nbform=""ej_ficha.ficha"" class="" PWDiseniar form ", html)
        Assert.DoesNotContain("PWDISENO", html)
        Dim s As String = "WFFormulario_ej_ficha_ficha_1"
        ' Both calls must find the form registered under the page's session key;
        ' FormularioDelDisenador then reads back which form the designer page would open.
        Assert.True(CBool(Ajax("CargarFormularioSession", New With {.idvsesion = s}, c)))
        Assert.Equal(FICHA, FormularioDelDisenador(c))
        Assert.True(CBool(Ajax("SetFormToLoad", New With {.idvsesion = s, .value = CALCULOS}, c)))
        Assert.Equal(CALCULOS, FormularioDelDisenador(c))
        ' A form that does not exist is not put (the page can't ask whether to make it).
        Assert.False(CBool(Ajax("SetFormToLoad", New With {.idvsesion = s, .value = "ej_ficha.noexiste"}, c)))
        ' An unknown session key makes CargarFormularioSession answer False.
        Assert.False(CBool(Ajax("CargarFormularioSession", New With {.idvsesion = "WFFormulario_otro"}, c)))
        ' Stores a value and then reads it with the same valor; both calls must answer True.
        Assert.True(CBool(Ajax("SetStrParametro", New With {.value = "x"}, c)))
        Assert.True(CBool(Ajax("CargarParametroUnSoloUso", New With {.valor = "x"}, c)))
    End Sub

    <Fact>
    Public Sub J14_show_timezoneList_gives_the_time_in_the_zones_of_the_others()
        Dim c As CookieContainer = Sesion()
        ' The administrator is in Madrid; Luis, in the Canary Islands, an hour behind.
        Assert.StartsWith("08:30 ", CStr(Ajax("show_timezoneList", New With {.dt = "01/03/2024", .hr = "09:30", .s = False}, c)))
        Assert.StartsWith("08:30:15 ", CStr(Ajax("show_timezoneList", New With {.dt = "01/03/2024", .hr = "09:30:15", .s = True}, c)))
        ' Another day there: the date too.
        Assert.StartsWith("29/02/2024 23:30 ", CStr(Ajax("show_timezoneList", New With {.dt = "01/03/2024", .hr = "00:30", .s = False}, c)))
    End Sub

#End Region

#Region "J15 Calculations and rules"

    <Fact>
    Public Sub J15_a_change_calculates_the_fields_that_read_it_from_the_values_as_the_page_shows_them()
        ' 12 units at 3.5 give the stored importe of 42 that the page shows as "42,00".
        Dim id As String = NuevaFicha("Ficha J15 cálculo", 12, 3.5D)
        Try
            Dim c As CookieContainer = Sesion()
            ' Without the page's form in the session there is nothing to calculate on.
            Assert.Contains("end session", CStr(Json(CStr(Ajax("EjecutarCalculoAsincrono", New With {.JSONDatos = FormJson(CALCULOS, id, "unidades", Nothing)}, c)))("mensajeError")))

            ' Shown, as the user's other numbers are, in the user's culture (decimal comma).
            Assert.Equal("42,00", Campo([Get]("/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id, c), "TXT_ej_ficha_calculos__importe"))
            ' Values go in as the page shows them: "12,50" uses a decimal comma, and importe is
            ' sent empty, being the result.
            Dim campos As New Dictionary(Of String, String) From {{"nombre", "Ficha J15 cálculo"}, {"unidades", "300"}, {"precio", "12,50"}, {"importe", ""}}
            ' "unidades" is the firing field, so only the fields whose calculation reads it are
            ' recomputed and returned as scripts in resultado.
            Dim r = Json(CStr(Ajax("EjecutarCalculoAsincrono", New With {.JSONDatos = FormJson(CALCULOS, id, "unidades", campos)}, c)))
            Assert.Equal("", r("mensajeError"))
            Dim scripts As String = String.Join(vbLf, CType(r("resultado"), Object()))
            ' importe (SQL) = 300 x 12,50, and iva (JScript) from importe in turn: as the fields show them on load.
            Assert.Matches("ej_ficha_calculos__importe.*\.val\('3\.750,00'\)", scripts)
            Assert.Matches("ej_ficha_calculos__iva.*\.val\('787,50'\)", scripts)
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J15_in_a_browser_a_change_shows_its_calculation_and_a_subform_row_is_picked_and_deleted()
        ' 2 units at 1.5; changing units to 4 in the browser must give 4 × 1.5 = 6 in importe.
        Dim id As String = NuevaFicha("Ficha J15 navegador", 2, 1.5D)
        Try
            Dim linea As String = NuevaLinea(id, "Grapas")
            Dim otra As String = NuevaLinea(id, "Clips")
            Using N As New Navegador()
                N.Abrir("/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id)
                Dim unidades As OpenQA.Selenium.IWebElement = N.Driver.FindElement(OpenQA.Selenium.By.Id("TXT_ej_ficha_calculos__unidades"))
                unidades.Clear()
                ' Tab leaves the field, which makes the page run the calculation for it; the
                ' pattern accepts either "6,0" or "6,00".
                unidades.SendKeys("4" & OpenQA.Selenium.Keys.Tab)
                Assert.True(N.Esperar(Function() Regex.IsMatch(CStr(N.Script("return $('#TXT_ej_ficha_calculos__importe').val();")), "^6,00?$")))

                N.Abrir("/WFFormulario.aspx?form=" & FICHA & "&id=" & id)
                ' Deleted, once confirmed, without a postback.
                N.Script("$('img[id^=CAMPOFORM_BTELIMINARDESDETAB_][id$=_" & otra & "]').click();")
                N.Driver.SwitchTo().Alert().Accept()
                Assert.True(N.Esperar(Function() CLng(N.Script("return $('img[id^=CAMPOFORM_BTELIMINARDESDETAB_][id$=_" & otra & "]').length;")) = 0))
                ' The line is gone from the table as well as from the page.
                Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM ej_fichalinea WHERE id = @p0", CInt(otra))))
                ' Picked: the row's form opens with its values.
                N.Script("$('tr[id^=CAMPOFORM_TR_]').filter(function () { return this.getAttribute('onclick').indexOf(""'" & linea & "'"") > 0; }).click();")
                Assert.True(N.Esperar(Function() CStr(N.Script("var e = document.querySelector('input[id$=__ej_fichalinea_linea__concepto]'); return e ? e.value : '';")) = "Grapas"))
            End Using
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J15_a_button_answers_its_actions_as_script()
        Dim id As String = NuevaFicha("Ficha J15 botones")
        Try
            Dim c As CookieContainer = Sesion()
            [Get]("/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id, c)
            ' Field values as the page would post them; importe uses the decimal comma, and web is
            ' the address that ED_URL opens.
            Dim campos As New Dictionary(Of String, String) From {{"nombre", "Ficha J15 botones"}, {"unidades", "2"}, {"precio", "3"}, {"importe", "6,00"}, {"web", "https://j15.example"}}
            ' Each element answers the script its OnClick builds; in the info text the amount is
            ' written "6.00", with a point, unlike the field.
            Assert.Equal("showInfo('Importe de Ficha J15 botones: 6.00','');", Boton("ED_INFO", id, campos, c))
            ' The open action builds the full form URL: target form, record, identif, and the
            ' readonly, cab and noredim flags.
            Assert.Equal("location.href='./WFFormulario.aspx?form=ej_ficha.ficha&id=" & id & "&identif=ej_ficha_ficha__" & id & "&readonly=0&cab=1&noredim=1';", Boton("ED_ABRIR", id, campos, c))
            Assert.Equal("window.open('https://j15.example','_blank','');", Boton("ED_URL", id, campos, c))
            Assert.Contains("WFCampoForm2Excel.aspx?form=ej_ficha.ficha&cform=lineas&id=" & id, Boton("ED_EXCEL", id, campos, c))
            ' The generic button of a design element is the same call.
            Dim g = Json(CStr(Ajax("EjecutarCalculoAsincronoGenericButton", New With {.JSONDatos = FormJson(CALCULOS, id, IdElemento("ED_INFO"), campos), .Confirm = False, .type = "ed"}, c)))
            Assert.Equal("showInfo('Importe de Ficha J15 botones: 6.00','');", CType(g("resultado"), Object())(0))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J15_a_button_whose_actions_need_the_page_runs_them_on_its_postback_after_validating()
        Dim id As String = NuevaFicha("Ficha J15 guardar", 4, 2.5D)
        Try
            Dim c As CookieContainer = Sesion()
            Dim ruta As String = "/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id
            Dim html As String = [Get](ruta, c)
            ' Refused by its validation: no actions.
            Dim r = Json(CStr(Ajax("EjecutarCalculoAsincronoElemDiseno", New With {.JSONDatos = FormJson(CALCULOS, id, IdElemento("ED_GUARDAR"), New Dictionary(Of String, String) From {{"unidades", "2.000"}, {"precio", "2,50"}}), .Confirm = False}, c)))
            Assert.Equal("Demasiadas unidades", r("mensajeError"))

            ' "Como Guardar importe" runs ED_GUARDAR's OnClick: SetValor and RefreshForm, on the postback.
            r = Json(CStr(Ajax("EjecutarCalculoAsincronoElemDiseno", New With {.JSONDatos = FormJson(CALCULOS, id, IdElemento("ED_OTRO"), New Dictionary(Of String, String) From {{"unidades", "4"}, {"precio", "2,50"}}), .Confirm = False}, c)))
            Assert.True(CBool(r("Refresh")))
            Assert.Equal(" $('#BTN_EjecutarResultado_ej_ficha_calculos').click();", CType(r("resultado"), Object())(0))
            ' That hidden button is a plain button, so aImagen False posts its name with an empty
            ' value instead of click coordinates; the actions then run and save importe = 4 × 2,50
            ' = 10.
            PostBack(ruta, html, New Dictionary(Of String, String), "BTN_EjecutarResultado_ej_ficha_calculos", c, False)
            Assert.Equal(10D, CDec(Bd.Escalar("SELECT importe FROM ej_ficha WHERE id = @p0", CInt(id))))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J15_a_row_of_a_subform_is_opened_and_deleted_without_a_postback()
        Dim id As String = NuevaFicha("Ficha J15 líneas")
        ' A second record, to own a line that this form must not delete.
        Dim otraFicha As String = NuevaFicha("Otra ficha J15")
        Try
            Dim linea As String = NuevaLinea(id, "Sobres")
            Dim c As CookieContainer = Sesion()
            Dim html As String = [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=" & id, c)
            ' The page's row click calls CampoFormOnClickAsincrono with the subform name and the
            ' line id, which appear HTML-encoded in the markup.
            Assert.Contains("CampoFormOnClickAsincrono(&#39;lineas&#39;,&#39;" & linea & "&#39;", html)
            ' The trigger is the subform field "lineas" and idsel the clicked line; the answer is
            ' the default action script for that line.
            Dim r = Json(CStr(Ajax("EjecutarAccionAlEditarAsincrono", New With {.JSONDatos = FormJson(FICHA, id, "lineas", Nothing), .idsel = linea}, c)))
            Assert.Equal("", r("mensajeError"))
            Assert.Contains("EjecutarAccionPorDefectoCampoForm('[%nbctrl%]','" & linea & "');", String.Join(vbLf, CType(r("resultado"), Object())))

            ' Deletes the line straight through ajax, with the same trigger and line; the row must
            ' be gone from the table.
            r = Json(CStr(Ajax("DeleteRegistroCampoForm", New With {.JSONDatos = FormJson(FICHA, id, "lineas", Nothing), .idsel = linea}, c)))
            Assert.Equal("", r("mensajeError"))
            Assert.Equal(0L, CLng(Bd.Escalar("SELECT COUNT(*) FROM ej_fichalinea WHERE id = @p0", CInt(linea))))
            ' A line of another record is not the form's to delete.
            Dim otra As String = NuevaLinea(otraFicha, "Grapas")
            ' The line exists but belongs to otraFicha, so it is refused with a message naming its
            ' id, and the row count stays 1.
            r = Json(CStr(Ajax("DeleteRegistroCampoForm", New With {.JSONDatos = FormJson(FICHA, id, "lineas", Nothing), .idsel = otra}, c)))
            Assert.Contains("El registro no pertenece al formulario [" & otra & "]", CStr(r("mensajeError")))
            Assert.Equal(1L, CLng(Bd.Escalar("SELECT COUNT(*) FROM ej_fichalinea WHERE id = @p0", CInt(otra))))
            ' A field that is not a subform can't delete rows.
            r = Json(CStr(Ajax("DeleteRegistroCampoForm", New With {.JSONDatos = FormJson(FICHA, id, "noexiste", Nothing), .idsel = linea}, c)))
            Assert.Contains("No se encuentra el campo disparador del cálculo", CStr(r("mensajeError")))
        Finally
            BorrarFicha(id)
            BorrarFicha(otraFicha)
        End Try
    End Sub

    <Fact>
    Public Sub J15_EvaluacionDeReglas_shows_each_rule_run_in_a_phase()
        Dim c As CookieContainer = Sesion()
        ' The answer is HTML-decoded so that the Contains checks can match plain text.
        Dim html As String = WebUtility.HtmlDecode(CStr(Ajax("EvaluacionDeReglas", New With {.IdHis = "1"}, c)))
        Assert.Contains("Prioridad según el importe", html)
        Assert.Contains("Ejecución al avanzar de fase", html)
        Assert.Contains("Campo de asignación : Prioridad", html)
        ' An id with no history gives HTML without any table rows.
        Assert.DoesNotContain("<tr", CStr(Ajax("EvaluacionDeReglas", New With {.IdHis = "999999"}, c)))
    End Sub

    <Fact>
    Public Sub J15_ContenidoHTMLAsincrono_loads_what_the_procedure_gives_for_the_record()
        ' The name holds < and >, so the answer must show it HTML-escaped.
        Dim id As String = NuevaFicha("Ficha <J15>", 3, 2.5D)
        Try
            NuevaLinea(id, "Cinta")
            ' importe is set directly, since the procedure reports the stored value 7.50, next to
            ' units 3 and price 2.50.
            Bd.Ejecutar("UPDATE ej_ficha SET importe = 7.5 WHERE id = @p0", CInt(id))
            Dim c As CookieContainer = Sesion()
            ' Only a procedure that a field names as its asynchronous one is run.
            Assert.Equal("", CStr(Ajax("ContenidoHTMLAsincrono", New With {.Id = id, .ProcedimientoFormularioAsincrono = "PA_EJ_FICHA_RESUMEN"}, c)))
            ' Gives the lineas field of form 1 a procedimientoasincrono property naming the
            ' procedure, copying the field's id and form id from wf_catalogcampo.
            Bd.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) SELECT 'C', id, idformulario, 'procedimientoasincrono', 'PA_EJ_FICHA_RESUMEN' FROM wf_catalogcampo WHERE idformulario = 1 AND nombre = 'lineas'")
            Assert.Equal("<div class=""PWResumen""><b>Ficha &lt;J15&gt;</b>: 3 x 2.50 = 7.50 (1 líneas)</div>",
                         CStr(Ajax("ContenidoHTMLAsincrono", New With {.Id = id, .ProcedimientoFormularioAsincrono = "PA_EJ_FICHA_RESUMEN"}, c)))
            ' An empty procedure name answers nothing.
            Assert.Equal("", CStr(Ajax("ContenidoHTMLAsincrono", New With {.Id = id, .ProcedimientoFormularioAsincrono = ""}, c)))
        Finally
            ' Removes every property row with this name, including the one inserted above.
            Bd.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE nombre = 'procedimientoasincrono'")
            BorrarFicha(id)
        End Try
    End Sub

#End Region

#Region "J16 Form as a service"

    <Fact>
    Public Sub J16_WSFormulario_gives_the_record_as_XML_and_the_updates_save_it()
        ' 5 units at 1.25; the price comes back in the XML as "1.25", with a point, unlike on the
        ' page.
        Dim id As String = NuevaFicha("Ficha J16", 5, 1.25D)
        Try
            Bd.Ejecutar("UPDATE ej_ficha SET fecha = '2024-07-05' WHERE id = @p0", CInt(id))
            Dim token As String = Nothing
            ' The token from Login14 is passed as aControlInfo in every service call of the
            ' session.
            Dim c As CookieContainer = SesionConToken(token)
            Dim xml As New Xml.XmlDocument()
            ' Servicio returns the service's own object; strValue holds the form's XML, with one
            ' campo element per field carrying nombre and valor.
            xml.LoadXml(CStr(Servicio("WSFormulario", New With {.aControlInfo = token, .NBFormulario = FICHA, .IdRegistroDatos = id, .IdRegistroDatosPadre = ""}, c)("strValue")))
            Assert.Equal("Ficha J16", xml.SelectSingleNode("/formulario/campo[@nombre='nombre']/@valor").Value)
            Assert.Equal("1.25", xml.SelectSingleNode("/formulario/campo[@nombre='precio']/@valor").Value)

            ' The date goes back as it was read.
            Dim fecha As String = xml.SelectSingleNode("/formulario/campo[@nombre='fecha']/@valor").Value
            Assert.True(CBool(Servicio("WSFormulario_ActualizaXML", New With {.aControlInfo = token, .NBFormulario = FICHA, .IdRegistroDatos = id, .IdRegistroDatosPadre = "",
                                       .aXMLDatos = "<formulario><campo nombre=""telefono"" valor=""911111111""/><campo nombre=""precio"" valor=""4.25""/><campo nombre=""fecha"" valor=""" & fecha & """/></formulario>"}, c)("BoolValue")))
            Assert.Equal(New Date(2024, 7, 5), CDate(Bd.Escalar("SELECT fecha FROM ej_ficha WHERE id = @p0", CInt(id))))
            ' This variant names the form and record inside the XML rather than as parameters.
            Assert.True(CBool(Servicio("WSFormulario_ActualizaXMLForm", New With {.aControlInfo = token,
                                       .aXMLForm = "<formulario nombre=""ej_ficha.ficha"" id=""" & id & """><campo nombre=""email"" valor=""j16@example.com""/></formulario>"}, c)("BoolValue")))
            ' The JSON form mirrors the XML: @-prefixed keys are attributes and campo is the list
            ' of fields; this call sets fecha again, so the final check expects the JSON's date.
            Assert.True(CBool(Servicio("WSFormulario_ActualizaJSON", New With {.aControlInfo = token,
                                       .aJSONForm = "{""formulario"":{""@nombre"":""ej_ficha.ficha"",""@id"":""" & id & """,""campo"":[{""@nombre"":""fecha"",""@valor"":""2024-05-06""}]}}"}, c)("BoolValue")))
            ' All three updates are checked together at the end: telefono and precio from the XML,
            ' email from the XML form, fecha from the JSON.
            Dim fila As DataRow = Bd.Tabla("SELECT telefono, precio, email, fecha FROM ej_ficha WHERE id = @p0", CInt(id)).Rows(0)
            Assert.Equal("911111111", fila("telefono"))
            Assert.Equal(4.25D, CDec(fila("precio")))
            Assert.Equal("j16@example.com", fila("email"))
            Assert.Equal(New Date(2024, 5, 6), CDate(fila("fecha")))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J16_a_new_record_sent_as_JSON_takes_the_table_defaults_for_what_it_leaves_out()
        Try
            Dim token As String = Nothing
            Dim c As CookieContainer = SesionConToken(token)
            ' No @id in the JSON, so the service inserts a new record with only nombre set.
            Assert.True(CBool(Servicio("WSFormulario_ActualizaJSON", New With {.aControlInfo = token,
                                       .aJSONForm = "{""formulario"":{""@nombre"":""ej_ficha.ficha"",""campo"":[{""@nombre"":""nombre"",""@valor"":""Alta J16""}]}}"}, c)("BoolValue")))
            ' activo was left out, so the row holds the table's default of false; the row is
            ' found, and in Finally deleted, by its name.
            Assert.False(CBool(Bd.Escalar("SELECT activo FROM ej_ficha WHERE nombre = 'Alta J16'")))
        Finally
            Bd.Ejecutar("DELETE FROM ej_ficha WHERE nombre = 'Alta J16'")
        End Try
    End Sub

    <Fact>
    Public Sub J16_WSProceso_XMLFormularioActual_gives_the_form_of_an_activity_and_needs_its_token()
        ' The activity names the form ej_ficha.ficha and is created by user 1; its new id is
        ' returned as text.
        Dim idAgenda As String = CStr(Bd.Escalar("INSERT INTO agenda (tipo, fecha, idcreador, asunto, nbformulario) VALUES (1, LOCALTIMESTAMP, 1, 'Actividad J16', @p0) RETURNING CAST(idagenda AS text)", FICHA))
        Try
            ' The form's record takes the activity's id, so the service finds the record through
            ' the activity.
            Bd.Ejecutar("INSERT INTO ej_ficha (id, nombre) VALUES (@p0, 'Ficha de la actividad J16')", CInt(idAgenda))
            Dim token As String = Nothing
            Dim c As CookieContainer = SesionConToken(token)
            Dim r = Servicio("WSProceso_XMLFormularioActual", New With {.aControlInfo = token, .aIdAgenda = idAgenda}, c)
            Assert.Equal("", r("MensajeError"))
            Assert.Contains("""@valor"":""Ficha de la actividad J16""", CStr(r("strValue")))
            ' The session alone, without the token, goes through the licence check, which refuses.
            r = Servicio("WSProceso_XMLFormularioActual", New With {.aControlInfo = "", .aIdAgenda = idAgenda}, c)
            ' With an empty aControlInfo the session cookies alone don't pass, and the licence
            ' message is answered.
            Assert.Equal("La licencia de la aplicación no es válida", r("MensajeError"))
            ' Its creator may change it; another user who is no superadministrator only reads it.
            Bd.Ejecutar("UPDATE agenda SET idcreador = 2 WHERE idagenda = @p0", CInt(idAgenda))
            For Each usuario As String In {"agarcia", "lmartin"}
                c = SesionConToken(token, usuario)
                ' The creator, first in the list, gets sololectura "0"; the other gets "1". The
                ' parent id is empty in both.
                Assert.Contains("""@idpadre"":"""",""@sololectura"":""" & If(usuario = "agarcia", "0", "1") & """",
                                CStr(Servicio("WSProceso_XMLFormularioActual", New With {.aControlInfo = token, .aIdAgenda = idAgenda}, c)("strValue")))
            Next
        Finally
            ' The form's row is deleted before the activity.
            Bd.Ejecutar("DELETE FROM ej_ficha WHERE id = @p0", CInt(idAgenda))
            Bd.Ejecutar("DELETE FROM agenda WHERE idagenda = @p0", CInt(idAgenda))
        End Try
    End Sub

#End Region

#Region "J22 Code editor help, J23 step debugger"

    <Fact>
    Public Sub J22_the_code_editor_offers_the_constants_functions_and_fields_of_the_form()
        Dim c As CookieContainer = Sesion()
        [Get]("/WFFormulario.aspx?form=" & FICHA & "&id=1", c)
        ' Tipocodigo 0 asks for SQL snippets and 1 for script ones; campo must be a code field of
        ' the form.
        Dim p = New With {.nbform = FICHA, .idform = "1", .idvsesion = "WFFormulario_ej_ficha_ficha_1", .campo = "consulta", .Tipocodigo = 0}
        Dim sql As String = CStr(Ajax("GetSnippetCampo", p, c))
        ' A snippet is its name, then a CRLF and a tab, then the text inserted: constants as
        ' [@PGSCte!…], fields as [@PGS!…].
        Assert.Contains("snippet PLAN.CTE.IDCONTRATO" & vbCrLf & vbTab & "[@PGSCte!IDCONTRATO]", sql)
        Assert.Contains("snippet PLAN.FUNC.OpenForm", sql)
        Assert.Contains("snippet PLAN.CAMPO.precio" & vbCrLf & vbTab & "[@PGS!precio]", sql)
        Assert.DoesNotContain("$F.getValue", sql)
        Dim js As String = CStr(Ajax("GetSnippetCampo", New With {p.nbform, p.idform, p.idvsesion, p.campo, .Tipocodigo = 1}, c))
        Assert.Contains("/*[type=jscript]*/", js)
        Assert.Contains("$F.getValue(", js)
        ' Only a code field has snippets.
        Assert.Equal("", CStr(Ajax("GetSnippetCampo", New With {p.nbform, p.idform, p.idvsesion, .campo = "nombre", p.Tipocodigo}, c)))
        ' The editor's field list uses the lower-case plan.campo prefix and a capitalised field
        ' name.
        Assert.Contains("snippet plan.campo.Nombre", CStr(Ajax("CargarListaCamposEditor", New With {.nbform = FICHA}, c)))
    End Sub

    <Fact>
    Public Sub J22_in_a_browser_the_code_editor_field_opens_Ace_with_the_fields_of_the_form()
        Dim id As String = NuevaFicha("Ficha J22")
        Try
            Bd.Ejecutar("UPDATE ej_ficha SET consulta = 'SELECT 1' WHERE id = @p0", CInt(id))
            Using N As New Navegador()
                N.Abrir("/WFFormulario.aspx?form=" & FICHA & "&id=" & id)
                N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Documentos")).Click()
                ' Clicking the code field opens the Ace editor with the field's current text.
                N.Driver.FindElement(OpenQA.Selenium.By.Id("TXT_ej_ficha_ficha__consulta")).Click()
                Assert.True(N.Esperar(Function() CStr(N.Script("return $('.PWAceEditor .ace_content').text();")).Contains("SELECT 1")))
                ' The SQL snippets of the form's fields must be registered in Ace's snippet
                ' manager under their full names.
                Assert.True(N.Esperar(Function() CBool(N.Script("var m = ace.require('ace/snippets').snippetManager.snippetNameMap.sql; return !!(m && m['PLAN.CAMPO.precio']);"))))
                ' Chosen from the popup, a snippet replaces the whole name typed, dots and all, as Tab does.
                N.Script("var ed = ace.edit($('.PWAceEditor .PWAceCodigo')[0]); ed.setValue('PLAN.CAMPO.prec', 1); ed.execCommand('startAutocomplete');")
                Assert.True(N.Esperar(Function() CBool(N.Script("return $('.ace_autocomplete').is(':visible');"))))
                ' insertMatch inserts the selected completion, replacing "PLAN.CAMPO.prec" as a
                ' whole, so the editor holds only the snippet's text.
                N.Script("ace.edit($('.PWAceEditor .PWAceCodigo')[0]).completer.insertMatch();")
                Assert.Equal("[@PGS!precio]", N.Script("return ace.edit($('.PWAceEditor .PWAceCodigo')[0]).getValue();"))
                ' The editor's primary button copies its text back into the form's hidden consulta
                ' field.
                N.Script("ace.edit($('.PWAceEditor .PWAceCodigo')[0]).setValue('SELECT 2', 1); $('.PWAceEditor .btn-primary').click();")
                Assert.Equal("SELECT 2", N.Script("return $('#TXT_ej_ficha_ficha__consulta').val();"))
            End Using
        Finally
            BorrarFicha(id)
        End Try
    End Sub

    <Fact>
    Public Sub J23_the_debug_buffer_gives_the_steps_of_a_calculation_unless_paused()
        Dim id As String = NuevaFicha("Ficha J23")
        Try
            Dim c As CookieContainer = Sesion()
            [Get]("/WFFormulario.aspx?form=" & CALCULOS & "&id=" & id, c)
            ' Fires the same calculation each time: units 6 and price "1,5", which the SQL step
            ' receives as 6 and 1.5, giving 9.
            Dim calcular = Sub() Ajax("EjecutarCalculoAsincrono", New With {.JSONDatos = FormJson(CALCULOS, id, "unidades", New Dictionary(Of String, String) From {{"unidades", "6"}, {"precio", "1,5"}})}, c)
            ' Clears the buffer first, so it holds only the steps of the next calculation.
            Ajax("DebugClear", New Dictionary(Of String, Object), c)
            calcular()
            Dim pasos As String = Buffer(c)
            ' The step shows the SQL with the values in place, with a decimal point, and then its
            ' result.
            Assert.Contains("SELECT COALESCE(6, 0) * COALESCE(1.5, 0) AS resultado", pasos)
            Assert.Contains("RESULTADO=9", pasos)
            ' A second read is empty: reading the buffer takes its steps out.
            Assert.Equal("", Buffer(c))

            ' While paused, a calculation adds no steps to the buffer.
            Ajax("DebugPause", New Dictionary(Of String, Object), c)
            calcular()
            Assert.Equal("", Buffer(c))
            Ajax("DebugContinue", New Dictionary(Of String, Object), c)
            calcular()
            ' After Continue the calculation records steps again, and DebugClear empties them.
            Ajax("DebugClear", New Dictionary(Of String, Object), c)
            Assert.Equal("", Buffer(c))
        Finally
            BorrarFicha(id)
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' The client functions that the field controls call and the plug-ins they use
    ''' (../shared/client-functions.tsv, group field), as a regular expression's alternatives.
    ''' </summary>
    Private Const FUNCIONES_CAMPOS As String = "Ajax_ContenidoHTMLAsincrono|AjustarTamanioCampoFormulario|auxFGetsubForm|calculoAsincrono|CambiaComboPadre|CAMPOFORM_AJAXSELECT|campoform_expandCollapse\w*|CampoForm\w+|EjecutarAccionPorDefectoCampoForm|combo_dropdown_Select|CoMboVsTextBox|completarCampoLetraNif|controlWeb_MailTo|DesplazamientoCursorCCC_|dimensionarTablaResponsive|DropFile|DropFilesForm|overDropFile|leaveDropFile|EditarSelectorAbiertoOConaltas|EjecutaCalculo|ElControlHaSidoTocado|fijarAllCabecerasPlan|get_cControlCampo\w+|HideLoadField|ShowLoadField|hora_dropdown_Select|\w+_timezoneList|MaintainScrollPosition|MostrarEditorDeTextoDelSelectorDeEmpleados|\w+FileUploadImagen|OrderColumnCampoForm|QuitarCaracteresNoNumericos|SelectRow\w+|ShowAceEditor|teclaEvento|ShowPantallaMensaje|solo\w+|StopEvent|tabular|TextArea\w+|ValidarCampo\w+|ConfirmarBorradoDeNombre|oldAlert|timeEntry|parseNumber|formatNumber|datepicker|autocomplete\w*|mask"

    ''' <summary>
    ''' Shared by every test in the class: made on the first call to Bd and reused afterwards.
    ''' </summary>
    Private Shared pBd As _Comunes.cbasedatos

    ''' <summary>
    ''' The program's database layer, in process, on the database of the tests' own App.config
    ''' (read from its file: once System.Web has run in this process, ConfigurationManager's
    ''' settings are the web's), to make and check the tests' records.
    ''' </summary>
    Private Shared Function Bd() As _Comunes.cbasedatos
        ' Built once; a connection message that is not empty fails the calling test with that
        ' message as its text.
        If pBd Is Nothing Then
            Dim mensaje As String = String.Empty
            Dim info As _Apunte.cCadenaConexInfo = _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos_plusInfo(Ajustes(), "", "", False, mensaje)
            Assert.True(mensaje = String.Empty, mensaje)
            ' GetApropiateBDObject is given the connection string, style, connection type and
            ' database type taken from info.
            pBd = _Comunes.cbasedatos.GetApropiateBDObject(New _Comunes.cConexionString(info.cadenaconex, info.estilo, info.tipoConex, info.tipoBD_))
        End If
        Return pBd
    End Function

    ''' <summary>
    ''' Inserts a record with only a name, units and price, and returns its id as text. A missing
    ''' units or price becomes DBNull, and the SQL casts keep the NULL typed.
    ''' </summary>
    Private Shared Function NuevaFicha(ByVal aNombre As String, Optional ByVal aUnidades As Object = Nothing, Optional ByVal aPrecio As Object = Nothing) As String
        ' If(x, DBNull.Value) passes the argument when it is not Nothing, so NuevaFicha("x")
        ' leaves both columns NULL.
        Return CStr(Bd.Escalar("INSERT INTO ej_ficha (nombre, unidades, precio) VALUES (@p0, CAST(@p1 AS integer), CAST(@p2 AS numeric)) RETURNING CAST(id AS text)",
                               aNombre, If(aUnidades, CObj(DBNull.Value)), If(aPrecio, CObj(DBNull.Value))))
    End Function

    ''' <summary>
    ''' Each line has quantity 1 and price 1; only its concepto and its owner differ.
    ''' </summary>
    Private Shared Function NuevaLinea(ByVal aIdFicha As String, ByVal aConcepto As String) As String
        Return CStr(Bd.Escalar("INSERT INTO ej_fichalinea (idficha, concepto, cantidad, precio) VALUES (@p0, @p1, 1, 1) RETURNING CAST(id AS text)", CInt(aIdFicha), aConcepto))
    End Function

    ''' <summary>
    ''' Deletes only the ej_ficha row; every test calls it from Finally, so it runs even when an
    ''' assert fails.
    ''' </summary>
    Private Shared Sub BorrarFicha(ByVal aId As String)
        Bd.Ejecutar("DELETE FROM ej_ficha WHERE id = @p0", CInt(aId))
    End Sub

    ''' <summary>
    ''' Looks elements up only in the calculos form; the name must be unique there, or Escalar
    ''' returns one of the matches.
    ''' </summary>
    Private Shared Function IdElemento(ByVal aNombre As String) As String
        Return CStr(Bd.Escalar("SELECT CAST(e.id AS text) FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE f.nombre = @p0 AND e.nombre = @p1", CALCULOS, aNombre))
    End Function

    ''' <summary>
    ''' A session signed in through Login14, as Sesion(), keeping the token Login14 answers (the
    ''' aControlInfo of the web services called within the session).
    ''' </summary>
    Private Shared Function SesionConToken(ByRef aToken As String, Optional ByVal aUsuario As String = "admin") As CookieContainer
        ' A fresh cookie container, so each call begins a new session, even for a user who already
        ' has one.
        Dim c As New CookieContainer()
        ' The user name is sent as both the first and the second parameter.
        Dim r As String = Post("/Service.asmx/Login14", "{""parametro1"":""" & aUsuario & """,""parametro2"":""" & aUsuario & """,""parametro3"":1,""deviceToken"":"""",""udid"":"""",""nombreDispositivo"":""""}", True, c)
        ' The token is the word-character value of resultado in the login answer; if none is found
        ' it is empty, and the assert fails.
        aToken = Regex.Match(r, """resultado"":""(\w+)""").Groups(1).Value
        Assert.NotEqual("", aToken)
        Return c
    End Function

    ''' <summary>An ajax method of ajxtool called as the page's scripts call it: its answer ("d").</summary>
    Private Shared Function Ajax(ByVal aMetodo As String, ByVal aParametros As Object, ByVal aCookies As CookieContainer) As Object
        ' The anonymous object's property names become the JSON keys, so they must be the method's
        ' parameter names.
        Dim r As String = Post("/ajxtool.asmx/" & aMetodo, New JavaScriptSerializer().Serialize(aParametros), True, aCookies)
        ' Every ajax answer is wrapped as {"d": …}; d may be a string, an array, a boolean or
        ' null, which the callers cast as needed.
        Return Json(r)("d")
    End Function

    ''' <summary>A method of WSagenda: the object it writes (before the empty "d").</summary>
    Private Shared Function Servicio(ByVal aMetodo As String, ByVal aParametros As Object, ByVal aCookies As CookieContainer) As Dictionary(Of String, Object)
        ' The service writes its own JSON object, and the framework then appends {"d":…}, so the
        ' body holds two objects one after the other.
        Dim r As String = Post("/WSagenda.asmx/" & aMetodo, New JavaScriptSerializer().Serialize(aParametros), True, aCookies)
        ' Cuts at the last {"d": with an ordinal search, e.g. {"BoolValue":true}{"d":null} gives
        ' {"BoolValue":true}. A body without it makes LastIndexOf return -1, and Substring then
        ' throws.
        Return Json(r.Substring(0, r.LastIndexOf("{""d"":", StringComparison.Ordinal)))
    End Function

    Private Shared Function Json(ByVal aTexto As String) As Dictionary(Of String, Object)
        ' For answers known to be objects; a JSON array at the top level makes this cast throw.
        Return CType(Json(aTexto, True), Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' aCualquiera only tells this overload apart from the other; the result may be an array, a
    ''' dictionary or a plain value.
    ''' </summary>
    Private Shared Function Json(ByVal aTexto As String, ByVal aCualquiera As Boolean) As Object
        Return New JavaScriptSerializer().DeserializeObject(aTexto)
    End Function

    ''' <summary>
    ''' The form as the page's script GetForm... gives it to the calculations: the form, record,
    ''' session key of the page and the field or element that fires them, with the values typed.
    ''' </summary>
    Private Shared Function FormJson(ByVal aFormulario As String, ByVal aId As String, ByVal aDisparador As String, ByVal aCampos As Dictionary(Of String, String)) As String
        ' Each typed value becomes an {"@id": field, "@valor": value} pair; Nothing gives an empty
        ' list.
        Dim campos As New List(Of Object)
        If aCampos IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, String) In aCampos
                campos.Add(New Dictionary(Of String, Object) From {{"@id", kv.Key}, {"@valor", kv.Value}})
            Next
        End If
        ' For form ej_ficha.calculos and record 7 the session key is
        ' WFFormulario_ej_ficha_calculos_7, the key the page registered on its GET; subform is
        ' always an empty list.
        Dim bloque As New Dictionary(Of String, Object) From {
            {"@url", Host & "/WFFormulario.aspx?form=" & aFormulario & "&id=" & aId}, {"@nbform", aFormulario}, {"@idvalue", aId},
            {"@idvsesion", "WFFormulario_" & aFormulario.Replace(".", "_") & "_" & aId}, {"@disparador", aDisparador},
            {"campo", campos}, {"subform", New List(Of Object)}}
        ' The block is wrapped under the key Formulario, as the calculation methods expect it.
        Return New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"Formulario", bloque}})
    End Function

    ''' <summary>The script a design element's OnClick answers (the first).</summary>
    Private Shared Function Boton(ByVal aElemento As String, ByVal aId As String, ByVal aCampos As Dictionary(Of String, String), ByVal aCookies As CookieContainer) As String
        ' Fails the test if the element answers an error, and returns only the first script of
        ' resultado.
        Dim r = Json(CStr(Ajax("EjecutarCalculoAsincronoElemDiseno", New With {.JSONDatos = FormJson(CALCULOS, aId, IdElemento(aElemento), aCampos), .Confirm = False}, aCookies)))
        Assert.Equal("", r("mensajeError"))
        Return CStr(CType(r("resultado"), Object())(0))
    End Function

    ''' <summary>The steps in the debug buffer, as text.</summary>
    Private Shared Function Buffer(ByVal aCookies As CookieContainer) As String
        ' status 1 is passed as it stands; any answer that is not an array, null included, gives
        ' an empty string.
        Dim filas As Object() = TryCast(Ajax("DebugGetBuffer", New With {.status = 1}, aCookies), Object())
        If filas Is Nothing Then Return String.Empty
        ' Each step is an array of cells joined by spaces, the steps are joined by line feeds, and
        ' the text is then HTML-decoded.
        Return WebUtility.HtmlDecode(String.Join(vbLf, filas.Select(Function(f) String.Join(" ", CType(f, Object())))))
    End Function

    ''' <summary>The fields a browser posts back from the page: its own, with their values.</summary>
    Private Shared Function Campos(ByVal aHtml As String) As List(Of KeyValuePair(Of String, String))
        Dim res As New List(Of KeyValuePair(Of String, String))
        ' Skips inputs with no name and buttons, since only the pressed button is sent, and
        ' PostBack adds it; it also skips unticked checkboxes and radios.
        For Each m As Match In Regex.Matches(aHtml, "<input\b[^>]*>")
            Dim tipo As String = Atributo(m.Value, "type").ToLowerInvariant
            Dim nombre As String = Atributo(m.Value, "name")
            If nombre = String.Empty OrElse {"submit", "image", "file", "button"}.Contains(tipo) Then Continue For
            If (tipo = "checkbox" OrElse tipo = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            ' A ticked checkbox without a value attribute sends "on", and any other input without
            ' one sends an empty string; values are HTML-decoded.
            res.Add(New KeyValuePair(Of String, String)(nombre, WebUtility.HtmlDecode(If(m.Value.Contains("value="), Atributo(m.Value, "value"), If(tipo = "checkbox", "on", "")))))
        Next
        For Each m As Match In Regex.Matches(aHtml, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            Dim nombre As String = Atributo(m.Groups(1).Value, "name")
            If nombre = String.Empty Then Continue For
            ' The browser drops the one line break that opens a textarea's text.
            res.Add(New KeyValuePair(Of String, String)(nombre, WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "^\r?\n", ""))))
        Next
        For Each m As Match In Regex.Matches(aHtml, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim nombre As String = Atributo(m.Groups(1).Value, "name")
            ' Only the first option marked selected is taken; a select with none adds nothing.
            Dim elegida As Match = Regex.Match(m.Groups(2).Value, "<option\b[^>]*selected[^>]*>")
            If nombre <> String.Empty AndAlso elegida.Success Then res.Add(New KeyValuePair(Of String, String)(nombre, WebUtility.HtmlDecode(Atributo(elegida.Value, "value"))))
        Next
        Return res
    End Function

    Private Shared Function Atributo(ByVal aEtiqueta As String, ByVal aNombre As String) As String
        ' Reads a double-quoted attribute from the first match; a missing attribute gives an empty
        ' string.
        Return Regex.Match(aEtiqueta, "\b" & aNombre & "=""([^""]*)""").Groups(1).Value
    End Function

    Private Shared Function Campo(ByVal aHtml As String, ByVal aNombre As String) As String
        ' First throws when the page has no such field, which fails the calling test.
        Return Campos(aHtml).First(Function(kv) kv.Key = aNombre).Value
    End Function

    ''' <summary>
    ''' The page's postback as a browser sends it: its own fields (__VIEWSTATE among them) with
    ''' aCambios, and the button pressed (an image button sends where it was clicked).
    ''' </summary>
    Private Shared Function PostBack(ByVal aRuta As String, ByVal aHtml As String, ByVal aCambios As Dictionary(Of String, String), ByVal aBoton As String, ByVal aCookies As CookieContainer, Optional ByVal aImagen As Boolean = True) As String
        ' Posted fields named in aCambios are dropped from the page's own fields, and aCambios is
        ' then appended, so each changed name is sent once with its new value.
        Dim valores As List(Of KeyValuePair(Of String, String)) = Campos(aHtml).Where(Function(kv) Not aCambios.ContainsKey(kv.Key)).ToList()
        valores.AddRange(aCambios)
        If aImagen Then
            ' An image button is sent as name.x=5 and name.y=5, the click position inside the
            ' image.
            valores.Add(New KeyValuePair(Of String, String)(aBoton & ".x", "5"))
            valores.Add(New KeyValuePair(Of String, String)(aBoton & ".y", "5"))
        Else
            valores.Add(New KeyValuePair(Of String, String)(aBoton, ""))
        End If
        ' Form-encoded with each key and value URL-encoded, and sent with the session's cookies;
        ' the answer is the page that the postback renders.
        Return Post(aRuta, String.Join("&", valores.Select(Function(kv) WebUtility.UrlEncode(kv.Key) & "=" & WebUtility.UrlEncode(kv.Value))), False, aCookies)
    End Function

    Private Shared Function TabVisible(ByVal aHtml As String) As Integer
        ' The visible tab is the inner div whose own tag holds display:block, e.g.
        ' INNDERDIVTAB_ej_ficha_ficha_TB_2 gives 2. A page without one makes CInt of an empty
        ' string throw.
        Return CInt(Regex.Match(aHtml, "id=""INNDERDIVTAB_ej_ficha_ficha_TB_(\d+)""[^>]*display:block").Groups(1).Value)
    End Function

    ''' <summary>The key each row's box of a subform sends to SeleccionaEnBD, by row id.</summary>
    Private Shared Function ClavesDeSeleccion(ByVal aHtml As String) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        ' Reads the HTML-encoded onclick arguments: the first is the key sent to SeleccionaEnBD,
        ' and the box id ends in the line id. A later match for the same line replaces an earlier
        ' one.
        For Each m As Match In Regex.Matches(aHtml, "CAMPOFORM_AJAXSELECT\(&#39;([^&]+)&#39;,&#39;CAMPOFORM_CHKSELEC\w+?_(\d+)&#39;")
            res(m.Groups(2).Value) = m.Groups(1).Value
        Next
        Return res
    End Function

    Private Shared Function FormularioDelDisenador(ByVal aCookies As CookieContainer) As String
        ' The designer page holds the form it opens in the value of its WFDiseno_FormularioInicial
        ' input, read with the session's cookies.
        Return Atributo(Regex.Match([Get]("/WFDiseno.aspx", aCookies), "<input[^>]*id=""WFDiseno_FormularioInicial""[^>]*>").Value, "value")
    End Function

#End Region

End Class
