Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A design element of a form (wf_catalogelementodiseno): a label or button, a line, an
    ''' image, an HTML box, an iframe, a report or an embedded form. Besides its place and look, it
    ''' may carry calculations: on load (its content), on click (a button's actions), on hover and
    ''' to validate the click.
    ''' </summary>
    Public Class cCatalogFormularioElementoDiseno
        Inherits cCatalogFormularioElementoGenerico

        Public Enum eTipoElementoDiseno
            TiposeFDLabel = 1
            TEXT = 1
            Control_LabelInfo = 1
            BotonEtiquetaOPosibleImagen = 1
            TiposeFDLinea = 2
            LINE = 2
            TiposeFDImage = 3
            IMAGEN = 3
            IMG = 3
            TiposeFDIframe = 4
            IFRAME = 4
            TiposeFDHtml = 5
            HTML = 5
            TipoeFDSubform = 6
            SUBFORM = 6
            TiposeFDReport = 7
            CONITEM = 7
            TiposeFDEmbedApp = 8
        End Enum

        ''' <summary>
        ''' The font of a label.
        ''' </summary>
        Public Class cFontInfo
            Public Property FontFamily As String = String.Empty
            ''' <summary>Size in points, as text ("0" when not set).</summary>
            Public Property Fontsize As String = "0"
            Public Property FontColor As Drawing.Color? = Nothing
            Public Property FontBold As Boolean
            Public Property FontItalic As Boolean
            Public Property FontUnderline As Boolean
        End Class

        Protected pTipoElemento As eTipoElementoDiseno = eTipoElementoDiseno.TEXT
        Protected pNombre As String = String.Empty
        Protected pTitulo As String = String.Empty
        Protected pSubtitulo As String = String.Empty
        Protected pCssClass As String = String.Empty
        Protected pVisible As Boolean = True
        Protected pPrimeroEnLinea As Boolean = False
        Protected pMsjAyuda As String = String.Empty
        Protected pMsjConfirm As String = String.Empty
        Protected pFontInfo As New cFontInfo
        Protected pColor As Drawing.Color? = Nothing
        Protected pDLDatos As Integer = 0
        Protected pHtml As String = String.Empty
        Protected pUrl As String = String.Empty
        Protected pAjaxJSInfoNombreControl As String = String.Empty
        Protected pVisibleCalculo As Boolean? = Nothing

        Protected pCalculoOnLoad As Object = Nothing
        Protected pCalculoOnClick As cCalculo_ConFuncionesComoResultados = Nothing
        Protected pCalculoOnHover As cCalculo_Campo = Nothing
        Protected pCalculoValidate As cCalculo_ValidacionDeEtiqueta = Nothing

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The element of a row of wf_catalogelementodiseno, of the class its kind needs.
        ''' </summary>
        Friend Shared Function Crear(ByVal aCom As cComunArea, ByVal aFormulario As cCatalogFormulario, ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades) As cCatalogFormularioElementoDiseno
            Dim ED As cCatalogFormularioElementoDiseno
            Select Case CType(Entero(aFila, "tipo", eTipoElementoDiseno.TEXT), eTipoElementoDiseno)
                Case eTipoElementoDiseno.IFRAME
                    ED = New cCatalogFormularioElementoDiseno_Iframe(aCom)
                Case eTipoElementoDiseno.CONITEM
                    ED = New cCatalogFormularioElementoDiseno_Report(aCom)
                Case eTipoElementoDiseno.SUBFORM
                    ED = New cCatalogFormularioElementoDiseno_SubFormulario(aCom)
                Case Else
                    ED = New cCatalogFormularioElementoDiseno(aCom)
            End Select
            ED.pFormulario = aFormulario
            ED.CargarDesdeFila(aFila, aPropiedades)
            Return ED
        End Function

        Protected Overrides ReadOnly Property TipoComponente As String
            Get
                Return "E"
            End Get
        End Property

        Protected Overrides ReadOnly Property TablaCatalogo As String
            Get
                Return "wf_catalogelementodiseno"
            End Get
        End Property

        Protected Overrides Sub CargarDesdeFila(ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            MyBase.CargarDesdeFila(aFila, aPropiedades)
            pTipoElemento = CType(Entero(aFila, "tipo", eTipoElementoDiseno.TEXT), eTipoElementoDiseno)
            pNombre = Texto(aFila, "nombre", "ED" & pId)
            pTitulo = Texto(aFila, "titulo")
            pSubtitulo = Texto(aFila, "subtitulo")
            pCssClass = Texto(aFila, "cssclass")
            pVisible = Logico(aFila, "visible", True)
            pPrimeroEnLinea = Logico(aFila, "primeroenlinea", False)
            pMsjAyuda = Texto(aFila, "msjayuda")
            pMsjConfirm = Texto(aFila, "msjconfirm")
            pHtml = Texto(aFila, "html")
            pUrl = Texto(aFila, "url")
            pDLDatos = Entero(aFila, "dldatos", 0)
            pFontInfo = New cFontInfo With {
                .FontFamily = Texto(aFila, "fontfamily"),
                .Fontsize = Texto(aFila, "fontsize", "0"),
                .FontColor = Texto2Color(Texto(aFila, "fontcolor")),
                .FontBold = Logico(aFila, "fontbold"),
                .FontItalic = Logico(aFila, "fontitalic"),
                .FontUnderline = Logico(aFila, "fontunderline")}
            pColor = Texto2Color(Texto(aFila, "color"))
            CrearCalculos(aFila)
        End Sub

        ''' <summary>
        ''' The element's calculations, from the columns calculo_onload, calculo_onclick,
        ''' calculo_onhover and calculo_validar (an empty text is no calculation).
        ''' </summary>
        Protected Overridable Sub CrearCalculos(ByVal aFila As DataRow)
            Dim TOnLoad As String = Texto(aFila, "calculo_onload")
            pCalculoOnLoad = Nothing
            If Not cUtilCadena.IsNull(TOnLoad) Then pCalculoOnLoad = NuevoCalculoOnLoad(TOnLoad)
            Dim TOnClick As String = Texto(aFila, "calculo_onclick")
            pCalculoOnClick = If(cUtilCadena.IsNull(TOnClick), Nothing, New cCalculo_ConFuncionesComoResultados(MiCom, TOnClick, Nothing, Logico(aFila, "asincrono", False)))
            Dim TOnHover As String = Texto(aFila, "calculo_onhover")
            pCalculoOnHover = If(cUtilCadena.IsNull(TOnHover), Nothing, New cCalculo_Campo(MiCom, TOnHover))
            Dim TValidar As String = Texto(aFila, "calculo_validar")
            pCalculoValidate = If(cUtilCadena.IsNull(TValidar), Nothing, New cCalculo_ValidacionDeEtiqueta(MiCom, TValidar))
        End Sub

        ''' <summary>
        ''' The on-load calculation of this kind of element (labels rewrite their text, HTML boxes
        ''' their content, the others their look).
        ''' </summary>
        Protected Overridable Function NuevoCalculoOnLoad(ByVal aTexto As String) As Object
            Select Case pTipoElemento
                Case eTipoElementoDiseno.TEXT
                    Return New cCalculo_EtiquetaOnLoad(MiCom, aTexto)
                Case eTipoElementoDiseno.HTML
                    Return New cCalculo_ParaDefinirUnEdHTML(MiCom, aTexto)
                Case Else
                    Return New cCalculo_ElementoDiseno(MiCom, aTexto)
            End Select
        End Function

        Private Shared Function Texto2Color(ByVal aTexto As String) As Drawing.Color?
            If cUtilCadena.IsNull(aTexto) Then Return Nothing
            Try
                Return Drawing.ColorTranslator.FromHtml(aTexto.Trim)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#Region "Datos del catálogo"

        Public ReadOnly Property TipoElementoDiseno As eTipoElementoDiseno
            Get
                Return pTipoElemento
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The text shown, in the user's language. The responsive designer gives it a new one,
        ''' which Save stores.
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

        Public ReadOnly Property Subtitulo As String
            Get
                If cUtilCadena.IsNull(pSubtitulo) Then Return String.Empty
                Return MiCom.GetWord(pSubtitulo)
            End Get
        End Property

        ''' <summary>
        ''' The name of the form the element belongs to.
        ''' </summary>
        Public ReadOnly Property NombreFormulario As String
            Get
                If pFormulario Is Nothing Then Return String.Empty
                Return pFormulario.Nombre
            End Get
        End Property

        Public ReadOnly Property MiFormularioContenedor As cCatalogFormulario
            Get
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' The id of the tab that holds the element, or empty.
        ''' </summary>
        Public ReadOnly Property IdFormularioTab As String
            Get
                Dim T As cCatalogFormularioTab = MiTab
                If T Is Nothing Then Return String.Empty
                Return T.Id
            End Get
        End Property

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

        Public ReadOnly Property Height As Integer
            Get
                Return Entero(pFila, "height", 0)
            End Get
        End Property

        Public ReadOnly Property CssClass As String
            Get
                Return pCssClass
            End Get
        End Property

        ''' <summary>
        ''' The CSS class that applies now: the one the on-load calculation gave, else the
        ''' catalog's.
        ''' </summary>
        Public ReadOnly Property CssClass_Actual As String
            Get
                Dim R As Object = ResultadoOnLoad()
                If R IsNot Nothing AndAlso TypeOf R Is cCalculoResultado Then
                    Dim Css As String = CType(R, cCalculoResultado).CssClass
                    If Not cUtilCadena.IsNull(Css) Then Return Css
                End If
                Return pCssClass
            End Get
        End Property

        Public ReadOnly Property ColorElement_ As Drawing.Color?
            Get
                Return pColor
            End Get
        End Property

        Public ReadOnly Property FontInfo As cFontInfo
            Get
                Return pFontInfo
            End Get
        End Property

        Public ReadOnly Property PrimeroenLinea As Boolean
            Get
                Return pPrimeroEnLinea
            End Get
        End Property

        ''' <summary>
        ''' The help text (tooltip) of the element, as a word key.
        ''' </summary>
        Public ReadOnly Property MsjAyuda As String
            Get
                Return pMsjAyuda
            End Get
        End Property

        ''' <summary>
        ''' The question asked before a button runs (empty: no question).
        ''' </summary>
        Public ReadOnly Property Msjconfirm As String
            Get
                If cUtilCadena.IsNull(pMsjConfirm) Then Return String.Empty
                Return MiCom.GetWord(pMsjConfirm)
            End Get
        End Property

        ''' <summary>
        ''' Whether the element is shown: the catalog says so and neither an on-load calculation
        ''' nor VisibleCalculo has hidden it.
        ''' </summary>
        Public ReadOnly Property Visible_ As Boolean
            Get
                If Not pVisible Then Return False
                If pVisibleCalculo.HasValue Then Return pVisibleCalculo.Value
                Dim R As Object = ResultadoOnLoad()
                If R IsNot Nothing AndAlso TypeOf R Is cCalculoResultado Then
                    If CType(R, cCalculoResultado).Visible = 0 Then Return False
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The visibility a calculation run outside the element gave it (Nothing: none).
        ''' </summary>
        Public Property VisibleCalculo As Boolean?
            Get
                Return pVisibleCalculo
            End Get
            Set(ByVal value As Boolean?)
                pVisibleCalculo = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the element is a column of the tables that show the form's records (property
        ''' visible_en_columna, on by default).
        ''' </summary>
        Public ReadOnly Property Visible_En_columna As Boolean
            Get
                Return pVisible AndAlso pPropiedadesAvanzadas.ItemValueBool("visible_en_columna", True)
            End Get
        End Property

        ''' <summary>
        ''' The length of the image the element keeps (0: none).
        ''' </summary>
        Public ReadOnly Property DLDatos As Integer
            Get
                Return pDLDatos
            End Get
        End Property

        ''' <summary>
        ''' The HTML text of an HTML box, or the address of an iframe or report.
        ''' </summary>
        Public ReadOnly Property Html As String
            Get
                Return pHtml
            End Get
        End Property

        Public ReadOnly Property Url As String
            Get
                Return pUrl
            End Get
        End Property

        ''' <summary>
        ''' The client id of the control that shows the element, for the scripts of its
        ''' calculations.
        ''' </summary>
        Public Property AjaxJSInfoNombreControl As String
            Get
                Return pAjaxJSInfoNombreControl
            End Get
            Set(ByVal value As String)
                pAjaxJSInfoNombreControl = value
            End Set
        End Property

        Public Overrides ReadOnly Property TrazaParaDebug As String
            Get
                Return "[ED " & pId & "] " & pNombre & " (" & NombreFormulario & ")"
            End Get
        End Property

        ''' <summary>
        ''' Writes the element's image to aRuta; False when it has none.
        ''' </summary>
        Public Function ExtractFichero(ByVal aRuta As String) As Boolean
            If pDLDatos <= 0 OrElse Not IsNumeric(pId) Then Return False
            Return MiCom.BaseDatos.LeerArchivo("wf_catalogelementodiseno", "datos", "WHERE id = " & CInt(pId).ToString, CObj(aRuta))
        End Function

