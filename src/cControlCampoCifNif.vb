Imports Microsoft.VisualBasic
Imports System.web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte.cCampoFormulario
Imports _Comunes
Imports _PWResources
Imports System.Web.UI

''' <summary>Clase java y la difinición campo para crear el control de entrada del CIF o NIF</summary>
''' <remarks>Creado 28/05/2012</remarks>
Public Class cControlCampoCifNif
    Inherits cControlCampoTextBox

    'width del control
    Protected Const MinWidth As Integer = 150
    Protected Const MinCombo As Integer = 50  'que ocuparía del control cuando fuera < MinWidth
    Protected Const MaxCombo As Integer = 100 'ideal que ocupara cuando el control fuera >=MinWidth
    Protected Const ComboWidth As Integer = 60 '70 de inicio y reducimos 10 por xbrowser para modo lectura
    Protected Const Min_Cif_Nif_Width As Integer = 95 'Obsoleto, dejar de usar y utilizar par las calculadores, si va con los controles a repsonsive
    Protected Const Min_Cif_NifType_Width As Integer = 40
    Protected Const Min_Cif_Nif_Container As Integer = Min_Cif_Nif_Width + Min_Cif_NifType_Width

    Protected TD1 As New HtmlTableCell
    'hijerjía
    'container
    '...ct1 table
    '...   row
    '...       ct1 td 'texto del nif/cif'      \   y mías    (validaoresYpuls enter para buscad)
    '...             sino "text" nif y cif      /   
    '...       ct2 td 'sino...no es validadoe  \   y del padre (validación siempre de lo mismo si cambio el combo o el texto\
    '...                  x escritura, para búsqueda si se pulsa la tecla ENTER)
    Protected STipo As HtmlSelect = Nothing 'en editable
    Protected TTipo As TextBox = Nothing 'sino...no es editable

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Must run after CreateControls: it relies on STipo existing when Editable and TTipo
    ''' otherwise.
    ''' </summary>
    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        Me.Contenedor.Style("width") = "100%"
        ' Min_Cif_Nif_Container is 95 + 40 = 135px; TD1 gets the rest after 40px for the type box.
        Contenedor.Style("min-width") = Min_Cif_Nif_Container & "px"
        TD1.Style("width") = "calc(100% - " & Min_Cif_NifType_Width & "px)"
        If Not STipo Is Nothing Then STipo.Style("width") = Min_Cif_NifType_Width & "px"
        If Not TTipo Is Nothing Then TTipo.Style("width") = Min_Cif_NifType_Width & "px"
        ' The type box ends at ComboWidth (60px), replacing the 40px just set.
        If Me.Editable Then
            STipo.Style("width") = ComboWidth & "px"
        Else
            TTipo.Style("width") = ComboWidth & "px"
        End If
    End Sub

    ''' <summary>Añade todos los controles a un CONTAINER. Crea controles del Control</summary>
    ''' <remarks>LLama a CreateControls y a AddContador si lo hay</remarks>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False _
                                              , Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True _
                                              , Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0 _
                                              , Optional ByVal EsVisible As Boolean = True)
        Try
            'creacion de objetos
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            'saltos de estructura (ZONAS, COLUMNAS ETC...)
            '####################################################################################  express
            If IncluirLabel Then
                Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If
            'o lo mete en el padre (completando lo que ya hay)
            Ctrl.Controls.Add(Contenedor)

            If Not Posicionar And Me.ModoRenderizacion <> _Apunte.cCatalogFormulario.eModoRenderizacion.FormularioRelacionadoSinDiv Then
                fAux_SaltoLinea(Ctrl)
            End If
            '####################################################################################  express

        Catch e As Exception
            If Not Me.p_Es_Excepcion_X_ViewState(e) Then cUtilMisc.AddInfo2Exception(Me, e, "cControlCampoCifNif.AddControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    ''' <summary>Crea los distintos objetos que utiliza este control</summary>
    ''' <remarks>Llamado desde AddControls</remarks>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        If Me.pCampoFormulario Is Nothing Then Exit Sub
        Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        'id, estilo
        '##########################express
        Dim vActualWidth, vCmbWidth As Integer
        ' Width is at least MinWidth and the combo scales from MinCombo up to MaxCombo, e.g. 120
        ' gives 150 with combo 50; 240 gives combo 80 and text 160; 400 gives 133, capped to 100.
        vActualWidth = IIf(ControlWidth < Me.MinWidth, Me.MinWidth, ControlWidth)
        vCmbWidth = MinCombo
        If vActualWidth > MinWidth Then
            vCmbWidth = CInt(Me.MinCombo * vActualWidth / Me.MinWidth)
            vCmbWidth = IIf(vCmbWidth > Me.MaxCombo, Me.MaxCombo, vCmbWidth)
        End If
        Dim vTxtWidth As Integer = vActualWidth - vCmbWidth

        ' Cleared first so a rebuild from CambiarModoSoloLectura does not duplicate the table.
        Contenedor.Controls.Clear()
        Contenedor.Style("vertical-align") = "top"
        '##########################express

        Dim vSeñalarCamCambio As Boolean = Me.SenialarCambios

        Me.T = New TextBox : Me.T.ID = "TXT_" & Me.NombreControlUnico
        Me.T.CssClass = cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, vSeñalarCamCambio) & " PWControlCIFNIFNIE "
        Me.T.ReadOnly = Not Me.Editable 'ver css
        ' Above the 135px minimum the type box's 40px is subtracted, e.g. 200 gives 160px;
        ' otherwise it stays at 95px.
        Me.T.Style("width") = IIf(ControlWidth > Min_Cif_Nif_Container, ControlWidth - Min_Cif_NifType_Width, Min_Cif_Nif_Width) & "px"
        Me.T.MaxLength = 12
        'evento onKeyUp que realiza la validación del contenido en el textBox
        Me.T.Attributes("onkeyup") = IIf(Me.Editable, "javascript:ValidarCampoCifNif('TXT_" & Me.NombreControlUnico & "','DDLISTTIPODOC_" & Me.NombreControlUnico & "');", "")
        If (Me.ComprobarCambiosAntesDeSalir) Then Me.AniadirControlDeCambios()
        Me.AsignarValor("")
        ' Upper-cased before TipoDocumento reads it below, so detection sees the same text that is
        ' shown.
        Me.T.Text = Me.T.Text.ToUpper()

        '
        ' tabla1 para los controles textbox e imagen 
        '
        Dim tb As New HtmlControls.HtmlTable()
        Dim tr As New HtmlTableRow()

        tb.Rows.Add(tr)
        tr.Cells.Add(TD1)
        Dim TD2 As New HtmlTableCell() : tr.Cells.Add(TD2)
        TD1.Controls.Clear()
        TD1.Controls.Add(Me.T)

        Me.Contenedor.Controls.Add(tb)

        '
        'Se crea el control de selección de listBox para el tipo de documento
        '
        Dim TipoDocumento As eTipoDocumento = Me.TipoDocumento(Me.T.Text)
        If Me.Editable Then
            Me.STipo = New HtmlSelect
            ' The scripts on T and on this select refer to it by the DDLISTTIPODOC_ id.
            Me.STipo.ID = If(Me.Editable, "DDLISTTIPODOC_", "TEXTTIPODOC_") & Me.NombreControlUnico
            Me.STipo.Attributes("class") = _PWResources.cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios)
            Me.STipo.Style("width") = Min_Cif_NifType_Width & "px"

            Me.STipo.Attributes("onchange") = If(Me.Editable, "javascript:ValidarCampoCifNif('TXT_" & Me.NombreControlUnico & "','DDLISTTIPODOC_" & Me.NombreControlUnico & "');", "")
            ' Sets the hidden touch field so the change check counts a type change as a
            ' modification.
            If (Me.ComprobarCambiosAntesDeSalir) Then Me.STipo.Attributes.Item("onchange") &= " document.getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"

            ' Option values are the enum numbers (CIF 1, NIF 2, NIE 3); this order must match the
            ' SelectedIndex 0, 1, 2 set below.
            Me.STipo.Items.Add(New ListItem("CIF", CInt(cControlCampoCifNif.eTipoDocumento.Cif)))
            Me.STipo.Items.Add(New ListItem("NIF", CInt(cControlCampoCifNif.eTipoDocumento.Nif)))
            Me.STipo.Items.Add(New ListItem("NIE", CInt(cControlCampoCifNif.eTipoDocumento.TarjetaResidente)))
            Select Case TipoDocumento
                Case cControlCampoCifNif.eTipoDocumento.Cif : Me.STipo.SelectedIndex = 0
                Case cControlCampoCifNif.eTipoDocumento.Nif : Me.STipo.SelectedIndex = 1
                Case cControlCampoCifNif.eTipoDocumento.TarjetaResidente : Me.STipo.SelectedIndex = 2
                ' Undetermined type: the text turns red and no option is chosen, so the browser
                ' shows the first one, CIF.
                Case Else
                    Me.T.Style("color") = "#FF0000"
            End Select
            TD2.Controls.Add(Me.STipo)
        Else
            Me.TTipo = New TextBox
            Me.TTipo.ID = If(Me.Editable, "DDLISTTIPODOC_", "TEXTTIPODOC_") & Me.NombreControlUnico
            Me.TTipo.Attributes("class") = " form-control PWTextBox " & IIf(vSeñalarCamCambio, " PWTextBoxDisabled_mark ", " PWTextBoxDisabled ") & " PWControlCIFNIFNIE_combo "
            Me.TTipo.ReadOnly = True
            Me.TTipo.Style("width") = Me.Min_Cif_NifType_Width & "px"
            Select Case TipoDocumento
                Case cControlCampoCifNif.eTipoDocumento.Cif : Me.TTipo.Text = "CIF"
                Case cControlCampoCifNif.eTipoDocumento.Nif : Me.TTipo.Text = "NIF"
                Case cControlCampoCifNif.eTipoDocumento.TarjetaResidente : Me.TTipo.Text = "NIE"
                Case Else
                    Me.T.Style("color") = "#FF0000"
                    Me.TTipo.Style("color") = "#FF0000"
                    ' Shown when the number matches none of NIF, CIF or NIE, including an empty
                    ' field.
                    Me.TTipo.Text = "¿?"
            End Select
            TD2.Controls.Add(Me.TTipo)
        End If

        ' Offsets add to the field's own position, e.g. ControlLeft 10 with LeftBase 200 gives
        ' left 210px.
        If Posicionar Then
            Contenedor.Style("position") = "absolute"
            Contenedor.Style("left") = (Me.ControlLeft + LeftBase).ToString & "px"
            Contenedor.Style("top") = (Me.ControlTop + TopBase).ToString & "px"
        End If

        Me.CambiarModoVisible(EsVisible)
        Me.TabularconEnter()
    End Sub

    ''' <summary>
    ''' Left empty so no character counter is shown; MaxLength already limits the field to 12.
    ''' </summary>
    Public Overrides Sub AniadirContadorDeCaracteres(ByVal MaxChar As Integer, ByVal LeftBase As Integer, ByVal TopBase As Integer, ByVal Posicionar As Boolean)
        'No va laindicación de que puedo meter 12 caracteres sólo
    End Sub

    ''' <summary>
    ''' Tipo de obtención del tipo de documento Cif, Nif o tarjeta de residente
    ''' </summary>
    Default Public ReadOnly Property TipoDocumento(ByVal NumDoc As String) As eTipoDocumento
        Get
            ' In VB, Nothing = "" is True, so the first test also covers null; Or evaluates both
            ' sides without throwing.
            If NumDoc = "" Or NumDoc Is Nothing Then Return eTipoDocumento.SinDeterminar
            ' Checks run NIF, CIF, then NIE and the first valid one wins, so a number valid for
            ' several types is reported as the earliest.
            Dim nif As New _Comunes.cNIF(NumDoc)
            If nif.EsValido() Then Return cControlCampoCifNif.eTipoDocumento.Nif
            Dim cif As New _Comunes.cCIF(NumDoc)
            If cif.EsValido() Then Return cControlCampoCifNif.eTipoDocumento.Cif
            Dim nie As New _Comunes.cNIE(NumDoc)
            If nie.EsValido() Then Return cControlCampoCifNif.eTipoDocumento.TarjetaResidente
            Return cControlCampoCifNif.eTipoDocumento.SinDeterminar
        End Get
    End Property
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Me.Contenedor Is Nothing Then Exit Sub
        Me.Contenedor.Visible = value
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal value As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub
        ' A forced read-only field ignores requests to become editable; making it read-only still
        ' goes through.
        If Me.ForzarSiempreSoloLectura And Not value Then Exit Sub
        If Not Me.pCampoFormulario Is Nothing Then Me.pCampoFormulario.Sololectura_ = value
        ' Rebuilds only when the mode actually changes, reusing the saved placement options.
        If Me.pSoloLectura <> value Then
            Me.Contenedor.Controls.Clear()
            Me.CreateControls(value, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
        End If
    End Sub

    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub

#Region "Enumerados"
    Public Enum eTipoDocumento
        SinDeterminar = 0
        Cif = 1
        Nif
        TarjetaResidente
    End Enum
#End Region

End Class
