' Renders a date field as one HTML text input inside a div container, and reads the typed text
' back into the field's process data. pJS_CreateControls builds the container and input and emits
' per-control ActivarFecha/DesactivarFecha script functions that wrap the date jQuery helpers;
' when the field is editable it also calls the activation on page ready. The width properties give
' percentage widths in responsive or grid mode and pixel widths derived from ControlWidth
' otherwise. ModificarDatoProceso parses the input text into a Date, or stores Nothing when it is
' empty, and AsignarValor writes the stored value back into the input. The required-field and
' error methods edit the CSS classes of InputText, so they act on the input created by
' pJS_CreateControls.
Imports _Apunte
Imports _Comunes
Imports _PWResources

Public Class cControlCampoFecha
    Inherits cControlCampoFechaBase

    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)

    End Sub

    ''' <summary>
    ''' Builds through the generic path without absolute positioning. The mode is set to Responsive
    ''' only afterwards, so the generic build still sees the previous creation mode. The widths are
    ''' then overwritten: the container fills its parent, and both elements get a floor of 60 px
    ''' plus the button width.
    ''' </summary>
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional IncluirLabel As Boolean = True, Optional EsVisible As Boolean = True)

        Me.AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, , , EsVisible)

        pModoCreacion = eModoCreacionControl.Responsive


        InputText.Style("min-width") = (60 + Ancho_Boton).ToString() & "px"
        Contenedor.Style("min-width") = (60 + Ancho_Boton).ToString() & "px"
        Contenedor.Style("width") = "100%"
        InputText.Style("width") = AnchoFecha_CssStyle_Width(Editable)

    End Sub
    ''' <summary>
    ''' In responsive rendering or grid creation, an editable input takes the full width minus 24
    ''' px, which leaves room beside it, and a read-only input takes 100%. Any other mode uses the
    ''' pixel value from AnchoInutFecha.
    ''' </summary>
    Default Protected Overrides ReadOnly Property AnchoFecha_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Or pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & 24.ToString() & "px)", "100%")
            Else
                Return AnchoInutFecha(ModoEditable).ToString & "px"
            End If
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoTotal_CssStyle_Width() As String
        Get
            If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Or pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return "100%"
            Else
                Return (AnchoTotal).ToString & "px"
            End If
        End Get
    End Property
    ''' <summary>
    ''' An editable field gives up 24 px of ControlWidth, and the result is clamped to at least 84.
    ''' For example, ControlWidth 100 gives 76 when editable, which is raised to 84, and 100 when
    ''' read-only.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInutFecha(ByVal ModoEditable As Boolean) As Integer
        Get
            Dim AnchoFechaEditar As Integer

            If ModoEditable Then
                AnchoFechaEditar = ControlWidth - 24
            Else
                AnchoFechaEditar = ControlWidth
            End If

            If AnchoFechaEditar < 84 Then AnchoFechaEditar = 84


            Return AnchoFechaEditar
        End Get
    End Property

    ''' <summary>
    ''' Always 0, because this control shows no time part.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInputHora(ByVal ModoEditable As Boolean) As Integer
        Get
            Dim AnchoHora As Integer = 0

            Return AnchoHora
        End Get
    End Property

    ''' <summary>
    ''' The container width is ControlWidth with the same 84 px floor, so ControlWidth 50 renders as
    ''' 84.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal() As Integer
        Get
            Dim Ancho As Integer = ControlWidth
            Dim AnchoMin As Integer = 84
            If Ancho < AnchoMin Then Ancho = AnchoMin

            Return Ancho
        End Get
    End Property

    Protected Overrides Sub pJS_CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, _
                                               Optional IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, _
                                               Optional ByVal LeftBase As Integer = 0, Optional EsVisible As Boolean = True)

        ' Fields that are not of date type get no controls at all.
        If pCampoFormulario Is Nothing OrElse pCampoFormulario.Tipo(False).TipoCampo <> eTipoCampoformulario.Fecha Then Exit Sub

        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)


        ' The input shows the stored value's text, or stays empty when there is no process data.
        Dim V As String = String.Empty
        If pDatoProceso IsNot Nothing Then
            V = pDatoProceso.ToString
        Else
            If Not String.IsNullOrEmpty(pCampoFormulario.ValorXdefecto) Then
            End If
        End If


        ' Clearing first stops repeated builds from stacking duplicate children in the reused
        ' container.
        Contenedor.Controls.Clear()

        ' Every ID carries NombreControlUnico. The DATTXT_ prefix must match the ID that
        ' pJQuery_Activarcontrol and pJQuery_Desactivarcontrol target.
        Contenedor.ID = "CONT_" & NombreControlUnico
        ' The width is always in pixels here. The responsive path overwrites it with 100% after
        ' this method returns.
        Contenedor.Style("width") = AnchoTotal.ToString & "px"
        Contenedor.Style("vertical-align") = "top"
        Contenedor.Style("white-space") = "nowrap"
        Contenedor.Attributes("class") = CampoFormulario.cssClass_Modif

        'TEXTBOX
        InputText = New System.Web.UI.HtmlControls.HtmlInputText
        InputText.ID = "DATTXT_" & NombreControlUnico
        InputText.Value = V

        ' These named functions let client script enable or disable this particular date input by
        ' calling ActivarFecha or DesactivarFecha plus the control name.
        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarFecha" & NombreControlUnico & "() {" & pJQuery_Activarcontrol() & "}"))
        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarFecha" & NombreControlUnico & "() {" & pJQuery_Desactivarcontrol() & "}"))

        If Editable Then
            InputText.Style("width") = AnchoFecha_CssStyle_Width(Editable)

            If ComprobarCambiosAntesDeSalir Then
                AniadirControlDeCambios()
            End If

            ' Activation runs once the DOM is ready, so the input it targets already exists.
            Contenedor.Controls.Add(cUtilMisc.fAux_Script("$(function(){ ActivarFecha" & NombreControlUnico & "(); });"))


        Else
            InputText.Style("width") = AnchoFecha_CssStyle_Width(Editable)
            InputText.Disabled = True
        End If
        InputText.Attributes("class") = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, SenialarCambios())
        ' The replacement only happens when the class string contains " form-control PWTextBox "
        ' with exactly these spaces. When it does, grupofecha is inserted in front.
        InputText.Attributes("class") = InputText.Attributes("class").Replace(" form-control PWTextBox ", " grupofecha form-control PWTextBox ")
        Contenedor.Controls.Add(InputText)



        If Posicionar Then
            Contenedor.Style("position") = "absolute"
            ' Offsets are added to the control's own position. For example, ControlLeft 100 with
            ' LeftBase 20 gives left 120px.
            Contenedor.Style("left") = (Me.ControlLeft + LeftBase).ToString & "px"
            Contenedor.Style("top") = (Me.ControlTop + TopBase).ToString & "px"
        End If

        ' The class is appended, so the cssClass_Modif value assigned earlier is kept.
        Contenedor.Attributes("class") = Contenedor.Attributes("class") & " PWFecha "

        AddPlaceHolder(InputText)
    End Sub

    Protected Overrides Function pJQuery_Activarcontrol() As String
        Dim S As String = pJQuery_ActivarcontrolFecha("DATTXT_" & NombreControlUnico)

        Return S
    End Function

    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        Dim S As String = pJQuery_DesActivarcontrolFecha("DATTXT_" & NombreControlUnico)

        Return S
    End Function
    ''' <summary>
    ''' Returns the comparison value for this data item in the application date format, but only
    ''' while changes are being flagged. That value must parse as dd/MM/yyyy; if it is unparsable,
    ''' null or raises an error, the result is an empty string.
    ''' </summary>
    Public Overrides Function Dato2Compare2String() As String
        Try
            If Not SenialarCambios() Then Return String.Empty

            Dim MiFecha As New _Comunes.cCIBFecha(MiControlFormularioContenedor.Datos2Compare(DatoProceso.Nombre).ToString.Trim, "dd/MM/yyyy", Nothing)

            If MiFecha.IsNothing Then
                Return String.Empty
            End If

            Return MiFecha.ToString(MiCom.FormatoFecha)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Exposes pDatoProceso as cDatoProcesoFecha so Vacio can use its IsNull.
    ''' </summary>
    Protected ReadOnly Property DatoFecha() As cDatoProcesoFecha
        Get
            Return pDatoProceso
        End Get
    End Property

    ''' <summary>
    ''' The field is empty when its value is Nothing or DBNull; otherwise the date object decides.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            If pDatoProceso.ObjValor Is Nothing OrElse pDatoProceso.ObjValor Is DBNull.Value Then
                Return True
            End If

            Return DatoFecha.IsNull
        End Get
    End Property

    ''' <summary>
    ''' A value overrides the field's required flag and drives the label from that value. Nothing
    ''' clears the override, so the label follows the field's own Obligatorio_.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(OBlvalue As Boolean?)


        If Me.pCampoFormulario IsNot Nothing Then
            If OBlvalue.HasValue Then
                Me.pCampoFormulario.SetObligatorio_ = OBlvalue
                fAux_CambiarModoObligatorioLabel(OBlvalue.Value)
            Else
                Me.pCampoFormulario.SetObligatorio_ = Nothing
                fAux_CambiarModoObligatorioLabel(Me.pCampoFormulario.Obligatorio_)
            End If
        End If


        ' A Nothing value follows the field's own required setting.
        If OBlvalue.GetValueOrDefault(Me.pCampoFormulario IsNot Nothing AndAlso Me.pCampoFormulario.Obligatorio_) Then
            InputText.Attributes("class") = cAppCSS.AddClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
        Else
            InputText.Attributes("class") = cAppCSS.RemoveClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
        End If

    End Sub

    ''' <summary>
    ''' The class for this error level is always removed first, and doubled spaces are collapsed, so
    ''' repeated calls never stack it. For example, "a X b" becomes "a b", and " X" is appended
    ''' again only when ConError is true. NivelError must index pArrConErrorClass.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ConError As Boolean, MarcarTab As Boolean, NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        If InputText Is Nothing Then Exit Sub


        Dim class_i As String = InputText.Attributes("class")
        If class_i Is Nothing Then class_i = String.Empty

        class_i = class_i.Replace(Me.pArrConErrorClass(NivelError), "").Replace("  ", " ")
        If ConError Then
            class_i &= " " & Me.pArrConErrorClass(NivelError)
        End If
        InputText.Attributes("class") = class_i
    End Sub

    ''' <summary>
    ''' Any earlier format error is cleared first. The text comes from the HTML input in JavaScript
    ''' mode and from NetInputText otherwise. Empty text stores Nothing and succeeds. Unparsable
    ''' text appends "- Title: message" to Mensaje, marks the format error and returns False.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Dim aDate As Date
        pAuxQuitarErrorDeFormato()

        If pDatoProceso Is Nothing Then Return True

        Dim txtFecha As String
        If EsJavascript Then
            txtFecha = InputText.Value.Trim
        Else
            txtFecha = NetInputText.Text.Trim
        End If

        If String.IsNullOrEmpty(txtFecha) Then
            pDatoProceso.ObjValor = Nothing
        Else
            If MyTyparse_(txtFecha, aDate) Then

                pDatoProceso.ObjValor = aDate
                ' The check for a year below 1000 applies only when the stored value reads back as
                ' a cCIBFecha.
                If TypeOf pDatoProceso.ObjValor Is cCIBFecha Then
                    If CType(pDatoProceso.ObjValor, cCIBFecha).Fecha.Year < 1000 Then
                        Mensaje &= "- " & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una fecha válida", Nothing)
                        pAuxErrorDeFormato("¬No es una fecha válida")
                        Return False
                    End If
                End If
            Else

                Mensaje &= "- " & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una fecha válida", Nothing)
                pAuxErrorDeFormato("¬No es una fecha válida")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' With CONFIG_CULTURA enabled, the text must match FormatoFecha exactly in the employee's
    ''' culture, so the same parts in another order are rejected. Otherwise Date.TryParse accepts
    ''' any form the current culture understands.
    ''' </summary>
    Protected Overrides Function MyTyparse_(ByVal txtFecha As String, ByRef aDate As Date) As Boolean
        If MiCom.Habilitado("CONFIG_CULTURA") Then
            Return Date.TryParseExact(txtFecha, MiCom.FormatoFecha, MiCom.MiEmpleadoObject.CultureInfo, Globalization.DateTimeStyles.None, aDate)
        Else
            Return Date.TryParse(txtFecha, aDate)
        End If
    End Function

    ''' <summary>
    ''' Copies the stored value as text into the input, if the input has been built. It always
    ''' returns True.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean

        Dim V As String = String.Empty
        If pDatoProceso IsNot Nothing Then
            V = pDatoProceso.ToString
        Else
            If Not String.IsNullOrEmpty(pCampoFormulario.ValorXdefecto) Then
            End If
        End If

        If InputText IsNot Nothing Then
            InputText.Value = V
        End If

        Return True
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Return "CValue=get_cControlCampoFecha('" & Me.NombreControlUnico & "'); " & _
               "if(CValue!=null){dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbNewLine
    End Function

    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()

    End Sub
End Class
