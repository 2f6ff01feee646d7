' Draws a design-time line element as an hr tag, styled by CSS class or colour and placed at
' absolute coordinates on its container.
Imports System.Web.UI
Imports _Apunte

Public Class cControlElementoLinea
    Inherits cControlElementoDiseno

    ''' <summary>
    ''' Created by AddControls_Generico; the sizing and visibility methods act on it afterwards.
    ''' </summary>
    Protected MyDiv As System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        Try
            MyDiv = New Web.UI.HtmlControls.HtmlGenericControl("hr")
            If Not _Comunes.cUtilCadena.IsNull(ElementoDiseno.CssClass_Actual) Then
                MyDiv.Attributes("class") = ElementoDiseno.CssClass_Actual
            Else
                MyDiv.Attributes("class") = " PWlinea "
            End If

            ' With a colour set, the line is drawn as the hr's background and the border is
            ' removed.
            If ElementoDiseno.ColorElement_.HasValue Then
                MyDiv.Style.Item("background-color") = Drawing.ColorTranslator.ToHtml(ElementoDiseno.ColorElement_)
                MyDiv.Style.Item("border") = "0"
            End If

            If Posicionar Then
                MyDiv.Style.Item("position") = "absolute"
                ' The + binds before &, so ControlTop 10 with TopBase 50 gives "60px".
                MyDiv.Style.Item("top") = ControlTop + TopBase & "px"
                MyDiv.Style.Item("left") = ControlLeft + LeftBase & "px"

            End If

            DimensionarControl_ProporcionesAbsolutas()

            Ctrl.Controls.Add(MyDiv)

            Me.CambiarModoVisible(EsVisible)

        Catch Ex As Exception
            ' View-state exceptions end the method silently; others are annotated with the control
            ' name.
            If p_Es_Excepcion_X_ViewState(Ex) Then Return

            cUtilMisc.AddInfo2Exception(Me, Ex, "cControlCampoElementoLinea.RefreshControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        MyDiv.Style.Item("width") = ControlWidth & "px"
        MyDiv.Style.Item("height") = ControlHeight & "px"
    End Sub
    Public Overrides Sub DimensionarControl_Responsive()
        ' Responsive mode stretches the line to its container's full width and keeps the
        ' configured height.
        MyDiv.Style.Item("width") = "100%"
        MyDiv.Style.Item("height") = ControlHeight & "px"
    End Sub
    Public Overrides Sub CambiarModoVisible(value As Boolean)
        ' May be called before the hr exists, in which case nothing changes.
        If MyDiv Is Nothing Then Exit Sub
        ' CSS visibility hides the line but keeps its space in the layout.
        MyDiv.Style.Item("visibility") = IIf(value, "visible", "hidden")
        pVisible = value
    End Sub


End Class
