' Renders one form field as four numeric text boxes (bank, branch, control digits, account) in a
' one-row table inside the inherited container, and moves the value between those boxes and the
' process datum. CreateControls builds the boxes, wires client scripts for digit-only input,
' validation and cursor jumping, and then calls AsignarValor to load the stored value.
' ModificarDatoProceso joins the boxes back into one string. The read-only and mandatory switches
' rebuild every box through CreateControls, so they save the typed text first and restore it
' afterwards. The four box fields are shared by every method and are set only by CreateControls.
Imports Microsoft.VisualBasic
Imports System.Web.UI

Imports _Comunes.cUtilAl
Imports _Apunte.cCatalogFormulario


Public Class cControlCampoCCC
    Inherits cControlCampo

    '*****************************************************************************************
    ' MEMBERS
    '*****************************************************************************************
    Protected TBanco, TSucursal, TDControl, TCta As Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Lower bound in pixels for the container width; see the width rule in CreateControls.
    ''' </summary>
    Private Const MinWidth As Integer = 150

    '*****************************************************************************************
    ' MODULE
    '*****************************************************************************************
    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Builds the boxes, then adds the optional label and then the container to Ctrl, so the label
    ''' comes first. Without fixed positioning a line break follows, except in table-with-header
    ''' render mode. Exceptions that the inherited check classes as view-state ones are not
    ''' annotated; all others get the control name attached as context.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then
                Ctrl.Controls.Add(Me.fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If
            Ctrl.Controls.Add(Me.Contenedor)

            If Not Posicionar And Me.ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion._De_Tabla_Con_Cabecera Then Me.fAux_SaltoLinea(Ctrl)

        Catch ex As Exception
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoCCC.AddControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        ' With no form field there is nothing to bind, so no boxes are created and the box fields
        ' keep whatever they held.
        If Me.pCampoFormulario Is Nothing Then Exit Sub

        'Guardo los parámetros de forma previa porque más abajo los necesito
        Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, LeftBase, TopBase, EsVisible)


        ' One CSS class string for the mandatory, error, read-only and change-marking states,
        ' shared by all four boxes.
        Dim _classError As String = _PWResources.cAppCSS.UtilTextbox(Me.CampoFormulario.Obligatorio_, Me.CampoFormulario.ConError.EsError, Not Me.Editable, Me.SenialarCambios())


        Dim _Tabla As Web.UI.WebControls.Table
        Dim _TRow As Web.UI.WebControls.TableRow
        Dim _TCel1, _TCel2, _TCel3, _TCel4 As Web.UI.WebControls.TableCell

        'Reinicio el contenedor
        Me.Contenedor.Controls.Clear()
        Me.Contenedor.Style.Item("vertical-align") = "top"


        '----------------------------
        'MONTO un campo donde meter cosas:
        '----------------------------
        _Tabla = New Web.UI.WebControls.Table
        _Tabla.CellSpacing = 0
        _Tabla.CellPadding = 0
        _Tabla.Style.Item("border") = 0

        '-- Banco --
        Me.TBanco = New Web.UI.WebControls.TextBox
        ' Each ID carries the control's unique name so several of these fields on one page do not
        ' collide, and the same IDs are embedded in the client scripts below. MaxLength is 4, 4, 2
        ' and 10 across the boxes, 20 digits in total.
        Me.TBanco.ID = "TXTBANCO_" & Me.NombreControlUnico
        Me.TBanco.CssClass = _classError & " PWControlCCCini "
        Me.TBanco.ReadOnly = Not Me.Editable
        Me.TBanco.MaxLength = 4
        Me.TBanco.Style.Item("width") = "100%"

        ' Keypress filter for whole-number digits, repeated on every box.
        Me.TBanco.Attributes.Item("onkeypress") = "javascript:solonum_Entero(event,null,null);"

        '-- Sucursal --
        Me.TSucursal = New Web.UI.WebControls.TextBox
        Me.TSucursal.ID = "TXTSUCURSAL_" & Me.NombreControlUnico
        Me.TSucursal.CssClass = _classError & " PWControlCCCmid "
        Me.TSucursal.ReadOnly = Not Me.Editable
        Me.TSucursal.MaxLength = 4
        Me.TSucursal.Style.Item("width") = "100%"

        Me.TSucursal.Attributes.Item("onkeypress") = "javascript:solonum_Entero(event,null,null);"

        '-- DControl --
        Me.TDControl = New Web.UI.WebControls.TextBox
        Me.TDControl.ID = "TXTDCONTROL_" & Me.NombreControlUnico
        Me.TDControl.CssClass = _classError & " PWControlCCCmid "
        Me.TDControl.ReadOnly = Not Me.Editable
        Me.TDControl.MaxLength = 2
        Me.TDControl.Style.Item("width") = "100%"

        Me.TDControl.Attributes.Item("onkeypress") = "javascript:solonum_Entero(event,null,null);"

        '-- TCta --
        Me.TCta = New Web.UI.WebControls.TextBox
        Me.TCta.ID = "TXTCUENTA_" & Me.NombreControlUnico
        Me.TCta.CssClass = _classError & " PWControlCCCfin "
        Me.TCta.ReadOnly = Not Me.Editable
        Me.TCta.MaxLength = 10
        Me.TCta.Style.Item("width") = "90%"


        Me.TCta.Attributes.Item("onkeypress") = "javascript:solonum_Entero(event,null,null);"

        '----------------------------
        'Tengo que pedir el evento KEYUP aquí:
        '----------------------------
        Me.TBanco.Attributes.Item("onkeyup") = "javascript:ValidarCampoCCC_Banco(this,'" & Me.TBanco.ID & "','" & Me.TSucursal.ID & "','" & Me.TDControl.ID & "','" & Me.TCta.ID & "');"
        ' Every keyup handler receives all four IDs so the client check can see the whole code;
        ' the bank, branch and control handlers also pass the edited box as this, but the account
        ' one does not.
        Me.TSucursal.Attributes.Item("onkeyup") = "javascript:ValidarCampoCCC_Sucursal(this,'" & Me.TBanco.ID & "','" & Me.TSucursal.ID & "','" & Me.TDControl.ID & "','" & Me.TCta.ID & "');"
        Me.TDControl.Attributes.Item("onkeyup") = "javascript:ValidarCampoCCC_Control(this,'" & Me.TBanco.ID & "','" & Me.TSucursal.ID & "','" & Me.TDControl.ID & "','" & Me.TCta.ID & "');"
        Me.TCta.Attributes.Item("onkeyup") = "javascript:ValidarCampoCCC('" & Me.TBanco.ID & "','" & Me.TSucursal.ID & "','" & Me.TDControl.ID & "','" & Me.TCta.ID & "');"


        '----------------------------
        'TABULADO automático
        '----------------------------

        Me.TBanco.Attributes.Item("onkeydown") = "javascript:DesplazamientoCursorCCC_(this,'" & Me.TSucursal.ID & "','',4);"
        ' Arguments are the next box, the previous box and this box's length; the bank has no
        ' previous box and the account no next one, so those are passed as ''. Example: the
        ' control box passes the account as next, the branch as previous and 2, matching its
        ' MaxLength.
        Me.TSucursal.Attributes.Item("onkeydown") = "javascript:DesplazamientoCursorCCC_(this,'" & Me.TDControl.ID & "','" & Me.TBanco.ID & "',4);"
        Me.TDControl.Attributes.Item("onkeydown") = "javascript:DesplazamientoCursorCCC_(this,'" & Me.TCta.ID & "','" & Me.TSucursal.ID & "',2);"
        Me.TCta.Attributes.Item("onkeydown") = "javascript:DesplazamientoCursorCCC_(this,'','" & Me.TDControl.ID & "',10);"

        '----------------------------
        'Control de cambios antes de salir
        '----------------------------
        If Me.ComprobarCambiosAntesDeSalir Then Me.AniadirControlDeCambios()

        '----------------
        'Inicializo
        '----------------
        Me.AsignarValor()

        '----------------
        'Los meto en las celdas de la tabla
        '----------------
        _TRow = New Web.UI.WebControls.TableRow
        ' Change tracking and AsignarValor above run only after all four boxes exist, since they
        ' write attributes and text onto them. Cell widths of 18, 18, 9 and 45 percent add up to
        ' 90 percent of the table.
        _TCel1 = New Web.UI.WebControls.TableCell
        _TCel1.Controls.Add(Me.TBanco)
        _TCel1.Style.Item("width") = "18%"
        _TRow.Cells.Add(_TCel1)

        _TCel2 = New Web.UI.WebControls.TableCell
        _TCel2.Controls.Add(Me.TSucursal)
        _TCel2.Style.Item("width") = "18%"
        _TRow.Cells.Add(_TCel2)

        _TCel3 = New Web.UI.WebControls.TableCell
        _TCel3.Controls.Add(Me.TDControl)
        _TCel3.Style.Item("width") = "9%"
        _TRow.Cells.Add(_TCel3)

        _TCel4 = New Web.UI.WebControls.TableCell
        _TCel4.Controls.Add(Me.TCta)
        _TCel4.Style.Item("width") = "45%"
        _TRow.Cells.Add(_TCel4)


        _Tabla.Rows.Add(_TRow)
        _Tabla.CellPadding = 0
        _Tabla.CellSpacing = 0
        _Tabla.BorderWidth = 0
        ' The table fills the container's width, so the container width set below decides the real
        ' size of the boxes.
        _Tabla.Style.Item("width") = "100%"



        '--MONTO EL CONTENEDOR
        Me.Contenedor.Controls.Add(_Tabla)

        '----------------
        'Posicionamos
        '----------------
        If Posicionar Then
            ' Absolute position offset by the base values, e.g. ControlLeft 40 with LeftBase 10
            ' gives left "50px".
            Me.Contenedor.Style.Item("position") = "absolute"
            Me.Contenedor.Style.Item("left") = (Me.ControlLeft + LeftBase).ToString & "px"
            Me.Contenedor.Style.Item("top") = (Me.ControlTop + TopBase).ToString & "px"
        End If

        ' Width never drops below MinWidth: a ControlWidth of 120 yields "150px" and one of 300
        ' yields "300px". This applies even when the control is not positioned.
        Me.Contenedor.Style("width") = IIf(Me.ControlWidth < MinWidth, MinWidth, Me.ControlWidth) & "px"
        Me.Contenedor.Style("cursor") = "text"

        If Me.CampoFormulario.ProvocaCalculo Then
            ' When the field triggers a calculation, an edit in any box posts back and raises
            ' EjecutaCalculo_Event; the handlers are attached to the new boxes on each build.
            Me.TBanco.AutoPostBack = True
            Me.TSucursal.AutoPostBack = True
            Me.TDControl.AutoPostBack = True
            Me.TCta.AutoPostBack = True

            AddHandler Me.TBanco.TextChanged, AddressOf Me.EjecutaCalculo_Event
            AddHandler Me.TSucursal.TextChanged, AddressOf Me.EjecutaCalculo_Event
            AddHandler Me.TDControl.TextChanged, AddressOf Me.EjecutaCalculo_Event
            AddHandler Me.TCta.TextChanged, AddressOf Me.EjecutaCalculo_Event
        End If

        ' Visibility is applied last so the freshly built container takes the requested state.
        Me.CambiarModoVisible(EsVisible)
    End Sub

    Public Overrides Sub AniadirControlDeCambios()
        If Not Me.ComprobarCambiosAntesDeSalir Then Exit Sub 'Esta línea es para abreviar código en las siguientes

        ' A change in any box sets the shared hidden touch field to '1' for the leave-page change
        ' check.
        Me.TBanco.Attributes.Item("onchange") = "getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"
        Me.TSucursal.Attributes.Item("onchange") = "getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"
        Me.TDControl.Attributes.Item("onchange") = "getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"
        Me.TCta.Attributes.Item("onchange") = "getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1';"

    End Sub

    ''' <summary>
    ''' A missing datum or a missing value clears the boxes; otherwise cCCC splits the value into
    ''' its four parts. When cCCC reports the code as invalid the parts are still shown, but in red.
    ''' Returns True in every case, so callers get no failure signal from here.
    ''' </summary>
    Public Overloads Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        If Not Me.pDatoProceso Is Nothing Then

            If Me.pDatoProceso.ObjValor Is Nothing Then
                Me.LimpiarCCC()
            Else
                Dim _ccc As New _Comunes.cCCC(Me.pDatoProceso.ObjValor.ToString)

                Me.TBanco.Text = _ccc.Banco
                Me.TSucursal.Text = _ccc.Sucursal
                Me.TDControl.Text = _ccc.DC
                Me.TCta.Text = _ccc.NumCta

                If Not _ccc.EsValido Then
                    Me.TBanco.Style.Item("color") = "#FF0000"
                    Me.TSucursal.Style.Item("color") = "#FF0000"
                    Me.TDControl.Style.Item("color") = "#FF0000"
                    Me.TCta.Style.Item("color") = "#FF0000"
                End If
            End If
        Else
            Me.LimpiarCCC()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Used for null values; styles and classes are left as they are.
    ''' </summary>
    Protected Sub LimpiarCCC()
        Me.TBanco.Text = String.Empty
        Me.TSucursal.Text = String.Empty
        Me.TDControl.Text = String.Empty
        Me.TCta.Text = String.Empty
    End Sub

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        ' The base state is updated even when there is no container yet.
        MyBase.CambiarModoVisible(value)
        If Me.Contenedor Is Nothing Then Exit Sub

        Me.Contenedor.Visible = value
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub

        ' A field forced to read-only ignores requests to become editable; requests to stay
        ' read-only still pass.
        If Me.ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        ' The form field flag is updated before the no-change exit, so it follows SLvalue even
        ' when nothing is rebuilt.
        If Not Me.pCampoFormulario Is Nothing Then Me.pCampoFormulario.Sololectura_ = SLvalue
        If Me.pSoloLectura = SLvalue Then Exit Sub

        ' Texts are saved because CreateControls calls AsignarValor, which reloads the stored
        ' datum and would overwrite what the user typed.
        Me.Contenedor.Controls.Clear()

        '*** Guardo el valor fuera:
        Dim B0 As String = Me.TBanco.Text
        Dim B1 As String = Me.TSucursal.Text
        Dim B2 As String = Me.TDControl.Text
        Dim B3 As String = Me.TCta.Text

        '*** Genero los controles
        Me.CreateControls(SLvalue, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)

        '*** Vuelvo a inicializarlo
        Me.TBanco.Text = B0
        Me.TSucursal.Text = B1
        Me.TDControl.Text = B2
        Me.TCta.Text = B3
    End Sub

    Public Overloads Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Nullable(Of Boolean))
        If Me.pCampoFormulario Is Nothing Then Exit Sub

        ' Exits when the mandatory flag is unchanged; OBlvalue must carry a value, since .Value is
        ' read.
        If Me.pCampoFormulario.Obligatorio_ = OBlvalue.Value Then Exit Sub

        MyBase.CambiarModoObligatorio(OBlvalue)

        If Me.Contenedor Is Nothing Then Exit Sub

        ' Same rebuild as the read-only switch: the class computed in CreateControls depends on
        ' the mandatory flag, so the boxes are recreated and their typed text restored.
        Me.Contenedor.Controls.Clear()

        '*** Guardo el valor fuera:
        Dim B0 As String = Me.TBanco.Text
        Dim B1 As String = Me.TSucursal.Text
        Dim B2 As String = Me.TDControl.Text
        Dim B3 As String = Me.TCta.Text

        '*** Genero los controles
        Me.CreateControls(Me.pSoloLectura, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)

        '*** Vuelvo a inicializarlo
        Me.TBanco.Text = B0
        Me.TSucursal.Text = B1
        Me.TDControl.Text = B2
        Me.TCta.Text = B3
    End Sub

    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        ' The bank box's class is the source. The class for NivelError is removed, double spaces
        ' are collapsed once, and the class is appended again only when ConError, so repeated
        ' calls keep at most one copy. The result is assigned to all four boxes.
        Dim Clase As String = Me.TBanco.CssClass
        If Clase Is Nothing Then Clase = String.Empty

        '* Elimino POSIBLE error conbtinuo
        Clase = Clase.Replace(Me.Item(NivelError), String.Empty).Replace("  ", " ")

        '* Agrego UNO
        If ConError Then Clase &= " " & Me.Item(NivelError)

        Me.TBanco.CssClass = Clase
        Me.TSucursal.CssClass = Clase
        Me.TDControl.CssClass = Clase
        Me.TCta.CssClass = Clase
    End Sub

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Clears any earlier format error before validating again.
        Me.pAuxQuitarErrorDeFormato()

        ' The parts are trimmed and joined without separators, e.g. "1234", "5678", "90" and
        ' "1234567890" give one 20-digit string. When the utility treats the result as null,
        ' Nothing is stored instead.
        Dim _ValorCuenta As String = Me.TBanco.Text.Trim & Me.TSucursal.Text.Trim & Me.TDControl.Text.Trim & Me.TCta.Text.Trim
        If _Comunes.cUtilCadena.IsNull(_ValorCuenta) Then _ValorCuenta = Nothing


        If Me.pCampoFormulario.ModificarDato(_ValorCuenta, Mensaje) Then
            Return True
        Else
            ' On rejection the message becomes "-", the translated field title, ": " and then the
            ' original message, and the format error is shown on the control.
            Mensaje = "-" & MiCom.GetWord(Me.CampoFormulario.Titulo) & ": " & Mensaje
            Me.pAuxErrorDeFormato(Mensaje)
            Return False
        End If
    End Function

    Public Overrides Function ControlCalculo_JsParaAjax() As String
        ' Client snippet for the calculation request: it asks get_cControlCampoCCC for the value
        ' by unique name and, when one comes back, pushes an object with '@id' set to the column
        ' and '@valor' set to the value onto Bloque.Formulario.campo. Single quotes in the column
        ' name are doubled.
        Return "CValue=get_cControlCampoCCC('" & Me.NombreControlUnico & "'); if(CValue!=null) { dato = new Object(); dato['@id']='" & Me.DatoProceso.fColumnName.Replace("'", "''") & "'; dato['@valor']=CValue; Bloque.Formulario.campo.push(dato); }" & vbCrLf
    End Function

End Class
