' Builds the form for one record shown inside an editable field container, drawing its fields and
' labels into table cells instead of a full page layout. Campo2Web and Ed2Web place one field or
' label in a given cell and register it. NombreControl tags every name with the container and
' record, keeping rows apart. DestruirFormularioModal reloads or clears the record and then
' refreshes the container's table.
Imports _Apunte
Imports _Comunes
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class cControlFormularioCampoformularioEditable
    Inherits cControlFormulario

    ''' <summary>
    ''' Holds the container's unique name, taken once in the constructor and used in NombreControl.
    ''' </summary>
    Protected IDCampoFormContenedor As String
    Public MiControlCampoformularioEditableContenedor As cControlCampoFormularioEditable

    Public Traza As String = String.Empty

    Sub New(ByRef aPage As System.Web.UI.Page, ByRef aFormulario As cCatalogFormulario, ByVal aControlCampoformularioContenedor As cControlCampoFormularioEditable, ByVal aRefsHiddencontroltouch As System.Web.UI.Control)
        MyBase.New(aPage, aFormulario, aRefsHiddencontroltouch)
        MiControlCampoformularioEditableContenedor = aControlCampoformularioContenedor
        IDCampoFormContenedor = MiControlCampoformularioEditableContenedor.NombreControlUnico
    End Sub

    Public Function ScriptSParaCalculosAjax() As Control
        Return pScriptSParaCalculosAjax()
    End Function

    ''' <summary>
    ''' Left empty: this form draws nothing by itself, since its fields and labels go into cells
    ''' through Campo2Web and Ed2Web.
    ''' </summary>
    Protected Overrides Sub Form2Web(Optional ByVal CambioFormularioEnPostback As Boolean = False)
    End Sub

    Public Sub Campo2Web(ByVal Campo As cCatalogProcesoCampo, ByVal TC As TableCell, ByVal ForzarSoloLectura As Boolean)
        Dim CampoControl As cControlCampo = cControlCampo.ObtenerControlCampoApropiado(Campo, pPag, CampoContenedor, "", MiCom)
        ' A field already registered under its name is skipped, so the form keeps one control per
        ' field.
        If ControlesPararaCampos.Contains(Campo.Nombre) Then Exit Sub

        ' Fields with no value in the form's data are not drawn at all.
        If pFormulario.DatosFormulario.Contains(Campo.Nombre) Then
            CampoControl.DatoProceso = pFormulario.DatosFormulario(Campo.Nombre)
        Else
            Exit Sub
        End If

        CampoControl.MiControlFormularioContenedor = Me

        ' Read-only if the form or the caller forces it; when forced the grid gets True, otherwise
        ' the field's own read-only flag.
        CampoControl.ForzarSiempreSoloLectura = (pSoloLectura Or ForzarSoloLectura)
        CampoControl.AddControls_ParaGrid(TC, IIf(CampoControl.ForzarSiempreSoloLectura, True, Campo.Sololectura_))
        ControlesPararaCampos.Add(CampoControl, Campo.Nombre)
    End Sub

    Public Sub Ed2Web(ByVal Elem As cCatalogFormularioElementoDiseno, ByVal TC As TableCell)
        Dim EdcontrolLabel As cControlElementoDiseno = cControlElementoDiseno.ObtenerElementodisenoApropiado(Elem, pPag, CampoContenedor, String.Empty)

        If EdcontrolLabel Is Nothing Then Exit Sub

        ' Only label design elements are drawn; any other kind is ignored.
        If TypeOf EdcontrolLabel Is cControlElementoLabel Then

            EdcontrolLabel.IdTab = String.Empty

            EdcontrolLabel.MiControlFormularioContenedor = Me
            EdcontrolLabel.ElementoDiseno = Elem

            EdcontrolLabel.AddControls_ParaGrid(TC, MiControlCampoformularioEditableContenedor.pSoloLectura)

            ControlesPararaElementosDisenio_ADD(EdcontrolLabel)
        End If
    End Sub

    Public Overrides ReadOnly Property NombreControl() As String
        Get
            ' For example, base "F", container "C1" and record "7" give "FCFC1_ROWid7".
            Return MyBase.NombreControl & "CF" & IDCampoFormContenedor & "_ROWid" & pFormulario.IdRegistroDatos
        End Get
    End Property

    Public Overrides Function DestruirFormularioModal() As Boolean
        ' The associated form is detached even when there is no container and False is returned.
        pFormulario.FormularioAsociado = Nothing
        If MiControlCampoformularioEditableContenedor Is Nothing Then
            Return False
        End If

        If pFormulario.FormularioAsociado_RefrescarPadreAlSalir Then
            ' An empty record id means a new record, so data is cleared and the form is set up for
            ' adding; otherwise the record is reloaded by its id.
            If cUtilCadena.IsNull(pFormulario.IdRegistroDatos) Then
                pFormulario.LimpiarDatosDelFormulario(True)
                pFormulario.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.FormularioEnOperacionParaAlta
            Else
                pFormulario.CargarDatosDelformularioXId(pFormulario.IdRegistroDatos, False, True, True)
            End If
        End If

        With MiControlCampoformularioEditableContenedor
            .RefrescarTabla(False)

        End With

        Return True
    End Function

    Public Overrides Sub CrearControlParaPosiblesFormulariosModales()
        'No tiene más formularios modales
        MyBase.CrearControlParaPosiblesFormulariosModales()
    End Sub

    Protected Overrides Sub Inicializar_y_Construir_Controles_Marco()

        MyBase.Inicializar_y_Construir_Controles_Marco()
    End Sub

End Class
