Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' The control of a field of a form (the base of every cControlCampo* control). It holds the
''' field (CampoFormulario) and its value (DatoProceso), the form control that contains it, the
''' options it was last built with (read-only, positioned, with its label, offsets, visible), its
''' container in the page (Contenedor) and its label (L), and what its calculations link it to.
''' Each kind of control builds its inputs (CreateControls), shows the value (AsignarValor) and
''' takes it back (ModificarDatoProceso).
''' </summary>
Public Class cControlCampo

#Region "Enumeraciones"

    ''' <summary>
    ''' How the control is being built; the values match cControlElementoFormulario's.
    ''' </summary>
    Public Enum eModoCreacionControl
        Formulario_ProporcionesAbsolutas = 1
        Grid = 2
        Edicion_de_Reglas = 3
        Responsive = 4
    End Enum

    Public Enum eCampoFormularioModoInsercionNuevosRegistros
        Al_Pulsar_Botón = 0
        ConInsertRow = 1
    End Enum

    ''' <summary>
    ''' Load states of a form shown by a control, on cCatalogFormulario's scale.
    ''' </summary>
    Public Enum eEstadodeCargadeEstructura
        SinCargar = 0
        CargadoConEstructura = 1
    End Enum

    Public Enum eEstadoDeCarga
        SinCargar = 0
        Estructura = 1
        DatosIniciale = 2
    End Enum

    ''' <summary>
    ''' The Visible result of a calculation that hides a control.
    ''' </summary>
    Public Enum eVisibilidadResultadoCalculoEnControles
        NoVisible = 0
        Visible = 1
    End Enum

    Public Enum eVisibleEnTabla
        No_visible_en_tabla = 0
        Visible_en_tabla = 1
    End Enum

#End Region

#Region "Variables"

    Protected Friend pPag As Page
    Protected Friend pCampoFormulario As cCatalogProcesoCampo = Nothing
    Protected Friend pDatoProceso As Object = Nothing
    Protected Friend pCampoContenedor As cControlCampo = Nothing
    Protected Friend pControlFormularioContenedor As cControlFormulario = Nothing
    Protected Friend pSoloLectura As Boolean = False
    Protected Friend pVisible As Boolean = True
    Protected Friend pPosicionar As Boolean = True
    Protected Friend pIncluirLabel As Boolean = True
    Protected Friend pTopBase As Integer = 0
    Protected Friend pLeftBase As Integer = 0
    Protected Friend pModoCreacion As eModoCreacionControl = eModoCreacionControl.Formulario_ProporcionesAbsolutas
    Private pNombreControl As String = String.Empty
    Private pNombreCampoDatos As String = Nothing
    Private pContenedor As New HtmlGenericControl("div")
    Private pL As Label = Nothing
    Private pTocado As Boolean = False

    Public IdTab As String = String.Empty
    Public ForzarSiempreSoloLectura As Boolean = False
    Public NumeralRepeticion As Integer = 0
    Public MyResponsiveCell As HtmlControl = Nothing

    Private ReadOnly pControlCalculo_ModificoA As New Collection
    Private ReadOnly pControlCalculo_SoyModificadoPor As New Collection
    Private ReadOnly pControlCalculo_ModificoAElemDisOnclick As New Collection
    Private ReadOnly pControlCalculo_ModificoAElemDisOnLoad As New Collection

    Protected Const DEF_ANCHO_BOTON As Integer = 20
    Protected Const DEF_ALTO_CONTROL As Integer = 22
    Protected Const DEF_ANCHO_CONTROL As Integer = 150

#End Region

    Public Sub New(ByRef P As Page)
        pPag = P
    End Sub

#Region "Creación del control apropiado"

    ''' <summary>
    ''' The control that shows field aCampo, by its kind of data and the control its data type
    ''' names (CatalogTipoControl), ready to be added to a form: with its field, its container
    ''' field (aContenedor, for the forms shown inside a field), its tab and its name.
    ''' </summary>
    Public Shared Function ObtenerControlCampoApropiado(ByVal aCampo As cCatalogProcesoCampo, ByVal aPagina As Page, ByVal aContenedor As cControlCampoConFormularioModal, ByVal aIdTab As String, ByVal aCom As cComunArea) As cControlCampo
        If aCampo Is Nothing Then Return Nothing
        Dim T As cCatalogFormularioTipoDatos = aCampo.Tipo(False)
        Dim Control As String = If(T Is Nothing, String.Empty, T.CatalogTipoControl.ToUpperInvariant)
        Dim TipoCampo As eTipoCampoformulario = If(T Is Nothing, eTipoCampoformulario.TextoCorto, T.TipoCampo)
        Dim C As cControlCampo

        Select Case Control
            Case "EMPLEADO"
                C = New cControlCampoSelectorEmpleado(aPagina)
            Case "EMPLEADOAUTOCOMPLETE"
                C = New cControlCampoSelectorEmpleadoAutocomplete(aPagina)
            Case "CONTACTO"
                C = New cControlCampoSelectorContacto(aPagina)
            Case "PROYECTO"
                C = New cControlCampoSelectorProyecto(aPagina)
            Case "AVANZADO"
                C = New cControlCampoAvanzado(aPagina)
            Case "NIF"
                C = New cControlCampoNif(aPagina)
            Case "CIFNIF"
                C = New cControlCampoCifNif(aPagina)
            Case "CCC"
                C = New cControlCampoCCC(aPagina)
            Case "CCCCORTO"
                C = New cControlCampoCCCCorto(aPagina)
            Case "MAIL"
                C = New cControlCampoMail(aPagina)
            Case "AUTOCOMPLETE"
                C = New cControlCampoTextBox_Autocomplete(aPagina)
            Case "EMERGENTE"
                C = New cControlCampoTextBoxEmergente(aPagina)
            Case Else
                C = Nothing
        End Select

        If C Is Nothing Then
            Select Case TipoCampo
                Case eTipoCampoformulario.TextoCorto, eTipoCampoformulario.TextoLargo, eTipoCampoformulario.TELEFONO, eTipoCampoformulario.Password, eTipoCampoformulario.LINK
                    C = New cControlCampoTextBox(aPagina)
                Case eTipoCampoformulario.EMAIL
                    C = New cControlCampoMail(aPagina)
                Case eTipoCampoformulario.Num_Entero
                    If Control = "CULTURA" Then C = New cControlCampoNumeroEntero_CultureInfo(aPagina) Else C = New cControlCampoNumeroEntero(aPagina)
                Case eTipoCampoformulario.Num_Decimal, eTipoCampoformulario.Moneda
                    If Control = "CULTURA" Then C = New cControlCampoNumeroDecimal_CultureInfo(aPagina) Else C = New cControlCampoNumeroDecimal(aPagina)
                Case eTipoCampoformulario.Fecha
                    C = New cControlCampoFecha(aPagina)
                Case eTipoCampoformulario.FechaHora
                    If Control = "DD" Then C = New cControlCampoFechaHoraDD(aPagina) Else C = New cControlCampoFechaHora(aPagina)
                Case eTipoCampoformulario.IsFechaHora
                    C = New cControlCampoFechaHoraSegundos(aPagina)
                Case eTipoCampoformulario.Hora
                    If Control = "DD" Then C = New cControlCampoHoraDD(aPagina) Else C = New cControlCampoHora(aPagina)
                Case eTipoCampoformulario.Logico
                    C = New cControlCampoCheck(aPagina)
                Case eTipoCampoformulario.Combo_desplegable
                    Select Case Control
                        Case "HTML"
                            C = New cControlCampoComboHTML(aPagina)
                        Case "ABIERTO", "COMBOABIERTO"
                            C = New cControlCampoComboAbierto(aPagina)
                        Case "PADRECOMBO"
                            C = New cControlCampoComboPadreCombo(aPagina)
                        Case Else
                            C = New cControlCampoCombo_DropDownList(aPagina)
                    End Select
                Case eTipoCampoformulario.Combo_popup
                    C = New cControlCampoCombo_DropDownList(aPagina)
                Case eTipoCampoformulario.Listado, eTipoCampoformulario.Comprobacion_Lista
                    C = New cControlCampoLista(aPagina)
                Case eTipoCampoformulario.TEXTAREAHTML
                    C = New cControlCampoTextHTML(aPagina)
                Case eTipoCampoformulario.PDF
                    If Control = "VISOR" Then C = New cControlCampoImagen_PDF(aPagina) Else C = New cControlCampoSelectorArchivos(aPagina)
                Case eTipoCampoformulario.archivo
                    If Control = "IMAGEN" Then C = New cControlCampoImagen(aPagina) Else C = New cControlCampoSelectorArchivos(aPagina)
                Case eTipoCampoformulario.Campo_Formulario, eTipoCampoformulario.LD
                    Select Case Control
                        Case "EDITABLE"
                            C = New cControlCampoFormularioEditable(aPagina)
                        Case "KANBAN"
                            C = New cControlCampoFormularioKanban(aPagina)
                        Case "AGENDA"
                            C = New cControlCampoFormularioVistaAgenda(aPagina)
                        Case Else
                            C = New cControlCampoformulario(aPagina)
                    End Select
                Case eTipoCampoformulario.Diagrama
                    C = New cControlCampoDiagrama(aPagina)
                Case eTipoCampoformulario.DiagramaProceso
                    C = New cControlCampoDiagramaProceso(aPagina)
                Case eTipoCampoformulario.EditorCodigo
                    C = New cControlCampoEditorCodigo(aPagina)
                Case Else
                    C = New cControlCampoTextBox(aPagina)
            End Select
        End If

        C.CampoFormulario = aCampo
        C.pCampoContenedor = aContenedor
        C.IdTab = If(aIdTab, String.Empty)
        C.NombreControl = aCampo.Nombre
        Return C
    End Function

