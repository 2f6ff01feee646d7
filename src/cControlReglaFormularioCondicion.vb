' Shows the fields of a rule condition's form as controls inside spans the caller supplies, and
' reads them back. Form2Web is overridden empty, so field controls come only from Campo2Web.
' Campo2Web registers each control in ControlesPararaCampos under its field name. Web2Campo later
' looks the control up by that name and pushes its value back into the data.
Option Strict Off

Imports _Apunte
Imports _Comunes
Imports _PWResources
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _UtilWS

Public Class cControlReglaFormularioCondicion
    Inherits cControlFormulario

    Public IDCampoFormContenedor As String
    Public MiCondicion As cReglaCondicion
    Public ControlOperador2 As cControlCampoFormularioEditable
    Public ControlOperador3 As cControlCampoFormularioEditable
    Public ControlResultado As cControlCampoFormularioEditable

    Public Sub New(ByRef aPage As Page, ByVal aCondicion As cReglaCondicion, ByVal aIdCampoFormContenedor As String, ByVal aSoloLectura As Boolean)
        MyBase.New(aPage, aCondicion.FormularioCondicion, Nothing)
        MiCondicion = aCondicion
        IDCampoFormContenedor = aIdCampoFormContenedor
        pSoloLectura = aSoloLectura
    End Sub

    Public ReadOnly Property MiFormularioParaRegla As cReglaFormularioParaCampo
        Get
            Return pFormulario
        End Get
    End Property

    Protected Overrides Sub Form2Web(Optional ByVal CambioFormularioEnPostback As Boolean = False)

    End Sub

    ''' <summary>
    ''' Unregistered names are ignored; a failed update is shown as a warning alert.
    ''' </summary>
    Public Sub Web2Campo(ByVal nombreCampo As String)
        If Not Me.ControlesPararaCampos.Contains(nombreCampo) Then
            Exit Sub
        End If

        Dim Campo As cControlCampo

        Campo = Me.ControlesPararaCampos(nombreCampo)
        Dim Mensaje As String = ""
        If Not Campo.ModificarDatoProceso(Mensaje) Then
            cUtilMisc.sMensajeAlert(Mensaje, "Web2Campo :" & nombreCampo, cApunteGen.eTiposDeAlert.Warning, pPag, "MyBody")
        End If
    End Sub

    Public Sub Campo2Web(ByVal Campo As cCatalogProcesoCampo, ByVal aSpan As Web.UI.HtmlControls.HtmlControl)
        Dim NewControlCampo As cControlCampo

        NewControlCampo = cControlCampo.ObtenerControlCampoApropiado(Campo, pPag, CampoContenedor, "", MiCom)

        ' Any earlier control for the field is removed first. If the form has no data for the
        ' field, nothing replaces it.
        If Me.ControlesPararaCampos.Contains(Campo.Nombre) Then
            Me.ControlesPararaCampos.Remove(Campo.Nombre)
        End If

        If pFormulario.DatosFormulario.Contains(Campo.Nombre) Then
            NewControlCampo.DatoProceso = pFormulario.DatosFormulario(Campo.Nombre)
        Else
            Exit Sub
        End If

        NewControlCampo.MiControlFormularioContenedor = Me
        NewControlCampo.ForzarSiempreSoloLectura = pSoloLectura

        ' Forced read-only wins; otherwise the field's own read-only flag decides.
        NewControlCampo.AddControls_ParaReglas(aSpan, IIf(NewControlCampo.ForzarSiempreSoloLectura, True, Campo.Sololectura_))

        Me.ControlesPararaCampos.Add(NewControlCampo, Campo.Nombre)
    End Sub

    Public Overrides ReadOnly Property NombreControl As String
        Get
            ' Base name "F", container "12" and record "5" give "FCF12_ROWid5", which keeps
            ' controls for different rows and containers apart.
            Return MyBase.NombreControl & "CF" & IDCampoFormContenedor & "_ROWid" & pFormulario.IdRegistroDatos
        End Get
    End Property
End Class
