''' <summary>
''' Renders a design label inside one row of a table, giving every element an ID built from the row,
''' the containing control and its own unique name so rows stay distinct. CreateControls first runs
''' the row's on-load calculation, which may replace the title or hide the label, then builds a
''' styled span with an optional icon, click handler, tooltip, light window and change tracking.
''' AddControls_Generico places that span, wrapping it in a div with hover show/hide of the light
''' window when the target is a table cell. Ejecuta_Calculo_Hover runs the row-specific hover
''' calculation and returns its HTML together with its size.
''' </summary>
Public Class cControlElementoLabel_EnTablaDeComboFormulario
    Inherits cControlElementoLabel

    ''' <summary>
    ''' The row ID is passed to every calculation so results are evaluated for this row.
    ''' </summary>
    Public IdRow As String = String.Empty
    ''' <summary>
    ''' CreateControls copies this script onto the span, and AniadirControlDeCambios prefixes it
    ''' with the touch marker.
    ''' </summary>
    Public Onclick As String = String.Empty
    Public IdControlUnicoCampoformulariocontnedor As String = String.Empty

    Public Sub New(ByRef Pag As System.Web.UI.Page, ByVal aIdrow As String, ByVal aIdTab As String, ByVal aIdControlUnicoCampoformulariocontnedor As String)
        MyBase.New(Pag)
        IdRow = aIdrow
        IdTab = aIdTab
        IdControlUnicoCampoformulariocontnedor = aIdControlUnicoCampoformulariocontnedor
    End Sub

    '************************************************************************ PintarHtml
    ''' <summary>
    ''' Crea los controles y propiedades
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            Dim Titulo As String = Me.pElementoDiseno.Titulo.Trim
            ' Despite its name this holds visibility: it starts True, Calculo2LabelInfo may set it
            ' False, and then nothing is built.
            Dim IgnorarElemento As Boolean = True
            Me.Calculo2LabelInfo(Titulo, IgnorarElemento)
            Dim tSub As Boolean = _Comunes.cUtilCadena.IsNotNull(pElementoDiseno.Subtitulo)
            If Not IgnorarElemento Then Exit Sub
            'spn Control HTML
            If Span Is Nothing Then Span = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            ' For example row "5", container "C1" and name "L" give
            ' DesElementLabel_SpanContainer_5_C1_L; the same ID is stored as the design element's
            ' Ajax control name.
            Span.ID = "DesElementLabel_SpanContainer_" & IdRow + "_" & IdControlUnicoCampoformulariocontnedor + "_" + Me.NombreControlUnico
            Me.ElementoDiseno.AjaxJSInfoNombreControl = Span.ID
            ' Clearing lets a rebuild reuse the span without duplicating its children.
            Span.Controls.Clear()

            If Me.ElementoDiseno.FontInfo.FontFamily <> "" Then Span.Style("font-family") = Me.ElementoDiseno.FontInfo.FontFamily
            ' The size is applied only when it is not "0" and is numeric, converted to pixels by
            ' Fuente2Px.
            If Me.ElementoDiseno.FontInfo.Fontsize <> "0" Then If IsNumeric(Me.ElementoDiseno.FontInfo.Fontsize) Then Span.Style("font-size") = _Apunte.ConvertDim.Fuente2Px(Val(Me.ElementoDiseno.FontInfo.Fontsize), MiCom).ToString & "px"
            If Me.ElementoDiseno.FontInfo.FontBold Then Span.Style("font-weight") = "bold"
            If Me.ElementoDiseno.FontInfo.FontItalic Then Span.Style("font-style") = "italic"
            If Me.ElementoDiseno.FontInfo.FontUnderline Then Span.Style("text-decoration") = "underline"
            If Me.ElementoDiseno.FontInfo.FontColor IsNot Nothing Then Span.Style("color") = Drawing.ColorTranslator.ToHtml(Me.ElementoDiseno.FontInfo.FontColor)


            Dim tconicono = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            tconicono.Style("width") = "100%"
            tconicono.Style("display") = "inline"

            Dim codigoIcono As String = String.Empty

            '3. Obtenemos el código del icono y el título a mostrar (Separados por grupos).
            Dim TituloAMostrar As String = Titulo

            Dim TieneIcono As Boolean = False
            ' The title is split into an icon code and the text to show; an image is added only
            ' when both the code and its URL are non-empty.
            _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, Titulo.Trim, codigoIcono, TituloAMostrar)
            If Not _Comunes.cUtilCadena.IsNull(codigoIcono) Then
                Dim xImg = New System.Web.UI.HtmlControls.HtmlImage
                xImg.Attributes("class") = " PWicono PWicono_usuario "
                Dim sUrlIcono As String = _Apunte.cAppIco.UrlIcoXId_html(codigoIcono, MiCom)
                If Not _Comunes.cUtilCadena.IsNull(sUrlIcono) Then
                    xImg.Attributes("src") = sUrlIcono
                    Span.Controls.Add(xImg)
                    TieneIcono = True
                End If
            End If


            'Añadimos el campo titulo
            Span.Controls.Add(tconicono)
            Dim tspan = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            tspan.InnerText = TituloAMostrar
            tconicono.Controls.Add(tspan)

            ' This assignment resets the class to the link classes, with the design's current CSS
            ' class appended after it.
            Span.Attributes("class") = " text-links PWLink "
            If _Comunes.cUtilCadena.IsNotNull(Me.ElementoDiseno.CssClass_Actual) Then
                Span.Attributes("class") += " " & Me.ElementoDiseno.CssClass_Actual
            End If


            Dim DisableSoloLectura As Boolean = Me.ElementoDiseno.PropiedadesAvanzadas.ItemValueBool("disabled_sl", False)
            ' Only read-only together with disabled_sl true skips the click handler, and in that
            ' case the class is replaced outright, dropping the link and custom classes.
            If (SoloLectura = False) OrElse (SoloLectura And Not DisableSoloLectura) Then
                If Not _Comunes.cUtilCadena.IsNull(Me.Onclick) Then Span.Attributes("onclick") = Me.Onclick
            Else
                Span.Attributes("class") = " PWButtonDisabled "
            End If

            'Spn Icon
            If Not _Comunes.cUtilCadena.IsNull(pElementoDiseno.MsjAyuda) Then
                ' The help text is translated and shown as a tooltip above the span.
                cUtilMisc.faux_set_tooltip(pPag, Span, Me.MiCom.GetWord(pElementoDiseno.MsjAyuda, Nothing), cUtilMisc.TooltipPosition.top, "")
            End If

            ' The light window is built from the span and its inner title span;
            ' AddControls_Generico places it later.
            fAux_CrearVentanaLigera(Span, tconicono) ' Agregamos un proyector

            'Añadimos el control de cambios.
            Me.AniadirControlDeCambios()

            'Hacemos visible el control
            MyBase.CambiarModoVisible(EsVisible)
        Catch ex As Exception
            ' Errors are passed to AddInfo2Exception tagged with the method and control name.
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoLabel_EnTablaDeComboFormulario.CreateControls[" & Me.NombreControl & "]")
        End Try

    End Sub

    ''' <summary>
    ''' Agregamos el spn al contenedor en la pag.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' A span already present is not added twice; without a light window the span is simply
        ' added and nothing more is wired.
        If Ctrl.Controls.Contains(Me.Span) Then Exit Sub
        Ctrl.Controls.Add(Me.Span) ' Añadimos el span
        If Me.VentanaLigera Is Nothing Then Exit Sub
        ' In a table cell the span is moved into a full-width div holding the window, and hovering
        ' that div shows or hides it.
        If TypeOf Ctrl Is System.Web.UI.WebControls.TableCell Then
            Dim tcell As System.Web.UI.WebControls.TableCell = Ctrl
            tcell.Controls.Remove(Me.Span)
            Dim spndiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            spndiv.Style("width") = "100%"
            tcell.Controls.Add(spndiv) 'Añadimos el span
            spndiv.Controls.Add(Me.Span)
            spndiv.Controls.Add(Me.VentanaLigera)
            'Colocamos el buscador 
            Me.VentanaLigera.Attributes("class") += " dropdown-menu-right  grid " ' Que se ponga a la derecha
            spndiv.Style("position") = "inherit"
            spndiv.Attributes("onmouseover") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='block';"
            spndiv.Attributes("onmouseout") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='none';"
        Else
            'Agregamos a Span y no al contenedor
            Me.Span.Controls.Add(Me.VentanaLigera)
            ' This assignment requires the target to be an HtmlControl, otherwise it throws.
            Dim HTML_Ctrl As System.Web.UI.HtmlControls.HtmlControl = Ctrl
            Me.Span.Attributes("onmouseover") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='block';"
            Me.Span.Attributes("onmouseout") = "document.getElementById('" & Me.VentanaLigera.ID & "').style.display='none';"
        End If

    End Sub

    Protected Overrides Sub Calculo2LabelInfo(ByRef Titulo As String, ByRef visible As Boolean)
        Try
            Dim cal As _Apunte.cCalculo_EtiquetaOnLoad = Me.pElementoDiseno.Calculo_Onload
            ' With no calculation or an empty formula, the title and visibility are left as they
            ' came in.
            If cal Is Nothing OrElse _Comunes.cUtilCadena.IsNull(cal.StrCalculo) Then Exit Sub

            ' Process forms pass their catalog process to the calculation; other forms pass
            ' Nothing; both evaluate for this row.
            If TypeOf Me.MiFormulario Is _Apunte.cCatalogFormulario_Proceso Then
                cal.ActualizarResultadoCalculoParaEtiquetaEnTabla(Nothing, CType(Me.MiFormulario, _Apunte.cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormulario, , IdRow, Me.pElementoDiseno)
            Else
                cal.ActualizarResultadoCalculoParaEtiquetaEnTabla(Nothing, Nothing, Me.MiFormulario, , IdRow, Me.pElementoDiseno)
            End If
            If cal.Resultado Is Nothing Then Exit Sub
            ' Visibility follows Resultado.Visible, and the title is replaced only when
            ' ModificarCampo is set; any exception leaves the values as they stood.
            visible = Not cal.Resultado.Visible = False
            If cal.Resultado.ModificarCampo Then
                Titulo = cal.Resultado.Resultado
            End If

        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Function Ejecuta_Calculo_Hover(ByRef AltoHtml As Integer, ByRef AnchoHtml As Integer) As String

        Try
            Dim result_ As Boolean = False
            Dim MiNombre As String = Me.pElementoDiseno.Nombre

            ' Without a hover calculation, no HTML is produced.
            If Me.pElementoDiseno.Calculo_OnHover Is Nothing Then Return String.Empty

            Dim Cnd As Object = Me.pElementoDiseno.Calculo_OnHover
            Dim MensajeError As String = String.Empty

            If TypeOf Me.pElementoDiseno.MiFormularioContenedor Is _Apunte.cCatalogFormulario_Proceso Then
                Me.pElementoDiseno.Calculo_OnHover.ActualizarResultadoCalculoParaEtiquetaEnTabla_OnHover(Nothing, CType(Me.MiFormulario, _Apunte.cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormulario, MensajeError, IdRow, Me.pElementoDiseno)
            Else
                Me.pElementoDiseno.Calculo_OnHover.ActualizarResultadoCalculoParaEtiquetaEnTabla_OnHover(Nothing, Nothing, Me.MiFormulario, MensajeError, IdRow, Me.pElementoDiseno)
            End If

            Dim Parent As Object = Me.CampoContenedor
            ' The calculation is updated first, but no HTML is produced unless it contains
            ' functions.
            If Not Me.pElementoDiseno.Calculo_OnHover.ContieneFunciones Then Return String.Empty

            ' The executor runs the result functions for this row and exposes the HTML and its
            ' height and width, which are handed back through the ByRef arguments.
            Dim sbEjecutorDeFunciones As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Hover(Me.MiControlFormularioContenedor, Me, Me.pPag, Me.IdRow)
            result_ = sbEjecutorDeFunciones.EjecutarFuncionesResultado(Me.pElementoDiseno.Calculo_OnHover.FuncionesResultadoCalculo, MensajeError)

            AltoHtml = sbEjecutorDeFunciones.AltoHtml
            AnchoHtml = sbEjecutorDeFunciones.AnchoHtml
            Return sbEjecutorDeFunciones.Resultado
        Catch ex As Exception
            ' Failures are reported through TrataErrorSTATIC under the element's ID and give empty
            ' HTML.
            _Apunte.cClaseBase.TrataErrorSTATIC(ex.Message, Me.pElementoDiseno.MiCom, "Ejecuta_Hover_Asincrono:" & Me.pElementoDiseno.Id, False)
            Return String.Empty
        End Try

    End Function

    Public Overrides ReadOnly Property ComprobarCambiosAntesDeSalir As Boolean
        Get
            ' Change checking depends on the container providing a hidden touch control.
            Return Me.MiControlFormularioContenedor.Ref2HiddenControlTouch IsNot Nothing
        End Get
    End Property

    Public Overrides Sub AniadirControlDeCambios()
        If Not Me.ComprobarCambiosAntesDeSalir Then Exit Sub
        ' The label must also opt in with the advanced property "touch".
        If Not Me.pElementoDiseno.PropiedadesAvanzadas.ItemValueBool("touch", False) Then Exit Sub
        Me.Onclick = If(Span.Attributes("onclick"), String.Empty)
        ' The existing handler loses its "javascript:" prefix and is placed after the touch call,
        ' e.g. "javascript:abrir()" becomes "javascript:ElControlHaSidoTocado('hid'); abrir()".
        Me.Onclick = "javascript:ElControlHaSidoTocado('" & Me.MiControlFormularioContenedor.Ref2HiddenControlTouch.ID & "'); " & Me.Onclick.Replace("javascript:", String.Empty)
        Span.Attributes("onclick") = Me.Onclick
    End Sub

    ''' <summary>
    ''' Crear un span con Texto.: icono + Texto
    ''' </summary>
    ''' <param name="textvalue">Texto a agregar</param>
    ''' <param name="numicono">Identificador del span</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function CrearSpanTexto(ByVal textvalue As String, ByVal numicono As Integer) As System.Web.UI.HtmlControls.HtmlGenericControl
        Dim result As System.Web.UI.HtmlControls.HtmlGenericControl = Nothing

        Return result
    End Function


End Class
