' An integer text box for forms that formats and parses numbers in the current employee's culture.
' CreateControls sets client-side key filters, adds the number-formatting scripts once per page
' header, and attaches a blur handler that reformats the entry with group separators.
' ModificarDatoProceso parses the posted text into a Long and checks its digit count, maximum and
' minimum. AsignarValor and ToString render the stored value back in the same culture. The limits
' come from the field's advanced properties, with the digit count capped at MAXCHARVALUE.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes.cUtilCadena
Imports _Apunte.cApuntes

Public Class cControlCampoNumeroEntero_CultureInfo
    Inherits cControlCampoTextBox

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)


        ' The key filters receive the digit limit and the range bounds, or the literal null when a
        ' limit is not positive; e.g. maxlength 6 gives solonum_Entero(event,this,6).
        T.Attributes("onkeypress") = "javascript:solonum_Entero(event,this," & IIf(IntMaxCharLength > 0, IntMaxCharLength, "null") & ");"
        T.Attributes("onkeyup") = "javascript:solo_RangoEntero(this," & IIf(IntMax > 0, IntMax, "null") & "," & IIf(IntMin > 0, IntMin, "null") & ");"


        ' The script tag with ID Jquerynumberformatter marks the header, so several integer fields
        ' on one page add the two libraries only once; jshashtable is added before the formatter.
        If Me.pPag.Header.FindControl("Jquerynumberformatter") Is Nothing Then
            Dim Aux As HtmlControls.HtmlGenericControl
            Dim sp As HtmlControls.HtmlGenericControl

            sp = New HtmlControls.HtmlGenericControl("script")

            sp.Attributes("type") = "text/javascript"
            sp.Attributes("src") = "./JsLibs/jshashtable-3.0.js"

            Me.pPag.Header.Controls.Add(sp)

            Aux = New HtmlControls.HtmlGenericControl("script")
            Aux.Attributes("type") = "text/javascript"
            Aux.Attributes("src") = "./JsLibs/jquery.numberformatter_1.2.4.js"
            Aux.ID = "Jquerynumberformatter"

            Me.pPag.Header.Controls.Add(Aux)
        End If
        Dim CulturalName As String = MiCom.MiEmpleadoObject.CulturaPais.ToLower
        ' On blur the value is parsed and reformatted in the employee's locale; exactly 0 uses
        ' #,##0 so it still shows as 0, while other values use #,###.
        Dim Script As String = " $('#" + T.ID + "').blur(function(){ if(this.value=='0') {  $(this).parseNumber({format:'#,##0', locale:'" & CulturalName & "'});  $(this).formatNumber({format:'#,##0', locale:'" & CulturalName & "'}); }  else { $(this).parseNumber({format:'#,##0', locale:'" & CulturalName & "'});  $(this).formatNumber({format:'#,###', locale:'" & CulturalName & "'}); }  });"

        Me.pPag.Controls.Add(cUtilMisc.fAux_Script(Script))


        Me.T.Style("text-align") = "right"
        Me.T.Style("padding-right") = "2px"
        Me.T.Style("padding-left") = "0px"

        Me.TabularconEnter()
    End Sub

    ''' <summary>
    ''' Upper bound on the digit count; larger maxlength settings are clamped to it.
    ''' </summary>
    Protected MAXCHARVALUE As Integer = 10
    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)

    End Sub

    Public Overrides Sub AniadirContadorDeCaracteres(ByVal MaxChar As Integer, ByVal LeftBase As Integer, ByVal TopBase As Integer, ByVal Posicionar As Boolean)
        'No hace nada para un número entero
    End Sub

    ''' <summary>
    ''' Empty input clears the stored value and succeeds. Other input is parsed with
    ''' NumberStyles.Any in the employee's culture, so the group separators added on blur are
    ''' accepted.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        pAuxQuitarErrorDeFormato()
        If IsNull(T.Text.Trim) Then
            pDatoProceso.ObjValor = Nothing
            ModificarDatoProceso = True
            Exit Function
        End If
        Dim Aux As Long = 0
        Try
            Aux = Long.Parse(T.Text.Trim, Globalization.NumberStyles.Any, Me.MiCom.MiEmpleadoObject.CultureInfo)
        Catch ex As Exception
            Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo) & ":" & MiCom.GetWord("¬no es un dato numérico válido") & vbNewLine
            pAuxErrorDeFormato("¬no es un dato numérico válido")
            Return False
        End Try

        ' The length counted is that of the parsed value, so a minus sign counts too; with
        ' maxlength 4, the value 12345 fails and the message reports 5.
        If IntMaxCharLength > 0 AndAlso Aux.ToString.Length > IntMaxCharLength Then
            Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo) & ":" & MiCom.GetWord("¬valor numérico demasiado grande") & " " & Aux.ToString.Length & MiCom.GetWord("¬Cifras") & vbNewLine
            pAuxErrorDeFormato("¬valor numérico demasiado grande")
            Return False
        End If

        ' The message names the limit only when one is configured; at the Integer default it shows
        ' the plain text.
        If Aux > IntMax Then
            Mensaje &= String.Concat("-" & MiCom.GetWord(CampoFormulario.Titulo), ":") & IIf(IntMax = Integer.MaxValue, MiCom.GetWord("¬valor numérico demasiado grande"), MiCom.GetWord("¬valor numérico demasiado grande, máximo ") & " " & IntMax) & vbNewLine
            pAuxErrorDeFormato("¬valor numérico demasiado grande")
            Return False
        End If

        If Aux < IntMin Then
            Mensaje &= String.Concat("-" & MiCom.GetWord(CampoFormulario.Titulo), ":") & IIf(IntMin = Integer.MinValue, MiCom.GetWord("¬valor numérico demasiado pequeño"), MiCom.GetWord("¬valor numérico demasiado pequeño, mínimo ") & " " & IntMin) & vbNewLine
            pAuxErrorDeFormato("¬valor numérico demasiado pequeño")
            Return False
        End If


        ' A value is stored only after every check passes, so a failure leaves the previous
        ' process value untouched.
        pDatoProceso.ObjValor = Aux
        Return True

    End Function

    Public Overrides Function TableCellCampoForm() As TableCell
        TableCellCampoForm = MyBase.TableCellCampoForm

        TableCellCampoForm.Style("text-align") = "right"

    End Function

    ''' <summary>
    ''' A stored value outside the configured range is still shown, but PWTextBoxConErrorNum is
    ''' appended to the CSS class, trimmed so an empty class list yields just that name.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Me.T.Text = ToString()


        If IsNumeric(Me.pDatoProceso.ObjValor) Then
            If CLng(Me.pDatoProceso.ObjValor) > Me.IntMax Or CLng(Me.pDatoProceso.ObjValor) < Me.IntMin Then
                Me.T.CssClass = (Me.T.CssClass & " PWTextBoxConErrorNum").Trim
            End If
        End If

        AsignarValor = True
    End Function

    ''' <summary>
    ''' Empty when there is no field or no value. Numeric values use the culture's N0 format, e.g.
    ''' 1234567 shows as "1,234,567" in en-US, and anything else uses the process value's own text.
    ''' </summary>
    Public Overrides Function ToString() As String


        If IsNothing(Me.pCampoFormulario) Then
            ToString = String.Empty
            Exit Function
        End If

        If IsNothing(Me.pDatoProceso.ObjValor) Then
            ToString = String.Empty
        ElseIf IsNumeric(Me.pDatoProceso.ObjValor) Then
            ToString = (CType(Me.pDatoProceso.ObjValor, Long).ToString("N0", Me.MiCom.MiEmpleadoObject.CultureInfo))
        Else
            ToString = Me.pDatoProceso.ToString
        End If


    End Function

    ''' <summary>
    ''' Reads maxlength from the field's advanced properties, defaulting to and capped at
    ''' MAXCHARVALUE; e.g. maxlength 15 yields 10.
    ''' </summary>
    Public ReadOnly Property IntMaxCharLength As Integer
        Get
            Dim ret As Integer = CType(CType(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueInt("maxlength", MAXCHARVALUE), Integer)

            If ret > MAXCHARVALUE Then
                Return MAXCHARVALUE
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Reads maxvalue from the advanced properties, with Integer.MaxValue when it is not set.
    ''' </summary>
    Public ReadOnly Property IntMax As Integer
        Get

            Dim ret As Integer = CType(CType(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueInt("maxvalue", Integer.MaxValue), Integer)
            If ret > Integer.MaxValue Then
                Return Integer.MaxValue
            End If
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' Reads minvalue from the advanced properties, with Integer.MinValue when it is not set.
    ''' </summary>
    Public ReadOnly Property IntMin As Integer
        Get

            Dim ret As Integer = CType(CType(Me.CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueInt("minvalue", Integer.MinValue), Integer)
            If ret < Integer.MinValue Then
                Return Integer.MinValue
            End If
            Return ret
        End Get
    End Property

    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()

    End Sub
End Class
