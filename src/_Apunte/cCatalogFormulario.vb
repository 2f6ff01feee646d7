Imports System.Data
Imports System.Xml

Namespace _Apunte

    ''' <summary>
    ''' A form of the catalog (wf_catalogformulario) over a table of records (TablaDatos, with
    ''' NbCampoID as its key): its tabs and blocks, fields, design elements, data types and
    ''' properties (CargarEstructuraFormulario), and the values of one record
    ''' (CargarDatosDelformularioXId, DatosFormulario), which it validates and saves
    ''' (GuardarValoresDelFormulario_).
    ''' </summary>
    Public Class cCatalogFormulario
        Inherits cClaseBaseConBd

#Region "Enumeraciones"

        ''' <summary>
        ''' How far a form has been loaded. The load states of the form's several callers share
        ''' this scale: 0 nothing, 1 the structure, 2 the data of a record, 3 a new record in the
        ''' making.
        ''' </summary>
        Public Enum eEstadoDeCargaDelFormulario
            noinicializado = 0
            Estructura_ok = 1
            Datos_Cargados = 2
            FormularioEnOperacionParaAlta = 3
        End Enum

        Public Enum eEstadoCarga
            SinCargar = 0
            EstructuraCargada = 1
            DatosCargados = 2
        End Enum

        Public Enum eEstadoDeCarga
            VENTANA0 = 0
            Estructura = 1
            DatosIniciale = 2
        End Enum

        ''' <summary>
        ''' How the form lays out its tabs.
        ''' </summary>
        Public Enum eEstiloTabs
            CLASICO_TABS_ARRIBA_JS = 0
            A_la_vez_todos_los_tabs_con_barra_de_links_arboles_o_tabs_sin_titulo_ni_cajas
            accion_unica_radiobut
            accionunica
            Acordeon
            ACORDEON_PLEGADO_PRIMERO_ABIERTO
            ACORDEON_PLEGADO_PRIMERO_CERRADO
            Acordeon_popup
            Acordeon_universal
            Acordeon_universal_sin_link_superior
            AcordeonMultiple
            AcordeonUnico
            AcordionTabs
            AcordionTabsMultiple
            AcordionTabsUnico
            Agrupado
            Arbol
            ARBOL_CLASICO_TABS_VERTICAL_A_DERECHA_NET
            Arbol_de_secciones
            ARBOL_TABS_VERTICAL_A_DERECHA_NET_SIN_BOTONES
            ArbolLateral
            CriterioEstandar
            Desplegable
            DiscoSinTabs
            DivDesplegables
            DivDesplegablesRWD
            DivDesplegablesSobreAcordeon
            DivPuroLScroll
            DivYTab
            EntabladoAcordeon
            FichaWizardHorizontal
            FicheroTareas
            lista_continua_Con_caja_de_titulo
            LISTA_VERTICAL_CONSECUTIVA
            LISTA_VERTICAL_TAB1_OCULTO
            ListaContinua
            listaInicialDesplegable
            listaInicialDesplegable_yAC
            listaMultiDesplegable
            listaMultiDesplegableAC
            listaTabsLeft
            ModoReordenacionDeTabs
            No_Consolidar_Tabs
            NoTabs
            Persiana
            PredeterminadoMinimalista
            S_LISTA
            S_LISTACONTINUA
            Scroll_Zona_ID
            Scroll_Zona_Nombre
            SinTabs
            soloiconos
            SoloIconosConLabels
            Tab_Slide_box
            TabArbol
            TabLeftAutomatico
            TabListado_verticales_comoCabeceras
            Tabs_clasicos
            Tabs_En_Extension
            Tabs_Ninguno
            Tabs_Normal
            TabsEnColumnas
            TabTopAutomatico
            TemplateMelvivik
            Tipico_tabs_sin_cajas
            Todos_los_tabs_a_la_vez
            VerticalParaColumnas
            ' The classic tabs above the form go by these names too.
            tabs = CLASICO_TABS_ARRIBA_JS
            S_TABSJS = CLASICO_TABS_ARRIBA_JS
        End Enum

        ''' <summary>
        ''' How the form is drawn: fields placed at their positions (normal), in the responsive
        ''' grid (Responsive), or the other layouts.
        ''' </summary>
        Public Enum eModoRenderizacion
            normal = 0
            formulario = 0
            PosicionAbsoluta = 0
            ModoWeb = 0
            Responsive = 1
            responsivo = 1
            HtmlResponsive = 1
            Bootstrap = 1
            Movil = 1
            NormalPW_ResponsiveFree = 1
            TodoElFormularioVisibleEnUnaVentana = 2
            PrimerNivel = 3
            ComoTabla = 4
            Tabla = 4
            _De_Tabla_Con_Cabecera = 5
            Tablas_RWDSL = 6
            PorColumnas = 7
            DocumentoPDF = 8
            DocumentoRepresentacion = 9
            HTML = 10
            ParaVistasMVC = 11
            formularioRepeaterItem_vista = 12
            FormularioRelacionadoSinDiv = 13
        End Enum

        ''' <summary>
        ''' Values of the Visible, Escritura and PonerFoco results of a tab's calculation.
        ''' </summary>
        Public Enum CampoVisibleSi
            NO = 0
            SI = 1
        End Enum

        Public Enum CampoEscritura
            NO = 0
            SI = 1
        End Enum

        Public Enum CampoPonerFoco
            NO = 0
            SI_ = 1
        End Enum

#End Region

        Public Const TIPO_COMPONENTE As String = "F"
        Public Const SUFIJO_COLUMNA_ID_RENOMBRADA As String = "_campoid"

        Protected pFila As DataRow = Nothing
        Protected pPropiedades As New cListaDePropiedades
        Protected pTitulo As String = Nothing
        Protected pTabs As New Collection
        Protected pBloques As New Collection
        Protected pCampos As New Collection
        Protected pElementosDiseno As New Collection
        Protected pDatos As New Collection
        Protected pTiposDatos As New Dictionary(Of String, cCatalogFormularioTipoDatos)(StringComparer.OrdinalIgnoreCase)
        Protected pColumnasTabla As Dictionary(Of String, String) = Nothing
        Protected pValoresCargados As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Protected pEstructuraCargada As Boolean = False
        Protected pIdRegistroDatos As String = String.Empty
        Protected pIdRegistroDatosPadre As String = String.Empty
        Protected pEstadoDeCarga As Integer = eEstadoDeCargaDelFormulario.noinicializado
        Protected pLoHanTocado As Boolean = False
        Protected pRenderizadoSoloLectura As Boolean = False
        Protected pAjaxJSInfoNombreControl As String = String.Empty
        Protected pIdentificadorControlFormulario As String = String.Empty
        Protected pDisenoDesdeWeb As Boolean = False
        Protected pDatoContenedor As Object = Nothing
        Protected pCalculoGeneral As cCalculo = Nothing
        Protected pFormularioAsociado As cCatalogFormulario = Nothing
        Protected pFormularioAsociadoBifurcacion As cCatalogProcesoRespuesta = Nothing
        Protected pFormularioAsociadoSL As Boolean = False
        Protected pFormularioAsociadoMostrarBotonDeGrabar As Boolean = True
        Protected pFormularioAsociadoRefrescarPadre As Boolean = False
        Protected pFormularioAsociadoIdPadre As String = String.Empty
        Protected pAuxTab As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

#Region "Definición del formulario"

        Public ReadOnly Property Id As String
            Get
                If pFila Is Nothing Then Return String.Empty
                Return pFila("id").ToString
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombre")
            End Get
        End Property

        Public ReadOnly Property __Nombre As String
            Get
                Return Nombre
            End Get
        End Property

        ''' <summary>
        ''' The title shown: the one given, else the catalog's, in the user's language.
        ''' </summary>
        Public Property Titulo As String
            Get
                If pTitulo IsNot Nothing Then Return pTitulo
                Return cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, cCatalogComponentePlan.Texto(pFila, "titulo", Nombre))
            End Get
            Set(ByVal value As String)
                pTitulo = value
            End Set
        End Property

        ''' <summary>
        ''' The table that holds the form's records.
        ''' </summary>
        Public ReadOnly Property TablaDatos As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "tabladatos").Trim
            End Get
        End Property

        ''' <summary>
        ''' The key column of the form's table.
        ''' </summary>
        Public ReadOnly Property NbCampoID As String
            Get
                Dim N As String = cCatalogComponentePlan.Texto(pFila, "nbcampoid").Trim
                If N = String.Empty Then Return "id"
                Return N
            End Get
        End Property

        ''' <summary>
        ''' The column of the form's table that holds the parent record's id (subforms), or empty.
        ''' </summary>
        Public ReadOnly Property NombreColumnaPadreId As String
            Get
                Return cCatalogComponentePlan.Texto(pFila, "nombrecolumnapadreid").Trim
            End Get
        End Property

        ''' <summary>
        ''' The name a field over the key column takes in the tables of rows, so that it does not
        ''' clash with the key.
        ''' </summary>
        Public ReadOnly Property ColumnaRenombradaPorCoincidirConElId As String
            Get
                Return NbCampoID.ToLowerInvariant & SUFIJO_COLUMNA_ID_RENOMBRADA
            End Get
        End Property

        Public ReadOnly Property Estilo As eEstiloTabs
            Get
                Return CType(cCatalogComponentePlan.Entero(pFila, "estilo", eEstiloTabs.CLASICO_TABS_ARRIBA_JS), eEstiloTabs)
            End Get
        End Property

        Public ReadOnly Property Modorenderizacion As eModoRenderizacion
            Get
                Return CType(cCatalogComponentePlan.Entero(pFila, "modorenderizacion", eModoRenderizacion.normal), eModoRenderizacion)
            End Get
        End Property

        ''' <summary>
        ''' The form is drawn in the responsive grid.
        ''' </summary>
        Public ReadOnly Property PA_Responsive As Boolean
            Get
                Return Modorenderizacion = eModoRenderizacion.Responsive
            End Get
        End Property

        ''' <summary>
        ''' PA_Responsive as text ("True"/"False").
        ''' </summary>
        Public ReadOnly Property Responsive_Status As String
            Get
                Return PA_Responsive.ToString
            End Get
        End Property

        Public ReadOnly Property ncol As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "ncol", 1)
            End Get
        End Property

        Public ReadOnly Property Ancho As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "ancho", 0)
            End Get
        End Property

        Public ReadOnly Property Alto As Integer
            Get
                Return cCatalogComponentePlan.Entero(pFila, "alto", 0)
            End Get
        End Property

        Public ReadOnly Property PropiedadesAvanzadas As cListaDePropiedades
            Get
                Return pPropiedades
            End Get
        End Property

        Public ReadOnly Property Todas_Las_Propiedades_Posibles As cListaDePropiedades
            Get
                Return cListaDePropiedades.CargarPosibles(MiCom.BaseDatos, TIPO_COMPONENTE, pPropiedades, pFila)
            End Get
        End Property

        Public Function Modifica_propiedad(ByRef Err As String, ByVal P As cPropiedad) As Boolean
            If Not cListaDePropiedades.GuardarPropiedad(MiCom.BaseDatos, TIPO_COMPONENTE, Id, Id, "wf_catalogformulario", P, pPropiedades, Err) Then Return False
            If P.Columna <> String.Empty Then LeerFilaFormulario(Nombre)
            Return True
        End Function

        ''' <summary>
        ''' The form's XML schema (its version, and whether the form is in design: DisenoDesdeWeb).
        ''' </summary>
        Public ReadOnly Property MiEsquemaXML As cSys_EsquemaXMLBase
            Get
                Return New cSys_EsquemaXMLBase(CType(cCatalogComponentePlan.Entero(pFila, "versionesquema", cSys_EsquemaXMLBase.eVersionEsquemaXML.V1), cSys_EsquemaXMLBase.eVersionEsquemaXML), pDisenoDesdeWeb)
            End Get
        End Property

        ''' <summary>
        ''' The form is being designed from the web designer.
        ''' </summary>
        Public Property DisenoDesdeWeb As Boolean
            Get
                Return pDisenoDesdeWeb
            End Get
            Set(ByVal value As Boolean)
                pDisenoDesdeWeb = value
            End Set
        End Property

        Public Property AjaxJSInfoNombreControl As String
            Get
                Return pAjaxJSInfoNombreControl
            End Get
            Set(ByVal value As String)
                pAjaxJSInfoNombreControl = value
            End Set
        End Property

        ''' <summary>
        ''' The name of the control that shows the form in the page.
        ''' </summary>
        Public Property IdentificadorControlFormulario As String
            Get
                Return pIdentificadorControlFormulario
            End Get
            Set(ByVal value As String)
                pIdentificadorControlFormulario = value
            End Set
        End Property

        Public Property Formulario_Renderizado_En_Solo_Lectura As Boolean
            Get
                Return pRenderizadoSoloLectura
            End Get
            Set(ByVal value As Boolean)
                pRenderizadoSoloLectura = value
            End Set
        End Property

        ''' <summary>
        ''' The value holder (cDatoProcesoFormulario) whose form this is, for a form shown inside a
        ''' form field; else Nothing.
        ''' </summary>
        Public ReadOnly Property DatoContenedor_ As Object
            Get
                Return pDatoContenedor
            End Get
        End Property

#End Region

#Region "Carga de la definición"

        Private Function LeerFilaFormulario(ByVal aNombre As String) As Boolean
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM wf_catalogformulario WHERE lower(nombre) = lower(@p0)", aNombre)
            If T.Rows.Count = 0 Then Return False
            pFila = T.Rows(0)
            Dim P As Dictionary(Of String, cListaDePropiedades) = cListaDePropiedades.AgruparXComponente(MiCom.BaseDatos.Tabla("SELECT tipocomponente, idcomponente, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente = @p0 AND idcomponente = @p1", TIPO_COMPONENTE, CInt(pFila("id"))))
            pPropiedades = New cListaDePropiedades
            If P.ContainsKey(TIPO_COMPONENTE & "|" & Id) Then pPropiedades = P(TIPO_COMPONENTE & "|" & Id)
            Dim TextoCalculo As String = cCatalogComponentePlan.Texto(pFila, "calculo")
            pCalculoGeneral = If(cUtilCadena.IsNull(TextoCalculo), Nothing, New cCalculo(MiCom, TextoCalculo))
            pColumnasTabla = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Loads form aNombre: its definition; its structure when aCargarEstructura; and, when
        ''' aCargarDatos, record aIdRegistro (a new record with the defaults when aIdRegistro is
        ''' empty). aDatoContenedor is the value holder of the form field that shows it, if any;
        ''' aEjecutarCalculos runs the calculations of its fields after the data are loaded.
        ''' False when the form does not exist or the record could not be read.
        ''' </summary>
        Public Function LoadXNombre(ByVal aNombre As String, ByVal aDatoContenedor As Object, Optional ByVal aCargarEstructura As Boolean = True, Optional ByVal aCargarDatos As Boolean = False,
                                    Optional ByVal aIdRegistro As String = "", Optional ByVal aIdRegistroPadre As String = "", Optional ByVal aEjecutarCalculos As Boolean = False) As Boolean
            Try
                If cUtilCadena.IsNull(aNombre) Then Return False
                If Not LeerFilaFormulario(aNombre.Trim) Then Return False
                pDatoContenedor = aDatoContenedor
                pEstructuraCargada = False
                pIdRegistroDatos = If(aIdRegistro, String.Empty)
                pIdRegistroDatosPadre = If(aIdRegistroPadre, String.Empty)
                pEstadoDeCarga = eEstadoDeCargaDelFormulario.noinicializado
                If aCargarEstructura OrElse aCargarDatos Then
                    If Not CargarEstructuraFormulario(True) Then Return False
                End If
                If aCargarDatos Then
                    If cUtilCadena.IsNull(aIdRegistro) Then
                        LimpiarDatosDelFormulario(True)
                        pIdRegistroDatosPadre = If(aIdRegistroPadre, String.Empty)
                    ElseIf Not CargarDatosDelformularioXId(aIdRegistro) Then
                        Return False
                    End If
                    If aEjecutarCalculos Then EjecucionInternaDeCalculos()
                End If
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "LoadXNombre", aNombre, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads form aNombre for the designer: its definition and structure, no record.
        ''' </summary>
        Public Function LoadXNombre_ParaDiseno(ByVal aNombre As String) As Boolean
            Return LoadXNombre(aNombre, Nothing, True, False)
        End Function

        ''' <summary>
        ''' Reads the form's definition and structure again and, when it has a record, its data.
        ''' </summary>
        Public Sub RefrescarEstructuraYDatosDelFormulario()
            If Not LeerFilaFormulario(Nombre) Then Exit Sub
            CargarEstructuraFormulario(True)
            If Not cUtilCadena.IsNull(pIdRegistroDatos) Then CargarDatosDelformularioXId(pIdRegistroDatos)
        End Sub

        ''' <summary>
        ''' Loads the form's structure: its tabs and blocks, fields, design elements and their
        ''' properties, and a value holder for each field (DatosFormulario). Done once unless
        ''' aRecargar. aDatosXML, when given, holds values to load into the fields afterwards.
        ''' </summary>
        Public Function CargarEstructuraFormulario(Optional ByVal aRecargar As Boolean = False, Optional ByVal aDatosXML As XmlNode = Nothing) As Boolean
            Try
                If pFila Is Nothing Then Return False
                If pEstructuraCargada AndAlso Not aRecargar Then
                    If aDatosXML IsNot Nothing Then Return CargarDatosDelformularioXXML__(aDatosXML, Nothing)
                    Return True
                End If
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                Dim IdF As Integer = CInt(pFila("id"))
                Dim Props As Dictionary(Of String, cListaDePropiedades) = cListaDePropiedades.AgruparXComponente(BD.Tabla("SELECT tipocomponente, idcomponente, nombre, valor FROM wf_catalogpropiedad WHERE idformulario = @p0", IdF))
                Dim PropsDe = Function(aTipo As String, aId As Object) As cListaDePropiedades
                                  Dim L As cListaDePropiedades = Nothing
                                  If Props.TryGetValue(aTipo & "|" & aId.ToString, L) Then Return L
                                  Return New cListaDePropiedades
                              End Function

                pTabs = New Collection
                pBloques = New Collection
                pCampos = New Collection
                pElementosDiseno = New Collection
                pDatos = New Collection
                pTiposDatos.Clear()

                ' Tabs and blocks, then each inside its parent.
                Dim TB As DataTable = BD.Tabla("SELECT * FROM wf_catalogformulariobloque WHERE idformulario = @p0 ORDER BY orden, id", IdF)
                Dim Padres As New Dictionary(Of String, String)
                For Each R As DataRow In TB.Rows
                    Dim B As cCatalogFormularioBloque
                    If cCatalogComponentePlan.Entero(R, "tipo", eTipoBloque.Bloque) = eTipoBloque.Tabs Then
                        B = New cCatalogFormularioTab(MiCom)
                    Else
                        B = New cCatalogFormularioBloque(MiCom)
                    End If
                    B.Cargar(Me, R, PropsDe(If(TypeOf B Is cCatalogFormularioTab, "T", "B"), R("id")))
                    pBloques.Add(B, B.Id)
                    If TypeOf B Is cCatalogFormularioTab Then pTabs.Add(B, B.Id)
                    Padres(B.Id) = cCatalogComponentePlan.Texto(R, "idbloquepadre")
                Next
                For Each B As cCatalogFormularioBloque In pBloques
                    Dim IdPadre As String = Padres(B.Id)
                    If Not cUtilCadena.IsNull(IdPadre) AndAlso pBloques.Contains(IdPadre) AndAlso IdPadre <> B.Id Then
                        CType(pBloques(IdPadre), cCatalogFormularioBloque).AddBloqueHijo(B)
                    End If
                Next

                ' A form with no tabs shows everything in one tab that the catalog does not keep.
                Dim TabImplicito As cCatalogFormularioTab = Nothing
                If pTabs.Count = 0 Then
                    TabImplicito = New cCatalogFormularioTab(MiCom)
                    TabImplicito.setID = 0
                    TabImplicito.SetTitulo = cCatalogComponentePlan.Texto(pFila, "titulo", Nombre)
                    TabImplicito.MiFormulario = Me
                    pTabs.Add(TabImplicito, TabImplicito.Id)
                    pBloques.Add(TabImplicito, TabImplicito.Id)
                End If

                ' Fields, each with its data type.
                For Each R As DataRow In BD.Tabla("SELECT * FROM wf_catalogcampo WHERE idformulario = @p0 ORDER BY orden, id", IdF).Rows
                    Dim T As cCatalogFormularioTipoDatos = TipoDatosXId(cCatalogComponentePlan.Texto(R, "idtipodatos"), False)
                    Dim C As cCatalogProcesoCampo = cCatalogProcesoCampo.Crear(MiCom, Me, R, PropsDe("C", R("id")), T)
                    If pCampos.Contains(C.Nombre) Then Continue For
                    pCampos.Add(C, C.Nombre)
                    Dim Contenedor As cCatalogFormularioBloque = ContenedorDe(cCatalogComponentePlan.Texto(R, "idbloque"), TabImplicito)
                    If Contenedor IsNot Nothing Then Contenedor.AddCampo(C)
                Next

                ' Design elements.
                For Each R As DataRow In BD.Tabla("SELECT e.*, octet_length(e.datos) AS dldatos FROM wf_catalogelementodiseno e WHERE e.idformulario = @p0 ORDER BY e.orden, e.id", IdF).Rows
                    Dim E As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.Crear(MiCom, Me, R, PropsDe("E", R("id")))
                    pElementosDiseno.Add(E, E.Id)
                    Dim Contenedor As cCatalogFormularioBloque = ContenedorDe(cCatalogComponentePlan.Texto(R, "idbloque"), TabImplicito)
                    If Contenedor IsNot Nothing Then Contenedor.AddED(E)
                Next

                ' A value holder for each field.
                For Each C As cCatalogProcesoCampo In pCampos
                    Dim D As cDatoProceso = CrearDatoProceso(C)
                    C.AsignarDatoProceso(D)
                    If D IsNot Nothing Then pDatos.Add(D, C.Nombre)
                Next

                pEstructuraCargada = True
                If pEstadoDeCarga < eEstadoDeCargaDelFormulario.Estructura_ok Then pEstadoDeCarga = eEstadoDeCargaDelFormulario.Estructura_ok
                If aDatosXML IsNot Nothing Then Return CargarDatosDelformularioXXML__(aDatosXML, Nothing)
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "CargarEstructuraFormulario", Nombre, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The tab or block of id aIdBloque; with no id (or one that does not exist), the form's
        ''' implicit tab when it has one.
        ''' </summary>
        Private Function ContenedorDe(ByVal aIdBloque As String, ByVal aTabImplicito As cCatalogFormularioTab) As cCatalogFormularioBloque
            If Not cUtilCadena.IsNull(aIdBloque) AndAlso pBloques.Contains(aIdBloque) Then Return CType(pBloques(aIdBloque), cCatalogFormularioBloque)
            Return aTabImplicito
        End Function

        ''' <summary>
        ''' The value holder of a field, of the class its kind of data needs.
        ''' </summary>
        ''' <summary>
        ''' The calculation of text aTexto (a tab's or block's OnLoad...); Nothing when empty.
        ''' </summary>
        Friend Shared Function NuevoCalculo(ByVal aCom As cComunArea, ByVal aTexto As String) As cCalculo
            If cUtilCadena.IsNull(aTexto) Then Return Nothing
            Return New cCalculo(aCom, aTexto)
        End Function

        Protected Overridable Function CrearDatoProceso(ByVal aCampo As cCatalogProcesoCampo) As cDatoProceso
            Return cDatoProceso.Crear(MiCom, aCampo)
        End Function

        ''' <summary>
        ''' Data type aId, read once per form (aRecargar reads it again).
        ''' </summary>
        Public Function TipoDatosXId(ByVal aId As String, ByVal aRecargar As Boolean) As cCatalogFormularioTipoDatos
            If cUtilCadena.IsNull(aId) Then Return Nothing
            Dim T As cCatalogFormularioTipoDatos = Nothing
            If Not aRecargar AndAlso pTiposDatos.TryGetValue(aId, T) Then Return T
            T = cCatalogFormularioTipoDatos.Cargar(MiCom, aId)
            If T IsNot Nothing Then pTiposDatos(aId) = T
            Return T
        End Function

        ''' <summary>
        ''' The data types the form's fields use, by id.
        ''' </summary>
        Public ReadOnly Property GetTipoDatosFormulario As Collection
            Get
                Dim Res As New Collection
                For Each C As cCatalogProcesoCampo In pCampos
                    Dim T As cCatalogFormularioTipoDatos = C.Tipo(False)
                    If T IsNot Nothing AndAlso Not Res.Contains(T.Id) Then Res.Add(T, T.Id)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' The fields of data type aIdTipoDatos.
        ''' </summary>
        Public Function GetCampoXTipoDatos(ByVal aIdTipoDatos As String) As Collection
            Dim Res As New Collection
            For Each C As cCatalogProcesoCampo In pCampos
                Dim T As cCatalogFormularioTipoDatos = C.Tipo(False)
                If T IsNot Nothing AndAlso T.Id = aIdTipoDatos Then Res.Add(C, C.Nombre)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The columns of the form's table with their PostgreSQL types (read once).
        ''' </summary>
        Friend ReadOnly Property ColumnasDeTablaDatos As HashSet(Of String)
            Get
                Return New HashSet(Of String)(TiposDeColumna.Keys, StringComparer.OrdinalIgnoreCase)
            End Get
        End Property

        Private ReadOnly Property TiposDeColumna As Dictionary(Of String, String)
            Get
                If pColumnasTabla Is Nothing Then
                    pColumnasTabla = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    If Not cUtilCadena.IsNull(TablaDatos) Then
                        For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT column_name, data_type FROM information_schema.columns WHERE table_name = lower(@p0) ORDER BY ordinal_position", TablaDatos).Rows
                            pColumnasTabla(R("column_name").ToString) = R("data_type").ToString
                        Next
                    End If
                End If
                Return pColumnasTabla
            End Get
        End Property

#End Region

#Region "Colecciones"

        ''' <summary>
        ''' The tabs, by id, in order.
        ''' </summary>
        Public ReadOnly Property Tabs As Collection
            Get
                Return pTabs
            End Get
        End Property

        ''' <summary>
        ''' All the tabs and blocks, by id.
        ''' </summary>
        Public ReadOnly Property Bloques As Collection
            Get
                Return pBloques
            End Get
        End Property

        ''' <summary>
        ''' The fields, by name, in order.
        ''' </summary>
        Public Overridable ReadOnly Property CamposFormulario As Collection
            Get
                Return pCampos
            End Get
        End Property

        ''' <summary>
        ''' The design elements, by id, in order.
        ''' </summary>
        Public ReadOnly Property ElementosDiseno As Collection
            Get
                Return pElementosDiseno
            End Get
        End Property

        Public ReadOnly Property _ElementosDiseno As IEnumerable
            Get
                Return pElementosDiseno
            End Get
        End Property

        ''' <summary>
        ''' The value holder of each field for the form's record, by field name.
        ''' </summary>
        Public ReadOnly Property DatosFormulario As Collection
            Get
                Return pDatos
            End Get
        End Property

        ''' <summary>
        ''' The fields and the design elements, by order (a new list each time): the columns of a
        ''' table of the form's records. aSoloVisibles leaves out the hidden ones.
        ''' </summary>
        Public Function CamposYBotones(Optional ByVal aSoloVisibles As Boolean = False) As ArrayList
            Dim L As New List(Of Tuple(Of Integer, Integer, Object))
            Dim i As Integer = 0
            For Each C As cCatalogProcesoCampo In pCampos
                If aSoloVisibles AndAlso Not C.Visible_ Then Continue For
                L.Add(Tuple.Create(C.Orden, i, CObj(C)))
                i += 1
            Next
            For Each E As cCatalogFormularioElementoDiseno In pElementosDiseno
                If aSoloVisibles AndAlso Not E.Visible_ Then Continue For
                L.Add(Tuple.Create(E.Orden, i, CObj(E)))
                i += 1
            Next
            Dim Res As New ArrayList
            For Each X In L.OrderBy(Function(T) T.Item1).ThenBy(Function(T) T.Item2)
                Res.Add(X.Item3)
            Next
            Return Res
        End Function

        ''' <summary>
        ''' The calculations of the fields (cCalculo_Campo), in the order of property
        ''' ordencalculo of each field, then the fields' order.
        ''' </summary>
        Public ReadOnly Property Calculos As IEnumerable
            Get
                Dim L As New List(Of cCatalogProcesoCampo)
                For Each C As cCatalogProcesoCampo In pCampos
                    If C.Calculo IsNot Nothing Then L.Add(C)
                Next
                Return L.OrderBy(Function(C) C.PropiedadesAvanzadas.ItemValueInt("ordencalculo", 0)).Select(Function(C) C.Calculo).ToList()
            End Get
        End Property

        Public ReadOnly Property CalculoGeneralDelFormulario As cCalculo
            Get
                Return pCalculoGeneral
            End Get
        End Property

        ''' <summary>
        ''' The name of the field over column aColumna, or empty.
        ''' </summary>
        Public Function NombreCampoXNombrecolumna(ByVal aColumna As String) As String
            For Each C As cCatalogProcesoCampo In pCampos
                If String.Equals(C.ColumnName, aColumna, StringComparison.OrdinalIgnoreCase) Then Return C.Nombre
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' The id of the tab that holds field aNombreCampo, or empty.
        ''' </summary>
        Public Function idTabXCampo(ByVal aNombreCampo As String) As String
            If Not pCampos.Contains(aNombreCampo) Then Return String.Empty
            Dim T As cCatalogFormularioTab = CType(pCampos(aNombreCampo), cCatalogProcesoCampo).MiTab
            Return If(T Is Nothing, String.Empty, T.Id)
        End Function

        ''' <summary>
        ''' The id of the tab that holds design element aId, or empty.
        ''' </summary>
        Public Function idTabXElemDis(ByVal aId As String) As String
            If Not pElementosDiseno.Contains(aId) Then Return String.Empty
            Return CType(pElementosDiseno(aId), cCatalogFormularioElementoDiseno).IdFormularioTab
        End Function

        ''' <summary>
        ''' The combo field named aNombre, or the parent combo of that name of a combo of the form.
        ''' </summary>
        Public Function BuscarCampoPadre(ByVal aNombre As String) As cCatalogProcesoCampo_Combo
            If pCampos.Contains(aNombre) Then Return TryCast(pCampos(aNombre), cCatalogProcesoCampo_Combo)
            For Each C As cCatalogProcesoCampo In pCampos
                If TypeOf C Is cCatalogProcesoCampo_Combo Then
                    Dim P As cCatalogProcesoCampo = CType(C, cCatalogProcesoCampo_Combo).Find_CampoPadreXNombre(aNombre)
                    If P IsNot Nothing Then Return TryCast(P, cCatalogProcesoCampo_Combo)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Form aNombre among this one and the forms it holds (the forms of its form fields, of
        ''' its embedded forms and the form it opened apart); with aIdRegistro, the one with that
        ''' record. aPadre restricts to forms whose parent record is it. Nothing when none is.
        ''' aCualquierRegistro ignores the record when no form has it.
        ''' </summary>
        Public Function BuscarFormulario(ByVal aNombre As String, Optional ByVal aIdRegistro As String = Nothing, Optional ByVal aPadre As Object = Nothing, Optional ByVal aCualquierRegistro As Boolean = False) As cCatalogFormulario
            Dim Candidatos As New List(Of cCatalogFormulario)
            Dim Vistos As New HashSet(Of cCatalogFormulario)
            pReunirFormularios(Me, Candidatos, Vistos)
            Dim DelNombre = Candidatos.Where(Function(F) String.Equals(F.Nombre, aNombre, StringComparison.OrdinalIgnoreCase)).ToList()
            If aPadre IsNot Nothing AndAlso Not cUtilCadena.IsNull(aPadre.ToString) Then DelNombre = DelNombre.Where(Function(F) F.IdRegistroDatosPadre = aPadre.ToString).ToList()
            If DelNombre.Count = 0 Then Return Nothing
            If aIdRegistro Is Nothing Then Return DelNombre(0)
            For Each F As cCatalogFormulario In DelNombre
                If If(F.IdRegistroDatos, String.Empty) = aIdRegistro Then Return F
            Next
            If aCualquierRegistro OrElse cUtilCadena.IsNull(aIdRegistro) Then Return DelNombre(0)
            Return Nothing
        End Function

        Private Shared Sub pReunirFormularios(ByVal aF As cCatalogFormulario, ByVal aLista As List(Of cCatalogFormulario), ByVal aVistos As HashSet(Of cCatalogFormulario))
            If aF Is Nothing OrElse aVistos.Contains(aF) Then Exit Sub
            aVistos.Add(aF)
            aLista.Add(aF)
            For Each D As Object In aF.pDatos
                If TypeOf D Is cDatoProcesoFormulario Then pReunirFormularios(CType(D, cDatoProcesoFormulario).DatoFormulario, aLista, aVistos)
            Next
            For Each E As cCatalogFormularioElementoDiseno In aF.pElementosDiseno
                If TypeOf E Is cCatalogFormularioElementoDiseno_SubFormulario Then pReunirFormularios(CType(E, cCatalogFormularioElementoDiseno_SubFormulario).FormularioIncrustado, aLista, aVistos)
            Next
            pReunirFormularios(aF.pFormularioAsociado, aLista, aVistos)
        End Sub

        ''' <summary>
        ''' The process that opened the form, for process forms; else Nothing.
        ''' </summary>
        Public Overridable Function BuscarProcesoOrigen() As cProceso
            Return Nothing
        End Function

        ''' <summary>
        ''' The tab or block of id aId (Friend: the components find their container by it).
        ''' </summary>
        Friend Function BuscarBloque(ByVal aId As String) As cCatalogFormularioBloque
            If pBloques.Contains(aId) Then Return CType(pBloques(aId), cCatalogFormularioBloque)
            Return Nothing
        End Function

        ''' <summary>
        ''' Takes a component out of the form's collections (it was removed from the catalog).
        ''' </summary>
        Friend Sub QuitarComponente(ByVal aComponente As cCatalogComponentePlan)
            If TypeOf aComponente Is cCatalogFormularioBloque Then
                If pBloques.Contains(aComponente.Id) Then pBloques.Remove(aComponente.Id)
                If pTabs.Contains(aComponente.Id) Then pTabs.Remove(aComponente.Id)
            ElseIf TypeOf aComponente Is cCatalogFormularioElementoDiseno Then
                If pElementosDiseno.Contains(aComponente.Id) Then pElementosDiseno.Remove(aComponente.Id)
            ElseIf TypeOf aComponente Is cCatalogProcesoCampo Then
                Dim N As String = CType(aComponente, cCatalogProcesoCampo).Nombre
                If pCampos.Contains(N) Then pCampos.Remove(N)
                If pDatos.Contains(N) Then pDatos.Remove(N)
            End If
        End Sub

#End Region

#Region "Diseño"

        ''' <summary>
        ''' Reads block aId of the catalog into the form (after the designer added it).
        ''' </summary>
        Friend Function IncorporarBloque(ByVal aId As String) As cCatalogFormularioBloque
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM wf_catalogformulariobloque WHERE id = @p0", CInt(aId))
            If T.Rows.Count = 0 Then Return Nothing
            Dim R As DataRow = T.Rows(0)
            Dim B As cCatalogFormularioBloque = If(cCatalogComponentePlan.Entero(R, "tipo", eTipoBloque.Bloque) = eTipoBloque.Tabs, New cCatalogFormularioTab(MiCom), New cCatalogFormularioBloque(MiCom))
            B.Cargar(Me, R, New cListaDePropiedades)
            pBloques.Add(B, B.Id)
            If TypeOf B Is cCatalogFormularioTab Then pTabs.Add(B, B.Id)
            Dim IdPadre As String = cCatalogComponentePlan.Texto(R, "idbloquepadre")
            If pBloques.Contains(IdPadre) Then CType(pBloques(IdPadre), cCatalogFormularioBloque).AddBloqueHijo(B)
            Return B
        End Function

        ''' <summary>
        ''' Reads design element aId of the catalog into the form.
        ''' </summary>
        Friend Function IncorporarElementoDiseno(ByVal aId As String) As cCatalogFormularioElementoDiseno
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT e.*, octet_length(e.datos) AS dldatos FROM wf_catalogelementodiseno e WHERE e.id = @p0", CInt(aId))
            If T.Rows.Count = 0 Then Return Nothing
            Dim E As cCatalogFormularioElementoDiseno = cCatalogFormularioElementoDiseno.Crear(MiCom, Me, T.Rows(0), New cListaDePropiedades)
            pElementosDiseno.Add(E, E.Id)
            Dim B As cCatalogFormularioBloque = BuscarBloque(cCatalogComponentePlan.Texto(T.Rows(0), "idbloque"))
            If B IsNot Nothing Then B.AddED(E)
            Return E
        End Function

        ''' <summary>
        ''' Reads field aId of the catalog into the form, with its value holder.
        ''' </summary>
        Friend Function IncorporarCampo(ByVal aId As String) As cCatalogProcesoCampo
            Dim T As DataTable = MiCom.BaseDatos.Tabla("SELECT * FROM wf_catalogcampo WHERE id = @p0", CInt(aId))
            If T.Rows.Count = 0 Then Return Nothing
            Dim R As DataRow = T.Rows(0)
            Dim C As cCatalogProcesoCampo = cCatalogProcesoCampo.Crear(MiCom, Me, R, New cListaDePropiedades, TipoDatosXId(cCatalogComponentePlan.Texto(R, "idtipodatos"), False))
            If pCampos.Contains(C.Nombre) Then Return CType(pCampos(C.Nombre), cCatalogProcesoCampo)
            pCampos.Add(C, C.Nombre)
            Dim B As cCatalogFormularioBloque = BuscarBloque(cCatalogComponentePlan.Texto(R, "idbloque"))
            If B IsNot Nothing Then B.AddCampo(C)
            Dim D As cDatoProceso = CrearDatoProceso(C)
            C.AsignarDatoProceso(D)
            If D IsNot Nothing Then pDatos.Add(D, C.Nombre)
            pColumnasTabla = Nothing
            Return C
        End Function

        ''' <summary>
        ''' A new tab at the end of the form.
        ''' </summary>
        Public ReadOnly Property AddNewTab As cCatalogFormularioTab
            Get
                Try
                    Dim IdT As Object = MiCom.BaseDatos.Escalar("INSERT INTO wf_catalogformulariobloque (idformulario, tipo, orden, titulo) VALUES (@p0, @p1, @p2, @p3) RETURNING id",
                                                                CInt(Id), CInt(eTipoBloque.Tabs), pTabs.Count + 1, MiCom.GetWord("¬Nuevo tab"))
                    Return CType(IncorporarBloque(IdT.ToString), cCatalogFormularioTab)
                Catch ex As Exception
                    TrataError(ex.Message, "AddNewTab", Nombre, False)
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Numbers the tabs 1, 2, … in their current order (their Orden matches their position).
        ''' </summary>
        Public Sub ReordenarTabs()
            Dim i As Integer = 0
            For Each T As cCatalogFormularioTab In pTabs
                i += 1
                T.Orden = i
            Next
        End Sub

        ''' <summary>
        ''' Creates form aTabla.aNombre over table aTabla (key column aColumnaId), with one tab,
        ''' and answers it loaded; Err gets the reason when it fails.
        ''' </summary>
        Public Shared Function CreateForm(ByVal aCom As cComunArea, ByVal aTabla As String, ByVal aNombre As String, ByVal aColumnaId As String, ByVal aTitulo As String, ByRef Err As String) As cCatalogFormulario
            Try
                Dim BD As _Comunes.cbasedatos = aCom.BaseDatos
                Dim NombreCompleto As String = (aTabla & "." & aNombre).ToLowerInvariant
                If CInt(BD.Escalar("SELECT COUNT(*) FROM wf_catalogformulario WHERE lower(nombre) = @p0", NombreCompleto)) > 0 Then
                    Err = aCom.GetWord("¬Ya existe un formulario con ese nombre")
                    Return Nothing
                End If
                Dim IdF As Object = BD.Escalar("INSERT INTO wf_catalogformulario (nombre, titulo, tabladatos, nbcampoid, ancho, alto) VALUES (@p0, @p1, @p2, @p3, 760, 420) RETURNING id",
                                               NombreCompleto, If(cUtilCadena.IsNull(aTitulo), NombreCompleto, aTitulo), aTabla.ToLowerInvariant, If(cUtilCadena.IsNull(aColumnaId), "id", aColumnaId.ToLowerInvariant))
                BD.Ejecutar("INSERT INTO wf_catalogformulariobloque (idformulario, tipo, orden, titulo) VALUES (@p0, @p1, 1, @p2)", CInt(IdF), CInt(eTipoBloque.Tabs), If(cUtilCadena.IsNull(aTitulo), NombreCompleto, aTitulo))
                Dim F As New cCatalogFormulario(aCom)
                If Not F.LoadXNombre(NombreCompleto, Nothing, True, False) Then Return Nothing
                Return F
            Catch ex As Exception
                Err = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies into this form the definition of form aOrigen: its layout (tabs, blocks, fields
        ''' and design elements, replacing this form's) and, as asked, its properties and
        ''' calculations (with those of its tabs and blocks) and those of its fields (with those of
        ''' its design elements). Err gets the reason when it fails.
        ''' </summary>
        Public Sub CopiarFormularioDesde(ByVal aOrigen As cCatalogFormulario, ByVal aPropiedadesForm As Boolean, ByVal aCalculosForm As Boolean, ByVal aPropiedadesCampos As Boolean, ByVal aCalculosCampos As Boolean, ByRef Err As String)
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            Try
                Dim IdD As Integer = CInt(Id)
                Dim IdO As Integer = CInt(aOrigen.Id)
                ' Onto itself the form already is its copy (the deletes below would leave it empty).
                If IdD = IdO Then Exit Sub
                BD.begintransaction()
                BD.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE idformulario = @p0 AND tipocomponente <> @p1", IdD, TIPO_COMPONENTE)
                BD.Ejecutar("DELETE FROM wf_catalogelementodiseno WHERE idformulario = @p0", IdD)
                BD.Ejecutar("DELETE FROM wf_catalogcampo WHERE idformulario = @p0", IdD)
                BD.Ejecutar("DELETE FROM wf_catalogformulariobloque WHERE idformulario = @p0", IdD)
                ' Blocks, keeping the new id of each old one to rebuild the hierarchy.
                Dim Mapa As New Dictionary(Of String, Integer)
                Dim TB As DataTable = BD.Tabla("SELECT * FROM wf_catalogformulariobloque WHERE idformulario = @p0 ORDER BY id", IdO)
                For Each R As DataRow In TB.Rows
                    Mapa(R("id").ToString) = CInt(BD.Escalar("INSERT INTO wf_catalogformulariobloque (idformulario, tipo, orden, titulo, visible, sololectura, estatico, cssclass, cssclasspulsado, primeroenlinea, ncolxs, ncolsm, ncolmd, ncollg, calculo_onload) " &
                                                             "SELECT @p0, tipo, orden, titulo, visible, sololectura, estatico, cssclass, cssclasspulsado, primeroenlinea, ncolxs, ncolsm, ncolmd, ncollg, " & If(aCalculosForm, "calculo_onload", "NULL") & " FROM wf_catalogformulariobloque WHERE id = @p1 RETURNING id", IdD, CInt(R("id"))))
                    If aPropiedadesForm Then
                        BD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) SELECT tipocomponente, @p0, @p1, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente IN ('B', 'T') AND idcomponente = @p2", Mapa(R("id").ToString), IdD, CInt(R("id")))
                    End If
                Next
                For Each R As DataRow In TB.Rows
                    Dim P As String = cCatalogComponentePlan.Texto(R, "idbloquepadre")
                    If Mapa.ContainsKey(P) Then BD.Ejecutar("UPDATE wf_catalogformulariobloque SET idbloquepadre = @p0 WHERE id = @p1", Mapa(P), Mapa(R("id").ToString))
                Next
                Dim IdBloque = Function(aR As DataRow) As Object
                                   Dim B As String = cCatalogComponentePlan.Texto(aR, "idbloque")
                                   If Mapa.ContainsKey(B) Then Return Mapa(B)
                                   Return DBNull.Value
                               End Function
                For Each R As DataRow In BD.Tabla("SELECT id, idbloque FROM wf_catalogcampo WHERE idformulario = @p0 ORDER BY id", IdO).Rows
                    Dim NuevoId As Object = BD.Escalar("INSERT INTO wf_catalogcampo (idformulario, idbloque, nombre, titulo, columnname, idtipodatos, tipocampoid, orden, ptop, pleft, ylabel, width, height, obligatorio, sololectura, visible, visibleentabla, valorxdefecto, ayuda, longitud, decimales, password, cssclass, campopadre, formulario, formulariocolumnas, campopadreid, catalogo, calculo, calculo_asincrono, ncolxs, ncolsm, ncolmd, ncollg) " &
                                                       "SELECT @p0, @p1, nombre, titulo, columnname, idtipodatos, tipocampoid, orden, ptop, pleft, ylabel, width, height, obligatorio, sololectura, visible, visibleentabla, valorxdefecto, ayuda, longitud, decimales, password, cssclass, campopadre, formulario, formulariocolumnas, campopadreid, catalogo, " &
                                                       If(aCalculosCampos, "calculo, calculo_asincrono", "NULL, false") & ", ncolxs, ncolsm, ncolmd, ncollg FROM wf_catalogcampo WHERE id = @p2 RETURNING id", IdD, IdBloque(R), CInt(R("id")))
                    If aPropiedadesCampos Then
                        BD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) SELECT tipocomponente, @p0, @p1, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente = 'C' AND idcomponente = @p2", CInt(NuevoId), IdD, CInt(R("id")))
                    End If
                Next
                For Each R As DataRow In BD.Tabla("SELECT id, idbloque FROM wf_catalogelementodiseno WHERE idformulario = @p0 ORDER BY id", IdO).Rows
                    Dim NuevoId As Object = BD.Escalar("INSERT INTO wf_catalogelementodiseno (idformulario, idbloque, tipo, nombre, titulo, subtitulo, orden, ptop, pleft, width, height, cssclass, visible, primeroenlinea, msjayuda, msjconfirm, fontfamily, fontsize, fontcolor, fontbold, fontitalic, fontunderline, color, html, url, datos, asincrono, calculo_onload, calculo_onclick, calculo_onhover, calculo_validar, ncolxs, ncolsm, ncolmd, ncollg) " &
                                "SELECT @p0, @p1, tipo, nombre, titulo, subtitulo, orden, ptop, pleft, width, height, cssclass, visible, primeroenlinea, msjayuda, msjconfirm, fontfamily, fontsize, fontcolor, fontbold, fontitalic, fontunderline, color, html, url, datos, asincrono, " &
                                If(aCalculosCampos, "calculo_onload, calculo_onclick, calculo_onhover, calculo_validar", "NULL, NULL, NULL, NULL") & ", ncolxs, ncolsm, ncolmd, ncollg FROM wf_catalogelementodiseno WHERE id = @p2 RETURNING id", IdD, IdBloque(R), CInt(R("id")))
                    If aPropiedadesCampos Then
                        BD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) SELECT tipocomponente, @p0, @p1, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente = 'E' AND idcomponente = @p2", CInt(NuevoId), IdD, CInt(R("id")))
                    End If
                Next
                If aPropiedadesForm Then
                    BD.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE tipocomponente = @p0 AND idcomponente = @p1", TIPO_COMPONENTE, IdD)
                    BD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) SELECT tipocomponente, @p0, @p0, nombre, valor FROM wf_catalogpropiedad WHERE tipocomponente = @p1 AND idcomponente = @p2", IdD, TIPO_COMPONENTE, IdO)
                    BD.Ejecutar("UPDATE wf_catalogformulario SET estilo = o.estilo, modorenderizacion = o.modorenderizacion, ncol = o.ncol, ancho = o.ancho, alto = o.alto FROM wf_catalogformulario o WHERE o.id = @p0 AND wf_catalogformulario.id = @p1", IdO, IdD)
                End If
                If aCalculosForm Then BD.Ejecutar("UPDATE wf_catalogformulario SET calculo = o.calculo, sql_despuesdemodificar = o.sql_despuesdemodificar FROM wf_catalogformulario o WHERE o.id = @p0 AND wf_catalogformulario.id = @p1", IdO, IdD)
                BD.committransaction()
                RefrescarEstructuraYDatosDelFormulario()
            Catch ex As Exception
                BD.rollbacktransaction()
                Err = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Turns form aFormulario into a responsive one (aModo "1"/"true": its fields take the
        ''' columns of the grid, half a row each where none is set) or back ("0"/"false").
        ''' </summary>
        Public Shared Function ConvertirFormularioAResponsive(ByVal aFormulario As cCatalogFormulario, ByVal aModo As String) As Boolean
            Try
                Dim BD As _Comunes.cbasedatos = aFormulario.MiCom.BaseDatos
                Dim AResponsive As Boolean = cListaDePropiedades.Texto2Bool(aModo, True)
                BD.Ejecutar("UPDATE wf_catalogformulario SET modorenderizacion = @p0 WHERE id = @p1", CInt(If(AResponsive, eModoRenderizacion.Responsive, eModoRenderizacion.normal)), CInt(aFormulario.Id))
                If AResponsive Then
                    BD.Ejecutar("UPDATE wf_catalogcampo SET ncolxs = COALESCE(ncolxs, 12), ncolsm = COALESCE(ncolsm, 6), ncolmd = COALESCE(ncolmd, 6), ncollg = COALESCE(ncollg, 6) WHERE idformulario = @p0", CInt(aFormulario.Id))
                    BD.Ejecutar("UPDATE wf_catalogelementodiseno SET ncolxs = COALESCE(ncolxs, 12), ncolsm = COALESCE(ncolsm, 12), ncolmd = COALESCE(ncolmd, 12), ncollg = COALESCE(ncollg, 12) WHERE idformulario = @p0", CInt(aFormulario.Id))
                    BD.Ejecutar("UPDATE wf_catalogformulariobloque SET ncolxs = COALESCE(ncolxs, 12), ncolsm = COALESCE(ncolsm, 12), ncolmd = COALESCE(ncolmd, 12), ncollg = COALESCE(ncollg, 12) WHERE idformulario = @p0", CInt(aFormulario.Id))
                End If
                aFormulario.RefrescarEstructuraYDatosDelFormulario()
                Return True
            Catch ex As Exception
                aFormulario.TrataError(ex.Message, "ConvertirFormularioAResponsive", aFormulario.Nombre, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the form from the catalog, with its components and their properties (the
        ''' table of its records stays).
        ''' </summary>
        Public Function Delete(Optional ByVal aBorrarTabla As Boolean = False) As Boolean
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            Try
                Dim IdF As Integer = CInt(Id)
                BD.begintransaction()
                BD.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE idformulario = @p0 OR (tipocomponente = @p1 AND idcomponente = @p0)", IdF, TIPO_COMPONENTE)
                BD.Ejecutar("DELETE FROM wf_catalogelementodiseno WHERE idformulario = @p0", IdF)
                BD.Ejecutar("DELETE FROM wf_catalogcampo WHERE idformulario = @p0", IdF)
                BD.Ejecutar("DELETE FROM wf_catalogformulariobloque WHERE idformulario = @p0", IdF)
                BD.Ejecutar("DELETE FROM wf_catalogformulario WHERE id = @p0", IdF)
                BD.committransaction()
                Return True
            Catch ex As Exception
                BD.rollbacktransaction()
                TrataError(ex.Message, "Delete", Nombre, False)
                Return False
            End Try
        End Function

#End Region

#Region "Registro"

        Public Property IdRegistroDatos As String
            Get
                Return pIdRegistroDatos
            End Get
            Set(ByVal value As String)
                pIdRegistroDatos = If(value, String.Empty)
            End Set
        End Property

        Public Property IdRegistroDatosPadre As String
            Get
                Return pIdRegistroDatosPadre
            End Get
            Set(ByVal value As String)
                pIdRegistroDatosPadre = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' How far the form is loaded (eEstadoDeCargaDelFormulario; the callers' states share
        ''' its scale).
        ''' </summary>
        Public Property EstadoDecarga As Integer
            Get
                Return pEstadoDeCarga
            End Get
            Set(ByVal value As Integer)
                pEstadoDeCarga = value
            End Set
        End Property

        ''' <summary>
        ''' The load state of the form actually shown (this one, as the catalog has no
        ''' conditional forms).
        ''' </summary>
        Public Property EstadoDeCarga_ConFormularioCondicional As Integer
            Get
                Return pEstadoDeCarga
            End Get
            Set(ByVal value As Integer)
                pEstadoDeCarga = value
            End Set
        End Property

        ''' <summary>
        ''' The user touched the form in the page.
        ''' </summary>
        Public Property LoHanTocado As Boolean
            Get
                Return pLoHanTocado
            End Get
            Set(ByVal value As Boolean)
                pLoHanTocado = value
            End Set
        End Property

        ''' <summary>
        ''' The form has no record (a new one).
        ''' </summary>
        Public ReadOnly Property EsFormularioVacio As Boolean
            Get
                Return cUtilCadena.IsNull(pIdRegistroDatos)
            End Get
        End Property

        ''' <summary>
        ''' The name of the form shown for the record (forms with no conditional form show
        ''' themselves).
        ''' </summary>
        Public ReadOnly Property FormularioMostrado_Nombre As String
            Get
                Return Nombre
            End Get
        End Property

        ''' <summary>
        ''' The form that a calculation of this one shows instead (property
        ''' formulario_condicional names it), with this record; else Nothing.
        ''' </summary>
        Public ReadOnly Property FormularioCondicional As cCatalogFormulario
            Get
                Dim N As String = pPropiedades.ItemValueSTR("formulario_condicional", String.Empty)
                If cUtilCadena.IsNull(N) Then Return Nothing
                Dim F As New cCatalogFormulario(MiCom)
                If Not F.LoadXNombre(N, Nothing, True, False) Then Return Nothing
                F.pSoyCondicionalDe = Me
                Return F
            End Get
        End Property

        Private pSoyCondicionalDe As cCatalogFormulario = Nothing

        ''' <summary>
        ''' The form whose conditional form this one is, or Nothing.
        ''' </summary>
        Public ReadOnly Property SoyFormularioCondicionalDe As cCatalogFormulario
            Get
                Return pSoyCondicionalDe
            End Get
        End Property

        ''' <summary>
        ''' The value of a column read from the database, as the value holders take it: Nothing
        ''' for null, text for times (HH:mm:ss), the value itself otherwise.
        ''' </summary>
        Protected Shared Function ValorBD2Dato(ByVal aValor As Object) As Object
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return Nothing
            If TypeOf aValor Is TimeSpan Then Return CType(aValor, TimeSpan).ToString("hh\:mm\:ss")
            Return aValor
        End Function

        ''' <summary>
        ''' Loads record aId into the fields' value holders. aRecargarEstructura reads the
        ''' structure again first; aEjecutarCalculos runs the calculations of the fields after;
        ''' aInicializarCambios takes the values read as the ones the changes are measured
        ''' against. False when the record does not exist.
        ''' </summary>
        Public Function CargarDatosDelformularioXId(ByVal aId As String, Optional ByVal aRecargarEstructura As Boolean = False, Optional ByVal aEjecutarCalculos As Boolean = False, Optional ByVal aInicializarCambios As Boolean = True) As Boolean
            Try
                If Not CargarEstructuraFormulario(aRecargarEstructura) Then Return False
                If cUtilCadena.IsNull(aId) Then Return False
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                If Not BD.IsValidTableName(TablaDatos) OrElse Not BD.IsValidColumnName(NbCampoID) Then Return False
                Dim T As DataTable = BD.Tabla("SELECT * FROM " & TablaDatos & " WHERE CAST(" & NbCampoID & " AS text) = @p0", aId.Trim)
                If T.Rows.Count = 0 Then Return False
                Dim R As DataRow = T.Rows(0)
                pIdRegistroDatos = aId.Trim
                If Not cUtilCadena.IsNull(NombreColumnaPadreId) AndAlso T.Columns.Contains(NombreColumnaPadreId) Then
                    pIdRegistroDatosPadre = If(IsDBNull(R(NombreColumnaPadreId)), String.Empty, R(NombreColumnaPadreId).ToString)
                End If
                For Each C As cCatalogProcesoCampo In pCampos
                    If Not pDatos.Contains(C.Nombre) Then Continue For
                    Dim D As cDatoProceso = CType(pDatos(C.Nombre), cDatoProceso)
                    If D Is Nothing Then Continue For
                    If TypeOf D Is cDatoProcesoFormulario Then Continue For
                    If cUtilCadena.IsNull(C.ColumnName) OrElse Not T.Columns.Contains(C.ColumnName) Then Continue For
                    D.ObjValor = ValorBD2Dato(R(C.ColumnName))
                    If TypeOf D Is cDatoProcesoArchivo Then
                        Dim DA As cDatoProcesoArchivo = CType(D, cDatoProcesoArchivo)
                        Dim Tamano As Object = BD.Escalar("SELECT TAMANO FROM WF_ARCHIVOCAMPO WHERE TABLA = @p0 AND COLUMNA = @p1 AND IDREGISTRO = @p2",
                                                          TablaDatos.ToLowerInvariant, C.ColumnName.ToLowerInvariant, pIdRegistroDatos)
                        DA.SavedDataLength = If(Tamano Is Nothing OrElse IsDBNull(Tamano), 0, CInt(Tamano))
                        DA.Modificar = False
                        DA.Borrar = False
                        DA.PrimeraCargaDelFichero = True
                    End If
                Next
                pEstadoDeCarga = eEstadoDeCargaDelFormulario.Datos_Cargados
                pLoHanTocado = False
                If aEjecutarCalculos Then EjecucionInternaDeCalculos()
                If aInicializarCambios Then InicializarEstadoCambioa()
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "CargarDatosDelformularioXId", Nombre & " [" & aId & "]", False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Empties the form for a new record: no id, and every field its default value
        ''' (aConValoresXDefecto) or none.
        ''' </summary>
        Public Function LimpiarDatosDelFormulario(ByVal aConValoresXDefecto As Boolean) As Boolean
            Try
                If Not CargarEstructuraFormulario(False) Then Return False
                pIdRegistroDatos = String.Empty
                For Each C As cCatalogProcesoCampo In pCampos
                    If Not pDatos.Contains(C.Nombre) Then Continue For
                    Dim D As cDatoProceso = CType(pDatos(C.Nombre), cDatoProceso)
                    If D Is Nothing OrElse TypeOf D Is cDatoProcesoFormulario Then Continue For
                    Dim V As String = Nothing
                    If aConValoresXDefecto AndAlso Not cUtilCadena.IsNull(C.ValorXdefecto) Then
                        V = cUtilSustituirVariables.Sustituir(MiCom, C.ValorXdefecto, Nothing, Nothing, Me, cUtilSustituirVariables.eModoLiteral.Texto, True, True, 0)
                    End If
                    D.ObjValor = V
                    If TypeOf D Is cDatoProcesoArchivo Then
                        Dim DA As cDatoProcesoArchivo = CType(D, cDatoProcesoArchivo)
                        DA.IdRegistroDatos = Nothing
                        DA.SavedDataLength = 0
                        DA.Modificar = False
                        DA.Borrar = False
                    End If
                Next
                pEstadoDeCarga = eEstadoDeCargaDelFormulario.Estructura_ok
                pLoHanTocado = False
                InicializarEstadoCambioa()
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "LimpiarDatosDelFormulario", Nombre, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A field's value as text, as it is compared to see whether it changed (a date day first,
        ''' as Texto2Fecha reads it).
        ''' </summary>
        Private Shared Function Dato2Texto(ByVal aDato As cDatoProceso) As String
            If aDato Is Nothing Then Return String.Empty
            Dim V As Object = aDato.ObjValor
            If V Is Nothing OrElse IsDBNull(V) Then Return String.Empty
            If TypeOf V Is Date Then Return CDate(V).ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return V.ToString
        End Function

        ''' <summary>
        ''' Takes the fields' current values as the ones changes are measured against.
        ''' </summary>
        Public Sub InicializarEstadoCambioa()
            pValoresCargados.Clear()
            For Each C As cCatalogProcesoCampo In pCampos
                If pDatos.Contains(C.Nombre) Then pValoresCargados(C.Nombre) = Dato2Texto(CType(pDatos(C.Nombre), cDatoProceso))
            Next
        End Sub

        Private Function CampoHaCambiado(ByVal aCampo As cCatalogProcesoCampo) As Boolean
            If Not pDatos.Contains(aCampo.Nombre) Then Return False
            Dim D As cDatoProceso = CType(pDatos(aCampo.Nombre), cDatoProceso)
            If TypeOf D Is cDatoProcesoArchivo Then
                Dim DA As cDatoProcesoArchivo = CType(D, cDatoProcesoArchivo)
                If DA.Modificar OrElse DA.Borrar Then Return True
            End If
            Dim Antes As String = Nothing
            If Not pValoresCargados.TryGetValue(aCampo.Nombre, Antes) Then Return True
            Return Antes <> Dato2Texto(D)
        End Function

        ''' <summary>
        ''' Some field's value differs from the one loaded (or last saved).
        ''' </summary>
        Public Function check_HaCambiado() As Boolean
            For Each C As cCatalogProcesoCampo In pCampos
                If CampoHaCambiado(C) Then Return True
            Next
            Return False
        End Function

#End Region

#Region "Valores para la base de datos"

        ''' <summary>
        ''' A field's value converted to the type of its column (aTipoColumna, PostgreSQL), to go
        ''' in as a parameter: DBNull for an empty value.
        ''' </summary>
        Protected Function Dato2ValorBD(ByVal aValor As Object, ByVal aTipoColumna As String) As Object
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return DBNull.Value
            If TypeOf aValor Is _Comunes.cCIBFechaBase Then
                Dim F As _Comunes.cCIBFechaBase = CType(aValor, _Comunes.cCIBFechaBase)
                If F.IsNothing Then Return DBNull.Value
                aValor = F.Fecha
            End If
            Dim Texto As String = If(TypeOf aValor Is Date, String.Empty, aValor.ToString.Trim)
            If Not TypeOf aValor Is Date AndAlso Not TypeOf aValor Is Boolean AndAlso Texto = String.Empty Then Return DBNull.Value
            Select Case aTipoColumna
                Case "boolean"
                    If TypeOf aValor Is Boolean Then Return aValor
                    Return cListaDePropiedades.Texto2Bool(Texto, False)
                Case "integer", "smallint", "bigint"
                    Return CLng(Math.Round(Texto2Decimal(Texto)))
                Case "numeric", "double precision", "real"
                    If TypeOf aValor Is Decimal OrElse TypeOf aValor Is Double OrElse TypeOf aValor Is Single OrElse TypeOf aValor Is Integer OrElse TypeOf aValor Is Long Then Return CDec(aValor)
                    Return Texto2Decimal(Texto)
                Case "date"
                    Return Texto2Fecha(aValor).Date
                Case "timestamp without time zone", "timestamp with time zone"
                    Return Texto2Fecha(aValor)
                Case "time without time zone", "time with time zone"
                    If TypeOf aValor Is Date Then Return CDate(aValor).TimeOfDay
                    Dim H As TimeSpan
                    If TimeSpan.TryParse(Texto, H) Then Return H
                    Return Texto2Fecha(aValor).TimeOfDay
                Case Else
                    If TypeOf aValor Is Date Then Return CDate(aValor).ToString("yyyy-MM-dd HH:mm:ss")
                    If TypeOf aValor Is Boolean Then Return If(CBool(aValor), "1", "0")
                    Return aValor.ToString
            End Select
        End Function

        ''' <summary>
        ''' A number written in the user's culture or with a point.
        ''' </summary>
        Protected Function Texto2Decimal(ByVal aTexto As String) As Decimal
            Dim D As Decimal
            Dim Cultura As Globalization.CultureInfo = If(MiCom IsNot Nothing, MiCom.Cultura, Globalization.CultureInfo.InvariantCulture)
            If aTexto.Contains(".") AndAlso Not aTexto.Contains(",") Then
                If Decimal.TryParse(aTexto, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, D) Then Return D
            End If
            If Decimal.TryParse(aTexto, Globalization.NumberStyles.Any, Cultura, D) Then Return D
            If Decimal.TryParse(aTexto, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, D) Then Return D
            Throw New FormatException(MiCom.GetWord("¬no es un dato numérico válido") & " ['" & aTexto & "']")
        End Function

        ''' <summary>
        ''' A date written day first (the culture of the program), or year first.
        ''' </summary>
        Protected Function Texto2Fecha(ByVal aValor As Object) As Date
            If TypeOf aValor Is Date Then Return CDate(aValor)
            Dim Texto As String = aValor.ToString.Trim
            Dim F As Date
            Dim Formatos As String() = {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy", "d/M/yyyy H:mm:ss", "d/M/yyyy H:mm", "d/M/yyyy", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd"}
            If Date.TryParseExact(Texto, Formatos, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, F) Then Return F
            Dim Cultura As Globalization.CultureInfo = If(MiCom IsNot Nothing, MiCom.Cultura, Globalization.CultureInfo.InvariantCulture)
            If Date.TryParse(Texto, Cultura, Globalization.DateTimeStyles.None, F) Then Return F
            Throw New FormatException(MiCom.GetWord("¬no es una fecha válida") & " ['" & Texto & "']")
        End Function

        ''' <summary>
        ''' Whether a field's value goes to a column of the form's table.
        ''' </summary>
        Private Function SeGuardaEnColumna(ByVal aCampo As cCatalogProcesoCampo) As Boolean
            If TypeOf aCampo Is cCatalogProcesoCampo_Formulario Then Return False
            If cUtilCadena.IsNull(aCampo.ColumnName) Then Return False
            If String.Equals(aCampo.ColumnName, NbCampoID, StringComparison.OrdinalIgnoreCase) Then Return False
            Return TiposDeColumna.ContainsKey(aCampo.ColumnName) AndAlso MiCom.BaseDatos.IsValidColumnName(aCampo.ColumnName)
        End Function

#End Region

#Region "Guardar"

        ''' <summary>
        ''' Stores the fields' values in record aIdRegistroDatos (or the form's record). With no
        ''' record, a new one is inserted when aInsertarNuevoRegistro (its parent id in
        ''' aNombreCampoPadreId/aIdRegistroDatosPadre, or the form's parent column) and the form
        ''' takes its id. Only when something changed, unless aGrabarSiempre. aValidarAntes
        ''' validates first (aComprobarCompleto also requires the required fields);
        ''' aValidarDespues validates the values saved. Files chosen go to their columns.
        ''' aEnTransaccion: the caller's transaction is open (no transaction of its own).
        ''' Mensaje gets the reasons when it fails.
        ''' </summary>
        Public Function GuardarValoresDelFormulario_(ByVal aIdRegistroDatos As String, ByRef Mensaje As String, ByVal aValidarAntes As Boolean, ByVal aValidarDespues As Boolean, ByVal aComprobarCompleto As Boolean,
                                                     Optional ByVal aGrabarSiempre As Boolean = False, Optional ByVal aInsertarNuevoRegistro As Boolean = True,
                                                     Optional ByVal aNombreCampoPadreId As String = "", Optional ByVal aIdRegistroDatosPadre As String = "",
                                                     Optional ByVal aAuditar As Boolean = False, Optional ByVal aEnTransaccion As Boolean = False, Optional ByVal aTomarIdNuevo As Boolean = True) As Boolean
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            Dim TransaccionPropia As Boolean = False
            Try
                If Mensaje Is Nothing Then Mensaje = String.Empty
                If Not CargarEstructuraFormulario(False) Then Mensaje &= MiCom.GetWord("¬Error al cargar la estructura del formulario") : Return False
                Dim IdReg As String = If(cUtilCadena.IsNull(aIdRegistroDatos), pIdRegistroDatos, aIdRegistroDatos)
                Dim EsNuevo As Boolean = cUtilCadena.IsNull(IdReg)

                If aValidarAntes AndAlso Not ValidarFormulario_(Mensaje, False, EsNuevo, aComprobarCompleto) Then Return False
                If EsNuevo AndAlso Not aInsertarNuevoRegistro Then
                    Mensaje &= MiCom.GetWord("¬No hay registro que guardar")
                    Return False
                End If
                If Not EsNuevo AndAlso Not aGrabarSiempre AndAlso Not check_HaCambiado() Then Return True
                If Not BD.IsValidTableName(TablaDatos) OrElse Not BD.IsValidColumnName(NbCampoID) Then
                    Mensaje &= MiCom.GetWord("¬El formulario no tiene tabla de datos") & " [" & Nombre & "]"
                    Return False
                End If

                Dim Columnas As New List(Of String)
                Dim Valores As New List(Of Object)
                Dim Errores As New Text.StringBuilder
                For Each C As cCatalogProcesoCampo In pCampos
                    If Not SeGuardaEnColumna(C) OrElse Not pDatos.Contains(C.Nombre) Then Continue For
                    If Not EsNuevo AndAlso Not aGrabarSiempre AndAlso Not CampoHaCambiado(C) Then Continue For
                    ' A new record takes its table's default where a field has no value.
                    If EsNuevo AndAlso cUtilCadena.IsNull(CType(pDatos(C.Nombre), cDatoProceso).ObjValor) Then Continue For
                    If Columnas.Contains(C.ColumnName.ToLowerInvariant) Then Continue For
                    Try
                        Valores.Add(Dato2ValorBD(CType(pDatos(C.Nombre), cDatoProceso).ObjValor, TiposDeColumna(C.ColumnName)))
                        Columnas.Add(C.ColumnName.ToLowerInvariant)
                    Catch ex As FormatException
                        C.ConError.Marcar(ex.Message)
                        Errores.AppendLine(C.Titulo & ": " & ex.Message)
                    End Try
                Next
                If Errores.Length > 0 Then Mensaje &= Errores.ToString : Return False

                Dim ColPadre As String = If(cUtilCadena.IsNull(aNombreCampoPadreId), NombreColumnaPadreId, aNombreCampoPadreId)
                Dim IdPadre As String = If(cUtilCadena.IsNull(aIdRegistroDatosPadre), pIdRegistroDatosPadre, aIdRegistroDatosPadre)

                If Not aEnTransaccion Then
                    BD.begintransaction()
                    TransaccionPropia = True
                End If

                If EsNuevo Then
                    If Not cUtilCadena.IsNull(ColPadre) AndAlso Not cUtilCadena.IsNull(IdPadre) AndAlso TiposDeColumna.ContainsKey(ColPadre) AndAlso Not Columnas.Contains(ColPadre.ToLowerInvariant) Then
                        Columnas.Add(ColPadre.ToLowerInvariant)
                        Valores.Add(Dato2ValorBD(IdPadre, TiposDeColumna(ColPadre)))
                    End If
                    Dim SQL As String
                    If Columnas.Count = 0 Then
                        SQL = "INSERT INTO " & TablaDatos & " DEFAULT VALUES RETURNING CAST(" & NbCampoID & " AS text)"
                    Else
                        SQL = "INSERT INTO " & TablaDatos & " (" & String.Join(", ", Columnas) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, Columnas.Count).Select(Function(i) "@p" & i)) & ") RETURNING CAST(" & NbCampoID & " AS text)"
                    End If
                    IdReg = CStr(BD.Escalar(SQL, Valores.ToArray))
                    If aTomarIdNuevo OrElse cUtilCadena.IsNull(pIdRegistroDatos) Then pIdRegistroDatos = IdReg
                    If Not cUtilCadena.IsNull(IdPadre) Then pIdRegistroDatosPadre = IdPadre
                ElseIf Columnas.Count > 0 Then
                    Dim Sets As New List(Of String)
                    For i As Integer = 0 To Columnas.Count - 1
                        Sets.Add(Columnas(i) & " = @p" & i)
                    Next
                    Valores.Add(IdReg)
                    Dim N As Integer = BD.Ejecutar("UPDATE " & TablaDatos & " SET " & String.Join(", ", Sets) & " WHERE CAST(" & NbCampoID & " AS text) = @p" & Columnas.Count, Valores.ToArray)
                    If N = 0 Then Throw New ApplicationException(MiCom.GetWord("¬El registro no existe") & " [" & IdReg & "]")
                End If

                ' Files chosen or removed, now that the record exists.
                For Each C As cCatalogProcesoCampo In pCampos
                    If Not pDatos.Contains(C.Nombre) Then Continue For
                    Dim DA As cDatoProcesoArchivo = TryCast(pDatos(C.Nombre), cDatoProcesoArchivo)
                    If DA Is Nothing Then Continue For
                    DA.IdRegistroDatos = IdReg
                    If DA.Borrar Then
                        DA.BorrarFichero()
                    ElseIf DA.Modificar AndAlso Not cUtilCadena.IsNull(DA.RutaFicheroTemporal) Then
                        If Not DA.SubirFichero(DA.RutaFicheroTemporal) Then Throw New ApplicationException(MiCom.GetWord("¬Error al guardar el archivo") & " [" & C.Titulo & "]")
                        DA.RutaFicheroTemporal = String.Empty
                        DA.NombreFicheroTemporal = String.Empty
                    End If
                    DA.Modificar = False
                    DA.Borrar = False
                Next

                If TransaccionPropia Then BD.committransaction()
                TransaccionPropia = False

                If aAuditar Then cAuditoria.LogAudit_Formulario_(MiCom, cAuditoria.eAuditoriaAccion.Modificacion, Me, True)
                InicializarEstadoCambioa()
                pLoHanTocado = False
                pEstadoDeCarga = eEstadoDeCargaDelFormulario.Datos_Cargados
                If aValidarDespues Then Return ValidarFormulario_(Mensaje, True, False, aComprobarCompleto)
                Return True
            Catch ex As Exception
                If TransaccionPropia Then
                    Try
                        BD.rollbacktransaction()
                    Catch
                    End Try
                End If
                Mensaje &= If(cUtilCadena.IsNull(Mensaje), String.Empty, vbCrLf) & ex.Message
                TrataError(ex.Message, "GuardarValoresDelFormulario_", Nombre & " [" & aIdRegistroDatos & "]", False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Saves only the field over column aColumna (a file field that saves at once): an
        ''' update of that column, or a new record with it.
        ''' </summary>
        Public Function SaveASimpleValue(ByVal aColumna As String) As Boolean
            Try
                Dim Campo As cCatalogProcesoCampo = Nothing
                For Each C As cCatalogProcesoCampo In pCampos
                    If String.Equals(C.ColumnName, aColumna, StringComparison.OrdinalIgnoreCase) Then Campo = C : Exit For
                Next
                If Campo Is Nothing OrElse Not SeGuardaEnColumna(Campo) Then Return False
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                Dim Valor As Object = Dato2ValorBD(CType(pDatos(Campo.Nombre), cDatoProceso).ObjValor, TiposDeColumna(Campo.ColumnName))
                If cUtilCadena.IsNull(pIdRegistroDatos) Then
                    Dim Cols As String = Campo.ColumnName.ToLowerInvariant
                    Dim Vals As New List(Of Object) From {Valor}
                    If Not cUtilCadena.IsNull(NombreColumnaPadreId) AndAlso Not cUtilCadena.IsNull(pIdRegistroDatosPadre) AndAlso TiposDeColumna.ContainsKey(NombreColumnaPadreId) Then
                        Cols &= ", " & NombreColumnaPadreId
                        Vals.Add(Dato2ValorBD(pIdRegistroDatosPadre, TiposDeColumna(NombreColumnaPadreId)))
                    End If
                    pIdRegistroDatos = CStr(BD.Escalar("INSERT INTO " & TablaDatos & " (" & Cols & ") VALUES (" & String.Join(", ", Enumerable.Range(0, Vals.Count).Select(Function(i) "@p" & i)) & ") RETURNING CAST(" & NbCampoID & " AS text)", Vals.ToArray))
                Else
                    BD.Ejecutar("UPDATE " & TablaDatos & " SET " & Campo.ColumnName.ToLowerInvariant & " = @p0 WHERE CAST(" & NbCampoID & " AS text) = @p1", Valor, pIdRegistroDatos)
                End If
                pValoresCargados(Campo.Nombre) = Dato2Texto(CType(pDatos(Campo.Nombre), cDatoProceso))
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "SaveASimpleValue", Nombre & "." & aColumna, False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes record aId of the form's table. aMensaje gets the reason when it fails.
        ''' aEnTransaccion: the caller's transaction is open.
        ''' </summary>
        Public Function EliminarRegistroDelFormulario(ByVal aId As String, ByRef aMensaje As String, ByVal aEnTransaccion As Boolean) As Boolean
            Try
                If cUtilCadena.IsNull(aId) Then Return False
                Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
                If Not BD.IsValidTableName(TablaDatos) OrElse Not BD.IsValidColumnName(NbCampoID) Then Return False
                BD.Ejecutar("DELETE FROM " & TablaDatos & " WHERE CAST(" & NbCampoID & " AS text) = @p0", aId)
                If aId = pIdRegistroDatos Then LimpiarDatosDelFormulario(False)
                Return True
            Catch ex As Exception
                aMensaje = ex.Message
                TrataError(ex.Message, "EliminarRegistroDelFormulario", Nombre & " [" & aId & "]", False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Marks record aId as removed (column fechabaja takes the date) without deleting it.
        ''' </summary>
        Public Function DarDeBajaRegistroDelFormulario(ByVal aId As String, ByRef aMensaje As String, ByVal aEnTransaccion As Boolean) As Boolean
            Try
                If cUtilCadena.IsNull(aId) Then Return False
                If Not TiposDeColumna.ContainsKey("fechabaja") Then
                    aMensaje = MiCom.GetWord("¬La tabla no admite bajas") & " [" & TablaDatos & "]"
                    Return False
                End If
                MiCom.BaseDatos.Ejecutar("UPDATE " & TablaDatos & " SET fechabaja = CURRENT_TIMESTAMP WHERE CAST(" & NbCampoID & " AS text) = @p0", aId)
                Return True
            Catch ex As Exception
                aMensaje = ex.Message
                Return False
            End Try
        End Function

#End Region

#Region "Validación"

        ''' <summary>
        ''' Whether field aCampo can't be edited: it is, or its tab or block is, read-only, or the
        ''' whole form is shown read-only.
        ''' </summary>
        Public Function ComprobarSiCampoEnSoloLectura(ByVal aCampo As cCatalogProcesoCampo) As Boolean
            If aCampo Is Nothing Then Return True
            If pRenderizadoSoloLectura OrElse aCampo.Sololectura_ Then Return True
            Dim B As cCatalogFormularioBloque = aCampo.MiTabBloqueContenedor
            Do While B IsNot Nothing
                If B.SoloLectura Then Return True
                B = B.Bloquecontenedor
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Whether every visible, editable required field has a value; Mensaje lists those that
        ''' have none (and each is marked in error). aMarcar leaves the fields unmarked when False.
        ''' </summary>
        Public Function ComprobarSiFormularioEstaCompleto(ByRef Mensaje As String, ByVal aSoloComprobar As Boolean) As Boolean
            Dim Ok As Boolean = True
            If Mensaje Is Nothing Then Mensaje = String.Empty
            For Each C As cCatalogProcesoCampo In pCampos
                If Not C.Obligatorio_ OrElse Not C.Visible_ OrElse Not pDatos.Contains(C.Nombre) Then Continue For
                If TypeOf C Is cCatalogProcesoCampo_Formulario Then Continue For
                Dim D As cDatoProceso = CType(pDatos(C.Nombre), cDatoProceso)
                Dim Vacio As Boolean = cUtilCadena.IsNull(Dato2Texto(D))
                If TypeOf D Is cDatoProcesoArchivo Then
                    Dim DA As cDatoProcesoArchivo = CType(D, cDatoProcesoArchivo)
                    Vacio = DA.Borrar OrElse (Vacio AndAlso Not DA.Modificar)
                End If
                If Vacio Then
                    Ok = False
                    If Not aSoloComprobar Then C.ConError.Marcar(MiCom.GetWord("¬Campo obligatorio"))
                    Mensaje &= If(cUtilCadena.IsNull(Mensaje), String.Empty, vbCrLf) & C.Titulo & ": " & MiCom.GetWord("¬Campo obligatorio")
                End If
            Next
            Return Ok
        End Function

        ''' <summary>
        ''' Validates the values: clears the fields' errors, checks the required fields
        ''' (aComprobarCompleto, or always aValidarTodoSiempre) and runs the form's validation
        ''' (property sql_validar: its first column, when not empty, is the refusal message).
        ''' Mensaje gets the reasons.
        ''' </summary>
        Public Function ValidarFormulario_(ByRef Mensaje As String, ByVal aValidarTodoSiempre As Boolean, ByVal aEsNuevoRegistro As Boolean, ByVal aComprobarCompleto As Boolean) As Boolean
            If Mensaje Is Nothing Then Mensaje = String.Empty
            For Each C As cCatalogProcesoCampo In pCampos
                C.ConError.Limpiar()
            Next
            Dim Ok As Boolean = True
            If aComprobarCompleto OrElse aValidarTodoSiempre OrElse pPropiedades.ItemValueBool("comprobarcompleto", True) Then
                If Not ComprobarSiFormularioEstaCompleto(Mensaje, False) Then Ok = False
            End If
            Dim SQL As String = pPropiedades.SQLxClave("sql_validar")
            If Not cUtilCadena.IsNull(SQL) Then
                Try
                    Dim Adicionales As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"NUEVO", If(aEsNuevoRegistro, "1", "0")}}
                    Dim T As DataTable = MiCom.BaseDatos.Tabla(cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Adicionales, Me, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0))
                    If T.Rows.Count > 0 AndAlso Not IsDBNull(T.Rows(0)(0)) AndAlso Not cUtilCadena.IsNull(T.Rows(0)(0).ToString) Then
                        Ok = False
                        Mensaje &= If(cUtilCadena.IsNull(Mensaje), String.Empty, vbCrLf) & MiCom.GetWord(T.Rows(0)(0).ToString)
                    End If
                Catch ex As Exception
                    Ok = False
                    Mensaje &= If(cUtilCadena.IsNull(Mensaje), String.Empty, vbCrLf) & ex.Message
                End Try
            End If
            Return Ok
        End Function

#End Region

#Region "Cálculos"

        Private Function MiCatalogProcesoDelFormulario() As cCatalogProceso
            If TypeOf Me Is cCatalogFormulario_Proceso Then Return CType(CObj(Me), cCatalogFormulario_Proceso).MiCatalogProceso
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs the calculations of the fields (in their order) and the general one, and applies
        ''' their results to the fields.
        ''' </summary>
        Public Sub EjecucionInternaDeCalculos()
            For Each Calc As cCalculo_Campo In Calculos
                If Calc.MiCampo IsNot Nothing Then Calc.MiCampo.EjecutarCalculo()
            Next
            If pCalculoGeneral Is Nothing Then Exit Sub
            Dim Mensaje As String = String.Empty
            Dim R As Object = pCalculoGeneral.ResultadoCalculo(Nothing, MiCatalogProcesoDelFormulario(), Me, Mensaje, _Comunes.CDebugItem.eTipoCodigo.CalculoGeneralFormulario, "[ Calculo General ]")
            Dim RF As cCalculoFormularioResultado = TryCast(R, cCalculoFormularioResultado)
            If RF Is Nothing OrElse RF.ListaDeResultados Is Nothing Then Exit Sub
            For Each Item As cCalculoFormularioResultado_Item In RF.ListaDeResultados
                For Each C As cCatalogProcesoCampo In pCampos
                    If String.Equals(C.ColumnName, If(Item.NombreCampo, String.Empty).ToString, StringComparison.OrdinalIgnoreCase) Then C.AplicarResultado(Item)
                Next
            Next
        End Sub

        ''' <summary>
        ''' The calculation of property sql_despuesdemodificar, run after the record was saved
        ''' with changes; answers its actions (Nothing when the form has none).
        ''' </summary>
        Public Function EjecutarAccionDespuesDeModificar(ByRef Mensaje As String) As cCalculoAccionResultados
            Dim Texto As String = cCatalogComponentePlan.Texto(pFila, "sql_despuesdemodificar")
            If cUtilCadena.IsNull(Texto) Then Texto = pPropiedades.SQLxClave("sql_despuesdemodificar")
            If cUtilCadena.IsNull(Texto) Then Return Nothing
            Dim C As New cCalculo_ConFuncionesComoResultados(MiCom, Texto)
            C.ActualizarResultadoCalculo(Nothing, MiCatalogProcesoDelFormulario(), Me, Mensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, "[ Después de modificar ] " & Nombre)
            If Not C.ContieneFunciones Then Return Nothing
            Return C.FuncionesResultadoCalculo
        End Function

        ''' <summary>
        ''' Runs button aIdElemento (a design element) of a form for record aIdRegistro, as a
        ''' token asks: loads the element's form with the record and runs its on-click
        ''' calculation (with its validation unless aSinValidar). Mensaje gets the reason when it
        ''' can't; Nothing then.
        ''' </summary>
        Public Shared Function EjecutarBotonDeUnFormulario_(ByVal aCom As cComunArea, ByVal aIdElemento As Object, ByVal aIdRegistro As Object, ByVal aIdRegistroPadre As String, ByVal aSinValidar As Boolean, ByRef Mensaje As String) As cCalculo_ConFuncionesComoResultados
            Try
                Dim IdE As String = If(aIdElemento, String.Empty).ToString
                If Not IsNumeric(IdE) Then Mensaje = aCom.GetWord("¬El elemento de diseño no existe") : Return Nothing
                Dim NombreF As Object = aCom.BaseDatos.Escalar("SELECT f.nombre FROM wf_catalogelementodiseno e JOIN wf_catalogformulario f ON f.id = e.idformulario WHERE e.id = @p0", CInt(IdE))
                If NombreF Is Nothing Then Mensaje = aCom.GetWord("¬El elemento de diseño no existe") : Return Nothing
                Dim F As New cCatalogFormulario(aCom)
                Dim IdR As String = If(aIdRegistro, String.Empty).ToString
                If Not F.LoadXNombre(NombreF.ToString, Nothing, True, True, IdR, aIdRegistroPadre) Then Mensaje = aCom.GetWord("¬Error al cargar el formulario") : Return Nothing
                If Not F.ElementosDiseno.Contains(IdE) Then Return Nothing
                Dim E As cCatalogFormularioElementoDiseno = CType(F.ElementosDiseno(IdE), cCatalogFormularioElementoDiseno)
                If Not aSinValidar AndAlso Not E.Ejecuta_Calculo_Validate_ParaEtiqueta(Mensaje) Then Return Nothing
                cAuditoria.LogAudit_Boton_(aCom, cAuditoria.eAuditoriaAccion.EjecucionBotonDefinido, E)
                Return E.EjecutarInterna_EtiquetaClick(False, Mensaje)
            Catch ex As Exception
                Mensaje = ex.Message
                Return Nothing
            End Try
        End Function

#End Region

#Region "Comparación y estado de la definición"

        ''' <summary>
        ''' The form shows, beside each field, the value of another record (property
        ''' sql_comparacion gives it).
        ''' </summary>
        Public ReadOnly Property ConDiferencias As Boolean
            Get
                Return Not cUtilCadena.IsNull(pPropiedades.SQLxClave("sql_comparacion"))
            End Get
        End Property

        ''' <summary>
        ''' The values to compare with, by field name (the first row of sql_comparacion, its
        ''' columns named as the fields' columns; empty for the others).
        ''' </summary>
        Public ReadOnly Property Get_DatosComparacion As Collection
            Get
                Dim Res As New Collection
                Dim R As DataRow = Nothing
                Dim SQL As String = pPropiedades.SQLxClave("sql_comparacion")
                If Not cUtilCadena.IsNull(SQL) Then
                    Dim T As DataTable = MiCom.BaseDatos.Tabla(cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Nothing, Me, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0))
                    If T.Rows.Count > 0 Then R = T.Rows(0)
                End If
                For Each C As cCatalogProcesoCampo In pCampos
                    Dim V As String = String.Empty
                    If R IsNot Nothing AndAlso R.Table.Columns.Contains(C.ColumnName) AndAlso Not IsDBNull(R(C.ColumnName)) Then V = R(C.ColumnName).ToString
                    Res.Add(V, C.Nombre)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' Whether the form's definition is as it was when loaded (its catalog row's
        ''' fechamodificacion has not moved): the form then needs no redraw.
        ''' </summary>
        Private Function DefinicionSinCambios() As Boolean
            Try
                If pFila Is Nothing OrElse Not pFila.Table.Columns.Contains("fechamodificacion") Then Return True
                Dim F As Object = MiCom.BaseDatos.Escalar("SELECT CAST(fechamodificacion AS text) FROM wf_catalogformulario WHERE id = @p0", CInt(Id))
                Dim Ahora As String = If(F Is Nothing, String.Empty, F.ToString)
                Dim Antes As String = If(IsDBNull(pFila("fechamodificacion")), String.Empty, CDate(pFila("fechamodificacion")).ToString("yyyy-MM-dd HH:mm:ss.ffffff"))
                Return Ahora = String.Empty OrElse Ahora.StartsWith(Antes.TrimEnd("0"c).TrimEnd("."c))
            Catch
                Return True
            End Try
        End Function

        ''' <summary>
        ''' The payment, buttons, style and remaining parts of the definition are unchanged since
        ''' the form was loaded.
        ''' </summary>
        Public ReadOnly Property CPass As Boolean
            Get
                Return DefinicionSinCambios()
            End Get
        End Property

        Public ReadOnly Property CBoton As Boolean
            Get
                Return DefinicionSinCambios()
            End Get
        End Property

        Public ReadOnly Property CEstilo As Boolean
            Get
                Return DefinicionSinCambios()
            End Get
        End Property

        Public ReadOnly Property CResto As Boolean
            Get
                Return DefinicionSinCambios()
            End Get
        End Property

#End Region

#Region "Formulario asociado"

        ''' <summary>
        ''' The form this one opened apart (a modal form), or Nothing.
        ''' </summary>
        Public Property FormularioAsociado As cCatalogFormulario
            Get
                Return pFormularioAsociado
            End Get
            Set(ByVal value As cCatalogFormulario)
                pFormularioAsociado = value
            End Set
        End Property

        ''' <summary>
        ''' The branch of the process whose form the associated form is, or Nothing.
        ''' </summary>
        Public Property FormularioAsociado_Bifurcacion As cCatalogProcesoRespuesta
            Get
                Return pFormularioAsociadoBifurcacion
            End Get
            Set(ByVal value As cCatalogProcesoRespuesta)
                pFormularioAsociadoBifurcacion = value
            End Set
        End Property

        Public ReadOnly Property FormularioAsociadoSL As Boolean
            Get
                Return pFormularioAsociadoSL
            End Get
        End Property

        Public ReadOnly Property FormularioAsociadoMostrarBotonDeGrabar As Boolean
            Get
                Return pFormularioAsociadoMostrarBotonDeGrabar
            End Get
        End Property

        Public ReadOnly Property FormularioAsociado_RefrescarPadreAlSalir As Boolean
            Get
                Return pFormularioAsociadoRefrescarPadre
            End Get
        End Property

        Public ReadOnly Property FormularioAsociadoIdPadre As String
            Get
                Return pFormularioAsociadoIdPadre
            End Get
        End Property

        ''' <summary>
        ''' The tab on which the associated form was asked for.
        ''' </summary>
        Public ReadOnly Property AuxTab_ As String
            Get
                Return pAuxTab
            End Get
        End Property

        ''' <summary>
        ''' Opens form aNombre with record aId (of parent aIdPadre) apart from this one:
        ''' read-only (aSoloLectura), with a save button (aMostrarBotonDeGrabar), refreshing this
        ''' form when it closes (aRefrescarPadre), asked for from tab aTab.
        ''' </summary>
        Public Function ConstruirFormularioAsociado(ByVal aNombre As String, ByVal aId As String, ByVal aSoloLectura As Boolean, ByVal aMostrarBotonDeGrabar As Boolean, ByVal aRefrescarPadre As Boolean, ByVal aIdPadre As String, ByVal aTab As String) As Boolean
            Dim F As New cCatalogFormulario(MiCom)
            If Not F.LoadXNombre(aNombre, Nothing, True, True, aId, aIdPadre) Then Return False
            F.pFormularioAsociadoSL = aSoloLectura
            F.pFormularioAsociadoMostrarBotonDeGrabar = aMostrarBotonDeGrabar
            F.pFormularioAsociadoRefrescarPadre = aRefrescarPadre
            F.pFormularioAsociadoIdPadre = If(aIdPadre, String.Empty)
            F.pAuxTab = If(aTab, String.Empty)
            pFormularioAsociado = F
            Return True
        End Function

#End Region

#Region "XML"

        ''' <summary>
        ''' Loads values from an XML node into the fields: each child "campo" names its field by
        ''' column or name (attribute id, columna or nombre) and gives the value (attribute valor,
        ''' else its text); each child "subform" is loaded the same way into the form it names
        ''' (nbform and idvalue) among those this form holds.
        ''' </summary>
        Public Function CargarDatosDelformularioXXML__(ByVal aNodo As XmlNode, ByVal aAgenda As Object) As Boolean
            Try
                If aNodo Is Nothing Then Return False
                If Not CargarEstructuraFormulario(False) Then Return False
                For Each N As XmlNode In aNodo.ChildNodes
                    If N.NodeType <> XmlNodeType.Element Then Continue For
                    Select Case N.LocalName.ToLowerInvariant
                        Case "campo"
                            Dim Clave As String = Atributo(N, "id")
                            If cUtilCadena.IsNull(Clave) Then Clave = Atributo(N, "columna")
                            If cUtilCadena.IsNull(Clave) Then Clave = Atributo(N, "nombre")
                            Dim C As cCatalogProcesoCampo = CampoXClave(Clave)
                            If C Is Nothing OrElse Not pDatos.Contains(C.Nombre) Then Continue For
                            Dim Valor As String = If(N.Attributes("valor") IsNot Nothing, N.Attributes("valor").Value, If(N.Attributes("@valor") IsNot Nothing, N.Attributes("@valor").Value, N.InnerText))
                            Dim D As cDatoProceso = CType(pDatos(C.Nombre), cDatoProceso)
                            If D IsNot Nothing AndAlso Not TypeOf D Is cDatoProcesoFormulario AndAlso Not TypeOf D Is cDatoProcesoArchivo Then D.ObjValor = If(Valor = String.Empty, Nothing, Valor)
                        Case "subform", "formulario"
                            Dim NbForm As String = Atributo(N, "nbform")
                            If cUtilCadena.IsNull(NbForm) Then Continue For
                            Dim F As cCatalogFormulario = BuscarFormulario(NbForm, Atributo(N, "idvalue"), Nothing, True)
                            If F IsNot Nothing AndAlso F IsNot Me Then F.CargarDatosDelformularioXXML__(N, aAgenda)
                    End Select
                Next
                If pEstadoDeCarga < eEstadoDeCargaDelFormulario.Datos_Cargados Then pEstadoDeCarga = eEstadoDeCargaDelFormulario.Datos_Cargados
                Return True
            Catch ex As Exception
                TrataError(ex.Message, "CargarDatosDelformularioXXML__", Nombre, False)
                Return False
            End Try
        End Function

        Private Shared Function Atributo(ByVal aNodo As XmlNode, ByVal aNombre As String) As String
            If aNodo.Attributes Is Nothing Then Return String.Empty
            Dim A As XmlAttribute = aNodo.Attributes(aNombre)
            If A Is Nothing Then A = aNodo.Attributes("@" & aNombre)
            If A IsNot Nothing Then Return A.Value
            Dim Hijo As XmlNode = aNodo.SelectSingleNode(aNombre)
            If Hijo IsNot Nothing AndAlso Hijo.ChildNodes.Count <= 1 Then Return Hijo.InnerText
            Return String.Empty
        End Function

        Private Function CampoXClave(ByVal aClave As String) As cCatalogProcesoCampo
            If cUtilCadena.IsNull(aClave) Then Return Nothing
            If pCampos.Contains(aClave) Then Return CType(pCampos(aClave), cCatalogProcesoCampo)
            Dim N As String = NombreCampoXNombrecolumna(aClave)
            If N <> String.Empty Then Return CType(pCampos(N), cCatalogProcesoCampo)
            Return Nothing
        End Function

        ''' <summary>
        ''' The form and its record as XML: the root "formulario" (nombre, titulo, id, idpadre,
        ''' sololectura) with a "campo" for each field (nombre, columna, titulo, tipo, obligatorio,
        ''' sololectura, visible, valor).
        ''' </summary>
        Public Function Form2XML(ByVal aSoloLectura As Boolean) As XmlDocument
            Dim Doc As New XmlDocument
            Dim Raiz As XmlElement = Doc.CreateElement("formulario")
            Raiz.SetAttribute("nombre", Nombre)
            Raiz.SetAttribute("titulo", Titulo)
            Raiz.SetAttribute("id", pIdRegistroDatos)
            Raiz.SetAttribute("idpadre", pIdRegistroDatosPadre)
            Raiz.SetAttribute("sololectura", If(aSoloLectura, "1", "0"))
            Doc.AppendChild(Raiz)
            For Each C As cCatalogProcesoCampo In pCampos
                Dim E As XmlElement = Doc.CreateElement("campo")
                E.SetAttribute("nombre", C.Nombre)
                E.SetAttribute("columna", C.ColumnName)
                E.SetAttribute("titulo", C.Titulo)
                Dim T As cCatalogFormularioTipoDatos = C.Tipo(False)
                E.SetAttribute("tipo", If(T Is Nothing, String.Empty, CInt(T.TipoCampo).ToString))
                E.SetAttribute("obligatorio", If(C.Obligatorio_, "1", "0"))
                E.SetAttribute("sololectura", If(aSoloLectura OrElse ComprobarSiCampoEnSoloLectura(C), "1", "0"))
                E.SetAttribute("visible", If(C.Visible_, "1", "0"))
                Dim Texto As String = String.Empty
                If pDatos.Contains(C.Nombre) Then Texto = Dato2Texto(CType(pDatos(C.Nombre), cDatoProceso))
                E.SetAttribute("valor", Texto)
                If TypeOf C Is cCatalogProcesoCampo_Combo AndAlso T IsNot Nothing Then E.SetAttribute("texto", T.ObtenerTextoItemXValor(Texto))
                Raiz.AppendChild(E)
            Next
            Return Doc
        End Function

        Public Function Form2strXML() As String
            Return Form2XML(False).OuterXml
        End Function

        ''' <summary>
        ''' Loads the form that XML document aDoc names (root attribute nombre) with record aId
        ''' (else the document's id) of parent aIdPadre, and then the document's values.
        ''' </summary>
        Public Function LoadXXML__(ByVal aDoc As XmlDocument, ByVal aCargarEstructura As Boolean, ByVal aCargarDatos As Boolean, ByVal aId As String, ByVal aIdPadre As String) As Boolean
            If aDoc Is Nothing OrElse aDoc.DocumentElement Is Nothing Then Return False
            Dim Raiz As XmlElement = aDoc.DocumentElement
            Dim NombreF As String = Raiz.GetAttribute("nombre")
            If cUtilCadena.IsNull(NombreF) Then NombreF = Raiz.GetAttribute("nbform")
            Dim IdR As String = If(cUtilCadena.IsNull(aId), Raiz.GetAttribute("id"), aId)
            Dim IdP As String = If(cUtilCadena.IsNull(aIdPadre), Raiz.GetAttribute("idpadre"), aIdPadre)
            If Not LoadXNombre(NombreF, Nothing, aCargarEstructura, aCargarDatos, IdR, IdP) Then Return False
            Return CargarDatosDelformularioXXML__(Raiz, Nothing)
        End Function

#End Region

    End Class

End Namespace
