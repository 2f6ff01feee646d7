' Renders a process-diagram form field as a div that hosts a JointJS graph editor in the browser,
' and moves the diagram's serialized value between the stored process datum and a hidden input.
' CreateControls builds the container tree and adds the header scripts and styles unless the page
' header already holds them. It then fills the hidden value through AsignarValor and emits a
' creation script from pGeneraScriptDeCreacion, which embeds translated labels, scale, an
' editability flag and the workflow structure from SerializeWF. On postback ModificarDatoProceso
' copies the hidden text back into the datum. A hidden button and a second hidden input carry an
' element key to EditElement_Click, which opens a modal edit form.
Option Explicit On

Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes.cUtilCadena

Public Class cControlCampoDiagramaProceso
    Inherits cControlCampo
    ''' <summary>
    ''' Header control IDs that CreateControls looks up so that several diagram fields on one page
    ''' add each library only when the header does not already hold it.
    ''' </summary>
    Protected Const LOADSH_ID As String = "lodash"
    Protected Const BACKBONE_ID As String = "backbone"
    Protected Const JOINTJS_ID As String = "jointjs"
    Protected Const JOINTJSWF_ID As String = "jointjsWF"
    Protected Const LOADSH_JS As String = "JsLibs/lodash/3.10.1/loadsh.min.js"
    Protected Const BACKBONE_JS As String = "JsLibs/backbone/1.3.3/backbone-min.js"
    Protected Const JOINTJS_JS As String = "JsLibs/jointJs/joint.js"
    Protected Const JOINTJS_CSS As String = "JsLibs/jointJs/joint.css"
    Protected Const JOINTJSWF_JS As String = "JsLibs/jointJs/planJointWF.js"
    Protected Const JOINTJS_DOM2IMAGE As String = "JsLibs/dom2image/dom-to-image.js"
    Protected Const JOINTJS_MIND_CSSROOT As String = "css/"
    Protected Const JOINTJSWF_CSS As String = "css/diagramWF.css"
    ''' <summary>
    ''' The graph is drawn into ContenedorDiagrama; its ID also forms the jQuery data key "myGraph_"
    ''' + ID under which the creation script stores the graph.
    ''' </summary>
    Protected ContenedorDiagrama As HtmlGenericControl = New HtmlGenericControl("div")
    Protected ContenedorDiagramaAdicionaPA As HtmlGenericControl = New HtmlGenericControl("div")
    ''' <summary>
    ''' Holds the serialized diagram both ways: AsignarValor writes it before rendering, and
    ''' ModificarDatoProceso reads it after postback.
    ''' </summary>
    Protected HiddenValueDiagrama As HtmlInputHidden = New HtmlInputHidden()
    ''' <summary>
    ''' HiddenEditValue and HiddenEditButton form the edit request channel: the key of the element
    ''' to edit goes in the value, and the button's Click runs EditElement_Click.
    ''' </summary>
    Protected HiddenEditValue As HtmlInputHidden = New HtmlInputHidden()
    Protected HiddenEditButton As Button = New Button()
    Protected ContenedorScript As HtmlGenericControl = New HtmlGenericControl("div")
    Protected text As HtmlInputText = New HtmlInputText
    Protected BtnActualizarDiagrama As HtmlGenericControl = New HtmlGenericControl("span")

    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub

    Public ReadOnly Property CampoDiagrama() As cCatalogProcesoCampo_DiagramaProceso
        Get
            ' DirectCast gives Nothing when pCampoFormulario is Nothing, but throws if the field
            ' is of another catalog type.
            CampoDiagrama = DirectCast(pCampoFormulario, cCatalogProcesoCampo_DiagramaProceso)
        End Get
    End Property

    Public ReadOnly Property DatoDiagrama() As cDatoProcesoDiagramaProceso
        Get
            ' Guards the null form field before reading MiDatoProceso, so callers must handle a
            ' Nothing datum.
            DatoDiagrama = If(pCampoFormulario Is Nothing, Nothing, DirectCast(pCampoFormulario.MiDatoProceso, cDatoProcesoDiagramaProceso))
        End Get
    End Property

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        Try
            ' Controls are built before the label is added, so the label precedes the container in
            ' Ctrl.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            DimensionarControl()
            If IncluirLabel Then
                Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If

            Ctrl.Controls.Add(Contenedor)

            ' A line break is needed only in flow layout; document representation mode never gets
            ' one.
            If Not Posicionar And Me.ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.DocumentoRepresentacion Then
                fAux_SaltoLinea(Ctrl)
            End If
        Catch ex As Exception
            ' Exceptions recognised by p_Es_Excepcion_X_ViewState are swallowed silently; any
            ' other goes to AddInfo2Exception tagged with the field name.
            If Not Me.p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoDiagramaProceso.AddControls[" + Me.CampoFormulario.Nombre + "]")
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)

        If Me.pCampoFormulario Is Nothing Then Exit Sub
        ' Either guard returns before anything is cleared, so the container keeps whatever it
        ' held.
        If Me.pCampoFormulario.Tipo.TipoCampo <> eTipoCampoformulario.DiagramaProceso Then Exit Sub 'No quiere ser un diagrama
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' Clearing first lets CreateControls run again (as after a read-only change) without
        ' duplicating children.
        Me.Contenedor.Controls.Clear()
        Me.ContenedorDiagrama.Controls.Clear()

        ' With NombreControlUnico "F1" this gives CONT_F1, CONTD_F1 and data-mindGraph
        ' "myGraph_CONTD_F1", matching the key used in the creation script.
        Me.Contenedor.ID = "CONT_" + Me.NombreControlUnico
        Me.Contenedor.Attributes("class") = " PWDiagram WorkFlowProceso "

        Me.ContenedorDiagrama.ID = "CONTD_" + Me.NombreControlUnico
        Me.Contenedor.Attributes("data-mindGraph") = "myGraph_" + Me.ContenedorDiagrama.ID
        Me.Contenedor.Controls.Add(Me.ContenedorDiagramaAdicionaPA)
        Me.ContenedorDiagramaAdicionaPA.Controls.Add(Me.ContenedorDiagrama)

        ' On Internet Explorer 9 or older only a translated message is shown and the method
        ' returns before the hidden field is attached; that missing parent is how
        ' ModificarDatoProceso keeps the stored diagram.
        If cUtilMisc.EsExplorer9_O__Menor(Me.pPag) Then
            Me.ContenedorDiagrama.InnerText = Me.MiCom.GetWord("¬Componente no soportado en esta versión del navegador", Nothing)
            Me.ContenedorDiagrama.Attributes("class") = " PWTextError  center "
            Me.DimensionarControl()
            Exit Sub
        End If


        Me.HiddenValueDiagrama.ID = "WFDIAG_" + Me.NombreControlUnico
        Me.HiddenValueDiagrama.EnableViewState = True
        Me.Contenedor.Controls.Add(Me.HiddenValueDiagrama)

        Me.HiddenEditValue.ID = "WFDIAGEdtVal_" + Me.NombreControlUnico
        Me.Contenedor.Controls.Add(Me.HiddenEditValue)

        Me.HiddenEditButton.ID = "WFDIAGEdtB_" + Me.NombreControlUnico
        Me.HiddenEditButton.Style("display") = "none"
        AddHandler Me.HiddenEditButton.Click, AddressOf Me.EditElement_Click
        Me.Contenedor.Controls.Add(Me.HiddenEditButton)

        ' Filled before the script is generated so the client starts from the stored value.
        Me.AsignarValor()

        If Posicionar Then
            Me.Contenedor.Style("position") = "absolute"
            Me.Contenedor.Style("left") = (Me.ControlLeft + LeftBase).ToString + "px"
            Me.Contenedor.Style("top") = (Me.ControlTop + TopBase).ToString + "px"
        End If

        ' Each lookup uses the fixed ID passed to fAux_HeaderScript, so the library is added only
        ' once per page.
        If Me.pPag.Header.FindControl(LOADSH_ID) Is Nothing Then
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(LOADSH_JS, pPag.Session.SessionID, LOADSH_ID))
        End If
        If Me.pPag.Header.FindControl(BACKBONE_ID) Is Nothing Then
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(BACKBONE_JS, pPag.Session.SessionID, BACKBONE_ID))
        End If
        If Me.pPag.Header.FindControl(JOINTJS_ID) Is Nothing Then
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJS_JS, pPag.Session.SessionID, JOINTJS_ID))
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderLink(JOINTJS_CSS, "20181128"))
        End If
        If Me.pPag.Header.FindControl(JOINTJSWF_ID) Is Nothing Then
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJSWF_JS, pPag.Session.SessionID))
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(JOINTJS_DOM2IMAGE, pPag.Session.SessionID))
            Me.pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderLink(JOINTJSWF_CSS, "20181128"))
        End If
        ' Cleared so the container carries exactly one creation script.
        Me.ContenedorScript.Controls.Clear()
        Me.ContenedorScript.Controls.Add(cUtilMisc.fAux_Script(pGeneraScriptDeCreacion))

        Me.Contenedor.Controls.Add(Me.ContenedorScript)
        Me.CambiarModoVisible(EsVisible)
        Me.DimensionarControl()
        ' Set after DimensionarControl, so the container's final position style is relative.
        Me.Contenedor.Style("position") = "relative"

        If Me.DatoDiagrama IsNot Nothing AndAlso Me.DatoDiagrama.HayDiagrama Then
        End If

    End Sub

    ''' <summary>
    ''' Replaces BtnActualizarDiagrama with a new span styled as a button at the container's
    ''' top-left corner; its click only shows an alert, and the caller must place it in a control
    ''' tree.
    ''' </summary>
    Protected Function CrearBotonDeActualizar() As HtmlGenericControl

        Me.BtnActualizarDiagrama = New HtmlGenericControl("span")
        Me.BtnActualizarDiagrama.ID = "WFActDiagram_" + Me.NombreControlUnico
        Me.BtnActualizarDiagrama.Attributes("class") = " btn btn-default PWButton "
        Me.BtnActualizarDiagrama.Attributes("onclick") = "alert('GeneraGrafico');"
        Me.BtnActualizarDiagrama.InnerText = "Actualizar"
        Me.BtnActualizarDiagrama.Style("position") = "absolute"
        Me.BtnActualizarDiagrama.Style("left") = "0"
        Me.BtnActualizarDiagrama.Style("top") = "0"
        Return Me.BtnActualizarDiagrama
    End Function

    ''' <summary>
    ''' Builds one statement: jQuery.data(document.body, 'myGraph_&lt;div id&gt;',
    ''' jointWF_newGraph(divId, uniqueName, width, height, labels, flag, data)), storing the graph
    ''' object on the body.
    ''' </summary>
    Protected Function pGeneraScriptDeCreacion() As String
        Dim lsEscala As String = String.Empty
        Dim lsEtiquetas As String
        Dim idText As String

        ' Each label is translated by GetWord and quoted with single quotes by
        ' Str2JavascriptParametro; the leading comma is there because the object follows the scale
        ' arguments.
        lsEtiquetas = ",{lnextpath:" _
            + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Añadir siguiente", Nothing), "'") _
            + ",lsamepath:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Añadir bucle", Nothing), "'") _
            + ",lnextstop:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Añadir parada", Nothing), "'") _
            + ",ledit:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Editar texto", Nothing), "'") _
            + ",lorganize:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Reorganizar gráfico", Nothing), "'") _
            + ",ldel:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Eliminar", Nothing), "'") _
            + ",lundo:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Deshacer acción", Nothing), "'") _
            + ",lredo:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Rehacer acción", Nothing), "'") _
            + ",lnewfstitle:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Nombre fase", Nothing), "'") _
            + ",lnewrstitle:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Nombre camino", Nothing), "'") _
            + ",laceptar:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Aceptar", Nothing), "'") _
            + ",lcancelar:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Cancelar", Nothing), "'") _
            + ",lconfirmdel:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Se va a borrar el nodo ¿Está seguro?", Nothing), "'") _
            + ",lconfirmnewdest:" + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.MiCom.GetWord("¬Se va cambiar la fase de destino ¿Está seguro?", Nothing), "'") _
            + "}"

        ' Only PDF rendering fixes the size: width 600 and height 400 give ",600,400"; every other
        ' mode passes ",null,null".
        If Me.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.DocumentoPDF Then
            lsEscala = "," + Me.ControlWidth.ToString + "," + Me.ControlHeight.ToString
        Else
            lsEscala = ",null,null"
        End If

        ' The argument after the labels is "false" when Editable and "true" otherwise; the final
        ' argument is the JSON from SerializeWF or null.
        idText = "jQuery.data( document.body, 'myGraph_" + Me.ContenedorDiagrama.ID + "', jointWF_newGraph(" _
            + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.ContenedorDiagrama.ID, "'") + "," _
            + _Comunes.cUtilCadena.Str2JavascriptParametro(Me.NombreControlUnico, "'") + lsEscala + lsEtiquetas _
            & IIf(Me.Editable, ",false", ",true") _
            & "," & Me.SerializeWF() _
            & "));"

        pGeneraScriptDeCreacion = idText
    End Function

    ''' <summary>
    ''' Asks the process catalog for the graph structure of this form and field and returns its
    ''' JSON; without a catalog it returns the literal null so the generated call stays valid
    ''' JavaScript.
    ''' </summary>
    Protected Function SerializeWF() As String
        Try
            If Me.MiCatalogProceso IsNot Nothing Then
                Dim lcData As cDiagramaWFProceso
                lcData = Me.MiCatalogProceso.GeneraEstructuraParaGrafico(Me.MiFormulario.Nombre, Me.CampoFormulario.Nombre)
                Return lcData.ToJson()
            End If
            Return "null"
        Catch e As Exception
            Throw e
        End Try
    End Function

    Public ReadOnly Property MiCatalogProceso() As cCatalogProceso
        Get
            ' Nothing when the field is not a diagram field or has no catalog, which makes
            ' SerializeWF emit null.
            MiCatalogProceso = If(Me.CampoDiagrama Is Nothing, Nothing, Me.CampoDiagrama.MiCatalogProcesoParaDiagrama)
        End Get
    End Property

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean

        If Me.HiddenValueDiagrama Is Nothing Then Return False

        ' Reset first so that, when there is no datum, the field stays empty.
        Me.HiddenValueDiagrama.Value = String.Empty

        If Me.DatoDiagrama IsNot Nothing Then
            Me.HiddenValueDiagrama.Value = CStr(Me.DatoDiagrama.ObjValor)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stores the posted hidden text unchanged as the whole diagram value. Returns False only when
    ''' the hidden field does not exist; a page that never held it (an old browser) keeps the
    ''' stored diagram.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        If Me.HiddenValueDiagrama Is Nothing Then
            Return False
        End If
        If Me.HiddenValueDiagrama.Parent Is Nothing Then Return True

        Me.pDatoProceso.ObjValor = Me.HiddenValueDiagrama.Value

        Return True
    End Function

    ''' <summary>
    ''' Fixed pixel size taken from ControlWidth and ControlHeight.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        If Me.Contenedor Is Nothing Then Exit Sub
        Me.Contenedor.Style("width") = Me.ControlWidth.ToString() + "px"
        Me.Contenedor.Style("height") = Me.ControlHeight.ToString() + "px"
    End Sub

    Public Overrides Sub CambiarModoVisible(value As Boolean)
        MyBase.CambiarModoVisible(value)

        If Me.Contenedor Is Nothing Then Exit Sub

        ' Asynchronous calculation objects are hidden with CSS so the markup is still rendered;
        ' otherwise server-side Visible removes the container and the diagram div from output.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            Me.Contenedor.Style("display") = IIf(value, "inline", "none")
        Else
            Me.Contenedor.Visible = value
            Me.ContenedorDiagrama.Visible = value
        End If
    End Sub

    ''' <summary>
    ''' Required mode has no effect on this field.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(OBlvalue As Boolean?)
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)

        If Me.Contenedor Is Nothing Then Exit Sub
        ' A field forced read-only ignores requests to become editable.
        If Me.ForzarSiempreSoloLectura And SLvalue = False Then
            Exit Sub
        End If

        If Me.pCampoFormulario IsNot Nothing Then
            Me.pCampoFormulario.Sololectura_ = SLvalue
        End If
        Me.pSoloLectura = SLvalue

        ' The creation script is generated again so it reflects the current state.
        Me.ContenedorScript.Controls.Clear()
        Me.ContenedorScript.Controls.Add(cUtilMisc.fAux_Script(pGeneraScriptDeCreacion))
    End Sub

    ''' <summary>
    ''' This field contributes no script for Ajax calculation.
    ''' </summary>
    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Return String.Empty
    End Function

    Protected Sub EditElement_Click(sender As Object, e As EventArgs)
        Try

            Dim lsCd As String = Me.HiddenEditValue.Value
            Dim lsFormulario As String = String.Empty
            ' A key starting with "fs" is a phase and opens the phase edit form; any other key has
            ' "rs" removed and opens the path form; "fs12" becomes "12".
            If lsCd.StartsWith("fs") Then
                lsCd = lsCd.Replace("fs", String.Empty)
                lsFormulario = Me.CampoDiagrama.NbFormulario_Edicion_fase
            Else
                lsCd = lsCd.Replace("rs", String.Empty)
                lsFormulario = Me.CampoDiagrama.NbFormulario_Edicion_bifurcacion
            End If

            ' The modal is read-only when the field is not editable, uses an empty title and is
            ' tied to the form's current record.
            Dim libSoloLectura As Boolean = Not (Me.Editable)
            Dim libSihay2ForModalesMUestraLoMismoDeCantaGuardaElPrimero As Boolean = True
            Dim pIncluyeBotonesConSubmit As Boolean = True


            Dim Titulo As String = String.Empty

            Me.MiControlFormularioContenedor.ConstruirFormularioModal(lsFormulario, lsCd, libSoloLectura, _
                                                       libSihay2ForModalesMUestraLoMismoDeCantaGuardaElPrimero, _
                                                       Me.MiControlFormularioContenedor.ControlParaCrearFormulariosModales, _
                                                       pIncluyeBotonesConSubmit, _
                                                       Me.MiFormulario.IdRegistroDatos, Titulo)

        Catch ex As Exception
            ' Errors are logged and shown as an alert instead of propagating out of the postback.
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "EditElement_Click[" + NombreControl + "]", pPag, "Mybody")
        End Try
    End Sub
End Class
