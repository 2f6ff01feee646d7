' Executes form result functions and renders report elements inside a web page. The first class
' handles only the open-secondary-form result function: it hands the function to pAccionOpenForm
' and reports back through ByRef flags. The second class builds a div that serves as the report
' element's frame. It also registers the reporting script library in the page header once per
' page, then adds a per-control start-up script and a hidden marker span. Both the script and the
' span are keyed by NombreControlUnico.
Imports _Apunte.cAccionResultadoCalculo

Imports _Comunes
Imports _Comunes.Publicas

Imports _Apunte
Imports _Apunte.cApunteGen.eTipoDato

Imports Apunte = _Apunte.cApuntes
Imports Read = _Comunes.cRead
Imports UtilDatos = _Comunes.cUtilDatos

Imports System.Web.UI

'El manejo de errores lo dejamos sin definir y se hace como puede
Public Class cEjecutorDeFuncionesResultadoAsincrono_ParaUsarEnFormularios
    Inherits cEjecutorDeFuncionesResultado_ParaUsarEnFormularios

    Public Sub New(ControlFormulariocontenedor As cControlFormulario, Pagina As UI.Page)
        MyBase.New(ControlFormulariocontenedor, Pagina)
    End Sub

    ''' <summary>
    ''' Every call returns an empty string. The real outcome travels through the ByRef arguments.
    ''' Continuar is set to False only for AbrirFormSecundario, and aMensaje may be filled by
    ''' pAccionOpenForm. Any other function type leaves Continuar True and aMensaje empty.
    ''' </summary>
    Public Overloads Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef Continuar As Boolean = True, Optional ByRef aMensaje As String = "") As String
        Continuar = True
        Dim Resultado As String
        Dim NoSeQueHacer As Boolean = False

        ' Clears any text the caller passed in, so a stale message is never reported back.
        aMensaje = String.Empty

        '''' ATENCION -- EN LA TABLA a_TFR_TipoFuncionResultadoCalculo aquellas funciones que no se resuelven asincronicamente se marcan en el campo Asincrona como FALSE
        ''''            Y NO DEBERIA LLEGAR AQUI
        '''' POR AHORA LAS MANDO TODAS AL CLIENTE .... ATENCION

        'ESTA FUNCION, POR SU NATURALEZA NO SE RESUELVE SINCRONAMENTE, SI LO HICISEMOS LOS RESULTADOS IRIAN SURGIENDO EN LOS FORMULARIOS ADJUNTOS EN EL ORDEN INVERSO AL QUE SE INCLUYERON

        Select Case aFuncResultadoCalculo.TiPoFuncion

            Case cAccionResultadoCalculo.eTipoFuncion.AbrirFormSecundario
                NoSeQueHacer = pAccionOpenForm(aFuncResultadoCalculo, aMensaje)
                Continuar = False

        End Select

        Resultado = String.Empty

        Return Resultado
    End Function

End Class

