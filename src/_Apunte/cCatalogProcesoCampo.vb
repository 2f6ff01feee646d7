Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A field of a form (wf_catalogcampo): the column of the form's table it shows, its data type
    ''' (wf_catalogtipodatos), its place and look, whether it is required, read-only or visible,
    ''' its default value and its calculation. Holds the value of the form's record for it
    ''' (MiDatoProceso) and the error found when the form was last validated (ConError).
    ''' </summary>
    Public Class cCatalogProcesoCampo
        Inherits cCatalogComponentePlan

        ''' <summary>
        ''' The kind of control a field is shown with. Kinds that match a data kind share its
        ''' eTipoCampoformulario value.
        ''' </summary>
        Public Enum eTipoCampo
            No_Usado = 0
            TextBox = 1
            Text = 1
            Textarea = 2
            NumeroInt = 3
            NumericBox = 4
            NumeroM = 4
            Fecha = 5
            DateBox = 6
            NumeroMID = 7
            TimeBox = 8
            OnOff = 9
            Combo = 10
            Desplegable = 10
            Recuperar = 11
            ListaSemaforo = 12
            AnyadirEliminarRelac = 13
            Semaforo = 14
            AutoComplete = 15
            Texto_HTML = 16
            EditorHTML = 16
            BlobImage = 17
            BlobFile = 18
            FileUpload = 18
            NumeroCC = 19
            TipoCampoForm = 20
            CampoFormulario = 20
            TablaNxN = 21
            DiagramEmbebido = 22
            diagramaProceso = 23
            Script = 24
            Link = 25
            Moneda = 26
            NumeroMM = 27
            NumeroMMID = 28
            NumeroMXS = 29
            DesplegableSN = 30
            TipoMenu_SubMenu = 31
            OwnerUser = 32
            AutoId = 33
            DinamicoSemantico = 34
            Imputacion = 35
            TextBoxAmpliable = 36
            Plan2PlanVinculos = 37
            SemaforoPlan2PlanVinculos = 38
        End Enum

        ''' <summary>
        ''' The error found in the field's value by the last validation (EsError), its level (the
        ''' CSS class of the error) and, for a value the control could not read, the message.
        ''' </summary>
        Public Class cConError
            Public Property EsError As Boolean
            Public Property NivelDeError As Integer
            Public Property Mensaje As String = String.Empty
            Public Property ConErrorFormatoTxt As String = String.Empty

            Public Sub Limpiar()
                EsError = False
                NivelDeError = 0
                Mensaje = String.Empty
                ConErrorFormatoTxt = String.Empty
            End Sub

            Public Sub Marcar(ByVal aMensaje As String, Optional ByVal aNivel As Integer = 1)
                EsError = True
                NivelDeError = aNivel
                Mensaje = aMensaje
            End Sub
        End Class

        Protected pNombre As String = String.Empty
        Protected pTitulo As String = String.Empty
        Protected pColumnName As String = String.Empty
        Protected pIdTipoDatos As String = String.Empty
        Protected pTipoCampoId As eTipoCampo = eTipoCampo.No_Usado
        Protected pObligatorio As Boolean = False
        Protected pSetObligatorio As Boolean? = Nothing
        Protected pObligatorioCalculo As Boolean? = Nothing
        Protected pSoloLectura As Boolean = False
        Protected pSoloLecturaCatalogo As Boolean = False
        Protected pVisible As Boolean = True
        Protected pValorXdefecto As String = String.Empty
        Protected pAyuda As String = String.Empty
        Protected pCalculo As cCalculo_Campo = Nothing
        Protected pDatoProceso As cDatoProceso = Nothing
        Protected pConError As New cConError
        Protected pAjaxJSInfoNombreControl As String = String.Empty
        Protected pCssXCalculo As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The field of a row of wf_catalogcampo, of the class its data type needs (combos,
        ''' lists, files and images, form fields, HTML text, code, diagrams, employee selectors).
        ''' </summary>
        Friend Shared Function Crear(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades, ByVal aTipo As cCatalogFormularioTipoDatos) As cCatalogProcesoCampo
            Dim C As cCatalogProcesoCampo
            Dim Control As String = If(aTipo Is Nothing, String.Empty, aTipo.CatalogTipoControl.ToUpperInvariant)
            Dim TipoCampo As eTipoCampoformulario = If(aTipo Is Nothing, eTipoCampoformulario.TextoCorto, aTipo.TipoCampo)
            If Control = "EMPLEADO" OrElse Control = "EMPLEADOAUTOCOMPLETE" Then
                C = New cCatalogProcesoCampo_Empleado(aCom)
            ElseIf Control = "AVANZADO" Then
                C = New cCatalogProcesoCampo_Avanzado(aCom)
            Else
                Select Case TipoCampo
                    Case eTipoCampoformulario.Combo_desplegable, eTipoCampoformulario.Combo_popup
                        C = New cCatalogProcesoCampo_Combo(aCom)
                    Case eTipoCampoformulario.Listado, eTipoCampoformulario.Comprobacion_Lista
                        C = New cCatalogProceso_CampoLista(aCom)
                    Case eTipoCampoformulario.archivo, eTipoCampoformulario.PDF, eTipoCampoformulario.Imagen
                        C = New cCatalogProcesoCampo_Archivo(aCom)
                    Case eTipoCampoformulario.Campo_Formulario, eTipoCampoformulario.LD
                        C = New cCatalogProcesoCampo_Formulario(aCom)
                    Case eTipoCampoformulario.TEXTAREAHTML
                        C = New cCatalogProcesoCampo_TxtHTML(aCom)
                    Case eTipoCampoformulario.EditorCodigo
                        C = New cCatalogProcesoCampo_EditorCodigo(aCom)
                    Case eTipoCampoformulario.Diagrama
                        C = New cCatalogProcesoCampo_Diagrama(aCom)
                    Case eTipoCampoformulario.DiagramaProceso
                        C = New cCatalogProcesoCampo_DiagramaProceso(aCom)
                    Case Else
                        C = New cCatalogProcesoCampo(aCom)
                End Select
            End If
            C.Cargar(aFormulario, aFila, aPropiedades)
            Return C
        End Function

        ''' <summary>
        ''' Reads a row of wf_catalogcampo into the field.
        ''' </summary>
        Friend Sub Cargar(ByVal aFormulario As cCatalogFormulario, ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            pFormulario = aFormulario
            CargarDesdeFila(aFila, aPropiedades)
        End Sub

        Protected Overrides ReadOnly Property TipoComponente As String
            Get
                Return "C"
            End Get
        End Property

        Protected Overrides ReadOnly Property TablaCatalogo As String
            Get
                Return "wf_catalogcampo"
            End Get
        End Property

        Protected Overrides Sub CargarDesdeFila(ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            MyBase.CargarDesdeFila(aFila, aPropiedades)
            pNombre = Texto(aFila, "nombre", "C" & pId)
            pTitulo = Texto(aFila, "titulo", pNombre)
            pColumnName = Texto(aFila, "columnname", pNombre)
            pIdTipoDatos = Texto(aFila, "idtipodatos")
            pObligatorio = Logico(aFila, "obligatorio", False)
            pSoloLecturaCatalogo = Logico(aFila, "sololectura", False)
            pSoloLectura = pSoloLecturaCatalogo
            pVisible = Logico(aFila, "visible", True)
            pValorXdefecto = Texto(aFila, "valorxdefecto")
            pAyuda = Texto(aFila, "ayuda")
            Dim TC As Integer = Entero(aFila, "tipocampoid", -1)
            If TC >= 0 Then
                pTipoCampoId = CType(TC, eTipoCampo)
            Else
                pTipoCampoId = TipoCampoXTipoDatos()
            End If
            Dim TextoCalculo As String = Texto(aFila, "calculo")
            pCalculo = If(cUtilCadena.IsNull(TextoCalculo), Nothing, New cCalculo_Campo(MiCom, TextoCalculo, Me, Logico(aFila, "calculo_asincrono", False)))
        End Sub

        ''' <summary>
        ''' The control kind that fits the field's data type when the catalog names none.
        ''' </summary>
        Protected Function TipoCampoXTipoDatos() As eTipoCampo
            Dim T As cCatalogFormularioTipoDatos = Tipo(False)
            If T Is Nothing Then Return eTipoCampo.TextBox
            Select Case T.TipoCampo
                Case eTipoCampoformulario.TextoCorto, eTipoCampoformulario.EMAIL, eTipoCampoformulario.TELEFONO, eTipoCampoformulario.Password
                    Return eTipoCampo.TextBox
                Case eTipoCampoformulario.TextoLargo
                    Return eTipoCampo.Textarea
                Case eTipoCampoformulario.Num_Entero
                    Return eTipoCampo.NumeroInt
                Case eTipoCampoformulario.Num_Decimal
                    Return eTipoCampo.NumericBox
                Case eTipoCampoformulario.Moneda
                    Return eTipoCampo.Moneda
                Case eTipoCampoformulario.Fecha
                    Return eTipoCampo.Fecha
                Case eTipoCampoformulario.FechaHora, eTipoCampoformulario.IsFechaHora
                    Return eTipoCampo.DateBox
                Case eTipoCampoformulario.Hora
                    Return eTipoCampo.TimeBox
                Case eTipoCampoformulario.Logico
                    Return eTipoCampo.OnOff
                Case eTipoCampoformulario.Combo_desplegable
                    Return eTipoCampo.Combo
                Case eTipoCampoformulario.Combo_popup
                    Return eTipoCampo.Recuperar
                Case eTipoCampoformulario.Listado, eTipoCampoformulario.Comprobacion_Lista
                    Return eTipoCampo.ListaSemaforo
                Case eTipoCampoformulario.TEXTAREAHTML
                    Return eTipoCampo.Texto_HTML
                Case eTipoCampoformulario.archivo
                    If T.CatalogTipoControl.ToUpperInvariant = "IMAGEN" Then Return eTipoCampo.BlobImage
                    Return eTipoCampo.BlobFile
                Case eTipoCampoformulario.PDF
                    Return eTipoCampo.BlobFile
                Case eTipoCampoformulario.Campo_Formulario
                    Return eTipoCampo.TipoCampoForm
                Case eTipoCampoformulario.LD
                    Return eTipoCampo.TablaNxN
                Case eTipoCampoformulario.Diagrama
                    Return eTipoCampo.DiagramEmbebido
                Case eTipoCampoformulario.DiagramaProceso
                    Return eTipoCampo.diagramaProceso
                Case eTipoCampoformulario.EditorCodigo
                    Return eTipoCampo.Script
                Case eTipoCampoformulario.LINK
                    Return eTipoCampo.Link
                Case Else
                    Return eTipoCampo.TextBox
            End Select
        End Function

#Region "Definición"

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The label of the field, in the user's language and without its icon. The responsive
        ''' designer gives it a new one, which Save stores.
        ''' </summary>
        Public Property Titulo As String
            Get
                Return cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, pTitulo)
            End Get
            Set(ByVal value As String)
                pTitulo = If(value, String.Empty)
                pTituloModificado = pTitulo
            End Set
        End Property

        ''' <summary>
        ''' The column of the form's table that holds the field's value.
        ''' </summary>
        Public ReadOnly Property ColumnName As String
            Get
                Return pColumnName
            End Get
        End Property

        ''' <summary>
        ''' The combo this field depends on (only combos have one).
        ''' </summary>
        Public Overridable ReadOnly Property CampoPadre As cCatalogProcesoCampo
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property TipoCampoId As eTipoCampo
            Get
                Return pTipoCampoId
            End Get
        End Property

        ''' <summary>
        ''' The field's data type (Nothing when the catalog names none that exists). The form
        ''' keeps one instance of each data type, so aRecargar reads it again.
        ''' </summary>
        Public Overrides Function Tipo(Optional ByVal aRecargar As Boolean = False) As cCatalogFormularioTipoDatos
            If pFormulario Is Nothing OrElse cUtilCadena.IsNull(pIdTipoDatos) Then Return Nothing
            Return pFormulario.TipoDatosXId(pIdTipoDatos, aRecargar)
        End Function

        ''' <summary>
        ''' The help text of the field (a word key).
        ''' </summary>
        Public ReadOnly Property Ayuda As String
            Get
                Return pAyuda
            End Get
        End Property

        Public ReadOnly Property ValorXdefecto As String
            Get
                Return pValorXdefecto
            End Get
        End Property

        ''' <summary>
        ''' Digits after the decimal point: the field's, else its data type's.
        ''' </summary>
        Public Overrides ReadOnly Property Decimales As Integer
            Get
                Dim D As Integer = Entero(pFila, "decimales", -1)
                If D >= 0 Then Return D
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                If T IsNot Nothing Then Return T.Decimales
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The maximum number of characters (0: no limit): the field's, else its data type's.
        ''' </summary>
        Public ReadOnly Property LongitudCaracteres As Integer
            Get
                Dim L As Integer = Entero(pFila, "longitud", -1)
                If L >= 0 Then Return L
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                If T IsNot Nothing Then Return T.Longitud
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Whether the value is typed as a password (hidden).
        ''' </summary>
        Public ReadOnly Property Password As Boolean
            Get
                If Logico(pFila, "password", False) Then Return True
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                Return T IsNot Nothing AndAlso T.TipoCampo = eTipoCampoformulario.Password
            End Get
        End Property

        ''' <summary>
        ''' Dates and times are kept in the system's time zone and shown in the user's.
        ''' </summary>
        Public ReadOnly Property Convertir_Fecha_A_ZonaHoraria As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("zonahoraria", False)
            End Get
        End Property

        Public ReadOnly Property Height As String
            Get
                Return Entero(pFila, "height", 0).ToString
            End Get
        End Property

        ''' <summary>
        ''' Position of the field's label from the top of the form, in design units; when not
        ''' given, a label's height (18) above the field.
        ''' </summary>
        Public ReadOnly Property YLabel As Integer
            Get
                Return Entero(pFila, "ylabel", Entero(pFila, "ptop", 0) - 18)
            End Get
        End Property

        ''' <summary>
        ''' Position from the top and from the left of the form, in design units.
        ''' </summary>
        Public ReadOnly Property Top As Integer
            Get
                Return Entero(pFila, "ptop", 0)
            End Get
        End Property

        Public ReadOnly Property Left As Integer
            Get
                Return Entero(pFila, "pleft", 0)
            End Get
        End Property

        ''' <summary>
        ''' Whether the control takes the field's height (otherwise the height of one line).
        ''' </summary>
        Public ReadOnly Property UsarHeight As Boolean
            Get
                Return Entero(pFila, "height", 0) > 0 AndAlso pPropiedadesAvanzadas.ItemValueBool("usarheight", True)
            End Get
        End Property

        ''' <summary>
        ''' Size of the pop-up box of an expandable text box, in pixels.
        ''' </summary>
        Public ReadOnly Property TextBoxEXpandibleAlto As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("expandible_alto", 200)
            End Get
        End Property

        Public ReadOnly Property TextBoxEXpandibleAncho As Double
            Get
                Return pPropiedadesAvanzadas.ItemValueDbl("expandible_ancho", 400)
            End Get
        End Property

        ''' <summary>
        ''' Widths of the field's column in the tables of records (0: not set).
        ''' </summary>
        Public ReadOnly Property MinWidthCol As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("minwidthcol", 0)
            End Get
        End Property

        Public ReadOnly Property MaxWidthCol As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("maxwidthcol", 0)
            End Get
        End Property

        Public ReadOnly Property FixWidthCol As Integer
            Get
                Return pPropiedadesAvanzadas.ItemValueInt("fixwidthcol", 0)
            End Get
        End Property

        ''' <summary>
        ''' Whether the field is a column of the tables of records (catalog column
        ''' visibleentabla, on by default).
        ''' </summary>
        Public ReadOnly Property Visible_En_Tabla As Boolean
            Get
                Return Logico(pFila, "visibleentabla", True)
            End Get
        End Property

        Public ReadOnly Property Visible_En_Exportacion_Excel As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("visibleexcel", Visible_En_Tabla)
            End Get
        End Property

        Public Overrides ReadOnly Property TrazaParaDebug As String
            Get
                Return "[C " & pId & "] " & pNombre & " (" & If(pFormulario IsNot Nothing, pFormulario.Nombre, String.Empty) & ")"
            End Get
        End Property

#End Region

#Region "Estado"

        ''' <summary>
        ''' Whether a value is required: what a control or calculation set (SetObligatorio_),
        ''' else the catalog's.
        ''' </summary>
        Public ReadOnly Property Obligatorio_ As Boolean
            Get
                If pSetObligatorio.HasValue Then Return pSetObligatorio.Value
                If pObligatorioCalculo.HasValue Then Return pObligatorioCalculo.Value
                Return pObligatorio
            End Get
        End Property

        ''' <summary>
        ''' Overrides the catalog's Obligatorio (Nothing: back to the catalog's).
        ''' </summary>
        Public Property SetObligatorio_ As Boolean?
            Get
                Return pSetObligatorio
            End Get
            Set(ByVal value As Boolean?)
                pSetObligatorio = value
            End Set
        End Property

        ''' <summary>
        ''' What the field's calculation said about it being required (False when it said
        ''' nothing).
        ''' </summary>
        Public ReadOnly Property ObligatorioCalculo_HasValue As Boolean?
            Get
                Return If(pObligatorioCalculo.HasValue, pObligatorioCalculo.Value, False)
            End Get
        End Property

        ''' <summary>
        ''' Whether the field can't be edited now (controls and calculations change it).
        ''' </summary>
        Public Property Sololectura_ As Boolean
            Get
                Return pSoloLectura
            End Get
            Set(ByVal value As Boolean)
                pSoloLectura = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the field is shown: the catalog's visibility and the one its calculation gave.
        ''' </summary>
        Public ReadOnly Property Visible_ As Boolean
            Get
                If Not pVisible Then Return False
                If pCalculo IsNot Nothing AndAlso TypeOf pCalculo.Resultado Is cCalculoResultado Then
                    If CType(pCalculo.Resultado, cCalculoResultado).Visible = 0 Then Return False
                End If
                Return True
            End Get
        End Property

        Public ReadOnly Property ConError As cConError
            Get
                Return pConError
            End Get
        End Property

        ''' <summary>
        ''' The CSS class of the field's container: the catalog's class of the field (cssclass) and
        ''' the one its last calculation gave.
        ''' </summary>
        Public Function cssClass_Modif() As String
            Dim Css As String = " PWCampo " & Texto(pFila, "cssclass")
            If Not cUtilCadena.IsNull(pCssXCalculo) Then Css &= " " & pCssXCalculo
            Return Css & " "
        End Function

        ''' <summary>
        ''' The CSS class a calculation gives the field (cssClass_Modif adds it).
        ''' </summary>
        Public Property CssXCalculo As String
            Get
                Return pCssXCalculo
            End Get
            Set(ByVal value As String)
                pCssXCalculo = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The client id under which the field's control is reachable from the page's scripts.
        ''' </summary>
        Public Property AjaxJSInfoNombreControl As String
            Get
                Return pAjaxJSInfoNombreControl
            End Get
            Set(ByVal value As String)
                pAjaxJSInfoNombreControl = value
            End Set
        End Property

