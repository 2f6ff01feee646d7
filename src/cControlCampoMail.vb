' Email input built on the text-box control. CreateControls reuses the base markup, restyles the
' container, keeps the typed case and appends an icon addon whose click calls controlWeb_MailTo
' with the box's ID. ModificarDatoProceso checks the text before storing it in the process datum.
' Switching read-only mode rebuilds the markup and keeps the typed text.
Imports _Comunes
Imports _Apunte.cComponenteConstantes
Imports _Apunte

Public Class cControlCampoMail
    Inherits cControlCampoTextBox

    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, _
                                              Optional ByVal SoloLectura As Boolean = False, _
                                              Optional ByVal Posicionar As Boolean = True, _
                                              Optional ByVal IncluirLabel As Boolean = True, _
                                              Optional ByVal TopBase As Integer = 0, _
                                              Optional ByVal LeftBase As Integer = 0, _
                                              Optional ByVal EsVisible As Boolean = True)


        ' Build order is controls, then optional label, then container. Exceptions get extra info
        ' unless p_Es_Excepcion_X_ViewState recognises them, and they are not rethrown here.
        Try
            Me.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Contenedor)
            ' Only unpositioned, non-responsive layouts need an explicit line break to place the
            ' next field below.
            If Not Posicionar And Not Me.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
                fAux_SaltoLinea(Ctrl)
            End If
        Catch ex As Exception
            If Not Me.p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoMail.AddControls[" & NombreControl & "]")
            End If
        End Try
    End Sub


    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False,
                                       Optional ByVal Posicionar As Boolean = True,
                                       Optional ByVal IncluirLabel As Boolean = True,
                                       Optional ByVal TopBase As Integer = 0,
                                       Optional ByVal LeftBase As Integer = 0,
                                       Optional ByVal EsVisible As Boolean = True)
        'Heredamos las funionalidades de la clase base
        MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        '-- OJO el mail no necesita estilo parecido a las cajas de fechas...
        Contenedor.Attributes.Item("class") = CampoFormulario.cssClass_Modif
        ' The class is replaced rather than appended, which drops the base's date-box styling.
        ' Removing text-transform shows the address in the case the user typed.
        T.Style.Remove("text-transform")

        '-- la imagen para enviar correo
        Dim sp As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
        Dim I As System.Web.UI.HtmlControls.HtmlImage = New System.Web.UI.HtmlControls.HtmlImage
        sp.Controls.Add(I)
        I.Src = cAppIco.UrlIcoXNombre("mail.gif", Me.MiCom)

        sp.Attributes.Item("class") = " input-group-addon PWControlAdOnImg "
        sp.Attributes.Item("onclick") = "javascript:controlWeb_MailTo('" & T.ID & "');"
        cUtilMisc.faux_set_tooltip(Me.pPag, sp, Me.MiCom.GetWord("¬Enviar correo", Nothing), cUtilMisc.TooltipPosition.top, "")
        If Me.MiCom.Habilitado(cFO_Modo.TEXTOS_SOLO_MAYUSCULAS) Then
            T.Style.Remove("text-transform")
        End If
        Contenedor.Controls.Add(sp)
        ' The text box gets the control width minus the icon's width, for example 200 - 24 = 176
        ' px. Internet Explorer 7 or older adds extra icon width and pins the container and span
        ' widths explicitly.
        Dim A As Integer = Me.Ancho_Boton
        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            A += Me.ANCHO_ADICIONAL_PARA_EXPLORER_
            Contenedor.Style.Item("width") = Me.ControlWidth & "px"
            sp.Style.Item("width") = A & "px"
        End If
        T.Style.Item("width") = (Me.ControlWidth - A).ToString() & "px"
    End Sub

    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Me.pAuxQuitarErrorDeFormato()

        ' Blank or whitespace-only text clears the datum and counts as valid.
        If T.Text.Trim = "" Then
            Me.pDatoProceso.ObjValor = Nothing
            Return True
        Else
            If Not Me.ValidarCaracteresProhibidos(T.Text, Mensaje, CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO) Then
                Return False
            Else
                Dim Pedazos() As String = T.Text.Split("@")
                If Pedazos.Length = 2 AndAlso Pedazos(0).Length > 0 And Pedazos(1).Length > 0 Then
                    If Pedazos(1).IndexOf(".") > 0 Then
                        'Vale
                        pDatoProceso.ObjValor = T.Text.Trim
                        Return True
                    End If
                End If
                ' Failures are appended to Mensaje as '-Title: text' rather than overwriting it,
                ' so several fields can report into one string. The field is also marked with a
                ' format error.
                Mensaje &= "-" & MiCom.GetWord(Me.CampoFormulario.Titulo, Nothing) & ": " & MiCom.GetWord("¬No es una dirección de correo válida", Nothing)
                Me.pAuxErrorDeFormato("¬No es una dirección de correo válida")
                Return False
            End If
        End If
    End Function
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)

        If Me.Contenedor Is Nothing Then Exit Sub
        ' Asynchronous calculation objects hide through CSS display, so the container is still
        ' rendered for client-side showing. Otherwise server-side Visible drops it from the
        ' output.
        If Me.SoyObjetoDeCalculo_Asincrono Then
            Contenedor.Style.Item("display") = IIf(value, "table", "none")
        Else
            Contenedor.Visible = value
        End If

    End Sub
    Public Overrides Sub CambiarModoSoloLectura(ByVal value As Boolean)
        If Me.Contenedor Is Nothing Then Exit Sub
        ' A field forced to read-only can never be made editable.
        If Me.ForzarSiempreSoloLectura And Not value Then Exit Sub

        If Me.pCampoFormulario IsNot Nothing Then
            Me.pCampoFormulario.Sololectura_ = value
        End If


        ' The markup is rebuilt only on a real change. The text is saved before clearing and
        ' restored after CreateControls, so the user's input survives the switch.
        If Me.pSoloLectura <> value Then
            Dim V As String = Me.T.Text
            Contenedor.Controls.Clear()
            Me.CreateControls(value, Me.pPosicionar, Me.pIncluirLabel, Me.pTopBase, Me.pLeftBase, Me.pVisible)
            Me.T.Text = V
        End If

    End Sub
    ''' <summary>
    ''' These stay allowed despite the forbidden-character check, since an address needs @ and dots.
    ''' </summary>
    Protected Overrides ReadOnly Property CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO As String
        Get
            Return "@,."
        End Get
    End Property


    Protected Overrides Sub TabularconEnter()
        MyBase.TabularconEnter()
    End Sub


End Class
