' A web form field shows a contact and lets the user choose another one through a modal selector
' page. CreateControls builds the base controls and, when the field is editable, wires the open
' button to AddContacto. AddContacto puts the current contact in the session under the key from
' StrVariableDeIntercambio. It then loads WFSelectorContactos.aspx in an iframe inside the modal
' layer and records that iframe on a modal stack kept in a hidden field. AsignarValor copies the
' contact's text and id into the visible box and the hidden id field, and Dato2Compare2String
' shows the comparison value as a contact.
Option Strict Off
Option Explicit On
Imports _Apunte
Imports _Comunes
Imports System.Web.UI.HtmlControls

Public Class cControlCampoSelectorContacto
    Inherits cControlCampoBaseSelectoresVarios


    Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
        If Editable Then
            ' Shows a wait screen on the client before the server-side click handler runs.
            BtOpen.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler BtOpen.Click, AddressOf AddContacto
        End If
    End Sub

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        ' Both fields are cleared first, so a missing data item or a null value leaves them blank;
        ' the function always returns True.
        T.Text = ""
        HiddIDElemento.Value = ""
        If Not pDatoProceso Is Nothing Then
            If pDatoProceso.ObjValor Is Nothing Then
                T.Text = ""
                HiddIDElemento.Value = ""
            Else
                T.Text = Me.DatoProcesoContacto.ToString
                HiddIDElemento.Value = Me.DatoProcesoContacto.Contacto.Id
            End If
        End If
        AsignarValor = True
    End Function

    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' Nothing or DBNull counts as empty; otherwise the contact data object's own IsNull
            ' decides.
            If Me.DatoProcesoContacto Is Nothing Or Me.DatoProcesoContacto Is System.DBNull.Value Then
                Vacio = True
            Else
                Vacio = Me.DatoProcesoContacto.IsNull
            End If
        End Get
    End Property

    ReadOnly Property DatoProcesoContacto() As cDatoProcesoContacto
        Get
            ' CType casts the generic data item held by the base class to the contact-specific
            ' type.
            DatoProcesoContacto = CType(pDatoProceso, cDatoProcesoContacto)
        End Get
    End Property

    Public Overrides Function Dato2Compare2String() As String
        Try
            ' When change marking is off, nothing is shown; otherwise the stored comparison value,
            ' keyed by the data item's name, is treated as a contact id.
            If Not SenialarCambios() Then
                Dato2Compare2String = ""
                Exit Function
            End If
            Dim Dato2compare As String = Me.MiControlFormularioContenedor.Datos2Compare.Item(DatoProceso.Nombre).ToString.Trim
            Dim Contacto As New _Apunte.cContacto(MiFormulario.BaseDatos)
            If Contacto.LoadXId(Dato2compare) Then
                Dato2Compare2String = Contacto.ToString
            Else
                Dato2Compare2String = ""
            End If
        Catch ex As Exception
            ' Any failure, such as a missing key, gives an empty string instead of an error.
            Dato2Compare2String = ""
        End Try
    End Function


    Protected Overridable Sub AddContacto(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            IFrame = New System.Web.UI.HtmlControls.HtmlGenericControl("iframe")
            IFrame.ID = "IFRAMESELECTORCLIENTES_" & NombreControlUnico
            IFrame.Style.Add("width", "100%")
            IFrame.Style.Add("height", "100%")
            IFrame.Style.Add("left", "")
            IFrame.Style.Add("top", "")
            IFrame.Attributes.Add("scrolling", "no")
            ' The session entry has to exist before the iframe loads, because the selector page
            ' receives only its key through DatoContacto.
            pPag.Session.Add(StrVariableDeIntercambio, Me.DatoProcesoContacto.Contacto())
            IFrame.Attributes("src") = "./WFSelectorContactos.aspx?modo=1&identif=" & DatoProcesoContacto.IdRegistroDatos & "_" & NombreControlUnico & "&campoforzarpostback=" & PrefijoControlAjax & BtAUX.ID & "&DatoContacto=" & StrVariableDeIntercambio()

            Dim DivCapaModal As HtmlGenericControl = pPag.FindControl("DivCapaModal")
            Dim Hidden_IndicativoModal As HtmlInputHidden = pPag.FindControl("Hidden_IndicativoModal")
            Dim StackModal As New cStringStack(Hidden_IndicativoModal.Value)
            ' The id is pushed only if it is not already on top, so repeated clicks do not stack
            ' the same iframe twice.
            If StackModal.Peek.Value <> IFrame.ID Then
                StackModal.Push(New cStringStackItem(IFrame.ID))
                Hidden_IndicativoModal.Value = StackModal.ToString
            End If
            ' The modal layer is emptied so that it holds only this iframe.
            DivCapaModal.Controls.Clear()
            DivCapaModal.Controls.Add(IFrame)
            'atención que el campo se considera tocado al llamarlo
            Tocado()
        Catch ex As Exception
            LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectorContacto.AddContacto[" & NombreControl & "]", pPag)
        End Try

    End Sub



    'pongo el nombre de la variable de intercambio para acceder al contacto con que cargar el selector
    Protected Overrides Function StrVariableDeIntercambio() As String
        Try
            ' The key is unique per data record: for example, record id 42 gives
            ' "PROCESO_42_INTERCAMBIO", and an empty string is returned if the id can't be read.
            Return "PROCESO_" & Me.DatoProcesoContacto.IdRegistroDatos & "_INTERCAMBIO"
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
