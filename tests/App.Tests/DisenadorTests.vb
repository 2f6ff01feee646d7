' Drives the form designer and the responsive designer end to end, the way the designer's page
' uses them. pDisenador opens an administrator session whose designer lives in the session under
' CLAVE. pFormularioNuevo creates a form of the test's own and leaves it loaded. pDisenar and
' pResponsive send name/value pairs through pLlamar and unwrap the JSON "d". The results are
' checked twice: in the wf_catalog tables through pValor and pFila, which share one lazily built
' database connection, and in the page pVer renders. Everything a test makes is queued in
' pFormularios or pLimpiar and removed by Dispose.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' The form designer (WFDiseno.aspx and the methods of ajxtoolDesigner) and the responsive layout
''' designer (ajxtoolResponsive), as the designer's page calls them: a session signed in, the page
''' opened (it keeps the designer in the session under "WFDisenoForm", the idvsesion of the
''' methods), then JSON calls. Every test designs forms of its own, made with the designer's own
''' new form (and CopyForm from the samples, which are only read); WFFormulario.aspx then shows
''' what was designed, with a record of the test's own. The forms, tables, records, data types
''' and processes a test makes go at its end.
''' </summary>
Public Class DisenadorTests
    Implements IDisposable

    ''' <summary>
    ''' The page writes this key into HiddenCurrentValueFormXPage. The methods receive it as
    ''' idvsesion or vsesion to find the designer in the session.
    ''' </summary>
    Private Const CLAVE As String = "WFDisenoForm"
    ' The titles of a form's tabs in their order.
    Private Const ORDEN As String = "SELECT string_agg(b.titulo, '|' ORDER BY b.orden, b.id) FROM wf_catalogformulariobloque b JOIN wf_catalogformulario f ON f.id = b.idformulario WHERE f.nombre = @p0 AND b.tipo = 0"

    <Fact>
    Public Sub J20_the_designer_lists_the_forms_loads_one_and_what_is_changed_in_it_shows_in_the_form()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")

        ' The page, opened on the form, offers it and unfolds the forms of its table.
        Dim pagina As String = [Get]("/WFDiseno.aspx?form=" & nombre, cookies)
        Assert.Matches("id=""WFDiseno_FormularioInicial""[^>]*value=""" & Regex.Escape(nombre) & """", pagina)
        ' With a filter, CargarTablasForm answers an HTML tree: each table upper-cased, with its
        ' forms as items.
        Dim arbol As String = CStr(pDisenar("CargarTablasForm", cookies, "filtro", "ej_ficha"))
        Assert.Contains("EJ_FICHA</span>", arbol)
        Assert.Contains("<li > <span>" & nombre & "</span></li>", arbol)
        Assert.Contains("<li style='display:none'> <span>ej_fichalinea.linea</span></li>", CStr(pDisenar("CargarTablasForm", cookies, "filtro", "linea")))

        ' CargarFormDiseno loads the form into the designer held in the session. It draws fields
        ' as "C"+name, tabs as "TAB"+id and design elements as "ED"+id, which are the ids the
        ' property loaders take.
        Dim diseno As String = CStr(pDisenar("CargarFormDiseno", cookies, "nbForm", nombre))
        Assert.Contains("<span id='Cnombre' class='PWDCampoLink'>Nombre (nombre)", diseno)
        Assert.Contains("<span id='TAB" & pBloque(nombre, "Datos generales") & "' class='PWDTabLink'>", diseno)
        Assert.Matches("<span id='ED\d+' class='PWDedLink'>\[\d+\] Label: Los campos marcados son obligatorios.</span>", diseno)
        ' "ej_ficha." is nine characters, so Substring(9) leaves the short name "dis_…" used in
        ' the title "Diseño short".
        Assert.Contains("value=""Diseño " & nombre.Substring(9) & """", CStr(pDisenar("CargarPropForm", cookies, "IdE", nombre)))
        Dim propiedades As String = CStr(pDisenar("CargarPropCampo", cookies, "IdCampo", "Cnombre"))
        Assert.Matches("id='titulo' [^>]*value=""Nombre""", propiedades)
        ' Each group's title stands beside its caret, not inside it.
        Assert.Contains("<span class='caret'></span>" & vbTab & "General</td>", propiedades)

        ' changeProp answers the script "Refresh();" when the change needs the design redrawn. F
        ' addresses the form by its name; C addresses a field by name or column.
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", nombre, "IdProp", "titulo", "val", "Ficha rediseñada"))
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "C", "IdElem", "nombre", "IdProp", "titulo", "val", "Razón social"))
        ' A property that is no column of the catalog is kept among the field's properties.
        Assert.Equal("", pDisenar("changeProp", cookies, "TpElem", "C", "IdElem", "nombre", "IdProp", "placeholder", "val", "Escriba la razón social"))
        Assert.Equal("Escriba la razón social", pValor("SELECT p.valor FROM wf_catalogpropiedad p JOIN wf_catalogcampo c ON c.id = p.idcomponente AND p.tipocomponente = 'C' JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0 AND c.nombre = 'nombre' AND p.nombre = 'placeholder'", nombre))

        Dim formulario As String = pVer(nombre, cookies)
        Assert.Contains("Ficha rediseñada", formulario)
        Assert.Contains("Razón social", formulario)
        Assert.Contains("placeholder=""Escriba la razón social""", formulario)
        Assert.Contains("Librería del Puerto", formulario)
    End Sub

    <Fact>
    Public Sub J20_the_properties_of_a_tab_block_design_element_and_data_type_are_loaded_changed_and_shown()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        ' A new form has a single tab, titled "Diseño short".
        Dim tab As String = pBloque(nombre, "Diseño " & nombre.Substring(9))
        Dim tipo As Integer = pTipoDeDatos("SELECT 'k1', 'Opción uno'")
        ' A field's nbelem is split on "*": creation mode (1 new column, 2 existing column, 3 copy
        ' of a field), column, data type id, a yes/no, title, help, and further values.
        ' AddNewElem's type is 0 form, 1 field, 2 text, 3 block, 4 tab, and it answers the new id
        ' as text.
        Assert.IsType(Of String)(pDisenar("AddNewElem", cookies, "nbelem", "2*prioridad*" & tipo & "*true*prioridad***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1))
        ' A tab needs no parent, so idbloque is empty. The block below goes into the tab and the
        ' text into the block.
        Dim tab2 As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", "", "type", 4))
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", tab2, "type", 3))
        Dim texto As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", bloque, "type", 2))
        Dim diseno As String = CStr(pDisenar("CargarFormDiseno", cookies, "nbForm", nombre))
        ' Every data type the form uses is listed as "TD"+id with its title.
        Assert.Contains("<span id='TD" & tipo & "' class='PWDTipoDLink'>[" & tipo & "] Tipo " & tipo & "</span>", diseno)

        ' Each kind's properties, with its value and its kind and id for changeProp.
        Assert.Contains("data-tp='TAB' data-id='" & tab2 & "'", CStr(pDisenar("CargarPropTAB", cookies, "IdTipoDato", "TAB" & tab2)))
        ' A yes/no property the design may not change is ticked only when it is on.
        pValor("INSERT INTO wf_catalogpropiedadposible (tipocomponente, nombre, titulo, grupo, tipovalor, modificablexdisenio) VALUES ('T', 'pruebafija', 'Prueba fija', '¬Definición', 1, false)")
        pLimpiar.Add("DELETE FROM wf_catalogpropiedadposible WHERE nombre = 'pruebafija'")
        Assert.Contains("<input type ='checkbox' disabled/>", CStr(pDisenar("CargarPropTAB", cookies, "IdTipoDato", "TAB" & tab2)))
        Assert.Contains("data-tp='BL' data-id='" & bloque & "'", CStr(pDisenar("CargarPropBloque", cookies, "IdTipoDato", "BL" & bloque)))
        Dim propsTexto As String = CStr(pDisenar("CargarPropED", cookies, "IdED", "ED" & texto))
        Assert.Contains("value=""Nuevo texto""", propsTexto)
        Assert.Contains("data-tp='ED' data-id='" & texto & "'", propsTexto)
        Dim propsTipo As String = CStr(pDisenar("CargarPropTipoDato", cookies, "IdTipoDato", "TD" & tipo))
        Assert.Contains("afectarán a otros campos que usen este tipo de dato", propsTipo)
        ' The SQL sits HTML-encoded inside a textarea, so it is decoded before comparing.
        Assert.Contains("SELECT 'k1', 'Opción uno'</textarea>", HttpUtility.HtmlDecode(propsTipo))

        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "TAB", "IdElem", tab2, "IdProp", "titulo", "val", "Condiciones"))
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "BL", "IdElem", bloque, "IdProp", "ncollg", "val", "6"))
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "ED", "IdElem", texto, "IdProp", "titulo", "val", "Lea las condiciones"))
        ' Changing sqlitems of the data type alters the combo's options. The form then shows k2
        ' and not k1, which proves the options are read from the type when the form is rendered.
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "TD", "IdElem", CStr(tipo), "IdProp", "sqlitems", "val", "SELECT 'k2', 'Opción dos'"))
        Assert.Equal(6, CInt(pValor("SELECT ncollg FROM wf_catalogformulariobloque WHERE id = @p0", CInt(bloque))))

        Dim formulario As String = pVer(nombre, cookies)
        Assert.Contains("Condiciones", formulario)
        Assert.Contains("Lea las condiciones", formulario)
        Assert.Contains("data-value=""k2""", formulario)
        Assert.DoesNotContain("data-value=""k1""", formulario)
    End Sub

    <Fact>
    Public Sub J20_tabs_blocks_texts_and_fields_are_added_and_the_columns_not_yet_in_the_form_are_listed()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        Dim tab As String = pBloque(nombre, "Diseño " & nombre.Substring(9))
        ' Lists the table's columns that no field uses yet, each labelled "name [type]  length".
        Assert.Contains("{""label"":""telefono [character varying]  20"",""value"":""telefono""", CStr(pDisenar("CargarColumnaNoExistente", cookies, "idvsesion", CLAVE, "nbform", nombre)))

        ' A field over a column of the table; another over the same column (a copy, read only).
        Dim campo As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "2*telefono*28*true*teléfono de contacto*Llame de 9 a 14**true*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1))
        Dim copia As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "3*telefono*1*true*teléfono (copia)***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1))
        Dim tab2 As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", "", "type", 4))
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", tab2, "type", 3))
        Dim texto As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", bloque, "type", 2))
        ' The title is saved with its first letter capitalised ("teléfono de contacto" becomes
        ' "Teléfono de contacto"). Booleans and ids come back as SQL text.
        Assert.Equal("telefono|Teléfono de contacto|28|true|Llame de 9 a 14|" & tab, pFila("SELECT columnname || '|' || titulo || '|' || idtipodatos || '|' || obligatorio || '|' || ayuda || '|' || idbloque FROM wf_catalogcampo WHERE id = @p0", CInt(campo)))
        ' Although the copy asked for type 1, it keeps the original's type 28, and it is
        ' read-only.
        Assert.Equal("telefono|28|true", pFila("SELECT columnname || '|' || idtipodatos || '|' || sololectura FROM wf_catalogcampo WHERE id = @p0", CInt(copia)))
        ' Not piled up: each new field under the last one, with a width, on a form with a size.
        Assert.Equal("40|20|200|90|760|420", pFila("SELECT c.ptop || '|' || c.pleft || '|' || c.width || '|' || d.ptop || '|' || f.ancho || '|' || f.alto FROM wf_catalogcampo c, wf_catalogcampo d, wf_catalogformulario f WHERE c.id = @p0 AND d.id = @p1 AND f.nombre = @p2", CInt(campo), CInt(copia), nombre))
        Assert.Equal(tab2, pFila("SELECT idbloquepadre FROM wf_catalogformulariobloque WHERE id = @p0", CInt(bloque)))
        ' A text is named "ED"+id and titled "Nuevo texto" by default.
        Assert.Equal("ED" & texto & "|Nuevo texto|" & bloque, pFila("SELECT nombre || '|' || titulo || '|' || idbloque FROM wf_catalogelementodiseno WHERE id = @p0", CInt(texto)))

        Assert.DoesNotContain("""value"":""telefono""", CStr(pDisenar("CargarColumnaNoExistente", cookies, "idvsesion", CLAVE, "nbform", nombre)))
        ' Each entry is an array. Item 0 is the column and item 5 the title.
        Dim existentes As Object() = CType(pDisenar("CargarCampoExistente", cookies, "idvsesion", CLAVE, "nbform", nombre), Object())
        Assert.Contains(existentes, Function(c) CStr(CType(c, Object())(0)) = "telefono" AndAlso CStr(CType(c, Object())(5)) = "Teléfono de contacto")

        Dim formulario As String = pVer(nombre, cookies)
        Assert.Contains("Teléfono de contacto", formulario)
        Assert.Contains("Teléfono (copia)", formulario)
        Assert.Contains("Nuevo tab", formulario)
        Assert.Contains("Nuevo texto", formulario)
        ' Both fields are bound to telefono, so the record's value shows in two inputs.
        Assert.Equal(2, Regex.Matches(formulario, "value=""928000000""").Count)
    End Sub

    <Fact>
    Public Sub J20_a_field_on_a_new_column_adds_the_column_to_the_table()
        ' A table of the test's own. Its DROP is queued in pLimpiar, which Dispose runs after
        ' deleting the forms over it.
        Dim tabla As String = "dis_t" & Guid.NewGuid().ToString("N").Substring(0, 10)
        pEjecutar("CREATE TABLE " & tabla & " (id serial PRIMARY KEY, nombre varchar(100))")
        pLimpiar.Add("DROP TABLE IF EXISTS " & tabla)
        pEjecutar("INSERT INTO " & tabla & " (nombre) VALUES ('Primero')")
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, aTabla:=tabla)
        ' Substring(tabla.Length + 1) strips "table." to get the short name in the tab's title.
        Dim tab As String = pBloque(nombre, "Diseño " & nombre.Substring(tabla.Length + 1))

        ' Mode 1 with data type 4 creates the column importe in the table, as numeric.
        Assert.IsType(Of String)(pDisenar("AddNewElem", cookies, "nbelem", "1*importe*4*true*importe pendiente***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1))
        Assert.Equal("numeric", pValor("SELECT data_type FROM information_schema.columns WHERE table_name = @p0 AND column_name = 'importe'", tabla))
        pEjecutar("UPDATE " & tabla & " SET importe = 12.5")
        ' The table is new and serial starts at 1, so the only record has id 1.
        Dim formulario As String = HttpUtility.HtmlDecode([Get]("/WFFormulario.aspx?form=" & nombre & "&id=1", cookies))
        Assert.Contains("Importe pendiente", formulario)
        ' The pattern accepts a comma or a point and an optional trailing zero, since the number's
        ' rendering depends on culture.
        Assert.Matches("value=""12[.,]50?""", formulario)
    End Sub

    <Fact>
    Public Sub J20_a_copy_of_a_field_takes_a_name_no_field_of_the_form_has_also_after_a_field_is_deleted()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        Dim tab As String = pBloque(nombre, "Diseño " & nombre.Substring(9))
        pDisenar("AddNewElem", cookies, "nbelem", "2*nombre*1*true*nombre***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1)
        pDisenar("AddNewElem", cookies, "nbelem", "2*email*15*true*correo***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1)
        ' A copy of email must not reuse "email", so it gets "email_3".
        pDisenar("AddNewElem", cookies, "nbelem", "3*email*1*true*correo (1)***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1)
        ' A field is deleted by its name, not by its id.
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", "nombre", "type", 1))
        ' After the delete, two fields remain, but "email_3" is taken, so the new copy gets
        ' "email_4" rather than a name already in the form.
        Assert.Matches("^\d+$", CStr(pDisenar("AddNewElem", cookies, "nbelem", "3*email*1*true*correo (2)***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1)))
        Assert.Equal("email:Correo|email_3:Correo (1)|email_4:Correo (2)", pFila("SELECT string_agg(c.nombre || ':' || c.titulo, '|' ORDER BY c.id) FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0", nombre))
    End Sub

    <Fact>
    Public Sub J20_fields_texts_and_blocks_are_deleted_and_a_tab_only_when_its_blocks_are_empty()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        Dim tab2 As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", "", "type", 4))
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", tab2, "type", 3))
        Dim campo As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "2*email*15*true*correo***false*false", "idvsesion", CLAVE, "idbloque", bloque, "type", 1))
        Dim texto As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", bloque, "type", 2))
        Dim otro As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "2*web*25*true*web***false*false", "idvsesion", CLAVE, "idbloque", bloque, "type", 1))

        ' The tab still holds a block with fields and a text, so it is not deleted and the answer
        ' is False.
        Assert.Equal(False, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", tab2, "type", 4))
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", texto, "type", 2))
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", "web", "type", 1))
        ' Deleting a field that is already gone answers False.
        Assert.Equal(False, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", "web", "type", 1))
        Assert.Equal(0, CInt(pValor("SELECT count(*) FROM wf_catalogelementodiseno WHERE id = @p0", CInt(texto))))
        Assert.Equal(0, CInt(pValor("SELECT count(*) FROM wf_catalogcampo WHERE id = @p0", CInt(otro))))

        ' A block goes, and what it held stays in its tab.
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", bloque, "type", 3))
        Assert.Equal(0, CInt(pValor("SELECT count(*) FROM wf_catalogformulariobloque WHERE id = @p0", CInt(bloque))))
        ' The field that was in the deleted block now hangs from the tab.
        Assert.Equal(tab2, pFila("SELECT idbloque FROM wf_catalogcampo WHERE id = @p0", CInt(campo)))

        ' An empty tab goes.
        Dim tab3 As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", "", "type", 4))
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", tab3, "type", 4))
        Assert.Equal(0, CInt(pValor("SELECT count(*) FROM wf_catalogformulariobloque WHERE id = @p0", CInt(tab3))))
        Dim formulario As String = pVer(nombre, cookies)
        Assert.Contains("pedidos@libreria.example", formulario)
        ' The value of the deleted web field no longer appears in the form.
        Assert.DoesNotContain("https://libreria.example", formulario)
    End Sub

    <Fact>
    Public Sub J20_a_form_is_copied_with_or_without_its_calculations_and_deleted_unless_a_phase_shows_it()
        Dim cookies As CookieContainer = pDisenador()
        Dim sinCalculos As String = pFormularioNuevo(cookies)
        ' With all four flags at 0, the copy takes the fields without their calculations, as the
        ' "|0" checks below show.
        Assert.Equal("", pDisenar("CopyForm", cookies, "nbformOrigen", "ej_ficha.calculos", "nbFormDestino", sinCalculos, "PACampo", 0, "CalcCampo", 0, "PAForm", 0, "CalcForm", 0, "idvsesion", CLAVE))
        ' Through pFormularioNuevo, the copy runs with every flag at 1.
        Dim conCalculos As String = pFormularioNuevo(cookies, "ej_ficha.calculos")
        Const CAMPOS As String = "SELECT count(*) || '|' || count(c.calculo) FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0"
        Const BOTONES As String = "SELECT count(*) || '|' || count(e.calculo_onclick) FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE f.nombre = @p0"
        ' The copy has the same number of fields and of field calculations as the source. The same
        ' holds for design elements with onclick calculations and for the form's own calculation.
        Assert.Equal(pFila(CAMPOS, "ej_ficha.calculos"), pFila(CAMPOS, conCalculos))
        Assert.Equal(pFila(BOTONES, "ej_ficha.calculos"), pFila(BOTONES, conCalculos))
        Assert.Equal(pFila("SELECT calculo FROM wf_catalogformulario WHERE nombre = @p0", "ej_ficha.calculos"), pFila("SELECT calculo FROM wf_catalogformulario WHERE nombre = @p0", conCalculos))
        ' Onto itself a form stays as it is.
        Assert.Equal("", pDisenar("CopyForm", cookies, "nbformOrigen", conCalculos, "nbFormDestino", conCalculos, "PACampo", 1, "CalcCampo", 1, "PAForm", 1, "CalcForm", 1, "idvsesion", CLAVE))
        Assert.Equal(pFila(CAMPOS, "ej_ficha.calculos"), pFila(CAMPOS, conCalculos))
        Assert.Equal(pFila(BOTONES, "ej_ficha.calculos"), pFila(BOTONES, conCalculos))
        Assert.EndsWith("|0", pFila(CAMPOS, sinCalculos))
        Assert.EndsWith("|0", pFila(BOTONES, sinCalculos))
        Assert.Equal("", pFila("SELECT calculo FROM wf_catalogformulario WHERE nombre = @p0", sinCalculos))
        ' Every field title of the source must appear in the form rendered from the copy made
        ' without calculations.
        Dim titulos As String = pFila("SELECT string_agg(titulo, '|' ORDER BY orden, id) FROM wf_catalogcampo c WHERE c.idformulario = (SELECT id FROM wf_catalogformulario WHERE nombre = @p0)", "ej_ficha.calculos")
        Dim formulario As String = pVer(sinCalculos, cookies)
        For Each titulo As String In titulos.Split("|"c)
            Assert.Contains(titulo, formulario)
        Next

        ' The form open in the designer goes, unless a phase of a process shows it; the page then
        ' no longer opens it again.
        pDisenar("CargarFormDiseno", cookies, "nbForm", conCalculos)
        Assert.Matches("id=""WFDiseno_FormularioInicial""[^>]*value=""" & Regex.Escape(conCalculos) & """", [Get]("/WFDiseno.aspx", cookies))
        ' A process phase that shows the form, through catalogformulariodesigner, blocks its
        ' deletion. The process row is queued for cleanup.
        Dim proceso As Integer = CInt(pValor("INSERT INTO wf_catalogproceso (nombre) VALUES (@p0) RETURNING id", "Proceso " & conCalculos))
        pLimpiar.Add("DELETE FROM wf_catalogproceso WHERE id = " & proceso)
        pEjecutar("INSERT INTO wf_catalogfase (idcatalogproceso, nombre, catalogformulariodesigner) VALUES (@p0, 'Fase', @p1)", proceso, conCalculos)
        Assert.Equal(False, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", conCalculos, "type", 0))
        Assert.Equal(1, CInt(pValor("SELECT count(*) FROM wf_catalogformulario WHERE nombre = @p0", conCalculos)))
        pEjecutar("DELETE FROM wf_catalogfase WHERE idcatalogproceso = @p0", proceso)
        Dim id As Integer = CInt(pValor("SELECT id FROM wf_catalogformulario WHERE nombre = @p0", conCalculos))
        ' Once the phase is gone, deleting (type 0) removes the form together with its fields and
        ' blocks.
        Assert.Equal(True, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", conCalculos, "type", 0))
        Assert.Equal("0|0|0", pFila("SELECT (SELECT count(*) FROM wf_catalogformulario WHERE id = @p0) || '|' || (SELECT count(*) FROM wf_catalogcampo WHERE idformulario = @p0) || '|' || (SELECT count(*) FROM wf_catalogformulariobloque WHERE idformulario = @p0)", id))
        ' The designer no longer holds a form, so ActualizarFormulario answers "no data" and the
        ' page's initial-form input has no value.
        Assert.Equal("no data", pDisenar("ActualizarFormulario", cookies, "vsesion", CLAVE, "nbform", conCalculos, "idform", ""))
        Assert.Matches("id=""WFDiseno_FormularioInicial"" name=""WFDiseno_FormularioInicial"" />", [Get]("/WFDiseno.aspx", cookies))
    End Sub

    <Fact>
    Public Sub J20_a_copy_takes_the_properties_of_the_blocks_and_design_elements_only_when_asked()
        Dim cookies As CookieContainer = pDisenador()
        Dim origen As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        ' The sample form has a design element, and pFila returns the first row's id.
        Dim aviso As String = pFila("SELECT e.id FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE f.nombre = @p0", origen)
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", pBloque(origen, "Datos generales"), "type", 3))
        Assert.Equal("Refresh();", pDisenar("changeProp", cookies, "TpElem", "BL", "IdElem", bloque, "IdProp", "min_height", "val", "150"))
        ' The touch property of the design element is not a column, so the answer is "" and it is
        ' stored as a property.
        Assert.Equal("", pDisenar("changeProp", cookies, "TpElem", "ED", "IdElem", aviso, "IdProp", "touch", "val", "1"))
        Assert.Equal(True, pResponsive("ConvertToResponsive", cookies, origen, Nothing, 0, "mode", "1"))

        Const PROPIEDADES As String = "SELECT string_agg(p.tipocomponente || ':' || p.nombre || '=' || p.valor, ',' ORDER BY p.tipocomponente) FROM wf_catalogpropiedad p JOIN wf_catalogformulario f ON f.id = p.idformulario WHERE f.nombre = @p0 AND p.tipocomponente IN ('B', 'E')"
        Dim todo As String = pFormularioNuevo(cookies, origen)
        ' With every flag at 1, the copy takes the block (B) and design element (E) properties.
        Assert.Equal("B:min_height=150,E:touch=1", pFila(PROPIEDADES, todo))
        ' The block's min_height is rendered as inline CSS in pixels.
        Assert.Contains("min-height:150px", pVer(todo, cookies))
        Dim nada As String = pFormularioNuevo(cookies)
        ' With PACampo and PAForm at 0 and the calculation flags at 1, no block or element
        ' property is copied.
        Assert.Equal("", pDisenar("CopyForm", cookies, "nbformOrigen", origen, "nbFormDestino", nada, "PACampo", 0, "CalcCampo", 1, "PAForm", 0, "CalcForm", 1, "idvsesion", CLAVE))
        Assert.Equal("", pFila(PROPIEDADES, nada))
    End Sub

    <Fact>
    Public Sub J20_the_XML_of_a_form_is_made_again_from_its_fields_and_read_as_a_file()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        Dim tab As String = pBloque(nombre, "Diseño " & nombre.Substring(9))
        Assert.IsType(Of String)(pDisenar("AddNewElem", cookies, "nbelem", "2*localidad*1*true*localidad***false*false", "idvsesion", CLAVE, "idbloque", tab, "type", 1))

        ' ActualizarXML rebuilds the form's esquemaxml from its fields. The new field appears
        ' there as "localidad=localidad;".
        Assert.Equal("Esquema XML de [" & nombre & "] actualizado correctamente", pDisenar("ActualizarXML", cookies, "nbform", nombre))
        Assert.Contains("localidad=localidad;", pFila("SELECT esquemaxml FROM wf_catalogformulario WHERE nombre = @p0", nombre))
        ' LeerXML writes the schema of the form held in the designer to /TmpFiles/ under the
        ' form's name and answers that path.
        Dim ruta As String = CStr(pDisenar("LeerXML", cookies, "idvsesion", CLAVE))
        Assert.Equal("/TmpFiles/" & nombre & ".xml", ruta)
        Dim xml As String = [Get](ruta, cookies)
        ' The file may start with a byte-order mark, which is removed before checking the comment
        ' that names the form.
        Assert.StartsWith("<!---" & nombre & "-->", xml.TrimStart(ChrW(&HFEFF)))
        Assert.Contains("<formulario id=""", xml)
        Assert.Matches("<campo [^>]*nombre=""localidad""[^>]*titulo=""Localidad""", xml)
        ' While the designer holds a form, ActualizarFormulario answers "ok".
        Assert.Equal("ok", pDisenar("ActualizarFormulario", cookies, "vsesion", CLAVE, "nbform", nombre, "idform", ""))

        ' A form that does not exist has no XML nor design.
        Assert.Equal("El formulario no existe" & vbCrLf & "ej_ficha.noexiste", pDisenar("ActualizarXML", cookies, "nbform", "ej_ficha.noexiste"))
        Assert.Equal("<h3 id='hnoform' data-name='ej_ficha.noexiste'>El formulario no existe:ej_ficha.noexiste</h3>", pDisenar("CargarFormDiseno", cookies, "nbForm", "ej_ficha.noexiste"))
    End Sub

    <Fact>
    Public Sub J20_the_dialogs_list_the_data_types_the_forms_to_copy_from_and_the_forms_for_the_code_editor()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies)
        Dim tipo As Integer = pTipoDeDatos("SELECT 'k1', 'Uno'")
        ' Each entry is id, name and field kind. The type made by pTipoDeDatos has kind 10.
        Dim tipos As Object() = CType(pDisenar("CargarListaTipos", cookies, "idvsesion", CLAVE), Object())
        Assert.Contains(tipos, Function(t) String.Join("|", CType(t, Object())) = tipo & "|Tipo " & tipo & "|10")

        ' With same=True, every form of the open form's table is listed, including the open one
        ' with "exist":false, and forms of other tables are left out.
        Dim mismaTabla As String = CStr(pDisenar("CargarListaFormulariosMismaTabla", cookies, "idvsesion", CLAVE, "nbform", nombre, "same", True, "value", ""))
        Assert.Contains("{""label"":""" & nombre & """,""value"":""" & nombre & """,""active"":true,""exist"":false}", mismaTabla)
        Assert.Contains("""value"":""ej_ficha.ficha""", mismaTabla)
        Assert.DoesNotContain("ej_fichalinea.linea", mismaTabla)
        ' With same=False, "value" filters the forms of other tables by text.
        Assert.Equal("[{""label"":""ej_fichalinea.linea"",""value"":""ej_fichalinea.linea"",""active"":true,""exist"":false}]",
                     pDisenar("CargarListaFormulariosMismaTabla", cookies, "idvsesion", CLAVE, "nbform", nombre, "same", False, "value", "fichalinea"))
        ' The code editor gets one snippet per form: a comment line, "snippet PLAN.FORM.name" and
        ' the quoted name, separated by CRLF.
        Assert.Contains("# FORM " & nombre & " " & vbCrLf & "snippet PLAN.FORM." & nombre & vbCrLf & vbTab & "'" & nombre & "'" & vbCrLf, CStr(pDisenar("CargarListaFormulariosEditor", cookies)))
    End Sub

    <Fact>
    Public Sub J20_a_property_is_not_changed_when_it_or_its_element_is_unknown_or_the_value_is_of_the_wrong_kind()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        Dim tab As String = pBloque(nombre, "Datos generales")
        ' Every refusal is a showError script. F refuses an unknown property and any form other
        ' than the one open. An unknown kind and ids outside the form are refused with their own
        ' messages.
        Assert.Equal("showError('La propiedad no existe:color','');", pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", nombre, "IdProp", "color", "val", "x"))
        Assert.Equal("showError('El formulario a modificar no coincide con el abierto','');", pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", "ej_ficha.ficha", "IdProp", "titulo", "val", "x"))
        Assert.Equal("showError('Tipo de elemento no definido','');", pDisenar("changeProp", cookies, "TpElem", "X", "IdElem", nombre, "IdProp", "titulo", "val", "x"))
        Assert.Equal("showError('El tab no pertenece al formulario:999999','');", pDisenar("changeProp", cookies, "TpElem", "TAB", "IdElem", "999999", "IdProp", "titulo", "val", "x"))
        Assert.Equal("showError('El tipo de dato no está asociado al formulario:999999','');", pDisenar("changeProp", cookies, "TpElem", "TD", "IdElem", "999999", "IdProp", "nombre", "val", "x"))
        ' The values are checked by kind: an integer, yes/no, a key of the combo.
        Assert.Equal("showError('Error al modificar la propiedad [F] ncol [1] a [dos]\r\nncol: INT','');", pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", nombre, "IdProp", "ncol", "val", "dos"))
        Assert.Equal("showError('Error al modificar la propiedad [TAB] visible [1] a [quizá]\r\nvisible: 0/1','');", pDisenar("changeProp", cookies, "TpElem", "TAB", "IdElem", tab, "IdProp", "visible", "val", "quizá"))
        Assert.Equal("showError('Error al modificar la propiedad [F] estilo [0] a [99]\r\nestilo: 99','');", pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", nombre, "IdProp", "estilo", "val", "99"))
        ' Nothing was written: ncol is still 1, estilo 0, and the tab visible.
        Assert.Equal("1|0|true", pFila("SELECT f.ncol || '|' || f.estilo || '|' || b.visible FROM wf_catalogformulario f JOIN wf_catalogformulariobloque b ON b.idformulario = f.id WHERE b.id = @p0", CInt(tab)))
        ' A field is found by its name or by its column, or not at all.
        Assert.Equal("showError('El campo no pertenece al formulario:','');", pDisenar("changeProp", cookies, "TpElem", "C", "IdElem", "ninguno", "IdProp", "titulo", "val", "x"))
    End Sub

    <Fact>
    Public Sub J20_a_new_field_or_form_is_not_made_from_a_wrong_definition()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        Dim tab As String = pBloque(nombre, "Datos generales")
        ' The count taken before the bad definitions must be the same afterwards.
        Dim campos As Object = pValor("SELECT count(*) FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0", nombre)
        ' Each pair is an nbelem and its error. Column names come back upper-cased in the
        ' messages, and the definitions fail for too few parts, an unknown mode, a name with a
        ' space, no data type, an existing field, and copying a field the form lacks.
        For Each caso As String() In {New String() {"2*nif*1", "ERROR:Nº de parámetros insuficiente"},
                                      New String() {"5*nif*1*true*nif***false*false", "ERROR:Seleccione modo creación del campo válida"},
                                      New String() {"2*mi columna*1*true*x***false*false", "ERROR:Nombre no válido"},
                                      New String() {"2*nif**true*x***false*false", "ERROR:Seleccione tipo de campo"},
                                      New String() {"2*nombre*1*true*x***false*false", "ERROR:El campo ya existe: NOMBRE"},
                                      New String() {"3*ninguna*1*true*x***false*false", "ERROR:El campo no pertenece al formulario: NINGUNA"}}
            Assert.Equal(caso(1), pDisenar("AddNewElem", cookies, "nbelem", caso(0), "idvsesion", CLAVE, "idbloque", tab, "type", 1))
        Next
        Assert.Equal(campos, pValor("SELECT count(*) FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0", nombre))

        ' A form's nbelem is "table|key|short name". Too few parts, a name already in use, a
        ' space, an unknown column or an unknown table are each refused.
        For Each caso As String() In {New String() {"ej_ficha|id", "ERROR:Nº de parámetros insuficiente"},
                                      New String() {"ej_ficha|id|" & nombre.Substring(9), "ERROR:Ya existe un formulario con ese nombre"},
                                      New String() {"ej_ficha|id|otra ficha", "ERROR:Nombre no válido[Form Name]"},
                                      New String() {"ej_ficha|codigo|otra", "ERROR:No existe la tabla o columna"},
                                      New String() {"ej_nada|id|otra", "ERROR:No existe la tabla o columna"}}
            Assert.Equal(caso(1), pDisenar("AddNewElem", cookies, "nbelem", caso(0), "idvsesion", CLAVE, "idbloque", "", "type", 0))
        Next
        Assert.Equal(0, CInt(pValor("SELECT count(*) FROM wf_catalogformulario WHERE nombre IN ('ej_ficha.otra', 'ej_nada.otra')")))
    End Sub

    <Fact>
    Public Sub J20_without_the_designer_in_the_session_nothing_is_designed_and_a_user_without_permission_gets_no_designer()
        ' This user has no permission to design, so the page leaves the designer out of the
        ' session.
        Dim cookies As CookieContainer = Sesion("agarcia", "agarcia")
        Dim pagina As String = HttpUtility.HtmlDecode([Get]("/WFDiseno.aspx?form=ej_ficha.ficha", cookies))
        Assert.Contains("No tiene permiso para diseñar formularios", pagina)
        Assert.DoesNotContain("id=""PWDDisenador""", pagina)

        ' With no designer in the session, the methods answer this expired-session error, "no
        ' data", False or a title error instead of changing anything.
        Dim caducada As String = "showError('Debido a un tiempo de inactividad la sesión ha caducado. Si quiere continuar deberá identificarse de nuevo','');"
        Assert.StartsWith(caducada, CStr(pDisenar("changeProp", cookies, "TpElem", "F", "IdElem", "ej_ficha.ficha", "IdProp", "titulo", "val", "x")))
        Assert.Contains(caducada, CStr(pDisenar("CargarPropForm", cookies, "IdE", "ej_ficha.ficha")))
        Assert.Equal("no data", pDisenar("ActualizarFormulario", cookies, "vsesion", CLAVE, "nbform", "ej_ficha.ficha", "idform", ""))
        Assert.Equal(False, pDisenar("DeleteElem", cookies, "idvsesion", CLAVE, "idelem", "ej_ficha.ficha", "type", 0))
        Assert.Equal("[Error al recuperar título]", pResponsive("GetLabel", cookies, "ej_ficha.ficha", "nombre", 1))
        Assert.Equal(False, pResponsive("ConvertToResponsive", cookies, "ej_ficha.ficha", Nothing, 0, "mode", "1"))
        ' The sample form keeps its title and its rendering mode 0.
        Assert.Equal("Ficha de ejemplo|0", pFila("SELECT titulo || '|' || modorenderizacion FROM wf_catalogformulario WHERE nombre = 'ej_ficha.ficha'"))

        ' Without a session the page sends to the start.
        Assert.DoesNotContain("id=""HiddenCurrentValueFormXPage""", [Get]("/WFDiseno.aspx?form=ej_ficha.ficha"))
    End Sub

    <Fact>
    Public Sub J21_ConvertToResponsive_makes_the_form_render_in_the_grid_and_back()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        Assert.Equal(True, pResponsive("ConvertToResponsive", cookies, nombre, Nothing, 0, "mode", "1"))
        ' Converting sets modorenderizacion to 1 and gives the field nombre 12 columns on xs and 6
        ' on sm, md and lg.
        Assert.Equal("1|12|6|6|6", pFila("SELECT f.modorenderizacion || '|' || c.ncolxs || '|' || c.ncolsm || '|' || c.ncolmd || '|' || c.ncollg FROM wf_catalogformulario f JOIN wf_catalogcampo c ON c.idformulario = f.id WHERE f.nombre = @p0 AND c.nombre = 'nombre'", nombre))
        Assert.Contains("<span class=""PWDNodeTreeResponsive"">" & nombre & "</span></li>", CStr(pDisenar("CargarTablasForm", cookies, "filtro", nombre)))
        Assert.Contains("id=""DIVControlFormulario""", CStr(pDisenar("CargarFormDiseno", cookies, "nbForm", nombre)))

        Dim formulario As String = pVer(nombre, cookies)
        Assert.Equal(" col-xs-12 col-sm-6 col-md-6 col-lg-6  PWResponsiveCell ", pCelda(formulario, "nombre"))
        Assert.Contains("Librería del Puerto", formulario)
        ' In the designer the form's tab bar stays over the design, not over the toolbar, and its
        ' tabs take real clicks: a tab is shown, then chosen, and moved with its arrow.
        Using N As New Navegador()
            N.Abrir("/WFDiseno.aspx?form=" & nombre)
            Assert.True(N.Esperar(Function() CBool(N.Script("return $('#PWDDiseno .nav-tabs').length > 0;"))))
            ' The point at the centre of the toolbar button must hit the button itself, so no tab
            ' bar covers it.
            Assert.Equal("No responsive", N.Script("var r = $('#PWDBarra button:contains(""No responsive"")')[0].getBoundingClientRect(); return document.elementFromPoint(r.left + r.width / 2, r.top + r.height / 2).textContent;"))
            ' The visible "Listas" link is looked up on every call, so the second click gets the
            ' element as it is after the first.
            Dim Listas = Function() N.Driver.FindElements(OpenQA.Selenium.By.XPath("//div[@id='PWDDiseno']//ul[contains(@class,'nav-tabs')]//a[.//span[text()='Listas']]")).First(Function(e) e.Displayed)
            Listas().Click()
            Listas().Click()
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("#PWDRespTab button")).Click()
            Assert.True(N.Esperar(Function() pFila(ORDEN, nombre) = "Datos generales|Listas|Números y fechas|Documentos|Líneas"))
        End Using

        ' As a list, every tab that its calculation keeps is shown, one after another.
        Dim id As Integer = CInt(pValor("SELECT id FROM wf_catalogformulario WHERE nombre = @p0", nombre))
        ' Two tabs get an onload calculation that returns visible 0. With the vertical consecutive
        ' list style, the form must leave their fields out and show the others.
        pValor("UPDATE wf_catalogformulariobloque SET calculo_onload = 'SELECT 0 AS visible' WHERE idformulario = @p0 AND titulo IN ('Datos generales', 'Listas')", id)
        pValor("UPDATE wf_catalogformulario SET estilo = @p0 WHERE id = @p1", CInt(_Apunte.cCatalogFormulario.eEstiloTabs.LISTA_VERTICAL_CONSECUTIVA), id)
        ' The highest sys_log id before rendering, so only errors logged by this rendering are
        ' counted.
        Dim desde As Long = CLng(pValor("SELECT COALESCE(MAX(id), 0) FROM sys_log"))
        formulario = pVer(nombre, cookies)
        Assert.Contains("id=""CNcol_notas_", formulario)
        Assert.DoesNotContain("id=""CNcol_color_", formulario)
        Assert.DoesNotContain("id=""CNcol_nombre_", formulario)
        Assert.Equal(0L, CLng(pValor("SELECT COUNT(*) FROM sys_log WHERE id > @p0 AND tipo = 'ERROR'", desde)))
        ' The onload calculations are cleared so that the later rendering shows every tab.
        pValor("UPDATE wf_catalogformulariobloque SET calculo_onload = NULL WHERE idformulario = @p0", id)

        Assert.Equal(True, pResponsive("ConvertToResponsive", cookies, nombre, Nothing, 0, "mode", "0"))
        formulario = pVer(nombre, cookies)
        Assert.DoesNotContain("PWResponsiveCell", formulario)
        Assert.Contains("Librería del Puerto", formulario)
    End Sub

    <Fact>
    Public Sub J21_titles_columns_order_and_blocks_changed_in_the_responsive_designer_show_in_the_form()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        Dim tab As String = pBloque(nombre, "Datos generales")
        Dim aviso As String = pFila("SELECT e.id FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE f.nombre = @p0", nombre)
        Assert.Equal(True, pResponsive("ConvertToResponsive", cookies, nombre, Nothing, 0, "mode", "1"))
        pDisenar("CargarFormDiseno", cookies, "nbForm", nombre)

        ' GetInformation answers an array of six values: Nothing, the grid classes, "True", "1",
        ' "Texto" and "1".
        Assert.Equal(New Object() {Nothing, " col-xs-12 col-sm-6 col-md-6 col-lg-6 ", "True", "1", "Texto", "1"}, pResponsive("GetInformation", cookies, nombre, "nombre", 1))
        Assert.Equal("Nombre", pResponsive("GetLabel", cookies, nombre, "nombre", 1))
        Assert.Equal(True, pResponsive("SetLabel", cookies, nombre, "nombre", 1, "value", "Razón social"))
        Assert.Equal(True, pResponsive("SetLabel", cookies, nombre, aviso, 2, "value", "Obligatorios en negrita"))
        ' "+" raises md and lg by one (6 to 7) and leaves xs and sm alone. A number, as for
        ' telefono, sets md and lg to it.
        Assert.Equal(" col-xs-12 col-sm-6 col-md-7 col-lg-7 ", pResponsive("ChangeNCol", cookies, nombre, "nombre", 1, "value", "+"))
        Assert.Equal(" col-xs-12 col-sm-6 col-md-4 col-lg-4 ", pResponsive("ChangeNCol", cookies, nombre, "telefono", 1, "value", "4"))
        ' Order 1 places telefono before nombre, as the rendered form shows.
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, "telefono", 1, "value", 1))
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", tab, "type", 3))
        ' The designer is loaded again after the block is added, before the responsive methods
        ' address the block.
        pDisenar("CargarFormDiseno", cookies, "nbForm", nombre)
        Assert.Equal(True, pResponsive("SetLabel", cookies, nombre, bloque, 3, "value", "Contacto en la web"))
        ' The field web moves from the tab into the new block at position 0, so the block's title
        ' renders before it.
        Assert.Equal(True, pResponsive("ChangeBlock", cookies, nombre, "web", 1, "nbBloqueOrigen", tab, "nbBloqueDestino", bloque, "orden", 0))
        Assert.Equal(bloque, pFila("SELECT c.idbloque FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0 AND c.nombre = 'web'", nombre))

        Dim formulario As String = pVer(nombre, cookies)
        Assert.Contains("Razón social", formulario)
        Assert.Contains("Obligatorios en negrita", formulario)
        Assert.Contains("Contacto en la web", formulario)
        Assert.Equal(" col-xs-12 col-sm-6 col-md-7 col-lg-7  PWResponsiveCell ", pCelda(formulario, "nombre"))
        Assert.Equal(" col-xs-12 col-sm-6 col-md-4 col-lg-4  PWResponsiveCell ", pCelda(formulario, "telefono"))
        Assert.True(formulario.IndexOf("id=""CNcol_telefono_") < formulario.IndexOf("id=""CNcol_nombre_"))
        Assert.True(formulario.IndexOf("Contacto en la web") < formulario.IndexOf("id=""CNcol_web_"))
    End Sub

    <Fact>
    Public Sub J21_the_responsive_designer_keeps_columns_within_the_grid_blocks_out_of_themselves_and_tabs_in_turn()
        Dim cookies As CookieContainer = pDisenador()
        Dim nombre As String = pFormularioNuevo(cookies, "ej_ficha.ficha")
        Dim tab As String = pBloque(nombre, "Datos generales")
        Dim aviso As String = pFila("SELECT e.id FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE f.nombre = @p0", nombre)
        Assert.Equal(True, pResponsive("ConvertToResponsive", cookies, nombre, Nothing, 0, "mode", "1"))
        Dim bloque As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", tab, "type", 3))
        Dim hijo As String = CStr(pDisenar("AddNewElem", cookies, "nbelem", "", "idvsesion", CLAVE, "idbloque", bloque, "type", 3))
        pDisenar("CargarFormDiseno", cookies, "nbForm", nombre)

        ' Columns: 1 to 12 of the grid, and nothing for what is no number nor + or -.
        Assert.Equal(" col-xs-12 col-sm-6 col-md-12 col-lg-12 ", pResponsive("ChangeNCol", cookies, nombre, "nombre", 1, "value", "40"))
        Assert.Equal(" col-xs-12 col-sm-6 col-md-12 col-lg-12 ", pResponsive("ChangeNCol", cookies, nombre, "nombre", 1, "value", "+"))
        Assert.Equal(" col-xs-12 col-sm-6 col-md-1 col-lg-1 ", pResponsive("ChangeNCol", cookies, nombre, "email", 1, "value", "0"))
        Assert.Equal("", pResponsive("ChangeNCol", cookies, nombre, "email", 1, "value", "ancho"))
        ' Sorting by name descending puts nombre before email, giving 12 and then 1.
        Assert.Equal("12|1", pFila("SELECT string_agg(c.ncollg::text, '|' ORDER BY c.nombre DESC) FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0 AND c.nombre IN ('nombre', 'email')", nombre))

        ' A block goes into no block inside itself; a design element needs a block.
        Assert.Equal(False, pResponsive("ChangeBlock", cookies, nombre, bloque, 3, "nbBloqueOrigen", tab, "nbBloqueDestino", hijo, "orden", 0))
        Assert.Equal(False, pResponsive("ChangeBlock", cookies, nombre, bloque, 3, "nbBloqueOrigen", tab, "nbBloqueDestino", bloque, "orden", 0))
        Assert.Equal(False, pResponsive("ChangeBlock", cookies, nombre, aviso, 2, "nbBloqueOrigen", tab, "nbBloqueDestino", "", "orden", 0))
        Assert.Equal(tab & "|" & bloque & "|" & tab, pFila("SELECT (SELECT idbloquepadre FROM wf_catalogformulariobloque WHERE id = @p0) || '|' || (SELECT idbloquepadre FROM wf_catalogformulariobloque WHERE id = @p1) || '|' || (SELECT idbloque FROM wf_catalogelementodiseno WHERE id = @p2)", CInt(bloque), CInt(hijo), CInt(aviso)))
        ' For an unknown block, GetInformation answers Nothing.
        Assert.Null(pResponsive("GetInformation", cookies, nombre, "999999", 3))
        ' A field with no block is left out of the form.
        Assert.Equal(True, pResponsive("ChangeBlock", cookies, nombre, "nif", 1, "nbBloqueOrigen", tab, "nbBloqueDestino", "", "orden", 0))
        Assert.Equal("", pFila("SELECT c.idbloque FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario WHERE f.nombre = @p0 AND c.nombre = 'nif'", nombre))
        Dim formulario As String = pVer(nombre, cookies)
        Assert.DoesNotContain("id=""CNcol_nif_", formulario)
        Assert.Contains("id=""CNcol_ccc_", formulario)

        ' A tab changes places with the one before it (-2) or after it (0).
        Dim listas As String = pBloque(nombre, "Listas")
        ' -2 swaps a tab with the one before it and 0 with the one after it. From Listas|Números y
        ' fechas|Datos generales, a -2 on Datos generales gives Listas|Datos generales|Números y
        ' fechas.
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, listas, 4, "value", -2))
        Assert.Equal("Datos generales|Listas|Números y fechas|Documentos|Líneas", pFila(ORDEN, nombre))
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, tab, 4, "value", 0))
        Assert.Equal("Listas|Datos generales|Números y fechas|Documentos|Líneas", pFila(ORDEN, nombre))
        ' The tab stays in the form the designer holds, so it moves on and back again.
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, tab, 4, "value", 0))
        Assert.Equal("Listas|Números y fechas|Datos generales|Documentos|Líneas", pFila(ORDEN, nombre))
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, tab, 4, "value", -2))
        Assert.Equal("Listas|Datos generales|Números y fechas|Documentos|Líneas", pFila(ORDEN, nombre))
        ' A field moved in a tab, once the designer has drawn the tabs again, leaves them in turn.
        pDisenar("CargarFormDiseno", cookies, "nbForm", nombre)
        ' Moving a field after the tabs are drawn again leaves the tab order unchanged.
        Assert.Equal(True, pResponsive("ChangeOrder", cookies, nombre, "telefono", 1, "value", 1))
        Assert.Equal("Listas|Datos generales|Números y fechas|Documentos|Líneas", pFila(ORDEN, nombre))
    End Sub

#Region " Helpers "

    ' The common area whose connection reads the database, and what the test made, to remove at
    ' its end (the forms, and the SQL that removes the rest).
    Private ReadOnly pComs As New List(Of _Apunte.cComunArea)
    ''' <summary>
    ''' Forms to delete by name, and SQL to run in the order it was queued.
    ''' </summary>
    Private ReadOnly pFormularios As New List(Of String)
    Private ReadOnly pLimpiar As New List(Of String)

    ''' <summary>
    ''' Each form's properties go first, because they are found through the form's id. Then the
    ''' forms go, and then the queued SQL, so a table or data type is removed only after the forms
    ''' that use it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim bd As _Comunes.cbasedatos = pCom().BaseDatos
        For Each nombre As String In pFormularios
            bd.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE idformulario IN (SELECT id FROM wf_catalogformulario WHERE nombre = @p0) OR (tipocomponente = 'F' AND idcomponente IN (SELECT id FROM wf_catalogformulario WHERE nombre = @p0))", nombre)
            bd.Ejecutar("DELETE FROM wf_catalogformulario WHERE nombre = @p0", nombre)
        Next
        For Each sql As String In pLimpiar
            bd.Ejecutar(sql)
        Next
        For Each com As _Apunte.cComunArea In pComs
            com.BaseDatos.Cerrar()
        Next
    End Sub

    ''' <summary>
    ''' One common area per test instance, built on first use and not signed in with a contract. It
    ''' serves every direct query of the test.
    ''' </summary>
    Private Function pCom() As _Apunte.cComunArea
        If pComs.Count > 0 Then Return pComs(0)
        Dim mensaje As String = String.Empty
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        Assert.True(com IsNot Nothing, mensaje)
        pComs.Add(com)
        Return com
    End Function

    Private Function pValor(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As Object
        Return pCom().BaseDatos.Escalar(aSQL, aValores)
    End Function

    ''' <summary>
    ''' The first value of a query as text ("" for none or NULL; booleans as True/False, t/f in SQL text).
    ''' </summary>
    Private Function pFila(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As String
        Dim v As Object = pValor(aSQL, aValores)
        If v Is Nothing OrElse IsDBNull(v) Then Return String.Empty
        If TypeOf v Is Boolean Then Return CBool(v).ToString()
        Return v.ToString()
    End Function

    Private Sub pEjecutar(ByVal aSQL As String, ByVal ParamArray aValores() As Object)
        pCom().BaseDatos.Ejecutar(aSQL, aValores)
    End Sub

    ''' <summary>
    ''' A session of the administrator with the designer's page opened (the designer in the
    ''' session, no form loaded).
    ''' </summary>
    Private Function pDisenador() As CookieContainer
        ' Sesion() with no user is the administrator. The hidden input carrying CLAVE shows that
        ' the page put the designer into the session.
        Dim cookies As CookieContainer = Sesion()
        Assert.Contains("id=""HiddenCurrentValueFormXPage"" name=""HiddenCurrentValueFormXPage"" value=""" & CLAVE & """", [Get]("/WFDiseno.aspx", cookies))
        Return cookies
    End Function

    ''' <summary>
    ''' A new form of the test's own over table aTabla, made with the designer's new form
    ''' ("tabla|id|nombre|título", titled "Diseño nombre", with one tab of that title) and, with
    ''' aCopiaDe, the design of that form copied in (CopyForm, everything); it stays open in the
    ''' designer. Answers its name.
    ''' </summary>
    Private Function pFormularioNuevo(ByVal aCookies As CookieContainer, Optional ByVal aCopiaDe As String = Nothing, Optional ByVal aTabla As String = "ej_ficha") As String
        ' The short name is "dis_" plus ten hex characters. The form is queued for deletion before
        ' it is created, so a failed creation is still cleaned up.
        Dim corto As String = "dis_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim nombre As String = aTabla & "." & corto
        pFormularios.Add(nombre)
        ' AddNewElem of type 0 takes "table|id|short|title" and answers the full name
        ' "table.short".
        Assert.Equal(nombre, pDisenar("AddNewElem", aCookies, "nbelem", aTabla & "|id|" & corto & "|Diseño " & corto, "idvsesion", CLAVE, "idbloque", "", "type", 0))
        If aCopiaDe IsNot Nothing Then
            Assert.Equal("", pDisenar("CopyForm", aCookies, "nbformOrigen", aCopiaDe, "nbFormDestino", nombre, "PACampo", 1, "CalcCampo", 1, "PAForm", 1, "CalcForm", 1, "idvsesion", CLAVE))
        End If
        Return nombre
    End Function

    ''' <summary>
    ''' The id of the tab or block of form aFormulario with title aTitulo.
    ''' </summary>
    Private Function pBloque(ByVal aFormulario As String, ByVal aTitulo As String) As String
        ' The first block of that form with that title. Empty means none, and the assertion fails.
        Dim id As String = pFila("SELECT b.id FROM wf_catalogformulariobloque b JOIN wf_catalogformulario f ON f.id = b.idformulario WHERE f.nombre = @p0 AND b.titulo = @p1", aFormulario, aTitulo)
        Assert.NotEmpty(id)
        Return id
    End Function

    ''' <summary>
    ''' A data type of the test's own: a combo whose options come from SQL aSQL. Answers its id
    ''' (four figures, as the designer lists the data types of its own).
    ''' </summary>
    Private Function pTipoDeDatos(ByVal aSQL As String) As Integer
        Dim id As Integer
        ' Picks an unused id from 5000 to 9999, locking the shared Random since Random is not
        ' thread-safe.
        SyncLock pAzar
            Do
                id = pAzar.Next(5000, 10000)
            Loop While CInt(pValor("SELECT count(*) FROM wf_catalogtipodatos WHERE id = @p0", id)) > 0
        End SyncLock
        ' Kind 10 is the combo, whose options come from sqlitems. Its cleanup is queued right
        ' after the insert.
        pEjecutar("INSERT INTO wf_catalogtipodatos (id, nombre, tipocampo, sqlitems) VALUES (@p0, @p1, 10, @p2)", id, "Tipo " & id, aSQL)
        pLimpiar.Add("DELETE FROM wf_catalogtipodatos WHERE id = " & id)
        Return id
    End Function

    Private Shared ReadOnly pAzar As New Random()

    ''' <summary>
    ''' Zero until pVer inserts the test's record. Every later pVer of the same test reuses that
    ''' record.
    ''' </summary>
    Private pIdRegistro As Integer = 0

    ''' <summary>
    ''' WFFormulario.aspx showing form aFormulario (over ej_ficha) with a record of the test's own
    ''' (Librería del Puerto, 928000000, pedidos@libreria.example, https://libreria.example), its
    ''' text decoded.
    ''' </summary>
    Private Function pVer(ByVal aFormulario As String, ByVal aCookies As CookieContainer) As String
        If pIdRegistro = 0 Then
            pIdRegistro = CInt(pValor("INSERT INTO ej_ficha (nombre, telefono, email, web) VALUES ('Librería del Puerto', '928000000', 'pedidos@libreria.example', 'https://libreria.example') RETURNING id"))
            pLimpiar.Add("DELETE FROM ej_ficha WHERE id = " & pIdRegistro)
        End If
        ' The page is HTML-decoded so that assertions can compare accented text and quotes as
        ' written.
        Return HttpUtility.HtmlDecode([Get]("/WFFormulario.aspx?form=" & aFormulario & "&id=" & pIdRegistro, aCookies))
    End Function

    ''' <summary>
    ''' The CSS class of the cell of field aCampo in a responsive form.
    ''' </summary>
    Private Shared Function pCelda(ByVal aHtml As String, ByVal aCampo As String) As String
        ' A cell's id is "CNcol_" plus the field name and further characters, and the class
        ' attribute follows it. The capture is that class.
        Dim m As Match = Regex.Match(aHtml, "<div id=""CNcol_" & aCampo & "_[^""]*"" class=""([^""]*)""")
        Assert.True(m.Success, aCampo)
        Return m.Groups(1).Value
    End Function

    Private Shared Function pDisenar(ByVal aMetodo As String, ByVal aCookies As CookieContainer, ByVal ParamArray aPares() As Object) As Object
        Return pLlamar("/ajxtoolDesigner.asmx/" & aMetodo, aCookies, aPares)
    End Function

    ''' <summary>
    ''' A method of ajxtoolResponsive on form aFormulario of the designer: its element aElemento of
    ''' kind aTipo (1 field, 2 design element, 3 block, 4 tab) and the further pairs name, value.
    ''' </summary>
    Private Shared Function pResponsive(ByVal aMetodo As String, ByVal aCookies As CookieContainer, ByVal aFormulario As String, ByVal aElemento As String, ByVal aTipo As Integer, ByVal ParamArray aPares() As Object) As Object
        ' IdValue is always empty. nbcampo and ElementType go only when aElemento is given, which
        ' ConvertToResponsive does not need.
        Dim pares As New List(Of Object) From {"nbform", aFormulario, "IdValue", "", "idvsesion", CLAVE}
        If aElemento IsNot Nothing Then pares.AddRange({"nbcampo", aElemento, "ElementType", aTipo})
        pares.AddRange(aPares)
        Return pLlamar("/ajxtoolResponsive.asmx/" & aMetodo, aCookies, pares.ToArray())
    End Function

    ''' <summary>
    ''' A JSON call of a web method with the pairs name, value as its body; its answer ("d": text,
    ''' True/False, an array as Object() or Nothing).
    ''' </summary>
    Private Shared Function pLlamar(ByVal aRuta As String, ByVal aCookies As CookieContainer, ByVal aPares() As Object) As Object
        Dim cuerpo As New Dictionary(Of String, Object)
        ' The pairs are read two at a time. A trailing odd element is ignored, and a repeated name
        ' keeps its last value.
        For i As Integer = 0 To aPares.Length - 2 Step 2
            cuerpo(CStr(aPares(i))) = aPares(i + 1)
        Next
        ' The length limit is raised above the serializer's default so that large designer answers
        ' still serialize and deserialize.
        Dim js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Dim respuesta As String = Post(aRuta, js.Serialize(cuerpo), True, aCookies)
        Dim d As Object = Nothing
        Try
            ' An answer that is not valid JSON, such as an error page, throws ArgumentException.
            ' The test then fails showing the raw answer.
            d = CType(js.DeserializeObject(respuesta), Dictionary(Of String, Object))("d")
        Catch ex As ArgumentException
            Assert.Fail(aRuta & ": " & respuesta)
        End Try
        Return d
    End Function

#End Region

End Class
