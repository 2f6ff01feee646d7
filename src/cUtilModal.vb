' Moves a page control into a modal layer on the server and shows or hides the overlay around it.
' A hidden field carries the IDs of controls to show as modal, read as a cStringStack. The top ID
' that still exists on the form is expanded, and the layer is contracted when none remains.
' Contracting hides both layers and shows again the list controls whose IDs the caller stored in
' the collection.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Comunes
Imports _Apunte

Public Class cUtilModal
    Public Shared Sub GestionDeCamposModales(ByVal DivCapaModal As HtmlGenericControl, ByVal DivCapaOpaca As HtmlGenericControl, ByVal Hidden_IndicativoModal As HtmlInputHidden, ByVal Pagina As Page, ByRef ControlesOcultosParaVisualizarCapaModal As Collection, Optional ByRef ACForm As cControlFormulario = Nothing)
        'Cuando se es falsa se debe realizar algunos ajustes para que funcione la capa DIVCapaModal
        If Not Hidden_IndicativoModal.Value = "" Then
            Dim Cola As New cStringStack(Hidden_IndicativoModal.Value)
            ' Stops at the first ID found on the form or at an empty top value; IDs that no longer
            ' resolve are popped, and the shorter stack is written back to the hidden field.
            While Not Cola.Peek.Value = "" '"" es el comodín
                'Devuelvo o el control o nada
                Dim nomcontrol As String = Cola.Peek().Value
                Dim C As HtmlControl = CType(Pagina.Form.FindControl(Cola.Peek().Value), HtmlControl)
                If C Is Nothing Then
                    'Saco el control de la cola porque no existe
                    Cola.Pop()
                    Hidden_IndicativoModal.Value = Cola.ToString
                Else
                    If cUtilMisc.EsLaMierdaDelExplorer7(Pagina) Then
                        ExpandirControlModal(C, DivCapaModal, DivCapaOpaca, Hidden_IndicativoModal, Pagina, ControlesOcultosParaVisualizarCapaModal, ACForm)
                    Else
                        ExpandirControlModal(C, DivCapaModal, DivCapaOpaca, Hidden_IndicativoModal, Pagina, ControlesOcultosParaVisualizarCapaModal, ACForm)
                    End If
                    ' Only one control is expanded per call, and returning here skips the
                    ' contraction below.
                    Exit Sub
                End If
            End While
        End If
        ' Reached when the hidden field is empty or every stacked ID was missing.
        ContraerControlModal(DivCapaModal, DivCapaOpaca, Pagina, ControlesOcultosParaVisualizarCapaModal, ACForm)
    End Sub
    Public Shared Sub ExpandirControlModal(ByRef C As HtmlControl, ByVal DivCapaModal As HtmlGenericControl, ByVal DivCapaOpaca As HtmlGenericControl, ByVal Hidden_IndicativoModal As HtmlInputHidden, ByVal Pagina As Page, ByRef ControlesOcultosParaVisualizarCapaModal As Collection, Optional ByRef ACForm As cControlFormulario = Nothing)
        Dim Div As HtmlGenericControl = DivCapaModal
        Dim PadreOriginal As Control = C.Parent
        Dim cOriginal As Control = C

        Dim ModoRenderizacion As _Apunte.cCatalogFormulario.eModoRenderizacion = Nothing
        If ACForm IsNot Nothing Then
            ModoRenderizacion = ACForm.ModoRenderizacion
        End If
        Try
            ' A control already inside the modal div is left in place, so repeated calls do not
            ' move it again.
            If C.Parent IsNot DivCapaModal Then
                'HA PETADO CON EL RADIO BUTTON DE ESPAÑA O PORTUGAL
                C.Parent.Controls.Remove(C)

                ' Clearing first leaves this control as the only child of the modal div.
                DivCapaModal.Controls.Clear()
                DivCapaModal.Controls.Add(C)
                C.Attributes("class") &= " PWpremodal "
                If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.NormalPW_ResponsiveFree Then
                    DivCapaModal.Attributes("responsive") = True
                    C.Style("width") = "100%"
                    C.Style("height") = "100%"
                Else
                    ' Outside responsive mode the control's explicit size moves to the modal div
                    ' and the control fills it; for example, a width of 600px becomes the div
                    ' width and the control gets 100%.
                    If C.Style("width") <> "" Then
                        DivCapaModal.Style("width") = C.Style("width")
                        C.Style("width") = "100%"
                    End If
                    If C.Style("height") <> "" Then
                        DivCapaModal.Style("height") = C.Style("height")
                        C.Style("height") = "100%"
                    End If
                End If
            End If
        Catch ex As Exception
            cUtilMisc.sMensajeAlert(ex.Message, "ExpandirControlModal", cApunteGen.eTiposDeAlert.Danger, Pagina, "MyBody")
            ' Emptying the hidden field, returning the control to its original parent and
            ' contracting leave the page without a modal after a failure.
            Hidden_IndicativoModal.Value = ""
            If Not PadreOriginal.Controls.Contains(cOriginal) Then PadreOriginal.Controls.Add(cOriginal)

            ContraerControlModal(DivCapaModal, DivCapaOpaca, Pagina, ControlesOcultosParaVisualizarCapaModal)
            Exit Sub
        End Try
        ' The overlay sits at z-index 200 with the modal at 300 above it; the modal is displayed
        ' but with visibility hidden.
        DivCapaOpaca.Style("display") = "inline"
        DivCapaOpaca.Style("width") = "100%"
        DivCapaOpaca.Style("height") = "100%"
        DivCapaOpaca.Style("z-index") = "200"
        Div.Style("display") = "inline"
        Div.Style("z-index") = "300"
        Div.Style("Visibility") = "hidden"
    End Sub

    Public Shared Sub ContraerControlModal(ByVal DivCapaModal As HtmlGenericControl, ByVal DivCapaOpaca As HtmlGenericControl, ByVal Pagina As Page, ByRef ControlesOcultosParaVisualizarCapaModal As Collection, Optional ByRef ACForm As cControlFormulario = Nothing)
        DivCapaOpaca.Style("display") = "none"
        DivCapaOpaca.Style("width") = "0px"
        DivCapaOpaca.Style("height") = "0px"
        DivCapaOpaca.Style("z-index") = "200"
        DivCapaModal.Style("display") = "none"
        DivCapaModal.Style("z-index") = "0"
        DivCapaModal.Style("z-index") = "201"

        ' With no collection nothing is restored, and the tab styles are not refreshed either.
        If ControlesOcultosParaVisualizarCapaModal Is Nothing Then
            Exit Sub
        End If
        'vuelvo a mostrar los controles que se ocultaron para visualizar la capa modal
        Dim C As Web.UI.Control
        ' Only HtmlSelect and DropDownList controls are shown again and other or missing IDs are
        ' skipped; the collection is then cleared so the list is not applied twice.
        For Each S As String In ControlesOcultosParaVisualizarCapaModal
            C = Pagina.Form.FindControl(S)
            If C Is Nothing Then
            ElseIf TypeOf (C) Is System.Web.UI.HtmlControls.HtmlSelect Then
                CType(C, HtmlSelect).Style("display") = "inline"
            ElseIf TypeOf (C) Is System.Web.UI.WebControls.DropDownList Then
                CType(C, DropDownList).Style("display") = "inline"
            End If
        Next
        ControlesOcultosParaVisualizarCapaModal.Clear()
        If ACForm IsNot Nothing Then ACForm.ActualizarEstiloDeLosTabs()
    End Sub

End Class
