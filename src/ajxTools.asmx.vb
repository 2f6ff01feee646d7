' Serves AJAX web methods that return JSON to the browser. They fill autocomplete boxes, reload
' dependent combo lists, toggle combo tree nodes and take files dropped on form fields. Each call
' reads ASP.NET session state: the "VariablesGlobales" entry holds the global common area, and the
' entry keyed by the page's session id holds the page object. That page object's Formulario tree
' is searched with BuscarFormulario by form name and key value. Most methods then copy the debug
' flag from the global database object, reopen the connection, query through the field object,
' serialize the result with JavaScriptSerializer and close the database. Failures come back as
' Nothing, empty strings, plain error text or a cResultadoAsincrono error message, depending on
' the method, so each client caller must handle its own format.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.IO


Imports _Apunte
Imports _Comunes
Imports _UtilCaptcha

Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Obtiene las listas de tablas disponibles para hacer el trigger
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function GetTableColumnsList(ByVal idvsesion As String, ByVal type As String, ByVal pattern As String, nbtabla As String) As String
        ' These are declared before the outer Try so the Finally block can close the database even
        ' when an early Return or an exception leaves the inner block.
        Dim aCom As cComunArea = Nothing
        Dim aQMasterPage As cAuxPage_ = Nothing
        Dim aBD As cbasedatos = Nothing
        Dim oCom As cComunArea = Nothing
        Dim returnValue As String


        Try
            Try
                Dim sSer As System.Web.Script.Serialization.JavaScriptSerializer
                aCom = System.Web.HttpContext.Current.Session("VariablesGlobales")
                aQMasterPage = System.Web.HttpContext.Current.Session(idvsesion)
                ' A missing page entry means the session id is unknown or the session is gone; the
                ' client then receives null instead of a JSON list.
                If aQMasterPage Is Nothing Then Return Nothing
                oCom = aCom
                If oCom Is Nothing Then Return Nothing

                ' The connection here comes from the global common area, not from a page form,
                ' because table and column lookups need no form.
                aBD = oCom.BaseDatos
                aBD.debug = aCom.BaseDatos.debug
                If aBD Is Nothing Then Return Nothing

                ' Reabrir must run before any cSQLDesigner query, because the Finally block closes
                ' the connection at the end of every call.
                oCom.Reabrir()
                Dim lista As New List(Of cAutocomplete_Item)
                Dim rs As cSelect_ = Nothing
                ' type picks the source: T gives tables and views matching pattern, C gives the
                ' columns of nbtabla (filtered by pattern when it is not empty), F gives the
                ' fields of nbtabla and R gives form lists. Any other code returns null.
                Select Case type
                    Case "T"
                        rs = cSQLDesigner.GetTablesAndViews(oCom, pattern)
                    Case "C"
                        rs = IIf(cUtilCadena.IsNotNull(pattern), cSQLDesigner.GetAllTableColumns(oCom, nbtabla, pattern), cSQLDesigner.GetAllTableColumns(oCom, nbtabla))
                    Case "F"
                        rs = cSQLDesigner.GetAllFields(oCom, nbtabla, pattern)
                    Case "R"
                        rs = cSQLDesigner.GetFormLists(oCom)


                    Case Else
                        Return Nothing
                End Select

                ' The counter caps the list. It drops by one after each added item and the loop
                ' exits once it goes below zero, so it runs 100, 99, …, 0, -1 and at most 101
                ' items are returned.
                Dim iFirst As Integer = 100
                Do While Not rs.EOF
                    Dim oItem As New cAutocomplete_Item

                    ' Column 0 becomes the value. The label appends columns 1 and 2, read through
                    ' CampoSiExiste with an empty default, e.g. a row (CLIENTES, Tabla, dbo) gives
                    ' "CLIENTES [Tabla]  dbo".
                    oItem.value = rs.Campo(0).ToString
                    oItem.label = rs.Campo(0).ToString & " [" & rs.CampoSiExiste(1, "") & "]  " & rs.CampoSiExiste(2, "")
                    oItem.active = True
                    lista.Add(oItem)

                    iFirst = iFirst - 1
                    If iFirst < 0 Then Exit Do
                    rs.MoveNext()

                Loop

                rs.Close()

                If lista Is Nothing Then Return String.Empty

                sSer = New System.Web.Script.Serialization.JavaScriptSerializer
                returnValue = sSer.Serialize(lista)
                Return returnValue

            Catch ex As Exception
                ' The error goes to the shared handler only when the global common area was
                ' already read; the caller just gets null.
                If aCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, aCom, "GETTABLELIST")
                Return Nothing

            End Try

        Finally
            If aBD IsNot Nothing Then aBD.Cerrar()

        End Try


    End Function
    ''' <summary>
    ''' Desplega o pliega un nodo de una dropdownlist
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub DesplegarDropDownItem(ByVal nbform As String, nbcampo As String, IdValue As String, ByVal idvsesion As String, Nodeid As String, Value As Boolean)
        ' Only session state changes here: Open is set on the matching item of the combo's
        ' pComboItems. Nothing is returned, and a missing page, form, field or node, a non-combo
        ' field, or any exception ends the call silently.
        Try

            Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(idvsesion)
            If aQMasterPage Is Nothing Then Return

            Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
            If oForm Is Nothing Then Return

            Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbform, IdValue)
            If oFormBuscado Is Nothing Then Return

            If oFormBuscado.CamposFormulario.Contains(nbcampo) = False Then Return

            Dim oCampo As _Apunte.cCatalogProcesoCampo = oFormBuscado.CamposFormulario(nbcampo)
            If TypeOf oCampo Is _Apunte.cCatalogProcesoCampo_Combo = False Then Return

            'Obtenemos el campo
            Dim oDDL As cCatalogProcesoCampo_Combo = oCampo
            If oDDL.Tipo Is Nothing Then Return
            If oDDL.Tipo.pComboItems Is Nothing Then Return

            'El nodo seleccionado
            If oDDL.Tipo.pComboItems.Contains(Nodeid) = False Then Return

            Dim objsubnode As cCatalogItem = oDDL.Tipo.pComboItems(Nodeid)
            ' True opens the node and False closes it; the change lives in the session form
            ' object.
            objsubnode.Open = Value

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Obtiene la lista de objetos del tipo cAutocomplete_Item
    ''' </summary>
    ''' <param name="query">Texto a buscar en la lista de elementos</param>
    ''' <param name="nbForm">Identificador del formulario</param>
    ''' <param name="IdValue">Identificador del valor de la clave principal</param>
    ''' <param name="nbcampo">Nombre del campo</param>
    ''' <returns>Un string con la lista de valores en formato JSON. </returns>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Function autocompleteUiText(ByVal query As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String

        'Obtenemos los items

        Dim aCom As cComunArea = Nothing
        ' Declared outside the Try so the Catch can close the connection if a later step throws.
        Dim aBD As cbasedatos = Nothing
        Try

            Dim resultado As New List(Of cAutocomplete_Item)
            aCom = System.Web.HttpContext.Current.Session("VariablesGlobales")

            Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(IdVsesion)
            ' Lookup failures return readable error text rather than JSON, so the client has to
            ' tell these strings apart from a serialized list.
            If aQMasterPage Is Nothing Then Return "Error: al cargar los datos de sesión"

            Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
            If oForm Is Nothing Then Return "Error: no formulario base"

            Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbForm, IdValue)
            If oFormBuscado Is Nothing Then Return "Error: formulario no encontrado [" & nbForm & "]"


            ' The found form's own common area supplies the connection the field queries run on;
            ' only the debug flag is copied from the global one.
            Dim oCom As cComunArea = CType(oFormBuscado, cClaseBaseConCCom).MiCom

            aBD = oCom.BaseDatos
            aBD.debug = aCom.BaseDatos.debug
            If aBD Is Nothing Then Return False

            oCom.Reabrir()
            Dim lTrace = aBD.debug

            ' The connection is closed by hand before each return, since this method has no
            ' Finally block to do it.
            If oFormBuscado.CamposFormulario.Contains(nbcampo) = False Then
                aBD.Cerrar()
                Return "Error: no se encuentra el campo [" & nbcampo & "] en formulario [" & nbForm & "]"
            End If

            Dim oCampo As _Apunte.cCatalogProcesoCampo = oFormBuscado.CamposFormulario(nbcampo)
            ' The field object builds the matching items for query; a null result is returned as
            ' an empty string.
            resultado = oCampo.GetAutocompleteValues(query)

            If resultado Is Nothing Then Return String.Empty

            Dim sSer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim returnValue As String = sSer.Serialize(resultado)

            aBD.Cerrar()
            Return returnValue


        Catch ex As Exception
            If aBD IsNot Nothing Then aBD.Cerrar()
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Obtiene la lista de objetos del tipo cAutocomplete_Item
    ''' </summary>
    ''' <param name="query">Texto a buscar en la lista de elementos</param>
    ''' <param name="nbForm">Identificador del formulario</param>
    ''' <param name="IdValue">Identificador del valor de la clave principal</param>
    ''' <param name="nbcampo">Nombre del campo</param>
    ''' <returns>Un string con la lista de valores en formato JSON. </returns>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Function autocompleteUiList(ByVal query As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String

        'Obtenemos los items

        Dim resultado As New List(Of cAutocomplete_Item)
        ' Unlike the text variant, this method has no Try block, so an exception reaches the web
        ' service runtime instead of being turned into text.
        Dim aCom As cComunArea = System.Web.HttpContext.Current.Session("VariablesGlobales")

        Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(IdVsesion)
        If aQMasterPage Is Nothing Then Return "Error: al cargar los datos de sesión"

        Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
        If oForm Is Nothing Then Return "Error: no formulario base"

        Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbForm, IdValue)
        If oFormBuscado Is Nothing Then Return "Error: formulario no encontrado [" & nbForm & "]"


        Dim oCom As cComunArea = CType(oFormBuscado, cClaseBaseConCCom).MiCom

        Dim aBD As cbasedatos = oCom.BaseDatos
        aBD.debug = aCom.BaseDatos.debug
        If aBD Is Nothing Then Return False

        oCom.Reabrir()
        Dim lTrace = aBD.debug

        If oFormBuscado.CamposFormulario.Contains(nbcampo) = False Then
            aBD.Cerrar()
            Return "Error: no se encuentra el campo disparador del cálculo"
        End If

        Dim oCampo As _Apunte.cCatalogProcesoCampo = oFormBuscado.CamposFormulario(nbcampo)
        ' Only employee fields can answer this search; any other field type returns the same error
        ' text as a missing field.
        If TypeOf oCampo Is cCatalogProcesoCampo_Empleado = False Then
            aBD.Cerrar()
            Return "Error: no se encuentra el campo disparador del cálculo"
        End If

        Dim oCampoEmp As cCatalogProcesoCampo_Empleado = oCampo


        Dim cEmpleados = oCampoEmp.BuscarEmpleados(query)

        For Each emp As cEmpleadoBase In cEmpleados
            Dim oItem As New cAutocomplete_Item

            ' Each employee becomes an item whose value is the contract id and whose active flag
            ' mirrors Activo. Nothing here filters, so inactive employees are listed too but
            ' marked inactive.
            oItem.label = emp.NombreCompleto
            oItem.value = emp.IDContrato
            oItem.active = emp.Activo

            resultado.Add(oItem)

        Next


        Dim sSer As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim returnValue As String = sSer.Serialize(resultado)
        Return returnValue

    End Function

    ''' <summary>
    ''' Called when the user picks an employee. It checks that the contract exists and stores it in
    ''' the form data, returning an empty string on success and a message in every other case.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    <WebMethod(EnableSession:=True)>
    Public Function autocompleteUiSelected(ByVal value As String, Name As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String
        Dim aCom As cComunArea = Nothing
        Dim aBD As cbasedatos = Nothing
        Try
            aCom = System.Web.HttpContext.Current.Session("VariablesGlobales")

            Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(IdVsesion)
            If aQMasterPage Is Nothing Then Return "Error: al cargar los datos de sesión"

            Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
            If oForm Is Nothing Then Return "Error: no formulario base"

            Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbForm, IdValue)
            If oFormBuscado Is Nothing Then Return "Error: formulario no encontrado [" & nbForm & "]"


            Dim oCom As cComunArea = CType(oFormBuscado, cClaseBaseConCCom).MiCom

            aBD = oCom.BaseDatos
            aBD.debug = aCom.BaseDatos.debug
            If aBD Is Nothing Then Return False

            oCom.Reabrir()
            Dim lTrace = aBD.debug

            ' The field is looked up in DatosFormulario, the collection that receives the value
            ' below, rather than in CamposFormulario as the list methods do.
            If oFormBuscado.DatosFormulario.Contains(nbcampo) = False Then
                aBD.Cerrar()
                Return "Error: no se encuentra el campo disparador del cálculo"
            End If

            Dim oCampo As cDatoProceso = oFormBuscado.DatosFormulario(nbcampo)

            ' A contract id that cEmpleado.ExistXContrato doesn't find is rejected with the
            ' translated message, and the form data is left unchanged.
            If Not cEmpleado.ExistXContrato(value, oCom) Then
                aBD.Cerrar()
                Return CType(oFormBuscado, cClaseBaseConCCom).MiCom.GetWord("¬Usuario o password incorrecto")
            End If

            ' The value is stored only after validation, so this data item only receives contract
            ' ids that passed the check.
            oCampo.ObjValor = value

            aBD.Cerrar()

            Return String.Empty

        Catch ex As Exception
            ' The exception text itself is returned; success is the only case that returns an
            ' empty string.
            If aCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, aCom, "autocompleteUiSelected")
            If aBD IsNot Nothing Then aBD.Cerrar()
            Return ex.Message


        End Try


    End Function

    ''' <summary>
    ''' Reloads the options of a child combo after its parent changed. The outcome is wrapped in
    ''' cResultadoAsincrono, so the client gets JSON with either mensajeError or resultado filled.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function CargaListaComboHijo(ByVal IdVsesion As String, NbForm As String, IdValueForm As String, PCampo As String, Value As String) As String
        Dim aBD As cbasedatos = Nothing

        Dim oResult As New cResultadoAsincrono

        Try
            Dim aCom As cComunArea = System.Web.HttpContext.Current.Session("VariablesGlobales")

            Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(IdVsesion)
            If aQMasterPage Is Nothing Then
                ' An expired session is signalled with the fixed text "end session", not a
                ' translated message.
                oResult.mensajeError = "end session"
                Return oResult.ToJson

            End If

            Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
            If oForm Is Nothing Then
                oResult.mensajeError = aCom.GetWord("¬Error: No se encuentra el formulario base")
                Return oResult.ToJson
            End If

            Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(NbForm, IdValueForm)
            If oFormBuscado Is Nothing Then
                oResult.mensajeError = aCom.GetWord("¬Error: Formulario no encontrado") & " [" & NbForm & "]"
                Return oResult.ToJson
            End If

            ' PCampo names the parent combo, and its CampoHijo supplies the SQL. A parent without
            ' a child is reported with the same message as a missing parent.
            Dim oCampo As _Apunte.cCatalogProcesoCampo_Combo = oFormBuscado.BuscarCampoPadre(PCampo)
            If oCampo Is Nothing Then
                oResult.mensajeError = aCom.GetWord("¬Error: No se encuentra el campo disparador del cálculo") & " [" & NbForm & "." & PCampo & "]"
                Return oResult.ToJson
            End If
            If oCampo.CampoHijo Is Nothing Then
                oResult.mensajeError = aCom.GetWord("¬Error: No se encuentra el campo disparador del cálculo") & " [" & NbForm & "." & PCampo & "]"
                Return oResult.ToJson
            End If



            Dim oCom As cComunArea = oFormBuscado.MiCom
            aBD = oCom.BaseDatos
            aBD.debug = aCom.BaseDatos.debug
            ' The database object is reopened directly, and the Finally block hands it to Cerrar
            ' on every path, including the returns inside the inner Try.
            aBD.ReAbrir()
            Try

                ' The child's SqlInitHijo template has its variables replaced using the parent's
                ' new value and the found form before it runs.
                Dim Sql As String = oCampo.CampoHijo.Tipo.SqlInitHijo

                Sql = cUtilSustituirVariables.SustituirVariablesParaCamposCombo(oCom, Sql, Value, oFormBuscado)


                Dim rs As New cSelect_(aBD, Sql)
                ' The array is sized from the row count, so 3 rows fill indices 0 to 2, and zero
                ' rows give an empty array that serializes as [].
                Dim aData(rs.Count - 1) As Citem
                Dim i As Integer = 0

                Do While Not rs.EOF
                    Dim item As New Citem
                    aData(i) = item
                    item.urlicono = String.Empty
                    item.value = rs.Campo(0).ToString
                    item.titulo = rs.Campo(1).ToString

                    ' The helper gets the title and the icon field. When an icon id comes back, it
                    ' is turned into a URL through cAppIco.UrlIcoXId.
                    cUtilCaracteresEspeciales.Grupo_Icono_Idioma(oCom, item.titulo, item.urlicono, item.titulo)

                    If cUtilCadena.IsNull(item.urlicono) = False Then
                        item.urlicono = cAppIco.UrlIcoXId(item.urlicono, oCom)
                    End If

                    rs.MoveNext()
                    i = i + 1
                Loop

                oResult.mensajeError = String.Empty

                Dim oJsonSer = New System.Web.Script.Serialization.JavaScriptSerializer
                ' resultado holds the array already serialized as a string, which ToJson then
                ' embeds inside the outer JSON object.
                oResult.resultado = oJsonSer.Serialize(aData)

                Return oResult.ToJson

            Catch ex As Exception
                ' Query errors are logged through the form's common area and returned as the error
                ' text with an empty result.
                oCom.Log(ex)
                oResult.mensajeError = ex.Message
                oResult.resultado = String.Empty
                aBD.Cerrar()
                Return oResult.ToJson

            End Try

        Catch ex As Exception
            oResult.mensajeError = ex.Message
            oResult.resultado = String.Empty
            Return oResult.ToJson

        Finally
            Cerrar(aBD)

        End Try

    End Function


    ''' <summary>
    ''' Returns the string array that AUXListItems_DDPorIdPadre builds from the parent's new value
    ''' and the child's current value. Every lookup failure or exception yields Nothing.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function CargaListaComboHijoDD(ByVal nbform As String, nbcampoHijo As String, IdValue As String, ByVal idvsesion As String, ValueNuevoDelPadre As String, ValueActualDelHijo As String) As String()
        Dim aCom As cComunArea = Nothing
        Dim aBD As cbasedatos = Nothing
        Dim aData() As String
        Try
            Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(idvsesion)
            If aQMasterPage Is Nothing Then Return Nothing

            Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
            If oForm Is Nothing Then Return Nothing

            Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbform, IdValue)
            If oFormBuscado Is Nothing Then Return Nothing

            Dim campoHijo As cCatalogProcesoCampo = Nothing


            ' A name not found directly is searched inside combos only when it contains a double
            ' underscore: each combo is asked through Find_CampoPadreXNombre, and the first match
            ' wins.
            If oFormBuscado.CamposFormulario.Contains(nbcampoHijo) = False Then


                If nbcampoHijo.Contains("__") Then
                    For Each auxCampo As cCatalogProcesoCampo In oFormBuscado.CamposFormulario
                        If TypeOf auxCampo Is cCatalogProcesoCampo_Combo Then
                            Dim DD As cCatalogProcesoCampo_Combo = auxCampo
                            campoHijo = DD.Find_CampoPadreXNombre(nbcampoHijo)
                            If Not campoHijo Is Nothing Then Exit For

                        End If
                    Next
                End If


            Else

                campoHijo = oFormBuscado.CamposFormulario(nbcampoHijo)

            End If

            If campoHijo Is Nothing Then Return Nothing


            If TypeOf campoHijo Is cCatalogProcesoCampo_Combo = False Then Return Nothing

            'Obtenemos el campo
            Dim oDropDownHijo As cCatalogProcesoCampo_Combo = campoHijo
            If oDropDownHijo.Tipo Is Nothing Then Return Nothing


            ' The global common area is read only from this point, so exceptions thrown earlier
            ' skip the error handler and just return Nothing.
            aCom = System.Web.HttpContext.Current.Session("VariablesGlobales")

            Dim oCom As cComunArea = oFormBuscado.MiCom
            aBD = oCom.BaseDatos
            aBD.debug = aCom.BaseDatos.debug
            If aBD Is Nothing Then Return Nothing
            oCom.Reabrir()

            ReDim aData(3)

            aData = oDropDownHijo.AUXListItems_DDPorIdPadre(ValueNuevoDelPadre, ValueActualDelHijo)

            Return aData

        Catch ex As Exception
            If aCom IsNot Nothing Then cClaseBase.TrataErrorSTATIC(ex, aCom, "autocompleteUiSelected")
            If aBD IsNot Nothing Then aBD.Cerrar()
            Return Nothing


        End Try


    End Function
    ''' <summary>
    ''' Autocomplete for combo fields. It follows the text variant's flow, but it requires a
    ''' cCatalogProcesoCampo_Combo field and has no Try block.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function autocompleteUiListDD(ByVal query As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String

        'Obtenemos los items

        Dim resultado As New List(Of cAutocomplete_Item)
        Dim aCom As cComunArea = System.Web.HttpContext.Current.Session("VariablesGlobales")

        Dim aQMasterPage As cAuxPage_ = System.Web.HttpContext.Current.Session(IdVsesion)
        If aQMasterPage Is Nothing Then Return "Error: al cargar los datos de sesión"

        Dim oForm As cCatalogFormulario = aQMasterPage.Formulario
        If oForm Is Nothing Then Return "Error: no formulario base"

        ' The connection comes from the base form's common area and is reopened before the target
        ' form is looked up. The other autocomplete methods use the found form's area instead.
        Dim oCom As cComunArea = oForm.MiCom

        Dim aBD As cbasedatos = oCom.BaseDatos
        aBD.debug = aCom.BaseDatos.debug
        If aBD Is Nothing Then Return False

        oCom.Reabrir()


        Dim oFormBuscado As cCatalogFormulario = oForm.BuscarFormulario(nbForm, IdValue)
        If oFormBuscado Is Nothing Then Return "Error: formulario no encontrado [" & nbForm & "]"

        Dim lTrace = aBD.debug

        If oFormBuscado.CamposFormulario.Contains(nbcampo) = False Then
            aBD.Cerrar()
            Return "Error: no se encuentra el campo disparador del cálculo"
        End If

        Dim oCampo As _Apunte.cCatalogProcesoCampo = oFormBuscado.CamposFormulario(nbcampo)
        If TypeOf oCampo Is cCatalogProcesoCampo_Combo = False Then
            aBD.Cerrar()
            Return "Error: no se encuentra el campo disparador del cálculo"
        End If

        Dim oCampoCombo As cCatalogProcesoCampo_Combo = oCampo

        resultado = oCampoCombo.GetAutocompleteValues(query)

        Dim sSer As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim returnValue As String = sSer.Serialize(resultado)
        Return returnValue
    End Function




    ''' <summary>
    ''' Receives a file dropped on a form field. The posted request carries the files plus a
    ''' "nombrecontrol" form value that names the field.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Function LoadFileByDrop() As String
        Dim sError As String = String.Empty
        Dim aFF As System.Web.HttpFileCollection = Nothing
        Dim aCom As cComunArea = Nothing
        Dim aQMasterPage As cAuxPage_ = Nothing
        Dim aBD As cbasedatos = Nothing
        Dim aForm As cCatalogFormulario = Nothing
        Dim oCampo As cCatalogProcesoCampo_Archivo = Nothing

        Try
            ' ComprobarDatosLLamada validates the call and fills the common area, page, database
            ' and form variables. Any non-empty text it returns is sent back as the error, and the
            ' rest of the method relies on those variables being set.
            sError = ComprobarDatosLLamada(aCom, aQMasterPage, aBD, aForm)

            If cUtilCadena.IsNotNull(sError) Then
                Return sError
            End If

            'Cargamos los archivos seleccionados
            aFF = System.Web.HttpContext.Current.Request.Files

            If aFF.Count = 0 Then Return aCom.GetWord("¬Error: ficheros no encontrados")

            ' Obtenemos el archivo que corresponde al control q ha detectado el change
            Dim file = aFF(0)
            Dim sFileName = file.FileName
            Dim iFileSize As Long = file.ContentLength

            Dim oFI As New System.IO.FileInfo(sFileName)
            ' The extension is normalised for CargarFichero: "Foto.JPG" gives ".JPG", then ".jpg",
            ' then "jpg".
            Dim sExtension As String = oFI.Extension.ToLower.Trim.Replace(".", "")

            If cUtilCadena.IsNull(sFileName) Then Return aCom.GetWord("¬Error: Fichero sin nombre")


            'Si no forma parte del formulario error.
            Dim sNombre As String = System.Web.HttpContext.Current.Request.Form("nombrecontrol")
            ' The named control must exist in the form and be a file field; otherwise the
            ' translated message is returned with the name in brackets.
            If aForm.CamposFormulario.Contains(sNombre) = False OrElse TypeOf aForm.CamposFormulario(sNombre) Is cCatalogProcesoCampo_Archivo = False Then
                Return aCom.GetWord("¬El campo no pertenece al formulario") & "[" & sNombre & "]"
            End If

            oCampo = aForm.CamposFormulario(sNombre)

            If oCampo Is Nothing Then Return aCom.GetWord("¬El campo no pertenece al formulario") & "[" & sNombre & "]"

            'Llamamos al método q sube el archivo.
            Dim sFile As String = oCampo.CargarFichero(file.InputStream, sFileName, sExtension, iFileSize, sError)

            If cUtilCadena.IsNull(sError) = False Then Return cUtilCadena.AddError(sError)

            oCampo.MiCom.Log( _
                 String.Concat( _
                 "pFileUpload_OnChange_SubirFicheroAlServidor[", oCampo.MiFormulario.Nombre, ",", oCampo.Nombre, "] Fin Ok") _
                )

            ' Success returns the original name, followed by a bar and CargarFichero's return
            ' value when that is not empty, e.g. "informe.pdf|X" or just "informe.pdf".
            Return sFileName & IIf(cUtilCadena.IsNotNull(sFile), "|" & sFile, String.Empty)

        Catch ex As Exception
            ' Exceptions close the connection and return the message through cUtilCadena.AddError,
            ' the same form used for upload errors.
            If aBD IsNot Nothing Then aBD.Cerrar()
            Return cUtilCadena.AddError(ex.Message)
        End Try

    End Function
End Class
