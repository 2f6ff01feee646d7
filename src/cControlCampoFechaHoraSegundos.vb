' Shows a date-time-with-seconds form field as two HTML text inputs, one for the date and one for
' the time, placed in a one-row, two-cell table inside a container. pJS_CreateControls builds the
' inputs from the process datum, which is split into date and time strings with optional time-zone
' conversion. It also registers activate and deactivate script functions keyed on the unique
' control name. ModificarDatoProceso joins both inputs, parses them and stores the result, and
' AsignarValor writes the datum back into the inputs. The width properties share fixed pixel
' sizes. The required, error and read-only methods keep the time input's CSS class equal to the
' date input's.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports _Apunte
Imports _Comunes
Imports _PWResources
Imports System.Web.UI.HtmlControls

Public Class cControlCampoFechaHoraSegundos
    Inherits cControlCampoFechaBase

    ''' <summary>
    ''' Time input, created only by pJS_CreateControls; CambiarModoObligatorio,
    ''' p_AniadirCodigoParaCalculos and TabularconEnter use it without a null check, so they depend
    ''' on creation having happened first.
    ''' </summary>
    Protected InputTextHora As HtmlInputText

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Crea el control aunque no esté rellena la propiedad pCampoFormulario. Tiene que estar llena la propiedad pDatoProceso
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

    End Sub

    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        ' The base builds the controls with positioning off and zero offsets, then the widths
        ' below override the pixel widths set during creation. Minimums are 60 px for the date, 65
        ' plus the icon width for the time, and AnchoTotal for the container.
        MyBase.AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, 0, 0, EsVisible)
        pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive
        InputText.Style("min-width") = 60.ToString + "px"
        InputTextHora.Style("min-width") = AnchoInputHora(False).ToString + "px"
        Contenedor.Style("min-width") = AnchoTotal.ToString + "px"

        InputText.Style("width") = AnchoFecha_CssStyle_Width(Editable)
        InputTextHora.Style("width") = AnchoHora_CssStyle_Width(Editable)
        Contenedor.Style("width") = "100%"
    End Sub


    ''' <summary>
    ''' En responsive el control va relleno. En modos antiguos relleno excepto el caso de ser campo editable, donde tiene que dejar hueco para poner imagenes como el calendario..
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property AnchoFecha_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            ' Responsive rendering or Grid creation makes the date input fill its cell, and when
            ' editable it leaves room for one icon; with AnchoIcono 24 this gives "calc(100% -
            ' 24px)". Other modes use the fixed pixel width from AnchoInutFecha.
            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Or Me.pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & AnchoIcono.ToString & "px)", "100%")
            Else
                Return Me.AnchoInutFecha(ModoEditable).ToString + "px"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the date width, but the fixed-pixel case comes from AnchoInputHora.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property AnchoHora_CssStyle_Width(ByVal ModoEditable As Boolean) As String
        Get
            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Or Me.pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid Then
                Return IIf(ModoEditable, "calc(100% - " & AnchoIcono.ToString & "px)", "100%")
            Else
                Return Me.AnchoInputHora(ModoEditable).ToString + "px"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only Responsive rendering returns 100%; unlike the two width properties above, Grid creation
    ''' still gets fixed pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal_CssStyle_Width As String
        Get
            If Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
                Return "100%"
            Else
                Return Me.AnchoTotal.ToString + "px"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Anchura de la parte de la fecha reservando espacio para la hora (esta funcion devuelve la anchura de la fecha todo lo grande que se puede sin contar con el espacio de la hora)
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property AnchoInutFecha(ByVal ModoEditable As Boolean) As Integer
        Get
            Dim Cnt As Integer
            ' Editable: the control width minus two icons and the 65 px time input, with a floor
            ' of 60. With ControlWidth 300 and AnchoIcono 24 this is 300 - 24 - 65 - 24 = 187.
            If ModoEditable Then
                Cnt = (Me.ControlWidth _
                                - Me.AnchoIcono _
                                - AnchoInputHora(True) _
                                - Me.AnchoIcono)
                If Cnt < 60 Then Cnt = 60
            Else
                ' Read-only: the time width already includes one icon, so 300 - (65 + 24) = 211 in
                ' the same example. The floor is 84.
                Cnt = Me.ControlWidth - AnchoInputHora(False)
                If Cnt < (60 + 24) Then Cnt = (60 + 24)
            End If
            Return Cnt
        End Get
    End Property

    Protected Overloads Overrides ReadOnly Property AnchoInputHora(ByVal ModoEditable As Boolean) As Integer
        Get
            ' The time input is 65 px when editable; when read-only the icon width is added here
            ' instead of being subtracted from the date width.
            Dim Cnt As Integer = 65 + IIf(ModoEditable, 0, Me.AnchoIcono)
            Return Cnt
        End Get
    End Property

    Protected Overrides ReadOnly Property AnchoTotal() As Integer
        Get
            Dim Cnt As Integer = Me.ControlWidth
            ' The floor is 173 px, so a ControlWidth of 120 still yields 173.
            Dim MinCnt As Integer = 24 + 60 + 24 + 65
            If Cnt < MinCnt Then Cnt = MinCnt
            Return Cnt
        End Get
    End Property

    Protected Overrides Sub pJS_CreateControls(Optional ByVal soloLectura As Boolean = False, Optional ByVal posicionar As Boolean = True, Optional ByVal incluirLabel As Boolean = True, Optional ByVal topBase As Integer = 0, Optional ByVal leftBase As Integer = 0, Optional ByVal esVisible As Boolean = True)

        ' Without a form field nothing is built, and InputText and InputTextHora keep whatever
        ' they held before.
        If pCampoFormulario Is Nothing Then Exit Sub

        ' Stores the options so CambiarModoSoloLectura can rebuild the control with the same
        ' position, label and visibility.
        GuardaUltimasOpciones(soloLectura, posicionar, incluirLabel, topBase, leftBase, esVisible)

        ' Only fields of type IsFechaHora are built; for any other type the container is left
        ' untouched.
        If pCampoFormulario.Tipo(False).TipoCampo = eTipoCampoformulario.IsFechaHora Then

            Dim xTXT As HtmlTable

            Dim Fecha As String = String.Empty
            Dim Hora As String = String.Empty
            ' Date and time strings come from the datum, converted to the time zone when the field
            ' asks for it. Without a datum both stay empty, because the default-value branch does
            ' nothing.
            If Not pDatoProceso Is Nothing Then
                Dim ConvZon As Boolean = CampoFormulario.Convertir_Fecha_A_ZonaHoraria
                Fecha = DatoFecha.ToStringSoloFecha(ConvZon)
                Hora = DatoFecha.ToStringSoloHoraConSegundos(ConvZon)
            Else
                If Not String.IsNullOrEmpty(Me.pCampoFormulario.ValorXdefecto) Then
                    'Creo que este codigo no puede darse porque hay un override y llama a MyBase
                End If
            End If

            ' Clearing first means a rebuild, for example from CambiarModoSoloLectura, does not
            ' duplicate the table or the scripts.
            Contenedor.Controls.Clear()
            Contenedor.ID = "CONT_" & Me.NombreControlUnico
            Contenedor.Style("vertical-align") = "top"
            Contenedor.Style("white-space") = "nowrap"
            Contenedor.Attributes("class") = CampoFormulario.cssClass_Modif
            ' A pixel width is set even in responsive mode; AddControls_ParaResponsive replaces it
            ' after this runs.
            Contenedor.Style("width") = AnchoTotal.ToString & "px"

            InputText = New HtmlInputText
            InputText.ID = "DATTXT_" & Me.NombreControlUnico
            InputText.Value = Fecha
            InputText.Style("width") = AnchoFecha_CssStyle_Width(Editable)

            ' The time input's ID is assigned further down, in the editable or read-only branch.
            InputTextHora = New HtmlInputText
            InputTextHora.Value = Hora
            InputTextHora.Style("width") = AnchoHora_CssStyle_Width(Editable)

            ' The generated functions embed scripts that address the inputs by "DATTXT_" plus the
            ' name and by the same ID plus "_Hora", so both inputs must keep exactly those IDs.
            Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarFechaHora" & Me.NombreControlUnico & "() {" & pJQuery_Activarcontrol() & "}"))
            Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarFechaHora" & Me.NombreControlUnico & "() {" & pJQuery_Desactivarcontrol() & "}"))

            xTXT = cUtilMisc.CrearHtmlTable(1, 2)
            xTXT.Attributes("class") = "PWFechaHora"
            xTXT.Style("vertical-align") = "bottom"
            xTXT.Style("width") = "100%"

            xTXT.Rows(0).Cells(0).Controls.Add(InputText)
            xTXT.Rows(0).Cells(1).Controls.Add(InputTextHora)

            'Inicialmente esto ya se hace en addcontrol, pero da error
            xTXT.Rows(0).Cells(0).Style("display") = "table-cell"
            xTXT.Rows(0).Cells(1).Style("display") = "table-cell"

            'classe
            InputText.Attributes("class") = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, SenialarCambios)
            ' The date marker class is appended, then "grupofecha" is inserted only if the exact
            ' space-padded sequence " form-control PWTextBox " is present.
            InputText.Attributes("class") += " PWFechaHora_Fecha "
            InputText.Attributes("class") = InputText.Attributes("class").Replace(" form-control PWTextBox ", " grupofecha form-control PWTextBox ")


            ' The time input copies the whole date class, including the PWFechaHora_Fecha marker.
            InputTextHora.Attributes("class") = InputText.Attributes("class")

            If Editable Then

                ' The date ID plus "_Hora" equals "DATTXT_" plus the name plus "_Hora", which is
                ' the ID the activation script targets.
                InputTextHora.ID = InputText.ID & "_Hora"

                If ComprobarCambiosAntesDeSalir Then
                    Me.AniadirControlDeCambios()
                End If

                ' The field is activated once the document is ready, using the jQuery ready
                ' shorthand.
                Contenedor.Controls.Add(cUtilMisc.fAux_Script("$(function(){ ActivarFechaHora" & Me.NombreControlUnico & "(); });"))

                Contenedor.Style("white-space") = "nowrap"
                xTXT.Rows(0).Cells(0).Attributes("class") = CampoFormulario.cssClass_Modif
                xTXT.Rows(0).Cells(1).Attributes("class") = CampoFormulario.cssClass_Modif
            Else
                InputText.Disabled = True

                ' The read-only branch builds the same ID, so the deactivation script finds the
                ' time input in either mode.
                InputTextHora.ID = "DATTXT_" & Me.NombreControlUnico & "_Hora"

                InputTextHora.Disabled = True
            End If

            xTXT.Rows(0).Cells(0).Attributes("class") = CampoFormulario.cssClass_Modif
            xTXT.Rows(0).Cells(1).Attributes("class") = CampoFormulario.cssClass_Modif

            ' Cell minimums use the integer widths rather than the CSS strings, so they stay in
            ' pixels even when the inputs are percentage-based.
            xTXT.Rows(0).Cells(0).Style("min-width") = Me.AnchoInutFecha(Editable).ToString() & "px"

            xTXT.Rows(0).Cells(1).Style("min-width") = Me.AnchoInputHora(Editable).ToString() & "px"

            xTXT.Rows(0).Cells(1).Style("width") = Me.AnchoInputHora(Editable).ToString() & "px"

            Contenedor.Controls.Add(xTXT)

            ' Absolute placement applies only when requested, and the base offsets are added to
            ' the control's own left and top.
            If posicionar Then
                Contenedor.Style("position") = "absolute"
                Contenedor.Style("left") = (ControlLeft + leftBase).ToString() & "px"
                Contenedor.Style("top") = (ControlTop + topBase).ToString() & "px"
            End If

            'afegit fix, perque en modeTimeSheet no es fa el PlaceHolder.
            Me.AddPlaceHolder(InputText)

        End If

    End Sub

    Protected Overrides Function pJQuery_Activarcontrol() As String
        ' Date activation and time-with-seconds activation are joined by a line break into one
        ' script body.
        Dim C As String = _
         Me.pJQuery_ActivarcontrolFecha("DATTXT_" & Me.NombreControlUnico) & vbCrLf & _
         Me.pJQuery_ActivarcontrolHoraSeg("DATTXT_" & Me.NombreControlUnico & "_Hora")

        Return C
    End Function

    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        ' Deactivation pairs the date deactivator with the plain time deactivator.
        Dim C As String = _
         Me.pJQuery_DesActivarcontrolFecha("DATTXT_" & Me.NombreControlUnico) & vbCrLf & _
         Me.pJQuery_DesactivarcontrolHora("DATTXT_" & Me.NombreControlUnico & "_Hora")
        Return C
    End Function

    Protected Overrides Sub p_AniadirCodigoParaCalculos()
        ' The base runs first, so the date input's onchange is already set when it is copied.
        MyBase.p_AniadirCodigoParaCalculos()

        Dim PermitirCalculosOculto As Boolean = False 'para saber si añadir o no el codigo necesario para los cálculos
        PermitirCalculosOculto = cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag)

        If PermitirCalculosOculto Then

            ' Copying the handler makes a change to either the date or the time trigger the same
            ' calculation.
            InputTextHora.Attributes("onchange") = InputText.Attributes("onchange") 'Es la misma, la de la fecha

        End If

    End Sub

    Public Overrides Function Dato2Compare2String() As String
        Try
            ' A value is produced only when changes are being flagged.
            If Not SenialarCambios() Then Return String.Empty

            ' The comparison value is parsed with the "dd/MM/yyyy" pattern and rendered with
            ' hours, minutes and seconds. An empty parse or any exception yields an empty string.
            Dim FechaI As New _Comunes.cCIBFecha(Me.MiControlFormularioContenedor.Datos2Compare.Item(Me.DatoProceso.Nombre).ToString.Trim, "dd/MM/yyyy", Nothing)

            If FechaI.IsNothing Then Return String.Empty

            Return FechaI.ToString("dd/MM/yyyy HH:mm:ss")

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Protected ReadOnly Property DatoFecha() As cDatoProcesoFechaHoraSegundos
        Get
            ' DirectCast throws if the datum is not a cDatoProcesoFechaHoraSegundos.
            Return DirectCast(Me.pDatoProceso, cDatoProcesoFechaHoraSegundos)
        End Get
    End Property

    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' Nothing or DBNull counts as empty; other values are checked by the typed datum. A
            ' missing pDatoProceso itself would throw here.
            If pDatoProceso.ObjValor Is Nothing OrElse pDatoProceso.ObjValor Is DBNull.Value Then
                Return True
            Else
                Return DatoFecha.IsNull
            End If
        End Get
    End Property

    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))
        If Not Me.pCampoFormulario Is Nothing Then
            ' An explicit value overrides the form definition. Nothing clears the override, and
            ' the label falls back to the definition's flag.
            If OBlvalue.HasValue Then
                Me.pCampoFormulario.SetObligatorio_ = OBlvalue
                Me.fAux_CambiarModoObligatorioLabel(OBlvalue.Value)
            Else
                Me.pCampoFormulario.SetObligatorio_ = Nothing
                Me.fAux_CambiarModoObligatorioLabel(Me.pCampoFormulario.Obligatorio_)
            End If
        End If
        ' A Nothing value falls back to the form definition's required flag, as the label does.
        If OBlvalue.GetValueOrDefault(Me.pCampoFormulario IsNot Nothing AndAlso Me.pCampoFormulario.Obligatorio_) Then
            InputText.Attributes("class") = cAppCSS.AddClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
            ' The time input takes the date input's full class rather than getting its own edit,
            ' keeping the two inputs identical.
            InputTextHora.Attributes("class") = InputText.Attributes("class")
        Else
            InputText.Attributes("class") = cAppCSS.RemoveClass(InputText.Attributes("class"), " PWTextBoxObligatorio ")
            InputTextHora.Attributes("class") = InputText.Attributes("class")
        End If
    End Sub

    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)

        ' The base runs first; the local work below only restyles the two inputs.
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        If Me.InputText Is Nothing Or Me.InputTextHora Is Nothing Then Exit Sub

        Dim class_name As String = InputText.Attributes("class")
        ' Nothing becomes an empty string so the Replace calls cannot fail.
        If class_name = Nothing Then class_name = ""
        ' Removing the error class for this level before optionally re-adding it avoids
        ' duplicates. One pass of the double-space replace collapses the gap left behind, so "a X
        ' b" with X removed becomes "a b".
        class_name = class_name.Replace(Me.AppCSSContext.PWResourseCss(NivelError), "").Replace("  ", " ")
        If ConError Then
            class_name = class_name & " " & Me.AppCSSContext.PWResourseCss(NivelError)
        End If
        InputText.Attributes("class") = class_name
        InputTextHora.Attributes("class") = class_name


    End Sub
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub
        ' A forced read-only field can be switched to read-only but never back to editable.
        If Me.ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        If Not Me.pCampoFormulario Is Nothing Then Me.pCampoFormulario.Sololectura_ = SLvalue
        ' The control is rebuilt only when the mode actually changes. Typed values are saved
        ' before CreateControls because the rebuild reloads from the datum, then restored into the
        ' new inputs.
        If Me.pSoloLectura <> SLvalue Then
            Me.Contenedor.Controls.Clear()
            Dim Fecha As String = Me.InputText.Value
            Dim Hora As String = Me.InputTextHora.Value
            Me.CreateControls(SLvalue, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
            Me.InputText.Value = Fecha
            Me.InputTextHora.Value = Hora
        End If
    End Sub

    Public Overloads Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Any previous format error is cleared before validating again.
        pAuxQuitarErrorDeFormato()

        ' With no datum there is nothing to write, which counts as success.
        If pDatoProceso Is Nothing Then Return True
        Dim txtFechaHoraSegundos As String
        Dim Fecha As String
        Dim Hora As String

        ' In script mode the date comes from the HTML input, otherwise from the server text box
        ' NetInputText; the time always comes from InputTextHora.
        If EsJavascript Then
            Fecha = InputText.Value.Trim
        Else
            Fecha = NetInputText.Text.Trim
        End If
        Hora = InputTextHora.Value.Trim


        ' Only when both are empty is the value cleared. A time with an empty date still goes to
        ' parsing as " " plus the time.
        If String.IsNullOrEmpty(Fecha) AndAlso String.IsNullOrEmpty(Hora) Then
            pDatoProceso.ObjValor = Nothing

        Else

            ' When Hora is null by cUtilCadena.IsNull the time defaults to midnight, so a date
            ' text D becomes "D 00:00:00".
            txtFechaHoraSegundos = Fecha & " " & IIf(cUtilCadena.IsNull(Hora), "00:00:00", Hora)

            Dim aDate As Date
            If MyTyparse_(txtFechaHoraSegundos, aDate) Then

                Dim ConvZon As Boolean = CampoFormulario.Convertir_Fecha_A_ZonaHoraria
                ' The entry is read as the employee's time zone, converted to UTC, then to the
                ' server's local zone, so the stored value is server-local time.
                If ConvZon Then
                    Dim dtUTC As DateTime
                    dtUTC = MiCom.MiEmpleadoObject.TimeZone.ConvertTimeZoneDateToUTC(aDate)
                    Dim dTemp As Date = cTimeZoneInfo.LocalTimeZoneInfo().ConvertUTCToTimeZoneDate(dtUTC)
                    pDatoProceso.ObjValor = dTemp
                Else
                    pDatoProceso.ObjValor = aDate
                End If
            Else

                ' The message is appended with a "-" prefix, the translated title and the
                ' translated text, and the field is marked. Returning False leaves the datum
                ' unchanged.
                Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una fecha válida", Nothing)
                pAuxErrorDeFormato("¬No es una fecha válida")

                Return False
            End If

        End If
        Return True
    End Function

    Protected Overrides Function MyTyparse_(ByVal txtFechaHoraSegundos As String, ByRef aDate As Date) As Boolean
        ' With CONFIG_CULTURA enabled, the joined text must match FormatoFechaHoraSegundos exactly
        ' in the employee's culture. Otherwise a lenient parse with the current culture is used.
        If MiCom.Habilitado("CONFIG_CULTURA") Then

            Dim r As Boolean = Date.TryParseExact(txtFechaHoraSegundos, MiCom.FormatoFechaHoraSegundos, MiCom.MiEmpleadoObject.CultureInfo, System.Globalization.DateTimeStyles.None, aDate)
            Return r
        Else
            Return Date.TryParse(txtFechaHoraSegundos, aDate)
        End If
    End Function

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Dim Fecha As String = String.Empty
        Dim Hora As String = String.Empty
        ' This is the inverse of ModificarDatoProceso: without a datum both inputs are set to
        ' empty strings.
        If Not pDatoProceso Is Nothing Then
            Dim ConvZon As Boolean = CampoFormulario.Convertir_Fecha_A_ZonaHoraria
            Fecha = DatoFecha.ToStringSoloFecha(ConvZon)
            Hora = DatoFecha.ToStringSoloHoraConSegundos(ConvZon)
        Else
            If Not String.IsNullOrEmpty(Me.pCampoFormulario.ValorXdefecto) Then
                ' Se supone que aquí ya debería de tener el valor por defecto cargado en pDatoProceso
            End If

        End If


        ' The null guards allow calling this before the inputs are created, and it always reports
        ' success.
        If Not InputText Is Nothing Then InputText.Value = Fecha
        If Not InputTextHora Is Nothing Then InputTextHora.Value = Hora
        Return True
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' Emits script that reads the value through get_cControlCampoFechaHora and pushes it only
        ' when it is not null. Single quotes in the column name are doubled because the name sits
        ' inside a single-quoted literal.
        Return "CValue=get_cControlCampoFechaHora('" & Me.NombreControlUnico & "'); if(CValue!=null){dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
    End Function

    Protected Overrides Sub TabularconEnter()
        ' The base handles the date input; the time input gets the same Enter-to-tab handler and
        ' the PWTABENTER class.
        MyBase.TabularconEnter()
        InputTextHora.Attributes("onkeypress") += "javascript:tabular(event,this)"
        InputTextHora.Attributes("class") = cAppCSS.AddClass(InputTextHora.Attributes("class"), " PWTABENTER ")

    End Sub

End Class