#End Region

#Region "Valor"

        ''' <summary>
        ''' The field's value for the form's record.
        ''' </summary>
        Public Overrides ReadOnly Property MiDatoProceso As cDatoProceso
            Get
                Return pDatoProceso
            End Get
        End Property

        ''' <summary>
        ''' Gives the field its value holder (the form makes one for each field).
        ''' </summary>
        Friend Sub AsignarDatoProceso(ByVal aDato As cDatoProceso)
            pDatoProceso = aDato
        End Sub

        ''' <summary>
        ''' Gives the field value aValor once it fits the field (a bank account of the CCC control,
        ''' only digits for CCCCORTO, no longer than the field's length); otherwise False and
        ''' aMensaje says why. An empty value leaves the field without value.
        ''' </summary>
        Public Function ModificarDato(ByVal aValor As Object, ByRef aMensaje As String) As Boolean
            If pDatoProceso Is Nothing Then
                aMensaje = MiCom.GetWord("¬El campo no tiene dato")
                Return False
            End If
            If cUtilCadena.IsNull(aValor) Then
                pDatoProceso.ObjValor = Nothing
                Return True
            End If
            Dim Texto As String = Convert.ToString(aValor)
            Dim T As cCatalogFormularioTipoDatos = Tipo(False)
            Dim Control As String = If(T Is Nothing, String.Empty, T.CatalogTipoControl.ToUpperInvariant)
            Select Case Control
                Case "CCC"
                    If Not New _Comunes.cCCC(Texto).EsValido Then
                        aMensaje = MiCom.GetWord("¬Cuenta bancaria incorrecta")
                        Return False
                    End If
                Case "CCCCORTO"
                    For Each c As Char In Texto
                        If Not Char.IsDigit(c) Then
                            aMensaje = MiCom.GetWord("¬La cuenta sólo puede tener dígitos")
                            Return False
                        End If
                    Next
            End Select
            If LongitudCaracteres > 0 AndAlso Texto.Length > LongitudCaracteres Then
                aMensaje = MiCom.GetWord("¬El valor es demasiado largo") & " (" & LongitudCaracteres & ")"
                Return False
            End If
            pDatoProceso.ObjValor = aValor
            Return True
        End Function

        ''' <summary>
        ''' Files and images saved as soon as they are chosen, before the form is saved (property
        ''' guardar_automaticamente).
        ''' </summary>
        Public Function Guardar_Automaticamente() As Boolean
            Return pPropiedadesAvanzadas.ItemValueBool("guardar_automaticamente", False)
        End Function

        ''' <summary>
        ''' The values a text field suggests while the user types: the rows (value, text) of its
        ''' property "autocomplete_sql", where [@PGS!QUERY] is the text typed; else the values
        ''' the column already holds in the form's table that contain it.
        ''' </summary>
        Public Overridable Function GetAutocompleteValues(ByVal aQuery As String) As List(Of _Comunes.cAutocomplete_Item)
            Dim Res As New List(Of _Comunes.cAutocomplete_Item)
            Dim BD As _Comunes.cbasedatos = MiCom.BaseDatos
            Dim T As DataTable
            Dim SQL As String = pPropiedadesAvanzadas.SQLxClave("autocomplete_sql")
            If Not cUtilCadena.IsNull(SQL) Then
                Dim Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"QUERY", If(aQuery, String.Empty)}}
                T = BD.Tabla(cUtilSustituirVariables.Sustituir(MiCom, SQL, Nothing, Valores, pFormulario, cUtilSustituirVariables.eModoLiteral.SQL, True, True, 0))
            Else
                If pFormulario Is Nothing OrElse Not BD.IsValidTableName(pFormulario.TablaDatos) OrElse Not BD.IsValidColumnName(pColumnName) Then Return Res
                T = BD.Tabla("SELECT DISTINCT " & pColumnName & " FROM " & pFormulario.TablaDatos & " WHERE CAST(" & pColumnName & " AS text) ILIKE @p0 ORDER BY 1 LIMIT 50", "%" & If(aQuery, String.Empty) & "%")
            End If
            For Each R As DataRow In T.Rows
                If IsDBNull(R(0)) Then Continue For
                Dim I As New _Comunes.cAutocomplete_Item
                I.value = R(0).ToString
                I.label = If(T.Columns.Count > 1 AndAlso Not IsDBNull(R(1)), R(1).ToString, I.value)
                I.active = True
                Res.Add(I)
            Next
            Return Res
        End Function

