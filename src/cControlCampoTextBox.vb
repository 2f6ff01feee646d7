' Builds and manages a text box for one form field on an ASP.NET page, along with its client-side
' scripts for length limits, a character counter, input masks, forbidden-character stripping and
' calculation triggers. The AddControls_* entry points call CreateControls, which rebuilds the
' container around a new TextBox T, loads its value and fills the shared fields CharCont,
' CharContContainer and fxValidator. AddControls_Generico then places the label, script, container
' and counter into the parent control, so CreateControls must run first. On postback,
' ModificarDatoProceso truncates, optionally uppercases, validates and writes the text back to
' pDatoProceso. The CambiarModo* methods later adjust T's visibility, read-only state and CSS
' classes.
Imports System.Web.UI
Imports _Comunes
Imports _Comunes.Estructuras
Imports _PWResources
Imports _Apunte
Imports _Apunte.cUtilCaracteresEspeciales


Public Class cControlCampoTextBox
    Inherits cControlCampo

    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub


#Region " DIMENSIONAR "

    ''' <summary>
    ''' Builds without absolute positioning and then applies responsive sizing after the generic
    ''' build has done its own sizing.
    ''' </summary>
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, , , EsVisible)
        pModoCreacion = eModoCreacionControl.Responsive
        DimensionarControl_Responsive()
    End Sub

    ''' <summary>
    ''' Grid cells never get a label, are never positioned and are always visible; the fixed width
    ''' is then dropped by DimensionarControl_ParaGrid.
    ''' </summary>
    Public Overrides Sub AddControls_ParaGrid(ByRef Ctrl As System.Web.UI.Control, ByVal SoloLectura As Boolean)
        AddControls_Generico(Ctrl, SoloLectura, False, False, , , True)
        pModoCreacion = eModoCreacionControl.Grid
        DimensionarControl_ParaGrid()
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        Try

            ' Runs first because it creates T, fxValidator and the counter spans that the
            ' following steps add to Ctrl.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            DimensionarControl()

            ' Children are appended in this order: label, length-check script, container, and then
            ' the counter and its script.
            If IncluirLabel Then
                Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If
            If fxValidator IsNot Nothing Then
                Ctrl.Controls.Add(fxValidator)
            End If

            Ctrl.Controls.Add(Contenedor)

            ' Both spans exist only when AniadirContadorDeCaracteres ran, which needs a maximum
            ' length above zero and the counter option enabled.
            If (CharContContainer IsNot Nothing) And (CharCont IsNot Nothing) Then
                Dim lnPos As String
                If MiFormulario.PA_Responsive Then
                    ' The "pos" attribute is set only by the non-positioned branch of
                    ' AniadirContadorDeCaracteres; it is read here and removed so it is not
                    ' rendered.
                    lnPos = CharContContainer.Attributes.Item("pos")
                    CharContContainer.Attributes.Remove("pos")
                    With CharContContainer.Attributes
                        .Item("class") &= " CharResp "
                        ' The minimalist style ignores the configured position and always puts the
                        ' counter inside the container as its first child.
                        If MiFormulario.Estilo = cCatalogFormulario.eEstiloTabs.PredeterminadoMinimalista Then
                            .Item("class") &= " inside "
                            Contenedor.Controls.AddAt(0, CharContContainer)
                        Else
                            Select Case lnPos

                                ' "bottom-right" places the counter after the container, while
                                ' "top-right" and "inside" insert it before the text box inside
                                ' the container.
                                Case "bottom-right"
                                    .Item("class") &= " inborder "
                                    Ctrl.Controls.Add(CharContContainer)
                                Case "top-right"
                                    .Item("class") &= " inborder "
                                    Contenedor.Controls.AddAt(0, CharContContainer)
                                Case "inside"
                                    .Item("class") &= " inside "
                                    Contenedor.Controls.AddAt(0, CharContContainer)

                            End Select
                        End If

                    End With

                Else
                    ' Outside responsive forms the counter follows the container, and its
                    ' placement comes from the styles set in AniadirContadorDeCaracteres.
                    Ctrl.Controls.Add(CharContContainer)
                End If

                ' Hooks the counter span to the text box through a client-side limiter call, using
                ' the MaxLength that CreateControls set from TxtMaxLength.
                Ctrl.Controls.Add(fAux_Script("var elem = $(""#" & CharCont.ID & """);$(""#" & T.ID & """).limiter(" & T.MaxLength.ToString() & ", elem);"))
            End If

            ' Adds a line break only for flowing (non-positioned) layouts that are not rendered at
            ' the first level.
            If Not Posicionar And ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.PrimerNivel Then fAux_SaltoLinea(Ctrl)

        Catch ex As Exception
            ' ViewState-related exceptions are ignored; any other exception gets this control and
            ' the field name attached through AddInfo2Exception.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                AddInfo2Exception(Me, ex, "cControlCampoTextBox.AddControls[" & CampoFormulario.Nombre & "]")
            End If

        End Try

    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        ' Stores the options before the null check, so they are recorded even when no field is
        ' assigned.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        If (pCampoFormulario Is Nothing) Then Exit Sub
        ' Clearing the container lets repeated calls replace the text box instead of stacking a
        ' new one next to the old one.
        Contenedor.Controls.Clear()
        Contenedor.ID = "CONT_" & NombreControlUnico
        Contenedor.Attributes.Add("class", CampoFormulario.cssClass_Modif)

        T = New WebControls.TextBox
        Contenedor.Controls.Add(T)
        ' Resetting these means only the current build decides whether a counter or a length-check
        ' script is added.
        CharCont = Nothing
        fxValidator = Nothing
        T.ID = "TXT_" & NombreControlUnico
        ' The class list depends on whether the field is mandatory, has an error, is read-only and
        ' should show changes.
        T.CssClass = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Me.Editable, SenialarCambios)
        T.ReadOnly = Not Me.Editable

        ' AsignarValor writes into T, so it has to run after T is created.
        Me.AsignarValor()
        If NumericTxt Then
            T.Attributes.Add("onkeypress", "javascript:solonum_Txt(event,this);")
        End If

        ' Absolute position is the field's offset plus the base offset, for example fControlLeft
        ' 120 and LeftBase 10 give left "130px".
        If Posicionar Then
            Contenedor.Style.Item("position") = "absolute"
            Contenedor.Style.Item("left") = (fControlLeft + LeftBase).ToString & "px"
            Contenedor.Style.Item("top") = (fControlTop + TopBase).ToString & "px"
        End If

        T.Style.Item("cursor") = "text"
        ' Starts as a single line; the password and multiline checks below may change this.
        T.TextMode = WebControls.TextBoxMode.SingleLine

        If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()

        ' A length of zero or less means no limit, so no MaxLength, counter or length script is
        ' added.
        Dim lnMaxChar As Integer
        lnMaxChar = TxtMaxLength
        If lnMaxChar > 0 Then
            T.MaxLength = lnMaxChar
            AniadirContadorDeCaracteres(lnMaxChar, LeftBase, TopBase, Posicionar)
        End If

        If Password Then
            T.TextMode = WebControls.TextBoxMode.Password
        Else
            ' Multiline applies to long text, or to short text taller than 30 px (31 switches, 30
            ' stays single-line); the sizing methods repeat the same test.
            If pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoLargo Or (pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoCorto And Me.fControlHeight > 30) Then
                T.TextMode = WebControls.TextBoxMode.MultiLine

                If lnMaxChar > 0 Then

                    ' ASP.NET does not render MaxLength for a multiline text box, so per-control
                    ' functions enforce the limit on key, blur and hover events.
                    T.Attributes.Add("onkeydown", "javascript:CheCkMaxLENGTHfx_1" & Me.NombreControlUnico & "(this,event);")
                    T.Attributes.Add("onkeyup", "javascript:CheCkMaxLENGTHfx_2" & Me.NombreControlUnico & "(this);")
                    ' Prefixes the truncation to the onblur already set by the counter, so hiding
                    ' the counter still happens.
                    T.Attributes.Add("onblur", "javascript:CheCkMaxLENGTHfx_2" & Me.NombreControlUnico & "(this); " & T.Attributes.Item("onblur"))
                    T.Attributes.Add("onmouseover", "javascript:CheCkMaxLENGTHfx_2" & Me.NombreControlUnico & "(this);")

                    Dim lnFx, lnFx2 As String

                    ' The control name is substituted into the function names so several text
                    ' boxes on one page do not clash; for example, with a limit of 200, fx_1
                    ' blocks typing at 200 characters and fx_2 cuts longer text back to 200.
                    lnFx = FUNCTION_MAXLENGTH1.Replace("[SUSTITUIRNOMBRECONTROL]", Me.NombreControlUnico)
                    lnFx = lnFx.Replace("[SUSTITUIRMAXLENGTH]", lnMaxChar.ToString())

                    lnFx2 = FUNCTION_MAXLENGTH2.Replace("[SUSTITUIRNOMBRECONTROL]", Me.NombreControlUnico)
                    lnFx2 = lnFx2.Replace("[SUSTITUIRMAXLENGTH]", lnMaxChar.ToString())

                    ' Kept in fxValidator so AddControls_Generico adds the script to Ctrl ahead of
                    ' the container.
                    fxValidator = fAux_Script(lnFx & " " & lnFx2)
                End If
            End If
        End If

        'Queremos que un este campo pueda lanzar un cálculo sin necesidad de pulsar en el botoón Reciente.
        Dim NecesitaProcessing_All As Boolean = False

        ' Asynchronous calculation replaces postback: the trigger code is appended to any existing
        ' onchange, and the flag stops the server-side postback path below; on Explorer, clearing
        ' the box fires change through oninput.
        If Habilitado_CalculosAsincronos(MiCom, pPag) AndAlso CampoFormulario.DisparaCalculo_Asincrono() Then
            T.AutoPostBack = False
            With T.Attributes
                .Item("onchange") = .Item("onchange") & " " & Me.onchanche_jsCode_DispararCalculoAsincrono_
            End With
            NecesitaProcessing_All = True
            If MiCom.EsExplorer Then T.Attributes.Add("oninput", "if(!this.value){$(this).change();}") ' para capturar evento borrar (evento preverter)
        End If

        ' Without asynchronous calculation, a field that drives calculations posts back and runs
        ' EjecutaCalculo_Event on TextChanged.
        If CampoFormulario.ProvocaCalculo And Not NecesitaProcessing_All Then 'Cálculos asíncronos
            T.AutoPostBack = True
            AddHandler T.TextChanged, AddressOf EjecutaCalculo_Event
        End If

        ' Each option covers one field type: the first short text, the second long text.
        If (MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") And pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoCorto) Or
           (MiCom.Habilitado("FORMATO_TEXTOLARGO_MAYUSCULAS") And pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoLargo) Then
            'ADD MAYUS
            T.Style.Add("text-transform", "uppercase")
        End If

        '--- comprobar caracteres prohibidos
        'lista de caracteres rpohibidos --> SEGURIDAD_CARACTERES_PROHIBIDOS				
        AddPlaceHolder(T)

        '---- Jquery mask
        If (CampoFormulario.PropiedadesAvanzadas.Contains("jquerymask")) Then

            ' A mask takes precedence, so fields with one never get the forbidden-character
            ' stripping; '~' in the mask stands for an optional + or -.
            faux_AddMaskLibrary(pPag)

            Dim JsScript As String = "$('#" & T.ID & "').mask('" & CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("jquerymask", String.Empty) & "',{translation:  {'~': {pattern: /[+-]/, optional: true}}});"
            pPag.Controls.Add(fAux_Script(JsScript))
        ElseIf MiCom.Habilitado("SEGURIDAD_CARACTERES_PROHIBIDOS") AndAlso pPag.FindControl("MaskAllTextBoxes") Is Nothing Then

            Dim lsLista As String
            ' A field-level "blacklist" overrides the configured list; the whole block is skipped
            ' when the page already has a MaskAllTextBoxes control.
            lsLista = CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("blacklist", String.Empty)
            If cUtilCadena.IsNull(lsLista) Then lsLista = MiCom.Get_ConfigValue2String("SEGURIDAD_CARACTERES_PROHIBIDOS")

            lsLista = _Apunte.cUtilCaracteresEspeciales.ListaFinalDeCaracteresProhibidos(lsLista)

            If cUtilCadena.IsNotNull(lsLista) Then
                Dim lsCarPro As New System.Text.StringBuilder
                ' Each regex metacharacter is escaped so it is literal inside the character class,
                ' for example "a-b" becomes "a\-b" instead of a range.
                Dim RegExMetaCaracteres As String = ".^$*+?()[{\|}]-"
                Dim ca As Char
                For Each ca In lsLista
                    lsCarPro.Append(IIf(RegExMetaCaracteres.Contains(ca), "\", String.Empty) & ca)
                Next
                ' Forbidden characters are stripped on both keyup and blur, which also catches
                ' pasted text.
                Dim lsJsScript As String = "$('#" & T.ID & "').keyup(function(e){this.value = this.value.replace(/[" & lsCarPro.ToString() & "]/g, ''); }).blur(function(e){this.value = this.value.replace(/[" & lsCarPro.ToString() & "]/g, ''); });"
                pPag.Controls.Add(fAux_Script(lsJsScript))

            End If
        End If


        ' Runs last because TabularconEnter checks the final TextMode.
        CambiarModoVisible(EsVisible)
        TabularconEnter()

    End Sub

    ''' <summary>
    ''' The previous width is kept as min-width and the box fills its cell; only multiline-sized
    ''' fields also stretch to full height.
    ''' </summary>
    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        pModoCreacion = eModoCreacionControl.Responsive
        If T Is Nothing Then Exit Sub
        T.Style.Item("min-width") = T.Style.Item("width")
        T.Style.Item("width") = "100%"

        If pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoLargo Or (pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoCorto And Me.fControlHeight > 30) Then
            T.Style.Item("height") = "100%"
        End If
    End Sub

    ''' <summary>
    ''' Sets fixed pixel sizes; height is set only for the same multiline case used in
    ''' CreateControls.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        If T Is Nothing Then Exit Sub
        T.Style.Item("width") = Me.fControlWidth.ToString & "px"
        If pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoLargo Or (pCampoFormulario.Tipo.TipoCampo = _Apunte.eTipoCampoformulario.TextoCorto And Me.fControlHeight > 30) Then
            T.Style.Item("height") = Me.fControlHeight.ToString & "px"
        End If

    End Sub

    ''' <summary>
    ''' The old width becomes min-width, so grid columns can grow but not shrink below it.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ParaGrid()
        If T Is Nothing Then Exit Sub
        T.Style.Item("min-width") = T.Style.Item("width")
        T.Style.Remove("width")
    End Sub

#End Region


    ''' <summary>
    ''' Returns the field's LongitudCaracteres directly; callers treat zero or less as unlimited.
    ''' </summary>
    Public ReadOnly Property TxtMaxLength() As Integer
        Get
            Dim X As Integer
            X = pCampoFormulario.LongitudCaracteres
            Return X
        End Get
    End Property

    Public ReadOnly Property Password() As Boolean
        Get
            Return pCampoFormulario.Password
        End Get
    End Property


#Region " Contador de caracteres "

    ''' <summary>
    ''' Needs the CONFIG_CAMPO_TEXTO_CONTADOR option; its value is the default position, a field
    ''' "charcont" property overrides it, and "none" or empty disables the counter.
    ''' </summary>
    Public Overridable Sub AniadirContadorDeCaracteres(ByVal MaxChar As Integer, ByVal LeftBase As Integer, ByVal TopBase As Integer, ByVal Posicionar As Boolean)

        If Not MiCom.Habilitado("CONFIG_CAMPO_TEXTO_CONTADOR") Then Exit Sub
        Dim lsPos As String = MiCom.Get_ConfigValue2("CONFIG_CAMPO_TEXTO_CONTADOR").ToLower.Trim
        lsPos = pCampoFormulario.PropiedadesAvanzadas.ItemValueSTR("charcont", lsPos).ToLower.Trim
        'si es nada --> no metemos contador de carecteres
        If lsPos = "none" Then Exit Sub
        If cUtilCadena.IsNull(lsPos) Then Exit Sub

        CharContContainer = New HtmlControls.HtmlGenericControl("span")
        CharCont = New HtmlControls.HtmlGenericControl("span")

        CharContContainer.Controls.Add(CharCont)

        ' Positioned counters sit relative to the field: top-right is 11 px above it; bottom-right
        ' is below it, e.g. top 100 and height 20 give "125px"; any other value sits 5 px inside,
        ' above the text box.
        If Posicionar Then

            CharContContainer.Style.Item("position") = "absolute"
            CharContContainer.Style.Item("left") = (fControlLeft + LeftBase).ToString & "px"

            Select Case lsPos

                Case "top-right"
                    CharContContainer.Style.Item("top") = (fControlTop + TopBase - 11).ToString & "px"
                Case "bottom-right"
                    CharContContainer.Style.Item("top") = (fControlTop + ControlHeight + TopBase + 5).ToString & "px"
                Case Else 'inside
                    CharContContainer.Style.Item("top") = (fControlTop + TopBase + 5).ToString & "px"
                    CharContContainer.Style.Item("z-index") = "2"


            End Select

        Else
            'el posicionamiento lo haremos por css
            CharContContainer.Style.Item("position") = "relative"
            CharContContainer.Style.Item("left") = "-" & CharContContainer.Style.Item("width") & "px"
            ' Read and removed by AddControls_Generico for responsive forms.
            CharContContainer.Attributes.Add("pos", lsPos)
        End If


        ' Starts hidden and is shown by T's onfocus handler below.
        CharContContainer.Style.Item("display") = "none"

        CharContContainer.Style.Item("width") = ControlWidth.ToString & "px"
        CharContContainer.Style.Item("text-align") = "right"


        CharContContainer.Attributes.Add("class", " PWTextBox_ContChar ")
        CharContContainer.Attributes.Add("title", MiCom.GetWord("¬Contador de caracteres"))

        CharContContainer.ID = "TextCharcontcont_" & NombreControlUnico
        CharCont.Style.Item("float") = "right"
        CharCont.ID = "TextCharcont_" & NombreControlUnico

        ' The counter appears on focus only when the box is not read-only and hides again on blur.
        T.Attributes.Add("onfocus", "if (! $(" & T.ID & ").is('[readonly]') ) {  $('#" & CharContContainer.ID & "').css('display', 'block'); }")
        T.Attributes.Add("onblur", "$('#" & CharContContainer.ID & "').css('display', 'none');")

        T.CssClass &= " PWConContador "
    End Sub

#End Region


#Region " DATOS "

    ''' <summary>
    ''' A process value takes precedence; Nothing shows as empty text, and without a process value
    ''' the field's default is used; this always returns True.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean


        If pDatoProceso IsNot Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                T.Text = ""
            Else
                T.Text = pDatoProceso.ObjValor.ToString()
            End If
        Else

            If pCampoFormulario.ValorXdefecto <> "" Or pCampoFormulario.ValorXdefecto IsNot Nothing Then
                T.Text = pCampoFormulario.ValorXdefecto
            Else
                T.Text = ""
            End If

        End If

        Return True
    End Function

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean

        Dim max As Integer

        max = TxtMaxLength
        ' Truncates text over the limit before validation, for example a limit of 5 turns
        ' "abcdefg" into "abcde".
        If max > 0 Then
            If T.Text.Length() > max Then
                T.Text = T.Text.Substring(0, max)
            End If
        End If


        ' This uppercases the stored value for any field type but a password when the option is
        ' on. The CSS text-transform in CreateControls only changes how the text is displayed.
        If MiCom.Habilitado("FORMATO_TEXTO_MAYUSCULAS") AndAlso T.TextMode <> WebControls.TextBoxMode.Password Then T.Text = T.Text.ToUpper

        ' Passwords skip the forbidden-character check; for other text a failed check returns
        ' False without storing anything.
        If T.TextMode = WebControls.TextBoxMode.Password OrElse
            ValidarCaracteresProhibidos(T.Text, Mensaje, cUtilCaracteresEspeciales.CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO) Then

            ' Numeric fields reject decimal separators and non-numeric text, for example "12,5";
            ' empty text passes this check.
            If NumericTxt AndAlso (T.Text.Contains(".") Or T.Text.Contains(",") Or Not IsNumeric(T.Text)) AndAlso cUtilCadena.IsNotNull(T.Text) Then
                Mensaje &= pCampoFormulario.Titulo & ":" & MiCom.GetWord("¬no es un dato numérico válido") & " ['" & T.Text & "']" & vbCrLf
                pAuxErrorDeFormato("¬no es un dato numérico válido")
                Return False
            End If

            ' Plain text is stored as-is, even when empty, while an empty numeric field is stored
            ' as DBNull.
            If Not NumericTxt Then
                pDatoProceso.ObjValor = T.Text
            Else
                pDatoProceso.ObjValor = IIf(cUtilCadena.IsNull(T.Text), DBNull.Value, T.Text)
            End If

            Return True

        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Nothing, DBNull and an empty string all count as empty; pDatoProceso itself must be set.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            If pDatoProceso.ObjValor Is Nothing Or pDatoProceso.ObjValor Is DBNull.Value Then
                Return True
            ElseIf pDatoProceso.ObjValor.ToString = String.Empty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Protected Sub T_TextChanged(ByVal Sender As Object, ByVal e As System.EventArgs)

    End Sub

#End Region


#Region "CONTROLES"

    ' Controles Web para preguntas Textbox
    Protected T As System.Web.UI.WebControls.TextBox

#End Region


#Region " MODOS "

    ''' <summary>
    ''' Controls used in asynchronous calculation are only hidden with CSS so they stay in the
    ''' rendered page; others use Visible, which removes T from the output.
    ''' </summary>
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        Dim lsDisp As String = "none"
        If value Then lsDisp = "inline"

        If T Is Nothing Then Exit Sub

        If SoyObjetoDeCalculo_Asincrono Then
            ' Zona Rayada
            T.Style.Item("display") = lsDisp
        Else
            T.Visible = value
        End If


    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If T Is Nothing Then Exit Sub
        ' A forced read-only field can never be made editable here, although setting it to
        ' read-only is still allowed.
        If ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        ' Keeps the field, T, pSoloLectura and the disabled CSS class in step.
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.Sololectura_ = SLvalue
        T.ReadOnly = SLvalue
        pSoloLectura = SLvalue

        If SLvalue Then
            T.CssClass = cAppCSS.AddClass(T.CssClass, " PWTextBoxDisabled ")
        Else
            T.CssClass = cAppCSS.RemoveClass(T.CssClass, " PWTextBoxDisabled ")
        End If
    End Sub

    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))
        MyBase.CambiarModoObligatorio(OBlvalue)

        ' A Nothing value is treated as False, so the mandatory class is removed.
        If OBlvalue Then
            T.CssClass = cAppCSS.AddClass(T.CssClass, " PWTextBoxObligatorio ")
        Else
            T.CssClass = cAppCSS.RemoveClass(T.CssClass, " PWTextBoxObligatorio ")
        End If

    End Sub

    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        Dim ls As String = T.CssClass
        If ls Is Nothing Then ls = String.Empty
        ' Removes this level's class and collapses double spaces, then re-adds the class only when
        ' ConError is set, so repeated calls never duplicate it.
        ls = T.CssClass.Replace(Me.Item(NivelError), String.Empty).Replace("  ", " ")
        If ConError Then ls &= " " & Me.Item(NivelError)
        T.CssClass = ls
    End Sub


    Public Overrides Sub AniadirControlDeCambios()
        If Not ComprobarCambiosAntesDeSalir Then Exit Sub

        ' Uses Add, which replaces any earlier onchange; CreateControls calls this before
        ' appending the asynchronous-calculation code.
        T.Attributes.Add("onchange", " document.getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';")
    End Sub

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' Produces JavaScript that reads the box's value and, when it is not null, pushes the
        ' column name (single quotes doubled) and the value into Bloque.Formulario.campo.
        ControlCalculo_JsParaAjax = "CValue=get_cControlCampoInputText('" & Me.NombreControlUnico & "'); if(CValue!=null){" & _
                                    "dato = new Object(); dato['@id']='" & DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
    End Function


    Public ReadOnly Property NumericTxt() As Boolean
        Get
            Return CampoFormulario.PropiedadesAvanzadas.ItemValueBool("numerictxt", False)
        End Get
    End Property

    ''' <summary>
    ''' Enter moves to the next field only in single-line boxes, so multiline boxes keep Enter for
    ''' new lines; the marker class is added either way.
    ''' </summary>
    Protected Overrides Sub TabularconEnter()
        If TABULAR_CON_ENTER_HABILITADO = False Then Exit Sub
        If T.TextMode <> WebControls.TextBoxMode.MultiLine Then
            T.Attributes.Item("onkeypress") &= "javascript:tabular(event,this)"
        End If
        T.CssClass = cAppCSS.AddClass(T.CssClass, " PWTABENTER ")
    End Sub

#End Region

    Protected CharCont As HtmlControls.HtmlGenericControl
    Protected CharContContainer As HtmlControls.HtmlGenericControl
    Protected fxValidator As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Once the length reaches the limit, passes the key event to solo_caracter_de_control.
    ''' </summary>
    Protected Const FUNCTION_MAXLENGTH1 As String = " function CheCkMaxLENGTHfx_1[SUSTITUIRNOMBRECONTROL](lnGxTxboxControl,evento){  if (lnGxTxboxControl.value.length>=[SUSTITUIRMAXLENGTH])  { solo_caracter_de_control(evento);} }"
    ''' <summary>
    ''' Cuts the value back to the limit when it is longer, which covers pasted text.
    ''' </summary>
    Protected Const FUNCTION_MAXLENGTH2 As String = " function CheCkMaxLENGTHfx_2[SUSTITUIRNOMBRECONTROL](lnGxTxboxControl){  if (lnGxTxboxControl.value.length>[SUSTITUIRMAXLENGTH])  {  lnGxTxboxControl.value=lnGxTxboxControl.value.substring(0,[SUSTITUIRMAXLENGTH]); } }"

End Class
