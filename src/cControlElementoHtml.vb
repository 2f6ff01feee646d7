' Renders a design element as a single div whose inner HTML is produced by the element's on-load
' calculation. AddControls_Generico drives the sequence: CreateControls fills the div, then it is
' sized, optionally positioned absolutely, given the current CSS class, added to the parent
' control and shown or hidden. ActualizarCampoXCalculo later rebuilds the content using the
' options stored in the p-prefixed base fields.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Public Class cControlElementoHtml
    Inherits cControlElementoDiseno

    ''' <summary>
    ''' Created once per instance and reused. CreateControls clears its children before each
    ''' rebuild.
    ''' </summary>
    Protected MyDiv As HtmlGenericControl = New HtmlGenericControl("div")

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            DimensionarControl_ProporcionesAbsolutas()

            If Posicionar Then
                MyDiv.Style("position") = "absolute"


                ' Addition binds before the & concatenation, so ControlTop 40 with TopBase 100
                ' gives 140px.
                MyDiv.Style("top") = ControlTop + TopBase & "px"
                MyDiv.Style("left") = ControlLeft + LeftBase & "px"

            End If
            If _Comunes.cUtilCadena.IsNotNull(ElementoDiseno.CssClass_Actual) Then
                MyDiv.Attributes("class") = ElementoDiseno.CssClass_Actual
            End If

            'Y por último, insertamos el control en la página
            Ctrl.Controls.Add(MyDiv)

            CambiarModoVisible(EsVisible)

        Catch ex As Exception
            ' ViewState exceptions are swallowed silently. Any other exception is passed to
            ' AddInfo2Exception with the control name for context.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoElementoLinea.RefreshControls[" & NombreControl & "]")
            End If

        End Try
    End Sub

    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        MyDiv.Style("width") = ControlWidth & "px"
        MyDiv.Style("height") = ControlHeight & "px"
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        MyDiv.Style.Remove("width")
        MyDiv.Style.Remove("height")
    End Sub

    Public Overrides Sub CambiarModoVisible(value As Boolean)
        If MyDiv Is Nothing Then
            Exit Sub
        End If
        ' Uses visibility rather than display, so a hidden div still takes up its space. pVisible
        ' keeps the state for later rebuilds.
        MyDiv.Style("visibility") = IIf(value, "visible", "hidden")
        pVisible = value
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        MyDiv.Controls.Clear()

        ' The ID derives from NombreControlUnico, so a subclass that overrides that name gets
        ' per-row IDs. The same ID is published for the Ajax script lookup.
        MyDiv.ID = "DisHTML_" & NombreControlUnico
        pElementoDiseno.AjaxJSInfoNombreControl = MyDiv.ID

        '¿Hay calculo Onload?
        If Not pElementoDiseno.Calculo_Onload Is Nothing Then
            Dim CalcOns As _Apunte.cCalculo_ParaDefinirUnEdHTML = pElementoDiseno.Calculo_Onload
            If CalcOns Is Nothing Then
                Exit Sub
            ElseIf Not _Comunes.cUtilCadena.IsNull(CalcOns.StrCalculo) Then
                ' The div is filled only when a calculation with a non-null expression exists.
                ' Otherwise it stays empty after the clear.
                Dim html As String = Calculo2HTML()
                MyDiv.InnerHtml = MiCom.GetWord(html, Nothing)

            End If
        End If
        CambiarModoVisible(EsVisible)

    End Sub

    Protected Function Calculo2HTML() As String
        'Ejecutamos en calculo:
        Try
            Return pElementoDiseno.Ejecuta_Calculo_OnLoad_ParaHTML()
        Catch
            Return String.Empty
        End Try

    End Function

    Public Overrides Function ActualizarCampoXCalculo() As Boolean
        'Actualizamos el contenido mostrado en función de las condiciones.
        Dim Calculo As _Apunte.cCalculo_ParaDefinirUnEdHTML = pElementoDiseno.Calculo_Onload
        If Calculo Is Nothing Then
            Return True
        End If
        ' Without a calculation nothing changes. Otherwise the div is rebuilt with the options
        ' recorded earlier, and the result is always True.
        CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        Return True
    End Function
End Class
