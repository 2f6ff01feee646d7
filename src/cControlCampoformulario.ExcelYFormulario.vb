' Builds the pieces of a form-type field control that shows a child form's data and edits its
' records: Excel export buttons, designer shortcuts, a hidden sort button, helpers for column
' names and titles, and the edit form with its toolbar. Excel export either builds an NPOI
' workbook on postback and streams it as a file, or puts the query SQL in session and links to an
' export page that receives the session key. Column and title helpers read strings of the form
' "name|title" and map column names that clash with the ID column. CrearForm sends the edit form
' either to an inline build through cControlFormulario or to an iframe, each with its own toolbar
' builder.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Imports _Apunte

Imports _comunes

Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal

#Region " DATOS DEL CONTROL "

#End Region

    ''' <summary>
    ''' Returns an image button whose click raises Export2Excel_Click on postback; the ID includes
    ''' NombreControlUnico so that several of these controls on one page get distinct IDs.
    ''' </summary>
    Protected Function pCrearBotonDeExportarAExcel_NPOI_XLSX(ByVal aL As Label) As Control
        Dim bt As New ImageButton()
        bt.ID = "CAMPOFORM_BTEXPXLS" & NombreControlUnico
        bt.CssClass = " PWicono "
        bt.ImageUrl = cAppIco.UrlIcoXNombre("campoform_exportar_excel.gif", Me.MiCom)
        bt.Style.Item("cursor") = "pointer"
        bt.Style.Item("padding-left") = "5px"
        ' ASP.NET raises this Click only if the button is re-created on the postback with the same
        ' ID, so the caller must rebuild it on every request.
        AddHandler bt.Click, AddressOf Export2Excel_Click

        Return bt
    End Function

    ''' <summary>
    ''' Adds up to two designer shortcut spans to the label, one for the edit form (class "fed") and
    ''' one for the columns form (class "fcol"), each carrying its lowercased, trimmed form name in
    ''' data-nbform. Nothing is added unless MiCom has development features visible and the current
    ''' form's schema is not itself in Desarrollo mode.
    ''' </summary>
    Protected Sub CrearBoton_DiseniarFormularioDeColumnas(ByVal aL As Label)
        If Not MiCom.DesarrolloVisible Then Exit Sub
        If MiFormulario.MiEsquemaXML.Desarrollo Then Exit Sub
        Dim nbF As String = Me.CampoForm.NombreFormularioColumnas.ToLower.Trim
        Dim nbFFE As String = Me.CampoForm.NombreFormulario.ToLower.Trim
        Dim s As System.Web.UI.HtmlControls.HtmlGenericControl
        ' A Label with child controls renders them instead of its Text: the text goes in a span first.
        If cUtilCadena.IsNotNull(aL.Text) Then
            s = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            s.InnerHtml = aL.Text
            aL.Text = String.Empty
            aL.Controls.Add(s)
        End If

        ' An empty edit-form name skips its span; the columns span below is decided on its own.
        If cUtilCadena.IsNotNull(nbFFE) Then
            s = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            s.Style.Item("margin-top") = "0"
            s.Style.Item("min-width") = "18px"
            s.Style.Item("min-height") = "18px"
            s.Style.Item("cursor") = "pointer"
            s.ID = "DisthisFormFE_" & Me.NombreControlUnico
            s.Attributes.Item("data-nbform") = nbFFE
            s.Attributes.Item("class") = " PWDiseniar cform fed "
            ' Tooltip is the localized label, a line break, then the name in brackets, e.g.
            ' "[clientes]".
            cUtilMisc.faux_set_tooltip(pPag, s, Me.MiCom.GetWord("¬Diseñar formulario de edición", Nothing) & vbCrLf & "[" & nbFFE & "]", cUtilMisc.TooltipPosition.bottom, "")
            aL.Controls.Add(s)
        End If
        If cUtilCadena.IsNotNull(nbF) Then
            s = New System.Web.UI.HtmlControls.HtmlGenericControl("span")
            s.Style.Item("margin-top") = "0"
            s.Style.Item("min-width") = "18px"
            s.Style.Item("min-height") = "18px"
            s.Style.Item("cursor") = "pointer"
            s.ID = "DisthisFormFC_" & Me.NombreControlUnico
            s.Attributes.Item("data-nbform") = nbF
            s.Attributes.Item("class") = " PWDiseniar cform fcol "
            cUtilMisc.faux_set_tooltip(pPag, s, Me.MiCom.GetWord("¬Diseñar formulario de columnas", Nothing) & vbCrLf & "[" & nbF & "]", cUtilMisc.TooltipPosition.bottom, "")
            aL.Controls.Add(s)
        End If
    End Sub
    ''' <summary>
    ''' Runs only on postback: builds the workbook from CampoForm and pSel, writes it to a new temp
    ''' path and sends it to the browser. If either CrearWorkBook or WriteToFile returns False,
    ''' nothing is sent and no message is shown.
    ''' </summary>
    Protected Sub Export2Excel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim b As New _Utlxls.c2ExcelNPOI(Me.CampoForm, pSel)
        If b.CrearWorkBook(True) Then
            'Exportar a excel el resultado de la consulta del formulario
            Dim FN As String = Me.MiCom.CrearRutaTmpFile
            If b.WriteToFile(FN) Then
                ' Download name fallback: advanced property filename_xlsx, then the columns form
                ' title, then "Datos". The chosen name is normalized for use as a file name and
                ' ".xlsx" is appended, e.g. a title of Pedidos gives the normalized form of
                ' Pedidos plus ".xlsx".
                Dim VaName As String = Me.CampoForm.PropiedadesAvanzadas.ItemValueSTR("filename_xlsx", String.Empty)
                If cUtilCadena.IsNull(VaName) Then
                    VaName = Me.CampoForm.FomularioParaColumnas.Titulo
                End If
                If cUtilCadena.IsNull(VaName) Then
                    VaName = "Datos"
                End If
                cUtilMisc.OpenFile(Me.pPag, FN, cUtilCadena.NormalizarCadenaParaNombreDeFichero(VaName) & ".xlsx")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Client-side export: no postback is needed, since the button's onclick opens or navigates to
    ''' WFCampoForm2Excel.aspx and passes the session key for the stored SQL as the code parameter.
    ''' </summary>
    Protected Function pCrearBotonDeExportarAExcel_HTML(ByVal aL As Label) As Control
        ' Key example: NombreControlUnico "CF1" and record id "42" give
        ' "WFCampoform2Excel.CF1__42". Rendering again with the same control and record overwrites
        ' the stored SQL.
        Dim SessionKey As String = "WFCampoform2Excel." & Me.NombreControlUnico & "__" & Datoform.IdRegistroDatos
        Me.pPag.Session.Item(SessionKey) = ptxtSql

        Dim btExcel As New HtmlImage
        btExcel.Attributes("class") = " PWicono "
        btExcel.Attributes("src") = cAppIco.UrlIcoXNombre("campoform_exportar_excel.gif", MiCom)

        Dim jsc As String
        ' Both branches build the same URL and call CrearCredencial. They differ only in target: a
        ' sized popup window or the current page.
        If MiCom.Habilitado("CONFIG_CAMPOFORMULARIO_EXPORT_XLS_NUEVAPAGINA") Then
            jsc = "./xls/WFCampoForm2Excel.aspx?b=1&form=" & MiFormulario.FormularioMostrado_Nombre & "&cform=" & Me.CampoForm.Nombre & "&id=" & Datoform.IdRegistroDatos & "&code=" & SessionKey
            MiCom.CrearCredencial(jsc, "")
            ' The popup name joins the form and field names with dots changed to underscores, and
            ' a browser reuses a window with the same name, so repeated exports of one field open
            ' in the same popup.
            btExcel.Attributes("onclick") = "javascript:window.open('" & jsc & "','" & MiFormulario.Nombre.Replace(".", "_") & Me.CampoForm.Nombre.Replace(".", "_") & "','toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,width=1000,height=800');"
        Else
            jsc = "./xls/WFCampoForm2Excel.aspx?b=1&form=" & MiFormulario.FormularioMostrado_Nombre & "&cform=" & Me.CampoForm.Nombre & "&id=" & Datoform.IdRegistroDatos & "&code=" & SessionKey
            MiCom.CrearCredencial(jsc, "")
            btExcel.Attributes("onclick") = "javascript:location.href='" & jsc & "';"
        End If
        btExcel.Style.Item("cursor") = "pointer"
        btExcel.Style.Item("padding-left") = "5px"

        Return btExcel
    End Function
    ''' <summary>
    ''' Creates a new BTOrdenar on each call, replacing the field. It is hidden with display:none,
    ''' so a user cannot click it directly. When it is clicked, PantallaEnEspera runs before the
    ''' postback that reaches BTOrder_Click.
    ''' </summary>
    Protected Function CrearBotonOcultoDeOrdenar() As Button
        BTOrdenar = New Button
        Me.BTOrdenar.ID = "CAMPOFORM_BTORDENAR" & NombreControlUnico
        Me.BTOrdenar.OnClientClick = "javascript:PantallaEnEspera('');"
        AddHandler Me.BTOrdenar.Click, AddressOf BTOrder_Click
        Me.BTOrdenar.Style.Item("display") = "none"
        Return BTOrdenar
    End Function


