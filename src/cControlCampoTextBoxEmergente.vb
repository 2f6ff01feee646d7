Imports System.Web.UI.WebControls
Imports _PWResources
Imports _Comunes

Public Class cControlCampoTextBoxEmergente
    Inherits cControlCampoTextBox
    ''' <summary>
    ''' Nothing until CreateControls builds it.
    ''' </summary>
    Public TFalso As TextBox = Nothing


    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        TFalso = Nothing
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        TFalso = New TextBox
        TFalso.ID = "TXTFk_" & NombreControlUnico
        TFalso.Attributes.Item("class") = Me.T.CssClass & " PWTextBoxContraido "
        TFalso.ReadOnly = Me.T.ReadOnly
        TFalso.Style.Item("top") = Me.T.Style.Item("top")
        TFalso.Style.Item("left") = Me.T.Style.Item("left")
        TFalso.Style.Item("position") = Me.T.Style.Item("position")
        TFalso.Style.Item("text-transform") = Me.T.Style.Item("text-transform")
        TFalso.Text = Me.T.Text
        'tamaño del TBEXpandible
        Dim owidth As Integer = Me.CampoFormulario.TextBoxEXpandibleAncho
        Dim oheight As Integer = Me.CampoFormulario.TextBoxEXpandibleAlto
        Dim ControlW As Integer = Me.ControlWidth
        Dim ControlH As Integer = Me.ControlHeight

        If owidth < ControlW Then owidth = ControlW
        If oheight < ControlH Then oheight = ControlH
        Me.T.Style.Item("width") = owidth.ToString & "px"
        TFalso.Style.Item("width") = ControlW.ToString & "px"
        ' A high z-index lets the expanded T (and the counter container below) overlay
        ' neighbouring fields.
        Me.T.Style.Item("z-index") = "1000"
        If Me.T.TextMode = TextBoxMode.MultiLine Then
            Me.T.Style.Item("height") = oheight.ToString & "px"
            TFalso.Style.Item("height") = ControlH.ToString & "px"
            TFalso.TextMode = Me.T.TextMode

        Else
            If oheight > 30 Then
                TFalso.Style.Item("height") = Me.T.Style.Item("height")
                Me.T.TextMode = TextBoxMode.MultiLine
                If Me.ControlHeight < 30 Then TFalso.TextMode = TextBoxMode.SingleLine Else TFalso.TextMode = TextBoxMode.MultiLine
                Me.T.Style.Item("height") = oheight.ToString & "px"
            Else
                TFalso.Style.Item("height") = Me.T.Style.Item("height")
                TFalso.TextMode = TextBoxMode.SingleLine

            End If

        End If
        If CharContContainer IsNot Nothing Then CharContContainer.Style.Item("z-index") = "1000"

        'TAMAÑO DEL TBFALSO

        Dim SinEnters As Integer = AsignarValorTFalso()

        TFalso.Attributes.Item("onfocus") = "javascript:TextAreaExpandir(this," & _Comunes.cUtilCadena.Str2JavascriptParametro(Me.T.ID, "'") & ");"
        ' Appended with += so any onblur handler already on T is kept.
        Me.T.Attributes.Item("onblur") += " TextAreaContraer(this," & _Comunes.cUtilCadena.Str2JavascriptParametro(Me.TFalso.ID, "'") & "," & SinEnters & ");"

        Me.T.Style.Item("display") = "none"
        Me.CambiarModoVisible(EsVisible)
        TabularconEnter()
    End Sub
    Protected Function AsignarValorTFalso() As Integer
        Dim BuscarMemo As Boolean = False
        If Me.TFalso.TextMode = TextBoxMode.SingleLine And Me.T.TextMode = TextBoxMode.MultiLine Then BuscarMemo = True
        If BuscarMemo Then
            ' Visible characters are estimated as width/8 minus 2, at least 2; width 200 gives 23,
            ' so a 30-character text shows its first 23 characters, trimmed, plus "..". Width 20
            ' gives CInt(2.5)=2, minus 2 is 0, raised to 2.
            Dim NumeroCaracteres As Integer = CInt(Me.CampoFormulario.TextBoxEXpandibleAncho / 8) - 2
            NumeroCaracteres = IIf(NumeroCaracteres < 2, 2, NumeroCaracteres)
            If Me.T.Text.Length > NumeroCaracteres Then
                Me.TFalso.Text = Me.T.Text.Substring(0, NumeroCaracteres).Trim & ".."
                Return NumeroCaracteres
            Else
                Me.TFalso.Text = Me.T.Text
            End If

        Else
            Me.TFalso.Text = Me.T.Text
        End If
        ' Returns 0 whenever the full text fits or no truncation applies.
        Return 0
    End Function
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        MyBase.AsignarValor(Mensaje)
        If Me.TFalso Is Nothing Then Return True
        Me.AsignarValorTFalso()
        Return True
    End Function

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            ' The base is always told to build visible; real visibility is applied separately
            ' through CambiarModoVisible. View-state exceptions are not annotated.
            MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, True)
            Me.Contenedor.Controls.Add(Me.TFalso)
        Catch ex As Exception
            If Not Me.p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoTextBox.AddControls[" & Me.CampoFormulario.Nombre & "]")
            End If

        End Try
    End Sub

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Me.TFalso Is Nothing Then Exit Sub
        Dim Strdisplay As String = "none"
        If value Then Strdisplay = "inline"
        If Me.TFalso IsNot Nothing Then
            If Me.SoyObjetoDeCalculo_Asincrono Then
                Me.TFalso.Style.Item("display") = Strdisplay
            Else
                Me.TFalso.Visible = value
            End If

            Me.T.Style.Item("display") = "none"

        End If
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        'me llamara la Gestor del campo cuando se desee transformar visibilidad.
        MyBase.CambiarModoSoloLectura(SLvalue)
        If Me.TFalso Is Nothing Then Exit Sub
        ' A field forced read-only ignores requests to become editable once the base has run.
        If Me.ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub
        If Me.pCampoFormulario IsNot Nothing Then Me.pCampoFormulario.Sololectura_ = SLvalue
        If SLvalue Then Me.TFalso.Attributes.Item("readonly") = "true" Else Me.TFalso.Attributes.Remove("readonly")
        Me.TFalso.Attributes.Item("class") = Me.T.CssClass & " PWTextBoxContraido " & " PWTABENTER "
        Dim ok As System.Web.UI.Control = pPag.FindControl(Me.T.ID)
    End Sub
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))
        MyBase.CambiarModoObligatorio(OBlvalue)
        If Me.TFalso Is Nothing Then Exit Sub
        Me.TFalso.Attributes.Item("class") = Me.T.CssClass & " PWTextBoxContraido " & " PWTABENTER "
    End Sub
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If Me.TFalso Is Nothing Then Exit Sub
        Me.TFalso.Attributes.Item("class") = Me.T.CssClass & " PWTextBoxContraido " & " PWTABENTER "
    End Sub
    Protected Overrides Sub TabularconEnter()
        If Me.TFalso Is Nothing Then Exit Sub
        Me.T.CssClass = cAppCSS.RemoveClass(Me.T.CssClass, " PWTABENTER ")
        Me.TFalso.Attributes.Item("class") = cAppCSS.AddClass(Me.TFalso.Attributes.Item("class"), " PWTABENTER ")

    End Sub
End Class
