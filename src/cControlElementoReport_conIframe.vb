' Shows a report inside an iframe that loads WFReport.aspx. Calculo2ControlReportViewer fetches
' the report info and stores it in session under a key built from its identifier, which also goes
' into the query string. It passes the URL through CrearCredencial, sets it as the iframe's src,
' and then applies scroll and CSS settings. ControlMarco exposes the same iframe.
' Aniadir_Controles_Adicionales_Segun_Tipo can add a resize script built from the iframe's ID, so
' it expects Calculo2ControlReportViewer to have set that ID.
Imports System.Web.UI
Imports _Apunte
Imports _UtilWS

Public Class cControlElementoReport_conIframe
    Inherits cControlElementoReport

    ''' <summary>
    ''' [*SUSTITUIRXID*] is replaced by the iframe ID; on the iframe's load event resizeIframe is
    ''' called for it.
    ''' </summary>
    Public Const scriptAjustarIframe = " addEvent(document.getElementById('[*SUSTITUIRXID*]'), 'load', function(){ resizeIframe('[*SUSTITUIRXID*]','[*SUSTITUIRXID*]'); }, false);"
    Public Const scriptAjustarIframe2 = " addEvent(getIfrmHijo(), 'load', function(){ resizeIframe('PruebaIFR','PruebaIFR'); }, false);"

    Public MiIframe As New System.Web.UI.WebControls.WebControl(System.Web.UI.HtmlTextWriterTag.Iframe)

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Property ControlMarco As WebControls.WebControl
        Get
            Return MiIframe
        End Get
        Set(value As WebControls.WebControl)
            MiIframe = value
        End Set
    End Property

    Protected Overrides Function Calculo2ControlReportViewer() As WebControls.WebControl
        Try
            Dim msgerr As String = String.Empty
            Dim miReportInfo As _Apunte.cReportInfo = ObtenerRIInfo(msgerr)

            'Ha habido algun problema con la 
            If miReportInfo Is Nothing Then
                If Not _Comunes.cUtilCadena.IsNull(msgerr) Then cUtilMisc.LogErrorYAlert(Me, msgerr, MiCom, "Calculo2ControlReportViewer", pPag, "MyBody")
                ' Missing report info yields an empty div, so the caller still gets a control; an
                ' error is shown only when msgerr has text.
                Return New System.Web.UI.WebControls.WebControl(System.Web.UI.HtmlTextWriterTag.Div)
            End If


            MiIframe.ID = "RpoRtVieWer_" & NombreControlUnico
            ' The name attribute mirrors the ID so the frame can be targeted by name too.
            MiIframe.Attributes.Item("name") = MiIframe.ID

            ' ---- AUNQUE LLEVE EL IDENTIF PONGO TODO EL OBJETO EN SESSION
            Dim URL As String = "./xls/WFReport.aspx?identif=" & miReportInfo.Identif _
                                                                 & "&w=" & ControlWidth.ToString _
                                                                 & "&h=" & ControlHeight.ToString

            pPag.Session("WFReportInfo" & miReportInfo.Identif) = miReportInfo
            ' Runs before src is assigned, so the iframe loads whatever URL holds after this call.
            MiCom.CrearCredencial(URL, String.Empty)


            MiIframe.Attributes.Item("src") = URL


            Dim MiCollAtrs As Collection = miReportInfo.ListaAtributos2Collection
            If MiCollAtrs.Contains("scroll") Then
                Dim scroll As String = MiCollAtrs.Item("scroll").ToString.ToLower.Trim
                ' Only "0" or "false", in any case and trimmed, turns scrolling off; any other
                ' value or a missing key leaves the browser default.
                If scroll = "0" Or scroll = "false" Then
                    MiIframe.Attributes.Item("scrolling") = "no" 'Deshabilitar barras de desplezamiento del IFrame
                End If
            End If

            If _Comunes.cUtilCadena.IsNotNull(ElementoDiseno.CssClass_Actual) Then
                MiIframe.Attributes.Item("class") = ElementoDiseno.CssClass_Actual
            End If
            Return MiIframe

        Catch ex As Exception
            cUtilMisc.MensajeAlert(ex, MiCom, "Calculo2ControlReportViewer", _Apunte.cApunteGen.eTiposDeAlert.danger, pPag, "MyBody")
            ' On an exception an alert is shown and Nothing is returned, unlike the empty div
            ' returned for missing report info.
            Return Nothing
        End Try
    End Function

    Public Overrides Sub Aniadir_Controles_Adicionales_Segun_Tipo(ByVal Ctrl As System.Web.UI.Control)
        ' DirectCast throws if ElementoDiseno is not a cCatalogComponentePlan; the script is added
        ' only when the "ajustariframe" advanced property is true.
        If DirectCast(ElementoDiseno, cCatalogComponentePlan).PropiedadesAvanzadas.ItemValuebool("ajustariframe") Then
            Dim Cadena2Ejecutar As String = scriptAjustarIframe.Replace("[*SUSTITUIRXID*]", MiIframe.ID)
            Ctrl.Controls.Add(cUtilMisc.fAux_Script(Cadena2Ejecutar))
        End If
    End Sub

End Class
