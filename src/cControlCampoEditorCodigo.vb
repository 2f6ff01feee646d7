Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes


''' <summary>
''' Multi-line text box shown as disabled and unselectable. Its value is edited only in the Ace
''' pop-up that opens on click, and the result is written back to the box.
''' </summary>
Public Class cControlCampoEditorCodigo
    Inherits cControlCampoTextBox

    Private Const NO_DEFINIDO As String = ""

    Public Const aceEditorID As String = "aceEditorID"
    Public Const aceEditorLIB As String = "./JsLibs/aceEditor/ace.js"
    Public Const aceEditorLANGLIB As String = "./JsLibs/aceEditor/ext-language_tools.js"


    ''' <summary>
    ''' Implicit cast of CampoFormulario. It fails for other field types, so CreateControls checks
    ''' TipoCampo before calling this.
    ''' </summary>
    Public ReadOnly Property MyEditor As cCatalogProcesoCampo_EditorCodigo
        Get
            Dim aaux As cCatalogProcesoCampo_EditorCodigo = CampoFormulario
            Return aaux
        End Get
    End Property

    Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' Without a field, or for any type other than EditorCodigo, no text box is built and T
        ' keeps whatever it held before.
        If pCampoFormulario Is Nothing Then Exit Sub
        If Not pCampoFormulario.Tipo.TipoCampo = eTipoCampoformulario.EditorCodigo Then Exit Sub
        Dim MyDato As cDatoProcesoEditorCodigo = DatoProceso
        ' Stores the options so the read-only and required handlers can rebuild the control with
        ' the same arguments.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        Contenedor.ID = "CONT_" & NombreControlUnico

        T = New TextBox
        Contenedor.Controls.Add(T)

        Me.CharCont = Nothing
        Me.fxValidator = Nothing

        T.ID = "TXT_" & NombreControlUnico
        T.CssClass &= _PWResources.cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Me.pSoloLectura, Me.SenialarCambios)
        T.CssClass &= " PWNoSelect  PWTextBoxDisabled "
        T.ReadOnly = Not Editable
        Me.AsignarValor()


        If Posicionar Then
            Contenedor.Style.Item(cHtmlTags.CSSstyle.PortitionMode) = "absolute"
            Contenedor.Style.Item(cHtmlTags.CSSstyle.pLeft) = (Me.ControlLeft + LeftBase).ToString + cHtmlTags.CSS_Pixel
            Contenedor.Style.Item(cHtmlTags.CSSstyle.pTop) = (Me.ControlTop + TopBase).ToString + cHtmlTags.CSS_Pixel
        End If

        T.Style("cursor") = "text"

        T.TextMode = TextBoxMode.MultiLine
        If Me.ComprobarCambiosAntesDeSalir Then Me.AniadirControlDeCambios()


        ' The Ace scripts are added once per page. Only the first carries aceEditorID, so the
        ' language tools script is added only alongside it.
        If pPag.Header.FindControl(aceEditorID) Is Nothing Then
            pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(aceEditorLIB, pPag.Session.SessionID, aceEditorID))
            pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(aceEditorLANGLIB, pPag.Session.SessionID))
        End If

        ' Drops any header control keyed to this field, so a rebuild finds no leftover one.
        If Not pPag.Header.FindControl(aceEditorID & Me.NombreControlUnico) Is Nothing Then
            pPag.Header.Controls.Remove(pPag.Header.FindControl(aceEditorID & Me.NombreControlUnico))
        End If



        Dim jsSerial As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim EdtTitulo As String = Me.MiCom.GetWord(CampoFormulario.Titulo) & IIf(pSoloLectura, " [SOLO LECTURA] ", "")
        Dim EdtHelp As String = CampoFormulario.Ayuda

        If cUtilCadena.IsNotNull(EdtHelp) Then
            ' Serialize yields a quoted JS string that goes into onclick as is. On Oracle " FROM
            ' DUAL " is appended, so "SELECT 1" becomes "SELECT 1 FROM DUAL ". Empty help becomes
            ' the literal ''.
            EdtHelp = jsSerial.Serialize(EdtHelp & IIf(Me.MiCom.BaseDatos.TipoConexion = enumtipoconexion.Oracle, " FROM DUAL ", String.Empty))
        Else
            EdtHelp = "''"
        End If

        MyEditor.SetScope()

        If MiFormulario.Nombre = "catalogpro.general" Then
            'FORMULARIO DE DISEÑO!!!
            T.Attributes("data-mode") = "css"
        End If

        ' ShowAceEditor arguments in order: form name, record id, unique name, box value read at
        ' click time, editor mode, control name, title, help, read-only as lowercase true/false.
        ' &= keeps any earlier onclick code.
        T.Attributes("onclick") &= " " & "ShowAceEditor('" & MiFormulario.Nombre & "','" & MiFormulario.IdRegistroDatos & "','" & NombreControlUnico & "',$('#TXT_" & NombreControlUnico & "').val()," & Me.MyEditor.pModoEditor & ",'" & NombreControl & "'," & jsSerial.Serialize(EdtTitulo) & "," & EdtHelp & "," & pSoloLectura.ToString.ToLower & ");"
        ' Every key except Tab (9) is cancelled, so focus can move but nothing can be typed.
        T.Attributes("onkeydown") = " if (parseInt(teclaEvento(event)) != 9) return false;"

        Dim bDispChange As Boolean = False
        ' Asynchronous calculation wins. bDispChange stops the postback handler below from also
        ' firing.
        If cUtilMisc.Habilitado_CalculosAsincronos(Me.MiCom, Me.pPag) AndAlso CampoFormulario.DisparaCalculo_Asincrono() Then
            T.AutoPostBack = False
            T.Attributes("onchange") &= " " & Me.onchanche_jsCode_DispararCalculoAsincrono_
            bDispChange = True
        End If

        If CampoFormulario.ProvocaCalculo And Not bDispChange Then
            T.AutoPostBack = True
            AddHandler T.TextChanged, AddressOf EjecutaCalculo_Event
        End If
        CambiarModoVisible(EsVisible)
        DimensionarControl()
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            ' The text box takes its visibility from EsVisible, as the label does.
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If IncluirLabel Then pAuxAddControl(Ctrl, fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible))

            ' Removes the text box CreateControls put in the container. It is added back below,
            ' after the container is placed in Ctrl.
            Contenedor.Controls.Clear()
            Contenedor.ID = "CONT_" & Me.NombreControlUnico
            Contenedor.Style.Item(cHtmlTags.CSSstyle.vAlign) = "top"
            Contenedor.Style.Item(cHtmlTags.CSSstyle.whiteSP) = "nowrap"
            Contenedor.Attributes.Item(cHtmlTags.pClass) = CampoFormulario.cssClass_Modif

            pAuxAddControl(Ctrl, Contenedor)
            pAuxAddControl(Contenedor, T)

            If Not CampoFormulario Is Nothing Then CampoFormulario.AjaxJSInfoNombreControl = Me.NombreControlUnico

        Catch ex As Exception
            ' Nothing is rethrown here. ViewState exceptions are dropped, and others go to
            ' AddInfo2Exception with the control name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoLista.AddControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = NO_DEFINIDO) As Boolean
        If Not pDatoProceso Is Nothing Then
            T.Text = pDatoProceso.ToString.Trim
        ElseIf pCampoFormulario.ValorXdefecto <> NO_DEFINIDO Or Not IsNothing(pCampoFormulario.ValorXdefecto) Then
            T.Text = pCampoFormulario.ValorXdefecto
        Else
            T.Text = String.Empty
        End If

        Return True
    End Function
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = NO_DEFINIDO) As Boolean
        ' Stored untrimmed, while AsignarValor trims when loading.
        Me.pDatoProceso.ObjValor = T.Text
        Return True
    End Function
    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        Me.pModoCreacion = eModoCreacionControl.Responsive
        T.Style.Item(cHtmlTags.CSSstyle.width) = "100%"
        T.Style.Item(cHtmlTags.CSSstyle.height) = Me.ControlHeight.ToString + cHtmlTags.CSS_Pixel
    End Sub
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        T.Style.Item(cHtmlTags.CSSstyle.width) = Me.ControlWidth.ToString + cHtmlTags.CSS_Pixel
        T.Style.Item(cHtmlTags.CSSstyle.height) = Me.ControlHeight.ToString + cHtmlTags.CSS_Pixel

    End Sub
    Public Overrides Sub DimensionarControl()
        If MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
            Me.DimensionarControl_Responsive()
        Else
            DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
    End Sub
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))

        ' If OBlvalue is Nothing the comparison yields Nothing, which If treats as False, so
        ' nothing is rebuilt.
        If (MyEditor.Obligatorio_ <> OBlvalue) Then
            MyEditor.SetObligatorio_ = OBlvalue
            fAux_CambiarModoObligatorioLabel(OBlvalue.Value)
            Contenedor.Controls.Clear()
            CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If
    End Sub
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If pSoloLectura <> SLvalue Then
            ' Cleared first, so the rebuild does not add a second text box to the container.
            Contenedor.Controls.Clear()
            CreateControls(SLvalue, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If
    End Sub


End Class
