Imports _Apunte
Imports _Comunes
Imports _PWResources
Imports System.Web
Imports System.Text
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.Calendar

Imports System.Web.UI.ScriptManager

''' <summary>
''' CLASE PADRE DE: cControlCampoFecha y cControlCampoTimeSpan
'''  Comparten los mismos controles
''' NO Añade funcionalidad de validación
''' </summary>
Public MustInherit Class cControlCampoFechaBase
    Inherits cControlCampo

    '====Constantes d ancho minimo adaptable a 320px
    Public Const MINWIDTHFecha As Integer = 60
    Public Const MINWIDTHHora As Integer = 45
    Public Const MINWIDTHHoraSeg As Integer = 65
    Public Const ANCHOBOTONFECHA As Integer = 24
    Public Const ANCHOBOTONHORA As Integer = 24
    Public Const TIMEENTRY_ID As String = "JqueryTimeEntry"
    Public Const TIMEENTRY_LIB As String = "./JsLibs/timeentry/jquery.timeentry.js"
    '====Controles propios de la clase
    Protected InputText As System.Web.UI.HtmlControls.HtmlInputText
    Protected NetInputText As System.Web.UI.WebControls.TextBox

    Protected ImagenCal As System.Web.UI.HtmlControls.HtmlImage
    Protected NetImagenCal As System.Web.UI.WebControls.Image


    Protected ButtonCalculos As System.Web.UI.WebControls.Button
    'Indica si el control está creado con javascript jquery o tipo calendario Servidor.
    Protected EsJavascript As Boolean = True

    'Script que se encarga de lanzar el calculo asociado al textchange
    'Se le manda como argumento el nombre del campo que lo dispara
    Protected Const ScriptOnTextChange As String = vbCrLf & _
                                            "function Onchange_Calculos_SUSTITUIR(boton) { " & vbCrLf & _
                                               " document.getElementById(boton).click(); " & vbCrLf & _
                                            "}" & vbCrLf

    Public MustOverride Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
    ''' <summary>
    ''' Implementations must create InputText and Contenedor, because CreateControls uses both right
    ''' after this call.
    ''' </summary>
    Protected MustOverride Sub pJS_CreateControls(Optional ByVal SoloLectura As Boolean = False _
                                , Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0 _
                                , Optional ByVal EsVisible As Boolean = True)
    Public MustOverride Overrides Function Dato2Compare2String() As String
    Public MustOverride Overrides ReadOnly Property Vacio() As Boolean
    Public MustOverride Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)

    Sub New(ByRef P As Web.UI.Page)
        MyBase.New(P)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0 _
                                        , Optional ByVal EsVisible As Boolean = True)
        Try

            ' Controls are built before Contenedor is added, so Ctrl receives a filled container,
            ' with the label placed ahead of it when one is requested.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Contenedor)
            If Posicionar = False Then
                cUtilMisc.fAux_SaltoLinea()
            End If

        Catch excp As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState flags get no extra detail; others are
            ' tagged with the control name. Nothing is rethrown from this method.
            If p_Es_Excepcion_X_ViewState(excp) = False Then
                cUtilMisc.AddInfo2Exception(Me, excp, "cControlCampoFechaBase.AddControls[" & Me.NombreControl & "]")
            End If
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal leftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        If pCampoFormulario Is Nothing Then Exit Sub

        ' The options are kept so CambiarModoSoloLectura can rebuild the control with the same
        ' layout.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)


        pJS_CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, leftBase, EsVisible)
        EsJavascript = True

        ' The time inputs' timeEntry (jQuery Time Entry, stubs/JsLibs), once per page.
        If pPag.Header IsNot Nothing AndAlso pPag.Header.FindControl(TIMEENTRY_ID) Is Nothing Then
            pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(TIMEENTRY_LIB, pPag.Session.SessionID, TIMEENTRY_ID))
        End If

        ' Must run after pJS_CreateControls, since it edits InputText's onchange and adds to
        ' Contenedor.
        p_AniadirCodigoParaCalculos()

        CambiarModoVisible(EsVisible)
        Me.TabularconEnter()

    End Sub


    ''' <summary>
    ''' The base always returns True and leaves aDate unchanged; subclasses do the real parsing.
    ''' </summary>
    Protected Overridable Function MyTyparse_(ByVal txtFecha As String, ByRef aDate As DateTime) As Boolean
        Dim bRet As Boolean = True
        Return bRet
    End Function

    Protected Overridable Sub p_AniadirCodigoParaCalculos()
        Dim _Asinc_ As Boolean = False

        ' An asynchronous calculation takes precedence; when it is wired, the postback path below
        ' is skipped.
        If Me.MiCom.Habilitado_CalculosAsincronos(pPag) Then
            'El calculo asincrono es preferente antes que el de onchange
            If Me.CampoFormulario.DisparaCalculo_Asincrono("") Then
                If InputText.Attributes("onchange") Is Nothing Or InputText.Attributes("onchange") = "" Then
                    InputText.Attributes("onchange") = onchanche_jsCode_DispararCalculoAsincrono_()
                Else
                    ' An existing onchange handler is kept and the new call is appended after a
                    ' space, so the earlier script must end with ';'.
                    InputText.Attributes("onchange") &= " " & onchanche_jsCode_DispararCalculoAsincrono_()
                End If
                _Asinc_ = True
            End If
        End If

        If Me.CampoFormulario.ProvocaCalculo And Not _Asinc_ Then
            If Me.Editable Then
                If InputText.Attributes("onchange") Is Nothing Or InputText.Attributes("onchange") = "" Then
                    ' The function name and button ID both end in NombreControlUnico, so several
                    ' date fields on one page do not overwrite each other's handler or button.
                    InputText.Attributes("onchange") = "javascript:Onchange_Calculos_" & Me.NombreControlUnico & "('" & "DATBUTTON_ONTEXTCHANGE_" & Me.NombreControlUnico & "');"
                Else
                    InputText.Attributes("onchange") &= " Onchange_Calculos_" & Me.NombreControlUnico & "('" & "DATBUTTON_ONTEXTCHANGE_" & Me.NombreControlUnico & "');"
                End If
                '--------------------------
                'Se añade el botonpara que dispare el postback, que luego manegará el sistema
                ButtonCalculos = New System.Web.UI.WebControls.Button()
                ButtonCalculos.ID = "DATBUTTON_ONTEXTCHANGE_" & Me.NombreControlUnico
                ButtonCalculos.Style.Item("display") = "none"
                AddHandler ButtonCalculos.Click, AddressOf EjecutaCalculo_Event
                Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script(ScriptOnTextChange.Replace("SUSTITUIR", Me.NombreControlUnico)))
                Me.Contenedor.Controls.Add(ButtonCalculos)
            End If
        End If
    End Sub

    Public Overrides Sub AniadirControlDeCambios()
        ' Needs InputText to exist, so it has no effect until CreateControls has run.
        If Not Me.ComprobarCambiosAntesDeSalir Then Exit Sub
        If InputText Is Nothing Then Exit Sub
        If InputText.Attributes("onchange") Is Nothing Or InputText.Attributes("onchange") = "" Then
            InputText.Attributes("onchange") = "javascript:ElControlHaSidoTocado('" & Ref2HiddenControlTouch.ID & "');"
        Else
            InputText.Attributes("onchange") &= " ElControlHaSidoTocado('" & Ref2HiddenControlTouch.ID & "');"
        End If
    End Sub

    Public Overrides Sub EjecutaCalculo_Event(ByVal Sender As Object, ByVal E As System.EventArgs)
        EjecutaCalculo_()
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        'Los elementoa internos no se meten como form-group y hay que darle a mano la anchura total del control
        Contenedor.Style("width") = "100%"
    End Sub

    Public Overrides Sub CambiarModoVisible(value As Boolean)
        MyBase.CambiarModoVisible(value)

        If Me.Contenedor Is Nothing Then Exit Sub

        ' Asynchronous calculation targets stay in the markup and are only hidden with CSS,
        ' because a control with Visible = False is not rendered at all and client script could
        ' not reach it.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            Me.Contenedor.Style("display") = IIf(value, "inline", "none")
        Else

            Me.Contenedor.Visible = value
        End If


        DimensionarControl()
    End Sub


    Public Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub
        ' A control forced to read-only never returns to editable mode.
        If Me.ForzarSiempreSoloLectura And SLvalue = False Then Exit Sub

        If pCampoFormulario IsNot Nothing Then pCampoFormulario.Sololectura_ = SLvalue

        ' Rebuilds only when the mode actually changes; Clear discards the old inputs, so the
        ' value is read first from the reference still held and written back into the new
        ' InputText.
        If pSoloLectura <> SLvalue Then
            Me.Contenedor.Controls.Clear()
            Dim Valor As String = Me.InputText.Value

            'Con el control recien pintado, hay que ponerle el valor anterior, si no VA VACIO, y la proxima vez que pase
            'por ModificarDato va a meter cambios en ese campo, haya o no haya cambios
            CreateControls(SLvalue, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
            Me.InputText.Value = Valor
        End If
    End Sub


    ''' <summary>
    ''' Builds jQuery UI's yearRange. Values below 1900 are offsets from the displayed year, and
    ''' larger values are absolute years. Example: from -10 and to 10 give "c-10:c+10", while from
    ''' 2000 and to 2030 give "2000:2030". If only one key exists, the other defaults to -10 or 10.
    ''' </summary>
    Protected Overridable Function pGetYearRange() As String
        If CampoFormulario Is Nothing Then
            Return Nothing
        ElseIf CampoFormulario.PropiedadesAvanzadas.Contains("year_range_from") Or _
            CampoFormulario.PropiedadesAvanzadas.Contains("year_range_to") Then


            Dim yFrom As Integer = CampoFormulario.PropiedadesAvanzadas.ItemValueInt("year_range_from", -10)
            Dim yTo As Integer = CampoFormulario.PropiedadesAvanzadas.ItemValueInt("year_range_to", 10)

            Dim strFrom As String = IIf(yFrom < 1900, "c" & IIf(yFrom >= 0, "+", String.Empty) & yFrom.ToString, yFrom.ToString)
            Dim strTo As String = IIf(yTo < 1900, "c" & IIf(yTo >= 0, "+", String.Empty) & yTo.ToString, yTo.ToString)

            Return String.Concat(strFrom, ":", strTo)

        End If
        Return Nothing
    End Function

    Protected Overridable Function pGetdefaultDate() As String
        If CampoFormulario Is Nothing Then
            Return Nothing
        ElseIf CampoFormulario.PropiedadesAvanzadas.Contains("defaultDate") Then
            Dim strdDt As String = CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("defaultDate", String.Empty)
            Return pStr2PropertyValueFormDate(strdDt)
        End If
        Return Nothing
    End Function
    Protected Overridable Function pGetminDate() As String
        If CampoFormulario Is Nothing Then
            Return Nothing
        ElseIf CampoFormulario.PropiedadesAvanzadas.Contains("minDate") Then
            Dim strdDt As String = CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("minDate", String.Empty)
            Return pStr2PropertyValueFormDate(strdDt)
        End If
        Return Nothing
    End Function
    Protected Overridable Function pGetmaxDate() As String
        If CampoFormulario Is Nothing Then
            Return Nothing
        ElseIf CampoFormulario.PropiedadesAvanzadas.Contains("maxDate") Then
            Dim strdDt As String = CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("maxDate", String.Empty)
            Return pStr2PropertyValueFormDate(strdDt)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a JavaScript literal inserted unquoted into the datepicker options, or Nothing when
    ''' the text is empty.
    ''' </summary>
    Protected Function pStr2PropertyValueFormDate(ByVal strdDt As String) As String
        If cUtilCadena.IsNull(strdDt) Then
            Return Nothing
        ElseIf IsNumeric(strdDt) Then
            If CLng(strdDt) > 1900 Then
                Dim dtDsdv As New cCIBFecha(strdDt, "dd/MM/yyyy", Nothing)
                If dtDsdv.IsNothing Then Return Nothing
                ' JavaScript Date months start at 0, so March becomes 2, e.g. 15/03/2024 gives new
                ' Date(2024,2,15). If cCIBFecha yields no date, the option is left out.
                Return " new Date(" & dtDsdv.Anio & "," & dtDsdv.Mes - 1 & "," & dtDsdv.Dia & ")"
            Else
                ' Numbers up to 1900 are written as a plain number, which the datepicker reads as
                ' days from today, e.g. -7.
                Return CLng(strdDt)
            End If
        Else
            ' Any other text is passed as a quoted string, such as the datepicker's relative form
            ' "+1m -1w".
            Return cUtilCadena.Str2JavascriptParametro(strdDt, "'")
        End If

    End Function

    Protected Overridable Function pJQuery_Activarcontrol() As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan

        Return String.Empty
    End Function
    Protected Overridable Function pJQuery_Desactivarcontrol() As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan

        Return String.Empty
    End Function
    Protected Overridable Function pJQuery_ActivarcontrolFecha(ByVal idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan


        Dim strJavascriptActivarFecha As New StringBuilder(vbCrLf, 512)

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append("$(" & Chr(34) & "#")
        strJavascriptActivarFecha.Append(idcontrol)
        ' Every option line below ends with a comma, so showOn must stay last, as it is the only
        ' one written without a comma.
        strJavascriptActivarFecha.AppendLine(Chr(34) & ").datepicker({")



        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append("buttonImage:" & Chr(34))
        ' With showOn "button" and buttonImageOnly, this image alone opens the calendar; typing in
        ' the box does not.
        strJavascriptActivarFecha.Append(cAppIco.UrlIcoXNombre("calendar.gif", Me.MiCom))
        strJavascriptActivarFecha.AppendLine(Chr(34) & ",")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("buttonImageOnly: true,")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append("buttonText: " & Chr(34) & Me.MiCom.GetWord("¬Calendario", Nothing) & Chr(34) & ",")
        strJavascriptActivarFecha.AppendLine("")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("changeMonth: true,")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("changeYear: true,")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("dateFormat: " & Chr(34) & cUtilMisc.CultureInfo2DateformatDatepicker(Me.MiCom) & Chr(34) & ",")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        ' The translated text must stay a comma-separated list of quoted names; the datepicker
        ' expects seven entries starting on Sunday, even though firstDay 1 starts the grid on
        ' Monday.
        strJavascriptActivarFecha.AppendLine("dayNames: " & "[" & Me.MiCom.GetWord("¬""Domingo"",""Lunes"",""Martes"",""Miércoles"",""Jueves"",""Viernes"",""Sábado""", Nothing) & "],")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("dayNamesMin: " & "[" & Me.MiCom.GetWord("¬""Do"",""Lu"",""Ma"",""Mi"",""Ju"",""Vi"",""Sá""", Nothing) & "],")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("dayNamesShort: " & "[" & Me.MiCom.GetWord("¬""Dom"",""Lun"",""Mar"",""Mié"",""Jue"",""Vie"",""Sáb""", Nothing) & "],")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("firstDay: 1,")

        Dim strYearRange As String = pGetYearRange()
        Dim strdefaultDate As String = pGetdefaultDate()
        Dim strminDate As String = pGetminDate()
        Dim strmaxDate As String = pGetmaxDate()

        ' Optional limits are written only when configured, so the datepicker keeps its own
        ' defaults otherwise.
        If Not cUtilCadena.IsNull(strYearRange) Then
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.AppendLine("yearRange: " & cUtilCadena.Str2JavascriptParametro(strYearRange, "'") & ",")
        End If

        If Not cUtilCadena.IsNull(strdefaultDate) Then
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.AppendLine("defaultDate: " & strdefaultDate & ",")
        End If
        If Not cUtilCadena.IsNull(strminDate) Then
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.AppendLine("minDate: " & strminDate & ",")
        End If
        If Not cUtilCadena.IsNull(strmaxDate) Then
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.Append(vbTab)
            strJavascriptActivarFecha.AppendLine("maxDate: " & strmaxDate & ",")
        End If

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("monthNames: " & "[" & Me.MiCom.GetWord("¬""Enero"",""Febrero"",""Marzo"",""Abril"",""Mayo"",""Junio"",""Julio"",""Agosto"",""Septiembre"",""Octubre"",""Noviembre"",""Diciembre""", Nothing) & "],")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        ' The short month names use the same full names as monthNames.
        strJavascriptActivarFecha.AppendLine("monthNamesShort: " & "[" & Me.MiCom.GetWord("¬""Enero"",""Febrero"",""Marzo"",""Abril"",""Mayo"",""Junio"",""Julio"",""Agosto"",""Septiembre"",""Octubre"",""Noviembre"",""Diciembre""", Nothing) & "],")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("showAnim:" & Chr(34) & "slideDown" & Chr(34) & ",")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("showOn:" & Chr(34) & "button" & Chr(34) & "")
        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.AppendLine("});")

        strJavascriptActivarFecha.Append(vbTab)
        ' The width is set after initialisation, using the editable width.
        strJavascriptActivarFecha.Append("$(" & Chr(34) & "#" & idcontrol & Chr(34) & ").css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & Me.AnchoFecha_CssStyle_Width(True) & Chr(34) & "); ")
        strJavascriptActivarFecha.AppendLine(String.Empty)

        'MODIFICACIÓN EN TOOLTIP PARA PODER VER TODO EL DATO EN EL DATBASE CON STRING MUY LARGO
        strJavascriptActivarFecha.Append(pJQuery_PonerTooltip(idcontrol))

        Return strJavascriptActivarFecha.ToString

    End Function

    Protected Overridable Function pJQuery_DesActivarcontrolFecha(ByVal idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan

        Dim strJavascriptActivarFecha As New StringBuilder(vbCrLf, 512)

        strJavascriptActivarFecha.Append(vbTab)
        ' Must run before the control is activated again, otherwise the datepicker would be
        ' applied twice to the same input.
        strJavascriptActivarFecha.Append("$(" & Chr(34) & "#" & idcontrol & Chr(34) & ").datepicker(" & Chr(34) & "destroy" & Chr(34) & "); ")

        strJavascriptActivarFecha.Append(vbTab)
        strJavascriptActivarFecha.Append("$(" & Chr(34) & "#" & idcontrol & Chr(34) & ").css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & Me.AnchoFecha_CssStyle_Width(False) & Chr(34) & "); ")

        Return strJavascriptActivarFecha.ToString
    End Function

    Public Overridable Function pJQuery_ActivarcontrolHora(ByVal Idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan
        'Para javascript 24h, o 12h es igual ya que automaticamente lo convierte
        Return "$('#" & Idcontrol & "').timeEntry({spinnerImage:'JsLibs/timeentry/spinnerSolsaro.gif',show24Hours:true, separator:':', ampmPrefix:'', ampmNames:['AM','PM'], spinnerTexts: ['Ahora','Campo anterior','Siguiente campo','Aumentar','Disminuir']});" & vbCrLf & _
                    "$('#" & Idcontrol & "').css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & Me.AnchoHora_CssStyle_Width(True) & Chr(34) & "); "
    End Function

    Public Overridable Function pJQuery_ActivarcontrolHoraSeg(ByVal Idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan
        'Para javascript 24h, o 12h es igual ya que automaticamente lo convierte
        Return "$('#" & Idcontrol & "').timeEntry({spinnerImage:'JsLibs/timeentry/spinnerSolsaro.gif',showSeconds:true, show24Hours:true, separator:':', ampmPrefix:'', ampmNames:['AM','PM'], spinnerTexts: ['Ahora','Campo anterior','Siguiente campo','Aumentar','Disminuir']});" & vbCrLf & _
                    "$('#" & Idcontrol & "').css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & Me.AnchoHora_CssStyle_Width(True) & Chr(34) & "); "

    End Function

    ''' <summary>
    ''' Shared so it can be used without an instance. A numeric width gets "px", e.g. "60" becomes
    ''' "60px", while "5em" is left unchanged.
    ''' </summary>
    Public Shared Function pshJQuery_ActivarcontrolHora(ByVal Idcontrol As String, ByVal Width As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan
        'Para javascript 24h, o 12h es igual ya que automaticamente lo convierte
        Return "$('#" & Idcontrol & "').timeEntry({spinnerImage:'JsLibs/timeentry/spinnerSolsaro.gif',show24Hours:true, separator:':', ampmPrefix:'', ampmNames:['AM','PM'], spinnerTexts: ['Ahora','Campo anterior','Siguiente campo','Aumentar','Disminuir']});" & vbCrLf & _
                    "$('#" & Idcontrol & "').css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & IIf(IsNumeric(Width), Width & "px", Width) & Chr(34) & "); "

    End Function

    Protected Overridable Function pJQuery_DesactivarcontrolHora(ByVal Idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan

        Return "$('#" & Idcontrol & "').timeEntry('destroy'); " & vbCrLf & _
                    "$('#" & Idcontrol & "').css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & Me.AnchoHora_CssStyle_Width(False) & Chr(34) & "); "
    End Function


    Public Shared Function pJQuery_ActivarcontrolHoraTimespan(ByVal Idcontrol As String, ByVal Width As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan
        'Para javascript 24h, o 12h es igual ya que automaticamente lo convierte
        Return "$('#" & Idcontrol & "').timeEntry({ spinnerImage: '' , show24Hours:true, separator:':',  spinnerTexts: ['Ahora','Campo anterior','Siguiente campo','Aumentar','Disminuir']});" & vbCrLf & _
                    "$('#" & Idcontrol & "').css(" & Chr(34) & "width" & Chr(34) & "," & Chr(34) & IIf(IsNumeric(Width), Width & "px", Width) & Chr(34) & "); "
    End Function

    ''' <summary>
    ''' USA EL REFRESCO DE PIE PARA PODER VER TODO EL TEXTO DE UN STRING MUY LARGO EN EL CONTROLCAMPOFECHA DATBASE
    ''' MOSTRAR EL CONTENIDO DEL TEXTBOX AL PASAR POR ENCIMA EN EL DATBASE
    ''' </summary>
    ''' <param name="Idcontrol">IDCONTROLTEXTBOX UTILIZADO PARA AÑADIR EL TOOLTIP CON EL SHOWHINT</param>
    Protected Overridable Function pJQuery_PonerTooltip(ByVal Idcontrol As String) As String
        'Como se puede cambiar de formato durante la ejecución, hay que recrearlo, por eso siempre se desactivan y activan
        Return " $('#" & Idcontrol & "').next().attr('data-toggle', 'tooltip'); " & vbCrLf & _
                  " $('#" & Idcontrol & "').next().attr('data-placement', 'top'); " & vbCrLf & _
                  " $('#" & Idcontrol & "').next().tooltip(); " & vbCrLf
    End Function


    ''' <summary>
    ''' Función que nos muestra el textbox que contiene la zona horario de los dispositivos
    ''' al pasar por encima del show hint
    ''' </summary>
    ''' <param name="P">Para poder mostrar el textbox hay que estar en una parent page</param>
    Public Shared Sub pJquery_ActivarTooltipTmezone(ByVal P As Web.UI.Page)

        ''Se pasa el id que va a tener el textbox para que si existe no vuelva a ser añadido
        If P.FindControl("WFPlan_pJquery_ActivarTooltipTmezone") Is Nothing Then

            ' The fixed script ID makes the registration happen once per page. The client page
            ' must define show_timezoneList and hide_timezoneList for elements with class viewTZ.
            Dim strscript As String

            strscript = "$('." & " viewTZ ".Trim() & "').mouseover(show_timezoneList).mouseout(hide_timezoneList); "

            P.Controls.Add(cUtilMisc.fAux_Script(strscript, "WFPlan_pJquery_ActivarTooltipTmezone"))

        End If

    End Sub

    Public Shared Function MyTyparse_Hora(ByVal aCom As cComunArea, ByVal txtHora As String, ByRef aDate As DateTime) As Boolean
        'ES ESTATICO PARA QUE LO USE EL FECHATIMESPAN
        If aCom.Habilitado("CONFIG_CULTURA") Then
            ' With CONFIG_CULTURA enabled, the text must match the user's time format exactly;
            ' otherwise the current culture's lenient parse is used. On failure aDate becomes
            ' DateTime.MinValue.
            Return DateTime.TryParseExact(txtHora, aCom.FormatoHora, aCom.MiEmpleadoObject.CultureInfo, DateTimeStyles.None, aDate)
        Else
            Return DateTime.TryParse(txtHora, aDate)
        End If
    End Function

    Protected Overridable Default ReadOnly Property AnchoFecha_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            Return String.Empty
        End Get
    End Property

    Protected Overridable ReadOnly Property AnchoHora_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            ' 45px by default; the value also fixes the width the timeEntry scripts apply.
            Return Me.MINWIDTHHora & "px"
        End Get
    End Property

    Protected Overridable ReadOnly Property AnchoTotal_CssStyle_Width() As String
        Get
            Return String.Empty
        End Get
    End Property

    Protected Overridable ReadOnly Property AnchoInutFecha(ByVal ModoEditable As Boolean) As Integer
        Get
            Return MINWIDTHFecha
        End Get
    End Property


    Protected Overridable ReadOnly Property AnchoInputHora(ByVal ModoEditable As Boolean) As Integer
        Get
            Return MINWIDTHHora
        End Get
    End Property

    Protected Overridable ReadOnly Property AnchoTotal() As Integer
        Get
            Return MyBase.ControlWidth
        End Get
    End Property


    Protected Overrides Sub TabularconEnter()
        'Si tiene tabular con enter habilitado
        If Me.TABULAR_CON_ENTER_HABILITADO Then
            Me.InputText.Attributes("onkeypress") &= "javascript:tabular(event,this)"
            Me.InputText.Attributes("class") = cAppCSS.AddClass(Me.InputText.Attributes("class"), " PWTABENTER ")
        End If
    End Sub

    Protected Overridable ReadOnly Property Hour_Mode() As String
        Get
            ' Falls back to "dropdown" when the form field does not set hour_mode.
            Return Me.CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("hour_mode", "dropdown")
        End Get
    End Property

    Protected Overridable ReadOnly Property Hour_Lapse() As Integer
        Get
            ' The per-field hour_dropdown_lapse overrides the MiCom default.
            Dim Lapse As Integer = CampoFormulario.PropiedadesAvanzadas.ItemValueInt("hour_dropdown_lapse", MiCom.Modo_SelectorHora_lapso)
            Return Lapse

        End Get
    End Property

End Class
