' Renders a design element as a clickable or plain label built around one HTML span, and also
' defines a client selector combo that fills its value and text from the selected item.
' AddControls_Generico, reached directly or through the responsive and grid variants, calls
' CreateControls to rebuild the span's styles, title and subtitle spans and click wiring. It then
' places the span in the given container and, when a hover window exists, attaches it with
' mouseover and mouseout scripts. A click on the span clicks a hidden server button, whose handler
' runs ProcesarLabel to evaluate the on-click calculation and its result functions.
' ActualizarCampoXCalculo rebuilds the label with the options saved by GuardaUltimasOpciones and
' reattaches a newly built hover window.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes
Imports _Comunes.cFechaFormateada
Imports _Comunes.cUtilCadena
Imports System.Drawing

''' <summary>
''' Span is the single root that every build writes into. Its children are cleared on each
''' CreateControls call, while pButton and VentanaLigera may be replaced.
''' </summary>
Public Class cControlElementoLabel
    Inherits cControlElementoDiseno

#Region " Constructor "

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

#End Region

#Region " Variables "

    ''' <summary>
    ''' The instance is kept across rebuilds and only its children are cleared, so the container it
    ''' was added to keeps showing the current content.
    ''' </summary>
    Protected Span As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
    ''' <summary>
    ''' Stays Nothing until fAux_CrearVentanaLigera receives non-empty hover HTML. A non-Nothing
    ''' value is what makes the add and refresh methods attach the window and its show/hide scripts.
    ''' </summary>
    Protected VentanaLigera As System.Web.UI.HtmlControls.HtmlGenericControl = Nothing
    ''' <summary>
    ''' Starts as the raw text in CrearSpanTexto and is passed to Grupo_Icono_Idioma as its last
    ''' argument before being written as the visible text.
    ''' </summary>
    Protected pAuxTxt As String = String.Empty
    ''' <summary>
    ''' Reflects only the latest CrearSpanTexto call, so when a subtitle exists it tells whether the
    ''' subtitle got an icon.
    ''' </summary>
    Protected pAuxConIcono As Boolean = False
    Protected pButton As System.Web.UI.WebControls.Button = Nothing
#End Region

