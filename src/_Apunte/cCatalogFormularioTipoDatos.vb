Imports System.Data
Imports System.Web.UI.HtmlControls

Namespace _Apunte

    ''' <summary>
    ''' A data type of the form catalog (wf_catalogtipodatos): the kind of data (TipoCampo), the
    ''' control that shows it (CatalogTipoControl), its length and decimals and, for combos, its
    ''' options: the rows of wf_catalogtipodatositem, or those of its SQL (sqlitems: key, text and,
    ''' when present, the columns clavepadre and idicon). A combo may depend on a parent data type
    ''' (idtipodatospadre): each option then names its parent option, or sqlinithijo gives the
    ''' options of a parent value ([@PGSCte!VALORPADRE]).
    ''' </summary>
    Public Class cCatalogFormularioTipoDatos
        Inherits cClaseBaseConCCom

        Private pFila As DataRow
        Private pId As String = String.Empty
        Private pPropiedades As New cListaDePropiedades
        Private pItems As Collection = Nothing

        Public Sub New(ByVal aCom As cComunArea, ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            MyBase.New(aCom)
            pFila = aFila
            pId = aFila("id").ToString
            If aPropiedades IsNot Nothing Then pPropiedades = aPropiedades
        End Sub

        ''' <summary>
        ''' Reads data type aId from the catalog, with its properties; Nothing when it does not
        ''' exist.
        ''' </summary>
        Public Shared Function Cargar(ByVal aCom As cComunArea, ByVal aId As String) As cCatalogFormularioTipoDatos
            If Not IsNumeric(aId) Then Return Nothing
            Dim BD As _Comunes.cbasedatos = aCom.BaseDatos
            Dim T As DataTable = BD.Tabla("SELECT * FROM wf_catalogtipodatos WHERE id = @p0", CInt(aId))
            If T.Rows.Count = 0 Then Return Nothing
            Dim P As Dictionary(Of String, cListaDePropiedades) = cListaDePropiedades.AgruparXComponente(BD.Tabla("SELECT tipocomponente, idcomponente, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente = 'D' AND idcomponente = @p0", CInt(aId)))
            Dim Props As cListaDePropiedades = Nothing
            P.TryGetValue("D|" & aId, Props)
            Return New cCatalogFormularioTipoDatos(aCom, T.Rows(0), Props)
        End Function

        ''' <summary>
        ''' The PostgreSQL type of a column that holds data of type aIdTipoDatos.
        ''' </summary>
        Public Shared Function TipoSQL(ByVal aBD As _Comunes.cbasedatos, ByVal aIdTipoDatos As Integer) As String
            Dim T As DataTable = aBD.Tabla("SELECT tipocampo, longitud, decimales FROM wf_catalogtipodatos WHERE id = @p0", aIdTipoDatos)
            If T.Rows.Count = 0 Then Return "text"
            Dim L As Integer = cCatalogComponentePlan.Entero(T.Rows(0), "longitud", 0)
            Dim D As Integer = cCatalogComponentePlan.Entero(T.Rows(0), "decimales", 2)
            Select Case CType(cCatalogComponentePlan.Entero(T.Rows(0), "tipocampo", 1), eTipoCampoformulario)
                Case eTipoCampoformulario.TextoCorto, eTipoCampoformulario.EMAIL, eTipoCampoformulario.TELEFONO, eTipoCampoformulario.Password, eTipoCampoformulario.LINK
                    Return "varchar(" & If(L > 0, L, 255).ToString & ")"
                Case eTipoCampoformulario.Num_Entero
                    Return "integer"
                Case eTipoCampoformulario.Num_Decimal, eTipoCampoformulario.Moneda
                    Return "numeric(18," & D.ToString & ")"
                Case eTipoCampoformulario.Fecha
                    Return "date"
                Case eTipoCampoformulario.FechaHora, eTipoCampoformulario.IsFechaHora
                    Return "timestamp"
                Case eTipoCampoformulario.Hora
                    Return "time"
                Case eTipoCampoformulario.Logico
                    Return "boolean"
                Case eTipoCampoformulario.Combo_desplegable, eTipoCampoformulario.Combo_popup
                    Return "varchar(100)"
                Case eTipoCampoformulario.archivo, eTipoCampoformulario.PDF, eTipoCampoformulario.Imagen
                    Return "varchar(255)"
                Case Else
                    Return "text"
            End Select
        End Function

#Region "Definición"

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombre")
            End Get
        End Property

        Public ReadOnly Property TipoCampo As eTipoCampoformulario
            Get
                Return CType(cCatalogComponentePlan.Entero(pFila, "tipocampo", eTipoCampoformulario.TextoCorto), eTipoCampoformulario)
            End Get
        End Property

        ''' <summary>
        ''' The control that shows the data (NIF, CIFNIF, CCC, MAIL, HORADD, AUTOCOMPLETE, …;
        ''' empty: the usual control of its kind).
        ''' </summary>
        Public ReadOnly Property CatalogTipoControl As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "catalogtipocontrol").Trim
            End Get
        End Property

        Public ReadOnly Property Longitud As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "longitud", 0)
            End Get
        End Property

        Public ReadOnly Property Decimales As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "decimales", 0)
            End Get
        End Property

        ''' <summary>
        ''' The properties stored for the data type.
        ''' </summary>
        Public ReadOnly Property PropiedadesAvanzadas__ As cListaDePropiedades
            Get
                Return pPropiedades
            End Get
        End Property

        Public ReadOnly Property Todas_Las_Propiedades_posibles As cListaDePropiedades
            Get
                Return cListaDePropiedades.CargarPosibles(MiCom.BaseDatos, "D", pPropiedades, pFila)
            End Get
        End Property

        Public Function Modifica_propiedad(ByRef Err As String, ByVal P As cPropiedad) As Boolean
            If Not cListaDePropiedades.GuardarPropiedad(MiCom.BaseDatos, "D", pId, String.Empty, "wf_catalogtipodatos", P, pPropiedades, Err) Then Return False
            If P.Columna <> String.Empty Then
                Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM wf_catalogtipodatos WHERE id = @p0", CInt(pId))
                If T.Rows.Count > 0 Then pFila = T.Rows(0)
                pItems = Nothing
            End If
            Return True
        End Function

#End Region

#Region "Combo"

        ''' <summary>
        ''' The combo lets several options be chosen (the value keeps their keys separated by ",").
        ''' </summary>
        Public ReadOnly Property Multiple As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "multiple", False)
            End Get
        End Property

        ''' <summary>
        ''' The combo finds its options as the user types, instead of listing them.
        ''' </summary>
        Public ReadOnly Property Autocomplete As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "autocomplete", False)
            End Get
        End Property

        ''' <summary>
        ''' The combo shows its options as a tree (each under its parent option).
        ''' </summary>
        Public ReadOnly Property VistaEnArbol As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "vistaenarbol", False)
            End Get
        End Property

        ''' <summary>
        ''' The combo shows its options grouped under their parent option's text.
        ''' </summary>
        Public ReadOnly Property VistaConAgrupaciones As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "vistaconagrupaciones", False)
            End Get
        End Property

        ''' <summary>
        ''' The user may add options to the combo (AniadirValorCombo).
        ''' </summary>
        Public ReadOnly Property PermitirAltas As Boolean
            Get
                Return cCatalogComponentePlan.Logico(pFila, "permitiraltas", False)
            End Get
        End Property

        ''' <summary>
        ''' The data type of the parent combo, or empty.
        ''' </summary>
        Public ReadOnly Property IdTipoDatosPadre As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "idtipodatospadre")
            End Get
        End Property

        ''' <summary>
        ''' The SQL that gives a child combo's options for a parent value ([@PGSCte!VALORPADRE]):
        ''' the type's own (sqlinithijo), else, for a child whose options are kept in the catalog,
        ''' the options that name that parent option.
        ''' </summary>
        Public ReadOnly Property SqlInitHijo As String
            Get
                Dim SQL As String = cCatalogComponentePlan.Texto(pFila, "sqlinithijo")
                If cUtilCadena.IsNull(SQL) AndAlso Not cUtilCadena.IsNull(IdTipoDatosPadre) AndAlso cUtilCadena.IsNull(cCatalogComponentePlan.Texto(pFila, "sqlitems")) Then
                    SQL = "SELECT clave, nombre, clavepadre, idicon FROM wf_catalogtipodatositem WHERE idtipodatos = " & CInt(pId).ToString & " AND clavepadre = '[@PGSCte!VALORPADRE]' ORDER BY orden, nombre"
                End If
                Return SQL
            End Get
        End Property

        ''' <summary>
        ''' SqlInitHijo also reads fields of the form, so a child combo's options can't be worked
        ''' out in the browser from the parent value alone.
        ''' </summary>
        Public ReadOnly Property SQLInitHijos_DependienteDeCampos As Boolean
            Get
                Return SqlInitHijo.IndexOf(cUtilSustituirVariables.MARCA_CAMPO, StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Whether the options have been read.
        ''' </summary>
        Public ReadOnly Property ItemsCargados As Boolean
            Get
                Return pItems IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' All the options, by key, read once (the same option objects until read again, so that a
        ''' tree remembers which are open).
        ''' </summary>
        Public ReadOnly Property pComboItems As Collection
            Get
                If pItems Is Nothing Then pItems = LeerItems()
                Return pItems
            End Get
        End Property

        Private Function LeerItems() As Collection
            Dim Res As New Collection
            Dim T As DataTable
            Dim SQL As String = cCatalogComponentePlan.Texto(pFila, "sqlitems")
            If Not cUtilCadena.IsNull(SQL) Then
                T = MiCom.BaseDatos.Tabla(cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Nothing, Nothing, cUtilSustituirVariables.eModoLiteral.SQL, True, False, 0))
            Else
                T = MiCom.BaseDatos.Tabla("SELECT clave, nombre, clavepadre, idicon FROM wf_catalogtipodatositem WHERE idtipodatos = @p0 ORDER BY orden, nombre", CInt(pId))
            End If
            For Each R As DataRow In T.Rows
                Dim I As cCatalogItem = Fila2Item(R)
                If I Is Nothing OrElse Res.Contains(I.Clave) Then Continue For
                Res.Add(I, I.Clave)
            Next
            Return Res
        End Function

        Private Shared Function Fila2Item(ByVal R As DataRow) As cCatalogItem
            If IsDBNull(R(0)) Then Return Nothing
            Dim I As New cCatalogItem
            I.Clave = R(0).ToString
            I.Nombre = If(R.Table.Columns.Count > 1 AndAlso Not IsDBNull(R(1)), R(1).ToString, I.Clave)
            If R.Table.Columns.Contains("clavepadre") AndAlso Not IsDBNull(R("clavepadre")) Then I.ClavePadre = R("clavepadre").ToString
            If R.Table.Columns.Contains("idicon") AndAlso Not IsDBNull(R("idicon")) Then I.IdIcon = R("idicon").ToString
            Return I
        End Function

        ''' <summary>
        ''' A new collection of the options (the option objects are shared), which the caller may
        ''' change. aRecargar reads them again from the catalog, each keeping whether it was open.
        ''' </summary>
        Public Function ComboItems(Optional ByVal aRecargar As Boolean = False) As Collection
            Dim Antes As Collection = If(aRecargar, pItems, Nothing)
            If aRecargar Then pItems = Nothing
            If Antes IsNot Nothing Then
                For Each I As cCatalogItem In pComboItems
                    If Antes.Contains(I.Clave) Then I.Open = CType(Antes(I.Clave), cCatalogItem).Open
                Next
            End If
            Return Copia(pComboItems, Function(I) True)
        End Function

        Private Shared Function Copia(ByVal aItems As Collection, ByVal aFiltro As Func(Of cCatalogItem, Boolean)) As Collection
            Dim Res As New Collection
            For Each I As cCatalogItem In aItems
                If aFiltro(I) Then Res.Add(I, I.Clave)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The key of the parent option of option aValor (empty when it has none).
        ''' </summary>
        Public Function ObtenerIdPadre(ByVal aValor As String) As String
            If cUtilCadena.IsNull(aValor) OrElse Not pComboItems.Contains(aValor) Then Return String.Empty
            Return CType(pComboItems(aValor), cCatalogItem).ClavePadre
        End Function

        ''' <summary>
        ''' The options that share aValor's parent (all when it has none): the list a dependent
        ''' combo shows when it already holds aValor.
        ''' </summary>
        Public Function ObtenerComboItemsXValor(ByVal aValor As String) As Collection
            Dim Padre As String = ObtenerIdPadre(aValor)
            If cUtilCadena.IsNull(Padre) Then Return ComboItems()
            Return ObtenerComboItemsXValorPadre(Padre)
        End Function

        ''' <summary>
        ''' The options under parent value aValorPadre: those of SqlInitHijo when the type has one,
        ''' else those whose parent key is aValorPadre.
        ''' </summary>
        Public Function ObtenerComboItemsXValorPadre(ByVal aValorPadre As String, Optional ByVal aFormulario As cCatalogFormulario = Nothing) As Collection
            If cUtilCadena.IsNull(SqlInitHijo) Then Return Copia(pComboItems, Function(I) I.ClavePadre = If(aValorPadre, String.Empty))
            Dim Res As New Collection
            Dim SQL As String = cUtilSustituirVariables.SustituirVariablesParaCamposCombo(MiCom, SqlInitHijo, aValorPadre, aFormulario)
            For Each R As DataRow In MiCom.BaseDatos.Tabla(SQL).Rows
                Dim I As cCatalogItem = Fila2Item(R)
                If I Is Nothing OrElse Res.Contains(I.Clave) Then Continue For
                ' The option object of the full list is kept when it has one (its open state).
                If pComboItems.Contains(I.Clave) Then I = CType(pComboItems(I.Clave), cCatalogItem)
                If cUtilCadena.IsNull(I.ClavePadre) Then I.ClavePadre = aValorPadre
                Res.Add(I, I.Clave)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The text of option aValor (for a multiple combo, the texts of its keys separated by
        ''' ";"); empty when it is no option.
        ''' </summary>
        Public Function ObtenerTextoItemXValor(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return String.Empty
            Dim V As String = aValor.ToString
            If cUtilCadena.IsNull(V) Then Return String.Empty
            If pComboItems.Contains(V) Then Return CType(pComboItems(V), cCatalogItem).NombreFinal
            If Multiple AndAlso V.Contains(",") Then
                Dim Textos As New List(Of String)
                For Each K As String In V.Split(","c)
                    If pComboItems.Contains(K.Trim) Then Textos.Add(CType(pComboItems(K.Trim), cCatalogItem).NombreFinal)
                Next
                Return String.Join(";", Textos)
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Adds an option with text aTexto (under parent aClavePadre) to the options kept in
        ''' wf_catalogtipodatositem, and answers its key (empty when the type takes no new options
        ''' or its options come from SQL).
        ''' </summary>
        Public Function AniadirValorCombo(ByVal aTexto As String, ByVal aClavePadre As String) As String
            Try
                If cUtilCadena.IsNull(aTexto) OrElse Not cUtilCadena.IsNull(cCatalogComponentePlan.Texto(pFila, "sqlitems")) Then Return String.Empty
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                Dim Clave As String = CStr(BD.Escalar("SELECT COALESCE(MAX(CASE WHEN clave ~ '^[0-9]+$' THEN CAST(clave AS bigint) END), 0) + 1 FROM wf_catalogtipodatositem WHERE idtipodatos = @p0", CInt(pId)))
                BD.Ejecutar("INSERT INTO wf_catalogtipodatositem (idtipodatos, clave, nombre, orden, clavepadre) VALUES (@p0, @p1, @p2, (SELECT COALESCE(MAX(orden), 0) + 1 FROM wf_catalogtipodatositem WHERE idtipodatos = @p0), @p3)",
                            CInt(pId), Clave, aTexto.Trim, If(cUtilCadena.IsNull(aClavePadre), CObj(DBNull.Value), CObj(aClavePadre)))
                pItems = Nothing
                Return Clave
            Catch ex As Exception
                TrataError(ex.Message, "AniadirValorCombo", Nombre, False)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' The list items (li) of a dropdown list for aItems, in aLista: each li carries the
        ''' option's key (value) and its text in an anchor that picks it; the one of aValorActual
        ''' is marked selected. In a tree the children of an option go in a list inside its li.
        ''' </summary>
        Public Sub CargarComboHTML(ByVal aItems As Collection, ByVal aLista As HtmlGenericControl, ByVal aNombreControlUnico As String, ByVal aValorActual As String)
            aLista.Controls.Clear()
            If aItems Is Nothing Then Exit Sub
            Dim Seleccionados As New HashSet(Of String)(If(aValorActual, String.Empty).Split(","c).Select(Function(S) S.Trim).Where(Function(S) S <> String.Empty))
            If VistaEnArbol Then
                Dim Raices As New List(Of cCatalogItem)
                For Each I As cCatalogItem In aItems
                    If cUtilCadena.IsNull(I.ClavePadre) OrElse Not aItems.Contains(I.ClavePadre) Then Raices.Add(I)
                Next
                For Each I As cCatalogItem In Raices
                    aLista.Controls.Add(NuevoLi(I, aItems, aNombreControlUnico, Seleccionados, 0))
                Next
            ElseIf VistaConAgrupaciones Then
                Dim Grupo As String = Nothing
                For Each I As cCatalogItem In aItems
                    If I.ClavePadre <> Grupo Then
                        Grupo = I.ClavePadre
                        Dim Cabecera As New HtmlGenericControl("li")
                        Cabecera.Attributes("class") = " dropdown-header "
                        Dim TextoGrupo As String = Grupo
                        If pComboItems.Contains(Grupo) Then TextoGrupo = CType(pComboItems(Grupo), cCatalogItem).NombreFinal
                        Cabecera.InnerText = cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, TextoGrupo)
                        aLista.Controls.Add(Cabecera)
                    End If
                    aLista.Controls.Add(NuevoLi(I, Nothing, aNombreControlUnico, Seleccionados, 0))
                Next
            Else
                For Each I As cCatalogItem In aItems
                    aLista.Controls.Add(NuevoLi(I, Nothing, aNombreControlUnico, Seleccionados, 0))
                Next
            End If
        End Sub

        Private Function NuevoLi(ByVal I As cCatalogItem, ByVal aArbol As Collection, ByVal aUnico As String, ByVal aSeleccionados As HashSet(Of String), ByVal aNivel As Integer) As HtmlGenericControl
            Dim Li As New HtmlGenericControl("li")
            Li.ID = "LI_" & aUnico & "_" & LimpiarId(I.Clave)
            Li.Attributes("value") = I.Clave
            Li.Attributes("class") = " PWDropdownItem " & If(aSeleccionados.Contains(I.Clave), " selected ", String.Empty)
            Dim IdIcono As String = String.Empty
            Dim Texto As String = String.Empty
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, I.NombreFinal, IdIcono, Texto)
            If cUtilCadena.IsNull(IdIcono) Then IdIcono = I.IdIcon
            Dim A As New HtmlAnchor
            A.HRef = "#"
            A.InnerText = Texto
            A.Attributes("data-value") = I.Clave
            If Not cUtilCadena.IsNull(IdIcono) Then
                A.Attributes("class") = " icon "
                A.Style("background-image") = "url(" & cAppIco.UrlIcoXId(IdIcono, MiCom) & ")"
            End If
            A.Attributes("onclick") = "combo_dropdown_Select(" & cUtilCadena.Str2JavascriptParametro(aUnico, "'") & "," & cUtilCadena.Str2JavascriptParametro(I.Clave, "'") & ",'" & Li.ClientID & "',this," & If(Multiple, "true", "false") & "); return false;"
            Li.Controls.Add(A)
            If aArbol IsNot Nothing Then
                Dim Hijos As New List(Of cCatalogItem)
                For Each H As cCatalogItem In aArbol
                    If H.ClavePadre = I.Clave AndAlso H.Clave <> I.Clave Then Hijos.Add(H)
                Next
                If Hijos.Count > 0 Then
                    Li.Attributes("class") &= If(I.Open, " PWArbolAbierto ", " PWArbolCerrado ")
                    Dim Ul As New HtmlGenericControl("ul")
                    Ul.Attributes("class") = " PWArbol " & If(I.Open, String.Empty, " PWArbolOculto ")
                    Dim Grupo As New HtmlGenericControl("div")
                    Grupo.Attributes("class") = " PWArbolGrupo "
                    For Each H As cCatalogItem In Hijos
                        Grupo.Controls.Add(NuevoLi(H, aArbol, aUnico, aSeleccionados, aNivel + 1))
                    Next
                    Ul.Controls.Add(Grupo)
                    Li.Controls.Add(Ul)
                End If
            End If
            Return Li
        End Function

        Friend Shared Function LimpiarId(ByVal aClave As String) As String
            Dim S As New Text.StringBuilder
            For Each C As Char In If(aClave, String.Empty)
                S.Append(If(Char.IsLetterOrDigit(C), C, "_"c))
            Next
            Return S.ToString
        End Function

#End Region

    End Class

End Namespace
