Imports _Apunte
Imports System.Web.UI
Imports _PWResources
Imports System.Web.UI.WebControls


''' <summary>
''' Field for choosing an employee. It has a read-only box with the name, a hidden contract id, and
''' buttons that open the selector in an iframe or clear the choice.
''' </summary>
Public Class cControlCampoSelectorEmpleado
    Inherits cControlCampoBaseSelectoresVarios

#Region "Declaraciones"

    ''' <summary> Abre el editor de texto </summary>
    Protected BtEdit As HtmlControls.HtmlImage

    ''' <summary> Cancela la edicion en el editor de texto </summary>
    Protected BtEditCancel As HtmlControls.HtmlImage

    Public Const MOSTRAREDITOREDITOR As String = "document.getElementById(element)"

#End Region

    Public Sub New(ByRef P As System.Web.UI.Page)

        MyBase.New(P)


    End Sub


    ''' <summary>
    ''' Chooses which control to build. The mode comes from the field's selemp_mode property, then
    ''' the CONFIG_SELECTOR_DE_EMPLEADOS_MODO setting, then "classic". The autocomplete control is
    ''' returned only when the mode is "autocomplete", CONFIG_JQUERY_UI_VERSION is at least 12 (12
    ''' when unset) and the browser is newer than Internet Explorer 8. Every other case gets the
    ''' classic selector.
    ''' </summary>
    Public Shared Function getApropiatecontrolSelectorEmpleado(ByVal aCom As _Apunte.cComunArea, ByVal aCampo As _Apunte.cCatalogProcesoCampo, ByVal aPag As System.Web.UI.Page) As cControlCampo
        Dim SelEmpmode As String = DirectCast(aCampo, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueSTR("selemp_mode", aCom.Get_ConfigValue2String("CONFIG_SELECTOR_DE_EMPLEADOS_MODO", "classic"))
        If SelEmpmode = "autocomplete" AndAlso aCom.Get_ConfigValue2LongValue("CONFIG_JQUERY_UI_VERSION", 12) >= 12 Then
            If Not cUtilMisc.EsExplorer8_O__Menor(aPag) Then 'los navegadores que caen en EsExplorer8_O__Menor son los que no soportan la 4ª posibilidad (autocomplete)
                Return New cControlCampoSelectorEmpleadoAutocomplete(aPag)
            Else : Return New cControlCampoSelectorEmpleado(aPag)
            End If
        Else : Return New cControlCampoSelectorEmpleado(aPag)
        End If
    End Function
#Region "Controles visuales"

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, _
                                                Optional ByVal Posicionar As Boolean = True, _
                                                Optional ByVal IncluirLabel As Boolean = True, _
                                                Optional ByVal TopBase As Integer = 0, _
                                                Optional ByVal LeftBase As Integer = 0, _
                                                Optional ByVal EsVisible As Boolean = True)

        'Guardo las opciones para poder restablecerlas cuando se haga un postback
        Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        ' Cleared because CreateControls runs again on postback with the stored options.
        Me.Contenedor.Controls.Clear()
        'He incluido esto para que los cotroles estén alineados en altura
        'con esto lo coloco todo a la misma altura
        Me.Contenedor.Style("white-space") = "nowrap"
        Me.Contenedor.Style("vertical-align") = "top"
        Me.Contenedor.Attributes("class") = Me.CampoFormulario.cssClass_Modif

        Me.Contenedor.Style("width") = Me.ControlWidth & "px"

        'cntenedor de la cajita de texto y del boton
        Dim dContenedor As New HtmlControls.HtmlGenericControl("span")

        'Caja de texto para el id
        Me.T = New TextBox

        Me.T.ID = "TXT_" & Me.NombreControlUnico
        Me.T.CssClass = cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, _
                                        Me.CampoFormulario.ConError.EsError, _
                                        Not Me.Editable, SenialarCambios())

        'cambio hecho para explorer antigüo
        Me.T.ReadOnly = True


        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            ' Older Internet Explorer gets fixed widths, and when editable the text box leaves
            ' room for two buttons. Example: width 200 and button width 20 give a 160 px box and a
            ' 40 px button span. Read-only gives the box the full width and the span zero.
            Dim PX As Integer = IIf(Me.Editable, Me.ControlWidth - Me.Ancho_Boton * 2, Me.ControlWidth)
            Me.T.Style.Add("width", PX & "px")
            dContenedor.Style.Add("max-width", Me.ControlWidth - PX & "px")
            dContenedor.Style.Add("width", Me.ControlWidth - PX & "px")

        End If

        Me.T.TextMode = TextBoxMode.SingleLine

        'boton para abrir el observador
        If Me.Editable Then
            Me.BtOpen = New ImageButton
            Me.BtOpen.ID = "IMGBTOPENDIALOG_" & Me.NombreControlUnico
            cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtOpen, Me.MiCom.GetWord("¬Seleccionar", Nothing), cUtilMisc.TooltipPosition.top, "")
            Me.BtOpen.ImageUrl = cAppIco.UrlIcoXNombre("campo_buscar.gif", Me.MiCom)
            Me.BtOpen.Style.Add("cursor", "pointer")
            ' Shows the waiting screen on the client before the postback.
            Me.BtOpen.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BtOpen.Click, AddressOf Me.AddEmpleado

            'boton para vaciar el campo
            Me.BtDel = New ImageButton
            Me.BtDel.ID = "IMGBTBORRAR_" & Me.NombreControlUnico
            cUtilMisc.faux_set_tooltip(Me.pPag, Me.BtDel, Me.MiCom.GetWord("¬Eliminar", Nothing), cUtilMisc.TooltipPosition.top, "")
            Me.BtDel.ImageUrl = cAppIco.UrlIcoXNombre("campo_limpiar.gif", Me.MiCom)
            Me.BtDel.Style.Add("cursor", "pointer")
            Me.BtDel.OnClientClick = "javascript:PantallaEnEspera('');"
            AddHandler Me.BtDel.Click, AddressOf Me.DeleteElementoSeleccionado

            'boton auxiliar
            Me.BtAUX = New Button
            Me.BtAUX.ID = "IMGBTAUX_" & Me.NombreControlUnico
            Me.BtAUX.Style.Add("display", "none")
            AddHandler Me.BtAUX.Click, AddressOf Me.ContraerPantallaModal
        End If

        'Cajita oculta para guardar el valor del idregistrodato, idcontrato ID del objeto que se va a tratar
        Me.HiddIDElemento = New HiddenField
        Me.HiddIDElemento.ID = "HIDDCONTRATO_" & Me.NombreControlUnico


        Me.Contenedor.Controls.Add(Me.HiddIDElemento)

        ' Must come after T and HiddIDElemento are created, because AsignarValor writes both.
        Me.AsignarValor()

        'Agrego el texto al contenedor
        Me.Contenedor.Controls.Add(Me.T)

        dContenedor.Attributes("class") = " input-group-addon  PWControlSelector_Btns "
        Me.Contenedor.Controls.Add(dContenedor)

        If Me.Editable Then
            'Agrego el boton al contenedor
            dContenedor.Controls.Add(Me.BtOpen)
            dContenedor.Controls.Add(Me.BtDel)
            dContenedor.Controls.Add(Me.BtAUX)
        End If
        ' Position uses the bases passed to this call.
        If Posicionar Then
            Me.Contenedor.Style("position") = "absolute"
            Me.Contenedor.Style("left") = (Me.ControlLeft + LeftBase).ToString & "px"
            Me.Contenedor.Style("top") = (Me.ControlTop + TopBase).ToString & "px"

        End If
        Me.CambiarModoVisible(EsVisible)
    End Sub

#End Region

    ''' <summary> cargar el objeto al control visual. </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        'cajita de texto deshabilitada, aunque se puede modificar en el futuro si se quiere editar el valor de la clase o cambiarlo.
        Me.T.Text = String.Empty

        'Cajita del sistema con estilo de no visible.
        'Se guardará el ID del objeto para pasar sus valores a otros controles
        'aquí debe estar siempre el idregistrodatos, IDcontrato, ID de el objeto
        Me.HiddIDElemento.Value = String.Empty


        ' Both fields were reset above, so a missing dato proceso or a null ObjValor leaves the
        ' text and the id empty.
        If Me.DatoProcesoEmpleado IsNot Nothing Then

            If Me.DatoProcesoEmpleado.ObjValor Is Nothing Then
                Me.T.Text = String.Empty
                'Cajita del sistema con estilo de no visible.
                Me.HiddIDElemento.Value = String.Empty
            Else
                ' Shows the full name but stores the contract id, which Dato2Compare2String later
                ' turns back into a name.
                Me.T.Text = DirectCast(Me.DatoProcesoEmpleado.Empleado, cEmpleadoBase).NombreCompleto
                Me.HiddIDElemento.Value = DirectCast(Me.DatoProcesoEmpleado.Empleado, cEmpleadoBase).IDContrato
            End If

        End If

        Return True

    End Function

    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            ' With no dato proceso the field counts as empty. Otherwise its IsNull decides.
            If Me.DatoProcesoEmpleado Is Nothing Or Me.DatoProcesoEmpleado Is System.DBNull.Value Then
                Return True
            Else : Return Me.DatoProcesoEmpleado.IsNull
            End If
        End Get
    End Property


    ''' <summary> [Prioridad a Redefinir] DAto de proceso, convertido al tipo adecuado, para poder ser mas fácilmente usado en el codigo del control
    ''' Debe ser redefinida en todos los controles que usen un tipo especifico de dato proceso</summary>
    ''' <remarks>A diferencia de los demas dato proceso de empleado es un objeto de negocio.</remarks>
    Public ReadOnly Property DatoProcesoEmpleado() As cDatoProcesoEmpleado
        Get
            ' A dato proceso of another type raises InvalidCastException, while Nothing passes
            ' through as Nothing.
            Return DirectCast(Me.pDatoProceso, cDatoProcesoEmpleado)
        End Get
    End Property


    ''' <summary>Convierte el valor del proceso de la propiedad guardada, a un string que será el usado para el envio de mail de campos modificados </summary>
    Public Overrides Function Dato2Compare2String() As String
        Try

            ' Returns an empty string when changes are not being flagged. Otherwise the stored
            ' contract id is turned into the employee name.
            If Not Me.SenialarCambios() Then Return ("")

            Dim pIDContrato As String = Me.MiControlFormularioContenedor.Datos2Compare(DatoProceso.Nombre).ToString.Trim

            Return _Apunte.cEmpleado.NombreXId(DirectCast(Me.MiFormulario, _Apunte.cClaseBaseConBd).BaseDatos, pIDContrato)

        Catch ex As Exception
            Return ("")
        End Try
    End Function


    ''' <summary>Carga la capa de carga del selector de empleados y carga su contenido</summary>
    Protected Overridable Sub AddEmpleado(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Try


            'Creo el input y el css para visualizar el iframe
            'Creo el iframe
            '--------------------------------------------------

            Me.IFrame = New HtmlControls.HtmlGenericControl("iframe")
            Me.IFrame.ID = Me.NombreIframe
            Me.IFrame.Style("width") = "100%"
            Me.IFrame.Style("height") = "100%"
            Me.IFrame.Style("left") = String.Empty 'La posición está dada por el div
            Me.IFrame.Style("top") = String.Empty 'La posición está dada por el div
            Me.IFrame.Attributes("scrolling") = "yes"


            'Asigno la variable de intercambio
            Me.pPag.Session.Add(StrVariableDeIntercambio(), Me.DatoProcesoEmpleado.Empleado)

            Dim lPreBusqueda As String = String.Empty

            Dim error_abrumi As String = String.Empty

            'validamos los caracteres prohibidos para evitar inyección de codigo
            If Not Me.ValidarCaracteresProhibidos(lPreBusqueda, error_abrumi, Me.CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO) Then
                ' no pasó las pruebas de inyección de código -> lo abortamos 
                Call cUtilMisc.LogErrorYAlert(Me, error_abrumi, Me.MiCom, "cControlCampoSelectorEmpleado.AddEmpleado[" & Me.NombreControl & "]", Me.pPag, "Mybody")
                Return

            End If


            ' Query string for the selector page. Example: IdRegistroDatos 57 and unique name
            ' "F_Emp" give identif=57_F_Emp and DatoEmpleado=PROCESO_57_INTERCAMBIO.
            ' campoforzarpostback names the hidden auxiliary button.
            Me.IFrame.Attributes("src") = "./WFSelectorEmpleados.aspx?modo=1" & _
                                          IIf(_Comunes.cUtilCadena.IsNull(lPreBusqueda), "", "&prebusqueda=" & cUtilMisc.SaniticeParametro(lPreBusqueda)) & _
                                          "&identif=" & Me.DatoProcesoEmpleado.IdRegistroDatos & "_" & Me.NombreControlUnico & _
                                          "&campoforzarpostback=" & Me.BtAUX.ID & _
                                          "&DatoEmpleado=" & Me.StrVariableDeIntercambio()

            'pasando parámetros QS de rol del campo -> para que preseleccione sólo entre esos roles los empleados del campo a elegir.
            Dim strrole As String = Me.CampoFormulario.PropiedadesAvanzadas.ValorXClave("userrol", Me.MiCom)
            ' A numeric userrol limits the choice by role, and the agenda is added only when an
            ' origin process exists. Otherwise the usersql query, after variable substitution, is
            ' handed over through the ParametroDeUnUso session entry.
            If Not _Comunes.cUtilCadena.IsNull(strrole) And IsNumeric(strrole) Then
                Me.IFrame.Attributes("src") &= "&rol=" & strrole
                Dim pro As cProceso = Me.MiFormulario.BuscarProcesoOrigen
                If pro IsNot Nothing Then
                    Me.IFrame.Attributes("src") &= "&agenda=" & pro.AgendaId
                End If
            Else
                ' security hole!! -> un useruser para el campo pondrá una sentencia sql que resulte en la lista de los usuarios autorizados para ese campo en ese contexto...
                Dim strsqluser As String = Me.CampoFormulario.PropiedadesAvanzadas.SQLxClave("usersql")
                Dim pro As cProceso = Me.MiFormulario.BuscarProcesoOrigen
                Dim agenda As cAgenda = Nothing
                Dim cp As cCatalogProceso = Nothing
                If pro IsNot Nothing Then
                    agenda = pro.Agenda
                    cp = pro.CatalogProceso
                End If
                strsqluser = _Apunte.cUtilSustituirVariables.SustituirVariables(Me.MiCom, strsqluser, agenda, Nothing, cp, Me.MiFormulario)

                Me.pPag.Session.Item("ParametroDeUnUso") = strsqluser

            End If


            Dim Capa As HtmlControls.HtmlGenericControl = CType(Me.pPag.FindControl("DivCapaModal"), HtmlControls.HtmlGenericControl)
            Dim txtModales As HtmlControls.HtmlInputHidden = CType(Me.pPag.FindControl("Hidden_IndicativoModal"), HtmlControls.HtmlInputHidden)

            ' The hidden field holds the stack of open modal ids. The iframe id is pushed only
            ' when it is not already on top, so repeated clicks do not stack the same dialog
            ' twice.
            Dim SM As New _Comunes.cStringStack(txtModales.Value)

            If SM.Peek.Value <> Me.IFrame.ID Then
                SM.Push(New _Comunes.cStringStackItem(Me.IFrame.ID))
                txtModales.Value = SM.ToString
            End If

            ' The modal layer holds only this iframe, and its inline width and height are dropped
            ' so no size from earlier content stays.
            Capa.Controls.Clear()
            Capa.Controls.Add(Me.IFrame)

            Capa.Style.Remove("width")
            Capa.Style.Remove("height")

            ' Marks the control as changed.
            Me.Tocado()
            'Este es el único selector que funciona con un solo boton y un solo click y el iframe que chupa el cambio es el de detalle de empleado

        Catch ex As Exception


            'El evento da de alta el objeto empleado, y lo introduce en la proxyStateserver
            '[el server proxy no tiene ningún mecanismo para purgar o borrar ítems de la session (Si los hay mal documentados)]
            'Hay que asegurarse de que los objetos que se introducen en el serverstate, se eliminan
            'Deberían pertenecer a la session creada anteriormente.
            'Lo tenemos catalogado porque aunque pasen los años 
            '¡¡pueden ser una caga!!
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "cControlCampoSelectorEmpleado.AddEmpleado[" & Me.NombreControl & "]", Me.pPag, "Mybody")
        End Try

    End Sub


    ''' <summary>Nombre que se usa para la vairable de intercambio por session</summary>
    Protected Overrides Function StrVariableDeIntercambio() As String
        Try
            ' Example: IdRegistroDatos 57 gives "PROCESO_57_INTERCAMBIO". An empty string is
            ' returned when the name cannot be built, for instance when there is no dato proceso.
            StrVariableDeIntercambio = "PROCESO_" & Me.DatoProcesoEmpleado.IdRegistroDatos & "_INTERCAMBIO"
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
