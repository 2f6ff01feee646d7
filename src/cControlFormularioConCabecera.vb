' Defines a panel that wraps the concrete form control for a catalog form, together with a header
' div and fields for management buttons. The constructor stores the page and form.
' ConstruirControl asks cControlFormulario for the right control type, builds it in read-only mode
' unless editing is allowed, then creates the header div. The hidden touch field must be set
' before building, because it is handed to the form control.
Option Explicit On
Option Strict On

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Apunte

''' <summary>
''' Permite gestionar un control de formulario con un pequeño HTML de cabecera (donde ponemos los botones de gestión)
''' </summary>
Public Class cControlFormularioConCabecera
    Inherits System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Kept from the constructor and used for error reporting. ConstruirControl checks the panel's
    ''' own Page instead.
    ''' </summary>
    Protected pPag As System.Web.UI.Page = Nothing
#Region "Datos de definición del control"
    Public Formulario As cCatalogFormulario
#End Region

#Region "Display de la lista (control usado para enseñarlo)"
    Public ControlFormulario As cControlFormulario = Nothing
    Public Cabecera As HtmlGenericControl = Nothing
    Public BtnGuardar As ImageButton = Nothing
    Public BtnBorrar As ImageButton = Nothing
    Public BtnNuevo As ImageButton = Nothing
    Public BtnGuardarYSiguiente As ImageButton = Nothing
    Public Titulo As String


    ''' <summary>
    ''' Of these flags, only pEdicion is read in this class, and it defaults to False, so the form
    ''' is built read-only unless it is set.
    ''' </summary>
    Protected pLectura As Boolean = True
    Protected pEdicion As Boolean = False
    Protected pAniadir As Boolean = False
    Protected pBorrar As Boolean = False

    ''' <summary>
    ''' Passed to GetApropiateControlFormulario when the form control is built, so it must be
    ''' assigned before ConstruirControl.
    ''' </summary>
    Protected pRef2HiddenControlTouch As HiddenField = Nothing
    Overridable Property Ref2HiddenControlTouch() As HiddenField
        Get
            Ref2HiddenControlTouch = pRef2HiddenControlTouch
        End Get
        Set(ByVal value As HiddenField)
            pRef2HiddenControlTouch = value
        End Set
    End Property
#End Region

    Public Sub New(ByRef aPage As System.Web.UI.Page, ByRef aFormulario As cCatalogFormulario)
        MyBase.New()
        Me.pPag = aPage
        Me.Formulario = aFormulario
    End Sub

    Overridable ReadOnly Property MiCom() As cComunArea
        Get
            MiCom = If(Me.Formulario Is Nothing, Nothing, Me.Formulario.MiCom)
        End Get
    End Property

    Overridable ReadOnly Property NombreFormulario() As String
        Get
            NombreFormulario = If(Me.Formulario Is Nothing, "", Me.Formulario.Nombre)
        End Get
    End Property

    ''' <summary>Construye el control del formulario</summary>
    Overridable Sub ConstruirControl(Optional ByVal SoloLectura As Boolean = False, Optional ByVal AdicionalTop As Integer = 0, Optional ByVal AdicionalLeft As Integer = 0)
        Try
            ' Page is Nothing until the panel is in a page's control tree, so the panel must be
            ' added before this call or nothing is built.
            If Me.Formulario Is Nothing Or Me.Page Is Nothing Then Exit Sub
            Me.ControlFormulario = cControlFormulario.GetApropiateControlFormulario(Me.Page, Me.Formulario, Me.pRef2HiddenControlTouch)
            Me.ControlFormulario.IncluirControlDeCambiosPropioAlCrearElFormulario = True

            ' The read-only argument is the inverse of pEdicion, and the explicit SoloLectura
            ' parameter is not used for it.
            Me.ControlFormulario.ConstruirControl(Not Me.pEdicion, 40, 0, False, False)
            Me.Cabecera = New HtmlGenericControl("div")


        Catch ex As Exception
            ' Errors are logged and shown as an alert tagged with the form name.
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "ConstruirControl[" + Me.NombreFormulario + "]", Me.pPag, "MyBody")
        End Try
    End Sub
End Class
