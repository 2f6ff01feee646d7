' Creates and describes the control behind a form design element, such as a line, label, image,
' iframe, embedded app, HTML block, subform or report. The shared factory picks the concrete
' subclass from the element's type and attaches it to its containing field and tab. The instance
' wraps a cCatalogFormularioElementoDiseno held in pElementoDiseno, from which its size, position,
' column layout, CSS class and unique control name are derived. It also evaluates the element's
' calculations: the on-load calculation decides visibility, and the on-hover calculation produces
' HTML and its dimensions. Small JavaScript snippets refer to the containing form's generated
' GetForm function by the element's Id.
Imports _Comunes
Imports _Apunte

Partial Public Class cControlElementoDiseno
    Inherits cControlElementoFormulario
    'mira el tipo de elemento y te lo devuelve

    Public Shared Function ObtenerElementodisenoApropiado(ByRef aElementoDiseno As cCatalogFormularioElementoDiseno, _
                                                          ByRef P As System.Web.UI.Page, _
                                                          ByRef CampoContenedor As cControlCampo, ByVal aIdTab As String) As cControlElementoDiseno
        ' Returns Nothing when the element is Nothing or its type matches none of the cases.
        ' Reports get their control from cControlElementoReport's own chooser rather than a
        ' constructor.
        Dim ResulET As cControlElementoDiseno = Nothing
        If aElementoDiseno Is Nothing Then
            ResulET = Nothing
            Exit Function
        End If

        Select Case aElementoDiseno.TipoElementoDiseno
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDLinea
                ResulET = New cControlElementoLinea(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDLabel
                ResulET = New cControlElementoLabel(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDImage
                ResulET = New cControlElementoImagen(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDIframe
                ResulET = New cControlElementoIframe(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDEmbedApp
                ResulET = New cControlElementoEmbedApp(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDHtml
                ResulET = New cControlElementoHtml(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TipoeFDSubform
                ResulET = New cControlElementoSubformulario(P)
            Case cCatalogFormularioElementoDiseno.eTipoElementoDiseno.TiposeFDReport
                ResulET = cControlElementoReport.getApropiatecControlElementoReport(P, aElementoDiseno.MiCom)
        End Select
        ' Container field and tab are set only on an actual result, after construction, so every
        ' subclass receives them the same way.
        If Not ResulET Is Nothing Then
            ResulET.CampoContenedor = CampoContenedor
            ResulET.IdTab = aIdTab
        End If
        Return ResulET
    End Function


    Protected pElementoDiseno As cCatalogFormularioElementoDiseno = Nothing
    Public Overrides ReadOnly Property __Nombre As String
        Get
            If ElementoDiseno Is Nothing Then
                Return String.Empty
            End If
            ' Formats as "ED [Id] Title", so an element with Id 12 titled "Total" gives "ED [12]
            ' Total".
            Return "ED [" & ElementoDiseno.Id & "] " & ElementoDiseno.Titulo
        End Get
    End Property
    Public Overrides ReadOnly Property __NombreFormularioContenedor As String
        Get
            If MiFormulario Is Nothing Then
                Return String.Empty
            End If
            Return MiFormulario.__Nombre
        End Get
    End Property


    Public Overrides ReadOnly Property NombreControlUnico() As String
        Get
            If pElementoDiseno Is Nothing Then Return String.Empty
            ' Appends the element name, an underscore and, when a tab is set, "_TAB_" plus the tab
            ' id. Name "lbl1" with tab "3" adds "lbl1__TAB_3", and with no tab adds "lbl1_".
            Return MyBase.NombreControlUnico & pElementoDiseno.Nombre & "_" & IIf(IdTab = "" Or IdTab Is Nothing, "", "_TAB_" & IdTab)
        End Get
    End Property

    Public Overridable Property ElementoDiseno() As cCatalogFormularioElementoDiseno
        Get
            Return pElementoDiseno
        End Get
        Set(ByVal value As cCatalogFormularioElementoDiseno)
            pElementoDiseno = value
        End Set
    End Property

    ''' <summary>
    ''' In formulario render mode the stored width is returned as is. Every other mode converts it
    ''' to pixels. Without an element the Nothing return becomes 0.
    ''' </summary>
    Public Overrides ReadOnly Property ControlWidth() As Integer
        Get
            If pElementoDiseno Is Nothing Then Return Nothing

            Select Case Me.ModoRenderizacion
                Case cCatalogFormulario.eModoRenderizacion.formulario
                    Return pElementoDiseno.Width
                Case Else
                    Return _Apunte.ConvertDim.Ancho2Px(pElementoDiseno.Width, Me.MiCom)
            End Select

        End Get

    End Property

    Public Overrides ReadOnly Property ControlHeight() As Integer
        Get
            If pElementoDiseno Is Nothing Then Return Nothing

            Select Case Me.ModoRenderizacion
                Case cCatalogFormulario.eModoRenderizacion.formulario
                    Return pElementoDiseno.Height
                Case Else
                    Return _Apunte.ConvertDim.Alto2Px(pElementoDiseno.Height, Me.MiCom)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Top and left are always converted to pixels, whatever the render mode.
    ''' </summary>
    Public Overrides ReadOnly Property ControlTop() As Integer
        Get
            If pElementoDiseno Is Nothing Then Return Nothing
            Return _Apunte.ConvertDim.Alto2Px(Me.pElementoDiseno.Top, Me.MiCom)

        End Get
    End Property
    Public Overrides ReadOnly Property ControlLeft() As Integer
        Get
            If pElementoDiseno Is Nothing Then Return Nothing
            Return _Apunte.ConvertDim.Ancho2Px(Me.pElementoDiseno.Left, Me.MiCom)
        End Get
    End Property


    ''' <summary>
    ''' Bottom edge of the control: a top of 10 px and a height of 20 give 30.
    ''' </summary>
    Public Overrides ReadOnly Property MaxTop() As Integer
        Get
            Return Me.ControlTop + Me.ControlHeight
        End Get
    End Property
    Public Overrides ReadOnly Property MaxLeft() As Integer
        Get

            Return Me.ControlLeft + Me.ControlWidth
        End Get
    End Property
    ''' <summary>
    ''' Without an element the layout falls back to four columns.
    ''' </summary>
    Public Overrides ReadOnly Property Ncol() As cNcol
        Get
            If pElementoDiseno Is Nothing Then
                Return New cNcol(4)
            End If
            Return pElementoDiseno.NCol

        End Get

    End Property

    ''' <summary>
    ''' Without an element the control is treated as starting a new line.
    ''' </summary>
    Public Overrides ReadOnly Property primeroenlinea() As Boolean
        Get
            If pElementoDiseno Is Nothing Then
                Return True
            End If
            Return pElementoDiseno.PrimeroenLinea
        End Get

    End Property

    'La comprobacion de si un campo es modificado por un calculo se realiza en otro sitio
    'Normalmente se indica en el TAB

    Public ControlCalculo_SoyModificadoOnLoadPor As New Collection()
    Public ControlCalculo_SoyModificadoOnClickPor As New Collection()


    ''' <summary>
    ''' Overridable hook. The base version performs no update and reports success.
    ''' </summary>
    Public Overridable Function ActualizarCampoXCalculo() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Yields classes like " PWElementoFormularioD 2", using the element type's numeric enum value.
    ''' It needs pElementoDiseno to be set.
    ''' </summary>
    Protected Overrides ReadOnly Property CSSContenedor() As String
        Get
            Return " PWElementoFormularioD " & CInt(pElementoDiseno.TipoElementoDiseno).ToString

        End Get
    End Property

    ''' <summary>
    ''' Emits a script line that stores into "bloque" the result of the container's GetForm function
    ''' called with the quoted element Id.
    ''' </summary>
    Protected ReadOnly Property GetFormFunction() As String
        Get
            Return "var bloque = GetForm" & Me.MiControlFormularioContenedor.NombreControl & "('" & pElementoDiseno.Id & "'); "
        End Get
    End Property

    Public Overridable ReadOnly Property onclick_jsCode_DisparaCalculoAsincrono() As String



        Get
            ' Here the Id goes unquoted and GetForm is passed as a function reference, not called.
            Return " labelOnClickAsincrono(" & pElementoDiseno.Id & "," & _
                   "GetForm" & Me.MiControlFormularioContenedor.NombreControl & "); "
        End Get
    End Property

    ''' <summary>
    ''' Decides visibility from the on-load calculation. No calculation, blank calculation text or a
    ''' null result all mean visible. A nonzero Visible result means visible. Any exception hides
    ''' the element.
    ''' </summary>
    Protected Function Calculo2EsVisible() As Boolean
        Try
            Dim ResulET As Boolean = True

            Dim MiCalculo As cCalculo_ElementoDiseno = pElementoDiseno.Calculo_Onload
            If MiCalculo Is Nothing Then
                Return True
            End If
            If MiCalculo.StrCalculo.Trim = String.Empty Then Return True
            Dim errores As String = String.Empty


            'Si el formulario es de proceso podemos usar FechaXXXX y siglasGC
            If TypeOf (Me.MiFormulario) Is cCatalogFormulario_Proceso Then
                MiCalculo.ActualizarResultadoCalculo(Nothing, DirectCast(Me.MiFormulario, cCatalogFormulario_Proceso).MiCatalogProceso, Me.MiFormulario, errores, CDebugItem.eTipoCodigo.ejecucionForm, pElementoDiseno.TrazaParaDebug & " [ On Load ]")
            Else 'Si no lo estamos es de definicion y no se puede
                MiCalculo.ActualizarResultadoCalculo(Nothing, Nothing, Me.MiFormulario, errores, CDebugItem.eTipoCodigo.ejecucionForm, pElementoDiseno.TrazaParaDebug & " [ On Load ]")
            End If
            If MiCalculo.Resultado Is Nothing Then Return ResulET
            Return (MiCalculo.Resultado.Visible <> 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub

    ''' <summary>
    ''' Runs the on-hover calculation and returns the HTML produced by its result functions. The
    ''' calculated height and width come back through AltoHtml and AnchoHtml. With no hover
    ''' calculation or no result functions it returns an empty string without touching those
    ''' arguments.
    ''' </summary>
    Protected Overridable Function Ejecuta_Calculo_Hover(ByRef AltoHtml As Integer, ByRef AnchoHtml As Integer) As String
        Try

            Dim NombreCampoFormulario As String = Me.pElementoDiseno.Nombre

            If Me.pElementoDiseno.Calculo_OnHover Is Nothing Then
                Return String.Empty
            End If

            Dim errores As String = String.Empty

            If TypeOf (Me.pElementoDiseno.MiFormularioContenedor) Is cCatalogFormulario_Proceso Then
                Me.pElementoDiseno.Calculo_OnHover.ActualizarResultadoCalculo(Nothing, DirectCast(Me.pElementoDiseno.MiFormularioContenedor, cCatalogFormulario_Proceso).MiCatalogProceso, Me.pElementoDiseno.MiFormularioContenedor, errores, CDebugItem.eTipoCodigo.ejecucionForm, ElementoDiseno.TrazaParaDebug & "[ On Hover ]")
            Else 'Si no lo estamos es de definicion y no se puede
                Me.pElementoDiseno.Calculo_OnHover.ActualizarResultadoCalculo(Nothing, Nothing, Me.pElementoDiseno.MiFormularioContenedor, errores, CDebugItem.eTipoCodigo.ejecucionForm, ElementoDiseno.TrazaParaDebug & "[ On Hover ]")
            End If

            If Me.pElementoDiseno.Calculo_OnHover.ContieneFunciones = False Then
                Return String.Empty

            End If
            Dim miEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Hover(Me.MiControlFormularioContenedor, Me, Me.pPag, Nothing) 'cuidado refactorizar para no pasarle actualizarseleccionm en la llamada desde aqui
            Dim Resultado As Boolean = miEjecutor.EjecutarFuncionesResultado(pElementoDiseno.Calculo_OnHover.FuncionesResultadoCalculo, errores)
            'AltoHtml
            AltoHtml = miEjecutor.AltoHtml
            AnchoHtml = miEjecutor.AnchoHtml

            Return miEjecutor.Resultado
        Catch ex As Exception
            ' Errors are reported with the element Id as context and yield an empty string.
            ' AltoHtml and AnchoHtml keep their incoming values if the failure happened before
            ' they were assigned.
            cClaseBase.TrataErrorSTATIC(ex.Message, Me.pElementoDiseno.MiCom, "Ejecuta_Hover_Asincrono:" & Me.pElementoDiseno.Id, False)
            Return String.Empty
        End Try


    End Function

    ''' <summary>
    ''' Design elements add no AJAX calculation script at this level.
    ''' </summary>
    Public Overrides Function ControlCalculo_JsParaAjax() As String

        Return String.Empty

    End Function
End Class
