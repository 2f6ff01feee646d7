Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Imports _Apunte
Imports _Comunes


''' <summary>
''' Esta clase puede contener a un control de inputs, y a su vez, se incluirá en otro tipo de controles que son
''' los controles de formulario, que a su vez serán incluidos en el cat'alogo agenda que corresponda.
''' Si el control puede contener iconos, el control de formulario los clonará para cada elemento del inputs
''' </summary>
''' <remarks></remarks>
Public Class cControlElementoFormulario


#Region "Variables y propiedades"
    ''' <summary>
    ''' Indica que cuando cree el control lo hago por los valores por defecto, inicializando sus propiedades en el grid que corresponda, si lo hay
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Enum eModoCreacionControl
        ''' <summary>
        ''' Only the first two members have explicit values. Edicion_de_Reglas is 3 and Responsive
        ''' is 4 implicitly, so inserting a member before them shifts their values.
        ''' </summary>
        Formulario_ProporcionesAbsolutas = 1 'Controles con posicionamiento absoluto
        Grid = 2
        Edicion_de_Reglas
        Responsive
    End Enum


    Private pNombreControl As String = String.Empty
    Protected pCampoContenedor As cControlCampo = Nothing 'Este cControlElementoFormulario puede estar anclado a un cControlCampo, el cuals erá el contenedor
    Protected pPrefijocontenedorAjax As String = ""
    Protected pControlFormularioContenedor As cControlFormulario = Nothing
    Protected Friend pPag As Page
    Protected Friend pVisible As Boolean = True 'El modo visible es una palabra reservada
    Protected Friend pSoloLectura As Boolean = False
    Protected Friend pPosicionar As Boolean = True
    Protected Friend pIncluirLabel As Boolean = True
    Protected Friend pTopBase As Integer = 0
    Protected Friend pLeftBase As Integer = 0
    Protected Friend IdTab As String = String.Empty
    ''' <summary>
    ''' Absolute layout is the starting mode. Each AddControls_Para* method sets its own mode before
    ''' calling AddControls_Generico.
    ''' </summary>
    Protected pModoCreacion As eModoCreacionControl = eModoCreacionControl.Formulario_ProporcionesAbsolutas
#End Region

#Region "Tags de identificación"
    Public MyResponsiveCell As System.Web.UI.HtmlControls.HtmlControl = Nothing
#End Region

    ''' <summary>
    ''' The page kept here is later used by MiAlert and GetPhysycalPath, which read from it without
    ''' checking for Nothing.
    ''' </summary>
    Public Sub New(ByRef Pag As Page)
        pPag = Pag
    End Sub

    'Tag para el control superior
    Public Overridable ReadOnly Property __Nombre() As String
        Get
            Dim aResult As String = String.Empty

            Return aResult
        End Get
    End Property

    Public Overridable ReadOnly Property __NombreFormularioContenedor() As String
        Get
            Dim aResult As String = String.Empty
            Return aResult
        End Get
    End Property

    Public Overridable ReadOnly Property NombreControlUnico() As String
        Get
            ' The form's name, the field's unique name and this name are joined with "__". For
            ' example, form "F1", field "C1" and name "N" give "F1__C1__N". With no containers the
            ' result is just pNombreControl, which may be empty.
            Dim aResult As String = ""

            If Not pControlFormularioContenedor Is Nothing Then
                aResult &= pControlFormularioContenedor.NombreControl & "__"
            End If

            'Como puede haber varios elementos en un mismo control, introduzco este nombre anidado para que siempre sean únicos
            If Not pCampoContenedor Is Nothing Then
                ' No separator is added when the field's unique name is empty, so the result never
                ' has a doubled "__" from an empty field name.
                aResult &= pCampoContenedor.NombreControlUnico & IIf(pCampoContenedor.NombreControlUnico = "", "", "__")
            End If

            aResult &= pNombreControl

            aResult = aResult
            Return aResult
        End Get
    End Property


    ''' <summary>
    ''' This is Nothing until a containing form control is assigned. Callers such as Ancho_Boton
    ''' fall back to defaults in that case.
    ''' </summary>
    Public Overridable ReadOnly Property MiCom As cComunArea
        Get
            If pControlFormularioContenedor Is Nothing Then
                Return Nothing
            Else
                Return pControlFormularioContenedor.MiCom
            End If
        End Get
    End Property

