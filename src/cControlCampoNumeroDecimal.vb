' Binds a numeric form field to a right-aligned web text box that holds either integers or
' decimals, chosen by the field's configured decimal count. CreateControls builds the base text
' box and then attaches client-side scripts that filter keystrokes and clean the text on change.
' ToString and AsignarValor copy the stored value into the box as culture-formatted text.
' ModificarDatoProceso reads the box back, strips separators, parses it, checks it against a
' magnitude cap and the configured "maxvalue"/"minvalue" limits, then stores it and re-displays
' it. DblMax, DblMin and IntMaxCharLength all read the field's advanced properties, so the field
' must be a cCatalogComponentePlan.
Imports _Comunes
Imports _Apunte
Imports System.Globalization
Imports System.Web.UI.WebControls

Public Class cControlCampoNumeroDecimal
    Inherits cControlCampoTextBox

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub


    Public ReadOnly Property Decimales() As Integer
        Get
            Return CampoFormulario.Decimales
        End Get
    End Property

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, _
                               Optional ByVal Posicionar As Boolean = True, _
                               Optional ByVal IncluirLabel As Boolean = True, _
                               Optional ByVal TopBase As Integer = 0, _
                               Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        Dim TituloCampoParaPoderHacerBreak = CampoFormulario.Nombre

        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        ' The two script helpers take their first two arguments in opposite order,
        ' element-then-event for decimals and event-then-element for integers. When no "maxlength"
        ' is configured, IntMaxCharLength is -1 and the script receives null instead of a length.
        If Decimales > 0 Then
            T.Attributes("onkeypress") = "javascript:solonum_Decimal(this,event," & _
                                         IIf(IntMaxCharLength > 0, IntMaxCharLength, "null") & ");"
        Else
            T.Attributes("onkeypress") = "javascript:solonum_Entero(event,this," & _
                                         IIf(IntMaxCharLength > 0, IntMaxCharLength, "null") & ");"
        End If
        ' The cleaning call is placed first and any existing handler is appended after it. Every
        ' "javascript:" prefix in that handler is blanked out, so the combined attribute carries
        ' only one prefix.
        If cUtilCadena.IsNull(T.Attributes("onchange")) Then
            T.Attributes("onchange") = "javascript:QuitarCaracteresNoNumericos(this,false,',','.');"
        Else
            T.Attributes("onchange") = "javascript:QuitarCaracteresNoNumericos(this,false,',','.'); " & T.Attributes("onchange").Replace("javascript:", " ")
        End If
        T.Style("text-align") = "right"
        T.Style("padding-right") = "2px"
        T.Style("padding-left") = "0px"
        'tabulador
        TabularconEnter()
    End Sub
    ''' <summary>
    ''' Overridden with an empty body so that numeric fields never get the character counter the
    ''' base text box would add.
    ''' </summary>
    Public Overrides Sub AniadirContadorDeCaracteres(ByVal MaxChar As Integer, ByVal LeftBase As Integer, ByVal TopBase As Integer, ByVal Posicionar As Boolean)
        'no hace nada en el caso del numerico
    End Sub
    ''' <summary>
    ''' Right-aligns the table cell so it matches the right-aligned text inside the box.
    ''' </summary>
    Public Overrides Function TableCellCampoForm() As System.Web.UI.WebControls.TableCell
        Dim ResulET As TableCell = MyBase.TableCellCampoForm()
        ResulET.Style("text-align") = "right"
        Return ResulET
    End Function

    ''' <summary>
    ''' Turns the stored value into display text using the current culture and the "N" format with
    ''' Decimales digits. For example, 1234.5 with two decimals gives "1,234.50" where the culture
    ''' groups with commas. A missing field or null value gives an empty string. A non-numeric value
    ''' falls back to the process datum's own text.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not pCampoFormulario Is Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                Return ""
            ElseIf IsNumeric(pDatoProceso.ObjValor) Then


                Return CType(pDatoProceso.ObjValor, Double).ToString("N" & Decimales)

            Else
                Return pDatoProceso.ToString
            End If
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Pushes the formatted stored value into the box and never reports failure.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Me.T.Text = Me.ToString
        Return True
    End Function
    ''' <summary>
    ''' Any earlier format error is cleared first, so a corrected entry loses its error mark. Each
    ''' failure appends "-Title:message" plus a line break to Mensaje, flags the format error and
    ''' returns False, and the stored value is left unchanged. Blank input is valid and stores
    ''' Nothing.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        pAuxQuitarErrorDeFormato()
        Dim s As String = Me.T.Text.Trim
        If s = "" Then
            pDatoProceso.ObjValor = Nothing
            Return True
        End If
        ' The culture's group separator is removed, and so are dots where the decimal separator is
        ' another, so "1.234,5" becomes "1234,5" before parsing.
        s = s.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, "")
        ' When the culture's decimal separator is "." the dots are kept, because there they are
        ' the decimal point.
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "." Then s = s.Replace(".", "")
        If IsNumeric(s) Then
            Dim DblValor As Double
            Try

                ' NumberStyles.Number under the current culture accepts a sign, decimal point and
                ' group separators. A parse failure lands in the Catch below.
                DblValor = Double.Parse(s, NumberStyles.Number)

                ' Fields with the "bigdecimal" advanced property set skip this magnitude cap.
                If Not DirectCast(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("bigdecimal", False) Then
                    Dim minmax As Double = 999999999999999 'Modificado para que sea igual a Tomcat, antes era 9999999999999999999
                    If Decimales > 0 Then
                        ' The cap shrinks by one power of ten per decimal. With two decimals it is
                        ' 999999999999999 / 100 = 9999999999999.99, so 10000000000000 is rejected.
                        minmax = minmax / 10 ^ (Decimales)
                    End If

                    If Math.Abs(DblValor) > minmax Then
                        Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬valor numérico demasiado grande", Nothing) & vbCrLf

                        pAuxErrorDeFormato("¬valor numérico demasiado grande")
                        Return False
                    End If
                End If

            Catch ex As Exception
                Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬no es un dato numérico válido", Nothing) & vbCrLf
                pAuxErrorDeFormato("¬no es un dato numérico válido")
                Return False
            End Try


            If s > Me.DblMax Then
                ' The limit is quoted in the message only when "maxvalue" was actually configured.
                ' The Double.MaxValue default gives the bare message.
                Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(DblMax = Double.MaxValue, MiCom.GetWord("¬valor numérico demasiado grande", Nothing), MiCom.GetWord("¬valor numérico demasiado grande, máximo ", Nothing) & " " & DblMax) & vbCrLf
                pAuxErrorDeFormato("¬valor numérico demasiado grande")
                Return False
            End If
            If s < Me.DblMin Then
                Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & IIf(DblMin = Double.MinValue, MiCom.GetWord("¬valor numérico demasiado pequeño", Nothing), MiCom.GetWord("¬valor numérico demasiado pequeño, mínimo ", Nothing) & " " & DblMin) & vbCrLf
                pAuxErrorDeFormato("¬valor numérico demasiado pequeño")
                Return False
            End If
            'conversion 

            pDatoProceso.ObjValor = DblValor

            ' Reformats the box from the stored Double, so what the user typed is replaced by its
            ' normalized form.
            Me.T.Text = Me.ToString

            Return True
        Else

            Mensaje &= "-" & MiCom.GetWord(CampoFormulario.Titulo, Nothing) & ":" & MiCom.GetWord("¬no es un dato numérico válido", Nothing) & vbCrLf
            pAuxErrorDeFormato("¬no es un dato numérico válido")
            Return False
        End If

    End Function

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        Dim TituloCampoParaPoderHacerBreak = CampoFormulario.Nombre

        MyBase.CambiarModoSoloLectura(SLvalue)

    End Sub
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        Dim TituloCampoParaPoderHacerBreak = CampoFormulario.Nombre

        MyBase.CambiarModoObligatorio(OBlvalue)
    End Sub



    ''' <summary>
    ''' Without a "maxvalue" property this is Double.MaxValue. A positive-infinity setting is
    ''' clamped down to it.
    ''' </summary>
    Public ReadOnly Property DblMax() As Double
        Get
            Dim ResulET As Double = DirectCast(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueDbl("maxvalue", System.Double.MaxValue)
            If ResulET > System.Double.MaxValue Then
                Return System.Double.MaxValue
            Else
                Return ResulET
            End If
        End Get
    End Property
    ''' <summary>
    ''' Mirrors DblMax: without a "minvalue" property this is Double.MinValue, and negative infinity
    ''' is clamped up to it.
    ''' </summary>
    Public ReadOnly Property DblMin() As Double
        Get
            Dim ResulET As Double = DirectCast(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueDbl("minvalue", System.Double.MinValue)
            If ResulET < System.Double.MinValue Then
                Return System.Double.MinValue
            Else
                Return ResulET
            End If
        End Get
    End Property
    Public ReadOnly Property IntMaxCharLength() As Integer
        Get
            Dim ResulET As Integer = DirectCast(CampoFormulario, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueInt("maxlength", -1)
            Return ResulET
        End Get

    End Property
    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub
End Class
