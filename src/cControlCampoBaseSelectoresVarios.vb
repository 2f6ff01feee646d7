' Renders a form field that shows a chosen value in a read-only text box, with buttons to open a
' selector and to clear the value, all inside one container. CreateControls builds a hidden field,
' the text box and a span of buttons, and stores its options so that the mode-change methods can
' rebuild with the same layout. The delete button clears the value and may trigger the field's
' calculation. A hidden button handles the return from the selector: it pops this control's iframe
' name off a modal stack kept in a page hidden field, then assigns the value found in session
' under the key from StrVariableDeIntercambio.
Imports _Comunes
Imports _Comunes.cLang
Imports _Apunte
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class cControlCampoBaseSelectoresVarios
    Inherits cControlCampo

#Region "Variables"

    Protected T As TextBox
    Protected BtOpen As ImageButton
    Protected BtDel As ImageButton
    Protected BtAUX As Button
    Protected IFrame As HtmlControls.HtmlGenericControl

    Protected HiddIDElemento As HiddenField
    Protected SpanBtn As New HtmlControls.HtmlGenericControl("span")

#End Region

    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' The base version gives no particular key; overriding classes supply the session key that
    ''' ContraerPantallaModal reads the selected value from.
    ''' </summary>
    Protected Overridable Function StrVariableDeIntercambio() As String
        Dim AUX As String = ""
        Return AUX
    End Function

    ''' <summary>
    ''' Builds the controls, then adds the optional label and the container to Ctrl. When layout is
    ''' not absolute and rendering mode is not normal, a line break follows. Exceptions that
    ''' p_Es_Excepcion_X_ViewState recognises are ignored; others get context added through
    ''' AddInfo2Exception.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True) 'Optional de momento, hasta que no se actualizen los objetos/paginas que llaman y puedan operar con el
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If IncluirLabel Then
                Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If
            Ctrl.Controls.Add(Contenedor)

            If Not Posicionar And Me.ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.normal Then
                fAux_SaltoLinea(Ctrl)
            End If
        Catch ex As Exception
            If Not (p_Es_Excepcion_X_ViewState(ex)) Then
                AddInfo2Exception(Me, ex, "cControlCampoBaseSelectoresVarios.AddControls[" & Me.NombreControl & "]")
            End If
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)

        ' Stored first so that CambiarModoSoloLectura and CambiarModoObligatorio can call
        ' CreateControls again with the same position and visibility.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' Rebuilding reuses the same container, so old children are removed to avoid duplicates.
        Me.Contenedor.Controls.Clear()

        Contenedor.Style("white-space") = "nowrap"
        Contenedor.Style("vertical-align") = "top"

        Contenedor.Attributes("class") = Me.CampoFormulario.cssClass_Modif

        ' A fresh span on each build, so buttons from an earlier build are not carried over.
        SpanBtn = New HtmlControls.HtmlGenericControl("span")


        '----TEXTBOX
        Me.T = New TextBox()
        T.ID = "TXT_" & Me.NombreControlUnico
        ' The class reflects the obligatory, error, non-editable and change-marking states, which
        ' is why mode changes rebuild the controls.
        T.CssClass = " PWControlSelector_Text " & _PWResources.cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, SenialarCambios)
        ' The user never types here; the text changes only through the selector and delete
        ' buttons.
        T.ReadOnly = True
        T.TextMode = TextBoxMode.SingleLine

        '----Botones
        If Me.Editable Then

            ' The three buttons are created and added to the span only when the field is editable.
            BtOpen = New ImageButton
            BtOpen.ID = "IMGBTOPENDIALOG_" & Me.NombreControlUnico
            faux_set_tooltip(pPag, BtOpen, MiCom.GetWord("¬Seleccionar", Nothing), cUtilMisc.TooltipPosition.top, "")
            BtOpen.ImageUrl = cAppIco.UrlIcoXNombre("campo_buscar.gif", MiCom)
            BtOpen.Style("cursor") = "pointer"

            BtDel = New ImageButton
            BtDel.ID = "IMGBTBORRAR_" & Me.NombreControlUnico
            faux_set_tooltip(pPag, BtDel, MiCom.GetWord("¬Eliminar", Nothing), cUtilMisc.TooltipPosition.top, "")
            BtDel.ImageUrl = cAppIco.UrlIcoXNombre("campo_limpiar.gif", MiCom)
            BtDel.Style("cursor") = "pointer"
            ' Shows the waiting screen on the client before the postback that runs
            ' DeleteElementoSeleccionado.
            BtDel.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler BtDel.Click, AddressOf DeleteElementoSeleccionado

            BtAUX = New Button
            BtAUX.ID = "IMGBTAUX_" & Me.NombreControlUnico
            ' Not visible, so it only posts back when clicked from script; on the server it runs
            ' ContraerPantallaModal.
            BtAUX.Style("display") = "none"
            AddHandler BtAUX.Click, AddressOf ContraerPantallaModal  '------Evento de la pagina llamada------

        End If

        Me.HiddIDElemento = New HiddenField
        Me.HiddIDElemento.ID = "HIDDCONTRATO_" & Me.NombreControlUnico
        Me.AsignarValor("")

        '----Los añadimos
        Contenedor.Controls.Add(HiddIDElemento)
        Contenedor.Controls.Add(T)

        '----Span desde el que se pintan los botones
        SpanBtn.Attributes("class") = " input-group-addon  PWControlSelector_Btns "
        Contenedor.Controls.Add(SpanBtn)


        If Me.Editable Then
            SpanBtn.Controls.Add(BtOpen)
            SpanBtn.Controls.Add(BtDel)
            SpanBtn.Controls.Add(BtAUX)
        End If

        '----
        If Posicionar Then
            ' Example: ControlLeft 100 with LeftBase 20 gives left "120px"; top is built the same
            ' way.
            Contenedor.Style("position") = "absolute"
            Contenedor.Style("left") = CStr(ControlLeft + LeftBase) & "px"
            Contenedor.Style("top") = CStr(ControlTop + TopBase) & "px"
        End If

        AddPlaceHolder(T)
        CambiarModoVisible(EsVisible)

    End Sub

    Public Overrides Sub DimensionarControl()
        If EsExplorer7_O_Menor(pPag) Then
            ' Older Internet Explorer: the text box is narrowed by two button widths when
            ' editable. Example: ControlWidth 200, Ancho_Boton 20 gives w 160 and a 40px span;
            ' when not editable w is 200 and the span gets 0px.
            Dim w As Integer = IIf(Editable, ControlWidth - Me.Ancho_Boton * 2, ControlWidth)
            T.Style("width") = w & "px"
            Contenedor.Style("width") = ControlWidth & "px"
            SpanBtn.Style("width") = (ControlWidth - w) & "px" 'Dejamos el contenedor de los botones ajustado al contenido.
        Else
            Contenedor.Style("width") = ControlWidth & "px"
        End If
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        ' In responsive layout only the text box and container are sized; the button span keeps
        ' its natural width.
        T.Style("width") = "100%"
        Contenedor.Style("width") = "100%"
    End Sub

    Public Overrides ReadOnly Property Vacio As Boolean
        Get
            Dim b As Boolean
            ' Empty only for Nothing or DBNull; any other object, including an empty string,
            ' counts as filled.
            If pDatoProceso.ObjValor Is Nothing Or pDatoProceso.ObjValor Is System.DBNull.Value Then
                b = True
            Else
                b = False
            End If

            Return b
        End Get
    End Property

#Region "BotonSeleccionar"

    Protected Overridable Sub DeleteElementoSeleccionado(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try

            ' Clears the stored id, the shown text and the process value, recalculates when the
            ' field triggers calculation, then marks the field as touched. Any error is logged and
            ' shown as an alert.
            Me.HiddIDElemento.Value = ""
            Me.T.Text = ""
            pDatoProceso.ObjValor = Nothing
            If Me.CampoFormulario.ProvocaCalculo Then
                Me.EjecutaCalculo_()
            End If
            Me.Tocado()

        Catch ex As Exception
            LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectoresVarios.DeleteElementoSeleccionado[" & Me.NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    Protected Overridable Sub ContraerPantallaModal(ByVal sender As Object, ByVal e As EventArgs)
        ' The hidden field holds a stack of open modal names as text. The top entry is removed
        ' only if it is this control's iframe, so other open modals stay on the stack.
        Dim HiddenCampo As HtmlControls.HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")  'Hidden_label 
        Dim Stack As New cStringStack(HiddenCampo.Value)
        If Stack.Peek().Value = Me.NombreIframe Then
            Stack.Pop()
            HiddenCampo.Value = Stack.ToString
        End If

        ' The session value is passed as the selection; the calculation then runs as after a
        ' delete.
        Me.AsignarValorSeleccionado(pPag.Session(Me.StrVariableDeIntercambio), "")
        '---------
        If Me.CampoFormulario.ProvocaCalculo Then
            Me.EjecutaCalculo_()
        End If

    End Sub

    Public Overridable Function AsignarValorSeleccionado(ByVal Obj As Object, Optional ByRef Mensaje As String = "") As Boolean
        '----
        Me.pDatoProceso.ObjValor = Obj
        Return Me.AsignarValor("")
    End Function
#End Region

    Protected Overridable ReadOnly Property NombreIframe As String
        Get
            Return "IFRAMESELECTOR_" & NombreControlUnico
        End Get
    End Property

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)

        MyBase.CambiarModoVisible(value)
        ' The base class is updated first; the guard covers calls made before CreateControls has
        ' built the container.
        If Me.Contenedor Is Nothing Then
            Exit Sub
        End If


        Me.Contenedor.Visible = value
        Me.pVisible = value

    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLValue As Boolean)

        If Me.Contenedor Is Nothing Then
            Exit Sub
        End If

        ' With ForzarSiempreSoloLectura set, requests to leave read-only are ignored, while
        ' switching to read-only still goes ahead.
        If Me.ForzarSiempreSoloLectura = True And Not SLValue Then    'Siempre estara en Solo lectura.
            Exit Sub
        End If
        If Not pCampoFormulario Is Nothing Then
            pCampoFormulario.Sololectura_ = SLValue
        End If

        ' Rebuilds only when the mode actually changes.
        If Me.pSoloLectura <> SLValue Then 'Para no recrear si no es necesario
            Me.Contenedor.Controls.Clear()
            CreateControls(SLValue, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
        End If

    End Sub

    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))
        ' Always rebuilds afterwards so the text box class reflects the new obligatory state.
        MyBase.CambiarModoObligatorio(OBlvalue)
        'Cuando cambia es necesario recrear sus controles
        Me.CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)

    End Sub

    '-------Marcamos el componente si hay un error-------
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        'Es necesario marcar en cambiar el color del objeto si es obligatorio y no está relleno
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        ' Removes this level's error class, collapses double spaces, then appends the class again
        ' if ConError. Example: "a err b" with Item "err" becomes "a  b", then "a b", and with an
        ' error "a b err".
        Dim Clases As String = Me.Contenedor.Attributes("class")
        If Clases Is Nothing Then Clases = ""
        Clases = Clases.Replace(Me.Item(NivelError), "").Replace("  ", " ")
        If ConError Then
            Clases = Clases & " " & Me.Item(NivelError)
        End If

        Me.Contenedor.Attributes("class") = Clases
    End Sub

End Class