#Region " Métodos heredados "
    ''' <summary>
    ''' Passes the trimmed title and a visibility flag that starts True, so the on-load calculation
    ''' can both rewrite the text and hide the label before anything is built.
    ''' </summary>
    Protected Overridable Sub Calculo2LabelInfo(ByRef Titulo As String, ByRef visibleByref As Boolean)
        pElementoDiseno.Ejecuta_Calculo_OnLoad_ParaEtiqueta(Titulo, visibleByref)
    End Sub
    ''' <summary>
    ''' After the base grid placement, the hover window gets the dropdown-menu-right and grid
    ''' classes so it opens right-aligned inside the grid cell.
    ''' </summary>
    Public Overrides Sub AddControls_ParaGrid(ByRef Ctrl As System.Web.UI.Control, SoloLectura As Boolean)
        Call MyBase.AddControls_ParaGrid(Ctrl, SoloLectura)
        If VentanaLigera IsNot Nothing Then
            VentanaLigera.Attributes("class") &= " dropdown-menu-right  grid "
        End If

    End Sub
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As Web.UI.Control, Optional SoloLectura As Boolean = False, Optional IncluirLabel As Boolean = True, Optional EsVisible As Boolean = True)
        ' The mode is set before the generic build because AddControls_Generico and
        ' fAux_CrearLabel read pModoCreacion. Posicionar is passed as False, so no absolute
        ' coordinates are applied.
        Me.pModoCreacion = eModoCreacionControl.Responsive
        Call Me.AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, EsVisible:=EsVisible)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            'Aplica estilo css responsive, para ocultar si no visible en arranque
            If Not Me.pElementoDiseno.Visible_ And pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive Then
                Dim HtmlContainer As HtmlControls.HtmlControl
                HtmlContainer = Ctrl
                HtmlContainer.Style("display") = "none"
            End If
            Me.pTopBase = TopBase
            Me.pLeftBase = LeftBase

            If Posicionar Then
                Span.Style.Item("position") = "absolute"
                ' The + binds before &, so the offsets are summed first: ControlTop 40 with
                ' TopBase 100 gives "140px".
                Span.Style.Item("top") = Me.ControlTop + TopBase & "px"
                Span.Style.Item("left") = Me.ControlLeft + LeftBase & "px"
                Span.Style.Item("overflow") = "visible"
                Span.Style.Item("text-align") = "left"
                Span.Style.Item("margin-left") = "0px"
                Span.Style.Item("white-space") = "nowrap" 'v5.4  
            End If
            ' Added even when CreateControls exited early, so a hidden label still leaves an empty
            ' span with display:none in the container.
            Ctrl.Controls.Add(Span)

            If VentanaLigera IsNot Nothing Then
                ' In a table cell, the span and the window are moved into a full-width div that
                ' carries the show/hide handlers. In any other container, the window is nested
                ' inside the span and the span carries them.
                If TypeOf Ctrl Is TableCell Then
                    Dim td As TableCell
                    td = Ctrl
                    td.Controls.Remove(Span)
                    Dim div As New HtmlGenericControl("div")
                    div.Style.Item("width") = "100%"
                    td.Controls.Add(div)

                    div.Controls.Add(Span)
                    div.Controls.Add(VentanaLigera)

                    div.Style.Item("position") = "inherit"

                    ' The window ID is derived from Span.ID, so each label's script targets only
                    ' its own window.
                    div.Attributes.Item("onmouseover") = "document.getElementById('" & VentanaLigera.ID & "').style.display='block';"
                    div.Attributes.Item("onmouseout") = "document.getElementById('" & VentanaLigera.ID & "').style.display='none';"
                Else
                    Span.Controls.Add(VentanaLigera)
                    Dim t As HtmlControls.HtmlControl = Ctrl
                    Span.Attributes.Item("onmouseover") = "document.getElementById('" & VentanaLigera.ID & "').style.display='block';"
                    Span.Attributes.Item("onmouseout") = "document.getElementById('" & VentanaLigera.ID & "').style.display='none';"
                End If
            End If

            If IncluirLabel Then
                ' Here fAux_CrearLabel only adds a padding class to the span. It does nothing in
                ' grid and rule-editing modes.
                fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible)
            End If

        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises are swallowed. Any other
            ' exception gets context added through AddInfo2Exception.
            If Not Me.p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoElementoLabel.AddControls[" & Me.NombreControl & "]")
        End Try
    End Sub


    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            ' Clears a display:none left by a previous hidden build, so the label can reappear
            ' when the calculation now allows it.
            Me.Span.Style.Remove("display")

            'calculo onload cambia visibilidad
            'visibilidad----------------------------------------------------------------------------
            Dim TituloLabel As String = Me.pElementoDiseno.Titulo.Trim()
            Dim calculo_visible As Boolean = True
            Me.Calculo2LabelInfo(TituloLabel, calculo_visible)

            Dim SubtituloExists As Boolean = cUtilCadena.IsNotNull(Me.pElementoDiseno.Subtitulo)

            ' When the calculation hides the label, the span is emptied and hidden. The build
            ' continues with hidden content only when the element is an asynchronous calculation
            ' target.
            If Not calculo_visible Then
                Me.Span.Controls.Clear()
                Me.Span.Style.Item("display") = "none"
                If Not Me.ElementoDiseno.SoyObjetoDeCalculo_Asincrono() Then Exit Sub
            End If
            'visibilidad----------------------------------------------------------------------------
            Call Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If Me.Span Is Nothing Then Me.Span = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            ' Published as AjaxJSInfoNombreControl so client scripts can find the label. The
            ' button and hover window IDs are built from the same unique name.
            Me.Span.ID = "DesElementLabel_SpanContainer" & Me.NombreControlUnico
            Me.ElementoDiseno.AjaxJSInfoNombreControl = Me.Span.ID

            ' Content is rebuilt from scratch, but style entries set below are only added or
            ' overwritten, never removed.
            Me.Span.Controls.Clear()

            If Me.ElementoDiseno.FontInfo.FontFamily <> "" Then
                Me.Span.Style.Item("font-family") = Me.ElementoDiseno.FontInfo.FontFamily
            End If

            ' "0" means no explicit size, and non-numeric values are ignored. Otherwise Val feeds
            ' Fuente2Px, which returns the pixel size.
            If Me.ElementoDiseno.FontInfo.Fontsize <> "0" Then
                If IsNumeric(Me.ElementoDiseno.FontInfo.Fontsize) Then
                    Me.Span.Style.Item("font-size") = ConvertDim.Fuente2Px(Val(Me.ElementoDiseno.FontInfo.Fontsize), Me.MiCom) & "px"
                End If
            End If

            If Me.ElementoDiseno.FontInfo.FontBold Then
                Me.Span.Style.Item("font-weight") = "bold"
            End If

            If Me.ElementoDiseno.FontInfo.FontItalic Then
                Me.Span.Style.Item("font-style") = "italic"
            End If

            If Me.ElementoDiseno.FontInfo.FontUnderline Then
                Me.Span.Style.Item("text-decoration") = "underline"
            End If

            If Me.ElementoDiseno.FontInfo.FontColor.HasValue Then
                ' ColorTranslator.ToHtml yields either an HTML colour name or a "#RRGGBB" string.
                Me.Span.Style.Item("color") = ColorTranslator.ToHtml(Me.ElementoDiseno.FontInfo.FontColor)
            End If

            '-- TITULO 
            Dim Span_TituloTxt As HtmlGenericControl = Me.CrearSpanTexto(TituloLabel, 1)

            Dim Span_SubTituloTxt As HtmlGenericControl
            If SubtituloExists Then
                Dim subtitulo As String = Me.pElementoDiseno.Subtitulo
                Span_SubTituloTxt = Me.CrearSpanTexto(subtitulo, 2)
                Span_SubTituloTxt.Attributes.Item("class") = " PWSubLabel "
            End If
            '--
            If Me.pElementoDiseno.Calculo_OnClick IsNot Nothing Then
                Dim Calculo_onclick As cCalculo_ConFuncionesComoResultados

                Calculo_onclick = Me.pElementoDiseno.Calculo_OnClick
                If Calculo_onclick.StrCalculo.Trim <> String.Empty Then

                    ' Hidden server button that turns a client click into a postback handled by
                    ' LinkButtonProcesarLabel_Click. Its ID must be the same on each request for
                    ' ASP.NET to route the postback to that handler.
                    Me.pButton = New System.Web.UI.WebControls.Button
                    Me.pButton.Text = String.Empty

                    Me.pButton.ID = "LinkButton_Label" & Me.NombreControlUnico

                    Me.pButton.Style.Item("display") = "none"

                    AddHandler pButton.Click, AddressOf Me.LinkButtonProcesarLabel_Click

                    ' A hidden asynchronous target still builds the button but disabled, so a
                    ' click cannot run the calculation.
                    If Not calculo_visible Then Me.pButton.Enabled = False
                    ' The "waitscreen" advanced property overrides the CONFIG_LABEL_WAIT default.
                    Dim AddWaitScreen As Boolean = Me.ElementoDiseno.PropiedadesAvanzadas.ItemValueBool("waitscreen", Me.MiCom.Habilitado("CONFIG_LABEL_WAIT"))

                    If AddWaitScreen Then
                        Me.pButton.OnClientClick = "javascript:ShowPantallaEnEspera();"
                    End If
                    Dim DisabledSL As Boolean = Me.ElementoDiseno.PropiedadesAvanzadas.ItemValueBool("disabled_sl", False)
                    ' This is equivalent to Not (SoloLectura And DisabledSL). For example,
                    ' read-only with disabled_sl False stays clickable, while read-only with
                    ' disabled_sl True gets the disabled class.
                    If Not SoloLectura OrElse (SoloLectura And Not DisabledSL) Then

                        ' On the asynchronous path the span runs client script and the hidden
                        ' button is never added to the page, so its Click handler cannot fire.
                        If Me.MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS") And DirectCast(Me.ElementoDiseno.Calculo_OnClick, cCalculo_Campo).Asincrono Then
                            Me.Span.Attributes("onclick") = Me.onclick_jsCode_DisparaCalculoAsincrono
                        Else
                            ' Clicks the hidden button through jQuery. The button's wrapper sits
                            ' inside the span, so without StopEvent a click on the button would
                            ' bubble up to the span's onclick and click the button again.
                            Me.Span.Attributes("onclick") = "$('#" & Me.pButton.ID & "').click()"

                            Dim div_ocultar_fuera As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            div_ocultar_fuera.Style("display") = "none"
                            div_ocultar_fuera.Attributes("onclick") = "javascript:StopEvent(event);"
                            div_ocultar_fuera.Controls.Add(Me.pButton)
                            Me.Span.Controls.Add(div_ocultar_fuera)
                        End If

                        Me.Span.Attributes("class") &= " text-links PWLink "
                    Else
                        ' The class is replaced rather than appended, which drops any class set
                        ' earlier in this build.
                        Me.Span.Attributes("class") = " PWButtonDisabled "
                    End If
                    If Not cUtilCadena.IsNull(Me.pElementoDiseno.Msjconfirm) Then
                        If Not cUtilCadena.IsNull(Me.pElementoDiseno.Msjconfirm) Then
                            ' The button's client script becomes "return true;", replacing the
                            ' wait-screen call. The wait-screen flag is passed to ConfirmAnGoXEval
                            ' instead, which wraps the existing onclick so it runs after
                            ' confirmation.
                            Me.pButton.OnClientClick = "return true;"
                            Dim funcion As String = Me.Span.Attributes("onclick")
                            Me.Span.Attributes("onclick") = cUtilMisc.ConfirmAnGoXEval(Me.MiCom, Me.pElementoDiseno.Msjconfirm, Nothing, cApunteGen.eTiposDeAlert.Pregunta, funcion, Nothing, AddWaitScreen)
                        End If
                    End If
                End If
            Else
                Me.Span.Attributes("class") = " PWLabel "
            End If
            ' The help message is translated through GetWord and shown as a top-positioned tooltip
            ' on the whole span.
            cUtilMisc.faux_set_tooltip(Me.pPag, Me.Span, Me.MiCom.GetWord(Me.pElementoDiseno.MsjAyuda, Nothing), cUtilMisc.TooltipPosition.top, "")

            ' Must follow the title creation because the title span becomes the dropdown toggle.
            Call Me.fAux_CrearVentanaLigera(Me.Span, Span_TituloTxt)

            If IsNotNull(Me.ElementoDiseno.CssClass_Actual) Then
                ' Appended last so the element's current CSS class follows the built-in classes.
                Me.Span.Attributes("class") &= " " & Me.ElementoDiseno.CssClass_Actual
            End If
            ' The touch hook prepends to onclick, so it must run after all onclick wiring.
            ' Visibility is applied last.
            Me.AniadirControlDeCambios()
            Call Me.CambiarModoVisible(EsVisible)
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoElementoLabel.CreateControls[" & Me.NombreControl & "]")
        End Try

    End Sub


    ''' <summary>
    ''' Builds the hover window only when the hover calculation returns HTML. alto and ancho start
    ''' at 0 and are checked afterwards, so placement is computed only when both are positive.
    ''' </summary>
    Overridable Sub fAux_CrearVentanaLigera(Span As HtmlGenericControl, innerSpan As HtmlGenericControl)
        If Me.pElementoDiseno.Calculo_OnHover IsNot Nothing Then
            Dim ancho As Integer = 0
            Dim alto As Integer = 0
            Dim HtmlHovered As String = Me.Ejecuta_Calculo_Hover(alto, ancho)

            If Not cUtilCadena.IsNull(HtmlHovered) Then
                Span.Attributes("class") &= " dropdown "
                innerSpan.Attributes("class") &= " dropdown-toggle "
                innerSpan.Attributes("data-hover") &= "dropdown"

                Me.VentanaLigera = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                Me.VentanaLigera.ID = "DesElementLabel_LightContainer" & Span.ID
                Me.VentanaLigera.Attributes("class") = " PWVentalaLigera dropdown-menu "

                Me.VentanaLigera.InnerHtml = HtmlHovered

                If Me.MiFormulario.Modorenderizacion = cCatalogFormulario.eModoRenderizacion.Bootstrap Then
                    If alto > 0 And ancho > 0 Then
                        Dim abovePosible, underPosible, leftPosible, rightPosible, CenterPosible As Boolean
                        abovePosible = (Me.ControlTop > alto)
                        ' The 30 pixels are added for the label itself. rightPosible is True when
                        ' the window would overflow the form's right edge.
                        underPosible = (Me.ControlTop + 30 + alto) < Me.MiControlFormularioContenedor.Altoform
                        leftPosible = (Me.ControlLeft > ancho)
                        rightPosible = Me.ControlLeft + ancho > Me.MiControlFormularioContenedor.Anchoform
                        CenterPosible = (CInt(ancho / 2) <= Me.ControlLeft) And (Me.ControlLeft + CInt(ancho / 2) <= Me.MiControlFormularioContenedor.Anchoform)
                        ' Example: ControlTop 300, alto 200, Altoform 400. Above is possible (300
                        ' > 200) and below is not (530 ≥ 400), so the menu becomes a dropup with
                        ' top 300 − 200 + 5 = 105px.
                        If abovePosible And Not underPosible Then
                            Span.Attributes("class") = Span.Attributes("class").Replace(" dropdown ", " dropup ")
                            Me.VentanaLigera.Style("top") = (Me.ControlTop - alto + 5) & "px"
                        End If

                        Dim LeftWanted As Integer = 0
                        ' Example: ancho 300, ControlLeft 400, Anchoform 800. 150 ≤ 400 and 550 ≤
                        ' 800, so the window is centred at left −150px. With ControlLeft 100 and
                        ' Anchoform 350, it overflows right with no room left, giving −100px.
                        If CenterPosible Then
                            LeftWanted = (ancho / 2) * -1
                        ElseIf rightPosible And Not leftPosible Then
                            LeftWanted = Me.ControlLeft * -1
                        ElseIf leftPosible And Not rightPosible Then
                            LeftWanted = ancho - (Me.MiControlFormularioContenedor.Anchoform - Me.ControlLeft - 2)
                        Else
                            LeftWanted = 0
                        End If
                        Me.VentanaLigera.Style("left") = LeftWanted.ToString & "px"
                    End If
                ElseIf Me.MiFormulario.Modorenderizacion = cCatalogFormulario.eModoRenderizacion.HTML Then
                    ' In HTML rendering mode no offsets are computed and only the ventanaligera
                    ' class is added.
                    Me.VentanaLigera.Attributes("class") &= " ventanaligera "
                End If
            End If
        End If
    End Sub
    Overrides Function fAux_CrearLabel(ByVal Posicionar As Boolean, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True, Optional ByVal TextoAdicional As String = "") As System.Web.UI.WebControls.Label
        ' The function's return value is never assigned in the other branch, so it returns Nothing
        ' in every mode.
        If pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid OrElse pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Edicion_de_Reglas Then
            fAux_CrearLabel = Nothing
        Else

            Me.Span.Attributes("class") &= " PWPadding-label "

        End If
    End Function
    Public Overrides Sub AniadirControlDeCambios()
        ' Nothing is added when change checking before leaving is off.
        If Not ComprobarCambiosAntesDeSalir Then Exit Sub 'caso editor
        If Me.ElementoDiseno.PropiedadesAvanzadas.ItemValueBool("touch", False) Then
            ' Prepends the touch marker for the hidden control and strips "javascript:" from the
            ' existing handler so the combined script has one prefix. For example,
            ' "$('#b').click()" becomes "javascript:ElControlHaSidoTocado('h'); $('#b').click()".
            Me.Span.Attributes("onclick") = "javascript:ElControlHaSidoTocado('" & Me.Ref2HiddenControlTouch.ID & "'); " & If(Me.Span.Attributes("onclick"), String.Empty).Replace("javascript:", String.Empty)
        End If
    End Sub

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        If Me.Span Is Nothing Then Exit Sub
        ' Uses visibility rather than display, so a hidden label keeps its layout space. pVisible
        ' is saved for later rebuilds.
        Me.Span.Style.Item("visibility") = IIf(value, "visible", "hidden")
        Me.pVisible = value
    End Sub
    Public Overrides Function ActualizarCampoXCalculo() As Boolean
        Dim calculo_onload As cCalculo_ElementoDiseno
        calculo_onload = Me.pElementoDiseno.Calculo_Onload
        ' Runs only when an on-load calculation exists, rebuilding with the options saved by the
        ' last full build. It always returns True.
        If calculo_onload IsNot Nothing Then
            Dim VentanaAnterior As System.Web.UI.HtmlControls.HtmlGenericControl = Me.VentanaLigera
            Me.CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
            ' A window created by this rebuild has no parent yet. It takes the old window's place
            ' when the old one lived outside the span, as in the table-cell div. Otherwise it goes
            ' into the span with fresh hover scripts.
            If Me.VentanaLigera IsNot Nothing AndAlso Me.VentanaLigera.Parent Is Nothing Then
                If VentanaAnterior IsNot Nothing AndAlso VentanaAnterior.Parent IsNot Nothing AndAlso VentanaAnterior.Parent IsNot Me.Span Then
                    Dim contenedor As Control = VentanaAnterior.Parent
                    contenedor.Controls.Remove(VentanaAnterior)
                    contenedor.Controls.Add(Me.VentanaLigera)
                Else
                    Me.Span.Controls.Add(Me.VentanaLigera)
                    Me.Span.Attributes.Item("onmouseover") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='block';"
                    Me.Span.Attributes.Item("onmouseout") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='none';"
                End If
            End If
            If Not Me.Span.Parent Is Nothing And Me.pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive Then
                ' In responsive mode the span's parent is cast to HtmlGenericControl and shown or
                ' hidden according to the saved visibility.
                DirectCast(Me.Span.Parent, HtmlControls.HtmlGenericControl).Style.Item("display") = IIf(pVisible, "block", "none")
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Postback handler of the hidden button. Any failure is logged and shown as an alert instead
    ''' of propagating.
    ''' </summary>
    Public Sub LinkButtonProcesarLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Me.ProcesarLabel()
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiFormulario.MiCom, "LinkButtonProcesarLabel_Click[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' When a fixed reference form is given, the result functions run with the provisional-form
    ''' executor instead of the default one.
    ''' </summary>
    Overridable Sub ProcesarLabel(Optional ControlFormularioFijoDeReferencia As cControlFormulario = Nothing)
        Try

            If Me.ElementoDiseno Is Nothing Then Exit Sub
            ' A click on an element hidden by design is logged and reported as an unavailable
            ' resource, and nothing runs.
            If Not Me.ElementoDiseno.Visible_ Then
                Me.MiCom.Log("Aviso!!! Intento de ejecución de un botón deshabilitado:" & Me.MiFormulario.Nombre & "->Ed" & Me.ElementoDiseno.Id, "ProcesarLabel", "", "")
                Me.MiCom.TrataError(Me.MiCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing), "ProcesarLabel", "", True)
                '--
                Exit Sub
            End If
            cAuditoria.LogAudit_Boton_(Me.MiCom, cAuditoria.eAuditoriaAccion.ClickEnboton, Me.ElementoDiseno)
            Dim StrError As String
            StrError = String.Empty
            Dim Calculo_onclick As cCalculo_ConFuncionesComoResultados
            Calculo_onclick = Me.pElementoDiseno.Calculo_OnClick
            If Calculo_onclick Is Nothing Then Exit Sub
            ' Each field control of the containing form receives an empty process value before the
            ' calculation runs.
            For Each ControlDeRegsitro As cControlCampo In Me.MiControlFormularioContenedor.ControlesPararaCampos
                ControlDeRegsitro.ModificarDatoProceso("")
            Next
            ' The form is saved first when the calculation contains a form update.
            If Calculo_onclick.ContieneUpdateForm Then Me.MiControlFormularioContenedor.LinkButtonGuardar_Click(Nothing, New System.EventArgs)

            ' Process forms pass their catalog process to the calculation, while other forms pass
            ' Nothing.
            If TypeOf Me.MiFormulario Is cCatalogFormulario_Proceso Then
                Calculo_onclick.ActualizarResultadoCalculo(Nothing, DirectCast(Me.MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormulario, StrError, _Comunes.CDebugItem.eTipoCodigo.OnClickLabel, Me.pElementoDiseno.TrazaParaDebug & "[ On Click ]")
            Else
                Calculo_onclick.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormulario, StrError, _Comunes.CDebugItem.eTipoCodigo.OnClickLabel, Me.pElementoDiseno.TrazaParaDebug & "[ On Click ]")
            End If

            ' Result functions are executed only when the calculation has any.
            If Not Calculo_onclick.ContieneFunciones Then Exit Sub
            Dim ExecResult As Boolean
            ExecResult = False

            If ControlFormularioFijoDeReferencia Is Nothing Then
                Dim EjecutorFunciones As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(Me.MiControlFormularioContenedor, Me.pPag)
                ExecResult = EjecutorFunciones.EjecutarFuncionesResultado(DirectCast(Calculo_onclick, cCalculo).FuncionesResultadoCalculo, StrError)
            Else
                Dim EjecutorFunciones As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Provisionales(Me.MiControlFormularioContenedor, ControlFormularioFijoDeReferencia, Me.pPag)
                ExecResult = EjecutorFunciones.EjecutarFuncionesResultado(DirectCast(Calculo_onclick, cCalculo).FuncionesResultadoCalculo, StrError)
            End If
            ' An alert appears only when execution failed and left a non-empty error message.
            If Not ExecResult And Not cUtilCadena.IsNull(StrError) Then Me.MiAlert(StrError, cApunteGen.eTiposDeAlert.Error)

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiFormulario.MiCom, "ProcesarLabel[" & Me.NombreControl & "][" & Me.MiFormulario.Nombre & ".ED:" & Me.ElementoDiseno.Id & "]", Me.pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' Appends a full-width block span to Span holding an optional icon and an inner text span.
    ''' GetIcono receives the untrimmed text, while the shown text is pAuxTxt as left by
    ''' Grupo_Icono_Idioma. InnerText HTML-encodes it.
    ''' </summary>
    Protected Overridable Function CrearSpanTexto(ByVal textvalue As String, ByVal numicono As Integer) As HtmlControls.HtmlGenericControl
        Me.pAuxTxt = textvalue
        Dim icono As System.Web.UI.HtmlControls.HtmlImage
        cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, textvalue.Trim, String.Empty, Me.pAuxTxt)
        '''para usar negrita y cursiva con los simbolos hay que hacer un span

        Me.pAuxConIcono = False
        Dim spanTexto As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
        spanTexto.Style.Item("width") = "100%"
        spanTexto.Style.Item("display") = "block"
        Me.Span.Controls.Add(spanTexto)
        icono = GetIcono(textvalue)
        If icono IsNot Nothing Then
            ' Suffixes the record ID and the icon number, e.g. "_15_1" for the title and "_15_2"
            ' for the subtitle of record 15, so the icon IDs differ.
            icono.ID &= "_" & MiFormulario.IdRegistroDatos & "_" & numicono
            spanTexto.Controls.Add(icono)
            Me.pAuxConIcono = True
        End If

        Dim spantitulo As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
        spantitulo.InnerText = pAuxTxt
        spanTexto.Controls.Add(spantitulo)

        CrearSpanTexto = spanTexto
    End Function
