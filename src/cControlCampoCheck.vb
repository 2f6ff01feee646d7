' Renders a form field as one ASP.NET CheckBox and moves its checked state to and from the process
' data object. AddControls_Generico runs CreateControls, which stores the last options, adds
' change tracking, loads the value through AsignarValor, and sets the ID, CSS, position and width.
' CreateControls then picks either a client-side asynchronous calculation hook or a server
' AutoPostBack handler. The optional label and the checkbox are then added to the container.
' ModificarDatoProceso writes the state back.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Comunes
Imports _Apunte

Public Class cControlCampoCheck
    Inherits cControlCampo

    ''' <summary>
    ''' Created with the instance and shared by every method; CreateControls reconfigures this same
    ''' box, so onclick code appended with &amp;= builds up if it runs more than once.
    ''' </summary>
    Protected Chk As New CheckBox

    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub


    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            'ANTES DE CREAR EL CONTROL GUARDO EN VARIABLES DE LA INSTACIA LA ULTIMA CONFIGURACION RECIBIDA.
            'DE ESTA FORMA APLICAREMOS LA NUEVA CONFIGURACION AL CONTROL 
            '(ES MUY ÚTIL PARA CAMBIAR ALGUNA PROPEDAD AL CONTROL SIN NECESIDAD DE VOLVER A RECIBIR TODOS LOS PARAMETROS)
            '
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' The label is added first so it comes before the checkbox in the container's control
            ' order.
            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Chk)
            ' In flow layout fields are separated by a line break, except in repeater-item view
            ' mode, where they stay inline.
            If Posicionar = False And (ModoRenderizacion <> _Apunte.cCatalogFormulario.eModoRenderizacion.formularioRepeaterItem_vista) Then fAux_SaltoLinea(Ctrl)

        Catch ex As Exception
            ' Exceptions recognised by p_Es_Excepcion_X_ViewState are ignored; any other gets the
            ' control name added as context.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoCheck.AddControls[" & NombreControl & "]")
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' Without a field definition nothing is configured and the checkbox keeps its constructed
        ' state.
        If pCampoFormulario Is Nothing Then Exit Sub

        'ANTES DE CREAR EL CONTROL GUARDO EN VARIABLES DE LA INSTACIA LA ULTIMA CONFIGURACION RECIBIDA.
        'DE ESTA FORMA APLICAREMOS LA NUEVA CONFIGURACION AL CONTROL 
        '(ES MUY ÚTIL PARA CAMBIAR ALGUNA PROPEDAD AL CONTROL SIN NECESIDAD DE VOLVER A RECIBIR TODOS LOS PARAMETROS)
        '
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()
        AsignarValor()
        Chk.Text = ""
        Chk.ID = "CHK_" & NombreControlUnico
        If SenialarCambios() Then
            ' Example: editable, mandatory and flagged for changes gives " PWCheckBox_mark
            ' PWCheckBoxObligatorio "; a non-editable box gets only the disabled class, whatever
            ' Obligatorio_ says.
            Chk.CssClass = IIf(Editable, " PWCheckBox_mark " & IIf(pCampoFormulario.Obligatorio_, " PWCheckBoxObligatorio ", ""), " PWCheckBoxDisabled_mark ")
        Else
            Chk.CssClass = IIf(Editable, " PWCheckBox " & IIf(pCampoFormulario.Obligatorio_, " PWCheckBoxObligatorio ", ""), " PWCheckBoxDisabled ")
        End If
        Chk.Enabled = Editable

        If Posicionar Then
            Chk.Style.Item("position") = "absolute"
            Chk.Style.Item("left") = (ControlLeft + LeftBase).ToString & "px"
            Chk.Style.Item("top") = (ControlTop + TopBase).ToString & "px"
        End If
        Chk.Style.Item("width") = ControlWidth.ToString & "px"

        Dim ConEventoAutoPostBack_Calculo_Asincrono As Boolean = False
        ' With asynchronous calculations enabled and this field triggering one, postback is
        ' switched off and the JS trigger is appended to any existing onclick, such as the
        ' change-tracking code, so both run on click.
        If cUtilMisc.Habilitado_CalculosAsincronos(MiCom, pPag) AndAlso CampoFormulario.DisparaCalculo_Asincrono() Then
            Chk.AutoPostBack = False
            With Chk.Attributes
                .Item("onclick") &= " " & onchanche_jsCode_DispararCalculoAsincrono_()
            End With
            ConEventoAutoPostBack_Calculo_Asincrono = True
        End If

        ' Server-side path: a field that causes a calculation posts back on each toggle and runs
        ' EjecutaCalculo_Event, but only when the asynchronous path was not taken, so one click
        ' never triggers both.
        If pCampoFormulario.ProvocaCalculo And Not ConEventoAutoPostBack_Calculo_Asincrono Then
            Chk.AutoPostBack = True
            AddHandler Chk.CheckedChanged, AddressOf EjecutaCalculo_Event
        End If
        CambiarModoVisible(EsVisible)
    End Sub

    ''' <summary>
    ''' Examples: Nothing or DBNull gives False, a Boolean is returned as is, "0", "" and blanks
    ''' give False, and any other value, including "1", "N" or the string "false", gives True.
    ''' </summary>
    Private Function Object2Boolean(ByVal Obj As Object) As Boolean
        If Obj Is Nothing Or Obj Is DBNull.Value Then Return False
        If TypeOf Obj Is Boolean Then Return Obj
        If Obj.ToString.Trim = "0" Or Obj.ToString.Trim = "" Then Return False
        Return True
    End Function

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Stores a Boolean, not text or a number, and expects pDatoProceso to be set.
        pDatoProceso.ObjValor = Chk.Checked
        Return True
    End Function

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        ' Process data wins over the default, which is used only when it is not empty; if neither
        ' exists, Chk.Checked is left as it was.
        If pDatoProceso IsNot Nothing Then
            Chk.Checked = Object2Boolean(pDatoProceso.ObjValor)

        ElseIf pCampoFormulario.ValorXdefecto IsNot Nothing AndAlso (pCampoFormulario.ValorXdefecto <> "") Then
            Chk.Checked = Object2Boolean(pCampoFormulario.ValorXdefecto)

        Else
            'No hay datoproceso NI valorxdefecto
            'NO HAGO NADA

        End If

        Return True
    End Function

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Chk Is Nothing Then Exit Sub

        ' On asynchronous-calculation pages the box is hidden with CSS display, so it is still
        ' rendered and client script can find it; Visible = False would leave it out of the
        ' output.
        If SoyObjetoDeCalculo_Asincrono Then
            Chk.Style.Item("display") = IIf(value, "inline", "none")
        Else
            Chk.Visible = value
        End If
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Chk Is Nothing Then Exit Sub
        ' When read-only is forced, requests to make the box editable are ignored, while requests
        ' to make it read-only still apply.
        If ForzarSiempreSoloLectura And (SLvalue = False) Then Exit Sub

        'SI NO ESTA EN SOLO LECTURA PERO LO QUIERO FORZAR
        If (pCampoFormulario IsNot Nothing) Then pCampoFormulario.Sololectura_ = SLvalue
        Chk.Enabled = Not SLvalue
    End Sub


    'Ocurre cuando el usuario Modifica el contenido del Control
    Public Overrides Sub AniadirControlDeCambios()
        If Not ComprobarCambiosAntesDeSalir Then Exit Sub

        With Chk.Attributes
            ' Each click sets the hidden touch field to '1', marking the form as modified.
            .Item("onclick") &= " getElementById('" & Ref2HiddenControlTouch.ID & "').value='1'; "
        End With

    End Sub

    Public Overrides Function Dato2Compare2String() As String
        Try
            ' Returns "" when changes aren't flagged; otherwise a stored "" or "0" shows as "No"
            ' and anything else as "Sí". Any exception, such as a missing entry, also yields "".
            If SenialarCambios() = False Then Return ""
            Dim v As String = MiControlFormularioContenedor.Datos2Compare(DatoProceso.Nombre).ToString.Trim
            Return IIf(v = "", "No", IIf(v = "0", "No", "Sí"))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' The generated JS reads the box and, when the value is not null, pushes an object with
        ' the column name as @id and the value as @valor onto Bloque.Formulario.campo; single
        ' quotes in the column name are doubled before embedding.
        Return "" & _
                        "CValue=get_cControlCampoCheckBox('" & NombreControlUnico & "'); " _
                            & "if(CValue!=null) { dato = new Object(); dato['@id']='" + DatoProceso.fColumnName.Replace("'", "''") + "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato); }" & vbCrLf
    End Function

End Class