#End Region

#Region "Cálculos"

        ''' <summary>
        ''' The field's calculation (Nothing when it has none).
        ''' </summary>
        Public ReadOnly Property Calculo As cCalculo
            Get
                Return pCalculo
            End Get
        End Property

        ''' <summary>
        ''' Whether a change of the field runs the form's calculations on the server (a postback):
        ''' some calculation reads it and the calculations don't run from the browser.
        ''' </summary>
        Public ReadOnly Property ProvocaCalculo As Boolean
            Get
                If MiCom.Habilitado("CONFIG_CALCULOS_ASINCRONOS") Then Return False
                Return Calculo_ModificoA.Cast(Of Object).Any() OrElse Calculo_ModificoAElemDisOnload.Cast(Of Object).Any()
            End Get
        End Property

        ''' <summary>
        ''' Whether a change of the field runs, from the browser, the calculations that read it.
        ''' </summary>
        Public Function DisparaCalculo_Asincrono(Optional ByVal aNombreControl As String = "") As Boolean
            If Not MiCom.Habilitado("CONFIG_CALCULOS_ASINCRONOS") Then Return False
            Return Calculo_ModificoA.Cast(Of Object).Any() OrElse Calculo_ModificoAElemDisOnload.Cast(Of Object).Any() OrElse Calculo_CondicionoAElemDisOnClick.Cast(Of Object).Any()
        End Function

        ''' <summary>
        ''' Whether text aTexto uses this field's value ([@PGS!name] or the column's name; in
        ''' JScript also $F.getValue('name')).
        ''' </summary>
        Friend Function EsLeidoPor(ByVal aTexto As String) As Boolean
            If cUtilCadena.IsNull(aTexto) Then Return False
            Dim T As String = aTexto.ToLowerInvariant
            Return T.Contains((cUtilSustituirVariables.MARCA_CAMPO & pNombre & "]").ToLowerInvariant) _
                OrElse (pColumnName <> pNombre AndAlso T.Contains((cUtilSustituirVariables.MARCA_CAMPO & pColumnName & "]").ToLowerInvariant)) _
                OrElse T.Contains(("$f.getvalue('" & pNombre & "')").ToLowerInvariant) OrElse T.Contains(("$f.getvalue(""" & pNombre & """)").ToLowerInvariant)
        End Function

        ''' <summary>
        ''' The fields whose calculation reads this field.
        ''' </summary>
        Public ReadOnly Property Calculo_ModificoA As IEnumerable
            Get
                Dim Res As New List(Of cCatalogProcesoCampo)
                If pFormulario Is Nothing Then Return Res
                For Each C As cCatalogProcesoCampo In pFormulario.CamposFormulario
                    If C IsNot Me AndAlso C.Calculo IsNot Nothing AndAlso EsLeidoPor(C.Calculo.StrCalculo) Then Res.Add(C)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' The fields that this field's calculation reads.
        ''' </summary>
        Public ReadOnly Property Calculo_SoyModificadoPor As IEnumerable
            Get
                Dim Res As New List(Of cCatalogProcesoCampo)
                If pFormulario Is Nothing OrElse pCalculo Is Nothing Then Return Res
                For Each C As cCatalogProcesoCampo In pFormulario.CamposFormulario
                    If C IsNot Me AndAlso C.EsLeidoPor(pCalculo.StrCalculo) Then Res.Add(C)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' The design elements whose on-load calculation reads this field.
        ''' </summary>
        Public ReadOnly Property Calculo_ModificoAElemDisOnload As IEnumerable
            Get
                Dim Res As New List(Of cCatalogFormularioElementoDiseno)
                If pFormulario Is Nothing Then Return Res
                For Each E As cCatalogFormularioElementoDiseno In pFormulario.ElementosDiseno
                    If EsLeidoPor(E.TextoColumna("calculo_onload")) Then Res.Add(E)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' The buttons whose on-click or validation calculation reads this field.
        ''' </summary>
        Public ReadOnly Property Calculo_CondicionoAElemDisOnClick As IEnumerable
            Get
                Dim Res As New List(Of cCatalogFormularioElementoDiseno)
                If pFormulario Is Nothing Then Return Res
                For Each E As cCatalogFormularioElementoDiseno In pFormulario.ElementosDiseno
                    If EsLeidoPor(E.TextoColumna("calculo_onclick")) OrElse EsLeidoPor(E.TextoColumna("calculo_validar")) Then Res.Add(E)
                Next
                Return Res
            End Get
        End Property

        ''' <summary>
        ''' Process catalog of the form, for calculations of process forms.
        ''' </summary>
        Protected Function MiCatalogProceso() As cCatalogProceso
            If TypeOf pFormulario Is cCatalogFormulario_Proceso Then Return CType(pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs the field's calculation and applies its result to the field: its value, whether it
        ''' is read-only, required or visible, and its CSS class. Used for fields the page shows
        ''' no control for.
        ''' </summary>
        Public Sub EjecutarCalculo()
            If pCalculo Is Nothing Then Exit Sub
            Dim Mensaje As String = String.Empty
            Dim R As Object = pCalculo.ResultadoCalculo(Nothing, MiCatalogProceso(), pFormulario, Mensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, TrazaParaDebug & " [ Calculo ]")
            AplicarResultado(TryCast(R, cCalculoResultado))
        End Sub

        ''' <summary>
        ''' Applies a calculation's result to the field (not to its control).
        ''' </summary>
        Friend Sub AplicarResultado(ByVal R As cCalculoResultado)
            If R Is Nothing Then Exit Sub
            If R.ModificarCampo AndAlso pDatoProceso IsNot Nothing Then pDatoProceso.ObjValor = If(R.Resultado Is Nothing, Nothing, Convert.ToString(R.Resultado, MiCom.Cultura))
            If R.Escritura >= 0 Then pSoloLectura = (R.Escritura = 0)
            If R.Obligatorio >= 0 Then pObligatorioCalculo = (R.Obligatorio <> 0)
            If Not cUtilCadena.IsNull(R.CssClass) Then pCssXCalculo = R.CssClass
        End Sub

        ''' <summary>
        ''' Runs, for a change of this field made in the browser, the calculations of the fields
        ''' that read it, and in turn of those that read them (aAntiBucles keeps each field to one
        ''' run). Each result goes into the field's value, and into aResultados as the script
        ''' that shows it in the page.
        ''' </summary>
        Public Sub Ejecuta_Calculo_Asincrono(ByVal aAgenda As cAgenda, ByVal aAntiBucles As Collection, ByVal aResultados As ArrayList)
            If aAntiBucles Is Nothing Then aAntiBucles = New Collection
            If aResultados Is Nothing Then aResultados = New ArrayList
            If Not aAntiBucles.Contains(pNombre) Then aAntiBucles.Add(pNombre, pNombre)
            For Each C As cCatalogProcesoCampo In Calculo_ModificoA
                If aAntiBucles.Contains(C.Nombre) Then Continue For
                aAntiBucles.Add(C.Nombre, C.Nombre)
                Dim Mensaje As String = String.Empty
                Dim R As Object = C.Calculo.ResultadoCalculo(aAgenda, MiCatalogProceso(), pFormulario, Mensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo, C.TrazaParaDebug & " [ Calculo asíncrono ]")
                If Not cUtilCadena.IsNull(Mensaje) Then
                    aResultados.Add("alert(" & cUtilCadena.Str2JavascriptParametro(MiCom.GetWord(Mensaje), "'") & ");")
                    Continue For
                End If
                Dim CR As cCalculoResultado = TryCast(R, cCalculoResultado)
                If CR Is Nothing Then Continue For
                C.AplicarResultado(CR)
                aResultados.Add(C.ScriptParaMostrarResultado(CR))
                C.Ejecuta_Calculo_Asincrono(aAgenda, aAntiBucles, aResultados)
            Next
        End Sub

        ''' <summary>
        ''' The script that shows a calculation's result in the field's control: the control is
        ''' found by the client id kept in AjaxJSInfoNombreControl (its inputs end with it).
        ''' </summary>
        Friend Function ScriptParaMostrarResultado(ByVal CR As cCalculoResultado) As String
            Dim Sel As String = cUtilCadena.Str2JavascriptParametro("[id$='" & If(cUtilCadena.IsNull(pAjaxJSInfoNombreControl), pNombre, pAjaxJSInfoNombreControl) & "']", "'")
            Dim S As New Text.StringBuilder
            If CR.ModificarCampo Then
                Dim V As String = If(CR.Resultado Is Nothing, String.Empty, Convert.ToString(CR.Resultado, MiCom.Cultura))
                ' A number as the field's control shows it (cControlCampoNumeroEntero, cControlCampoNumeroDecimal).
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                Dim N As Double
                If T IsNot Nothing AndAlso Double.TryParse(V, Globalization.NumberStyles.Number, MiCom.Cultura, N) Then
                    Select Case T.TipoCampo
                        Case eTipoCampoformulario.Num_Entero : V = CLng(N).ToString("N0", MiCom.Cultura)
                        Case eTipoCampoformulario.Num_Decimal, eTipoCampoformulario.Moneda : V = N.ToString("N" & Decimales, MiCom.Cultura)
                    End Select
                End If
                S.Append("$(" & Sel & ").filter('input:not([type=hidden]),textarea,select').val(" & cUtilCadena.Str2JavascriptParametro(V, "'") & ");")
                S.Append("$(" & Sel & ").filter('input[type=hidden]').val(" & cUtilCadena.Str2JavascriptParametro(V, "'") & ");")
            End If
            If CR.Visible >= 0 Then S.Append("$(" & Sel & ").filter('div,span').css('display'," & If(CR.Visible = 0, "'none'", "''") & ");")
            If CR.Escritura >= 0 Then S.Append("$(" & Sel & ").filter('input,textarea,select').prop('readonly'," & If(CR.Escritura = 0, "true", "false") & ");")
            Return S.ToString
        End Function

#End Region

    End Class

End Namespace