#Region "Propiedades de TamaÑo y posición"

    Protected Const Def_ANCHO_BOTON As Integer = 20

    Public ReadOnly Property Ancho_Boton() As Integer
        Get
            If Not MiCom Is Nothing Then
                ' The configured width is read as a Double and converted with CInt, which rounds
                ' halves to even. For example, 20.5 gives 20. When there is no MiCom, the default
                ' of 20 is used.
                Return CInt(MiCom.Get_ConfigValue2DoubleValue("CONFIG_SIZECONVERSION_ANCHOBOTON", Def_ANCHO_BOTON))
            Else
                Return Def_ANCHO_BOTON
            End If
        End Get
    End Property

#End Region

    Public Overridable Function fAux_CrearLabel(ByVal Posicionar As Boolean, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True, Optional ByVal TextoAdicional As String = "") As System.Web.UI.WebControls.Label
        Return Nothing
    End Function

    Public Overridable Property PrefijoControlAjax() As String
        Get
            Return pPrefijocontenedorAjax
        End Get
        Set(ByVal value As String)
            pPrefijocontenedorAjax = value
        End Set

    End Property

    Public Overridable Property CampoContenedor() As cControlCampo
        Get
            Return pCampoContenedor
        End Get
        Set(ByVal value As cControlCampo)
            pCampoContenedor = value
        End Set
    End Property

    'Siempre tendré un formulario contenedor
    Public Overridable ReadOnly Property MiFormulario() As cCatalogFormulario
        Get
            ' This is Nothing until MiControlFormularioContenedor is set.
            If pControlFormularioContenedor Is Nothing Then
                Return Nothing
            Else
                Return pControlFormularioContenedor.pFormulario
            End If
        End Get
    End Property


    Public Overridable Property MiControlFormularioContenedor() As cControlFormulario
        Get
            Return pControlFormularioContenedor
        End Get
        Set(ByVal value As cControlFormulario)
            pControlFormularioContenedor = value
        End Set
    End Property

    Public Overridable Property NombreControl() As String
        Get
            Return pNombreControl
        End Get
        Set(ByVal value As String)
            pNombreControl = value
        End Set
    End Property

    Public ReadOnly Property NombreControlcontenedor() As String
        Get
            ' With no containing field this returns an empty string, not Nothing.
            If pCampoContenedor Is Nothing Then
                Return ""
            Else
                Return pCampoContenedor.NombreControlUnico
            End If
        End Get
    End Property

#Region "Propiedades para aceptar cambios"


    Public Overridable ReadOnly Property Ref2HiddenControlTouch() As System.Web.UI.WebControls.HiddenField
        Get
            If Not MiControlFormularioContenedor Is Nothing Then
                Return MiControlFormularioContenedor.Ref2HiddenControlTouch
            End If
            Return Nothing
        End Get
    End Property

    'Propiedad que indica si debe de comprobar si el campo ha sido modificado antes de salir, para avisar al usuario.
    Public Overridable ReadOnly Property ComprobarCambiosAntesDeSalir() As Boolean
        Get
            ' check_if_changed counts as True when it is absent. The check is turned off only when
            ' a form exists and the flag is False. Otherwise the result depends on whether a
            ' hidden touch field exists, so with no container it is False.
            If Not MiFormulario Is Nothing AndAlso Not MiFormulario.PropiedadesAvanzadas.ItemValueBool("check_if_changed", True) Then
                Return False
            Else
                Return Not (Nothing Is Ref2HiddenControlTouch)
            End If
        End Get
    End Property

    Public Overridable Sub AniadirControlDeCambios()

    End Sub
