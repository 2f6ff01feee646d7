' Renders a form field as a multi-line TextBox and pairs it with a per-control script built by the
' field's GetScript, loading the TinyMCE library scripts into the page header once. CreateControls
' rebuilds the container, fills the text through AsignarValor, and wires either the asynchronous
' onchange hook or a synchronous postback for calculations. ModificarDatoProceso writes the edited
' text back, truncated to the maximum length and passed through RestituirHTMLParaGuardar.
' CambiarModoSoloLectura reruns CreateControls with the stored options and then resizes the
' control.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Xml
Imports _PWResources.cCalculosEstructuras
Imports System.Web.HttpContext
Imports _PWResources.cAppCSS
Imports _PWResources.cAppScripts
Imports _PWResources.cUtilMisc
Imports _Comunes.cMensaje
Imports _Comunes.cTraduccion
Imports _Comunes.cKeyMultiple
Imports System.Web.HttpCookie
Imports System.Web.HttpContext.Current
Imports _Apunte
Imports _Comunes


Public Class cControlCampoTextHTML
    Inherits cControlCampoTextBox


    ''' <summary>
    ''' ID of the first library script tag. CreateControls looks for it in the header so the two
    ''' library scripts are added only once per page. It is also the prefix of each control's own
    ''' script ID.
    ''' </summary>
    Public Const tinymceminID As String = "tinymceminID"
    Public Const tinymceminLIB As String = "./JsLibs/tinymce/tinymce.min.js"
    Public Const tinymceminJQUERYLIB As String = "./JsLibs/tinymce/jquery.tinymce.min.js"

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

    Public Overrides Sub CreateControls(Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        ' Stores the options so that CambiarModoSoloLectura can call CreateControls again with the
        ' same layout.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        If pCampoFormulario Is Nothing Then Exit Sub

        ' Emptying the container first means a repeated call leaves no earlier TextBox or script
        ' behind.
        Contenedor.Controls.Clear()

        Contenedor.ID = "CONT_" & NombreControlUnico




        T = New TextBox
        Contenedor.Controls.Add(T)

        ' The counter and validator are discarded because this control never adds a character
        ' counter.
        CharCont = Nothing
        fxValidator = Nothing


        'tamano
        T.ID = "TXT_" & NombreControlUnico()
        T.CssClass &= fAux_CSS(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, True, SenialarCambios)
        ' The same read-only flag is passed to GetScript below, so the script and the TextBox
        ' agree.
        T.ReadOnly = Not Editable


        'valor
        AsignarValor()

        'posicion
        If Posicionar Then
            Contenedor.Style("position") = "absolute"
            ' For example, ControlLeft 120 and LeftBase 30 give a left of "150px".
            Contenedor.Style("left") = (ControlLeft + LeftBase).ToString & "px"
            Contenedor.Style("top") = (ControlTop + TopBase).ToString & "px"
        End If

        'cursor 
        T.Style("cursor") = "text"

        'MULTI-LINE
        T.TextMode = TextBoxMode.MultiLine
        If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()

        If pPag.Header.FindControl(tinymceminID) Is Nothing Then
            pPag.Header.Controls.Add(fAux_HeaderScript(tinymceminLIB, pPag.Session.SessionID, tinymceminID))
            pPag.Header.Controls.Add(fAux_HeaderScript(tinymceminJQUERYLIB, pPag.Session.SessionID))
        End If
        ' A header entry carrying this control's script ID is removed, because the fresh script is
        ' added to the container instead.
        If pPag.Header.FindControl(tinymceminID & NombreControlUnico) IsNot Nothing Then
            pPag.Header.Controls.Remove(pPag.Header.FindControl(tinymceminID & NombreControlUnico))
        End If

        Dim sss = DirectCast(CampoFormulario, cCatalogProcesoCampo_TxtHTML).GetScript(T.ID, False, T.ReadOnly)

        Contenedor.Controls.Add(fAux_Script(sss, tinymceminID & NombreControlUnico()))


        ' --- Añadido para cálculos Asíncronos
        Dim xxCalcAsinc As Boolean = False
        ' When asynchronous calculations are enabled and the field triggers them, the postback is
        ' switched off and the JavaScript trigger is appended to onchange. The flag then prevents
        ' the synchronous wiring below.
        If cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) Then
            If CampoFormulario.DisparaCalculo_Asincrono Then
                'Primar el Asíncrono sobre el Síncrono, si el Campo permite ambos
                T.AutoPostBack = False
                T.Attributes("onchange") &= " " & onchanche_jsCode_DispararCalculoAsincrono_()
                xxCalcAsinc = True
            End If
        End If
        '---
        If CampoFormulario.ProvocaCalculo And Not xxCalcAsinc Then
            ' Synchronous calculation: a text change posts back and runs EjecutaCalculo_Event.
            T.AutoPostBack = True
            AddHandler T.TextChanged, AddressOf EjecutaCalculo_Event
        End If

        'VISIBILIDAD
        CambiarModoVisible(EsVisible)
    End Sub


    ''' <summary>
    ''' Uses the data object's display HTML when one exists, otherwise the field default. A default
    ''' that is Nothing or empty leaves the text empty. The function always returns True.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        If Not pDatoProceso Is Nothing Then
            'se usa en el script ffIdEdit_tinyMCE() de tinyMCE.js
            T.Text = DirectCast(pDatoProceso, cDatoProcesoTextHTML).HTMLParaMostrar(CampoFormulario)

        Else
            If (pCampoFormulario.ValorXdefecto <> "" Or pCampoFormulario.ValorXdefecto IsNot Nothing) Then
                T.Text = pCampoFormulario.ValorXdefecto
            Else
                T.Text = String.Empty
            End If
        End If
        Return True
    End Function

    Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        Contenedor.Style("height") = ControlHeight & "px"
        If Not T Is Nothing Then
            ' The container's min-width copies the TextBox width that the base sizing set, so the
            ' container is never narrower than the editor.
            Contenedor.Style("min-width") = T.Style("width")
            T.Style("height") = ControlHeight & "px"
        End If
    End Sub


    Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        MyBase.DimensionarControl_ProporcionesAbsolutas()
        Contenedor.Style("height") = ControlHeight & "px"
        Contenedor.Style("width") = ControlWidth & "px"
        If Not T Is Nothing Then
            T.Style("height") = ControlHeight & "px"
        End If
    End Sub

    ''' <summary>
    ''' Empty override, so no character counter is created for this field.
    ''' </summary>
    Public Overrides Sub AniadirContadorDeCaracteres(MaxChar As Integer, LeftBase As Integer, TopBase As Integer, Posicionar As Boolean)
    End Sub

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Dim R As Boolean

        If Editable Then
            'MaxLength
            Dim xML As Integer = TxtMaxLength
            ' A limit of 0 or less means no truncation. With a limit of 10 and 14 characters of
            ' markup, only the first 10 are kept, cut before the HTML is restored for saving.
            If xML > 0 AndAlso T.Text.Length > xML Then
                T.Text = T.Text.Substring(0, xML)
            End If


            'TextoHTML
            pDatoProceso.ObjValor = DirectCast(pDatoProceso, cDatoProcesoTextHTML).RestituirHTMLParaGuardar(T.Text)
            R = True
        Else
            ' In read-only mode nothing is written, but the call still reports success.
            R = True
        End If
        Return R
    End Function

    ''' <summary>
    ''' Revisa la cadena con la comprobación de cáracteres prohibidos.
    ''' En este caso no reviso nada. EL HTML se modificará.
    '''  SI HAY ERROR: retorna cadena = "" y False.
    ''' </summary>
    ''' <param name="cadena"></param>
    ''' <param name="Mensaje_CaracteresProhibidos">Contendrá los caracteres encontrados: "&lt;. &gt;."</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function ValidarCaracteresProhibidos(cadena As String, ByRef Mensaje_CaracteresProhibidos As String, ExcepcionesPorTipoDeCampo As String) As Boolean
        ' Mensaje_CaracteresProhibidos is left untouched, so callers get no message.
        Dim R As Boolean = True

        Return R
    End Function

    Overrides Sub CambiarModoSoloLectura(SLvalue As Boolean)

        If Contenedor Is Nothing Then Exit Sub

        'El control estará siempre en modo SoloLectura?
        If ForzarSiempreSoloLectura And Not SLvalue Then
            Exit Sub
        End If

        If Not pCampoFormulario Is Nothing Then
            pCampoFormulario.Sololectura_ = SLvalue
        End If

        ' A rebuild happens only when the mode changes. CreateControls replaces the TextBox, so
        ' DimensionarControl must run afterwards to restore the sizes.
        If pSoloLectura <> SLvalue Then

            'Vaciamos los controles (2)
            Contenedor.Controls.Clear()

            'Repintamos
            CreateControls(SLvalue, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)

            'Volvemos a dimensionar
            DimensionarControl()
        End If
    End Sub

    Overrides Sub CambiarModoVisible(value As Boolean)
        MyBase.CambiarModoVisible(value)

        Dim display As String = "none"
        If value Then display = "block"

        If T Is Nothing Then Exit Sub
        ' In ASP.NET a control with Visible False is not rendered at all. Asynchronous calculation
        ' objects therefore hide through CSS so the element stays in the page.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            T.Style("display") = display
        Else
            T.Visible = value
        End If

        If Contenedor IsNot Nothing Then
            If value Then
                ' Removing display, rather than setting it to block, lets the container fall back
                ' to its stylesheet value.
                Contenedor.Style.Remove("display")
            Else
                Contenedor.Style("display") = "none"
            End If
        End If
    End Sub


End Class
