Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes
Imports _PWResources

''' <summary>
''' Campo Combo Abierto
'''     -Tiene un combo y permite teclear un valor
''' </summary>
''' <remarks>Similar a un SelectorAbierto</remarks>
Public Class cControlCampoComboAbierto
    Inherits cControlCampoComboHTML


#Region "Constructor"
    Public Sub New(ByRef P As Page)
        MyBase.New(P)


    End Sub


#End Region

#Region "Propiedades y Variables"
    Protected DivEstablecerValor As HtmlControls.HtmlGenericControl = Nothing
    Protected TxtEstableceValor As TextBox = Nothing
    Protected ImgEstableceValor As ImageButton = Nothing 'Imagen de alta para el combo abierto
    Protected ImgCancelar As HtmlControls.HtmlImage = Nothing 'Imagen de cancelar para el combo abierto


#End Region

    ''' <summary>
    ''' Crea los controles necesarios en tiempo de ejecución haciendo un Add de los mismos  sobre el control padre
    ''' </summary>
    ''' <param name="Ctrl"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            ' The base adds the combo first, so the textbox and icons land after it in the
            ' parent's control list.
            MyBase.AddControls_Generico(Ctrl, SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            '===
            If Editable Then
                '--Override 
                If TxtEstableceValor IsNot Nothing Then
                    Ctrl.Controls.Add(TxtEstableceValor)
                End If

                If ImgEstableceValor IsNot Nothing Then
                    Ctrl.Controls.Add(ImgEstableceValor)
                End If
                If ImgCancelar IsNot Nothing Then
                    Ctrl.Controls.Add(ImgCancelar)
                End If
            End If
        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                '--
                Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoComboAbierto.AddControls[" & NombreControl & "]")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Crea los controles html necesarios para el funcionamiento del componente
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            Dim ClientOnChange As String
            '--22/09/2016 Llamada al creador del combo abierto para q la l dropdown esté rellena si hay valores
            Call MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            '====================================================================================================
            If Not (Editable) Then
                ' Read-only fields get no textbox or icons, and AddControls_Generico then adds
                ' nothing extra.
                Exit Sub
            End If
            '--
            TxtEstableceValor = New TextBox
            ' All three extra controls start hidden; client script shows them when the "-*-" item
            ' is chosen.
            TxtEstableceValor.Style("display") = "none"
            TxtEstableceValor.CssClass = cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, (Not Editable), False)
            ' Starts with the stored typed value, or empty when none has been set.
            TxtEstableceValor.Text = IIf(DatoComboAbierto.HayUnValorEstablecido, DatoComboAbierto.ValorEstablecido, "")
            ' Leaves 36px for the two 16px icons, e.g. ControlWidth 200 gives a 164px textbox.
            TxtEstableceValor.Style("width") = (ControlWidth - 36).ToString & "px"
            TxtEstableceValor.ID = "COMBOABIERTOTXTVALOR_" & NombreControlUnico
            TxtEstableceValor.Style("border-right") = "#ffff00 2px solid"
            TxtEstableceValor.Style("border-top") = "#ffff00 2px solid"
            TxtEstableceValor.Style("border-left") = "#ffff00 2px solid"
            TxtEstableceValor.Style("border-bottom") = "#ffff00 2px solid"

            '--28/06/2016 Se atribuye la clase PWicono para q en IE8 se vea el icono (la clase PWResources está supeditada a la clase PWICONO por un tema de IE8)
            '--------------------------------------------------------------------------------------------------------------------------------------
            ImgEstableceValor = New ImageButton
            '-Añadido para el PW_resources
            ImgEstableceValor.Attributes("class") = " PWicono PWicono_app_control "
            ImgEstableceValor.ImageUrl = cAppIco.UrlIcoXNombre("save.gif", MiCom)
            ImgEstableceValor.Style("display") = "none"
            ' The save icon posts back to the server; the cancel icon below only runs client
            ' script.
            AddHandler ImgEstableceValor.Click, AddressOf EstableceValorComboAbierto_event
            ImgEstableceValor.Style("width") = "16px"
            ImgEstableceValor.ID = "COMBOABIERTOIMGBTNVALOR_" & NombreControlUnico
            '--17/08/2016 Tooltip lanzado en javascript
            cUtilMisc.faux_set_tooltip(pPag, ImgEstableceValor, MiCom.GetWord("¬Establecer valor", Nothing), cUtilMisc.TooltipPosition.top, "")

            '--17/03/2016 Añadido Ticket 15861
            '--22/03/2016 Cambio a imagen para no regenerar el control (y no perder el cursor y el foco al cancelar)
            'Se evitan problemas con el foco y el cursor (al regenerar el control, al aceptar, el foco cae en el control) 
            ImgCancelar = New HtmlControls.HtmlImage
            ImgCancelar.Attributes("class") = " PWicono PWicono_app_control "
            ImgCancelar.Src = cAppIco.UrlIcoXNombre("delete.gif", MiCom)
            ImgCancelar.Style("display") = "none"
            '--
            ImgCancelar.Attributes("onclick") = "javascript:EditarSelectorAbiertoOConaltas('" & NombreControlUnico & "','',true);"
            ImgCancelar.Style("width") = "16px"
            ImgCancelar.Style("cursor") = "pointer"
            ImgCancelar.ID = "COMBOABIERTOIMGBTNCANCEL_" & NombreControlUnico
            ImgCancelar.Alt = MiCom.GetWord("¬Cancelar", Nothing) 'para las pruebas de Mantenimientos automáticos
            '--17/08/2016 Tooltip lanzado en javascript
            cUtilMisc.faux_set_tooltip(pPag, ImgCancelar, ImgCancelar.Alt, cUtilMisc.TooltipPosition.top, "")

            '--
            If Posicionar Then
                TxtEstableceValor.Style("position") = "absolute"
                TxtEstableceValor.Style("left") = (ControlLeft + pLeftBase).ToString & "px"
                TxtEstableceValor.Style("top") = (ControlTop + pTopBase).ToString & "px"
                '--=
                ImgEstableceValor.Style("position") = "absolute"
                ImgEstableceValor.Style("left") = (ControlLeft + pLeftBase + ControlWidth - 16 - 15) & "px"
                ImgEstableceValor.Style("top") = (ControlTop + pTopBase).ToString & "px"
                '--=
                ImgCancelar.Style("position") = "absolute"
                ImgCancelar.Style("left") = (ControlLeft + pLeftBase + ControlWidth - 15) & "px"
                ImgCancelar.Style("top") = (ControlTop + pTopBase).ToString & "px"


            End If
            '-----------------------------------------------------------------------
            'GESTION DEL ONCHANGE DEL COMBO BASE
            '---
            ClientOnChange = DropD.Attributes("onchange")
            ' A combo with no handler yields Nothing here, which would break the Contains and
            ' Replace calls below.
            If ClientOnChange Is Nothing Then ClientOnChange = ""
            ' CreateControls can run more than once on the same DropD; this check stops the
            ' handler from being wrapped twice.
            If Not ClientOnChange.Contains("EditarSelectorAbiertoOConaltas") Then
                '--Si se navega sobre un valor ya establecido no se puede alterar
                DropD.Attributes("onchange") = "javascript:EditarSelectorAbiertoOConaltas('" & NombreControlUnico & "','" & ClientOnChange.Replace("javascript:", "").Replace("'", """") & "',false);"
            End If

        Catch ex As Exception
            ' A failure here can leave the textbox and icons unset; the null checks elsewhere
            ' allow for that.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                '--
                Call cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoComboAbierto.CreateControls[" & NombreControl & "]")
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Adds the "-*-" item to the base list, showing either the stored typed value or a prompt to
    ''' set one.
    ''' </summary>
    Protected Overrides Function pItemsCombo(ByVal ForzarRefresco As Boolean) As Collection
        Dim iRe As Collection = MyBase.pItemsCombo(ForzarRefresco)
        '---
        If DatoComboAbierto Is Nothing Then
            ' Without a combo data object the list is returned unchanged, with no typed-value
            ' item.
            Return iRe
        End If
        '---
        Dim MiItemAbierto As New cCatalogItem
        MiItemAbierto.Clave = "-*-"
        If Not DatoComboAbierto.HayUnValorEstablecido Then
            MiItemAbierto.Nombre = "[" & MiCom.GetWord("¬Establecer valor", Nothing) & "]"
        Else
            MiItemAbierto.Nombre = DatoComboAbierto.ValorEstablecido
        End If
        '--
        If iRe.Contains("-*-") Then
            iRe.Remove("-*-")
        End If

        iRe.Add(MiItemAbierto, MiItemAbierto.Clave)

        Return iRe
    End Function

    ''' <summary>
    ''' Devuelve el objeto que almacena los datos de ComboAbierto
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property DatoComboAbierto() As cDatoProcesoComboAbierto
        Get
            '--
            Dim iRe As cDatoProcesoComboAbierto = DatoProceso
            '--
            Return iRe
        End Get
    End Property


#Region "Manejadores de eventos"

    Public Sub EstableceValorComboAbierto_event(ByVal Sender As Object, ByVal E As ImageClickEventArgs)
        ' An empty box acts as a cancel: the last stored value is restored instead of being
        ' overwritten with blank.
        If TxtEstableceValor.Text = "" Then
            'Feature 45820: [Rendimiento e imagen] No regenerar el control catálogo al pulsar en la 'x'
            If DatoComboAbierto.ValorEstablecido = "" Then
                ' Nothing was ever stored, so the selection is cleared rather than left on the
                ' "-*-" prompt.
                DropD.SelectedIndex = -1
            End If
            '--
            TxtEstableceValor.Text = DatoComboAbierto.ValorEstablecido
        Else

            Dim Mensaje As String = String.Empty
            ' Rejected text (for example forbidden characters) is logged and shown as an alert,
            ' but the field is still marked Tocado.
            If Not EstableceValorComboAbierto_(Mensaje, True) Then
                '--
                Call cUtilMisc.LogErrorYAlert(Me, Mensaje, MiCom, "EstableceValorComboAbierto_event[" & NombreControl & "]", pPag, "Mybody")
            End If
            '---
            Call Tocado()
        End If
    End Sub

#End Region

#Region "Métodos públicos y exclusivos"


    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        '--
        '-Si no hay valor seleccionado y, sin embargo, está introducido el Campo de texto del combo abierto se presupone que lo ha 
        'establecido pero no pulsó en la flecha saliente para establecerlo
        If DropD.Value = "-*-" Then
            If TxtEstableceValor IsNot Nothing AndAlso Not EstableceValorComboAbierto_(Mensaje) Then Return False
        End If
        '--
        '--
        If Not MyBase.ModificarDatoProceso(Mensaje) Then Return False
        '-Añadido porque por defecto el valor del Item está en el Id. 
        '--15/10/2015 Revisión probándolo tras el paso de campos combo a HTML5 
        If DropD.Value = "-*-" Then
            Dim MiItem As ListItem = DropD.Items(DropD.SelectedIndex)
            If MiItem IsNot Nothing Then
                DatoComboAbierto.ValorEstablecido = MiItem.Text
            End If
        End If
        '--
        Return True
    End Function


    ''' <summary>
    ''' Se usa para establecer el valor de un combo abierto (no combo) en el DatoProceso
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function EstableceValorComboAbierto_(ByRef Mensaje As String, Optional ByVal SeEjecutaCalculo As Boolean = False) As Boolean
        '--
        If TxtEstableceValor Is Nothing Then Return False
        '
        If Not Me.ValidarCaracteresProhibidos(TxtEstableceValor.Text, Mensaje) Then Return False
        '--
        DatoComboAbierto.ValorEstablecido = TxtEstableceValor.Text
        '---SELECCIONADO EL ITEM (ojo, el valor del Item no se almacena en su valor sino que es el ID)
        For Each MiItem As ListItem In DropD.Items
            If MiItem.Value = "-*-" Then
                '--HTML5 No estoy seguro de esto
                MiItem.Text = DatoComboAbierto.ValorEstablecido
                '-#
                '--No es lo limpio porque, en realidad el control es Tocado
                If CampoFormulario.ProvocaCalculo And SeEjecutaCalculo Then Call EjecutaCalculo_()
                Return True
            End If
        Next
        '--
        Return False
    End Function


#End Region

End Class
