''' <summary>
''' A text box form field for decimal or integer numbers that parses and formats values with the
''' current employee's culture. CreateControls adds a key filter, loads the client number-formatting
''' scripts once per page, and adds a blur handler that reformats the text. ToString formats the
''' stored Double, and ModificarDatoProceso parses the typed text back, checks the limits, stores
''' the value and reformats the box. DblMax, DblMin and IntMaxCharLength read the field's advanced
''' properties "maxvalue", "minvalue" and "maxlength".
''' </summary>
Public Class cControlCampoNumeroDecimal_CultureInfo
    Inherits cControlCampoTextBox

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    Public ReadOnly Property Decimales As Integer
        Get
            ' The decimal count comes from the form field definition and drives the key filter,
            ' the client format and the "N" format used in ToString.
            Return CampoFormulario.Decimales
        End Get
    End Property

    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        Dim MiScript As String, MiCultura As String, FormatoDecimales As String
        Dim NombreCampo As String = CampoFormulario.Nombre
        ' The base class creates the text box T first; everything below changes its attributes and
        ' styles.
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        If Decimales > 0 Then
            ' With decimals, the client filter gets the maximum length (or null when none is set)
            ' and the employee's decimal separator as a quoted JavaScript argument. Without
            ' decimals, an integer-only filter is used.
            T.Attributes("onkeypress") = "javascript:solonum_Decimal(this,event," & IIf(IntMaxCharLength > 0, IntMaxCharLength, "null") & "," & _Comunes.cUtilCadena.Str2JavascriptParametro(MiCom.SeparadorDecimales, "'") & ");"
        Else
            T.Attributes("onkeypress") = "javascript:solonum_Entero(event,this," & IIf(IntMaxCharLength > 0, IntMaxCharLength, "null") & ");"
        End If

        Dim ScriptNumberFormatter, ScriptHashtable As System.Web.UI.HtmlControls.HtmlGenericControl
        ' Only the formatter script has an ID, so the search finds it and stops a page with
        ' several numeric fields from adding both scripts again.
        If pPag.Header.FindControl("Jquerynumberformatter") Is Nothing Then
            ScriptHashtable = New System.Web.UI.HtmlControls.HtmlGenericControl("script")
            ScriptHashtable.Attributes("type") = "text/javascript"
            ScriptHashtable.Attributes("src") = "./JsLibs/jshashtable-3.0.js"
            pPag.Header.Controls.Add(ScriptHashtable)
            ScriptNumberFormatter = New System.Web.UI.HtmlControls.HtmlGenericControl("script")
            ScriptNumberFormatter.Attributes("type") = "text/javascript"
            ScriptNumberFormatter.Attributes("src") = "./JsLibs/jquery.numberformatter_1.2.4.js"
            ScriptNumberFormatter.ID = "Jquerynumberformatter"
            pPag.Header.Controls.Add(ScriptNumberFormatter)
        End If

        FormatoDecimales = String.Empty
        If Decimales > 0 Then
            ' Builds the decimal part of the client format; for 2 decimals it is ".00", and for 0
            ' decimals it stays empty.
            FormatoDecimales = "." & String.Empty.PadRight(Decimales, "0"c)
        End If
        ' Lowercased so that the client formatter gets the country culture code in the form it is
        ' given here.
        MiCultura = MiCom.MiEmpleadoObject.CulturaPais.ToLower()

        ' On blur, an empty box is formatted with every 0 changed to # (for 2 decimals "#,##.##"),
        ' so an empty box is not filled with zeros. Otherwise the value is parsed and shown as
        ' "#,##0.00".
        MiScript = " $('#" & T.ID & "').blur(function(){ if(this.value=='') { $(this).parseNumber({format:'#,##0" & FormatoDecimales & "', locale:'" & MiCultura _
            & "'});  $(this).formatNumber({format:'#,##" & FormatoDecimales.Replace("0", "#") & "', locale:'" & MiCultura _
            & "'}); } else { $(this).parseNumber({format:'#,##0" & FormatoDecimales & "', locale:'" & MiCultura _
            & "'});  $(this).formatNumber({format:'#,##0" & FormatoDecimales & "', locale:'" & MiCultura & "'}); } });"
        pPag.Controls.Add(cUtilMisc.fAux_Script(MiScript))

        ' Right-aligns the number with minimal padding to match the cell alignment set in
        ' TableCellCampoForm.
        T.Style("text-align") = "right"
        T.Style("padding-right") = "2px"
        T.Style("padding-left") = "0px"
        TabularconEnter()
    End Sub

    ''' <summary>
    ''' Overridden to do nothing, so numeric fields never get the character counter.
    ''' </summary>
    Public Overrides Sub AniadirContadorDeCaracteres(MaxChar As Integer, LeftBase As Integer, TopBase As Integer, Posicionar As Boolean)
    End Sub

    Public Overrides Function TableCellCampoForm() As System.Web.UI.WebControls.TableCell
        Dim MiCelda As System.Web.UI.WebControls.TableCell = MyBase.TableCellCampoForm()
        MiCelda.Style("text-align") = "right"
        Return MiCelda
    End Function

    Public Overrides Function ToString() As String
        ' Without a field definition, or with no stored value, the text is empty rather than "0".
        If pCampoFormulario IsNot Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                Return ""
            ElseIf IsNumeric(pDatoProceso.ObjValor) Then
                ' Formats with "N" plus the decimal count in the employee culture; 1234.5 with 2
                ' decimals in es-ES gives "1.234,50".
                Return CDbl(pDatoProceso.ObjValor).ToString("N" & Decimales, MiCom.MiEmpleadoObject.CultureInfo)
            Else
                ' A stored value that is not numeric is shown through the data object's own text.
                Return pDatoProceso.ToString()
            End If
        Else
            Return ""
        End If
    End Function

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        ' Always returns True, because ToString covers the empty and non-numeric cases.
        T.Text = ToString()
        Return True
    End Function

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Clears any earlier format error mark, so a value that is now valid no longer shows it.
        pAuxQuitarErrorDeFormato()
        Dim Texto As String = T.Text.Trim()
        Dim Valor As Double

        ' Blank text is valid and stores Nothing, which leaves the field empty.
        If Texto = "" Then
            pDatoProceso.ObjValor = Nothing
            Return True
        Else
            Valor = 0
            Try
                ' NumberStyles.Any accepts group separators, a currency symbol, parentheses and
                ' exponents, as read in the employee's culture.
                Valor = Double.Parse(Texto, System.Globalization.NumberStyles.Any, MiCom.MiEmpleadoObject.CultureInfo)
            Catch ex As Exception
                ' Messages are appended to Mensaje, so errors from several fields collect in one
                ' text, one line per field.
                Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬no es un dato numérico válido", Nothing) & vbCrLf
                pAuxErrorDeFormato("¬no es un dato numérico válido")
                Return False
            End Try

            Try
                If Not CType(CampoFormulario, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("bigdecimal", False) Then
                    ' Unless the field is marked "bigdecimal", the absolute value is limited to 15
                    ' nines divided by 10 to the power of the decimal count. For 2 decimals this
                    ' is 9999999999999.99, and Math.Abs applies the same limit to negative
                    ' numbers.
                    Dim MaximoPermitido As Double = 999999999999999.0
                    If Decimales > 0 Then
                        MaximoPermitido /= Math.Pow(10, Decimales)
                    End If
                    If Math.Abs(Valor) > MaximoPermitido Then
                        Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬valor numérico demasiado grande", Nothing) & vbCrLf
                        pAuxErrorDeFormato("¬valor numérico demasiado grande")
                        Return False
                    End If
                End If

                ' The configured "maxvalue" is checked after the size limit; the message adds the
                ' maximum only when one was set below Double.MaxValue.
                If Valor > DblMax Then
                    Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(DblMax = Double.MaxValue, MiCom.GetWord("¬valor numérico demasiado grande", Nothing), MiCom.GetWord("¬valor numérico demasiado grande, máximo ", Nothing) & " " & DblMax) & vbCrLf
                    pAuxErrorDeFormato("¬valor numérico demasiado grande")
                    Return False
                End If

                ' Same rule for "minvalue"; the message names the minimum only when it is not
                ' Double.MinValue.
                If Valor < DblMin Then
                    Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(DblMin = Double.MinValue, MiCom.GetWord("¬valor numérico demasiado pequeño", Nothing), MiCom.GetWord("¬valor numérico demasiado pequeño, mínimo ", Nothing) & " " & DblMin) & vbCrLf
                    pAuxErrorDeFormato("¬valor numérico demasiado pequeño")
                    Return False
                End If

                ' The value is stored only after every limit check has passed.
                pDatoProceso.ObjValor = Valor
            Catch ex As Exception
                ' The outer catch treats a failure while reading the field's advanced properties
                ' as a format error in the value.
                Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬no es un dato numérico válido", Nothing) & vbCrLf
                pAuxErrorDeFormato("¬no es un dato numérico válido")
                Return False
            End Try

            ' Rewrites the box in the culture format, so "1234,5" typed in es-ES becomes
            ' "1.234,50" with 2 decimals.
            T.Text = ToString()
            Return True
        End If
    End Function

    Public Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)
        Dim NombreCampo As String = CampoFormulario.Nombre
        MyBase.CambiarModoSoloLectura(SLvalue)
    End Sub

    Public Overrides Sub CambiarModoObligatorio(OBlvalue As Boolean?)
        Dim NombreCampo As String = CampoFormulario.Nombre
        MyBase.CambiarModoObligatorio(OBlvalue)
    End Sub

    Public ReadOnly Property DblMax As Double
        Get
            ' Without "maxvalue" the maximum is Double.MaxValue, which in practice disables the
            ' check below.
            Dim Valor As Double = CType(CampoFormulario, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueDbl("maxvalue", Double.MaxValue)
            If Valor > Double.MaxValue Then
                Valor = Double.MaxValue
            End If
            Return Valor
        End Get
    End Property

    Public ReadOnly Property DblMin As Double
        Get
            ' Without "minvalue" the minimum is Double.MinValue, which in practice disables the
            ' check below.
            Dim Valor As Double = CType(CampoFormulario, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueDbl("minvalue", Double.MinValue)
            If Valor < Double.MinValue Then
                Valor = Double.MinValue
            End If
            Return Valor
        End Get
    End Property

    Public ReadOnly Property IntMaxCharLength As Integer
        Get
            ' Returns -1 when "maxlength" is missing, which CreateControls passes to the client
            ' filter as null.
            Return CInt(CType(CampoFormulario, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueInt("maxlength", -1))
        End Get
    End Property

    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub

End Class