#End Region

#Region "Campo, dato y contenedores"

    Public Overridable Property CampoFormulario() As cCatalogProcesoCampo
        Get
            Return pCampoFormulario
        End Get
        Set(ByVal value As cCatalogProcesoCampo)
            pCampoFormulario = value
        End Set
    End Property

    ''' <summary>
    ''' The field's value holder (a cDatoProceso* of the field's kind).
    ''' </summary>
    Public Property DatoProceso() As Object
        Get
            Return pDatoProceso
        End Get
        Set(ByVal value As Object)
            pDatoProceso = value
        End Set
    End Property

    ''' <summary>
    ''' The field whose form contains this control (forms shown inside a field), or Nothing.
    ''' </summary>
    Public Overridable Property CampoContenedor() As cControlCampo
        Get
            Return pCampoContenedor
        End Get
        Set(ByVal value As cControlCampo)
            pCampoContenedor = value
        End Set
    End Property

    Public Overridable Property MiControlFormularioContenedor() As cControlFormulario
        Get
            Return pControlFormularioContenedor
        End Get
        Set(ByVal value As cControlFormulario)
            pControlFormularioContenedor = value
        End Set
    End Property

    ''' <summary>
    ''' The form the field belongs to: the one the containing form control shows, else the
    ''' field's.
    ''' </summary>
    Public Overridable ReadOnly Property MiFormulario() As cCatalogFormulario
        Get
            If pControlFormularioContenedor IsNot Nothing AndAlso pControlFormularioContenedor.Formulario IsNot Nothing Then Return pControlFormularioContenedor.Formulario
            If pCampoFormulario IsNot Nothing Then Return pCampoFormulario.MiFormulario
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property MiCom() As cComunArea
        Get
            If pControlFormularioContenedor IsNot Nothing AndAlso pControlFormularioContenedor.MiCom IsNot Nothing Then Return pControlFormularioContenedor.MiCom
            If pCampoFormulario IsNot Nothing Then Return pCampoFormulario.MiCom
            If pCampoContenedor IsNot Nothing Then Return pCampoContenedor.MiCom
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The text helpers the field controls use on values (IsNull, Str2JavascriptParametro).
    ''' </summary>
    Public ReadOnly Property pBaseDeDatos() As _Comunes.cUtilCadena
        Get
            Return New _Comunes.cUtilCadena
        End Get
    End Property

    ''' <summary>
    ''' The field's label (its title).
    ''' </summary>
    Public Overridable ReadOnly Property Titulo() As String
        Get
            If pCampoFormulario Is Nothing Then Return pNombreControl
            Return pCampoFormulario.Titulo
        End Get
    End Property

    ''' <summary>
    ''' The column the field's value goes to (the field's column unless set).
    ''' </summary>
    Public Property NombreCampoDatos() As String
        Get
            If pNombreCampoDatos IsNot Nothing Then Return pNombreCampoDatos
            If pCampoFormulario IsNot Nothing Then Return pCampoFormulario.ColumnName
            Return pNombreControl
        End Get
        Set(ByVal value As String)
            pNombreCampoDatos = value
        End Set
    End Property

    Public Overridable Property NombreControl() As String
        Get
            Return pNombreControl
        End Get
        Set(ByVal value As String)
            pNombreControl = value
        End Set
    End Property

    ''' <summary>
    ''' A name unique in the page for the control's elements: the form control's name, the
    ''' containing field's unique name and this control's name, joined by "__"; a field repeated
    ''' in the form adds its repetition.
    ''' </summary>
    Public Overridable ReadOnly Property NombreControlUnico() As String
        Get
            Dim R As String = String.Empty
            If pControlFormularioContenedor IsNot Nothing Then
                R &= pControlFormularioContenedor.NombreControl & "__"
            ElseIf pCampoContenedor IsNot Nothing AndAlso pCampoContenedor.NombreControlUnico <> String.Empty Then
                R &= pCampoContenedor.NombreControlUnico & "__"
            End If
            R &= pNombreControl.Replace(".", "_").Replace("-", "_").Replace(" ", "_")
            If NumeralRepeticion > 0 Then R &= "_R" & NumeralRepeticion.ToString
            Return R
        End Get
    End Property

    ''' <summary>
    ''' The prefix of the page's client ids (the naming containers' ids of the controls).
    ''' </summary>
    Public ReadOnly Property PrefijoControlAjax() As String
        Get
            If pControlFormularioContenedor Is Nothing Then Return String.Empty
            Dim Id As String = pControlFormularioContenedor.ClientID
            Dim i As Integer = Id.LastIndexOf("_"c)
            Return If(i < 0, String.Empty, Id.Substring(0, i + 1))
        End Get
    End Property

    ''' <summary>
    ''' The element that holds the control's inputs in the page.
    ''' </summary>
    Public ReadOnly Property Contenedor() As HtmlGenericControl
        Get
            Return pContenedor
        End Get
    End Property

    ''' <summary>
    ''' The field's label, once created (fAux_CrearLabel).
    ''' </summary>
    Public ReadOnly Property L() As Label
        Get
            If pL Is Nothing Then pL = New Label
            Return pL
        End Get
    End Property

    Public ReadOnly Property ModoRenderizacion() As cCatalogFormulario.eModoRenderizacion
        Get
            If MiFormulario Is Nothing Then Return cCatalogFormulario.eModoRenderizacion.normal
            Return MiFormulario.Modorenderizacion
        End Get
    End Property

    ''' <summary>
    ''' The columns of the grid the control takes in a responsive form (the field's).
    ''' </summary>
    Public ReadOnly Property Ncol() As cNcol
        Get
            If pCampoFormulario Is Nothing Then Return New cNcol(12)
            Return pCampoFormulario.Ncol
        End Get
    End Property

