Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A tab of a form: a block of the first level (wf_catalogformulariobloque with tipo Tabs),
    ''' which the form shows as a tab, a section of a list or a branch of a tree, depending on its
    ''' style.
    ''' </summary>
    Public Class cCatalogFormularioTab
        Inherits cCatalogFormularioBloque

        Protected pEstatico As Boolean = False
        Protected pCssClassPulsado As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
            pTipo = eTipoBloque.Tabs
        End Sub

        Protected Overrides ReadOnly Property TipoComponente As String
            Get
                Return "T"
            End Get
        End Property

        Protected Overrides Sub CargarDesdeFila(ByVal aFila As DataRow, ByVal aPropiedades As cListaDePropiedades)
            MyBase.CargarDesdeFila(aFila, aPropiedades)
            pTipo = eTipoBloque.Tabs
            pEstatico = Logico(aFila, "estatico", False)
            pCssClassPulsado = Texto(aFila, "cssclasspulsado")
        End Sub

        ''' <summary>
        ''' The id, for tabs the designer makes up in memory (such as its tab of loose blocks, -1).
        ''' </summary>
        Public Property setID As Integer
            Get
                Return CInt(Val(pId))
            End Get
            Set(ByVal value As Integer)
                pId = value.ToString
            End Set
        End Property

        ''' <summary>
        ''' The catalog title, for tabs the designer makes up in memory.
        ''' </summary>
        Public Property SetTitulo As String
            Get
                Return pTitulo
            End Get
            Set(ByVal value As String)
                pTitulo = value
            End Set
        End Property

        ''' <summary>
        ''' A static tab stays out of the tab bar: its content is always shown.
        ''' </summary>
        Public ReadOnly Property Estatico As Boolean
            Get
                Return pEstatico
            End Get
        End Property

        ''' <summary>
        ''' The CSS class of the tab's button while it is the tab shown.
        ''' </summary>
        Public ReadOnly Property CssClassPulsado As String
            Get
                Return pCssClassPulsado
            End Get
        End Property

        ''' <summary>
        ''' False when the tab's on-load calculation has hidden it.
        ''' </summary>
        Public ReadOnly Property VisibleByCalculo As Boolean
            Get
                If pCalculoOnLoad Is Nothing Then Return True
                Dim R As cCalculoResultado_ParaTabOnload = pCalculoOnLoad.Resultado
                If R Is Nothing Then Return True
                Return R.Visible <> cTabOnLoad_Actions.Tab_not_visible
            End Get
        End Property

        ''' <summary>
        ''' The form fields of the tab that grow to the height of their rows (ExpandirALoAlto),
        ''' keyed by field name.
        ''' </summary>
        Public ReadOnly Property ContieneUnElementoExpandible_ As Collection
            Get
                Dim Res As New Collection
                For Each C As cCatalogProcesoCampo In Campos
                    If TypeOf C Is cCatalogProcesoCampo_Formulario AndAlso CType(C, cCatalogProcesoCampo_Formulario).ExpandirALoAlto Then
                        If Not Res.Contains(C.Nombre) Then Res.Add(C, C.Nombre)
                    End If
                Next
                Return Res
            End Get
        End Property

    End Class

End Namespace