#End Region

    ''' <summary>
    ''' Crea los controles en modo Grid
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="SoloLectura"></param>
    ''' <remarks></remarks>
    Public Overridable Sub AddControls_ParaGrid(ByRef Ctrl As Control, ByVal SoloLectura As Boolean)
        ' The mode is set before creation so AddControls_Generico can read it. Sizing runs only
        ' after the controls exist. Grid mode never positions controls and never adds a label.
        pModoCreacion = eModoCreacionControl.Grid
        AddControls_Generico(Ctrl, SoloLectura, False, False)
        DimensionarControl_ParaGrid()
    End Sub
    ''' <summary>
    ''' Crea los controles en modo responsive
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="SoloLectura"></param>
    ''' <remarks></remarks>
    Public Overridable Sub AddControls_ParaResponsive(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        pModoCreacion = eModoCreacionControl.Responsive
        ' Responsive creation never positions controls, and TopBase and LeftBase stay at 0.
        AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, , , EsVisible)
        DimensionarControl_Responsive()
    End Sub


    ''' <summary>
    ''' Crea los controles en modo Mapas de controles normales
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <remarks></remarks>
    Public Overridable Sub AddControls_ParaProporcionesAbsolutas(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        pModoCreacion = eModoCreacionControl.Formulario_ProporcionesAbsolutas
        AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        DimensionarControl_ProporcionesAbsolutas()
    End Sub



    ''' <summary>
    ''' The base version does nothing. Each kind of element provides its own creation.
    ''' </summary>
    Public Overridable Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        'En función del control de formulario contenedor, sabré si se va a renderizar como propio grid
        'o como el de un componente

    End Sub

    Public Overridable Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

    End Sub

    Public Overridable Sub RefreshControls(ByVal RecargarDatos As Boolean)

    End Sub

    'Dimensions
    Public Overridable ReadOnly Property ControlWidth() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property ControlHeight() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property ControlTop() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property ControlLeft() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property MaxTop() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property MaxLeft() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property Ncol() As _Apunte.cNcol
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property primeroenlinea() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overridable Sub MiAlert(ByVal Texto As String, ByVal Tipo As cApunteGen.eTiposDeAlert)
        cUtilMisc.sMensajeAlert(Texto, String.Empty, Tipo, pPag, "MyBody")
    End Sub

    Public Overridable Sub CambiarModoVisible(ByVal value As Boolean)
        pVisible = value
        ' The display style changes only when a responsive cell exists. Without one, only pVisible
        ' is updated.
        If Not Me.MyResponsiveCell Is Nothing Then
            Me.MyResponsiveCell.Style("display") = IIf(value, "inline", "none")

        End If
    End Sub



    Public Overridable Sub GuardaUltimasOpciones(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        ' All six options are overwritten together, so any argument left out resets its field to
        ' the default, for example visibility back to True.
        pSoloLectura = SoloLectura
        pPosicionar = Posicionar
        pIncluirLabel = IncluirLabel
        pTopBase = TopBase
        pLeftBase = LeftBase
        pVisible = EsVisible

    End Sub

    Protected Overridable Function p_Es_Excepcion_X_ViewState(ByVal Ex As Exception) As Boolean

        ' This is True only for an HttpException with this exact ErrorCode. Every other exception
        ' gives False.
        If TypeOf Ex Is System.Web.HttpException Then
            Return DirectCast(Ex, System.Web.HttpException).ErrorCode = &H80004005
        Else
            Return False
        End If

    End Function


    Protected Overridable ReadOnly Property CSSContenedor() As String
        Get
            Return ""
        End Get
    End Property

    Protected Friend Overridable Function GetPhysycalPath() As String
        ' pPag must be set. MiCom may be Nothing here.
        Return cUtilMisc.GetPhysycalTmpPath(MiCom, pPag.Request.PhysicalApplicationPath)
    End Function


    ''' <summary>
    '''Este método lo lanza la clase propia, y es el que calcula los tamaños 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub DimensionarControl()

    End Sub

    Public Overridable Sub DimensionarControl_Responsive()

    End Sub


    Public Overridable Sub DimensionarControl_ProporcionesAbsolutas()

    End Sub

    Public Overridable Sub DimensionarControl_ParaGrid()

    End Sub

    Public ReadOnly Property ModoRenderizacion() As _Apunte.cCatalogFormulario.eModoRenderizacion
        Get
            If Not MiFormulario Is Nothing Then
                Return MiFormulario.Modorenderizacion
            Else
                ' With no form this falls back to 0.
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Función que obtiene el JS para enviar el valor del control como parámetro de entrada o salida de Ajax
    ''' del control 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ControlCalculo_JsParaAjax() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Función que obtiene dependiendo del idioma, si lo hay, el icono del título y selecciona el literal sin icono
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetIcono(ByVal Titulo As String) As HtmlImage
        Dim aId_ico As String = String.Empty
        Dim aTitulo As String = Titulo
        Dim aUrl As String
        Dim aImg As HtmlImage

        ' Titulo is trimmed before it is split. The icon id comes back in aId_ico.
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo.Trim, aId_ico, aTitulo)


        'Si detecto icono
        If cUtilCadena.IsNull(aId_ico) = False Then
            '####### Forma correcta de obtener el control que necesito ########
            aImg = New HtmlImage
            aImg.Attributes("class") = " PWicono PWicono_usuario "
            ' The ID includes NombreControlUnico so that each element's image has its own ID on
            ' the page.
            aImg.ID = "LinkButton_Ico" & NombreControlUnico

            aUrl = cAppIco.UrlIcoXId_html(aId_ico, MiCom)

            ' An icon id that resolves to no URL gives Nothing, the same result as having no icon.
            If cUtilCadena.IsNull(aUrl) = False Then
                aImg.Attributes("src") = aUrl
                Return aImg
            End If
        End If

        Return Nothing
    End Function
End Class
