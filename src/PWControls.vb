' Builds ASP.NET server controls for field controls that open a form in a modal layer, plus a
' small captioned image button. cUtilImageButton lays out an image above its caption in a two-row
' HTML table. cControlCampoConFormularioModal keeps a stack of open modal forms in the page's
' "Hidden_IndicativoModal" field, serialized through cStringStack, so the stack survives
' postbacks. ExpandirModoModal pushes this control's key and ContraerModoModal pops it. The
' DimensionarYAniadirForm_* variants place the form-and-bar control inside DivForm, either on a
' 12-column responsive grid or with fixed pixel sizes.
Imports System.ComponentModel

Imports _Comunes
Imports _BD
Imports _MatrizBD
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports _Apunte
Imports System.Web.HttpContext
Imports NPOI
Imports NPOI.OpenXmlFormats.Dml
Imports NPOI.OpenXmlFormats.Spreadsheet
Imports _MatrixFiles


Imports _Utlxls

Public Class cUtilImageButton
    Inherits HtmlTable


    ''' <summary>
    ''' Both constructors share ConstruirControl, so HtmlImage and WebControls.Image end up in the
    ''' same layout.
    ''' </summary>
    Public Sub New(ByRef aImg As HtmlImage, aTexto As String)
        ConstruirControl(aImg, aTexto)
    End Sub

    Public Sub New(ByRef aImg As System.Web.UI.WebControls.Image, aTexto As String)
        ConstruirControl(aImg, aTexto)
    End Sub

    ''' <summary>
    ''' Row 1 holds the image and row 2 holds aTexto as InnerText, which HTML-encodes the caption.
    ''' Both rows are centered.
    ''' </summary>
    Protected Sub ConstruirControl(ByRef aImg As Control, aTexto As String)
        Me.Style("text-align") = "center"
        Me.Style("max-lengt") = "60px"

        Dim myRow As HtmlTableRow
        Dim myCell As HtmlTableCell

        myRow = New HtmlTableRow
        myRow.Style("text-align") = "center"

        myCell = New HtmlTableCell
        myCell.Controls.Add(aImg)
        myRow.Cells.Add(myCell)

        Rows.Add(myRow)


        myRow = New HtmlTableRow
        myRow.Style("text-align") = "center"

        myCell = New HtmlTableCell
        myCell.InnerText = aTexto
        myRow.Cells.Add(myCell)


        Rows.Add(myRow)

    End Sub

