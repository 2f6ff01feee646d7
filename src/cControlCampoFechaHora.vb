' Renders a date-time form field as two HTML text inputs, one for the date and one for the time,
' placed in a one-row, two-cell table inside the inherited container, and converts between those
' inputs and the underlying process datum. pJS_CreateControls builds the markup and emits named
' activate and deactivate script functions. ModificarDatoProceso reads both inputs back, joins
' them, parses the text and optionally shifts the time zone. AsignarValor writes the datum back
' into the inputs. The width properties compute pixel or CSS widths, with floors of 60 px for the
' date and 45 px for the time plus 24 px allowances. InputText and InputTextHora are created by
' pJS_CreateControls and are used directly by the class-changing methods, which mostly copy the
' date input's class string onto the time input.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpContext

Imports _Comunes
Imports _Apunte
Imports _PWResources

Public Class cControlCampoFechaHora
    Inherits cControlCampoFechaBase

    ''' <summary>
    ''' Time input paired with the inherited InputText that holds the date; a new instance replaces
    ''' it on every call to pJS_CreateControls.
    ''' </summary>
    Protected InputTextHora As System.Web.UI.HtmlControls.HtmlInputText

    Public Sub New(ByRef P As Page)
        MyBase.New(P)

    End Sub
    ''' <summary>
    ''' Grid layout uses the responsive sizing; the two input-width properties also switch to their
    ''' percentage form when pModoCreacion is Grid.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ParaGrid()
        DimensionarControl_Responsive()
    End Sub
    ''' <summary>
    ''' Builds the generic controls without absolute positioning (False and zero offsets); the 60
    ''' and 45 px minimums match the floors in AnchoInutFecha and AnchoInputHora, and the
    ''' container's 153 px equals the 84 + 69 px cell minimums; the cast requires Ctrl to be an
    ''' HtmlGenericControl.
    ''' </summary>
    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional IncluirLabel As Boolean = True, Optional EsVisible As Boolean = True)
        AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, 0, 0, EsVisible)
        pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Responsive
        'controles
        InputText.Style("min-width") = 60.ToString & "px"
        InputText.Style("width") = Me.AnchoFecha_CssStyle_Width(Editable)
        InputTextHora.Style("min-width") = 45.ToString & "px"
        InputTextHora.Style("width") = AnchoHora_CssStyle_Width(Editable)
        'contenedor
        Contenedor.Style("min-width") = 153.ToString & "px"
        Contenedor.Style("width") = "100%"
        CType(Ctrl, System.Web.UI.HtmlControls.HtmlGenericControl).Style("min-width") = Contenedor.Style("min-width")

    End Sub

    ''' <summary>
    ''' In responsive rendering or grid creation, an editable input gets "calc(100% - 24px)" and a
    ''' read-only one "100%"; otherwise a fixed pixel width comes from AnchoInutFecha; IIf evaluates
    ''' both branches and its Object result becomes the String.
    ''' </summary>
    Default Protected Overrides ReadOnly Property AnchoFecha_CssStyle_Width(ModoEditable As Boolean) As String
        Get
            If (ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.responsivo Or Me.pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid) Then
                Return IIf(ModoEditable, "calc(100% - " & 24.ToString() & "px" & ")", "100%")
            Else
                Return (AnchoInutFecha(ModoEditable).ToString() & "px")
            End If
        End Get
    End Property
    Protected Overrides ReadOnly Property AnchoHora_CssStyle_Width(ModoEditable As Boolean) As String
        Get
            If (ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.responsivo Or Me.pModoCreacion = cControlElementoFormulario.eModoCreacionControl.Grid) Then
                Return IIf(ModoEditable, "calc(100% - " & 24.ToString() & "px" & ")", "100%")
            Else
                Return (AnchoInputHora(ModoEditable).ToString() & "px")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only responsive rendering gives a percentage here; unlike the input widths, grid creation
    ''' mode still yields pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal_CssStyle_Width As String
        Get
            If (ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.responsivo) Then
                Return "100%"
            Else
                Return AnchoTotal.ToString() & "px"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Example with ControlWidth 300: editable gives 300 - 24 - 45 - 24 = 207, read-only gives 300
    ''' - 69 = 231; with ControlWidth 150 editable gives 57, raised to the 60 floor, and read-only
    ''' gives 81, raised to 84.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInutFecha(ModoEditable As Boolean) As Integer
        Get
            Dim valor As Integer
            If ModoEditable Then
                valor = Me.ControlWidth - 24 - Me.AnchoInputHora(True) - 24
                If valor < 60 Then valor = 60
            Else
                valor = (Me.ControlWidth - Me.AnchoInputHora(False))
                If valor < (60 + 24) Then valor = (60 + 24)
            End If
            Return valor
        End Get
    End Property
    ''' <summary>
    ''' Editable yields 45, read-only 69; in read-only mode the 24 px is added to the time input
    ''' itself rather than subtracted from the date width.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoInputHora(ModoEditable As Boolean) As Integer
        Get
            Dim valor As Integer
            valor = 45 + (IIf(ModoEditable, 0, 24))
            Return valor
        End Get
    End Property
    ''' <summary>
    ''' Never below 153, the sum of the 84 and 69 px cell minimums set in pJS_CreateControls, so a
    ''' ControlWidth of 100 returns 153.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoTotal() As Integer
        Get
            Dim valor As Integer
            valor = Me.ControlWidth
            Dim minimo As Integer = (84 + 69)
            If valor < minimo Then valor = minimo
            Return valor
        End Get
    End Property

    ''' <summary>
    ''' Options are saved before the type check so CambiarModoSoloLectura can rebuild with them,
    ''' even when the field type then stops the build.
    ''' </summary>
    Protected Overrides Sub pJS_CreateControls(Optional soloLectura As Boolean = False, Optional posicionar As Boolean = True, Optional incluirLabel As Boolean = True, Optional topBase As Integer = 0, Optional leftBase As Integer = 0, Optional esVisible As Boolean = True)

        If Me.pCampoFormulario Is Nothing Then Exit Sub
        GuardaUltimasOpciones(soloLectura, posicionar, incluirLabel, topBase, leftBase, esVisible)

        ' Only FechaHora fields are built; any other type leaves the container as it was.
        If (Me.pCampoFormulario.Tipo(False).TipoCampo <> eTipoCampoformulario.FechaHora) Then Exit Sub

        Dim HtmlTable1 As System.Web.UI.HtmlControls.HtmlTable
        Dim txtFecha As String = String.Empty
        Dim txtHora As String = String.Empty

        ' Text comes from the datum using the field's time-zone flag; a datum with no value leaves
        ' both inputs empty, and the default-value branch sets nothing.
        If Not pDatoProceso Is Nothing Then
            If Not pDatoProceso.ObjValor Is Nothing Then
                Dim ConvertirFechaLocal As Boolean = Me.CampoFormulario.Convertir_Fecha_A_ZonaHoraria
                txtFecha = Me.DatoFecha.ToStringSoloFecha(ConvertirFechaLocal)
                txtHora = Me.DatoFecha.ToStringSoloHora(ConvertirFechaLocal)
            End If
        Else
            If Not String.IsNullOrEmpty(Me.pCampoFormulario.ValorXdefecto) Then
            End If
        End If

        ' Clearing first makes repeated calls replace the scripts and table instead of appending
        ' another copy.
        Me.Contenedor.Controls.Clear()
        Me.Contenedor.ID = "CONT_" & NombreControlUnico
        Me.Contenedor.Style("vertical-align") = "top"
        Me.Contenedor.Style("white-space") = "nowrap"
        Me.Contenedor.Attributes("class") = Me.CampoFormulario.cssClass_Modif


        ' Always pixels here; AnchoTotal_CssStyle_Width is not consulted.
        Me.Contenedor.Style("width") = AnchoTotal.ToString() & "px"
        Me.InputText = New System.Web.UI.HtmlControls.HtmlInputText
        Me.InputText.ID = "DATTXT_" & NombreControlUnico
        Me.InputText.Value = txtFecha
        Me.InputText.Style("width") = Me.AnchoFecha_CssStyle_Width(Editable)

        Me.InputTextHora = New System.Web.UI.HtmlControls.HtmlInputText
        Me.InputTextHora.Value = txtHora
        Me.InputTextHora.Style("width") = Me.AnchoHora_CssStyle_Width(Editable)
        'Calendario
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function ActivarFechaHora" & NombreControlUnico & "() {" & pJQuery_Activarcontrol() & "}"))
        Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("function DesactivarFechaHora" & NombreControlUnico & "() {" & pJQuery_Desactivarcontrol() & "}"))

        HtmlTable1 = cUtilMisc.CrearHtmlTable(1, 2)
        HtmlTable1.Attributes("class") = "PWFechaHora"
        HtmlTable1.Style("vertical-align") = "bottom"
        HtmlTable1.Style("width") = "100%"
        HtmlTable1.Rows(0).Cells(0).Controls.Add(InputText)
        HtmlTable1.Rows(0).Cells(1).Controls.Add(InputTextHora)

        HtmlTable1.Rows(0).Cells(0).Style("display") = "table-cell"
        HtmlTable1.Rows(0).Cells(1).Style("display") = "table-cell"
        ' The class string reflects the required, error, read-only and change-marking flags; the
        ' Replace inserts grupofecha only when the exact padded " form-control PWTextBox "
        ' sequence is present, and the time input copies the whole string including
        ' PWFechaHora_Fecha.
        Me.InputText.Attributes("class") = cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Editable, SenialarCambios()) & " PWFechaHora_Fecha "
        Me.InputText.Attributes("class") = Me.InputText.Attributes("class").Replace(" form-control PWTextBox ", " grupofecha form-control PWTextBox ")
        Me.InputTextHora.Attributes("class") = Me.InputText.Attributes("class")

        ' Both branches give the time input the ID "DATTXT_<name>_Hora"; only the editable branch
        ' calls the activation function once the page is ready, while the read-only branch
        ' disables both inputs.
        If Editable Then
            Me.InputTextHora.ID = Me.InputText.ID & "_Hora"
            If Me.ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()
            Me.Contenedor.Controls.Add(cUtilMisc.fAux_Script("$(function(){ " & "ActivarFechaHora" & NombreControlUnico & "(); });"))
            Contenedor.Style("white-space") = "nowrap"
        Else
            Me.InputText.Disabled = True
            Me.InputTextHora.ID = "DATTXT_" & NombreControlUnico & "_Hora"
            Me.InputTextHora.Disabled = True
        End If

        HtmlTable1.Rows(0).Cells(0).Attributes("class") = Me.CampoFormulario.cssClass_Modif
        HtmlTable1.Rows(0).Cells(1).Attributes("class") = Me.CampoFormulario.cssClass_Modif

        ' 84 + 69 = 153, the floor in AnchoTotal; fixing the time cell at 69 px leaves the rest of
        ' the 100% table to the date cell.
        HtmlTable1.Rows(0).Cells(0).Style("min-width") = 84.ToString() & "px"
        HtmlTable1.Rows(0).Cells(1).Style("min-width") = 69.ToString() & "px"
        HtmlTable1.Rows(0).Cells(1).Style("width") = 69.ToString() & "px"


        Me.Contenedor.Controls.Add(HtmlTable1)


        ' Posicionar is the posicionar parameter, since names are case-insensitive; the base
        ' offsets are added to the control's own left and top.
        If Posicionar = True Then
            Me.Contenedor.Style("position") = "absolute"
            Me.Contenedor.Style("left") = (ControlLeft + leftBase).ToString() & "px"
            Me.Contenedor.Style("top") = (ControlTop + topBase).ToString() & "px"
        End If
        ' Only the date input receives the placeholder.
        Me.AddPlaceHolder(Me.InputText)
    End Sub
    Protected Overrides Function pJQuery_Activarcontrol() As String
        Dim result As String = pJQuery_ActivarcontrolFecha("DATTXT_" & NombreControlUnico) & vbCrLf & _
               pJQuery_ActivarcontrolHora("DATTXT_" & NombreControlUnico & "_Hora")
        Return result
    End Function
    Protected Overrides Function pJQuery_Desactivarcontrol() As String
        Dim result As String = pJQuery_DesActivarcontrolFecha("DATTXT_" & NombreControlUnico) & vbCrLf & _
               pJQuery_DesactivarcontrolHora("DATTXT_" & NombreControlUnico & "_Hora")
        Return result
    End Function
    Protected Overrides Sub p_AniadirCodigoParaCalculos()
        MyBase.p_AniadirCodigoParaCalculos()
        ' Runs after the base call so it copies the onchange handler the base just set, making
        ' edits to either part trigger the same calculation; this happens only when asynchronous
        ' calculations are enabled.
        If cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) Then
            Me.InputTextHora.Attributes("onchange") = Me.InputText.Attributes("onchange")
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string unless change-marking is on; the stored comparison text is read with
    ''' format "dd/MM/yyyy" and returned as "dd/MM/yyyy HH:mm", and any exception, such as a missing
    ''' key, also yields an empty string.
    ''' </summary>
    Public Overrides Function Dato2Compare2String() As String
        Try
            If Me.SenialarCambios = False Then Return String.Empty
            Dim aFecha As New _Comunes.cCIBFecha(Me.MiControlFormularioContenedor.Datos2Compare(Me.DatoProceso.Nombre).ToString().Trim(), "dd/MM/yyyy", Nothing)

            If aFecha.IsNothing Then Return String.Empty
            Return aFecha.ToString("dd/MM/yyyy HH:mm")
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' DirectCast throws InvalidCastException when the datum is of another type; Nothing passes
    ''' through as Nothing.
    ''' </summary>
    Protected ReadOnly Property DatoFecha As _Apunte.cDatoProcesoFechaHora
        Get
            Dim result As _Apunte.cDatoProcesoFechaHora
            result = DirectCast(Me.pDatoProceso, _Apunte.cDatoProcesoFechaHora)
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Nothing or DBNull count as empty before the datum's own IsNull is consulted; pDatoProceso
    ''' itself must be set.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio As Boolean
        Get
            If Me.pDatoProceso.ObjValor Is Nothing OrElse Me.pDatoProceso.ObjValor Is DBNull.Value Then Return True
            Return Me.DatoFecha.IsNull
        End Get
    End Property
    ''' <summary>
    ''' An explicit value overrides the field's required flag; Nothing clears the override, so the
    ''' label follows the field's own setting.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As System.Nullable(Of Boolean))
        If Me.pCampoFormulario Is Nothing = False Then
            If OBlvalue.HasValue Then
                Me.pCampoFormulario.SetObligatorio_ = OBlvalue
                Me.fAux_CambiarModoObligatorioLabel(OBlvalue.Value)
            Else
                Me.pCampoFormulario.SetObligatorio_ = Nothing
                Me.fAux_CambiarModoObligatorioLabel(Me.pCampoFormulario.Obligatorio_)
            End If
        End If

        ' With no explicit value the field's flag decides, and with no field at all it is False,
        ' so the required class is removed.
        If OBlvalue.GetValueOrDefault(Me.pCampoFormulario IsNot Nothing AndAlso Me.pCampoFormulario.Obligatorio_) Then
            Me.InputText.Attributes("class") = cAppCSS.AddClass(Me.InputText.Attributes("class"), " PWTextBoxObligatorio ")
            Me.InputTextHora.Attributes("class") = Me.InputText.Attributes("class")
        Else
            Me.InputText.Attributes("class") = cAppCSS.RemoveClass(Me.InputText.Attributes("class"), " PWTextBoxObligatorio ")
            Me.InputTextHora.Attributes("class") = Me.InputText.Attributes("class")
        End If
    End Sub
    ''' <summary>
    ''' Removes the level's error class from the date input's class string, collapses one round of
    ''' double spaces and re-adds the class when ConError is set; the time input receives the same
    ''' string, so e.g. "a X b" becomes "a b" for both.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If (Me.InputText Is Nothing = True Or Me.InputTextHora Is Nothing = True) Then Exit Sub
        Dim i As String = Me.InputText.Attributes("class")
        If i Is Nothing Then i = ""
        i = i.Replace(Me.pArrConErrorClass(NivelError), "").Replace("  ", " ")
        If ConError = True Then
            i &= " " & Me.pArrConErrorClass(NivelError)
        End If
        Me.InputText.Attributes("class") = i
        Me.InputTextHora.Attributes("class") = i
    End Sub


    ''' <summary>
    ''' Switching to editable is refused when ForzarSiempreSoloLectura is set, and nothing is
    ''' rebuilt when the mode is unchanged.
    ''' </summary>
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub
        If Me.ForzarSiempreSoloLectura = True And SLvalue = False Then Exit Sub
        If Not Me.pCampoFormulario Is Nothing Then Me.pCampoFormulario.Sololectura_ = SLvalue
        If Me.pSoloLectura <> SLvalue Then

            Me.Contenedor.Controls.Clear()

            ' CreateControls replaces both inputs and refills them from the datum, so the typed
            ' text is captured here and restored afterwards.
            Dim ValorActual As String = Me.InputText.Value
            Dim ValorActualHora As String = Me.InputTextHora.Value
            Me.CreateControls(SLvalue, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
            Me.InputText.Value = ValorActual
            Me.InputTextHora.Value = ValorActualHora
        End If
    End Sub



    ''' <summary>
    ''' The earlier format error is cleared first; the date is read from InputText in script mode
    ''' and from NetInputText otherwise, and the time always from InputTextHora.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Me.pAuxQuitarErrorDeFormato()
        If Me.pDatoProceso Is Nothing Then Return True
        Dim aDateT21 As DateTime
        Dim texto As String


        Dim auxFecha As String
        If Me.EsJavascript Then
            auxFecha = Me.InputText.Value.Trim()
        Else
            auxFecha = Me.NetInputText.Text.Trim()
        End If

        Dim auxHora As String = Me.InputTextHora.Value.Trim()
        ' Both empty clears the value and counts as success; a date without a time gets "00:00"
        ' appended when cUtilCadena.IsNull judges the time empty.
        If String.IsNullOrEmpty(auxFecha) And String.IsNullOrEmpty(auxHora) Then
            Me.pDatoProceso.ObjValor = Nothing
            Return True
        Else
            texto = auxFecha & " " & IIf(cUtilCadena.IsNull(auxHora), "00:00", auxHora)
            If Me.MyTyparse_(texto, aDateT21) Then
                Dim ConvertirFechaLocal As Boolean = Me.CampoFormulario.Convertir_Fecha_A_ZonaHoraria
                ' The parsed value is taken as the employee's zone, converted to UTC, then to the
                ' zone of cTimeZoneInfo.LocalTimeZoneInfo before storing.
                If ConvertirFechaLocal Then
                    Dim c As DateTime = aDateT21
                    Dim DateUTC As DateTime = MiCom.MiEmpleadoObject.TimeZone.ConvertTimeZoneDateToUTC(c)
                    Dim aLocalDate As DateTime = cTimeZoneInfo.LocalTimeZoneInfo.ConvertUTCToTimeZoneDate(DateUTC)
                    Me.pDatoProceso.ObjValor = aLocalDate
                Else
                    Me.pDatoProceso.ObjValor = aDateT21
                End If


                Return True
            Else
                ' Appends "-<title>: <message>" to Mensaje so messages from several fields
                ' accumulate, marks the format error and returns False without touching the datum.
                Mensaje = Mensaje & "-" & MiCom.GetWord(Me.CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una fecha válida", Nothing)
                Me.pAuxErrorDeFormato("¬No es una fecha válida")
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' With CONFIG_CULTURA the joined "date time" text must match FormatoFechaHora exactly in the
    ''' employee's culture; otherwise DateTime.TryParse uses the current thread culture.
    ''' </summary>
    Protected Overrides Function MyTyparse_(ByVal txtFechaHora As String, ByRef aDate As DateTime) As Boolean
        If Me.MiCom.Habilitado("CONFIG_CULTURA") Then
            Return DateTime.TryParseExact(txtFechaHora, Me.MiCom.FormatoFechaHora, Me.MiCom.MiEmpleadoObject.CultureInfo, System.Globalization.DateTimeStyles.None, aDate)
        Else
            Return DateTime.TryParse(txtFechaHora, aDate)
        End If
    End Function

    ''' <summary>
    ''' Reverse of ModificarDatoProceso, using the same time-zone flag; without a datum both inputs
    ''' are cleared, and the null checks cover calls made before the inputs exist.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Dim ValorString1 As String = String.Empty
        Dim ValorStringHora As String = String.Empty

        If Not Me.pDatoProceso Is Nothing Then
            Dim ConvertirFechaLocal As Boolean = Me.CampoFormulario.Convertir_Fecha_A_ZonaHoraria
            ValorString1 = Me.DatoFecha.ToStringSoloFecha(ConvertirFechaLocal)
            ValorStringHora = Me.DatoFecha.ToStringSoloHora(ConvertirFechaLocal)
        Else
            If Not String.IsNullOrEmpty(Me.pCampoFormulario.ValorXdefecto) Then
            End If
        End If
        If (InputText Is Nothing = False) Then InputText.Value = ValorString1
        If (InputTextHora Is Nothing = False) Then InputTextHora.Value = ValorStringHora
        Return True

    End Function


    Public Overrides Function ControlCalculo_JsParaAjax() As String
        Return "CValue=get_cControlCampoFechaHora('" & NombreControlUnico & "'); if(CValue!=null){dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato);}" & vbCrLf
    End Function
    ''' <summary>
    ''' The base handles the date input; here the tabular handler is appended to the time input's
    ''' onkeypress and PWTABENTER is added so Enter also moves on from the time input.
    ''' </summary>
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
        Me.InputTextHora.Attributes("onkeypress") &= "javascript:tabular(event,this)"
        Me.InputTextHora.Attributes("class") = cAppCSS.AddClass(Me.InputTextHora.Attributes("class"), " PWTABENTER ")
    End Sub

End Class
