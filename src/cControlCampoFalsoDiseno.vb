' Draws a design-time placeholder for a form field in place of its real input. The placeholder is
' a grey span with a type tag, a disabled dropdown or a disabled checkbox, and it shows the
' field's column name. The constructor maps the field's original type to a display kind and takes
' names, visibility, tab and the cComunArea from the field. AddControls_Generico forces responsive
' mode and calls CreateControls, which clears and refills the inner container. It then adds the
' label (only for fields without a parent) and the container to the caller's control. Display-only
' fields also get an HTML summary of their linked forms and SQL texts.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes
Imports _UtilWS
Imports System.Text
Imports System.Web.Script



Public Class cControlCampoFalsoDiseno
    Inherits cControlCampo

    Protected MINSIZE As Integer = 100

    Protected CajaTonta As HtmlGenericControl = Nothing

    Public Property pMinsize As Integer
        Get
            Return MINSIZE
        End Get
        Set(value As Integer)
            MINSIZE = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the column name, not a display title, so both the placeholder text and the container
    ''' ID are built from the column name.
    ''' </summary>
    Public Overrides ReadOnly Property Titulo() As String
        Get
            Return Me.CampoFormulario.ColumnName
        End Get
    End Property

    ''' <summary>
    ''' The constructor only ever assigns Textosimple, Caja, Selector or Check. If pTipo is set to
    ''' TextoLargo, CreateControls matches no case and leaves the cleared container empty.
    ''' </summary>
    Public Enum eTipoElemento
        Textosimple = 1
        TextoLargo = 2
        TextoCompuesto = 3
        Caja = 4
        Selector = 5
        Check = 6
    End Enum

    Protected Tipo As eTipoElemento = eTipoElemento.Textosimple
    Public Property pTipo() As eTipoElemento
        Get
            Return Tipo
        End Get
        Set(value As eTipoElemento)
            Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Kept alongside Tipo because several original types share one display kind, and
    ''' CreateControls still needs the original to pick extra CSS classes, the type tag and the
    ''' display-only summary.
    ''' </summary>
    Protected TipoOriginal As eTipoCampoformulario

    Protected ConIcono As Boolean = False

    Public Overrides ReadOnly Property MiFormulario() As cCatalogFormulario
        Get
            Return MyBase.MiFormulario
        End Get
    End Property


    ''' <summary>
    ''' Text shown inside the brackets of the type tag. For example, fFecha gives "[123]", fNumero
    ''' gives "[999.99]" and any other type gives its enum name.
    ''' </summary>
    Private ReadOnly Property DrawTipo() As String
        Get
            Select Case TipoOriginal
                Case eTipoCampoformulario.fFecha
                    Return "123"

                Case eTipoCampoformulario.fNumero
                    Return "999.99"

                Case Else
                    Return TipoOriginal.ToString
            End Select
        End Get
    End Property

    Protected aCom As cComunArea = Nothing

    Public Overrides ReadOnly Property MiCom() As cComunArea
        Get
            Return aCom
        End Get
    End Property

    ''' <summary>
    ''' Picks the display kind from the field's original type. For example, fBooleano becomes Check,
    ''' fDesplegable becomes Selector, and unlisted types such as fFecha become Textosimple.
    ''' </summary>
    Public Sub New(ByRef aPage As System.Web.UI.Page, Campo As cCatalogProcesoCampo, ByVal idtab As String, ByVal Contenedor As cControlCampo)
        MyBase.New(aPage)
        MyBase.pModoCreacion = eModoCreacionControl.Responsive

        TipoOriginal = Campo.Tipo().TipoCampo

        Select Case TipoOriginal
            Case eTipoCampoformulario.fPWxPassword, eTipoCampoformulario.fSoloVisual
                Me.Tipo = eTipoElemento.Caja
            Case eTipoCampoformulario.fDesplegable, eTipoCampoformulario.NODQUA, eTipoCampoformulario.NODSEL
                Me.Tipo = eTipoElemento.Selector
            Case eTipoCampoformulario.fBooleano
                Me.Tipo = eTipoElemento.Check
            Case Else
                Me.Tipo = eTipoElemento.Textosimple
        End Select
        Me.CampoFormulario = Campo
        Me.NombreCampoDatos = Campo.Nombre
        Me.NombreControl = Campo.Nombre
        Me.CampoContenedor = Contenedor
        Me.Visible = Campo.Visible_
        Me.IdTab = idtab
        ' CType throws InvalidCastException if the field is not a cClaseBaseConCCom, so
        ' construction fails for such fields.
        Me.aCom = CType(Campo, cClaseBaseConCCom).MiCom

    End Sub



    ''' <summary>
    ''' Returns the base label unchanged.
    ''' </summary>
    Public Overrides Function fAux_CrearLabel(ByVal Posicionar As Boolean, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True, Optional ByVal TextoAdicional As String = "") As Label
        Dim res As Label = MyBase.fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, TextoAdicional)

        Return res
    End Function

    ''' <summary>
    ''' genera los controles y los aniade al control contenedor de este control
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="SoloLectura"></param>
    ''' <param name="Posicionar"></param>
    ''' <param name="IncluirLabel"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' Responsive mode is set again here because callers may have changed it after
        ' construction.
        Me.pModoCreacion = eModoCreacionControl.Responsive
        ' Passes True as SoloLectura whatever the caller passed, so the placeholder is always
        ' built read-only.
        Me.CreateControls(True, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' A field with a parent gets its label inside the container instead, placed by
        ' CreateControls after the parent's placeholder.
        If Me.CampoFormulario.CampoPadre Is Nothing Then
            Ctrl.Controls.Add(Me.fAux_CrearLabel(Posicionar, TopBase, LeftBase))
        End If

        ' Added after the label so the label renders before the placeholder.
        Ctrl.Controls.Add(Contenedor)
    End Sub

    ''' <summary>
    ''' Genera los controles abstractos que representan a los controles del diseño (cuadros abstractos).
    ''' Si es un campo con campo padre, se genera primero el control del padre y después la etiqueta.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)

        ' Without a field there is no column name or type to draw, so the container keeps whatever
        ' it already held.
        If Me.CampoFormulario Is Nothing Then Exit Sub

        'Lo primero es eliminar todos los controles
        Me.Contenedor.Controls.Clear()

        ' For example, a simple text field on column NOMBRE gives the ID
        ' "CONTDIS_Textosimple_NOMBRE".
        Me.Contenedor.ID = "CONTDIS_" & Me.Tipo.ToString() & "_" & Me.Titulo

        'Opciones por defecto si no hay propiedades avanzadas
        Dim Clases As String = " " & Me.CampoFormulario.PropiedadesAvanzadas.ItemValueSTR("cssclass")

        ' Covers the text kinds, Selector and Check. Only the text branch adds the type tag and
        ' the display-only summary.
        Select Case Me.Tipo 'Creamos el control concreto
            Case eTipoElemento.Textosimple, eTipoElemento.TextoCompuesto, eTipoElemento.Caja
                Dim ControlGen As New HtmlGenericControl("span")

                Contenedor.Controls.Add(ControlGen)

                ' Only UsarHeight turns on the minimum height here. Long-text fields that are not
                ' flagged get no minimum height.
                If Me.Usar_Height Then
                    ControlGen.Style.Item("min-height") = Me.ControlHeight & "px"
                End If

                ControlGen.ID = "DISCTRL_" & Me.NombreControl

                ' The required marker class is added only when the field is mandatory, and the
                ' custom classes from the advanced properties come last.
                ControlGen.Attributes("class") = " form-control PWTextBox " & IIf(Me.CampoFormulario.Obligatorio_, " PWTextBoxObligatorio ", "") & Clases

                ControlGen.Style.Item("background-color") = "#FAFAFA"
                ControlGen.InnerText = Titulo


                ' Email, StPassword and image fields keep the base classes and get one extra
                ' marker class. The custom classes are appended a second time.
                If TipoOriginal = eTipoCampoformulario.fPWEMailxx Then
                    ControlGen.Attributes("class") &= (" PWDCtrlMail " & Clases)
                ElseIf TipoOriginal = eTipoCampoformulario.StPassword Then
                    ControlGen.Attributes("class") &= (" PWDCtrlWeb " & Clases)
                ElseIf TipoOriginal = eTipoCampoformulario.fImagen Then
                    ControlGen.Attributes("class") &= (" PWDCtrlFile " & Clases)
                Else
                    ' For every other type, a non-blank custom class list replaces the whole class
                    ' attribute, dropping the form-control classes. The type tag floats to the
                    ' right of the title.
                    Dim TextoTipoCampo As New HtmlGenericControl("span")
                    If cUtilCadena.IsNotNull(Clases.Trim()) Then
                        ControlGen.Attributes("class") = (Clases)
                    End If
                    TextoTipoCampo.InnerText = "[" & Me.DrawTipo & "]"
                    ControlGen.Controls.Add(TextoTipoCampo)
                    TextoTipoCampo.Style.Item("float") = "right"

                End If

                ' Display-only fields also carry an HTML summary of their edit form, their column
                ' form and the SQL texts taken from them.
                If TipoOriginal = eTipoCampoformulario.fSoloVisual Then
                    Dim fcf As cCatalogProcesoCampo_Formulario = CType(Me.CampoFormulario, cCatalogProcesoCampo_Formulario)

                    Dim ElFC As New HtmlGenericControl("span")
                    ElFC.Style.Item("display") = "block"
                    ElFC.Attributes("class") = " PWDInfoCF "

                    Dim sbCF As New StringBuilder

                    Dim actJSON As New System.Web.Script.Serialization.JavaScriptSerializer

                    Dim TxtSQLAccion As String = String.Empty


                    sbCF.AppendLine("<p class='InfoCFTit'> --Formularios: </p>")

                    If Not fcf.FormularioParaDatos Is Nothing _
                        And Not fcf.FomularioParaColumnas Is Nothing Then

                        sbCF.AppendLine("<p>F.Edicion : " & fcf.FormularioParaDatos.Nombre _
                                        & " - [" & CInt(fcf.FormularioParaDatos.Estilo) & "] " & fcf.FormularioParaDatos.Estilo.ToString & "</p>")

                        sbCF.AppendLine("<p>F.Columnas: " & fcf.FomularioParaColumnas.Nombre _
                                        & " - [" & CInt(fcf.FomularioParaColumnas.Estilo) & "] " & fcf.FomularioParaColumnas.Estilo.ToString & "</p>")

                        sbCF.AppendLine("<p class='InfoCFTit'> --Campos: </p>")

                        Dim cmps As New StringBuilder

                        Dim cmpsCons As New StringBuilder

                        ' The separator is written before every item except the first in the
                        ' display list, and before every column except the first in the SELECT list.
                        Dim ini As Boolean = True

                        ' Fields go into both the display list and the SELECT list. Design
                        ' elements go only into the display list. For [field A, element 5, field
                        ' B], the display is "A [ AS tA] | ED5 [t] | B [ AS tB]" and the SELECT is
                        ' "A, B". The SELECT list tracks its own length, so a leading element adds
                        ' no stray comma.
                        For Each act As Object In fcf.FomularioParaColumnas.CamposYBotones()
                            If Not ini Then
                                cmps.Append(" | ")
                            End If

                            If TypeOf (act) Is cCatalogProcesoCampo Then
                                Dim PrC As cCatalogProcesoCampo = CType(act, cCatalogProcesoCampo)
                                cmps.Append(PrC.ColumnName & " [ AS " & PrC.Titulo & "]")
                                If cmpsCons.Length > 0 Then cmpsCons.Append(", ")
                                cmpsCons.Append(PrC.ColumnName)
                            ElseIf TypeOf (act) Is cCatalogFormularioElementoDiseno Then
                                Dim ED As cCatalogFormularioElementoDiseno = CType(act, cCatalogFormularioElementoDiseno)
                                cmps.Append("ED" & ED.Id & " [" & ED.Titulo & "]")
                            End If
                            ini = False
                        Next
                        sbCF.AppendLine("<p>" & cmps.ToString & "</p>")

                        sbCF.AppendLine("<p class='InfoCFTit'> --Consulta : </p>")
                        sbCF.AppendLine("<p>SELECT " & cmpsCons.ToString & "</p>")
                        sbCF.AppendLine("<p>FROM   " & fcf.FormularioParaDatos.TablaDatos & "</p>")

                        TxtSQLAccion = (actJSON.Serialize(fcf.TxtSQLCondicion).Replace("\n", "<br/>").Replace("\u0027", "'"))

                        sbCF.AppendLine("<p>" & TxtSQLAccion.Substring(1, TxtSQLAccion.Length - 2) & "</p>")

                    Else
                        sbCF.AppendLine("<p>No existe formulario de edicion y/o columnas</p>")
                    End If

                    ' The order text is written whether or not both forms exist.
                    sbCF.AppendLine("<p>" & fcf.TxtSQLOrden & "</p>")

                    ' The edit-action block appears only when that SQL text is not null.
                    If cUtilCadena.IsNotNull(fcf.TxtSQLAccionAlEditar) Then
                        sbCF.AppendLine("<p class='InfoCFTit'> --Acción al editar: </p>")

                        TxtSQLAccion = (actJSON.Serialize(fcf.TxtSQLAccionAlEditar).Replace("\n", "<br/>").Replace("\u0027", "'"))

                        sbCF.AppendLine("<p>" & TxtSQLAccion.Substring(1, TxtSQLAccion.Length - 2) & "</p>")
                    End If

                    ' InnerHtml is used so the built paragraphs render as markup, not as literal
                    ' text.
                    ElFC.InnerHtml = sbCF.ToString

                    ControlGen.Controls.Add(ElFC)
                    ' Long summaries scroll vertically inside the placeholder and do not widen it.
                    ControlGen.Style.Item("overflow-y") = "auto"
                    ControlGen.Style.Item("overflow-x") = "hidden"
                End If


            ' When the field has a parent, a nested placeholder for the parent is drawn into this
            ' container first. That placeholder repeats the same logic, so a chain of parents
            ' renders from this field upward.
            Case eTipoElemento.Selector

                Dim Control As New cMiDropD

                If Not Me.CampoFormulario.CampoPadre Is Nothing Then
                    Dim cam As New cControlCampoFalsoDiseno(Me.pPag, Me.CampoFormulario.CampoPadre, IdTab, Me.CampoContenedor)
                    cam.NombreControl = Me.NombreControl & " [padre]"
                    cam.MiControlFormularioContenedor = Me.MiControlFormularioContenedor
                    cam.AddControls_Generico(Me.Contenedor, SoloLectura, Posicionar, IncluirLabel)
                End If

                If Not Me.CampoFormulario.CampoPadre Is Nothing Then
                    ' This field's label sits between the parent's placeholder and this dropdown.
                    Contenedor.Controls.Add(Me.fAux_CrearLabel(Posicionar, TopBase, LeftBase))
                End If

                Contenedor.Controls.Add(Control)


                If Me.Usar_Height Then
                    Control.Style.Item("min-height") = Me.ControlHeight & "px"
                End If

                Control.ID = "DISCTRL_" & Me.NombreControl
                Control.Attributes("class") = " form-control PWTextBox " & IIf(Me.CampoFormulario.Obligatorio_, " PWTextBoxObligatorio ", "") & Clases
                Control.Style.Item("width") = "100%"
                Control.Style.Item("background-color") = "#FAFAFA"
                ' The dropdown is disabled and holds one item, the name of the field's type.
                Control.Disabled = True

                Control.Items.Add(CampoFormulario.Tipo().Nombre)



            ' A disabled checkbox with only the disabled marker and custom classes. It has no
            ' minimum height or background.
            Case eTipoElemento.Check
                Dim ControlG As New CheckBox

                Contenedor.Controls.Add(ControlG)

                ControlG.ID = "DISCTRL_" & Me.NombreControl
                ControlG.Attributes("class") = " PWCheckBoxDisabled " & Clases
                ControlG.Enabled = False
        End Select


    End Sub

    ''' <summary>
    ''' Also true for long-text fields even when UsarHeight is off, unlike Usar_Height.
    ''' </summary>
    Public ReadOnly Property Cambiar_Height() As Boolean
        Get
            Return (Me.CampoFormulario.UsarHeight OrElse Me.CampoFormulario.Tipo().TipoCampo = eTipoCampoformulario.fTextoLargo)
        End Get
    End Property

    ''' <summary>
    ''' Read by CreateControls to decide whether the text and dropdown placeholders get a minimum
    ''' height.
    ''' </summary>
    Public ReadOnly Property Usar_Height() As Boolean
        Get

            Return Me.CampoFormulario.UsarHeight
        End Get
    End Property

End Class
