' Renders an advanced design element as one div, MyDiv. AddControls_Generico creates the controls,
' applies absolute sizing and optionally absolute position and an ID. DimensionarControl chooses
' between absolute and responsive sizing from the form's PA_Responsive flag. CambiarModoVisible
' keeps the element hidden whenever its subform name is empty.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

Public Class cControlElementoDisenioAvanzado
    Inherits cControlElementoDiseno

#Region "Propiedades y Variables"
    ''' <summary>
    ''' Created with the instance, so the sizing methods can style it before AddControls_Generico
    ''' runs.
    ''' </summary>
    Protected MyDiv As New HtmlControls.HtmlGenericControl("div")

#End Region



    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)




    End Sub

    'Add Controls X Generico

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            '--
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            '--
            DimensionarControl_ProporcionesAbsolutas()

            ' Offsets are added to the control's own coordinates. For example, ControlTop 10 and
            ' TopBase 5 give top 15px.
            If Posicionar Then
                MyDiv.Style("position") = "absolute"
                MyDiv.Style("top") = (ControlTop + TopBase) & "px"
                MyDiv.Style("left") = (ControlLeft + LeftBase) & "px"
            End If
            '--
            MyDiv.ID = "CoNtEDAvanzado_" & NombreControlUnico


        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognizes are swallowed. Others are
            ' annotated by AddInfo2Exception.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                '--
                Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlElementoDisenioAvanzado.AddControls[" & NombreControl & "]")
            End If
        End Try

    End Sub

    Public Overrides Sub DimensionarControl()
        If MyBase.MiFormulario.PA_Responsive Then
            DimensionarControl_Responsive()
        Else
            DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub

    ''' <summary>
    ''' Genera un control con unas dimensiones absolutas
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        MyDiv.Style("width") = ControlWidth & "px"
        MyDiv.Style("height") = ControlHeight & "px"
    End Sub

    ''' <summary>
    ''' Genera un control adaptable a las dimensiones del div padre
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DimensionarControl_Responsive()
        MyDiv.Style("width") = "100%"
        ' Removing the height lets the content set it while the width follows the parent.
        MyDiv.Style.Remove("height")
    End Sub


    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        '---
        If MyDiv Is Nothing Then Exit Sub
        '---
        If cUtilCadena.IsNull(CType(CType(ElementoDiseno, cCatalogFormularioElementoDiseno_SubFormulario).NombreFormulario, String)) Then
            ' With no subform name, the element stays hidden and pVisible is False whatever value
            ' is passed.
            MyDiv.Style("visibility") = "hidden"
            pVisible = False
        Else
            MyDiv.Style("visibility") = IIf(value, "visible", "hidden")
            pVisible = value
        End If
    End Sub

End Class