#Region " CONSTRUCCIÓN DE LOS CONTROLES DE DATOS DEL FORMULARIO "

    ''' <summary>
    ''' The encoding step comes before Cadena2PantallaMensaje, so any markup that call adds for line
    ''' breaks when the flag is set is not escaped. Moving HtmlEncode later would escape that markup
    ''' too.
    ''' </summary>
    Protected Overridable Function pPrepararTextoColumna_(ByVal Cad As String, ByVal SustiturSaltosDeLinaXBR As Boolean) As String
        Cad = cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(Cad)
        Cad = cUtilCaracteresEspeciales.ExtraerValorParaTablaCamposFormularios(Cad)
        Cad = HttpUtility.HtmlEncode(Cad)
        Cad = cUtilMisc.Cadena2PantallaMensaje(Cad, SustiturSaltosDeLinaXBR)
        Return Cad
    End Function

    ''' <summary>
    ''' In view-SQL mode the column text is "name|label" and only the name is kept, e.g.
    ''' "NIF|Documento" gives "NIF". Text with no "|" or with more than one "|" is returned
    ''' unchanged.
    ''' </summary>
    Protected Function pAuxGenColumna(ByVal Cad As String) As String
        If CampoForm.UsarSqlCamposVista Then
            'el sql de visualización controla los prefijos de los iconos en las columnas
            Dim xS() As String = cUtilCadena.Split(Cad, "|")
            If xS.Length = 2 Then
                Return xS(0)
            Else
                Return Cad
            End If
        Else
            'resolver si alguna columna es el mismo nombre que el id
            ' si alguna lo es, renombrar a la columna actual
            ' si la columna actual no esta en el formulario
            Cad = Cad.ToUpper.Trim
            If CampoForm.FomularioParaColumnas.ColumnaRenombradaPorCoincidirConElId = Cad Then
                Return CampoForm.FomularioParaColumnas.NbCampoID.ToUpper.Trim
            End If
            Return Cad
        End If
    End Function

    ''' <summary>
    ''' When a field has the same name as the ID column, finds a free alternative name by adding 1
    ''' to 100. For example, with ID "ID" and "ID1" already in CamposFormulario, the result is
    ''' "ID2". If all 100 names are taken, or the field does not clash, the original ColumnName is
    ''' returned.
    ''' </summary>
    Protected Function pAuxNbColumnaXCampo_(ByVal aCampo As cCatalogProcesoCampo) As String
        If Not Me.ExisteUnCampoIgualQueElCampoId Then
            Return aCampo.ColumnName
        End If

        If aCampo.ColumnName.ToUpper.Trim = CampoForm.FomularioParaColumnas.NbCampoID.ToUpper.Trim Then
            Dim Nb As String

            For i As Integer = 1 To 100
                Nb = aCampo.ColumnName.ToUpper.Trim & i.ToString
                If CampoForm.FomularioParaColumnas.CamposFormulario.Contains(Nb) Then
                    'continuar con el siguiente renombre
                Else
                    'existe un nombre finalmente adecuado
                    Return Nb
                End If
            Next
        End If
        Return aCampo.ColumnName
    End Function

    ''' <summary>
    ''' Without view SQL the field's own Titulo is translated. If no field matches, the code falls
    ''' back to parsing the raw column text.
    ''' </summary>
    Protected Function AuxGenTitulo_SinSQLCamposVista(ByVal Cad As String, ByVal Campo As cCatalogProcesoCampo) As String
        If Campo Is Nothing Then
            Return Me.AuxGenTitulo_ConSQLCamposVista(Cad)
        Else
            Return MiCom.GetWord(Campo.Titulo, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Takes the part after "|" when there are exactly two parts, or else the whole text, and
    ''' translates it. A result with "___" has all its underscores removed, e.g. "X|___Total___"
    ''' gives "Total". A title with one or two underscores in a row keeps them.
    ''' </summary>
    Protected Function AuxGenTitulo_ConSQLCamposVista(ByVal Cad As String) As String
        Dim xS() As String, s, rt As String
        s = String.Empty
        xS = cUtilCadena.Split(Cad, "|")
        If xS.Length = 2 Then
            s = xS(1)
        Else
            s = Cad
        End If

        rt = MiCom.GetWord(s, Nothing)
        If rt.Contains("___") Then
            rt = rt.Replace("_", "")
        End If

        Return rt
    End Function

    Protected Function AuxGenTitulo(ByVal Cad As String, ByVal Campo As cCatalogProcesoCampo) As String
        If CampoForm.UsarSqlCamposVista Then
            Return AuxGenTitulo_ConSQLCamposVista(Cad)
        Else
            Return AuxGenTitulo_SinSQLCamposVista(Cad, Campo)
        End If
    End Function

    ''' <summary>
    ''' Computes a minimum column width from a title padded with underscores, at 9px per character.
    ''' The padding is half of the width the underscores take. Titles without "___" give 0 and 0,
    ''' and any exception also resets both to 0.
    ''' </summary>
    Protected Sub AuxGenMinSize(ByVal Cad As String, ByRef Minsize As Integer, ByRef Minpadding As Integer)
        Try
            Minsize = 0
            Minpadding = 0
            Dim xS() As String, s As String, rt As String
            s = String.Empty
            xS = cUtilCadena.Split(Cad, "|")
            If xS.Length = 2 Then
                s = xS(1)
            Else
                s = Cad
            End If

            rt = MiCom.GetWord(s, Nothing)
            If rt.Contains("___") Then
                ' Example: "___Total___" has 11 characters, so the width is 99. "Total" is 45
                ' wide, so the padding is (99-45)/2 = 27. The "/" division gives a Double that is
                ' converted to Integer by rounding half to even, so 13.5 becomes 14.
                Minsize = rt.Length * 9 '1 caracter = 9px
                Minpadding = (Minsize - (rt.Replace("_", "").Length * 9)) / 2
            End If
        Catch ex As Exception
            Minsize = 0
            Minpadding = 0
        End Try

    End Sub
#End Region

#Region " EDICION DEL FORMULARIO "

    ''' <summary>
    ''' The display mode of CampoForm decides between building inside an iframe and building the
    ''' form inline.
    ''' </summary>
    Protected Function CrearForm(ByVal SoloLectura As Boolean, Optional ByVal CrearSiempre As Boolean = False) As System.Web.UI.Control
        If CampoForm.ModoVisualizarFormularioEmergente = eCampoFormularioModoFormularioemergente.modal_en_iframe Then
            Return CrearForm_ModalEnIframe(SoloLectura, CrearSiempre)
        Else
            Return CrearForm_General(SoloLectura, CrearSiempre)
        End If
    End Function

    ''' <summary>
    ''' Returns an empty div when there is no data form and Nothing when an exception occurs, so
    ''' callers must handle both. Editable is read-only negated and ANDed with edit permission, but
    ''' a record with no ID and add permission is treated as new and made editable. DivForm is
    ''' reused and its children are cleared, and a new style element is put in pDynamicStylesform on
    ''' each call.
    ''' </summary>
    Protected Function CrearForm_General(ByVal SoloLectura As Boolean, Optional ByVal CrearSiempre As Boolean = False) As System.Web.UI.Control
        Dim Editable As Boolean = (Not SoloLectura) And Me.PermitidoEditar
        If Me.Datoform.DatoFormulario Is Nothing Then Return New HtmlGenericControl("div")

        'si no hay IDRegistroDatosPadre y posiblei ID de Registro de datos es como si fuera nuevo
        If cUtilCadena.IsNull(Me.Datoform.DatoFormulario.IdRegistroDatos) And Me.PermitidoAniadir Then
            Editable = True
        End If

        Try
            If DivForm Is Nothing Then
                DivForm = New HtmlControls.HtmlGenericControl("div")
            End If
            DivForm.Controls.Clear()

            DivForm.ID = "CAMPOFORM_DIVFORM" & Me.NombreControlUnico

            pDynamicStylesform = New HtmlControls.HtmlGenericControl("style")
            DivForm.Controls.Add(pDynamicStylesform)

            ' Row one (cf3) receives the toolbar and row two (cf1) the form, so the toolbar
            ' renders above the form.
            Dim t As New HtmlTable 'contiene el form y los botones centrales
            t.Style.Item("width") = "100%"

            Dim lf3 As New HtmlTableRow
            Dim cf3 As New HtmlTableCell

            t.CellPadding = 0
            t.CellSpacing = 0

            lf3.Cells.Add(cf3)
            t.Rows.Add(lf3)

            Dim lf1 As New HtmlTableRow
            Dim cf1 As New HtmlTableCell
            lf1.Cells.Add(cf1)
            t.Rows.Add(lf1)

            'Tabla de formulario y botones de formulario

            'obtener formulario visual ó Solo lectura
            If (Not CrearSiempre) And (Not EstaElFormularioEnLaListaDeformulariosEnModoModal()) Then
                '** No construir formulario a no ser que sea modal, esté en la lista de cargados(activados) o se pida crearSiempre
                DivForm.EnableViewState = False
                Return DivForm
            End If
            DivForm.EnableViewState = True

            Me.pControlFormulario = cControlFormulario.GetApropiateControlFormulario(Me.pPag, Me.Datoform.DatoFormulario, Nothing)

            Me.pControlFormulario.IncluirControlDeCambiosPropioAlCrearElFormulario = True

            ' Title rule: config value "externo" uses the data form's own title, and any other
            ' value (default "campo") uses the field's title. The parent record ID is set before
            ' the form is built.
            Dim v4 As String = Me.MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_TITULO_MODAL", "campo")
            If v4.Trim.ToLower = "externo" Then
                Me.Datoform.DatoFormulario.Titulo = CType(Me.pCampoFormulario, cCatalogProcesoCampo_Formulario).FormularioParaDatos.Titulo
            Else
                Me.Datoform.DatoFormulario.Titulo = Me.pCampoFormulario.Titulo
            End If
            Me.Datoform.DatoFormulario.IdRegistroDatosPadre = CampoForm.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.MiFormulario.IdRegistroDatos)


            Me.pControlFormulario.CampoContenedor = Me

            CargarValoresPorDefecto()

            ' Receives Not Editable, so a new record with add permission is built editable even
            ' when SoloLectura is True.
            Me.pControlFormulario.ConstruirControl(
                                    Not Editable,
                                    0,
                                    0,
                                    False,
                                    False)
            ' The configured height and width act as minimums for the built form, and the outer
            ' size adds 30px. For example, a form of 350 with AltoFormulario 400 becomes 400, and
            ' Altoform becomes 430.
            If Me.AltoFormulario > Me.pControlFormulario.Altoform_ Then Me.pControlFormulario.Altoform_ = Me.AltoFormulario
            If Me.AnchoFormulario > Me.pControlFormulario.Anchoform Then Me.pControlFormulario.Anchoform = Me.AnchoFormulario
            cf1.Controls.Add(pControlFormulario)

            DivForm.Style.Item("overflow") = "visible"
            Me.Altoform = pControlFormulario.Altoform_ + 30

            Me.Anchoform = pControlFormulario.Anchoform + 30

            ' The table goes to DimensionarYAniadirForm, not straight into DivForm as in the
            ' iframe variant.
            Me.DimensionarYAniadirForm(t)

            ' The toolbar is built after the form, and it uses the SoloLectura value, not the
            ' forced Editable.
            cf3.Controls.Add(Me.CrearPaneDeControlesForm(SoloLectura))

            Return DivForm
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearForm[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Iframe variant: same editability rule, DivForm reuse, title rule and parent ID as
    ''' CrearForm_General. Here no cControlFormulario is built and the modal-list check is not
    ''' applied. The iframe's minimum size comes from AnchoFormulario and AltoFormulario.
    ''' </summary>
    Protected Function CrearForm_ModalEnIframe(ByVal SoloLectura As Boolean, Optional ByVal CrearSiempre As Boolean = False) As System.Web.UI.Control
        Dim Editable As Boolean = (Not SoloLectura) And Me.PermitidoEditar
        If Me.Datoform.DatoFormulario Is Nothing Then Return New HtmlGenericControl("div")

        'si no hay IDRegistroDatosPadre y posiblei ID de Registro de datos es como si fuera nuevo
        If cUtilCadena.IsNull(Me.Datoform.DatoFormulario.IdRegistroDatos) And Me.PermitidoAniadir Then
            Editable = True
        End If

        Try
            If DivForm Is Nothing Then
                DivForm = New HtmlControls.HtmlGenericControl("div")
            End If
            DivForm.Controls.Clear()

            DivForm.ID = "CAMPOFORM_DIVFORM" & Me.NombreControlUnico

            pDynamicStylesform = New HtmlControls.HtmlGenericControl("style")
            DivForm.Controls.Add(pDynamicStylesform)

            Dim t As New HtmlTable 'contiene el form y los botones centrales
            t.Style.Item("width") = "100%"

            Dim lf3 As New HtmlTableRow
            Dim cf3 As New HtmlTableCell

            t.CellPadding = 0
            t.CellSpacing = 0

            lf3.Cells.Add(cf3)
            t.Rows.Add(lf3)

            Dim lf1 As New HtmlTableRow
            Dim cf1 As New HtmlTableCell
            lf1.Cells.Add(cf1)
            t.Rows.Add(lf1)

            Dim div As New HtmlGenericControl("iframe")
            Dim v4 As String = Me.MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_TITULO_MODAL", "campo")
            If v4.Trim.ToLower = "externo" Then
                Me.Datoform.DatoFormulario.Titulo = CType(Me.pCampoFormulario, cCatalogProcesoCampo_Formulario).FormularioParaDatos.Titulo
            Else
                Me.Datoform.DatoFormulario.Titulo = Me.pCampoFormulario.Titulo
            End If
            Me.Datoform.DatoFormulario.IdRegistroDatosPadre = CampoForm.ObtenerPadreIDApropiadoParaElCampoFormulario(Me.MiFormulario.IdRegistroDatos)
            div.Style.Item("min-width") = Me.AnchoFormulario & "px"
            div.Style.Item("min-height") = Me.AltoFormulario & "px"
            div.ID = CAMPOFORM_FRMODALFORM & Me.NombreControlUnico
            cf1.Controls.Add(div)

            DivForm.Style.Item("overflow") = "auto"
            Me.Altoform = Me.AltoFormulario + 30

            Me.Anchoform = Me.AnchoFormulario + 30

            DivForm.Style.Item("overflow") = "auto"
            ' "&" binds more loosely than "+" in VB, so the sum is computed first: AltoFormulario
            ' 500 gives "540px". DivForm gets a fixed size and scrolls.
            DivForm.Style.Item("height") = "" & Me.AltoFormulario + 40 & "px"
            DivForm.Style.Item("width") = "" & Me.AnchoFormulario + 40 & "px"

            DivForm.Controls.Add(t)

            cf3.Controls.Add(Me.CrearPaneDeControlesForm_ModalEnIframe(SoloLectura))

            ' The iframe source is set last, after the iframe is placed in cf1.
            div.Attributes("src") = "./WFDebug.aspx"
            Return DivForm
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearForm[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row toolbar: save-and-exit, save, add (modal only), delete, previous and next
    ''' (modal only), a centered title cell, and cancel. Each permission is ANDed with
    ''' not-read-only. A cell is added only when its creator returns a control. Returns Nothing on
    ''' exception.
    ''' </summary>
    Public Function CrearPaneDeControlesForm(ByVal SoloLectura As Boolean) As System.Web.UI.Control
        Try


            Dim btBorrar As Control
            Dim puedeBorrar As Boolean = (Not SoloLectura) And Me.PermitidoBorrar
            Dim puedeAniadir As Boolean = (Not SoloLectura) And Me.PermitidoAniadir
            Dim puedeEditar As Boolean = (Not SoloLectura) And Me.PermitidoEditar

            ' In VB "=" treats Nothing as equal to "", so a missing ID also counts as a new record
            ' here, which unlocks delete and edit when adding is allowed.
            If Datoform.DatoFormulario.IdRegistroDatos = "" And Me.PermitidoAniadir Then
                puedeBorrar = True
                puedeEditar = True
                'observar el contexto de las vistas de origen esperado ( seguramente sea la misma, esto es poner que sea visible y editable )
            End If
            Dim IdTableBotones As String = "CAMPOFORM_TABLACONTROLESFORM" & Me.NombreControlUnico

            Dim tL As New Table
            tL.Style.Item("width") = "100%"
            tL.ID = IdTableBotones
            tL.CssClass = IIf(Me.Visualizar_Formulario_En_Modo_Acordeon_, " PWcabecera_toolbar_acordeon ", " PWcabecera_toolbar ")
            Dim uL As TableRow = Nothing
            Dim uC As TableCell = Nothing

            uL = New TableRow
            uC = New TableCell
            ' btBorrar holds each button in turn, not only the delete button.
            btBorrar = Me.CrearBTGuardarYSalir(puedeEditar)
            If Not btBorrar Is Nothing Then
                uC.Controls.Add(btBorrar)
                uC.Style.Item("width") = "20px"
                uL.Cells.Add(uC)
            End If

            uC = New TableCell
            btBorrar = Me.CrearBTGuardar(puedeEditar)
            If Not btBorrar Is Nothing Then
                uC.Controls.Add(btBorrar)
                uC.Style.Item("width") = "20px"
                uL.Cells.Add(uC)
            End If


            If Visualizar_Formulario_En_Modo_Modal Then
                uC = New TableCell

                btBorrar = Me.CrearBTAniadirDesdeForm(puedeAniadir)
                If Not btBorrar Is Nothing Then
                    uC.Style.Item("width") = "20px"
                    uC.Controls.Add(btBorrar)
                    uL.Cells.Add(uC)
                End If
            End If

            uC = New TableCell


            ' CrearBtEliminar puts the button into the cell itself and returns whether it did. The
            ' cell is added only on True.
            If Me.CrearBtEliminar(uC, puedeBorrar) Then
                uC.Style.Item("width") = "20px"
                uL.Cells.Add(uC)
            End If

            If Visualizar_Formulario_En_Modo_Modal Then

                uC = New TableCell
                uC.Style.Item("width") = "20px"
                uC.Controls.Add(Me.CrearBTAnterior)
                uL.Cells.Add(uC)

                uC = New TableCell
                uC.Style.Item("width") = "20px"
                uC.Controls.Add(Me.CrearBTSiguiente)
                uL.Cells.Add(uC)


            End If

            Dim uLCelda As New TableCell
            uLCelda.Style.Item("text-align") = "center"
            uL.Cells.Add(uLCelda)
            Dim uIcono As String = ""
            Dim uTitulo As String = ""

            ' The config value is lowercased and split on "|". Part one selects the title source,
            ' and an optional second part "id" appends the record ID. For example, "externo|id"
            ' with ID 42 gives the data form title plus " [ID:42]". An empty value yields one
            ' empty part and the field title.
            Dim xTitulo() As String = MiCom.Get_ConfigValue2String("CONFIG_CAMPOFORMULARIO_TITULO_MODAL", "campo").Trim.ToLower.Split("|"c)

            If xTitulo(0) = "externo" Then
                uTitulo = CType(Me.pCampoFormulario, cCatalogProcesoCampo_Formulario).FormularioParaDatos.Titulo
            Else
                uTitulo = Me.pCampoFormulario.Titulo
            End If
            If xTitulo.Length > 1 AndAlso xTitulo(1) = "id" Then
                uTitulo &= " [ID:" & Datoform.IdRegistroDatos & "]"
            End If
            ' uTitulo is both input and output here, so it is replaced by its resolved, localized
            ' form.
            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, uTitulo, uIcono, uTitulo)
            uLCelda.Text = uTitulo

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            CrearBTCancel(uC)
            uL.Cells.Add(uC)

            ' In accordion mode a click on the title cell fires a click on BTCancelVisible. This
            ' depends on CrearBTCancel, called just before, having left BTCancelVisible with its
            ' ID.
            If Me.Visualizar_Formulario_En_Modo_Acordeon_ Then
                uC.Style.Item("background") = "url(campoform_collapse_acordeon.gif) no-repeat left;"
                uLCelda.Attributes.Item("onclick") = "document.getElementById('" & Me.BTCancelVisible.ID & "').click();"
                uLCelda.Style.Item("cursor") = "pointer"
                uC.Style.Item("cursor") = "pointer"
            End If
            tL.Rows.Add(uL)

            Return tL
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearPaneDeControlesForm[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Iframe toolbar: save-and-exit is a real control, while the next five cells hold bracketed
    ''' text labels and are added whatever the permissions. The title comes only from the field's
    ''' Titulo, with no config lookup, and the cancel cell is last. Returns Nothing on exception.
    ''' </summary>
    Public Function CrearPaneDeControlesForm_ModalEnIframe(ByVal SoloLectura As Boolean) As System.Web.UI.Control
        Try
            Dim btBorrar As Control
            Dim puedeBorrar As Boolean = (Not SoloLectura) And Me.PermitidoBorrar
            Dim puedeAniadir As Boolean = (Not SoloLectura) And Me.PermitidoAniadir
            Dim puedeEditar As Boolean = (Not SoloLectura) And Me.PermitidoEditar

            If cUtilCadena.IsNull(Datoform.DatoFormulario.IdRegistroDatos) And Me.PermitidoAniadir Then
                puedeBorrar = True
                puedeEditar = True
                'observar el contexto de las vistas de origen esperado ( seguramente sea la misma, esto es poner que sea visible y editable )
            End If
            Dim IdTableBotones As String = "CAMPOFORM_TABLACONTROLESFORM" & Me.NombreControlUnico

            Dim tL As New Table
            tL.Style.Item("width") = "100%"
            tL.ID = IdTableBotones
            tL.CssClass = " PWcabecera_toolbar "
            Dim uL As TableRow = Nothing
            Dim uC As TableCell = Nothing

            uL = New TableRow
            uC = New TableCell
            uC.Style.Item("width") = "20px"
            btBorrar = Me.CrearBTGuardarYSalir(puedeEditar)
            If Not btBorrar Is Nothing Then
                uC.Controls.Add(btBorrar)
                uL.Cells.Add(uC)
            End If

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            uC.Text = "[S]"
            uL.Cells.Add(uC)

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            uC.Text = "[ADD]"
            uL.Cells.Add(uC)

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            uC.Text = "[DEL]"
            uL.Cells.Add(uC)

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            uC.Text = "[<-]"
            uL.Cells.Add(uC)

            uC = New TableCell
            uC.Style.Item(" width") = " 20px"
            uC.Text = "[->]"
            uL.Cells.Add(uC)


            Dim uLCelda As New TableCell
            uLCelda.Style.Item("text-align") = "center"
            uL.Cells.Add(uLCelda)
            Dim uIcono As String = ""
            Dim uTitulo As String = ""

            cUtilCaracteresEspeciales.Grupo_Icono_Idioma(MiCom, pCampoFormulario.Titulo, uIcono, uTitulo)
            uLCelda.Text = uTitulo

            uC = New TableCell
            uC.Style.Item("width") = "20px"
            CrearBTCancel(uC)
            uL.Cells.Add(uC)

            tL.Rows.Add(uL)

            Return tL
        Catch ex As Exception
            cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoFormulario.CrearPaneDeControlesForm_ModalEnIframe[" & Me.NombreControl & "]")
            Return Nothing
        End Try
    End Function


#End Region

End Class
