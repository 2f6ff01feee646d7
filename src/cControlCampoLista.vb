' Renders a listing-type form field as an HTML select whose options come from the field's
' code-to-text dictionary, with an empty first option meaning no value. AddControls_Generico
' drives the sequence: CreateControls builds and fills the list and wires recalculation, and
' DimensionarControl sizes it. The list is then wrapped in Contenedor and attached to the parent.
' AsignarValor and ModificarDatoProceso move the selected code between the list and the process
' value. The CambiarModo methods later toggle visibility and the read-only and mandatory CSS
' classes on the same list.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Imports _Comunes
Imports System
Imports _Apunte

Public Class cControlCampoLista
    Inherits cControlCampo

    ''' <summary>
    ''' The list is created together with the object, so its attributes such as onchange persist
    ''' across repeated CreateControls calls.
    ''' </summary>
    Public Mylist As HtmlControls.HtmlSelect = New HtmlControls.HtmlSelect
    ''' <summary>
    ''' Hidden postback button used only for synchronous recalculation; it stays Nothing otherwise,
    ''' and AddControls_Generico adds it only when it was created.
    ''' </summary>
    Protected ButtonCalc As Button = Nothing

    Public Sub New(ByRef Pag As Page)
        MyBase.New(Pag)
    End Sub
    Public ReadOnly Property MiDatoLista() As cDatoProcesoLista
        Get
            ' DirectCast throws when the process value is of another type; Nothing passes through.
            Return DirectCast(Me.DatoProceso, cDatoProcesoLista)
        End Get
    End Property
    Public ReadOnly Property MiCampoLista() As cCatalogProceso_CampoLista
        Get
            Return Me.CampoFormulario
        End Get
    End Property
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            If Me.pCampoFormulario Is Nothing Then Return

            ' Positioning below reads the stored pPosicionar, pLeftBase and pTopBase values rather
            ' than the parameters.
            Me.GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' Fields of any other type leave the list without items or attributes.
            If Me.pCampoFormulario.Tipo.TipoCampo <> eTipoCampoformulario.Listado Then
                Exit Sub
            End If

            'solucion provisional 'ñapa' hasta que modifiquemos en SERVER todo lo referente a este tema 
            Me.Mylist.Attributes("class") = " form-control PWTextBox " & If(Me.CampoFormulario.Obligatorio_, " PWTextBoxObligatorio ", "")
            Me.Mylist.Attributes("class") &= If(Me.CampoFormulario.Sololectura_, " PWTextBoxDisabled ", "")

            Me.Mylist.EnableViewState = True
            Me.Mylist.ID = "TXT_" & Me.NombreControlUnico

            ' Items are loaded before AsignarValor because setting Value on the select selects the
            ' option with that value.
            Me.CargarLista()
            If Me.Mylist.Items.Count = 0 Then Exit Sub

            Me.AsignarValor()
            Me.Mylist.Disabled = SoloLectura

            If Me.pPosicionar Then
                Me.Mylist.Style("position") = "absolute"
                Me.Mylist.Style("left") = (Me.ControlLeft + Me.pLeftBase).ToString & "px"
                Me.Mylist.Style("top") = (Me.ControlTop + Me.pTopBase).ToString & "px"
            End If

            'Evento Onchange para el control
            Dim Calculo_ASYNC_Dispara As Boolean = False
            ' Asynchronous calculation takes priority: when it is enabled for the page and the
            ' field, its script is appended to onchange and the hidden button below is not
            ' created.
            If cUtilMisc.Habilitado_CalculosAsincronos(Me.MiCom, Me.pPag) AndAlso Me.CampoFormulario.DisparaCalculo_Asincrono Then
                Me.Mylist.Attributes("onchange") = Me.Mylist.Attributes("onchange") & " " & Me.onchanche_jsCode_DispararCalculoAsincrono_()
                Calculo_ASYNC_Dispara = True
            End If
            ' Otherwise a hidden button carries the recalculation postback. The EjecutaCalculo
            ' call is appended to onchange only if that attribute does not already contain it,
            ' since the same list may hold it from an earlier call.
            If Me.CampoFormulario.ProvocaCalculo And Not Calculo_ASYNC_Dispara Then
                Me.ButtonCalc = New Button
                Me.ButtonCalc.Style("display") = "none"
                Me.ButtonCalc.ID = "COMBOBTNCALC_" & Me.NombreControlUnico

                If Me.Editable Then
                    Dim cadEvento As String = Me.Mylist.Attributes("onchange")
                    If cadEvento Is Nothing Then cadEvento = String.Empty
                    If Not cadEvento.Contains(" EjecutaCalculo('" & Me.NombreControlUnico & "');") Then
                        Me.Mylist.Attributes("onchange") = Me.Mylist.Attributes("onchange") & " EjecutaCalculo('" & Me.NombreControlUnico & "');"
                    End If

                    ' Non-editable fields still get the hidden button, but without a click handler
                    ' or an onchange call.
                    AddHandler Me.ButtonCalc.Click, AddressOf EjecutaCalculo_Event
                End If

            End If

            ' This also turns view state off on the list, replacing the True set above.
            Me.CambiarModoVisible(EsVisible)

        Catch ex As Exception
            ' Errors propagate to the caller, which records them and skips adding the list.
            Throw
        End Try
    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try

            ' CreateControls receives EsVisible, as does the label below.
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            ' Sizing runs after creation because it styles the list that creation configured.
            Me.DimensionarControl()

            If IncluirLabel Then
                pAuxAddControl(Ctrl, fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible))
            End If

            ' Contenedor is emptied and rebuilt on every call, so the list appears in it only
            ' once.
            Me.Contenedor.Controls.Clear()
            Me.Contenedor.ID = "CONT_" & Me.NombreControlUnico

            Me.Contenedor.Style("vertical-align") = "top"
            Me.Contenedor.Style("white-space") = "nowrap"

            Me.Contenedor.Attributes("class") = Me.CampoFormulario.cssClass_Modif

            pAuxAddControl(Ctrl, Me.Contenedor)

            ' The list goes inside Contenedor, while the hidden button is added beside it directly
            ' to the parent.
            pAuxAddControl(Me.Contenedor, Me.Mylist)

            If Not Me.ButtonCalc Is Nothing Then
                pAuxAddControl(Ctrl, Me.ButtonCalc)
            End If
            If Not Me.CampoFormulario Is Nothing Then
                Me.CampoFormulario.AjaxJSInfoNombreControl = Me.NombreControlUnico
            End If
        Catch ex As Exception
            'La exception se ha terminado de disparar en el create controls...
            If Not Me.p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoLista.AddControls[" & Me.NombreControl & "]")
        End Try
    End Sub

    Private Sub CargarLista()
        Me.Mylist.Items.Clear()
        ' The blank first option pairs with ModificarDatoProceso, which stores Nothing when the
        ' empty value is selected.
        Me.Mylist.Items.Add(New ListItem(String.Empty, String.Empty))
        For Each Cod As String In Me.MiCampoLista.Lista.Keys
            ' Each dictionary key becomes the option value and its entry the visible text, so key
            ' "A1" mapped to "Alpha" shows Alpha and submits A1.
            Dim item As New ListItem(Me.MiCampoLista.Lista(Cod), Cod)
            Me.Mylist.Items.Add(item)
        Next
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        Me.pModoCreacion = eModoCreacionControl.Responsive
        Me.Mylist.Style("width") = "100%"
        ' Unlike the width, the height stays fixed in pixels in responsive mode.
        Me.Mylist.Style.Item("height") = Me.ControlHeight.ToString & "px"
    End Sub

    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
        Me.Mylist.Style("width") = Me.ControlWidth.ToString & "px"
        Me.Mylist.Style.Item("height") = Me.ControlHeight.ToString & "px"
    End Sub

    Public Overrides Sub DimensionarControl()
        ' Sizing depends on the containing form's rendering mode; DimensionarControl_ParaGrid
        ' applies the same rule.
        If Me.MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
            Me.DimensionarControl_Responsive()
        Else
            Me.DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub

    Public Overrides Sub DimensionarControl_ParaGrid()
        If Me.MiControlFormularioContenedor.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
            Me.DimensionarControl_Responsive()
        Else
            Me.DimensionarControl_ProporcionesAbsolutas()
        End If
    End Sub

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        ' Stores the selected option's code as text and always reports success.
        If Me.Mylist.Value = "" Then
            Me.DatoProceso.ObjValor = Nothing
        Else
            Me.pDatoProceso.ObjValor = Me.Mylist.Value
        End If

        Return True
    End Function

    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        If Not Me.pDatoProceso Is Nothing Then
            ' An existing process value wins over the field's default, and a Nothing value selects
            ' the blank option.
            If Me.pDatoProceso.ObjValor Is Nothing Then
                Me.Mylist.Value = String.Empty
            Else
                Me.Mylist.Value = Me.pDatoProceso.ObjValor.ToString
            End If
        Else
            If Me.pCampoFormulario.ValorXdefecto <> "" Or Not Me.pCampoFormulario.ValorXdefecto Is Nothing Then
                Me.Mylist.Value = Me.pCampoFormulario.ValorXdefecto
            Else
                Me.Mylist.Value = String.Empty
            End If
        End If

        Return True
    End Function

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Me.Contenedor Is Nothing Then Return


        ' Controls targeted by asynchronous calculation are hidden with CSS, so they stay in the
        ' rendered page. The others use server-side Visible, which leaves them out of the output.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            Me.Contenedor.Style("display") = IIf(value, "block", "none")
        Else
            Me.Contenedor.Visible = value
            Me.Mylist.Visible = value
        End If


        Me.Mylist.EnableViewState = False
    End Sub

    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        MyBase.CambiarModoSoloLectura(SLvalue)
        If Mylist Is Nothing Then Exit Sub
        ' A field forced to stay read-only cannot be made editable, so the request is ignored.
        If Me.ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub


        Me.Mylist.Disabled = SLvalue
        Me.pSoloLectura = SLvalue

        ' Class changes happen only when read-only is turned on, and they then follow the field's
        ' Sololectura_ flag rather than SLvalue.
        If Not SLvalue Then Exit Sub

        'Sololectura_
        If Me.CampoFormulario.Sololectura_ Then
            Me.Mylist.Attributes("class") = _PWResources.cAppCSS.AddClass(Me.Mylist.Attributes("class"), " PWTextBoxDisabled ")
        Else
            Me.Mylist.Attributes("class") = _PWResources.cAppCSS.RemoveClass(Me.Mylist.Attributes("class"), " PWTextBoxDisabled ")
        End If
    End Sub

    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        MyBase.CambiarModoObligatorio(OBlvalue)
        If Mylist Is Nothing Then Exit Sub
        'Obligatorio_
        If Me.CampoFormulario.Obligatorio_ Then
            Me.Mylist.Attributes("class") = _PWResources.cAppCSS.AddClass(Me.Mylist.Attributes("class"), " PWTextBoxObligatorio ")
        Else
            Me.Mylist.Attributes("class") = _PWResources.cAppCSS.RemoveClass(Me.Mylist.Attributes("class"), " PWTextBoxObligatorio ")
        End If
    End Sub
End Class