Public Class cControlElementoReport_JasperReports
    Inherits cControlElementoReport

    Protected Const JASPERDIV_ID = "JasperDiv_"


    ''' <summary>
    ''' Exposed through ControlMarco. Assigning that property replaces this div, and later rendering
    ''' works on the replacement.
    ''' </summary>
    Public MiJasperDiv As New WebControls.WebControl(UI.HtmlTextWriterTag.Div)

    Public Sub New(ByRef Pag As UI.Page)
        MyBase.New(Pag)
    End Sub

    Public Overrides Property ControlMarco As WebControls.WebControl
        Get
            Return MiJasperDiv
        End Get
        Set(ByVal value As WebControls.WebControl)
            MiJasperDiv = DirectCast(value, WebControls.WebControl)
        End Set
    End Property


    ''' <summary>
    ''' Returns MiJasperDiv when the report info is valid. When the info is missing, it returns a
    ''' new empty div, and it logs only if a message came back. On an exception it shows an alert
    ''' and returns Nothing.
    ''' </summary>
    Protected Overrides Function Calculo2ControlReportViewer() As WebControls.WebControl
        Try
            Dim derror As String = String.Empty
            Dim myRI As cReportInfo = ObtenerRIInfo(derror)
            If myRI Is Nothing Then
                If Not cUtilCadena.IsNull(derror) Then
                    cUtilMisc.LogErrorYAlert(Me, derror, MiCom, "Calculo2ControlReportViewer", pPag, "MyBody")
                End If
                Return New WebControls.WebControl(UI.HtmlTextWriterTag.Div)
            Else
                ' With NombreControlUnico "R1" the div ID is "JasperDiv_R1". The same string is
                ' passed to the script builder below, so the script targets this div.
                MiJasperDiv.ID = JASPERDIV_ID & NombreControlUnico
                MiJasperDiv.Attributes("name") = MiJasperDiv.ID


                Dim osDict As Hashtable = myRI.strAtributos

                ' Only "0" or "false" hide overflow. The comparison is case-insensitive and
                ' trimmed. Any other value keeps the default scrolling.
                If osDict.Contains("scroll") Then
                    Select Case osDict("scroll").ToString.ToLower.Trim
                        Case "0", "false"
                            MiJasperDiv.Style("overflow") = "hidden"
                    End Select
                End If

                If Not cUtilCadena.IsNull(Me.ElementoDiseno.CssClass_Actual) Then
                    MiJasperDiv.Attributes("class") = ElementoDiseno.CssClass_Actual
                End If


                Dim Url_Runreport As String = MiCom.Get_ConfigValue2("CONFIG_REPORTING_URL")

                ' The header script is added only if no control "JasperLib" exists, so several
                ' report elements on one page share a single include.
                If pPag.Header.MyFindControl("JasperLib", False) Is Nothing Then
                    pPag.Header.Controls.Add(cUtilMisc.fAux_HeaderScript(Url_Runreport, "20181128", "JasperLib"))
                End If

                ' A missing report path returns the frame div holding an error text instead of the
                ' viewer script.
                If cUtilCadena.IsNull(myRI.RutaInforme) Then
                    Return MostrarMensajeDeError_Sin_Informe("¬En los parametros faltan o están incompletos los datos del report")
                End If
                Dim scriptinicio As String = cUtilReport_Jasper.RI2ScripVisualizeReport(MiCom, myRI, JASPERDIV_ID & NombreControlUnico, Url_Runreport)


                Dim ScriptReportUniqueID As String = "ScRJasperRpt_" & NombreControlUnico
                ' Removing a control with the same ID before adding the new one prevents duplicate
                ' IDs when this element is calculated again during the same page request.
                If pPag.FindControl(ScriptReportUniqueID) IsNot Nothing Then
                    pPag.Controls.Remove(pPag.FindControl(ScriptReportUniqueID))
                End If
                pPag.Controls.Add(cUtilMisc.fAux_Script(scriptinicio, ScriptReportUniqueID))


                ' For "R1" the span ID is "Hmyvisualize JasperDiv_R1" without the space, and its
                ' data-visualize attribute is "myvisualizeJasperDiv_R1".
                Dim VSNominal As String = "myvisualizeJasperDiv_" & NombreControlUnico
                Dim MisDatos As New UI.HtmlControls.HtmlGenericControl("span")
                MisDatos.Attributes.Item("class") = "PWRenderJasper"
                MisDatos.ID = "H" & VSNominal
                MisDatos.Style("display") = "none"
                MisDatos.Attributes.Item("data-visualize") = VSNominal

                If pPag.FindControl(MisDatos.ID) IsNot Nothing Then
                    pPag.Controls.Remove(pPag.FindControl(MisDatos.ID))
                End If
                pPag.Controls.Add(MisDatos)

                Return MiJasperDiv

            End If

        Catch ex As Exception
            cUtilMisc.MensajeAlert(ex, MiCom, "Calculo2ControlReportViewer", cApunteGen.eTiposDeAlert.[Error], pPag, "MyBody")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Appends the translated message to MiJasperDiv without clearing it, so repeated calls stack
    ''' several error divs.
    ''' </summary>
    Public Function MostrarMensajeDeError_Sin_Informe(MsjError As String) As WebControls.WebControl

        Dim divErrInVS As New UI.HtmlControls.HtmlGenericControl("div")
        divErrInVS.Attributes.Item("class") = " PWTextError "
        divErrInVS.InnerText = MiCom.GetWord(MsjError, Nothing)
        MiJasperDiv.Controls.Add(divErrInVS)
        Return MiJasperDiv
    End Function

    ''' <summary>
    ''' Adds no behaviour of its own and returns the base class result unchanged.
    ''' </summary>
    Public Overrides Function ObtenerRIInfo(ByRef Mensaje As String) As cReportInfo
        Dim myRI As cReportInfo = MyBase.ObtenerRIInfo(Mensaje)

        Return myRI
    End Function

End Class
