' Builds a form block that wraps its grouped controls in one div and styles that div from the
' assigned catalog block. The responsive add path sets the div's CSS class and optional minimum
' height, then inserts a title label as the div's first child. The absolute-position and generic
' add paths do nothing. The layout properties read the block and fall back to twelve columns,
' first in line and no extra class when none is assigned. Bloque is expected to be set before
' AddControls_ParaResponsive runs.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports _Apunte

''' <summary>
''' Bloque dentro de un formulario: Agrupa controles
''' En funcion de su propiedad ncol dimensiona un div que lo envuelve
''' </summary>
Partial Public Class cControlBloque
    Inherits cControlElementoFormulario


    ''' <summary>
    ''' Wrapper div for the block; the title label, when present, is inserted at index 0.
    ''' </summary>
    Public MyDiv As HtmlGenericControl = New HtmlGenericControl("div")
    Protected Friend MyLabel As HtmlGenericControl = Nothing

    Public MisDivRows As ArrayList = New ArrayList()

    Protected pBloque As cCatalogFormularioBloque = Nothing

    Public Sub New(ByRef aPag As Page)
        MyBase.New(aPag)
    End Sub

    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        Try

            ' cssclass pads the block's class with spaces, so CssClass "x" yields " PWBloque x ".
            MyDiv.Attributes.Add("class", " PWBloque" & Me.cssclass)

            ' Zero means no minimum height; a value of 120 becomes "120px".
            Dim iminhei As Integer = Bloque.PropiedadesAvanzadas.ItemValueInt("min_height")
            If iminhei <> 0 Then
                MyDiv.Style("min-height") = iminhei & "px"
            End If


            Me.AddLabel()


        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognizes are left without the added
            ' context.
            If (Not Me.p_Es_Excepcion_X_ViewState(ex)) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlBloque.AddControls[" & Me.NombreControl & "]")
            End If
        End Try
    End Sub

    Public Overrides ReadOnly Property NombreControlUnico() As String
        Get
            Dim res As String = String.Empty
            ' Without a block the name is empty; otherwise the block Id is appended, so Id 7 gives
            ' the base name followed by "BLQ_7".
            If Me.Bloque IsNot Nothing Then
                res = MyBase.NombreControlUnico & "BLQ_" & (CType(Me.Bloque, cCatalogFormularioElementoGenerico)).Id
            End If
            Return res
        End Get
    End Property

    Protected Overridable Sub AddLabel()
        If Me.Bloque Is Nothing Then Exit Sub
        ' No label is built when the title's translated word is null or empty.
        If _Comunes.cUtilCadena.IsNull(Me.MiCom.GetWord(Me.Bloque.Titulo)) Then Exit Sub
        Dim valor As String = _Apunte.cUtilCaracteresEspeciales.Grupo_Icono_Idioma(Me.MiCom, Me.Bloque.Titulo)
        Me.MyLabel = New HtmlGenericControl("div")
        Me.MyLabel.ID = "PWTituloBloque_" & Me.NombreControlUnico
        Me.MyLabel.Attributes.Add("class", "PWlabelBloque  col-12")
        ' With an icon, the text goes in a span after the image; without one, it becomes the div's
        ' own text.
        Dim MyIco As HtmlImage = GetIcono(Me.Bloque.Titulo)
        If MyIco IsNot Nothing Then
            Me.MyLabel.Controls.Add(MyIco)
            Dim mysp As New HtmlGenericControl("span")
            mysp.InnerText = valor
            Me.MyLabel.Controls.Add(mysp)
        Else
            Me.MyLabel.InnerText = valor
        End If
        ' The ID check stops a second title from being added if this runs again on the same div.
        If Me.MyDiv.FindControl(Me.MyLabel.ID) Is Nothing Then
            Me.MyDiv.Controls.AddAt(0, Me.MyLabel)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl Bloque nunca se recolocará dentro de una proporcion
    ''' </summary>
    Public Overrides Sub AddControls_ParaProporcionesAbsolutas(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
    End Sub


    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
    End Sub
    Public Overridable Property Bloque() As cCatalogFormularioBloque
        Get
            Return Me.pBloque
        End Get
        Set(ByVal value As cCatalogFormularioBloque)
            Me.pBloque = value
        End Set
    End Property

    Public Overrides ReadOnly Property Ncol As cNcol
        Get
            If Me.pBloque Is Nothing Then Return New cNcol(12)
            Return Me.pBloque.ncol
        End Get
    End Property
    Public Overrides ReadOnly Property primeroenlinea As Boolean
        Get
            If Me.pBloque Is Nothing Then Return True
            Return Me.pBloque.primeroenlinea
        End Get
    End Property
    Public ReadOnly Property cssclass() As String
        Get
            If Me.pBloque Is Nothing Then Return String.Empty
            Return " " & Me.pBloque.CssClass & " "
        End Get
    End Property
End Class