#End Region

End Class
Public Class cControlCampoSelectorClientes_DropDownList
    Inherits cControlCampoCombo_DropDownList
#Region " Constructor "

    Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub


#End Region
#Region " propiedades/funciones heredadas"
    ''' <summary>
    ''' Always True, so this combo always uses the autocomplete path.
    ''' </summary>
    Protected Overrides ReadOnly Property Autocomplete As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Clears both fields when no value is selected. A client object fills the ID and RazonSocial;
    ''' any other value is used directly as the value, with its text looked up by
    ''' ObtenerTextoItemXValor. Mensaje is left untouched and the result is always True.
    ''' </summary>
    Public Overrides Function AsignarValor_Autocomplete(ByRef Mensaje As String) As Boolean
        If Me.DatoCombo.ObjValor Is Nothing Then
            Me.ValueControl.Value = String.Empty
            Me.TextControl.Value = String.Empty
        Else
            If TypeOf (Me.DatoCombo.ObjValor) Is _Apunte.cCliente Then
                Me.ValueControl.Value = DirectCast(Me.DatoCombo.ObjValor, _Apunte.cCliente).Id
                Me.TextControl.Value = DirectCast(Me.DatoCombo.ObjValor, _Apunte.cCliente).RazonSocial

            Else
                Me.ValueControl.Value = Me.DatoCombo.ObjValor
                Me.TextControl.Value = Me.CampoCombo.Tipo.ObtenerTextoItemXValor(Me.ValueControl.Value)
            End If

        End If
        Return True
    End Function
#End Region

End Class
