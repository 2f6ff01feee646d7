Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _PowerWeb.cControlCampo
Imports _Comunes.cUtilCadena
Imports _Comunes.cCadena2ColorWeb
Imports _PowerWeb.cControlCampo.cOpcionAutoCompletar
Imports _Apunte.cDatoProcesoDiagrama
Imports _Apunte.cCatalogProcesoCampoOpciones

''' <summary>
''' Diagrama de proceso
''' </summary>
''' <remarks></remarks>
Public Class cControlCampoDiagrama
    Inherits cControlCampo


    Protected Const LOADSH_ID As String = "lodash"
    Protected Const BACKBONE_ID As String = "backbone"
    Protected Const JOINTJS_ID As String = "jointjs"

    Protected Const LOADSH_JS As String = "JsLibs/lodash/3.10.1/loadsh.min.js"
    Protected Const BACKBONE_JS As String = "JsLibs/backbone/1.3.3/backbone-min.js"
    Protected Const JOINTJS_JS As String = "JsLibs/jointJs/joint.js"
    Protected Const JOINTJS_CSS As String = "JsLibs/jointJs/joint.css"
    Protected Const JOINTJS_MIND_JS As String = "JsLibs/jointJs/planJointMind.js"
    Protected Const JOINTJS_DOM2IMAGE As String = "JsLibs/dom2image/dom-to-image.js"
    Protected Const JOINTJS_MIND_CSSROOT As String = "css/"
    Protected Const JOINTJS_MIND_CSS As String = JOINTJS_MIND_CSSROOT & "diagramMindMap.css"

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

    Protected ContenedorDiagrama As New HtmlControls.HtmlGenericControl("div")
    Protected ContenedorDiagramaAdicionaPA As New HtmlControls.HtmlGenericControl("div")


    Protected HiddenValueDiagrama As New HtmlControls.HtmlInputHidden
    Protected ContenedorScript As New HtmlControls.HtmlGenericControl("div")

    Protected text As New HtmlControls.HtmlInputText


    ''' <summary>
    ''' Obtiene el objeto asociado a este campo de formulario
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CampoDiagrama() As _Apunte.cCatalogProcesoCampo_Diagrama
        Get
            Return pCampoFormulario
        End Get
    End Property

    ''' <summary>
    ''' Obtiene el dato proceso asociado a este control
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DatoDiagrama() As _Apunte.cDatoProcesoDiagrama
        Get
            If pCampoFormulario Is Nothing Then Return Nothing
            Return pCampoFormulario.MiDatoProceso
        End Get
    End Property
    ''' <summary>
    ''' Añade a la página los controles del campo (incluyendo label) a un control de la interfaz de usuario
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <remarks></remarks>
    Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            Call Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            Call Me.DimensionarControl()

            If IncluirLabel = True Then
                '''''''''''''''''''''''''
                'Añadimos el label
                Ctrl.Controls.Add(Me.fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If

            Ctrl.Controls.Add(Me.Contenedor)

            ''''''''''''''''''''''''''''''''''
            'Aqui controlamos si se hace salto de linea o no
            If Posicionar = False And ModoRenderizacion <> _Apunte.cCatalogFormulario.eModoRenderizacion.Formulario Then
                fAux_SaltoLinea(Ctrl)
            End If
        Catch ex As Exception
            ' Exceptions recognised as view-state ones are swallowed without extra info.
            If p_Es_Excepcion_X_ViewState(ex) = False Then
                Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoDiagrama.AddControls[" & CampoFormulario.Nombre & "]")
            End If
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        ' Nothing is built unless a field of type Diagrama is attached.
        If pCampoFormulario Is Nothing Then Return
        If pCampoFormulario.Tipo.TipoCampo <> _Apunte.eTipoCampoformulario.Diagrama Then Return

        Call Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)


        ' The children are cleared so that calling CreateControls again does not stack duplicate
        ' containers.
        Me.Contenedor.Controls.Clear()
        ContenedorDiagrama.Controls.Clear()
        Me.Contenedor.ID = "CONT_" & Me.NombreControlUnico
        Contenedor.Attributes("class") = " PWDiagram mindmap "
        ContenedorDiagrama.ID = "CONTD_" & Me.NombreControlUnico
        ' This value must equal the jQuery.data key built in pGeneraScriptDeCreacion ("myGraph_"
        ' plus the diagram div ID). Client code finds the graph object through it.
        Contenedor.Attributes("data-mindGraph") = "myGraph_" & ContenedorDiagrama.ID

        Me.Contenedor.Controls.Add(ContenedorDiagramaAdicionaPA)
        ContenedorDiagramaAdicionaPA.Controls.Add(ContenedorDiagrama)


        ' On IE9 or older only the error text is rendered. No hidden field, script or libraries
        ' are added.
        If cUtilMisc.EsExplorer9_O__Menor(pPag) = True Then
            ContenedorDiagrama.InnerText = MiCom.GetWord("¬Componente no soportado en esta versión del navegador")
            ContenedorDiagrama.Attributes("class") = " PWTextError  center "
            DimensionarControl()
        Else

            HiddenValueDiagrama.ID = "DIAG_" & Me.NombreControlUnico
            HiddenValueDiagrama.EnableViewState = True
            Me.Contenedor.Controls.Add(HiddenValueDiagrama)

            ' This must run after the hidden field gets its ID and before the script is generated,
            ' because the script reads the field by ID.
            AsignarValor()

            ''''''''''''''''''''''''''''''
            'Si hay que posicionarlo añadimos posicion
            If Posicionar = True Then
                Me.Contenedor.Style.Item("position") = "absolute"
                Me.Contenedor.Style.Item("left") = (ControlLeft + LeftBase).ToString & "px"
                Me.Contenedor.Style.Item("top") = (ControlTop + TopBase).ToString & "px"
            End If
            ''''''''''''''''''''''''''''''''
            'Introducimos la libreria lodash watcher si no existe
            If Me.pPag.Header.FindControl(LOADSH_ID) Is Nothing Then
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(LOADSH_JS, Me.pPag.Session.SessionID, LOADSH_ID))

            End If

            If Me.pPag.Header.FindControl(BACKBONE_ID) Is Nothing Then
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(BACKBONE_JS, Me.pPag.Session.SessionID, BACKBONE_ID))

            End If

            ' The mind-map script, dom-to-image and the CSS links have no IDs of their own. They
            ' are added only together with JointJS, so they appear once per page.
            If Me.pPag.Header.FindControl(JOINTJS_ID) Is Nothing Then
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJS_JS, Me.pPag.Session.SessionID, JOINTJS_ID))
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJS_MIND_JS, Me.pPag.Session.SessionID))
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJS_DOM2IMAGE, Me.pPag.Session.SessionID))


                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderLink(JOINTJS_CSS, "20181128"))
                Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderLink(JOINTJS_MIND_CSS, "20181128"))

                Dim css As String

                Dim miLista As List(Of String) = CampoDiagrama.CssFiles

                For Each css In miLista
                    ' ".css" is appended only when the trimmed, lower-cased name does not already
                    ' end with it. For example "tema" becomes "css/tema.css", and "Tema.CSS" is
                    ' kept as "css/Tema.CSS".
                    css = JOINTJS_MIND_CSSROOT & css & IIf(css.ToLower.Trim.EndsWith(".css"), String.Empty, ".css")
                    Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderLink(css, "20181128"))
                Next

            End If

            ContenedorScript.Controls.Clear()
            ContenedorScript.Controls.Add(cUtilMisc.fAux_Script(pGeneraScriptDeCreacion))
            Me.Contenedor.Controls.Add(ContenedorScript)

            '''''''''''''''''''''''''''''''''''''''
            'Hace el campo visible
            Me.CambiarModoVisible(EsVisible)

            Me.DimensionarControl()

        End If


    End Sub

    Protected Function pGeneraScriptDeCreacion() As String
        Dim MiTxt As String = String.Empty

        Dim TPL_Scoop As String = ",{lnew:" & Str2JavascriptParametro(MiCom.GetWord("¬Añadir siguiente")) & ",lnext:" & Str2JavascriptParametro(MiCom.GetWord("¬Añadir contiguo")) & ",ledit:" & Str2JavascriptParametro(MiCom.GetWord("¬Editar texto")) & ",lorganize:" & Str2JavascriptParametro(MiCom.GetWord("¬Reorganizar mapa")) & ",ldel:" & Str2JavascriptParametro(MiCom.GetWord("¬Eliminar")) & ",lundo:" & Str2JavascriptParametro(MiCom.GetWord("¬Deshacer acción")) & ",lredo:" & Str2JavascriptParametro(MiCom.GetWord("¬Rehacer acción")) & ",lctopic:" & Str2JavascriptParametro(MiCom.GetWord(CampoDiagrama.TemaCentral_X_Defecto)) & ",lmtopic:" & Str2JavascriptParametro(MiCom.GetWord(CampoDiagrama.TemaPrincipal_X_Defecto)) & ",lsubtopic:" & Str2JavascriptParametro(MiCom.GetWord(CampoDiagrama.Tema_X_Defecto)) & ",ldownload:" & Str2JavascriptParametro(MiCom.GetWord("¬Descargar")) & "}"

        Dim TPL_Size As String
        Dim TPL_Create As String
        ' In Formulario mode the client works out the size from the window or div. Otherwise the
        ' pixel width and height are passed.
        If Me.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Formulario Then
            'It will calculate the most desired size based on Window or Div size
            TPL_Size = ",null,null"
        Else
            TPL_Size = "," & ControlWidth.ToString & "," & ControlHeight.ToString
        End If

        ' Example for unique name X in Formulario mode: the key is myGraph_CONTD_X and the
        ' arguments are CONTD_X, DIAG_X, null, null, the label object, then false when Editable or
        ' true when not.
        TPL_Create = "jQuery.data( document.body, '" & "myGraph_" & ContenedorDiagrama.ID & "', joint_newGraph(" & Str2JavascriptParametro(ContenedorDiagrama.ID) & "," & Str2JavascriptParametro(HiddenValueDiagrama.ID) & TPL_Size & TPL_Scoop & IIf(Editable, ",false", ",true") & "));"

        MiTxt = TPL_Create

        Return MiTxt
    End Function

    ''' <summary>
    ''' Asigna valor almacenado en el dato proceso al control de la pagina
    ''' </summary>
    ''' <param name="Mensaje">En caso de devolver false, mensaje de la excepcion al hacerlo</param>
    ''' <returns>true si no ha habido problemas, false si ha habido problemas</returns>
    ''' <remarks></remarks>
    Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        If HiddenValueDiagrama Is Nothing Then Return False

        ' The field is cleared first so a field with no stored diagram renders empty instead of
        ' keeping an earlier value.
        HiddenValueDiagrama.Value = String.Empty

        If DatoDiagrama IsNot Nothing Then
            If DatoDiagrama.Diagrama IsNot Nothing Then
                HiddenValueDiagrama.Value = DatoDiagrama.Diagrama.Datos
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Modifica el dato proceso asociado con el valor que tenga asignado el control actualmente
    ''' </summary>
    ''' <param name="Mensaje">En caso de devolver false, mensaje de la excepcion al hacerlo</param>
    ''' <returns>true si no ha habido problemas, false si ha habido problemas</returns>
    ''' <remarks></remarks>
    Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean

        If HiddenValueDiagrama Is Nothing Then Return False

        Dim Val As String = HiddenValueDiagrama.Value
        ' An empty hidden value clears the stored object and writes nothing to the diagram store.
        If IsNull(Val) = True Then
            pDatoProceso.ObjValor = Nothing
            Return True
        End If

        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim objDato As Object

        ' Malformed JSON throws here, before any diagram is created or written. The exception is
        ' not caught in this method.
        objDato = jss.DeserializeObject(Val)

        If DatoDiagrama Is Nothing Then Return False

        ' If no diagram is linked yet, a new mind-map diagram with a default title is attached
        ' before the data is assigned.
        If DatoDiagrama.Diagrama Is Nothing Then
            Dim nDiag As _Apunte.cDiagrama
            nDiag = New _Apunte.cDiagrama(MiCom)
            nDiag.Tipo = _Apunte.cDiagrama.eTipoDiagrama.Mapa
            nDiag.Titulo = "¬Sin Titulo"
            DatoDiagrama.ObjValor = nDiag
        End If

        DatoDiagrama.Diagrama.Datos = Val

        ' A diagram without an Id is inserted and one with an Id is updated, so every successful
        ' call writes to the store.
        If IsNull(DatoDiagrama.Diagrama.Id) = True Then
            DatoDiagrama.Diagrama.Insert()
        Else
            DatoDiagrama.Diagrama.Update()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Funcion que dimensiona el control, cuando el tamaño se hace en modo absoluto (píxeles)
    ''' </summary>
    ''' <remarks></remarks>
    Overrides Sub DimensionarControl_ProporcionesAbsolutas()

        If Contenedor Is Nothing Then Return

        Contenedor.Style("width") = ControlWidth.ToString & "px"
        Contenedor.Style("height") = ControlHeight.ToString & "px"

    End Sub

    ''' <summary>
    ''' Cambiar el modo de la variable de visibilidad (se asocia a un control)
    ''' </summary>
    ''' <param name="value">Es el valor lógico de Visible, false = No visible true = Visible</param>
    ''' <remarks></remarks>
    Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)

        If Contenedor Is Nothing Then Return

        ' In asynchronous calculation mode only the CSS display is toggled, so the element is
        ' still rendered. Setting Visible to False would drop it from the output.
        If SoyObjetoDeCalculo_Asincrono = True Then
            ' No ponemos el DISPLAY INLINE SI NO LO TIENE!!!!
            Contenedor.Style("display") = IIf(value, "inline", "none")
        Else
            Contenedor.Visible = value
            ContenedorDiagrama.Visible = value
        End If
    End Sub


    ''' <summary>
    ''' Cambiar el modo de la variable de Obligatoriedad (se asocia a un control)
    ''' </summary>
    ''' <param name="OBlvalue">Es el valor lógico de obligatoriedad</param>
    ''' <remarks></remarks>
    Overloads Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)

    End Sub

    ''' <summary>
    ''' Cambiar el modo de la variable de solo lectura (se asocia a un control)
    ''' </summary>
    ''' <param name="SLvalue">Es el valor lógico de sololectura</param>
    ''' <remarks></remarks>
    Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Contenedor Is Nothing Then Return
        ' A field forced to read-only can never be made editable.
        If ForzarSiempreSoloLectura = True And SLvalue = False Then Return
        If pCampoFormulario IsNot Nothing Then
            pCampoFormulario.Sololectura_ = SLvalue
        End If
        pSoloLectura = SLvalue
        ' The creation script is replaced, not appended, so repeated mode changes leave a single
        ' creation call.
        ContenedorScript.Controls.Clear()
        ContenedorScript.Controls.Add(cUtilMisc.fAux_Script(pGeneraScriptDeCreacion))
    End Sub

    ''' <summary>
    ''' Funcion que calcula el JS necesario para asignar el valor a los controles cuando lo calcula el proceso en Servidor
    ''' via AJAX
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Dim MiRes As String = String.Empty


        Return MiRes
    End Function


End Class
