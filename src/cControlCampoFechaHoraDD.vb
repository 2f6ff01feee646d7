' Renders a date-and-time form field as a date text box beside a dropdown span that holds a masked
' hour input, a caret and a menu of selectable hours. It builds the server controls and the inline
' jQuery that enables or disables them. The width properties split the field's configured width
' between the date input, the hour input and the caret, and the create routine reads them while
' laying out a one-row, two-cell table inside the container. The required and error methods later
' restyle the span and hour input built by the create routine.
Imports System.Web.UI
Imports _PWResources

Public Class cControlCampoFechaHoraDD
    Inherits cControlCampoFechaHora
    Sub New(ByRef P As Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' After the base grid layout is built, " grid " is appended to whatever class the container
    ''' already carries.
    ''' </summary>
    Public Overrides Sub AddControls_ParaGrid(ByRef Ctrl As System.Web.UI.Control, SoloLectura As Boolean)
        MyBase.AddControls_ParaGrid(Ctrl, SoloLectura)
        With Contenedor.Attributes
            .Item("class") = .Item("class") & " grid "
        End With
    End Sub
    ''' <summary>
    ''' Pixels reserved for the dropdown caret; the three width properties below all subtract or add
    ''' this amount.
    ''' </summary>
    Public Const ANCHOCARET As Integer = 22
    ''' <summary>
    ''' Initialised here so the span is not Nothing before the create routine replaces it with a
    ''' fresh element.
    ''' </summary>
    Protected SpanDD As New HtmlControls.HtmlGenericControl("span")

    Protected Overrides ReadOnly Property AnchoHora_CssStyle_Width(ModoEditable As Boolean) As String
        Get

            ' In web rendering or grid creation the hour width is relative: editable gives
            ' "calc(100% - 22px)", leaving room for the caret, and read-only fills 100%. Otherwise
            ' it is a fixed pixel width, "45px" when editable and "67px" when read-only.
            If Me.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.ModoWeb Or Me.pModoCreacion = eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & ANCHOCARET.ToString & "px)", "100%")
            End If

            Return Me.AnchoInputHora(ModoEditable).ToString & "px"
        End Get
    End Property

    ''' <summary>
    ''' Date input width is what remains of ControlWidth after the hour part. For example,
    ''' ControlWidth 200 gives 200-24-45-22 = 109 when editable and 200-67 = 133 when read-only,
    ''' with floors of 60 and 84.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInutFecha(ModoEditable As Boolean) As Integer
        Get
            Dim Retorno As Integer

            If ModoEditable Then
                ' Con Caret
                Retorno = Me.ControlWidth - 24 - Me.AnchoInputHora(True) - ANCHOCARET
                If Retorno < 60 Then Retorno = 60

            Else
                '   Hay que reservar más hueco para el Caption
                Retorno = Me.ControlWidth - Me.AnchoInputHora(False)
                If Retorno < 84 Then Retorno = 84


            End If

            Return Retorno
        End Get
    End Property

    ''' <summary>
    ''' Read-only adds the caret width (45+22 = 67) because the caret is hidden then and the hour
    ''' input takes over its space, as the deactivate script does.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInputHora(ModoEditable As Boolean) As Integer
        Get
            Return 45 + IIf(ModoEditable, 0, ANCHOCARET)
        End Get
    End Property

    ''' <summary>
    ''' The container is never narrower than 151px; for example, ControlWidth 120 renders as 151px.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal As Integer
        Get
            Dim Ancho As Integer = ControlWidth
            Dim Minimo As Integer = 151

            If Ancho < Minimo Then Ancho = Minimo

            Return Ancho
        End Get

    End Property


    Protected Overrides Sub pJS_CreateControls(Optional soloLectura As Boolean = False, Optional posicionar As Boolean = True, Optional incluirLabel As Boolean = True, Optional topBase As Integer = 0, Optional leftBase As Integer = 0, Optional esVisible As Boolean = True)
        If pCampoFormulario Is Nothing Then Return


        ' Options are saved before the type check, so they are recorded even when the field turns
        ' out not to be date-time and nothing is rendered.
        GuardaUltimasOpciones(soloLectura, posicionar, incluirLabel, topBase, leftBase, esVisible)


        If Me.pCampoFormulario.Tipo(False).TipoCampo <> _Apunte.eTipoCampoformulario.FechaHora Then Return

        Dim LiteralScript As String
        Dim Ul As Web.UI.HtmlControls.HtmlGenericControl


        Dim Horario As Dictionary(Of Integer, String)
        Dim sbHour As System.Text.StringBuilder

        Dim Tabla As HtmlControls.HtmlTable
        Dim titem As Integer

        Dim Valor As String = String.Empty
        Dim ValorHora As String = String.Empty
        Dim ConZonaHoraria As Boolean


        '   Cargamos Valor
        If pDatoProceso IsNot Nothing Then
            ' Without data or a value both strings stay empty, leaving the inputs blank; the field
            ' decides whether to convert to the time zone.
            If pDatoProceso.ObjValor IsNot Nothing Then
                ConZonaHoraria = CampoFormulario.Convertir_Fecha_A_ZonaHoraria
                Valor = DatoFecha.ToStringSoloFecha(ConZonaHoraria)
                ValorHora = DatoFecha.ToStringSoloHora(ConZonaHoraria)
            End If
        End If

        '   Input
        Me.Contenedor.Controls.Clear()


        ' Element ids all derive from NombreControlUnico (CONT_, DATTXT_, DD_, DATTXT_..._Hora).
        ' The jQuery builders below rebuild the same ids, so a prefix changed here must change
        ' there too.
        Me.Contenedor.ID = "CONT_" & Me.NombreControlUnico
        Me.Contenedor.Style("vertical-align") = "top"
        Me.Contenedor.Style("white-space") = "nowrap"
        Me.Contenedor.Attributes.Item("class") = " PW_datehour " & CampoFormulario.cssClass_Modif
        Me.Contenedor.Style.Item("width") = String.Concat(Me.AnchoTotal.ToString, "px")
        Me.InputText = New HtmlControls.HtmlInputText

        Me.InputText.ID = "DATTXT_" & Me.NombreControlUnico
        Me.InputText.Value = Valor
        InputText.Style.Item("width") = AnchoInputFecha_CssStyle_Width(Editable)

        Me.InputText.Attributes.Item("class") = cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios) & " PWFechaHora_Fecha "
        ' grupofecha is inserted only if the class string contains exactly " form-control
        ' PWTextBox " with those spaces.
        Me.InputText.Attributes.Item("class") = InputText.Attributes.Item("class").Replace(" form-control PWTextBox ", " grupofecha form-control PWTextBox ")


        '   Este span será el que se tenga que mostrar o no si es obligatorio o no.   Por defecto el DD oblogatorio
        SpanDD = New HtmlControls.HtmlGenericControl("span")
        SpanDD.Attributes.Item("class") = " dropdown-toggle " & cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios)
        SpanDD.Style("width") = "100%"
        SpanDD.ID = "DD_" & Me.NombreControlUnico
        ' ASP.NET moves a control when it is added to a second parent, so this span ends up in the
        ' table's second cell once it is added there below.
        Me.Contenedor.Controls.Add(SpanDD)


        InputTextHora = New Web.UI.HtmlControls.HtmlInputText

        Me.InputTextHora.Value = ValorHora
        Me.InputTextHora.Style.Item("width") = Me.AnchoHora_CssStyle_Width(Me.Editable)
        InputTextHora.ID = InputText.ID & "_Hora"
        Me.InputTextHora.Attributes.Item("class") = " PW_hourpart  PWDDtextbox "
        InputTextHora.Attributes.Item("placeholder") = "__:__"
        SpanDD.Controls.Add(InputTextHora)
        SpanDD.Controls.Add(cUtilMisc.Util_CrearCaret())



        ' Named per-control functions let other script enable or disable this field by its unique
        ' name.
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarFechaHora" & Me.NombreControlUnico & "() {" & Me.pJQuery_Activarcontrol & "}"))
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarFechaHora" & Me.NombreControlUnico & "() {" & Me.pJQuery_Desactivarcontrol & "}"))


        Tabla = cUtilMisc.CrearHtmlTable(1, 2)
        Tabla.Attributes.Item("class") = "PWFechaHora"
        Tabla.Style.Item("vertical-align") = "bottom"
        Tabla.Style.Item("width") = "100%"


        Tabla.Rows(0).Cells(0).Controls.Add(InputText)
        Tabla.Rows(0).Cells(1).Controls.Add(SpanDD)

        '   Css
        Tabla.Rows(0).Cells(0).Style.Item("display") = "table-cell"
        Tabla.Rows(0).Cells(1).Style.Item("display") = "table-cell"


        ' Only editable fields get the document-ready activation and the data-toggle attribute.
        ' Read-only fields get disabled inputs and no toggle, so the menu cannot open.
        If Me.Editable Then
            If ComprobarCambiosAntesDeSalir Then
                AniadirControlDeCambios()
            End If

            Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("$(function(){ ActivarFechaHora" & Me.NombreControlUnico & "(); });"))
            '   Para que haga wrap y se adapte al ancho del control puesto en diseño
            Me.Contenedor.Style.Item("white-space") = "nowrap"
            SpanDD.Attributes.Item("data-toggle") = "dropdown"
        Else
            '   Se que coge el formato del input text
            InputText.Disabled = True
            InputTextHora.Disabled = True
        End If

        Tabla.Rows(0).Cells(0).Attributes.Item("class") = CampoFormulario.cssClass_Modif
        Tabla.Rows(0).Cells(1).Attributes.Item("class") = CampoFormulario.cssClass_Modif & " PWDropdownList dropdown "


        ' Minimum widths: 84px for the date cell and 67px for the hour cell, matching the
        ' read-only hour width.
        Tabla.Rows(0).Cells(0).Style.Item("min-width") = 76 + 8 & "px"
        Tabla.Rows(0).Cells(1).Style.Item("min-width") = 67 & "px"

        Tabla.Rows(0).Cells(1).Style.Item("width") = 67 & "px"


        '   Se añade hora
        Me.Contenedor.Controls.Add(Tabla)
        Ul = New HtmlControls.HtmlGenericControl("div")
        Ul.Attributes.Item("class") = " dropdown-menu "

        ' Times come from the field's date value at Hour_Lapse intervals. A first empty item lets
        ' the user clear the hour, and each item passes the hour input's id to
        ' hora_dropdown_Select.
        Horario = Me.DatoFecha.Horario(Me.Hour_Lapse, -1, -1)
        sbHour = New System.Text.StringBuilder("<ul>")
        sbHour.AppendLine("<li><a class='dropdown-item  PWArbolTitulo ' href='#' onclick='hora_dropdown_Select(""" & Me.InputTextHora.ID & """,this);'></a></li>")
        For Each titem In Horario.Keys
            sbHour.AppendLine("<li><a class='dropdown-item  PWArbolTitulo ' href='#' onclick='hora_dropdown_Select(""" & Me.InputTextHora.ID & """,this);'>" & Horario(titem) & "</a></li>")
        Next
        sbHour.AppendLine("</ul>")

        Ul.InnerHtml = sbHour.ToString
        Tabla.Rows(0).Cells(1).Controls.Add(Ul)

        ' Absolute placement adds the caller's base offsets to the control's own position.
        If posicionar Then
            Contenedor.Style.Item("position") = "absolute"
            Contenedor.Style.Item("left") = (Me.ControlLeft + leftBase).ToString & "px"
            Contenedor.Style.Item("top") = (Me.ControlTop + topBase).ToString & "px"
        End If

        Me.AddPlaceHolder(InputText)

        ' The mask library is registered before the script that applies the '00:00' mask to the
        ' hour input.
        cUtilMisc.faux_AddMaskLibrary(Me.pPag)

        LiteralScript = "$('#" & Me.InputTextHora.ID & "').mask('00:00');"
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script(LiteralScript))


        ' These functions carry the same bodies as the ActivarFechaHora and DesactivarFechaHora
        ' functions, under Hora names.
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarHora" & Me.NombreControlUnico & "() {" & Me.pJQuery_Activarcontrol & "}"))
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarHora" & Me.NombreControlUnico & "() {" & Me.pJQuery_Desactivarcontrol & "}"))


    End Sub

    Protected Overrides Function pJQuery_Activarcontrol() As String
        Dim Retorno As String


        ' The date builder receives the full DATTXT_ id, while the hour builder receives the bare
        ' unique name because it adds its own DD_ and DATTXT_ prefixes.
        Retorno = pJQuery_ActivarcontrolFecha("DATTXT_" & Me.NombreControlUnico) & vbCrLf & pJQuery_ActivarcontrolHora(Me.NombreControlUnico)


        Return Retorno
    End Function
    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        Dim Retorno As String

        Retorno = pJQuery_DesActivarcontrolFecha("DATTXT_" & Me.NombreControlUnico) & vbCrLf & pJQuery_DesactivarcontrolHora(Me.NombreControlUnico)
        Return Retorno
    End Function

    Protected Overrides Function pJQuery_DesactivarcontrolHora(Idcontrol As String) As String
        ' Mirrors read-only rendering: no toggle, the hour input at read-only width and the caret
        ' hidden.
        Return "$('#DD_" & Idcontrol & "').removeAttr('data-toggle');" & vbCrLf &
                " $('#DATTXT_" & Idcontrol & "_Hora').css('width','" & Me.AnchoHora_CssStyle_Width(False) & "'); " &
                " $('#DD_" & Idcontrol & " .caret').hide();"
    End Function

    Public Overrides Function pJQuery_ActivarcontrolHora(Idcontrol As String) As String
        ' Restores the editable state: the toggle is re-enabled, the width is narrowed to leave
        ' room for the caret, and the caret is shown again.
        Return "$('#DD_" & Idcontrol & "').attr('data-toggle','dropdown');" & vbCrLf &
                " $('#DATTXT_" & Idcontrol & "_Hora').css('width','" & Me.AnchoHora_CssStyle_Width(True) & "'); " &
                " $('#DD_" & Idcontrol & " .caret').show();"
    End Function


    Public Overrides Sub CambiarModoObligatorio(OBlvalue As System.Nullable(Of Boolean))
        MyBase.CambiarModoObligatorio(OBlvalue)

        ' The hour input's class is reset to its base on every call, dropping any earlier state
        ' classes.
        InputTextHora.Attributes.Item("class") = " PW_hourpart  PWDDtextbox "

        ' A Nothing value is treated as False in VB, so it takes the removal branch.
        If OBlvalue Then
            '   Cambiar CSS por si hubiera error y no fuera obligatorio
            SpanDD.Attributes.Item("class") = cAppCSS.AddClass(SpanDD.Attributes.Item("class"), " PWTextBoxObligatorio ")
        Else
            SpanDD.Attributes.Item("class") = cAppCSS.RemoveClass(SpanDD.Attributes.Item("class"), " PWTextBoxObligatorio ")
        End If
    End Sub

    Public Overrides Sub CambiarModoConError_(ConError As Boolean, MarcarTab As Boolean, NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        '   Hora
        InputTextHora.Attributes.Item("class") = " PW_hourpart  PWDDtextbox "

        If SpanDD Is Nothing Or InputTextHora Is Nothing Then Return

        '   Cambiar CSS por si hubiera error

        Dim ClassH As String

        ClassH = SpanDD.Attributes.Item("class")
        If ClassH Is Nothing Then ClassH = String.Empty

        ' The level's error class is removed and double spaces collapsed before it is re-added
        ' only when ConError is set, so repeated calls never duplicate it.
        ClassH = ClassH.Replace(Me.AnchoHora_CssStyle_Error(NivelError), String.Empty).Replace("  ", " ")
        If ConError Then ClassH = ClassH & " " & Me.AnchoHora_CssStyle_Error(NivelError)


        SpanDD.Attributes.Item("class") = ClassH

    End Sub


End Class
