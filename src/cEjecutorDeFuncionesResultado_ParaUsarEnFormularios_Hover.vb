Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Comunes
Imports System.IO

''' <summary>
''' Version Light para poder usar en el MMHover, y poder pedir datos en pantallas flotantes 
''' </summary>
Public Class cEjecutorDeFuncionesResultado_ParaUsarEnFormularios_Hover
    Inherits cEjecutorDeFuncionesResultado_ParaUsarEnFormularios
    ''' <summary>
    ''' The outcome goes into Resultado, AnchoHtml and AltoHtml, which the caller sends to the
    ''' floating box instead of adding it to the page.
    ''' </summary>
    Public MiCtrlED As cControlElementoDiseno = Nothing

    ''' <summary>
    ''' Resultado final, el q se podrá enviar al hover
    ''' </summary>
    ''' <remarks></remarks>
    Public Resultado As String = ""
    Public AnchoHtml As Integer = 0
    Public AltoHtml As Integer = 0
    ''' <summary>
    ''' Used as a suffix for the container id and passed on to the form builder, so each floating
    ''' form gets its own ids.
    ''' </summary>
    Public IdSecuencial As String = Nothing

    ''' <summary>
    ''' Version Light para poder usar en el MMHover, y poder pedir datos en pantallas flotantes 
    ''' </summary>
    ''' <param name="ControlFormulariocontenedor"></param>
    ''' <param name="ControlElementodisenio"></param>
    ''' <param name="Pagina"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ControlFormulariocontenedor As cControlFormulario, ByVal ControlElementodisenio As cControlElementoDiseno, ByVal Pagina As System.Web.UI.Page, aIdSecuencial As String)
        MyBase.New(ControlFormulariocontenedor, Pagina)
        MiCtrlED = ControlElementodisenio
        IdSecuencial = aIdSecuencial
    End Sub

    ''' <summary>
    ''' True means the action was handled here. False passes it on to the next handler in the chain.
    ''' </summary>
    Public Overrides Function EjecutarFuncionResultado(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean
        Continuar = True
        Dim Ok As Boolean = False
        aMensaje = ""
        Select Case aFuncResultadoCalculo.TiPoFuncion
            Case cAccionResultadoCalculo.eTipoFuncion.LightAbrirFormulario
                Ok = pAccionLightOpenForm(aFuncResultadoCalculo, aMensaje)
                Continuar = False 'Delante de un open form, nincontinuar con otros procesos
            Case cAccionResultadoCalculo.eTipoFuncion.LightInfo
                Ok = pAccionLightInfo(aFuncResultadoCalculo, aMensaje)
                Continuar = True
            Case Else
                'Seguimos la cadena x si la hubiere
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Versión light para la caja flotante de MMHover
    ''' </summary>
    ''' <param name="aFuncResultadoCalculo">--------------</param>
    ''' <returns>Html del formulario creado a devolver a parte de cliente</returns>
    ''' <remarks>Solo abrir formulario</remarks>
    Protected Function pAccionLightOpenForm(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        Dim divControlFormularioCreado As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")

        Dim aNbFormulario As String = String.Empty
        Dim DtoXDefecto As String = String.Empty
        ' With no parameters nothing is rendered, and Resultado keeps its previous value.
        If aFuncResultadoCalculo.Parametros.Length <= 0 Then
            Return False
        Else
            ' Parameter 0 is the form name, trimmed and lowercased. Parameter 1, when present, is
            ' the default data passed to the load.
            If aFuncResultadoCalculo.Parametros.Length > 0 Then aNbFormulario = aFuncResultadoCalculo.Parametros(0).Trim.ToLower()
            If aFuncResultadoCalculo.Parametros.Length > 1 Then DtoXDefecto = aFuncResultadoCalculo.Parametros(1).Trim()
        End If

        Dim MiFormulario = New cCatalogFormulario(MiCom)
        If Not MiFormulario.LoadXNombre(aNbFormulario, Nothing, True, True, DtoXDefecto, "", True) Then
            ' A missing form still yields HTML, because Resultado holds the message, while the
            ' function returns False.
            DevolverTexto(MiCom.GetWord("¬El formulario no existe(" & aNbFormulario & ")", Nothing))
            Return False
        End If

        'Un formulario de un solo nivel
        Dim MiControl = cUtilForm.CrearControlFormulario_(MiFormulario, divControlFormularioCreado, MiPagina, True, "DivControlFormulario_SEC" & IdSecuencial, Nothing, False, False, False, False, Nothing, IdSecuencial)

        ' The width comes from the form, for example Anchoform 400 gives "400px". Width and height
        ' are also kept for sizing the box.
        divControlFormularioCreado.Style.Item("width") = MiControl.Anchoform & "px"
        AnchoHtml = MiControl.Anchoform
        AltoHtml = MiControl.Altoform
        Resultado = RenderizarControl(divControlFormularioCreado)

        Return True
    End Function

    ''' <summary>
    ''' Versión light para la caja flotante de MMHover
    ''' </summary>
    ''' <param name="aFuncResultadoCalculo">--------------</param>
    Protected Function pAccionLightInfo(ByRef aFuncResultadoCalculo As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
        DevolverTexto(aFuncResultadoCalculo.Parametro(0, Nothing))
        Return True
    End Function

    Protected Sub DevolverTexto(ByVal Texto As String)
        Dim divControlFormularioCreado2 As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
        ' InnerText is HTML-encoded, so any markup in the message shows as plain text.
        divControlFormularioCreado2.InnerText = Texto
        Resultado = RenderizarControl(divControlFormularioCreado2)
    End Sub

    Protected Function RenderizarControl(ByVal C As System.Web.UI.Control) As String
        Dim stringWriter As StringWriter = New StringWriter()
        Dim htmlTextWriter As Html32TextWriter = New Html32TextWriter(stringWriter)
        C.RenderControl(htmlTextWriter)
        ' Closing flushes the writer before the text is read.
        htmlTextWriter.Close()
        ' This local hides the Resultado field, so the callers assign the field themselves.
        Dim Resultado As String = stringWriter.ToString()
        Return Resultado
    End Function

End Class
