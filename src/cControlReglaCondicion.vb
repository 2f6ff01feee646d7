' Builds and reads back the ASP.NET editing controls for one rule condition (cReglaCondicion),
' kept in the MiCondicion field. Condicion2Controls fills table T with a title box, a dropdown of
' operator kinds, selects listing the rule's data items, and value spans drawn by a lazily created
' cControlReglaFormularioCondicion; Resultado2Controls adds the result and verdict fields.
' Web2Reglacondicion copies posted values from those same fields back into MiCondicion, so it
' needs a prior Condicion2Controls call on the same instance. Each data select carries a hidden
' button whose server Click handler reapplies the posted state, updates the condition and rebuilds
' T in place.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte

Public Class cControlReglaCondicion
    Inherits Panel

    Public BotonAniadirCondicion As ImageButton = Nothing
    Public BotonBorrarCondicion As ImageButton = Nothing
    Public BotonGuardarCondicion As ImageButton = Nothing
    Public BotonEditarcondicion As ImageButton = Nothing

    Public TxtTituloCondicionLb As Label = Nothing
    Public TxtTituloCondicion As TextBox = Nothing
    Public ComboTipoOperador2 As cMiDropD = Nothing
    Public ComboTipoOperador3 As cMiDropD = Nothing
    Public ComboDatosOperador1 As HtmlControls.HtmlSelect
    Public ComboDatosOperador2 As HtmlControls.HtmlSelect = Nothing
    Public ComboDatosOperador3 As HtmlControls.HtmlSelect = Nothing

    Public DivFormularioOperador2 As New HtmlControls.HtmlGenericControl("span")
    Public DivFormularioOperador3 As New HtmlControls.HtmlGenericControl("span")
    Public TRFormularioExpresion As New TableRow
    Public TDFormularioExpresion As New TableCell
    Public DivFormularioResultado As New HtmlControls.HtmlGenericControl("span")

    Public TxtExpresion As TextBox = Nothing
    Public ComboTipoOperadorCondicion As cMiDropD = Nothing
    Public ControlFormularioCondicion As cControlReglaFormularioCondicion = Nothing


    Public MiCondicion As cReglaCondicion = Nothing
    Public ResultadoClon As cReglaDato = Nothing

    Public T As New Table
    Private _html As String
    Private Property Html() As String
        Get
            Return _html
        End Get
        Set(value As String)
            _html = value
        End Set
    End Property

    Private _tipocondici2Cadena As String

    ''' <summary>
    ''' The getter and setter both use the one field _tipocondici2Cadena, whatever operator type is
    ''' passed as the argument.
    ''' </summary>
    Private Property Tipocondici2Cadena(ByVal TipoOperadorCondicion As _Apunte.cReglaCondicion.eTipoReglaOperadorCondicion) As String
        Get
            Return _tipocondici2Cadena
        End Get
        Set(value As String)
            _tipocondici2Cadena = value
        End Set
    End Property


    ''' <summary>
    ''' Handed on to each cControlReglaFormularioCondicion this class creates in Condicion2Controls,
    ''' as its Ref2HiddenControlTouch.
    ''' </summary>
    Protected pRef2HiddenControlTouch As HiddenField

    ''' <summary>
    ''' When True, every input is given a readonly or disabled attribute and the disabled CSS class
    ''' instead of the mandatory one.
    ''' </summary>
    Private pSoloLectura As Boolean = False

    ''' <summary>
    ''' Only stores its arguments; no child control exists until Condicion2Controls runs.
    ''' </summary>
    Public Sub New(ByVal aRCond As cReglaCondicion, ByVal aP As Page, ByVal aRef2HiddenControlTouch As HiddenField, ByVal sololectura As Boolean)
        MiCondicion = aRCond
        Me.Page = aP
        pRef2HiddenControlTouch = aRef2HiddenControlTouch
        pSoloLectura = sololectura
    End Sub

    Public ReadOnly Property MiCom() As cComunArea
        Get
            ' Nothing when no condition is attached, so translated text via MiCom needs a
            ' condition.
            If MiCondicion IsNot Nothing Then
                Return MiCondicion.MiCom
            Else
                Return Nothing
            End If
        End Get

    End Property

    ''' <summary>
    ''' Wraps the constructor and turns any exception into Nothing, so callers must check the
    ''' result.
    ''' </summary>
    Public Shared Function GetApropiateReglaCondicion(ByVal aRCond As cReglaCondicion, ByVal P As Page, ByVal H As HiddenField, ByVal sololectura As Boolean) As cControlReglaCondicion
        Try
            Return New cControlReglaCondicion(aRCond, P, H, sololectura)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property SinCondicion() As Boolean
        Get
            ' Reads MiCondicion directly, so calling this with no condition attached throws.
            Return (MiCondicion.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.SinCondicion)
        End Get

    End Property
    ''' <summary>
    ''' Rebuilds T from MiCondicion on each call, with a title row, an operands row and an
    ''' expression row, which lets the postback handler call it again on the same instance. Child
    ''' IDs end in MiCondicion.ID, so several conditions can share one page.
    ''' </summary>
    Public Overridable Sub Condicion2Controls(ByVal aCom As cComunArea, ByRef CampoContenedor As Control)
        Try
            Dim Ht As HtmlControls.HtmlGenericControl
            Dim Hd As HtmlControls.HtmlGenericControl

            ' Clearing first drops the previous build, including the reused TRFormularioExpresion
            ' row.
            T.Rows.Clear()
            T.Controls.Clear()
            T.CellPadding = 0
            T.CellSpacing = 0
            T.Style("width") = "100%"
            T.Style("clear") = "both"
            T.Style("overflow") = "visible"

            Dim TRTituloFormularioExp As New TableRow
            T.Rows.Add(TRTituloFormularioExp)
            Dim TDTituloFormularioExp As New TableCell
            TDTituloFormularioExp.ColumnSpan = 2

            ' TxtExpresion and TRFormularioExpresion.ID must be set before
            ' pCrearcomboSeleccionarDatos runs, because its onchange script embeds both IDs.
            TxtTituloCondicion = New TextBox
            If pSoloLectura Then TxtTituloCondicion.Attributes("readonly") = True
            TxtTituloCondicion.Text = MiCondicion.Descripcion
            TxtTituloCondicion.ID = "TxtTituloCondicion_" & MiCondicion.ID
            TxtTituloCondicion.Style("display") = "block"
            TxtTituloCondicion.Style("width") = "90%"

            TxtTituloCondicion.Style("margin") = "1px"
            TxtTituloCondicion.Style("max-width") = "300px"

            TxtTituloCondicion.Attributes("class") = " form-control PWTextBox "
            TxtTituloCondicion.Attributes("placeholder") = MiCom.GetWord("¬Nombre condición")
            TxtTituloCondicion.MaxLength = 1000
            TxtTituloCondicion.Attributes("onchange") = "javascript:tocado();"

            TxtExpresion = New TextBox
            If pSoloLectura Then TxtExpresion.Attributes("readonly") = True
            TxtExpresion.TextMode = TextBoxMode.MultiLine
            TxtExpresion.Text = MiCondicion.Expresion
            TxtExpresion.ID = "TxtExpresion_" & MiCondicion.ID
            TxtExpresion.Style("display") = "block"
            TxtExpresion.Style("width") = "95%"
            TxtExpresion.Style("height") = "100px"
            TxtExpresion.Style("margin") = "0px"
            TxtExpresion.Style("min-width") = "300px"
            TxtExpresion.Style("overflow") = "auto"
            TxtExpresion.Attributes("class") = " form-control PWTextBox "
            TxtExpresion.Attributes("placeholder") = MiCom.GetWord("¬Expresión")
            TxtExpresion.Attributes("onchange") = "javascript:tocado();"
            TRFormularioExpresion.ID = "TRExpresion_" & MiCondicion.ID

            TDTituloFormularioExp.Controls.Add(TxtTituloCondicion)
            TRTituloFormularioExp.Cells.Add(TDTituloFormularioExp)

            Dim TDTituloPregunta As New TableCell
            ComboTipoOperador2 = pCrearcomboTipoOperador("ComboTipoOperador2_" & MiCondicion.ID)
            ' A condition with no second operand kind opens on Valor; for example, Ninguno selects
            ' the item with value "2" from pCrearcomboTipoOperador.
            ComboTipoOperador2.SelectedValue = CInt(IIf(MiCondicion.TipoOperador2 = cReglaCondicion.eTipoOperador.Ninguno, cReglaCondicion.eTipoOperador.Valor, MiCondicion.TipoOperador2)).ToString
            TDTituloPregunta.Controls.Add(ComboTipoOperador2)

            ComboTipoOperador3 = pCrearcomboTipoOperador("ComboTipoOperador3_" & MiCondicion.ID)
            ComboTipoOperador3.SelectedValue = CInt(IIf(MiCondicion.TipoOperador3 = cReglaCondicion.eTipoOperador.Ninguno, cReglaCondicion.eTipoOperador.Valor, MiCondicion.TipoOperador3)).ToString
            TDTituloPregunta.Controls.Add(ComboTipoOperador3)


            ' The third operand is only meaningful for Entre (between), so its kind dropdown is
            ' hidden for every other operator.
            If MiCondicion.TipoOperadorCondicion <> cReglaCondicion.eTipoReglaOperadorCondicion.Entre Then ComboTipoOperador3.Style("display") = "none"
            If SinCondicion Then
                ComboTipoOperador2.Style("display") = "none"
                ComboTipoOperador3.Style("display") = "none"
            End If

            TRTituloFormularioExp.Cells.Add(TDTituloPregunta)

            Dim TRFormularioExp1 As New TableRow

            T.Rows.Add(TRFormularioExp1)


            Dim TDDesplegableOperador As New TableCell
            TDDesplegableOperador.Controls.Add(pCrearcomboSeleccionarDatos(ComboDatosOperador1, "ComboDatosOperador1_" & MiCondicion.ID))
            ' Item values in the select are lower-cased and trimmed names, so the stored name is
            ' normalised the same way to match one.
            ComboDatosOperador1.Value = MiCondicion.NombreOperador1.ToLower.Trim
            TRFormularioExp1.Cells.Add(TDDesplegableOperador)

            Dim TDtipoCondici As New TableCell
            TDtipoCondici.HorizontalAlign = HorizontalAlign.Center
            TDtipoCondici.Style("width") = "100px"

            ComboTipoOperadorCondicion = pCrearComboOperadorCondicion("ComboTipoOperadorCondicion" & MiCondicion.ID)
            ComboTipoOperadorCondicion.SelectedValue = CInt(MiCondicion.TipoOperadorCondicion)
            TDtipoCondici.Controls.Add(ComboTipoOperadorCondicion)

            TRFormularioExp1.Cells.Add(TDtipoCondici)

            Dim TDFormularioresultado1 As New TableCell
            Ht = pCrearcomboSeleccionarDatos(ComboDatosOperador2, "ComboDatosOperador2_" & MiCondicion.ID)
            ' This starting value is replaced below whenever the kind dropdown holds "1" or "2",
            ' which are the only values it lists.
            ComboDatosOperador2.Value = MiCondicion.NombreOperador1.ToLower.Trim

            DivFormularioOperador2 = New HtmlControls.HtmlGenericControl("span")
            DivFormularioOperador2.ID = "ValorOperador2_" & MiCondicion.ID
            DivFormularioOperador2.Style("margin") = "1px"
            DivFormularioOperador2.Style("vertical-align") = "baseline"

            ' Runs before the DatoOperador2 and FormularioCondicion checks, so those checks see
            ' MiCondicion after operand 1 has been applied.
            MiCondicion.ActualizaOperadorPrincipal_(ComboDatosOperador1.Value)
            If MiCondicion.DatoOperador2 IsNot Nothing AndAlso MiCondicion.FormularioCondicion IsNot Nothing Then
                ' One form control is created lazily and shared by operands 2 and 3 and by
                ' Resultado2Controls. Each creation site passes the operand 2 span ID.
                If ControlFormularioCondicion Is Nothing Then
                    ControlFormularioCondicion = New cControlReglaFormularioCondicion(Me.Page, MiCondicion, DivFormularioOperador2.ID, pSoloLectura)
                    ControlFormularioCondicion.Ref2HiddenControlTouch = pRef2HiddenControlTouch
                End If
                ControlFormularioCondicion.Campo2Web(MiCondicion.DatoOperador2.MiCampo, DivFormularioOperador2)
            End If

            Hd = pCrearcomboSeleccionarDatos(ComboDatosOperador3, "ComboDatosOperador3_" & MiCondicion.ID)
            ComboDatosOperador3.Value = MiCondicion.NombreOperador1.ToLower.Trim

            DivFormularioOperador3 = New HtmlControls.HtmlGenericControl("span")
            DivFormularioOperador3.ID = "ValorOperador3_" & MiCondicion.ID
            DivFormularioOperador3.Style("margin") = "1px"
            DivFormularioOperador3.Style("vertical-align") = "baseline"
            ' Both checks must hold before operand 3 gets a value editor; otherwise its span stays
            ' empty.
            If MiCondicion.DatoOperador3 IsNot Nothing AndAlso MiCondicion.FormularioCondicion IsNot Nothing Then
                If ControlFormularioCondicion Is Nothing Then
                    ControlFormularioCondicion = New cControlReglaFormularioCondicion(Me.Page, MiCondicion, DivFormularioOperador2.ID, pSoloLectura)
                    ControlFormularioCondicion.Ref2HiddenControlTouch = pRef2HiddenControlTouch
                End If
                ControlFormularioCondicion.Campo2Web(MiCondicion.DatoOperador3.MiCampo, DivFormularioOperador3)
            End If

            ' Value "1" is the Campo item, so the data select is shown; "2" is Valor, so the value
            ' span drawn by Campo2Web is shown instead. Either way the select is set to operand
            ' 2's normalised name.
            If CInt(ComboTipoOperador2.SelectedValue) = 1 Then
                ComboDatosOperador2.Value = MiCondicion.NombreOperador2.ToLower.Trim
                DivFormularioOperador2.Style("display") = "none"
                ComboDatosOperador2.Style("display") = "inline"
            ElseIf CInt(ComboTipoOperador2.SelectedValue) = 2 Then
                ComboDatosOperador2.Value = MiCondicion.NombreOperador2.ToLower.Trim
                DivFormularioOperador2.Style("display") = "inline"
                ComboDatosOperador2.Style("display") = "none"
            End If

            ' Outside Entre, both parts of operand 3 are hidden, whatever its kind dropdown holds.
            If MiCondicion.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.Entre Then
                If CInt(ComboTipoOperador3.SelectedValue) = 1 Then
                    ComboDatosOperador3.Value = MiCondicion.NombreOperador3.ToLower.Trim
                    DivFormularioOperador3.Style("display") = "none"
                    ComboDatosOperador3.Style("display") = "inline"
                ElseIf CInt(ComboTipoOperador3.SelectedValue) = 2 Then
                    ComboDatosOperador3.Value = MiCondicion.NombreOperador3.ToLower.Trim
                    DivFormularioOperador3.Style("display") = "inline"
                    ComboDatosOperador3.Style("display") = "none"
                End If
            Else
                DivFormularioOperador3.Style("display") = "none"
                ComboDatosOperador3.Style("display") = "none"
            End If

            ' This runs after the SinCondicion hiding above, so it must not show
            ' ComboTipoOperador2 again for a conditionless rule.
            If MiCondicion.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.Expresion Then
                TRFormularioExpresion.Style("display") = "table-row"
                TxtExpresion.Text = MiCondicion.Expresion
                ComboTipoOperador2.Style("display") = "none"
            Else
                TRFormularioExpresion.Style("display") = "none"
                If Not SinCondicion Then ComboTipoOperador2.Style("display") = "inline"

            End If

            ' Each kind dropdown tells the client script which operand (2 or 3) and which
            ' condition changed, so it can swap the select and the value span.
            ComboTipoOperador2.Attributes("onchange") = "javascript:tocado(); CambiatipoDeDatoOperador(2," & MiCondicion.ID & ",this);"
            ComboTipoOperador3.Attributes("onchange") = "javascript:tocado(); CambiatipoDeDatoOperador(3," & MiCondicion.ID & ",this);"


            ' The order in the cell is operand 2's select, then its value span, then operand 3's
            ' select and value span.
            TDFormularioresultado1.Controls.Add(Ht)
            TDFormularioresultado1.Controls.Add(DivFormularioOperador2)
            TDFormularioresultado1.Controls.Add(Hd)
            TDFormularioresultado1.Controls.Add(DivFormularioOperador3)

            TRFormularioExp1.Cells.Add(TDFormularioresultado1)

            ' The expression row and cell are fields reused across calls, so their cells and
            ' controls are cleared before refilling to avoid duplicate children.
            T.Rows.Add(TRFormularioExpresion)
            TRFormularioExpresion.Cells.Clear()
            TRFormularioExpresion.Cells.Add(TDFormularioExpresion)
            TDFormularioExpresion.ColumnSpan = 3
            TDFormularioExpresion.Controls.Clear()
            TDFormularioExpresion.Controls.Add(TxtExpresion)

            ' The postback handler passes Nothing, which rebuilds T without attaching it anywhere
            ' new.
            If CampoContenedor IsNot Nothing Then
                CampoContenedor.Controls.Add(T)
            End If

        Catch ex As Exception
            ' Any failure is logged and reported to the page, leaving T partly built.
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Condicion2Controls", Me.Page, "MyBody")
        End Try
    End Sub

    ''' <summary>
    ''' Lists Valor with value 2 before Campo with value 1; Condicion2Controls and the client script
    ''' rely on these two values.
    ''' </summary>
    Protected Function pCrearcomboTipoOperador(ByVal aId As String) As cMiDropD
        Dim Ht As New cMiDropD
        If pSoloLectura Then Ht.Attributes("disabled") = True
        Ht.Style("margin") = "1px"
        Ht.Attributes("class") = " form-control PWTextBox  " & IIf(pSoloLectura, " PWTextBoxDisabled ", " PWTextBoxObligatorio ")
        Ht.ID = aId
        Ht.Items.Clear()
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬Valor"), 2))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬Campo"), 1))
        If SinCondicion Then
            Ht.Style("display") = "none"
        End If
        Return (Ht)
    End Function
    ''' <summary>
    ''' Creates a new select and assigns it through the ByRef argument to the caller's field, such
    ''' as ComboDatosOperador1. It returns a span holding that select and a hidden server button.
    ''' </summary>
    Protected Function pCrearcomboSeleccionarDatos(ByRef aComboDatosOperador As HtmlControls.HtmlSelect, ByVal aId As String) As HtmlControls.HtmlGenericControl

        Dim span As New HtmlControls.HtmlGenericControl("span")
        span.ID = "Cont_" & aId

        aComboDatosOperador = New HtmlControls.HtmlSelect
        If pSoloLectura Then aComboDatosOperador.Attributes("disabled") = True

        Dim ButtonSeleccionarDato As New Button

        aComboDatosOperador.ID = aId
        ButtonSeleccionarDato.ID = "BTN_" & aId
        aComboDatosOperador.Style("margin") = "1px"
        aComboDatosOperador.Attributes("class") = " form-control PWTextBox  " & IIf(pSoloLectura, " PWTextBoxDisabled ", " PWTextBoxObligatorio ")
        aComboDatosOperador.Style("vertical-align") = "baseline"
        aComboDatosOperador.Items.Clear()

        ' The empty-valued first item lets the select show that no data item is chosen.
        aComboDatosOperador.Items.Add(New ListItem(MiCom.GetWord("---- ¬Seleccione un campo ----"), String.Empty))

        If SinCondicion Then
            span.Style("display") = "none"
        End If

        ' Items are keyed by lower-cased trimmed Nombre, so the list is ordered by name rather
        ' than by translated title. For example, names "Zona" and "edad" are listed as edad, then
        ' zona. Two names equal after normalising make Add throw, and the caller's catch handles
        ' it.
        Dim miLista = MiCondicion.MiReglaVersion.MiRegla.OrigenDeDatos.Listadatos
        Dim listaOrdenada As New SortedList(Of String, cReglaDato)
        For Each Miobjeto As cReglaDato In miLista
            Dim str = MiCom.GetWord(Miobjeto.Titulo)
            listaOrdenada.Add(Miobjeto.Nombre.ToLower.Trim, Miobjeto)
        Next

        For Each str As String In listaOrdenada.Keys
            Dim Miobjeto = listaOrdenada(str)
            aComboDatosOperador.Items.Add(New ListItem(MiCom.GetWord(Miobjeto.Titulo), Miobjeto.Nombre.ToLower.Trim))
        Next

        ' The client handler receives the hidden button's ID along with the expression box and
        ' expression row IDs, so TxtExpresion must already exist here.
        aComboDatosOperador.Attributes("onchange") = "javascript:tocado(); reglaCondicionDatoSeleccionado(this,'" & ButtonSeleccionarDato.ID & "','" & TxtExpresion.ID & "','" & TRFormularioExpresion.ID & "');"
        ' The hidden button's server Click handler reads the button ID prefix to tell which of the
        ' three selects it belongs to.
        AddHandler ButtonSeleccionarDato.Click, AddressOf pComboSeleccionarDatos_SelectedIndexChanged
        ButtonSeleccionarDato.Style("display") = "none"

        span.Controls.Add(aComboDatosOperador)
        span.Controls.Add(ButtonSeleccionarDato)

        Return (span)
    End Function


    ''' <summary>
    ''' Item values are the numeric values of eTipoReglaOperadorCondicion as strings. That lets
    ''' Condicion2Controls select the item with CInt of the stored operator, and Web2Reglacondicion
    ''' turn the posted value back into the enum.
    ''' </summary>
    Protected Function pCrearComboOperadorCondicion(ByVal aId As String) As cMiDropD
        Dim Ht As New cMiDropD
        If pSoloLectura Then Ht.Attributes("disabled") = True

        Ht.ID = aId
        Ht.Style("margin") = "1px"
        Ht.Attributes("class") = " form-control PWTextBox  " & IIf(pSoloLectura, " PWTextBoxDisabled ", " PWTextBoxObligatorio ")
        Ht.Style("vertical-align") = "baseline"
        Ht.Style("max-width") = "90px"
        Ht.Items.Clear()


        Ht.Items.Add(New ListItem(MiCom.GetWord("¬Sin condición"), cReglaCondicion.eTipoReglaOperadorCondicion.SinCondicion))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬="), cReglaCondicion.eTipoReglaOperadorCondicion.Igual))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬>"), cReglaCondicion.eTipoReglaOperadorCondicion.Mayor))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬>="), cReglaCondicion.eTipoReglaOperadorCondicion.MayorIgual))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬<"), cReglaCondicion.eTipoReglaOperadorCondicion.Menor))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬<="), cReglaCondicion.eTipoReglaOperadorCondicion.MenorIgual))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬!="), cReglaCondicion.eTipoReglaOperadorCondicion.Diferente))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬Entre"), cReglaCondicion.eTipoReglaOperadorCondicion.Entre))
        Ht.Items.Add(New ListItem(MiCom.GetWord("¬Expresión"), cReglaCondicion.eTipoReglaOperadorCondicion.Expresion))

        ' The client handler gets the dropdown itself so it can show or hide operands to suit the
        ' chosen operator.
        Ht.Attributes("onchange") = "javascript:tocado(); reglaCondicionActualizarOperadorCondicion(this);"
        Return (Ht)
    End Function
    ''' <summary>
    ''' Writes one paragraph of the form "operand1 operator operand2". Each operand shows the
    ''' resolved data item's Titulo when there is one and falls back to the stored name.
    ''' </summary>
    Public Overridable Function Condicion2InnerHtml_Valor_Valor(ByVal aCom As cComunArea) As String

        Dim Descripcion1 As String = MiCondicion.NombreOperador1
        If MiCondicion.DatoOperador1 IsNot Nothing Then
            Descripcion1 = MiCondicion.DatoOperador1.Titulo
        End If


        Dim Descripcion2 As String = MiCondicion.NombreOperador2
        If MiCondicion.DatoOperador2 IsNot Nothing Then
            Descripcion2 = MiCondicion.DatoOperador2.Titulo
        End If

        Dim str = "<p>" & Descripcion1 & " " & aCom.GetWord(Tipocondici2Cadena(MiCondicion.TipoOperadorCondicion)) & " " & Descripcion2 & "</p>"
        Return str
    End Function
    ''' <summary>
    ''' Gives text only for RedefinirValor conditions, and empty otherwise. The rule's shared
    ''' ObjetoResultado is given this condition's result value first, so afterwards it holds that
    ''' value.
    ''' </summary>
    Public Overridable Function Resultado2InnerHtml_(ByVal aCom As cComunArea) As String
        Dim str As String

        If MiCondicion.TipoResultado = cReglaCondicion.eTipoReglaResultado.RedefinirValor Then
            MiCondicion.MiReglaVersion.MiRegla.ObjetoResultado.SetValue(MiCondicion.Resultado)
            str = MiCondicion.MiReglaVersion.MiRegla.ObjetoResultado.StrValor
        Else
            str = String.Empty
        End If
        Return str
    End Function
    ''' <summary>
    ''' Always loads this condition's Dictamen into the rule's shared ObjetoDictamen, then returns
    ''' that object's text form.
    ''' </summary>
    Public Overridable Function Dictamen2InnerHtml_(ByVal aCom As cComunArea) As String
        Dim str As String


        MiCondicion.MiReglaVersion.MiRegla.ObjetoDictamen.SetValue(MiCondicion.Dictamen)
        str = MiCondicion.MiReglaVersion.MiRegla.ObjetoDictamen.StrValor

        Return str
    End Function

    ''' <summary>
    ''' Only for RedefinirValor conditions, builds a table with a row for the result and one for the
    ''' verdict, each when its data item and form are present.
    ''' </summary>
    Public Overridable Sub Resultado2Controls(ByVal aCom As cComunArea, ByVal CampoContenedor As Control)
        Try


            If MiCondicion.TipoResultado = cReglaCondicion.eTipoReglaResultado.RedefinirValor Then
                DivFormularioResultado = New HtmlControls.HtmlGenericControl("span")
                DivFormularioResultado.ID = "ValorResultado_" & MiCondicion.ID
                DivFormularioResultado.Style("margin") = "1px"

                Dim TABLE_Resultado As HtmlControls.HtmlTable = New HtmlControls.HtmlTable
                DivFormularioResultado.Controls.Add(TABLE_Resultado)

                Dim aplicafondo As Boolean = False
                If MiCondicion.DatoResultado_ IsNot Nothing AndAlso MiCondicion.FormularioCondicion IsNot Nothing Then
                    If ControlFormularioCondicion Is Nothing Then ControlFormularioCondicion = New cControlReglaFormularioCondicion(Me.Page, MiCondicion, DivFormularioOperador2.ID, pSoloLectura)
                    Dim TR_Resultado As New HtmlControls.HtmlTableRow
                    Dim TD_Resultado As New HtmlControls.HtmlTableCell
                    Dim TD_ControlResultado As New HtmlControls.HtmlTableCell
                    TABLE_Resultado.Rows.Add(TR_Resultado)
                    TR_Resultado.Cells.Add(TD_Resultado)
                    TR_Resultado.Cells.Add(TD_ControlResultado)
                    TD_Resultado.InnerText = MiCom.GetWord("¬Resultado ")
                    ControlFormularioCondicion.Campo2Web(MiCondicion.DatoResultado_.MiCampo, TD_ControlResultado)
                    aplicafondo = True
                End If

                If MiCondicion.DatoDictamen_ IsNot Nothing AndAlso MiCondicion.FormularioCondicion IsNot Nothing Then
                    If ControlFormularioCondicion Is Nothing Then ControlFormularioCondicion = New cControlReglaFormularioCondicion(Me.Page, MiCondicion, DivFormularioOperador2.ID, pSoloLectura)
                    Dim TR_Resultado As New HtmlControls.HtmlTableRow
                    Dim TD_Resultado As New HtmlControls.HtmlTableCell
                    Dim TD_ControlResultado As New HtmlControls.HtmlTableCell
                    TABLE_Resultado.Rows.Add(TR_Resultado)
                    TR_Resultado.Cells.Add(TD_Resultado)
                    TR_Resultado.Cells.Add(TD_ControlResultado)
                    TD_Resultado.InnerText = MiCom.GetWord("¬Dictamen ")
                    ControlFormularioCondicion.Campo2Web(MiCondicion.DatoDictamen_.MiCampo, TD_ControlResultado)
                    aplicafondo = True
                End If


                ' The span is attached only when at least one row was added, so an empty table is
                ' never shown; CampoContenedor must then be non-null.
                If aplicafondo Then
                    CampoContenedor.Controls.Add(DivFormularioResultado)
                End If
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Resultado2Controls", Me.Page, "MyBody")
        End Try
    End Sub

    ''' <summary>
    ''' Copies posted values into MiCondicion using the fields Condicion2Controls created; without
    ''' that earlier call they are Nothing and the exception is logged.
    ''' </summary>
    Public Overridable Sub Web2Reglacondicion()
        Try
            MiCondicion.Descripcion = TxtTituloCondicion.Text
            MiCondicion.TipoOperador2 = ComboTipoOperador2.Value
            MiCondicion.TipoOperador3 = ComboTipoOperador3.Value
            MiCondicion.TipoOperadorCondicion = ComboTipoOperadorCondicion.SelectedValue
            ' Operand 1 is a data field for every operator except SinCondicion.
            If MiCondicion.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.SinCondicion Then
                MiCondicion.TipoOperador1 = cReglaCondicion.eTipoOperador.Ninguno
            Else
                MiCondicion.TipoOperador1 = cReglaCondicion.eTipoOperador.Campo
            End If
            ' In expression mode only the text is stored, and the operand names keep their earlier
            ' values.
            If MiCondicion.TipoOperadorCondicion = cReglaCondicion.eTipoReglaOperadorCondicion.Expresion Then
                MiCondicion.Expresion = TxtExpresion.Text
            Else
                MiCondicion.NombreOperador1 = ComboDatosOperador1.Value
                If MiCondicion.TipoOperadorCondicion <> cReglaCondicion.eTipoReglaOperadorCondicion.SinCondicion Then
                    ' A Valor operand is read from its form field under the key "operador2" or
                    ' "operador3"; a Campo operand stores the selected data name. Operand 3 is
                    ' read even when the operator is not Entre.
                    If MiCondicion.TipoOperador2 = cReglaCondicion.eTipoOperador.Valor Then
                        If ControlFormularioCondicion IsNot Nothing Then ControlFormularioCondicion.Web2Campo("operador2")
                    Else
                        MiCondicion.NombreOperador2 = ComboDatosOperador2.Value
                    End If

                    If MiCondicion.TipoOperador3 = cReglaCondicion.eTipoOperador.Valor Then
                        If ControlFormularioCondicion IsNot Nothing Then ControlFormularioCondicion.Web2Campo("operador3")
                    Else
                        MiCondicion.NombreOperador3 = ComboDatosOperador3.Value
                    End If

                End If
            End If

            ' Result and verdict fields are read back only for RedefinirValor, matching when
            ' Resultado2Controls draws them.
            If MiCondicion.TipoResultado = cReglaCondicion.eTipoReglaResultado.RedefinirValor Then
                If ControlFormularioCondicion IsNot Nothing Then
                    ControlFormularioCondicion.Web2Campo("resultado")
                    ControlFormularioCondicion.Web2Campo("dictamen")

                End If
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "Web2Reglacondicion", Me.Page, "MyBody")
        End Try
    End Sub

    ''' <summary>
    ''' Server side of a data select change, fired through its hidden button. Posted state is
    ''' applied first, so the rebuild at the end starts from what the user entered.
    ''' </summary>
    Protected Sub pComboSeleccionarDatos_SelectedIndexChanged(sender As Object, e As EventArgs)
        Try
            Dim st As String = CType(sender, WebControls.Button).ID
            Web2Reglacondicion()

            If st.StartsWith("BTN_ComboDatosOperador1") Then
                MiCondicion.ActualizaOperadorPrincipal_(ComboDatosOperador1.Value)
            ElseIf st.StartsWith("BTN_ComboDatosOperador2") Then
                ' The select value is lower-cased, so the name is reset from the data item found
                ' for it.
                Dim dato As cReglaDato = MiCondicion.pDatoXNombre(ComboDatosOperador2.Value)
                MiCondicion.NombreOperador2 = dato.Nombre
            ElseIf st.StartsWith("BTN_ComboDatosOperador3") Then
            End If

            ' Redraws operand 2's value editor when the new selection resolved to a data item with
            ' a form.
            If MiCondicion.DatoOperador2 IsNot Nothing AndAlso MiCondicion.FormularioCondicion IsNot Nothing Then
                If ControlFormularioCondicion Is Nothing Then ControlFormularioCondicion = New cControlReglaFormularioCondicion(Me.Page, MiCondicion, DivFormularioOperador2.ID, pSoloLectura)
                ControlFormularioCondicion.Campo2Web(MiCondicion.DatoOperador2.MiCampo, DivFormularioOperador2)
            End If
            ' Rebuilds T in place with no container, because T is already part of the page tree.
            Condicion2Controls(MiCom, Nothing)

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "pComboSeleccionarDatos_SelectedIndexChanged", Me.Page, "MyBody")
        End Try
    End Sub

End Class
