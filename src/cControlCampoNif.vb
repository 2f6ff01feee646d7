' Renders a numeric entry box paired with a read-only one-character box that shows a letter
' computed from the number. CreateControls builds both text boxes, places them in the shared
' Contenedor, sets their widths, and can position the container absolutely. AddControls_Generico
' then adds an optional label and the container to a parent control. The key-up client script
' finds the letter box by an ID built from NombreControlUnico, so both IDs depend on that value.
' CambiarModoSoloLectura rebuilds everything through CreateControls, using the options that
' GuardaUltimasOpciones stored.
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports _Apunte
Imports _Comunes

Imports _PWResources

Public Class cControlCampoNif
    Inherits cControlCampoTextBox  'No hereda especificamente de Tipo fecha

    ''' <summary>
    ''' Letter box, replaced by a new instance on every CreateControls call, so any reference kept
    ''' from an earlier build no longer points at the rendered box.
    ''' </summary>
    Protected TLetra As TextBox

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()

        ' Base sizing runs first; inline-flex then lays the number box and letter box out in one
        ' row.
        MyBase.DimensionarControl_Responsive()

        'Siempre métodos responsives
        Contenedor.Style("display") = "inline-flex"

    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            ' Must run before Contenedor is added below, because it fills the container with the
            ' two boxes.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Contenedor)
            ' A line break is added only in flowing layout, that is when not absolutely positioned
            ' and not rendering as a table.
            If Not Posicionar And ModoRenderizacion <> _Apunte.cCatalogFormulario.eModoRenderizacion.Tabla Then
                '4.6	Creación de HR  (nota de cliente revisar capas y div  de formulario) 
                fAux_SaltoLinea(Ctrl)
            End If

        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises are skipped; others go to
            ' AddInfo2Exception tagged with this method and the control name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoNif.AddControls[" & Me.NombreControl & "]")
            Exit Sub
        End Try

    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' With no form field nothing is built, and Contenedor keeps whatever it held before.
        If pCampoFormulario Is Nothing Then Exit Sub
        Dim anchoTest As Integer
        ' Stores these options so that CambiarModoSoloLectura can later rebuild with the same
        ' layout.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        Dim conCambio As Boolean = SenialarCambios()
        T = New TextBox
        T.ID = "TXT_" & NombreControlUnico
        T.CssClass = cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, conCambio)
        T.ReadOnly = Not Editable
        ' Limits typed input to eight characters; the keypress handler solonum_Entero receives
        ' every key press.
        T.MaxLength = 8

        T.Attributes("onkeypress") = "javascript:solonum_Entero(event,null,null);"
        ' The ID passed to the script must equal the TLetra.ID built below, or the client cannot
        ' fill the letter.
        T.Attributes("onkeyup") = "javascript:completarCampoLetraNif(this,'TXTLETRANIF_" & Me.NombreControlUnico & "')"
        T.Style("text-align") = "right"
        T.Style("padding-right") = "2px"
        T.Style("padding-left") = "0px"
        If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()
        ' Runs before the letter box is filled, because the letter is derived from the text this
        ' leaves in the box.
        AsignarValor("")

        'Caja de texto para visualizar la letra del dni
        TLetra = New TextBox
        TLetra.ID = "TXTLETRANIF_" & NombreControlUnico
        TLetra.CssClass = " form-control PWTextBox  input-group-addon  PWControlAdOnNIF " & IIf(conCambio, " PWTextBoxDisabled_mark ", " PWTextBoxDisabled ")
        TLetra.ReadOnly = True
        TLetra.MaxLength = 1
        TLetra.Text = ""
        ' The letter is computed on the server only when the text is numeric; an empty box leaves
        ' the letter blank, since IsNumeric("") is False.
        If IsNumeric(T.Text) Then TLetra.Text = cNIF.CalculaLetraNIF(Val(T.Text))


        'Ajustamos los controles
        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            ' Legacy Explorer split, for example with ControlWidth 200, Ancho_Boton 30 and extra
            ' 10: number box 200-30-10-1 = 159px, letter box 200-159-10-1 = 30px.
            anchoTest = ControlWidth - Ancho_Boton - ANCHO_ADICIONAL_PARA_BOTONES - 1
            T.Style("width") = CStr(anchoTest) & "px"
            TLetra.Style("width") = CStr(ControlWidth - anchoTest - ANCHO_ADICIONAL_PARA_BOTONES - 1) & "px"
            Contenedor.Style("width") = CStr(ControlWidth) & "px"

        Else
            ' Otherwise the letter box is exactly Ancho_Boton wide and the number box takes the
            ' rest, for example 200 and 30 give 170px and 30px.
            T.Style("width") = CStr(ControlWidth - Ancho_Boton) & "px"
            TLetra.Style("width") = CStr(Ancho_Boton) & "px"

        End If
        ' Cleared first so that repeated calls do not stack duplicate boxes in the container.
        Contenedor.Controls.Clear()
        Contenedor.Controls.Add(T)
        Contenedor.Controls.Add(TLetra)
        Contenedor.Attributes("class") = CampoFormulario.cssClass_Modif
        Contenedor.Style("width") = ControlWidth.ToString & "px"
        If Posicionar Then
            Contenedor.Style("position") = "absolute"
            ' Base offsets shift the stored coordinates, for example ControlLeft 120 with LeftBase
            ' 10 gives left 130px.
            Contenedor.Style("left") = (ControlLeft + LeftBase).ToString & "px"
            Contenedor.Style("top") = (ControlTop + TopBase).ToString & "px"
        End If
        AddPlaceHolder(T)
        CambiarModoVisible(EsVisible)
    End Sub

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        ' The container does not exist until CreateControls has run, so an earlier call only
        ' reaches the base class.
        If Contenedor Is Nothing Then Exit Sub
        Contenedor.Visible = value

    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal value As Boolean)
        If Contenedor Is Nothing Then Exit Sub
        ' Under ForzarSiempreSoloLectura, requests to become editable are ignored, while requests
        ' to become read-only still proceed.
        If ForzarSiempreSoloLectura And Not value Then Exit Sub
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.Sololectura_ = value
        ' Rebuilds only on a real change, because the read-only flags, CSS classes and widths are
        ' fixed when the boxes are created.
        If pSoloLectura <> value Then
            Contenedor.Controls.Clear()
            CreateControls(value, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If
    End Sub
End Class