#End Region

#Region "Estado del control"

    Public Property Visible() As Boolean
        Get
            Return pVisible
        End Get
        Set(ByVal value As Boolean)
            CambiarModoVisible(value)
        End Set
    End Property

    ''' <summary>
    ''' The value can be edited: neither the control nor the field nor its tab are read-only.
    ''' </summary>
    Public Overridable ReadOnly Property Editable() As Boolean
        Get
            If pSoloLectura OrElse ForzarSiempreSoloLectura Then Return False
            If pCampoFormulario Is Nothing Then Return True
            If pCampoFormulario.Sololectura_ Then Return False
            If MiFormulario IsNot Nothing AndAlso MiFormulario.Formulario_Renderizado_En_Solo_Lectura Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Keeps the options the control was built with, so that it can be built again the same.
    ''' </summary>
    Public Sub GuardaUltimasOpciones(ByVal SoloLectura As Boolean, ByVal Posicionar As Boolean, ByVal IncluirLabel As Boolean, ByVal TopBase As Integer, ByVal LeftBase As Integer, ByVal EsVisible As Boolean)
        pSoloLectura = SoloLectura OrElse ForzarSiempreSoloLectura
        pPosicionar = Posicionar
        pIncluirLabel = IncluirLabel
        pTopBase = TopBase
        pLeftBase = LeftBase
        pVisible = EsVisible
    End Sub

    Public Overridable Sub CambiarModoVisible(ByVal value As Boolean)
        pVisible = value
        If pL IsNot Nothing Then
            If SoyObjetoDeCalculo_Asincrono Then
                pL.Style("display") = If(value, String.Empty, "none")
            Else
                pL.Visible = value
            End If
        End If
        If MyResponsiveCell IsNot Nothing Then MyResponsiveCell.Style("display") = If(value, String.Empty, "none")
    End Sub

    Public Overridable Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If ForzarSiempreSoloLectura AndAlso Not SLvalue Then Exit Sub
        pSoloLectura = SLvalue
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.Sololectura_ = SLvalue
    End Sub

    Public Overridable Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.SetObligatorio_ = OBlvalue
        fAux_CambiarModoObligatorioLabel(If(OBlvalue.HasValue, OBlvalue.Value, pCampoFormulario IsNot Nothing AndAlso pCampoFormulario.Obligatorio_))
    End Sub

    ''' <summary>
    ''' Marks the label as that of a required field or not.
    ''' </summary>
    Public Sub fAux_CambiarModoObligatorioLabel(ByVal aObligatorio As Boolean)
        If pL Is Nothing Then Exit Sub
        If aObligatorio Then
            pL.CssClass = _PWResources.cAppCSS.AddClass(pL.CssClass, " PWLabelObligatorio ")
        Else
            pL.CssClass = _PWResources.cAppCSS.RemoveClass(pL.CssClass, " PWLabelObligatorio ")
        End If
    End Sub

    ''' <summary>
    ''' Marks the field as in error (level NivelError) or not; with MarcarTab, its tab too.
    ''' </summary>
    Public Overridable Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        If pCampoFormulario IsNot Nothing Then
            pCampoFormulario.ConError.EsError = ConError
            pCampoFormulario.ConError.NivelDeError = If(ConError, NivelError, 0)
        End If
        If pL IsNot Nothing Then
            pL.CssClass = _PWResources.cAppCSS.RemoveClass(pL.CssClass, " PWTextError ")
            If ConError Then pL.CssClass = _PWResources.cAppCSS.AddClass(pL.CssClass, " PWTextError ")
        End If
        If MarcarTab AndAlso pControlFormularioContenedor IsNot Nothing Then pControlFormularioContenedor.MarcarCamposconError()
    End Sub

    ''' <summary>
    ''' The CSS class of an error of level aNivelError.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal NivelError As Object) As String
        Get
            Return _PWResources.cAppCSS.PWResourseCss(If(NivelError Is Nothing, 1, CInt(NivelError)))
        End Get
    End Property

    Public Function pArrConErrorClass(ByVal NivelError As Integer) As String
        Return Item(NivelError)
    End Function

    ''' <summary>
    ''' The CSS context of the control (the application's classes).
    ''' </summary>
    Public ReadOnly Property AppCSSContext() As _PWResources.cAppCSS
        Get
            Return New _PWResources.cAppCSS
        End Get
    End Property

    ''' <summary>
    ''' The application's resources (its CSS classes: PWResources.cAppCSS).
    ''' </summary>
    Public ReadOnly Property PWResources() As cRecursos
        Get
            Return New cRecursos
        End Get
    End Property

    ''' <summary>
    ''' The application's resources a control uses.
    ''' </summary>
    Public Class cRecursos
        Public ReadOnly Property cAppCSS As _PWResources.cAppCSS
            Get
                Return New _PWResources.cAppCSS
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The CSS class a calculation gives the field.
    ''' </summary>
    Public Overridable Sub CambiarCSSXCalculo(ByVal CssXcalculo As String)
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.CssXCalculo = CssXcalculo
    End Sub

    ''' <summary>
    ''' Marks the value as one the control could not read (aMensaje, a word key).
    ''' </summary>
    Public Sub pAuxErrorDeFormato(ByVal aMensaje As String)
        If pCampoFormulario IsNot Nothing Then
            pCampoFormulario.ConError.ConErrorFormatoTxt = aMensaje
            pCampoFormulario.ConError.Mensaje = If(MiCom Is Nothing, aMensaje, MiCom.GetWord(aMensaje))
        End If
        CambiarModoConError_(True, False, 1)
    End Sub

    Public Sub pAuxQuitarErrorDeFormato()
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.ConError.ConErrorFormatoTxt = String.Empty
        CambiarModoConError_(False, False, 1)
    End Sub

    ''' <summary>
    ''' The value is to be marked as changed: the form compares with other data and this
    ''' field's value differs from it.
    ''' </summary>
    Public Function SenialarCambios() As Boolean
        Try
            If pControlFormularioContenedor Is Nothing OrElse pControlFormularioContenedor.Datos2Compare Is Nothing OrElse pCampoFormulario Is Nothing Then Return False
            If Not pControlFormularioContenedor.Datos2Compare.Contains(pCampoFormulario.Nombre) Then Return False
            Dim Otro As String = If(pControlFormularioContenedor.Datos2Compare(pCampoFormulario.Nombre), String.Empty).ToString.Trim
            Dim Este As String = String.Empty
            If pDatoProceso IsNot Nothing AndAlso pDatoProceso.ObjValor IsNot Nothing Then Este = pDatoProceso.ObjValor.ToString.Trim
            Return Otro <> Este
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Cambios"

    Public Overridable ReadOnly Property Ref2HiddenControlTouch() As HiddenField
        Get
            If pControlFormularioContenedor IsNot Nothing Then Return pControlFormularioContenedor.Ref2HiddenControlTouch
            If pCampoContenedor IsNot Nothing Then Return pCampoContenedor.Ref2HiddenControlTouch
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The page is to warn before leaving with unsaved changes: the form has the touch field
    ''' and its property check_if_changed is not off.
    ''' </summary>
    Public ReadOnly Property ComprobarCambiosAntesDeSalir() As Boolean
        Get
            If MiFormulario IsNot Nothing AndAlso Not MiFormulario.PropiedadesAvanzadas.ItemValueBool("check_if_changed", True) Then Return False
            Dim H As HiddenField = Ref2HiddenControlTouch
            Return H IsNot Nothing AndAlso Not String.IsNullOrEmpty(H.ID)
        End Get
    End Property

    ''' <summary>
    ''' Adds to the inputs the script that marks the form as touched when they change.
    ''' </summary>
    Public Overridable Sub AniadirControlDeCambios()
    End Sub

    Public Overridable Sub Tocado()
        pTocado = True
        Dim H As HiddenField = Ref2HiddenControlTouch
        If H IsNot Nothing Then H.Value = "1"
        If pCampoContenedor IsNot Nothing Then pCampoContenedor.Tocado()
    End Sub

    Public Overridable Sub NoTocado()
        pTocado = False
    End Sub

    Public Overridable ReadOnly Property HaSidoTocado() As Boolean
        Get
            Return pTocado
        End Get
    End Property

    ''' <summary>
    ''' After the form was saved: the value shown is the one stored, with no error.
    ''' </summary>
    Public Sub AccionesDespuesDeGuardar()
        pTocado = False
        If pCampoFormulario IsNot Nothing AndAlso Not pCampoFormulario.ConError.EsError Then pAuxQuitarErrorDeFormato()
    End Sub

#End Region

#Region "Construcción"

    ''' <summary>
    ''' Builds the control's inputs (each kind of control its own).
    ''' </summary>
    Public Overridable Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
    End Sub

    ''' <summary>
    ''' Builds the control and adds its label and container to Ctrl.
    ''' </summary>
    Public Overridable Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            DimensionarControl()
            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, String.Empty))
            Ctrl.Controls.Add(Contenedor)
            If Not Posicionar Then fAux_SaltoLinea(Ctrl)
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then AddInfo2Exception(Me, ex, "cControlCampo.AddControls[" & NombreControl & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the control placed at its position in the form (the normal layout).
    ''' </summary>
    Public Sub AddControls_ParaProporcionesAbsolutas(ByVal Ctrl As Control, ByVal SoloLectura As Object, ByVal Posicionar As Boolean, ByVal IncluirLabel As Boolean, ByVal TopBase As Integer, ByVal LeftBase As Integer, ByVal EsVisible As Boolean)
        pModoCreacion = eModoCreacionControl.Formulario_ProporcionesAbsolutas
        AddControls_Generico(Ctrl, CBool(SoloLectura), Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        DimensionarControl_ProporcionesAbsolutas()
        If pCampoFormulario IsNot Nothing AndAlso String.IsNullOrEmpty(pCampoFormulario.AjaxJSInfoNombreControl) Then pCampoFormulario.AjaxJSInfoNombreControl = NombreControlUnico
    End Sub

    Public Overridable Sub AddControls_ParaResponsive(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal EsVisible As Boolean = True)
        pModoCreacion = eModoCreacionControl.Responsive
        AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, 0, 0, EsVisible)
        DimensionarControl_Responsive()
        If pCampoFormulario IsNot Nothing AndAlso String.IsNullOrEmpty(pCampoFormulario.AjaxJSInfoNombreControl) Then pCampoFormulario.AjaxJSInfoNombreControl = NombreControlUnico
    End Sub

    Public Overridable Sub AddControls_ParaGrid(ByRef Ctrl As Control, ByVal SoloLectura As Boolean)
        pModoCreacion = eModoCreacionControl.Grid
        AddControls_Generico(Ctrl, SoloLectura, False, False, 0, 0, True)
        DimensionarControl_ParaGrid()
    End Sub

    ''' <summary>
    ''' Builds the control for the editor of rules (a condition's value).
    ''' </summary>
    Public Overridable Sub AddControls_ParaReglas(ByRef Ctrl As Control, ByVal SoloLectura As Boolean)
        pModoCreacion = eModoCreacionControl.Edicion_de_Reglas
        AddControls_Generico(Ctrl, SoloLectura, False, False, 0, 0, True)
    End Sub

    ''' <summary>
    ''' Builds the control again with its last options (RecargarDatos shows the stored value).
    ''' </summary>
    Public Overridable Sub RefreshControls(ByVal RecargarDatos As Boolean)
        Try
            CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
            DimensionarControl()
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then AddInfo2Exception(Me, ex, "cControlCampo.RefreshControls[" & NombreControl & "]")
        End Try
    End Sub

    Protected Overridable Sub pAuxAddControl(ByVal Contenedor As Control, ByVal Control As Control)
        If Contenedor Is Nothing OrElse Control Is Nothing Then Exit Sub
        ' By parent rather than Controls.Contains, which under Mono still finds a control after
        ' the collection was cleared.
        If Control.Parent IsNot Contenedor Then Contenedor.Controls.Add(Control)
    End Sub

    ''' <summary>
    ''' The field's label: its title (and aTextoAdicional), marked when the field is required,
    ''' with its help as tooltip, placed at the label's position when aPosicionar.
    ''' </summary>
    Public Overridable Function fAux_CrearLabel(ByVal Posicionar As Boolean, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True, Optional ByVal TextoAdicional As String = "") As Label
        pL = New Label
        pL.ID = "LBL_" & NombreControlUnico
        pL.Text = Titulo & TextoAdicional
        pL.CssClass = " PWLabel control-label "
        If pCampoFormulario IsNot Nothing AndAlso pCampoFormulario.Obligatorio_ Then pL.CssClass &= " PWLabelObligatorio "
        If pCampoFormulario IsNot Nothing AndAlso pCampoFormulario.ConError.EsError Then pL.CssClass &= " PWTextError "
        If Posicionar Then
            pL.Style("position") = "absolute"
            pL.Style("left") = (LabelLeft + LeftBase).ToString & "px"
            pL.Style("top") = (LabelTop + TopBase).ToString & "px"
            pL.Style("white-space") = "nowrap"
        End If
        If pCampoFormulario IsNot Nothing AndAlso Not cUtilCadena.IsNull(pCampoFormulario.Ayuda) AndAlso MiCom IsNot Nothing Then
            pL.ToolTip = MiCom.GetWord(pCampoFormulario.Ayuda)
        End If
        If Not EsVisible Then
            If SoyObjetoDeCalculo_Asincrono Then pL.Style("display") = "none" Else pL.Visible = False
        End If
        Return pL
    End Function

    ''' <summary>
    ''' A line break after the control, for layouts where fields follow one another.
    ''' </summary>
    Public Sub fAux_SaltoLinea(ByVal Ctrl As Control)
        If Ctrl Is Nothing Then Exit Sub
        Ctrl.Controls.Add(cUtilMisc.fAux_SaltoLinea())
    End Sub

    ''' <summary>
    ''' The CSS classes of an input: required, in error, read-only, changed.
    ''' </summary>
    Public Function fAux_CSS(ByVal aObligatorio As Boolean, ByVal aConError As Object, ByVal aSoloLectura As Boolean, ByVal aCambiado As Boolean) As String
        Return _PWResources.cAppCSS.UtilTextbox(aObligatorio, aConError, aSoloLectura, aCambiado)
    End Function

    ''' <summary>
    ''' Adds the field's placeholder (property placeholder) to input T.
    ''' </summary>
    Protected Overridable Sub AddPlaceHolder(ByVal T As Control)
        If pCampoFormulario Is Nothing OrElse T Is Nothing Then Exit Sub
        Dim PH As String = pCampoFormulario.PropiedadesAvanzadas.ItemValueSTR("placeholder", String.Empty)
        If cUtilCadena.IsNull(PH) Then Exit Sub
        If MiCom IsNot Nothing Then PH = MiCom.GetWord(PH)
        If TypeOf T Is WebControl Then
            CType(T, WebControl).Attributes("placeholder") = PH
        ElseIf TypeOf T Is HtmlControl Then
            CType(T, HtmlControl).Attributes("placeholder") = PH
        End If
    End Sub

    ''' <summary>
    ''' Makes Enter move to the next input (option CONFIG_TABULAR_CON_ENTER); each control adds it
    ''' to its inputs.
    ''' </summary>
    Protected Overridable Sub TabularconEnter()
    End Sub

    Public ReadOnly Property TABULAR_CON_ENTER_HABILITADO() As Boolean
        Get
            Return MiCom IsNot Nothing AndAlso MiCom.Habilitado("CONFIG_TABULAR_CON_ENTER")
        End Get
    End Property

    ''' <summary>
    ''' A cell with the field's value, for tables of records.
    ''' </summary>
    Public Overridable Function TableCellCampoForm() As TableCell
        Dim TC As New TableCell
        TC.CssClass = " PWTableCell "
        Dim Texto As String = String.Empty
        If pDatoProceso IsNot Nothing AndAlso pDatoProceso.ObjValor IsNot Nothing Then Texto = pDatoProceso.ObjValor.ToString
        TC.Text = HttpUtility.HtmlEncode(Texto)
        Return TC
    End Function

    Protected Overridable Function p_Es_Excepcion_X_ViewState(ByVal Ex As Exception) As Boolean
        If TypeOf Ex Is HttpException Then Return DirectCast(Ex, HttpException).ErrorCode = &H80004005
        Return False
    End Function

    Protected Friend Overridable Function GetPhysycalPath() As String
        Return cUtilMisc.GetPhysycalTmpPath(MiCom, pPag.Request.PhysicalApplicationPath)
    End Function

    Protected Overridable Sub MiAlert(ByVal Texto As String, Optional ByVal Tipo As cApunteGen.eTiposDeAlert = cApunteGen.eTiposDeAlert.Information)
        cUtilMisc.sMensajeAlert(Texto, String.Empty, Tipo, pPag, "MyBody")
    End Sub

#End Region

#Region "Dimensiones"

    Public ReadOnly Property Ancho_Boton() As Double
        Get
            If MiCom Is Nothing Then Return DEF_ANCHO_BOTON
            Return MiCom.Get_ConfigValue2DoubleValue("CONFIG_SIZECONVERSION_ANCHOBOTON", DEF_ANCHO_BOTON)
        End Get
    End Property

    ''' <summary>
    ''' Extra width the buttons beside an input take (borders and margins).
    ''' </summary>
    Public ReadOnly Property ANCHO_ADICIONAL_PARA_BOTONES() As Integer
        Get
            If MiCom Is Nothing Then Return 4
            Return CInt(MiCom.Get_ConfigValue2DoubleValue("CONFIG_SIZECONVERSION_ANCHOADICIONALBOTONES", 4))
        End Get
    End Property

    ''' <summary>
    ''' Extra width old Explorers need for an input.
    ''' </summary>
    Public ReadOnly Property ANCHO_ADICIONAL_PARA_EXPLORER_() As Integer
        Get
            If pPag IsNot Nothing AndAlso cUtilMisc.EsExplorer9_O__Menor(pPag) Then Return 4
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Width of the icon beside a date or time input.
    ''' </summary>
    Public ReadOnly Property AnchoIcono() As Integer
        Get
            Return CInt(Ancho_Boton)
        End Get
    End Property

    ''' <summary>
    ''' The class of a time input in error, by level.
    ''' </summary>
    Public Function AnchoHora_CssStyle_Error(ByVal NivelError As Integer) As String
        Return Item(NivelError)
    End Function

    ''' <summary>
    ''' The CSS width of a date input: the control's width, less its button when editable.
    ''' </summary>
    Public Function AnchoInputFecha_CssStyle_Width(ByVal aEditable As Boolean) As String
        If MiFormulario IsNot Nothing AndAlso MiFormulario.PA_Responsive Then Return If(aEditable, "calc(100% - " & AnchoIcono.ToString & "px)", "100%")
        Return (CInt(ControlWidth) - If(aEditable, AnchoIcono, 0)).ToString & "px"
    End Function

    Public ReadOnly Property ControlTop() As Integer
        Get
            If pCampoFormulario Is Nothing Then Return 0
            Return ConvertDim.Alto2Px(pCampoFormulario.Top, MiCom)
        End Get
    End Property

    Public ReadOnly Property ControlLeft() As Integer
        Get
            If pCampoFormulario Is Nothing Then Return 0
            Return ConvertDim.Ancho2Px(pCampoFormulario.Left, MiCom)
        End Get
    End Property

    Public ReadOnly Property ControlWidth() As Decimal
        Get
            If pCampoFormulario Is Nothing OrElse pCampoFormulario.Width <= 0 Then Return DEF_ANCHO_CONTROL
            Return ConvertDim.Ancho2Px(pCampoFormulario.Width, MiCom)
        End Get
    End Property

    Public ReadOnly Property ControlHeight() As Decimal
        Get
            If pCampoFormulario Is Nothing OrElse CInt(Val(pCampoFormulario.Height)) <= 0 Then Return DEF_ALTO_CONTROL
            Return ConvertDim.Alto2Px(pCampoFormulario.Height, MiCom)
        End Get
    End Property

    Public ReadOnly Property fControlTop() As Integer
        Get
            Return ControlTop
        End Get
    End Property

    Public ReadOnly Property fControlLeft() As Integer
        Get
            Return ControlLeft
        End Get
    End Property

    Public ReadOnly Property fControlWidth() As Integer
        Get
            Return CInt(ControlWidth)
        End Get
    End Property

    Public ReadOnly Property fControlHeight() As Integer
        Get
            Return CInt(ControlHeight)
        End Get
    End Property

    ''' <summary>
    ''' Position of the label: where the catalog places it (ylabel; by default above the control).
    ''' </summary>
    Public Overridable ReadOnly Property LabelTop() As Integer
        Get
            If pCampoFormulario Is Nothing Then Return 0
            Return Math.Max(0, ConvertDim.Alto2Px(pCampoFormulario.YLabel, MiCom))
        End Get
    End Property

    Public ReadOnly Property LabelLeft() As Integer
        Get
            Return ControlLeft
        End Get
    End Property

    Public ReadOnly Property LabelWidth() As Integer
        Get
            Dim Texto As String = If(Titulo, String.Empty)
            Return CInt(Texto.Length * If(MiCom Is Nothing, 8.5, MiCom.Get_ConfigValue2DoubleValue("CONFIG_SIZECONVERSION_ESTIMARTEXTO", 8.5)))
        End Get
    End Property

    ''' <summary>
    ''' The lowest and rightmost points the control reaches in the form.
    ''' </summary>
    Public ReadOnly Property MaxTop() As Integer
        Get
            Return ControlTop + CInt(ControlHeight)
        End Get
    End Property

    Public Overridable ReadOnly Property MaxLeft() As Integer
        Get
            Return Math.Max(ControlLeft + CInt(ControlWidth), LabelLeft + LabelWidth)
        End Get
    End Property

    Public Overridable Sub DimensionarControl()
        If MiFormulario IsNot Nothing AndAlso MiFormulario.PA_Responsive Then
            DimensionarControl_Responsive()
        ElseIf pModoCreacion = eModoCreacionControl.Grid Then
            DimensionarControl_ParaGrid()
        Else
            DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub

    Public Overridable Sub DimensionarControl_Responsive()
        pDimensionarControl_Responsive_AUX(Contenedor)
    End Sub

    Public Overridable Sub DimensionarControl_ProporcionesAbsolutas()
    End Sub

    Public Overridable Sub DimensionarControl_ParaGrid()
    End Sub

    ''' <summary>
    ''' Makes an element take the whole width of its cell (the responsive grid sizes the cell).
    ''' </summary>
    Public Sub pDimensionarControl_Responsive_AUX(ByVal aElemento As HtmlGenericControl)
        If aElemento Is Nothing Then Exit Sub
        aElemento.Style("min-width") = String.Empty
        aElemento.Style("width") = "100%"
    End Sub

    ''' <summary>
    ''' Marks the tab of the field as holding a required field (responsive forms).
    ''' </summary>
    Public Sub setMiTabObligatorio(ByVal aObligatorio As Boolean)
        If Not aObligatorio OrElse pControlFormularioContenedor Is Nothing OrElse String.IsNullOrEmpty(IdTab) Then Exit Sub
        If Not pControlFormularioContenedor.pControlesDeLosTabs.Contains(IdTab) Then Exit Sub
        Dim L As Object = pControlFormularioContenedor.pControlesDeLosTabs(IdTab)
        If TypeOf L Is ArrayList Then
            For Each C As Object In CType(L, ArrayList)
                If TypeOf C Is HtmlControl Then
                    Dim H As HtmlControl = CType(C, HtmlControl)
                    H.Attributes("class") = _PWResources.cAppCSS.AddClass(H.Attributes("class"), " PWTabObligatorio ")
                End If
            Next
        End If
    End Sub

#End Region

#Region "Datos"

    ''' <summary>
    ''' The control is empty (no value); each kind of control knows its own.
    ''' </summary>
    Public Overridable ReadOnly Property Vacio() As Boolean
        Get
            If pDatoProceso Is Nothing Then Return True
            Dim V As Object = pDatoProceso.ObjValor
            Return V Is Nothing OrElse IsDBNull(V) OrElse V.ToString = String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shows the field's value in the control's inputs (each kind of control its own).
    ''' </summary>
    Public Overridable Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Takes the value from the control's inputs into the field's value holder; False, with the
    ''' reason in Mensaje, when it is not a valid value.
    ''' </summary>
    Public Overridable Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The value of the data the form compares with, as text (empty unless changes are marked).
    ''' </summary>
    Public Overridable Function Dato2Compare2String() As String
        If Not SenialarCambios() Then Return String.Empty
        Return If(pControlFormularioContenedor.Datos2Compare(pCampoFormulario.Nombre), String.Empty).ToString
    End Function

    Protected Overridable ReadOnly Property CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO() As String
        Get
            Return cUtilCaracteresEspeciales.CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO
        End Get
    End Property

    ''' <summary>
    ''' Whether text cadena holds none of the forbidden characters (the field's property
    ''' blacklist, else option SEGURIDAD_CARACTERES_PROHIBIDOS when it is on), leaving aside those
    ''' of ExcepcionesPorTipoDeCampo; the message says which it holds.
    ''' </summary>
    Protected Overridable Function ValidarCaracteresProhibidos(ByVal cadena As String, ByRef Mensaje_CaracteresProhibidos As String, ByVal ExcepcionesPorTipoDeCampo As String) As Boolean
        If cUtilCadena.IsNull(cadena) OrElse MiCom Is Nothing Then Return True
        Dim Lista As String = String.Empty
        If pCampoFormulario IsNot Nothing Then Lista = pCampoFormulario.PropiedadesAvanzadas.ItemValueSTR("blacklist", String.Empty)
        If cUtilCadena.IsNull(Lista) AndAlso MiCom.Habilitado("SEGURIDAD_CARACTERES_PROHIBIDOS") Then Lista = MiCom.Get_ConfigValue2String("SEGURIDAD_CARACTERES_PROHIBIDOS")
        Lista = cUtilCaracteresEspeciales.ListaFinalDeCaracteresProhibidos(Lista)
        If cUtilCadena.IsNull(Lista) Then Return True
        Dim Encontrados As New Text.StringBuilder
        For Each C As Char In cadena
            If If(ExcepcionesPorTipoDeCampo, String.Empty).IndexOf(C) >= 0 Then Continue For
            If Lista.IndexOf(C) >= 0 AndAlso Encontrados.ToString.IndexOf(C) < 0 Then Encontrados.Append(C)
        Next
        If Encontrados.Length = 0 Then Return True
        Mensaje_CaracteresProhibidos &= Titulo & ": " & MiCom.GetWord("¬caracteres no permitidos") & " [" & Encontrados.ToString & "]" & vbCrLf
        pAuxErrorDeFormato("¬caracteres no permitidos")
        Return False
    End Function

    Protected Function ValidarCaracteresProhibidos(ByVal cadena As String, ByRef Mensaje_CaracteresProhibidos As String) As Boolean
        Return ValidarCaracteresProhibidos(cadena, Mensaje_CaracteresProhibidos, CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO)
    End Function

#End Region

#Region "Cálculos"

    ''' <summary>
    ''' The controls of the fields whose calculation reads this field, of those this field's
    ''' calculation reads, and of the design elements that read it, linked by the form control.
    ''' </summary>
    Public ReadOnly Property ControlCalculo_ModificoA() As Collection
        Get
            Return pControlCalculo_ModificoA
        End Get
    End Property

    Public ReadOnly Property ControlCalculo_SoyModificadoPor() As Collection
        Get
            Return pControlCalculo_SoyModificadoPor
        End Get
    End Property

    Public ReadOnly Property ControlCalculo_ModificoAElemDisOnclick() As Collection
        Get
            Return pControlCalculo_ModificoAElemDisOnclick
        End Get
    End Property

    Public ReadOnly Property ControlCalculo_ModificoAElemDisOnLoad() As Collection
        Get
            Return pControlCalculo_ModificoAElemDisOnLoad
        End Get
    End Property

    ''' <summary>
    ''' The field's value is recalculated from the browser, so its elements must stay in the page
    ''' even when hidden.
    ''' </summary>
    Public Overridable ReadOnly Property SoyObjetoDeCalculo_Asincrono() As Boolean
        Get
            If MiCom Is Nothing OrElse pPag Is Nothing OrElse pCampoFormulario Is Nothing Then Return False
            If Not cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) Then Return False
            Return pCampoFormulario.Calculo IsNot Nothing OrElse pCampoFormulario.Calculo_SoyModificadoPor.Cast(Of Object).Any()
        End Get
    End Property

    ''' <summary>
    ''' The script a change of the input runs to calculate, from the browser, the fields that
    ''' read it.
    ''' </summary>
    Public Overridable Function onchanche_jsCode_DispararCalculoAsincrono_() As String
        If pControlFormularioContenedor Is Nothing OrElse pCampoFormulario Is Nothing Then Return String.Empty
        Return " calculoAsincrono(" & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & ",GetForm" & pControlFormularioContenedor.NombreControl & "," & cUtilCadena.Str2JavascriptParametro(pCampoFormulario.Nombre, "'") & "); "
    End Function

    ''' <summary>
    ''' The script a click on row aIdRegistro of the control runs to calculate from the browser.
    ''' </summary>
    Public Function get_onclick_jsCode_DisparaCalculoAsincrono(ByVal aIdRegistro As String) As String
        If pControlFormularioContenedor Is Nothing OrElse pCampoFormulario Is Nothing Then Return String.Empty
        Return " CampoFormOnClickAsincrono(" & cUtilCadena.Str2JavascriptParametro(pCampoFormulario.Nombre, "'") & "," & cUtilCadena.Str2JavascriptParametro(aIdRegistro, "'") & ",GetForm" & pControlFormularioContenedor.NombreControl & "," & cUtilCadena.Str2JavascriptParametro(NombreControlUnico, "'") & "); "
    End Function

    ''' <summary>
    ''' The script fragment that adds the control's value to the form the page sends for a
    ''' calculation (each kind of control reads its own inputs).
    ''' </summary>
    Public Overridable Function ControlCalculo_JsParaAjax() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Handler of the inputs that recalculate the form on the server when they change.
    ''' </summary>
    Public Overridable Sub EjecutaCalculo_Event(ByVal Sender As Object, ByVal E As EventArgs)
        EjecutaCalculo_()
    End Sub

    Public Function EjecutaCalculo_() As Boolean
        Return EjecutaCalculo_(New Collection, New Collection, New Collection)
    End Function

    ''' <summary>
    ''' Takes this control's value and runs the calculations of the fields that read it (and in
    ''' turn of those that read them: ControlAntiBucles keeps each to one run), applying each
    ''' result to its control; then refreshes the design elements that read the changed fields.
    ''' </summary>
    Public Overridable Function EjecutaCalculo_(ByRef ControlAntiBucles As Collection, ByRef ControlDeElementosActualizados As Collection, ByRef ControlesARefrescarAlfinalizarLASecuenciaRecursiva As Collection) As Boolean
        Try
            If ControlAntiBucles Is Nothing Then ControlAntiBucles = New Collection
            If ControlDeElementosActualizados Is Nothing Then ControlDeElementosActualizados = New Collection
            If ControlesARefrescarAlfinalizarLASecuenciaRecursiva Is Nothing Then ControlesARefrescarAlfinalizarLASecuenciaRecursiva = New Collection
            Dim Raiz As Boolean = ControlAntiBucles.Count = 0
            If Not ControlAntiBucles.Contains(NombreControlUnico) Then ControlAntiBucles.Add(NombreControlUnico, NombreControlUnico)
            Dim Mensaje As String = String.Empty
            ModificarDatoProceso(Mensaje)

            For Each Destino As cControlCampo In pControlCalculo_ModificoA
                If ControlAntiBucles.Contains(Destino.NombreControlUnico) Then Continue For
                ControlAntiBucles.Add(Destino.NombreControlUnico, Destino.NombreControlUnico)
                Destino.AplicarCalculo()
                Destino.EjecutaCalculo_(ControlAntiBucles, ControlDeElementosActualizados, ControlesARefrescarAlfinalizarLASecuenciaRecursiva)
            Next
            For Each E As Object In pControlCalculo_ModificoAElemDisOnLoad
                Dim Clave As String = E.NombreControlUnico
                If Not ControlDeElementosActualizados.Contains(Clave) Then
                    ControlDeElementosActualizados.Add(E, Clave)
                    If Not ControlesARefrescarAlfinalizarLASecuenciaRecursiva.Contains(Clave) Then ControlesARefrescarAlfinalizarLASecuenciaRecursiva.Add(E, Clave)
                End If
            Next
            If Raiz Then
                For Each E As Object In ControlesARefrescarAlfinalizarLASecuenciaRecursiva
                    E.ActualizarCampoXCalculo()
                Next
            End If
            Return True
        Catch ex As Exception
            LogExcepcionYAlert(Me, ex, MiCom, "EjecutaCalculo_[" & NombreControl & "]", pPag, "MyBody")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the field's calculation and applies its result to this control: its value,
    ''' visibility, read-only, required and CSS class.
    ''' </summary>
    Protected Sub AplicarCalculo()
        If pCampoFormulario Is Nothing OrElse pCampoFormulario.Calculo Is Nothing Then Exit Sub
        Dim Mensaje As String = String.Empty
        Dim Proceso As cCatalogProceso = Nothing
        If TypeOf MiFormulario Is cCatalogFormulario_Proceso Then Proceso = CType(CObj(MiFormulario), cCatalogFormulario_Proceso).MiCatalogProceso
        Dim R As cCalculoResultado = TryCast(pCampoFormulario.Calculo.ResultadoCalculo(Nothing, Proceso, MiFormulario, Mensaje, CDebugItem.eTipoCodigo.Calculo, pCampoFormulario.TrazaParaDebug & " [ Calculo ]"), cCalculoResultado)
        If Not cUtilCadena.IsNull(Mensaje) Then MiAlert(Mensaje, cApunteGen.eTiposDeAlert.Warning)
        If R Is Nothing Then Exit Sub
        If R.Visible >= 0 Then CambiarModoVisible(R.Visible <> 0)
        If R.ModificarCampo AndAlso pDatoProceso IsNot Nothing Then
            pDatoProceso.ObjValor = R.Resultado
            If TypeOf pCampoFormulario Is cCatalogProcesoCampo_Combo Then RefreshControls(False)
            AsignarValor(String.Empty)
        End If
        If R.Escritura >= 0 Then CambiarModoSoloLectura(R.Escritura = 0)
        If R.Obligatorio >= 0 Then CambiarModoObligatorio(R.Obligatorio <> 0)
        If Not cUtilCadena.IsNull(R.CssClass) Then CambiarCSSXCalculo(R.CssClass)
    End Sub

#End Region

End Class
