''' <summary>
''' Renders a time-only input on top of the date/time base control by forcing the date part to zero
''' width, so only the hour text box is shown. pJS_CreateControls fills a container with that input
''' and two per-control script functions (ActivarHora/DesactivarHora plus the unique name), and
''' calls the activation on page ready only when editable. ModificarDatoProceso reads the typed text
''' back, parses it with MyTyparse_ and stores a DateTime or Nothing in the process datum, while
''' AsignarValor writes the datum back into the input. The width properties share ControlWidth, a
''' 24px reserve for the picker button when editable, and a 69px floor.
''' </summary>
Public Class cControlCampoHora
    Inherits cControlCampoFechaBase

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Agregamos el control a la página
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        ' Passing Posicionar as False keeps the responsive layout flowing instead of absolutely
        ' positioned; pModoCreacion is set to Responsive only after the base call returns, so that
        ' mode applies only to the widths set below.
        MyBase.AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, , , EsVisible)
        pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive
        ' The container's minimum width is the input's 45px plus Ancho_Boton, so the button beside
        ' the input still fits when the layout shrinks.
        InputText.Style("min-width") = 45.ToString() & "px"
        Contenedor.Style("min-width") = (45 + Ancho_Boton).ToString() & "px"
        Contenedor.Style("width") = "100%"
        InputText.Style("width") = AnchoHora_CssStyle_Width(Editable)
    End Sub

    ''' <summary>
    ''' The date portion is 0px wide in every mode, which hides the date part inherited from the
    ''' base class.
    ''' </summary>
    Default Protected Overrides ReadOnly Property AnchoFecha_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            Return "0px"
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoHora_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            ' Mobile rendering or grid creation uses fluid widths: editable leaves 24px for the
            ' button through calc(100% - 24px), and read-only takes 100%; any other case gets a
            ' fixed pixel width from AnchoInputHora.
            If ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Movil Or pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & 24.ToString & "px)", "100%")
            Else
                Return AnchoInputHora(ModoEditable).ToString & "px"
            End If
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoTotal_CssStyle_Width As String
        Get
            ' On mobile the whole control fills its parent; elsewhere the width comes from
            ' AnchoTotal in pixels.
            If ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Movil Then
                Return "100%"
            Else
                Return AnchoTotal.ToString & "px"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The date input is 0 pixels wide in both modes.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInutFecha(ByVal ModoEditable As Boolean) As Integer
        Get
            Return 0
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoInputHora(ByVal ModoEditable As Boolean) As Integer
        Get
            Dim value As Integer
            ' The 24px button reserve is taken off first and the floor applied after it:
            ' ControlWidth 120 editable gives 96; ControlWidth 80 editable gives 56, which is
            ' raised to 69.
            If ModoEditable Then
                value = ControlWidth - 24
            Else
                value = ControlWidth
            End If
            If value < 69 Then value = 69
            Return value
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoTotal As Integer
        Get
            ' The total width does not subtract the button reserve, only clamps to 69:
            ' ControlWidth 50 gives 69, and 150 gives 150.
            Dim value As Integer = ControlWidth

            Dim MinWith As Integer = 69
            If value < MinWith Then value = MinWith
            Return value
        End Get
    End Property


    Protected Overrides Sub pJS_CreateControls(Optional ByVal soloLectura As Boolean = False, Optional ByVal posicionar As Boolean = True, Optional ByVal incluirLabel As Boolean = True, Optional ByVal topBase As Integer = 0, Optional ByVal leftBase As Integer = 0, Optional ByVal esVisible As Boolean = True)
        ' Options are stored before the type check below, so they are recorded even when the field
        ' turns out not to be a time field.
        If pCampoFormulario Is Nothing Then Exit Sub
        GuardaUltimasOpciones(soloLectura, posicionar, incluirLabel, topBase, leftBase, esVisible)

        ' Fields of any other type leave the container untouched, because the exit happens before
        ' the Clear below.
        If pCampoFormulario.Tipo(False).TipoCampo <> _Apunte.eTipoCampoformulario.Hora Then Exit Sub

        ' Dato del proceso
        Dim txtHora As String = String.Empty

        ' The initial text is the datum's ToString; with no datum the input starts empty.
        If pDatoProceso IsNot Nothing Then
            txtHora = pDatoProceso.ToString()
        ElseIf Not String.IsNullOrEmpty(pCampoFormulario.ValorXdefecto) Then
            'Si no tiene valor por defecto ni lo que ponga el creator...
        End If

        ' Clearing first keeps repeated builds from piling up duplicate scripts and inputs.
        Contenedor.Controls.Clear()

        '####### Id
        Contenedor.ID = "CONT_" + NombreControlUnico


        Contenedor.Style("vertical-align") = "top"

        ' nowrap keeps the container's inline content on one line.
        Contenedor.Style("white-space") = "nowrap"
        Contenedor.Attributes("class") = Me.CampoFormulario.cssClass_Modif
        ' This is always a pixel width from AnchoTotal, even in mobile rendering.
        Contenedor.Style("width") = AnchoTotal.ToString() + "px"

        InputText = New System.Web.UI.HtmlControls.HtmlInputText()
        ' The activation scripts generated below look the input up by this ID, so it has to be set
        ' before they are built.
        InputText.ID = "DATTXT_" & NombreControlUnico
        InputText.Value = txtHora
        InputText.Attributes("class") = " form-control PWTextBox "

        InputText.Style("width") = AnchoHora_CssStyle_Width(Editable)



        ' Código JS de la hora
        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarHora" & NombreControlUnico & "() {" & pJQuery_Activarcontrol() & "}"))

        '#### Control de la hora #############################################################
        Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarHora" & NombreControlUnico & "() {" & pJQuery_Desactivarcontrol() & "}"))
        ' The class is rebuilt from the mandatory, error, read-only and change-marking states,
        ' replacing the value set earlier; the next line inserts grupofecha only where the exact
        ' space-padded token " form-control PWTextBox " is present.
        InputText.Attributes("class") = _PWResources.cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Editable, SenialarCambios()) & " PWFechaHora_Fecha "
        InputText.Attributes("class") = InputText.Attributes("class").Replace(" form-control PWTextBox ", " grupofecha form-control PWTextBox ")
        If Editable Then
            If ComprobarCambiosAntesDeSalir Then Me.AniadirControlDeCambios()
            ' The ready handler calls the ActivarHora function defined in the script above;
            ' read-only inputs are disabled instead and never activated.
            Dim js As String = "$(function(){ ActivarHora" & Me.NombreControlUnico & "(); });"
            Contenedor.Controls.Add(cUtilMisc.fAux_Script(js))
        Else
            InputText.Disabled = True
        End If
        Contenedor.Controls.Add(InputText)

        '########## Posicionamiento
        If posicionar Then
            ' The offsets add the base coordinates, e.g. ControlLeft 10 with leftBase 200 gives
            ' left:210px.
            Contenedor.Style("position") = "absolute"

            Contenedor.Style("left") = (ControlLeft + leftBase).ToString & "px"
            Contenedor.Style("top") = (ControlTop + topBase).ToString & "px"
        End If

        AddPlaceHolder(InputText)
    End Sub

    Protected Overrides Function pJQuery_Activarcontrol() As String
        ' Activation and deactivation both delegate to hour-specific helpers keyed by
        ' InputText.ID, so InputText must already exist when either is called.
        Dim s As String = pJQuery_ActivarcontrolHora(InputText.ID)
        Return s
    End Function

    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        Dim s As String = pJQuery_DesactivarcontrolHora(InputText.ID)
        Return s
    End Function


    Public Overrides Function Dato2Compare2String() As String
        Try
            ' The comparison value is read from the container's Datos2Compare by datum name,
            ' parsed with the "dd/MM/yyyy" pattern and shown as HH:mm; it is empty when change
            ' marking is off, the parse gives nothing, or anything throws.
            If Not Me.SenialarCambios Then Return String.Empty
            Dim aCIBdate As New _Comunes.cCIBFecha(Me.MiControlFormularioContenedor.Datos2Compare(Me.DatoProceso.Nombre).ToString.Trim, "dd/MM/yyyy", Nothing)
            If aCIBdate.IsNothing Then Return String.Empty
            Return aCIBdate.ToString("HH:mm")

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Protected ReadOnly Property DatoFecha() As _Apunte.cDatoProcesoHora
        Get
            ' CType throws InvalidCastException when the datum is not a cDatoProcesoHora.
            Return CType(pDatoProceso, _Apunte.cDatoProcesoHora)
        End Get
    End Property

    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' Nothing and DBNull both count as empty; any other value defers to the typed datum's
            ' IsNull.
            If Me.pDatoProceso.ObjValor Is Nothing OrElse Me.pDatoProceso.ObjValor Is DBNull.Value Then
                Return True
            Else
                Return Me.DatoFecha.IsNull
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cambia el modo de obligatorio del control y su diseño
    ''' </summary>
    ''' <param name="OBlvalue"></param>
    ''' <remarks></remarks>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        If Me.pCampoFormulario IsNot Nothing Then
            ' A value sets an explicit override and updates the label; Nothing clears the override
            ' and the label follows the field's own Obligatorio_.
            If OBlvalue.HasValue Then
                Me.pCampoFormulario.SetObligatorio_ = OBlvalue
                Me.fAux_CambiarModoObligatorioLabel(OBlvalue.Value)
            Else
                Me.pCampoFormulario.SetObligatorio_ = Nothing
                Me.fAux_CambiarModoObligatorioLabel(pCampoFormulario.Obligatorio_)
            End If
        End If
        ' An explicit value wins; without one, the field's effective state is used, and false when
        ' there is no field.
        If OBlvalue.GetValueOrDefault(Me.pCampoFormulario IsNot Nothing AndAlso Me.pCampoFormulario.Obligatorio_) Then
            Me.InputText.Attributes("class") = _PWResources.cAppCSS.AddClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
        Else
            Me.InputText.Attributes("class") = _PWResources.cAppCSS.RemoveClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
        End If
    End Sub

    ''' <summary>
    ''' Cambia el modo del control a "Con Error" o "Sin Error"
    ''' </summary>
    ''' <param name="ConError"></param>
    ''' <remarks></remarks>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, MarcarTab As Boolean, NivelError As Integer)
        ' The class for this error level is stripped and double spaces collapsed before it is
        ' re-added, so repeated calls never stack the same error class.
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If InputText Is Nothing Then Exit Sub
        Dim aa As String = InputText.Attributes("class")
        If aa Is Nothing Then aa = ""
        aa = aa.Replace(Me.pArrConErrorClass(NivelError), "").Replace("  ", " ")
        If ConError Then
            aa = aa & " " & Me.pArrConErrorClass(NivelError)
        End If
        InputText.Attributes("class") = aa
    End Sub

    ''' <summary>
    ''' Modifica (Si no es de solo lectura) el valor del campo formulario
    ''' </summary>
    ''' <param name="Mensaje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Format errors are cleared first so a successful parse leaves no stale error; with no
        ' datum the call succeeds without reading the input.
        pAuxQuitarErrorDeFormato()  ' Limpiamos todos los errores de formato
        If pDatoProceso Is Nothing Then Return True
        Dim txtHora As String
        ' The text comes from the HTML input for script-built controls and from the server text
        ' box otherwise.
        If EsJavascript Then ' Sobre campo Javascript
            txtHora = InputText.Value.Trim
        Else ' Sobre campo .Net
            txtHora = NetInputText.Text.Trim
        End If

        Dim aDate As DateTime
        ' Blank input is valid and clears the value to Nothing.
        If String.IsNullOrEmpty(txtHora) Then
            pDatoProceso.ObjValor = Nothing
            Return True
        Else
            If MyTyparse_(txtHora, aDate) Then ' Comprobamos el formato
                pDatoProceso.ObjValor = aDate
                Return True
            Else
                ' The message is appended as "-Title: text", so several failing fields accumulate
                ' in one Mensaje string.
                Mensaje = Mensaje & "-" & Me.MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una hora válida", Nothing)
                pAuxErrorDeFormato("¬No es una hora válida")
                Return False
            End If
        End If
    End Function


    Protected Overrides Function MyTyparse_(ByVal txtHora As String, ByRef aDate As Date) As Boolean
        ' With CONFIG_CULTURA enabled, parsing is exact against FormatoHora in the employee's
        ' culture; otherwise DateTime.TryParse applies its lenient current-culture rules.
        If MyBase.MiCom.Habilitado("CONFIG_CULTURA") Then
            Return DateTime.TryParseExact(txtHora, MyBase.MiCom.FormatoHora, MyBase.MiCom.MiEmpleadoObject.CultureInfo, Globalization.DateTimeStyles.None, aDate)
        Else
            Return DateTime.TryParse(txtHora, aDate)
        End If
    End Function


    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Dim Valor As String = String.Empty
        If Me.pDatoProceso IsNot Nothing Then
            ' Same source as the initial build: the datum's text, or empty when there is no datum.
            Valor = Me.pDatoProceso.ToString
        ElseIf Not String.IsNullOrEmpty(Me.pCampoFormulario.ValorXdefecto) Then
            'Si no tiene valor por defecto ni lo que ponga el creator...
        End If
        ' The input is updated only when it exists, and the call always reports success.
        If Me.InputText IsNot Nothing Then Me.InputText.Value = Valor
        Return True
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' The generated script reads the value with get_cControlCampoHora and, when it is not
        ' null, pushes an object with @id set to the column name and @valor set to the value into
        ' Bloque.Formulario.campo.
        Return "CValue=get_cControlCampoHora('" & NombreControlUnico & "'); if(CValue!=null){dato = new Object(); dato['@id']='" & DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
    End Function


    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub
End Class