End Class
Public Class cControlCampoConFormularioModal
    Inherits cControlCampo

    ''' <summary>
    ''' Extra pixels added to both the height and the width in
    ''' DimensionarYAniadirForm_ProporcionesAbsolutas.
    ''' </summary>
    Protected Const ALTO_CABECERA As Integer = 40

    Protected pControlFormulario As cControlFormulario = Nothing


    'Datos del formulario así, para comodidad

    Protected Altoform As Integer = 0
    Protected Anchoform As Integer = 0

    Protected BTTouchedTab As Button
    Protected HdModo As New HiddenField
    Protected HdTabVisible As New HiddenField

    ''' <summary>
    ''' Receives the form in both sizing methods, so it must be assigned before either of them runs.
    ''' </summary>
    Protected DivForm As HtmlGenericControl


    Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

    Public ReadOnly Property IDContenedorGeneral() As String
        Get
            ' Same element whose class list CambiarModoConError_ edits.
            Return Contenedor.ID
        End Get
    End Property

    ''' <summary>
    ''' The overlay DivCapaModal copies the element's size, or takes full height when Responsive is
    ''' set. The key "CAMPOFORM_DIVFORM" plus NombreControlUnico is pushed only if it is not already
    ''' on the stack. This keeps repeated expands from stacking duplicates.
    ''' </summary>
    Protected Overridable Sub ExpandirModoModal(DivElementoModal As HtmlGenericControl, EnEventoDePagina As Boolean, Responsive As Boolean)

        ' Without a containing form control nothing is changed, neither the overlay nor the stack.
        If MiControlFormularioContenedor Is Nothing Then Exit Sub

        Dim IndicativoModal As HtmlInputHidden = CType(pPag.FindControl("Hidden_IndicativoModal"), HtmlInputHidden)

        Dim CapaModal As HtmlGenericControl = CType(pPag.FindControl("DivCapaModal"), HtmlGenericControl)
        CapaModal.Style("width") = DivElementoModal.Style("width")
        CapaModal.Style("height") = DivElementoModal.Style("height")
        If Responsive Then
            CapaModal.Attributes("class") &= " PWResponsive"
            CapaModal.Style("height") = "100%"
        End If

        Dim cm As New cStringStack(IndicativoModal.Value)
        Dim TopeModal As String
        TopeModal = cm.Peek.Value

        If cm.Peek.Value <> "CAMPOFORM_DIVFORM" & NombreControlUnico AndAlso Not cm.contains("CAMPOFORM_DIVFORM" & NombreControlUnico) Then
            cm.Push(New cStringStackItem("CAMPOFORM_DIVFORM" & NombreControlUnico))
            IndicativoModal.Value = cm.ToString
        End If
    End Sub
    ''' <summary>
    ''' Scans every stack entry, not just the top. It returns False when the hidden field gives no
    ''' array.
    ''' </summary>
    Protected Overridable Function EstaElFormularioEnLaListaDeformulariosEnModoModal() As Boolean
        Dim IndicativoModal As HtmlInputHidden = CType(pPag.FindControl("Hidden_IndicativoModal"), HtmlInputHidden)
        Dim cm As New cStringStack(IndicativoModal.Value)
        If cm.ArrayPila Is Nothing Then Return False
        For Each ItemMP As String In cm.ArrayPila
            If ItemMP = "CAMPOFORM_DIVFORM" & NombreControlUnico() Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Pops only when this control's key is on top. If the key sits lower in the stack, the stack
    ''' is left unchanged so outer modals are not closed out of order.
    ''' </summary>
    Protected Overridable Sub ContraerModoModal()
        Dim IndicativoModal As HtmlInputHidden = CType(pPag.FindControl("Hidden_IndicativoModal"), HtmlInputHidden)
        Dim cm As New cStringStack(IndicativoModal.Value)
        Dim TopeModal As String

        TopeModal = cm.Peek.Value
        If TopeModal = "CAMPOFORM_DIVFORM" & NombreControlUnico Then
            cm.Pop()
            IndicativoModal.Value = cm.ToString
        End If
    End Sub

    ''' <summary>
    ''' Gives Nothing while no form is attached.
    ''' </summary>
    Public Overridable ReadOnly Property MiPropio_Ref2HiddenControlTouch() As HiddenField
        Get
            If pControlFormulario Is Nothing Then Return Nothing
            Return pControlFormulario.Ref2HiddenControlTouch
        End Get
    End Property

    Public Overridable ReadOnly Property MiControlFormularioModal() As cControlFormulario
        Get
            Return pControlFormulario
        End Get
    End Property

    Public Overridable Sub visibilidadcontrol(SoloLectura As Boolean)
        Try
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.visibilidadcontrol[" & Me.NombreControl & "]")
        End Try
    End Sub


    'Metodos "definidos para los critybases "

    Public Overrides Sub CambiarModoConError_(ConError As Boolean, MarcarTab As Boolean, NivelError As Integer)

        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        Dim c As String

        ' A missing class attribute is treated as empty so Replace does not fail.
        c = Contenedor.Attributes("class")

        If c Is Nothing Then c = ""
        ' Removes any existing token for this level and collapses the double space left behind.
        ' The token is added back only when ConError is True, so calling with False clears the
        ' marker.
        c = c.Replace(Me(NivelError), "").Replace("  ", " ")
        If ConError = True Then c = c & " " & Me(NivelError)

        Contenedor.Attributes("class") = c

    End Sub
    Public Overridable Sub DimensionarYAniadirForm(ControlFormularioYBarra As HtmlControl)


    End Sub

    ''' <summary>
    ''' Splits the 12-column width into left margin, form and right margin. The form width is kept
    ''' within 4 to 12 columns and odd widths are raised by one so both margins are equal. Example:
    ''' 5 becomes 6, giving nVacio = 3, so the layout is 3 + 6 + 3.
    ''' </summary>
    Protected Overridable Sub DimensionarYAniadirForm_Responsive(ControlFormularioYBarra As HtmlControl, formularioNcol As Integer)
        'Esta versión asume que el elemento tiene que ser menor de 12 columnas pero mayor que 4
        If formularioNcol > 12 Then formularioNcol = 12
        If formularioNcol < 4 Then formularioNcol = 4
        If formularioNcol Mod 2 > 0 Then formularioNcol += 1

        ' pongo los margenes a la izquierda y derecha
        ' columnas vacías

        Dim nVacio As Integer = CInt((12 - formularioNcol) / 2)
        Dim BI As HtmlGenericControl
        Dim BC As HtmlGenericControl
        Dim BD As HtmlGenericControl

        'BI = contenedor de izquierda
        BI = New HtmlGenericControl("div")
        BI.ID = "BI_" & NombreControlUnico
        'BC = contenedor central
        BC = New HtmlGenericControl("div")
        BC.ID = "BC_" & NombreControlUnico
        'BD = contenedor derecho
        BD = New HtmlGenericControl("div")
        BD.ID = "BD_" & NombreControlUnico


        'columnas vacías
        Dim ni As cNcol
        Dim nc As New cNcol(formularioNcol)

        Try
            ' At 12 columns no margin divs are created and the form goes straight into DivForm.
            If nVacio > 0 Then
                ni = New cNcol(nVacio)

                ' Marks DivForm as a grid row so the three column divs sit side by side.
                DivForm.Attributes("class") &= " row "

                DivForm.Controls.Add(BI)
                BI.Attributes("class") = " col-lg-" & ni.NcolLg
                BI.Attributes("class") &= " col-md-" & ni.NcolMd
                BI.Attributes("class") &= " col-sm-" & ni.NcolSm
                BI.Attributes("class") &= " col-xs-" & ni.NcolXs

                DivForm.Controls.Add(BC)
                BC.Attributes("class") = " col-lg-" & nc.NcolLg
                BC.Attributes("class") &= " col-md-" & nc.NcolMd
                BC.Attributes("class") &= " col-sm-" & nc.NcolSm
                BC.Attributes("class") &= " col-xs-" & nc.NcolXs
                ' Makes the form fill the center column instead of keeping its own width.
                ControlFormularioYBarra.Style("width") = "100%"

                BC.Controls.Add(ControlFormularioYBarra)

                DivForm.Controls.Add(BD)
                ' The right margin reuses ni so it matches the left one.
                BD.Attributes("class") = " col-lg-" & ni.NcolLg
                BD.Attributes("class") &= " col-md-" & ni.NcolMd
                BD.Attributes("class") &= " col-sm-" & ni.NcolSm
                BD.Attributes("class") &= " col-xs-" & ni.NcolXs
            Else
                DivForm.Controls.Add(ControlFormularioYBarra)
            End If
            DivForm.Style("width") = "100%"

        Catch ex As Exception
            Dim mEx As String = ex.Message
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoConFormularioModal.DimensionarYAniadirForm_Responsive[" & NombreControl & "]")

        End Try

    End Sub

    ''' <summary>
    ''' Sizes DivForm from the attached form's Altoform_ and Anchoform plus ALTO_CABECERA. Example:
    ''' 300 by 500 gives a 340px height and a 540px width. It needs pControlFormulario to be set.
    ''' </summary>
    Protected Overridable Sub DimensionarYAniadirForm_ProporcionesAbsolutas(ControlFormularioYBarra As HtmlControl)

        ' Visible overflow lets content larger than the computed box still show.
        DivForm.Style("overflow") = "visible"
        DivForm.Style("height") = (pControlFormulario.Altoform_ + ALTO_CABECERA).ToString & "px"
        DivForm.Style("width") = (pControlFormulario.Anchoform + ALTO_CABECERA).ToString & "px"

        DivForm.Controls.Add(ControlFormularioYBarra)

    End Sub

End Class
