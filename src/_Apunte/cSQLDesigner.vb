Imports System.Data
Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' The queries of the form designer and of the code editor's help on the form catalog
    ''' (wf_catalogformulario, its fields wf_catalogcampo, blocks, design elements, data types and
    ''' properties) and on the tables and columns of the database (information_schema). A form's
    ''' name is compared without regard to case; name patterns match anywhere in the name.
    ''' </summary>
    Public Class cSQLDesigner

        Private Shared Function Consulta(ByVal aCom As cComunArea, ByVal aInfo As String, ByVal aSQL As String, ByVal ParamArray aValores() As Object) As _Comunes.cSelect_
            Return New _Comunes.cSelect_(aCom.BaseDatos, aCom.BaseDatos.TablaConTipo(aSQL, _Comunes.CDebugItem.eTipoCodigo.Formulario, "cSQLDesigner." & aInfo, -1, aValores))
        End Function

        ''' <summary>
        ''' The pattern for ILIKE: the text anywhere ('%' alone for none).
        ''' </summary>
        Private Shared Function Patron(ByVal aTexto As String) As String
            Return "%" & If(aTexto, String.Empty).Trim & "%"
        End Function

        Public Shared Function ExistsForm(ByVal aCom As cComunArea, ByVal aNombre As String) As Boolean
            Return CInt(aCom.BaseDatos.Escalar("SELECT COUNT(*) FROM wf_catalogformulario WHERE lower(nombre) = lower(@p0)", If(aNombre, String.Empty).Trim)) > 0
        End Function

        ''' <summary>
        ''' The forms (CATALOGFORMULARIODESIGNER, their names) by name.
        ''' </summary>
        Public Shared Function GetListaForms(ByVal aCom As cComunArea) As _Comunes.cSelect_
            Return Consulta(aCom, "GetListaForms", "SELECT nombre AS CATALOGFORMULARIODESIGNER, titulo AS TITULO FROM wf_catalogformulario ORDER BY nombre")
        End Function

        ''' <summary>
        ''' The forms by the table they show (TABLAANEXA) and by name (CATALOGFORMULARIODESIGNER),
        ''' those whose name or table holds aFiltro.
        ''' </summary>
        Public Shared Function GetFormLists(ByVal aCom As cComunArea, Optional ByVal aFiltro As String = "") As _Comunes.cSelect_
            Return Consulta(aCom, "GetFormLists", "SELECT nombre AS CATALOGFORMULARIODESIGNER, COALESCE(tabladatos, '') AS TABLAANEXA, titulo AS TITULO FROM wf_catalogformulario " &
                            "WHERE nombre ILIKE @p0 OR COALESCE(tabladatos, '') ILIKE @p0 ORDER BY upper(COALESCE(tabladatos, '')), nombre", Patron(aFiltro))
        End Function

        ''' <summary>
        ''' The same, of the forms laid out responsively.
        ''' </summary>
        Public Shared Function GetFormResponsive(ByVal aCom As cComunArea, ByVal aFiltro As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetFormResponsive", "SELECT nombre AS CATALOGFORMULARIODESIGNER, COALESCE(tabladatos, '') AS TABLAANEXA, titulo AS TITULO FROM wf_catalogformulario " &
                            "WHERE modorenderizacion = @p1 AND (nombre ILIKE @p0 OR COALESCE(tabladatos, '') ILIKE @p0) ORDER BY upper(COALESCE(tabladatos, '')), nombre",
                            Patron(aFiltro), CInt(cCatalogFormulario.eModoRenderizacion.Responsive))
        End Function

        ''' <summary>
        ''' The fields of a form (CAMPO, the name its calculations use; TITULO; COLUMNA) in order.
        ''' </summary>
        Public Shared Function GetListaCampos(ByVal aCom As cComunArea, ByVal aNombreFormulario As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetListaCampos", "SELECT c.nombre AS CAMPO, c.titulo AS TITULO, c.columnname AS COLUMNA FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario " &
                            "WHERE lower(f.nombre) = lower(@p0) ORDER BY c.orden, c.id", If(aNombreFormulario, String.Empty).Trim)
        End Function

        ''' <summary>
        ''' The names of the forms over table aTabla (any table when empty) whose name holds aValor.
        ''' </summary>
        Public Shared Function GetFormsTable(ByVal aCom As cComunArea, ByVal aTabla As String, ByVal aValor As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetFormsTable", "SELECT nombre FROM wf_catalogformulario WHERE (@p0 = '' OR lower(tabladatos) = lower(@p0)) AND nombre ILIKE @p1 ORDER BY nombre",
                            If(aTabla, String.Empty).Trim, Patron(aValor))
        End Function

        ''' <summary>
        ''' The data types (id, name, kind of field), all for 0, else those of that kind of field.
        ''' </summary>
        Public Shared Function GetDataTypes(ByVal aCom As cComunArea, ByVal aTipoCampo As Integer) As _Comunes.cSelect_
            Return Consulta(aCom, "GetDataTypes", "SELECT id, nombre, tipocampo FROM wf_catalogtipodatos WHERE @p0 = 0 OR tipocampo = @p0 ORDER BY nombre", aTipoCampo)
        End Function

        ''' <summary>
        ''' The columns of table aTabla (name, type, length, decimals) with the field of form
        ''' aNombreFormulario over each (name and title; empty when none).
        ''' </summary>
        Public Shared Function GetTableFields(ByVal aCom As cComunArea, ByVal aNombreFormulario As String, ByVal aTabla As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetTableFields", "SELECT col.column_name, col.data_type, COALESCE(col.character_maximum_length, col.numeric_precision), col.numeric_scale, c.nombre, c.titulo " &
                            "FROM information_schema.columns col LEFT JOIN (SELECT cc.columnname, cc.nombre, cc.titulo FROM wf_catalogcampo cc JOIN wf_catalogformulario f ON f.id = cc.idformulario WHERE lower(f.nombre) = lower(@p0)) c " &
                            "ON lower(c.columnname) = col.column_name WHERE col.table_schema = current_schema() AND col.table_name = lower(@p1) ORDER BY col.ordinal_position",
                            If(aNombreFormulario, String.Empty).Trim, If(aTabla, String.Empty).Trim)
        End Function

        ''' <summary>
        ''' The columns of table aTabla that no field of form aNombreFormulario shows yet (name,
        ''' type, length).
        ''' </summary>
        Public Shared Function GetNotExistsColumn(ByVal aCom As cComunArea, ByVal aNombreFormulario As String, ByVal aTabla As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetNotExistsColumn", "SELECT col.column_name, col.data_type, COALESCE(col.character_maximum_length, col.numeric_precision) FROM information_schema.columns col " &
                            "WHERE col.table_schema = current_schema() AND col.table_name = lower(@p1) AND NOT EXISTS (SELECT 1 FROM wf_catalogcampo cc JOIN wf_catalogformulario f ON f.id = cc.idformulario " &
                            "WHERE lower(f.nombre) = lower(@p0) AND lower(cc.columnname) = col.column_name) ORDER BY col.ordinal_position",
                            If(aNombreFormulario, String.Empty).Trim, If(aTabla, String.Empty).Trim)
        End Function

        ''' <summary>
        ''' The tables and views whose name holds aPatron (name, kind).
        ''' </summary>
        Public Shared Function GetTablesAndViews(ByVal aCom As cComunArea, ByVal aPatron As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetTablesAndViews", "SELECT table_name, CASE table_type WHEN 'VIEW' THEN 'VIEW' ELSE 'TABLE' END, table_schema FROM information_schema.tables " &
                            "WHERE table_schema = current_schema() AND table_name ILIKE @p0 ORDER BY table_name", Patron(aPatron))
        End Function

        ''' <summary>
        ''' The columns of a table (name, type, length), those whose name holds aPatron.
        ''' </summary>
        Public Shared Function GetAllTableColumns(ByVal aCom As cComunArea, ByVal aTabla As String, Optional ByVal aPatron As String = "") As _Comunes.cSelect_
            Return Consulta(aCom, "GetAllTableColumns", "SELECT column_name, data_type, COALESCE(character_maximum_length, numeric_precision) FROM information_schema.columns " &
                            "WHERE table_schema = current_schema() AND table_name = lower(@p0) AND column_name ILIKE @p1 ORDER BY ordinal_position", If(aTabla, String.Empty).Trim, Patron(aPatron))
        End Function

        ''' <summary>
        ''' The fields of the forms over table aTabla whose name holds aPatron (field, its title,
        ''' its form).
        ''' </summary>
        Public Shared Function GetAllFields(ByVal aCom As cComunArea, ByVal aTabla As String, ByVal aPatron As String) As _Comunes.cSelect_
            Return Consulta(aCom, "GetAllFields", "SELECT c.nombre, c.titulo, f.nombre FROM wf_catalogcampo c JOIN wf_catalogformulario f ON f.id = c.idformulario " &
                            "WHERE lower(f.tabladatos) = lower(@p0) AND c.nombre ILIKE @p1 ORDER BY c.nombre, f.nombre", If(aTabla, String.Empty).Trim, Patron(aPatron))
        End Function

        ''' <summary>
        ''' Whether no row of table aTabla holds aValor in column aColumna (so that what aValor
        ''' names may be deleted).
        ''' </summary>
        Public Shared Function NotExistValueAsForeignKey(ByVal aCom As cComunArea, ByVal aTabla As String, ByVal aColumna As String, ByVal aValor As Object) As Boolean
            Dim bd As _Comunes.cbasedatos = aCom.BaseDatos
            If Not bd.IsValidTableName(aTabla) OrElse Not bd.IsValidColumnName(aColumna) Then Return False
            Return CInt(bd.Escalar("SELECT COUNT(*) FROM " & aTabla & " WHERE lower(CAST(" & aColumna & " AS text)) = lower(@p0)", _Comunes.cUtilCadena.aPantalla(aValor))) = 0
        End Function

        ''' <summary>
        ''' The definition of a form laid out by position, as XML: the form's row, its blocks,
        ''' fields, design elements and properties, each row an element whose attributes are its
        ''' columns (position and size; no responsive columns). Empty when there is no such form.
        ''' </summary>
        Public Shared Function XMLBBDDPA(ByVal aCom As cComunArea, ByVal aNombreFormulario As Object) As String
            Return XMLFormulario(aCom, _Comunes.cUtilCadena.aPantalla(aNombreFormulario), New String() {"ncolxs", "ncolsm", "ncolmd", "ncollg"})
        End Function

        ''' <summary>
        ''' The same for a responsive form (columns per screen size; no positions).
        ''' </summary>
        Public Shared Function XMLBBDDResponsive(ByVal aCom As cComunArea, ByVal aNombreFormulario As Object) As String
            Return XMLFormulario(aCom, _Comunes.cUtilCadena.aPantalla(aNombreFormulario), New String() {"ptop", "pleft", "ylabel"})
        End Function

        Private Shared Function XMLFormulario(ByVal aCom As cComunArea, ByVal aNombre As String, ByVal aSinColumnas As String()) As String
            Dim bd As _Comunes.cbasedatos = aCom.BaseDatos
            Dim tf As DataTable = bd.TablaConTipo("SELECT * FROM wf_catalogformulario WHERE lower(nombre) = lower(@p0)", _Comunes.CDebugItem.eTipoCodigo.Formulario, "cSQLDesigner.XMLFormulario", -1, New Object() {aNombre.Trim})
            If tf.Rows.Count = 0 Then Return String.Empty
            Dim id As Integer = CInt(tf.Rows(0)("id"))
            Dim doc As New XmlDocument
            Dim raiz As XmlElement = doc.CreateElement("formulario")
            doc.AppendChild(raiz)
            AtributosDeFila(raiz, tf.Rows(0), aSinColumnas)
            Dim partes As String()() = {
                New String() {"bloques", "bloque", "SELECT * FROM wf_catalogformulariobloque WHERE idformulario = @p0 ORDER BY orden, id"},
                New String() {"campos", "campo", "SELECT * FROM wf_catalogcampo WHERE idformulario = @p0 ORDER BY orden, id"},
                New String() {"elementos", "elemento", "SELECT * FROM wf_catalogelementodiseno WHERE idformulario = @p0 ORDER BY orden, id"},
                New String() {"propiedades", "propiedad", "SELECT tipocomponente, idcomponente, nombre, valor FROM wf_catalogpropiedad WHERE idformulario = @p0 OR (tipocomponente = 'F' AND idcomponente = @p0) ORDER BY tipocomponente, idcomponente, nombre"}}
            For Each p As String() In partes
                Dim grupo As XmlElement = doc.CreateElement(p(0))
                raiz.AppendChild(grupo)
                For Each r As DataRow In bd.TablaConTipo(p(2), _Comunes.CDebugItem.eTipoCodigo.Formulario, "cSQLDesigner.XMLFormulario", -1, New Object() {id}).Rows
                    Dim e As XmlElement = doc.CreateElement(p(1))
                    AtributosDeFila(e, r, aSinColumnas)
                    grupo.AppendChild(e)
                Next
            Next
            Using sw As New IO.StringWriter
                Using xw As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                    doc.Save(xw)
                End Using
                Return sw.ToString
            End Using
        End Function

        ''' <summary>
        ''' The columns of a row as attributes (none for NULL or binary values).
        ''' </summary>
        Private Shared Sub AtributosDeFila(ByVal aElemento As XmlElement, ByVal aFila As DataRow, ByVal aSinColumnas As String())
            For Each c As DataColumn In aFila.Table.Columns
                If Array.IndexOf(aSinColumnas, c.ColumnName.ToLower) >= 0 Then Continue For
                Dim v As Object = aFila(c)
                If IsDBNull(v) OrElse TypeOf v Is Byte() Then Continue For
                Dim texto As String
                If TypeOf v Is Boolean Then
                    texto = If(CBool(v), "1", "0")
                ElseIf TypeOf v Is IFormattable Then
                    texto = CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
                Else
                    texto = v.ToString
                End If
                aElemento.SetAttribute(c.ColumnName.ToLower, texto)
            Next
        End Sub

    End Class

End Namespace