#End Region

#Region "Cálculos"

        Public ReadOnly Property Calculo_Onload As Object
            Get
                Return pCalculoOnLoad
            End Get
        End Property

        Public ReadOnly Property Calculo_OnClick As cCalculo_ConFuncionesComoResultados
            Get
                Return pCalculoOnClick
            End Get
        End Property

        Public ReadOnly Property Calculo_OnHover As cCalculo_Campo
            Get
                Return pCalculoOnHover
            End Get
        End Property

        Public ReadOnly Property Calculo_Validate As cCalculo_ValidacionDeEtiqueta
            Get
                Return pCalculoValidate
            End Get
        End Property

        ''' <summary>
        ''' The result of the last run of the on-load calculation, or Nothing.
        ''' </summary>
        Protected Function ResultadoOnLoad() As Object
            If pCalculoOnLoad Is Nothing Then Return Nothing
            Return CType(pCalculoOnLoad, cCalculo).Resultado
        End Function

        ''' <summary>
        ''' The process catalog of the form, when it is a process form.
        ''' </summary>
        Protected Function MiCatalogProceso() As cCatalogProceso
            If TypeOf pFormulario Is cCatalogFormulario_Proceso Then Return CType(pFormulario, cCatalogFormulario_Proceso).MiCatalogProceso
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs calculation aCalculo over the form's values; aMensaje gets its error.
        ''' </summary>
        Protected Sub EjecutarCalculo(ByVal aCalculo As cCalculo, ByRef aMensaje As String, ByVal aMomento As String)
            If aCalculo Is Nothing Then Exit Sub
            aCalculo.ActualizarResultadoCalculo(Nothing, MiCatalogProceso(), pFormulario, aMensaje, _Comunes.CDebugItem.eTipoCodigo.Calculo_OnLoad, TrazaParaDebug & " [ " & aMomento & " ]")
        End Sub

        ''' <summary>
        ''' Whether the element's on-load calculation runs asynchronously (from the browser, after
        ''' the form is shown) rather than when the form is built.
        ''' </summary>
        Public Function SoyObjetoDeCalculo_Asincrono() As Boolean
            If pCalculoOnLoad Is Nothing Then Return False
            If Not MiCom.Habilitado("CONFIG_CALCULOS_ASINCRONOS") Then Return False
            Return pPropiedadesAvanzadas.ItemValueBool("asincrono", True)
        End Function

        ''' <summary>
        ''' Runs a label's on-load calculation: its result replaces the text (Titulo) and its
        ''' visibility may hide it.
        ''' </summary>
        Public Sub Ejecuta_Calculo_OnLoad_ParaEtiqueta(ByRef Titulo As String, ByRef Visible As Boolean)
            If pCalculoOnLoad Is Nothing Then Exit Sub
            Dim Mensaje As String = String.Empty
            EjecutarCalculo(CType(pCalculoOnLoad, cCalculo), Mensaje, "On Load")
            Dim R As Object = ResultadoOnLoad()
            If R Is Nothing OrElse Not TypeOf R Is cCalculoResultado Then Exit Sub
            Dim CR As cCalculoResultado = CType(R, cCalculoResultado)
            If CR.ModificarCampo AndAlso CR.Resultado IsNot Nothing Then Titulo = CR.Resultado.ToString
            If CR.Visible >= 0 Then Visible = CR.Visible <> 0
        End Sub

        ''' <summary>
        ''' The content of an HTML box: its on-load calculation's result, else the catalog's HTML.
        ''' </summary>
        Public Function Ejecuta_Calculo_OnLoad_ParaHTML() As String
            If pCalculoOnLoad Is Nothing Then Return pHtml
            Dim Mensaje As String = String.Empty
            EjecutarCalculo(CType(pCalculoOnLoad, cCalculo), Mensaje, "On Load")
            Dim R As Object = ResultadoOnLoad()
            If R Is Nothing Then Return pHtml
            If TypeOf R Is cCalculoResultado Then
                Dim CR As cCalculoResultado = CType(R, cCalculoResultado)
                If CR.Resultado Is Nothing Then Return String.Empty
                Return CR.Resultado.ToString
            End If
            Return R.ToString
        End Function

        ''' <summary>
        ''' Runs a button's validation: False, with the message in aMensaje, when it refuses the
        ''' click.
        ''' </summary>
        Public Function Ejecuta_Calculo_Validate_ParaEtiqueta(ByRef aMensaje As String) As Boolean
            If pCalculoValidate Is Nothing Then Return True
            Dim Err As String = String.Empty
            EjecutarCalculo(pCalculoValidate, Err, "Validate")
            If Not cUtilCadena.IsNull(Err) Then aMensaje = Err : Return False
            Dim RV As Object = pCalculoValidate.ResultadoValidacion
            If RV Is Nothing Then Return True
            Dim Msj As String = If(RV.MensajeValidador, String.Empty).ToString
            If cUtilCadena.IsNull(Msj) Then Return True
            aMensaje = MiCom.GetWord(Msj)
            Return False
        End Function

        ''' <summary>
        ''' Runs a button's on-click calculation and answers it (with its actions), or Nothing when
        ''' the element has none.
        ''' </summary>
        Public Function EjecutarInterna_EtiquetaClick(ByVal aAsincrono As Boolean, ByRef aMensajeError As String) As cCalculo_ConFuncionesComoResultados
            If pCalculoOnClick Is Nothing Then Return Nothing
            EjecutarCalculo(pCalculoOnClick, aMensajeError, "On Click")
            Return pCalculoOnClick
        End Function

#End Region

    End Class

End Namespace
