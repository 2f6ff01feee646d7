' Renders a time-of-day form field as a dropdown: a text input masked as hh:mm sits inside a span
' with a caret, and a menu below lists the times that the field's date data gives for Hour_Lapse.
' pJS_CreateControls builds this whole tree inside Contenedor. The width properties choose pixel
' or percent sizes from the render mode and editability, and leave room for the caret when the
' field is editable. The client-side activate and deactivate scripts find the parts by the DD_ and
' DATTXT_ ids that pJS_CreateControls assigns, so those prefixes must stay in step.
Imports _Comunes
Imports _Apunte
Imports _Apunte.cComponenteConstantes.cCampoFormulario
Imports System.Web.UI.HtmlControls

Public Class cControlCampoHoraDD
    Inherits cControlCampoHora

    ''' <summary>
    ''' Pixels kept for the caret beside the input; editable widths subtract it, so an editable
    ''' 120px control gets a 98px input.
    ''' </summary>
    Public Const ANCHOCARET As Integer = 22

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Created here so the overrides below find a span before pJS_CreateControls replaces it with a
    ''' fresh one.
    ''' </summary>
    Protected SpanDD As New HtmlGenericControl("span")
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, _
                                       Optional ByVal SoloLectura As Boolean = False, _
                                       Optional ByVal IncluirLabel As Boolean = True, _
                                       Optional ByVal EsVisible As Boolean = True)
        MyBase.AddControls_ParaResponsive(Ctrl, SoloLectura, IncluirLabel, EsVisible)
        SpanDD.Style.Item("width") = "100%"
    End Sub
    Protected Overrides ReadOnly Property AnchoHora_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            ' Responsive and grid layouts size by percent: an editable input takes calc(100% -
            ' 22px) to leave room for the caret, and a read-only one takes 100%.
            If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Or pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & ANCHOCARET.ToString & "px)", "100%")
            End If

            ' In fixed layouts the editable width comes from AnchoInputHora in pixels, while
            ' read-only fills its container.
            If ModoEditable Then
                Return Me.AnchoInputHora(ModoEditable).ToString & "px"
            Else
                Return "100%"
            End If
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoTotal_CssStyle_Width As String
        Get
            ' Only Responsive mode gets a percent width here; Grid mode still gets pixels.
            If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
                Return "100%"
            End If
            Return Me.AnchoTotal.ToString & "px"
        End Get
    End Property
    ''' <summary>
    ''' Never below 67px: an editable ControlWidth of 80 gives 58, which is raised to 67, and a
    ''' read-only 80 stays 80.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInputHora(ByVal ModoEditable As Boolean) As Integer
        Get
            Dim Pvalue As Integer
            If ModoEditable Then
                Pvalue = Me.ControlWidth - ANCHOCARET
            Else
                Pvalue = Me.ControlWidth
            End If
            If Pvalue < 67 Then Pvalue = 67

            Return Pvalue
        End Get
    End Property
    ''' <summary>
    ''' Same 67px floor for the whole box, so a ControlWidth of 50 renders 67px wide.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal() As Integer
        Get
            Dim P As Integer = Me.ControlWidth
            Dim ANCHOMINIMO As Integer = 67
            If P < ANCHOMINIMO Then P = ANCHOMINIMO


            Return P
        End Get
    End Property
    Protected Overrides Sub pJS_CreateControls(Optional ByVal soloLectura As Boolean = False, Optional ByVal posicionar As Boolean = True, Optional ByVal incluirLabel As Boolean = True, Optional ByVal topBase As Integer = 0, Optional ByVal leftBase As Integer = 0, Optional ByVal esVisible As Boolean = True)


        ' With no field there is nothing to draw; the options are saved even for non-time fields,
        ' whose container then stays untouched.
        If Me.CampoFormulario Is Nothing Then Exit Sub

        Me.GuardaUltimasOpciones(soloLectura, posicionar, incluirLabel, topBase, leftBase, esVisible)

        If CampoFormulario.Tipo.TipoCampo <> eTipoCampoformulario.Hora Then Exit Sub

        ' The input starts with the process value as text, or empty when there is none.
        Dim ValorCampo As String = String.Empty
        If Me.pDatoProceso IsNot Nothing Then
            ValorCampo = Me.pDatoProceso.ToString
        Else
            If Not String.IsNullOrEmpty(Me.CampoFormulario.ValorXdefecto) Then

            End If
        End If

        ' Clearing first lets repeated calls rebuild the control instead of stacking copies.
        Contenedor.Controls.Clear()
        Contenedor.ID = "CONT_" & Me.NombreControlUnico
        Contenedor.Attributes.Item("class") = " PW_hour  PWDropdownList dropdown " & CampoFormulario.cssClass_Modif()
        Contenedor.Style.Item("width") = Me.AnchoTotal.ToString & "px"

        ' A new span on each call; its classes come from the obligatory, error, read-only and
        ' change-marking flags.
        SpanDD = New HtmlGenericControl("span")
        SpanDD.Attributes.Item("class") = " dropdown-toggle " & _
                             _PWResources.cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios)
        SpanDD.Style.Item("width") = Me.AnchoTotal.ToString & "px"
        SpanDD.ID = "DD_" & NombreControlUnico

        Contenedor.Controls.Add(SpanDD)

        InputText = New HtmlInputText
        InputText.ID = "DATTXT_" & Me.NombreControlUnico
        InputText.Value = ValorCampo
        InputText.Attributes.Item("class") = " PW_hourpart  PWDDtextbox "
        InputText.Style.Item("width") = Me.AnchoHora_CssStyle_Width(Me.Editable)

        SpanDD.Controls.Add(DirectCast(InputText, Web.UI.Control))
        SpanDD.Controls.Add(cUtilMisc.Util_CrearCaret)
        ' data-toggle is what opens the menu, and the activate and deactivate scripts add or
        ' remove this same attribute later.
        If Editable Then
            SpanDD.Attributes.Item("data-toggle") = "dropdown"
        Else
            InputText.Disabled = True
        End If

        Dim PanelOpciones As New HtmlGenericControl("div")
        PanelOpciones.Attributes.Item("class") = " dropdown-menu "


        ' Throws if DatoFecha is not a cDatoProcesoFechaBase. Only the dictionary's texts reach
        ' the menu, in key enumeration order.
        Dim Posibles As Dictionary(Of Integer, String) = DirectCast(Me.DatoFecha, cDatoProcesoFechaBase).Horario(Me.Hour_Lapse)


        Dim SB As New System.Text.StringBuilder("<ul>")

        ' A first entry with no text goes ahead of the times and calls hora_dropdown_Select with
        ' the input id like the others.
        SB.AppendLine("<li><a class='dropdown-item  PWArbolTitulo ' href='#' onclick='hora_dropdown_Select(""" & InputText.ID & """,this);'></a></li>")


        For Each Valor As Integer In Posibles.Keys
            SB.AppendLine("<li><a class='dropdown-item  PWArbolTitulo ' href='#' onclick='hora_dropdown_Select(""" & InputText.ID & """,this);'>" & Posibles.Item(Valor) & "</a></li>")
        Next
        SB.AppendLine("</ul>")


        PanelOpciones.InnerHtml = SB.ToString

        Contenedor.Controls.Add(PanelOpciones)

        ' Offsets add the base, so ControlLeft 40 with leftBase 10 gives left:50px.
        If posicionar Then
            Contenedor.Style.Item("position") = "absolute"
            Contenedor.Style.Item("left") = (Me.ControlLeft + leftBase).ToString & "px"
            Contenedor.Style.Item("top") = (Me.ControlTop + topBase).ToString & "px"

        End If

        ' The mask library must be on the page for the inline .mask('00:00') call to work.
        AddPlaceHolder(Me.InputText)
        cUtilMisc.faux_AddMaskLibrary(Me.pPag)
        Dim Script As String = "$('#" & Me.InputText.ID & "').mask('00:00');"
        Contenedor.Controls.Add(cUtilMisc.fAux_Script(Script))


        ' The functions are named after NombreControlUnico, so each field gets its own ActivarHora
        ' and DesactivarHora on the client.
        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarHora" & Me.NombreControlUnico & "() {" & pJQuery_Activarcontrol() & "}"))

        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarHora" & Me.NombreControlUnico & "() {" & pJQuery_Desactivarcontrol() & "}"))

    End Sub
    ''' <summary>
    ''' Without a placeholder in the advanced properties, the input shows __:__; the cast throws if
    ''' the field is not a cCatalogComponentePlan.
    ''' </summary>
    Protected Overrides Sub AddPlaceHolder(ByVal T As System.Web.UI.Control)
        Dim PH As String = DirectCast(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("placeholder", String.Empty)
        If cUtilCadena.IsNull(PH) Then
            DirectCast(T, HtmlControl).Attributes.Item("placeholder") = "__:__"
        Else
            MyBase.AddPlaceHolder(T)
        End If
    End Sub

    Protected Overrides Function pJQuery_Activarcontrol() As String
        Return pJQuery_ActivarcontrolHora(Me.NombreControlUnico)
    End Function

    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        Return pJQuery_DesactivarcontrolHora(Me.NombreControlUnico)
    End Function
    ''' <summary>
    ''' Removes the toggle, narrows the input to its read-only width and hides the caret.
    ''' </summary>
    Protected Overrides Function pJQuery_DesactivarcontrolHora(ByVal Idcontrol As String) As String
        Return "$('#DD_" & Idcontrol & "').removeAttr('data-toggle');" & vbNewLine &
                        " $('#DATTXT_" & Idcontrol & "').css('width','" & Me.AnchoHora_CssStyle_Width(False) & "');" &
                " $('#DD_" & Idcontrol & " .caret').hide();"
    End Function
    ''' <summary>
    ''' The reverse: it restores the toggle, uses the editable width and shows the caret.
    ''' </summary>
    Public Overrides Function pJQuery_ActivarcontrolHora(ByVal Idcontrol As String) As String
        Return "$('#DD_" & Idcontrol & "').attr('data-toggle','dropdown');" & vbNewLine &
                        " $('#DATTXT_" & Idcontrol & "').css('width','" & Me.AnchoHora_CssStyle_Width(True) & "');" &
                " $('#DD_" & Idcontrol & " .caret').show();"
    End Function
    ''' <summary>
    ''' The obligatory class is always stripped from the input and kept only on the span, the
    ''' visible box; a Nothing value counts as false and removes it.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Nullable(Of Boolean))
        MyBase.CambiarModoObligatorio(OBlvalue)
        Me.InputText.Attributes.Item("class") = _PWResources.cAppCSS.RemoveClass(Me.InputText.Attributes.Item("class"), " PWTextBoxObligatorio ")
        If OBlvalue Then
            Me.SpanDD.Attributes.Item("class") = _PWResources.cAppCSS.AddClass(Me.SpanDD.Attributes.Item("class"), " PWTextBoxObligatorio ")
        Else
            Me.SpanDD.Attributes.Item("class") = _PWResources.cAppCSS.RemoveClass(Me.SpanDD.Attributes.Item("class"), " PWTextBoxObligatorio ")
        End If
    End Sub
    ''' <summary>
    ''' Only the class for this NivelError is removed before it is added again, so a class left from
    ''' another level stays; double spaces from the removal are collapsed.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If Me.SpanDD Is Nothing Then Exit Sub
        Dim V As String = CType(Me.SpanDD.Attributes.Item("class"), String)
        If V Is Nothing Then V = String.Empty
        V = V.Replace(Me.AnchoHora_CssStyle_Error(NivelError), String.Empty).Replace("  ", " ")
        If ConError Then
            V = V & " " & Me.AnchoHora_CssStyle_Error(NivelError)
        End If
        Me.SpanDD.Attributes.Item("class") = V
    End Sub

End Class
