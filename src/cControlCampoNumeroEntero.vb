''' <summary>
''' Integer form field built on a text box that validates on both sides: CreateControls wires
''' browser-side key and change handlers and right-aligns the box, while ModificarDatoProceso parses
''' the posted text into an Int64 and stores it in pDatoProceso. AsignarValor and ToString go the
''' other way, showing the stored value with thousands grouping and marking it when it falls outside
''' the range. The limits come from the maxlength, maxvalue and minvalue advanced properties of
''' CampoFormulario, read on each access through IntMaxCharLength, IntMax and IntMin. Parsing
''' removes the grouping that ToString adds, so a formatted value posts back as the same number.
''' </summary>
Public Class cControlCampoNumeroEntero
    Inherits cControlCampoTextBox

    ''' <summary>
    ''' Upper bound and default for the digit limit; IntMaxCharLength never returns more than this.
    ''' </summary>
    Protected MAXCHARVALUE As Integer = 10

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' A limit of zero or less is sent to the browser as null. For the range handler this also
        ' applies to any negative minimum, including the Integer.MinValue default.
        T.Attributes("onkeypress") = "javascript:solonum_Entero(event,this," & IIf(Me.IntMaxCharLength > 0, Me.IntMaxCharLength, "null") & ");"
        T.Attributes("onkeyup") = "javascript:solo_RangoEntero(this," & IIf(Me.IntMax > 0, Me.IntMax, "null") & "," & IIf(Me.IntMin > 0, Me.IntMin, "null") & ");"
        If _Comunes.cUtilCadena.IsNull(T.Attributes("onchange")) Then
            ' Non-numeric characters are stripped before any handler already set by the base
            ' class, which is kept and runs afterwards with its javascript: prefix blanked out.
            T.Attributes("onchange") = "javascript:QuitarCaracteresNoNumericos(this,true,',','.');"
        Else
            T.Attributes("onchange") = "javascript:QuitarCaracteresNoNumericos(this,true,',','.'); " & T.Attributes("onchange").Replace("javascript:", " ")
        End If

        T.Style("text-align") = "right"
        T.Style("padding-right") = "2px"
        T.Style("padding-left") = "0px"

        TabularconEnter()

    End Sub

    ''' <summary>
    ''' Left empty so that no character counter is added for this field.
    ''' </summary>
    Public Overrides Sub AniadirContadorDeCaracteres(ByVal MaxChar As Integer, ByVal LeftBase As Integer, ByVal TopBase As Integer, ByVal Posicionar As Boolean)
    End Sub

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean

        ' Clears any format error from an earlier post before the new text is checked.
        Me.pAuxQuitarErrorDeFormato()

        ' Blank text is valid and stores Nothing rather than zero.
        If T.Text.Trim = "" Then
            pDatoProceso.ObjValor = Nothing

            Return True

        Else
            ' Dots and the current culture's group separator are treated as thousands separators,
            ' e.g. "1.234.567" is parsed as 1234567.
            Dim SinSeparadores As String = T.Text.Trim.Replace(".", "").Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, "")
            If IsNumeric(SinSeparadores) Then
                Try
                    Dim NumSinFormatoMil As Int64 = Int64.Parse(SinSeparadores)
                    If IntMaxCharLength > 0 AndAlso NumSinFormatoMil.ToString.Length > IntMaxCharLength Then
                        ' Messages are appended as "-Title:text" lines, so one Mensaje can gather
                        ' errors from several fields.
                        Mensaje = Mensaje + "-" + MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬valor numérico demasiado grande", Nothing) & " " & NumSinFormatoMil.ToString.Length & MiCom.GetWord("¬Cifras", Nothing) + vbCrLf
                        pAuxErrorDeFormato("¬valor numérico demasiado grande")
                        Return False
                    ElseIf NumSinFormatoMil > IntMax Then
                        Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(IntMax = Integer.MaxValue, MiCom.GetWord("¬valor numérico demasiado grande", Nothing), MiCom.GetWord("¬valor numérico demasiado grande, máximo ", Nothing) & " " & IntMax) & vbCrLf
                        pAuxErrorDeFormato("¬valor numérico demasiado grande")
                        Return False
                    ElseIf NumSinFormatoMil < IntMin Then
                        Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(IntMin = Integer.MinValue, MiCom.GetWord("¬valor numérico demasiado pequeño", Nothing), MiCom.GetWord("¬valor numérico demasiado pequeño, mínimo ", Nothing) & " " & IntMin) & vbCrLf
                        pAuxErrorDeFormato("¬valor numérico demasiado pequeño")
                        Return False
                    Else

                        pDatoProceso.ObjValor = NumSinFormatoMil
                        Return True
                    End If
                Catch ex As Exception
                    'seguimos
                End Try
            End If
            Mensaje = Mensaje & "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬no es un dato numérico válido", Nothing) & vbCrLf
            pAuxErrorDeFormato("¬no es un dato numérico válido")
            Return False

        End If

    End Function

    Public Overrides Function TableCellCampoForm() As System.Web.UI.WebControls.TableCell
        Dim TC As System.Web.UI.WebControls.TableCell = MyBase.TableCellCampoForm
        TC.Style("text-align") = "right"
        Return TC
    End Function

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Me.T.Text = Me.ToString()
        ' Only marks the box with an extra CSS class; an out-of-range stored value is still shown
        ' and the method still returns True.
        If IsNumeric(Me.pDatoProceso.ObjValor) AndAlso (CLng(pDatoProceso.ObjValor) > IntMax Or CLng(pDatoProceso.ObjValor) < IntMin) Then
            Me.T.CssClass &= " PWTextBoxConErrorNum"
        End If
        Return True
    End Function


    Public Overrides Function ToString() As String
        If Me.pCampoFormulario IsNot Nothing Then
            If Me.pDatoProceso.ObjValor Is Nothing Then
                Return ""
            ElseIf IsNumeric(Me.pDatoProceso.ObjValor) Then
                ' The N0 format groups thousands by the current culture, for example 1234567
                ' becomes "1.234.567" under a culture that groups with dots.
                Return CLng(Me.pDatoProceso.ObjValor).ToString("N0")
            Else
                Return Me.pDatoProceso.ToString
            End If

        Else
            Return ""
        End If

    End Function

    Public ReadOnly Property IntMaxCharLength() As Integer
        Get
            ' A missing maxlength gives MAXCHARVALUE, and a larger configured value is clipped to
            ' it.
            Dim bb As Integer = Me.CampoFormulario.PropiedadesAvanzadas.ItemValueInt("maxlength", MAXCHARVALUE)
            If bb > MAXCHARVALUE Then
                Return MAXCHARVALUE
            Else
                Return bb
            End If
        End Get
    End Property
    Public ReadOnly Property IntMax() As Integer
        Get
            ' Without maxvalue the upper bound is Integer.MaxValue, so the range check in
            ' ModificarDatoProceso is effectively limited to Int32 values.
            Dim bb As Integer = Me.CampoFormulario.PropiedadesAvanzadas.ItemValueInt("maxvalue", Integer.MaxValue)
            If bb > Integer.MaxValue Then
                Return Integer.MaxValue
            Else
                Return bb
            End If
        End Get
    End Property
    Public ReadOnly Property IntMin() As Integer
        Get
            Dim bb As Integer = Me.CampoFormulario.PropiedadesAvanzadas.ItemValueInt("minvalue", Integer.MinValue)
            If bb < Integer.MinValue Then
                Return Integer.MinValue
            Else
                Return bb
            End If
        End Get
    End Property
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub

End Class
