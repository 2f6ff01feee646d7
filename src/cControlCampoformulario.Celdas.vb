Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports _Comunes.cUtilCadena
Imports _Apunte.cCatalogProcesoCampo_Formulario
Imports _Apunte.cCatalogComponentePlan

''' <summary>
''' COntrol dinamico cargado en runtime para pintar datos de tablas en un tbform
''' </summary>
''' <remarks></remarks>
Partial Public Class cControlCampoformulario
    Inherits cControlCampoConFormularioModal

#Region "Celdas para Archivo"
    'si es un archivo, no hay que buscar el campo del plan
    ''' <summary>
    ''' obtiene un icono para descargar el archivo
    ''' </summary>
    ''' <param name="AuxCampo">Campo del formulario</param>
    ''' <param name="Id">ID del registro del campo del formulario que estamos rellenando</param>
    ''' <remarks></remarks>
    Protected Overridable Sub pRellenarCelda_Archivo(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal Id As String _
                                                     , ByVal NombreCampo As String, ByVal Dato As _Apunte.cDatoProceso)
        ' An empty value gets a plain generic cell with no icon, and nothing is registered for
        ' download.
        If cUtilCadena.IsNull(TextoColumna) Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
            Exit Sub
        End If

        ' The ID combines the control's unique name, the field name and the record id, so icons
        ' differ across rows, fields and several instances of this control. DownloadFile relies on
        ' the ID to find the matching entry in pDatosParaUploadArchivo.
        Dim IdButtonCFG As String = "CFORM_OPEN_" & NombreControlUnico & "_" & NombreCampo & "_" & Id

        '59260: puede ser delicado: se pierde cuando hay nombres identicos. 
        Dim NombreClean As String = pPrepararTextoColumna_(TextoColumna, True)

        Dim Ico As New System.Web.UI.WebControls.ImageButton
        Ico.CssClass = " PWicono PWicono_app_control_table "

        Ico.ID = IdButtonCFG
        cUtilMisc.faux_set_tooltip(pPag, Ico, MiCom.GetWord("¬Descargar", Nothing), cUtilMisc.TooltipPosition.top, "")

        '64973-2
        '3421>Lo anterior hace que en pocas ocasiones sea posible descargar algo porque al haber cambiado
        ' de pagina (recarga) hay informacion de seguridad que ha perdido el navegador poe cambios en la 
        'url de formularios
        Ico.ImageUrl = cControlCampoSelectorArchivos.pAuxIconoXTipoFichero(MiCom, NombreClean)
        ' OnClientClick only stops the event from reaching enclosing elements. The postback still
        ' happens, so the server Click handler can stream the file.
        Ico.OnClientClick = "javascript:StopEvent(event);"
        'lo hacemos click de servidor para que se descargue el fichero por codigo

        AddHandler Ico.Click, AddressOf DownloadFile

        Dim Sp2 As HtmlGenericControl = New HtmlGenericControl("span")
        Sp2.InnerHtml = " " & NombreClean

        ' Collection.Add throws on a duplicate key, so a control ID that is already registered
        ' keeps its first entry. DownloadFile finds the row's file data by the clicked button's
        ' ID.
        If Not pDatosParaUploadArchivo.Contains(Ico.ID) Then
            Dim aux As New cAuxParaUploadArchivo
            aux.IdControl = Ico.ID
            aux.Id = Id
            aux.Dato = Dato
            aux.Nombre = TextoColumna
            pDatosParaUploadArchivo.Add(aux, Ico.ID)
        End If

        Dim HIDDEN As New HtmlControls.HtmlInputHidden
        HIDDEN.ID = "CFORM_OPINFO_" & NombreControlUnico & "_" & NombreCampo & "_" & Id

        'no queremos separaciones entre el icono y el nombre
        '62822
        TC.Style.Item("white-space") = "nowrap"
        ' The icon is shown unless the field is read-only and its readonly_download property is
        ' false. The default is true, so read-only fields still offer the download. The name span
        ' is always added.
        If Not AuxCampo.Sololectura_ Or AuxCampo.PropiedadesAvanzadas.ItemValueBool("readonly_download", True) Then TC.Controls.Add(Ico)
        TC.Controls.Add(Sp2)



    End Sub
#End Region

#Region "celdas para Numerico"


    ''' <summary>
    ''' Salta a otro sitio
    ''' </summary>
    ''' <remarks>bt_up_down.gif -> ver pApuntarAImagen</remarks>
    Protected Overridable Sub pRellenarCelda_Numerico(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo)
        pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
    End Sub

#End Region


#Region "celdas para ListaLink"


    ''' <summary>
    ''' si es lista, hacemos una traduccion inicial que luego se vera de nuevo en pRellenarCelda_Generico 
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub pRellenarCelda_Lista(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo, ByVal Traducir As Boolean)
        ' Non-numeric values, or a missing field, skip the list lookup. A number with no entry in
        ' Lista is shown as the raw number.
        If Not IsNumeric(TextoColumna) Or AuxCampo Is Nothing Then
            pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, Traducir)
            Exit Sub
        End If

        If TypeOf AuxCampo Is _Apunte.cCatalogProceso_CampoLista Then
            Dim c As _Apunte.cCatalogProceso_CampoLista = AuxCampo
            If c.Lista.ContainsKey(TextoColumna) Then
                TextoColumna = c.Lista.Item(TextoColumna)
            End If
        End If

        pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, Traducir)

    End Sub


#End Region


#Region "el editor de código"
    'si es archivo, no hay que buscar el campo del plan
    ''' <param name="AuxCampo">Campo del formulario</param>
    ''' <remarks></remarks>
    Protected Overridable Sub pRellenarCelda_EditorDeCodigo(ByRef TC As TableCell, ByVal TextoColumna As String, ByRef AuxCampo As _Apunte.cCatalogProcesoCampo)
        ' Nothing becomes empty so the Trim and Replace calls below have a string to work on.
        If TextoColumna Is Nothing Then TextoColumna = String.Empty
        '-------------------------

        If cUtilCadena.IsNull(TextoColumna) Then pRellenarCelda_Generico(TC, String.Empty, AuxCampo, False) : Exit Sub

        If _Apunte.cCalculo.StrScript2TipoCalculo(TextoColumna) = _Apunte.cCalculo.eTipoMotorCalculo.JScript Then
            ' The marker followed by CRLF is removed first so its line break goes with it. The
            ' bare marker is removed after that.
            TextoColumna = TextoColumna.Trim.Replace("/*[type=jscript]*/" & vbCrLf, String.Empty).Replace("/*[type=jscript]*/", String.Empty)
        Else
            TextoColumna = TextoColumna.Trim.Replace("/*[type=sql]*/" & vbCrLf, String.Empty).Replace("/*[type=sql]*/", String.Empty)
        End If

        ' Texts over 255 characters are cut to 250, then CRLF and " ..." are added. A
        ' 300-character script becomes 256 characters. Texts of 251 to 255 characters are kept
        ' whole.
        If TextoColumna.Length > 255 Then TextoColumna = TextoColumna.Substring(0, 250) & vbCrLf & " ..."
        Dim aKk As HtmlControl = pRellenarCelda_Generico(TC, TextoColumna, AuxCampo, False)
        ' The classes are appended to whatever pRellenarCelda_Generico returned, so that call must
        ' return a control here.
        aKk.Attributes("class") &= " form-control PWTextBox  PWTextBoxDisabled  PWTextBoxCode "
        aKk.Style.Item("float") = "none"
        aKk.Style.Item("display") = "table"
        aKk.Style.Item("width") = "100%"
    End Sub

#End Region

#Region "Informar celdas genericas"

    Protected Sub DownloadFile(sender As Object, e As System.Web.UI.ImageClickEventArgs)
        Dim b As Web.UI.WebControls.ImageButton = sender
        ' A click from an ID that was never registered does nothing.
        If Not pDatosParaUploadArchivo.Contains(b.ID) Then
            Exit Sub
        End If
        Dim AuxUP As cAuxParaUploadArchivo = pDatosParaUploadArchivo(b.ID)
        If AuxUP Is Nothing Then Exit Sub
        Dim d As _Apunte.cDatoProcesoArchivo = AuxUP.Dato
        Dim Valor As Object = d.ObjValor
        Dim IdRegistro As String = d.IdRegistroDatos

        Dim PATH_PHYSYCAL As String = GetPhysycalPath()
        ' Older temporary files are purged before a new one is written. Their age limit comes from
        ' CONFIG_FILE_TIME_TMP_FILES.
        _Comunes.cUtilTmpFiles.BorrarFicherosAntiguos(PATH_PHYSYCAL, MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")

        Try

            Dim ALLOW_ACCENTUATED_NAMES As Boolean

            ' The shared Dato is pointed at this row's file name and record id so ExtractFichero
            ' reads this row. The saved Valor and IdRegistro are written back at the end of the
            ' method.
            d.ObjValor = AuxUP.Nombre
            d.IdRegistroDatos = AuxUP.Id
            Dim NombreArchivo As String = (d.ObjValor).ToString()
            ' A blank name becomes "Archivo" only for building the temporary file name. The name
            ' the user receives is NombreArchivo, left untrimmed.
            Dim NombreArchivoLimpio As String = IIf(NombreArchivo.Trim = "", "Archivo", NombreArchivo.Trim)

            ALLOW_ACCENTUATED_NAMES = MiCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE")
            NombreArchivoLimpio = cUtilCadena.NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(NombreArchivoLimpio, ALLOW_ACCENTUATED_NAMES)

            'obtengo un nombre unico para el fichero temporal
            Dim sNg As String = System.DateTime.Now().ToString("yyyyMMdd_hhmmss_")
            ' The temporary name is a timestamp prefix plus the hash of name, control and button,
            ' with the minus sign dropped. A hash of -1234 gives "..._1234". "hh" is the 12-hour
            ' clock, so the hash is what separates files made in the same second.
            Dim NG As String = sNg & (NombreArchivoLimpio & NombreControlUnico & b.ID).GetHashCode.ToString.Replace("-", "")


            ' BDPLAN and UFDOC write into the TmpFiles folder under the application root. Any
            ' other storage value writes under GetPhysycalPath.
            Select Case CStr(DatoProceso.MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE"))
                Case "BDPLAN"
                    ' A backslash is inserted only when the application path does not already end
                    ' with one.
                    Dim FILE_NAME As String = pPag.Request.PhysicalApplicationPath & IIf(pPag.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") & "TmpFiles\" & NG
                    If Not d.ExtractFichero(FILE_NAME) Then Exit Try
                    cUtilMisc.OpenFile(pPag, FILE_NAME, NombreArchivo)
                Case "UFDOC"
                    Dim FILE_NAME As String = pPag.Request.PhysicalApplicationPath & IIf(pPag.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") & "TmpFiles\" & NG
                    If Not d.ExtractFichero(FILE_NAME) Then Exit Try
                    cUtilMisc.OpenFile(pPag, FILE_NAME, NombreArchivo)

                Case Else
                    Dim FILE_NAME As String = PATH_PHYSYCAL & NG
                    If Not d.ExtractFichero(FILE_NAME) Then Exit Try
                    cUtilMisc.OpenFile(pPag, FILE_NAME, NombreArchivo)
            End Select



        Catch ex As Exception
        End Try
        ' The values taken before the swap are put back so Dato describes its own record again.
        d.ObjValor = Valor
        d.IdRegistroDatos = IdRegistro
    End Sub

    'Boton eliminar registro. 
    '[Sustituimos la vieja manera, que le creaba un boton al lado del eliminar. Este estaba escondido y cuando se hacia
    '  click al boton de Eliminar imagen, se invocaba el boton oculto. Así se podría buscar internamente en el codigo
    '  porque habia un ID de referencia.
    'La ventaja con esta es que no te manda a hacerse el inicio del formulario por servidor y puedes delegar en cliente. ]
    ''' <summary>
    ''' Crear la celda con el botón de borrar de servidor pero que invoca una instrucción js que hace la petición ajax de borrar
    ''' </summary>
    ''' <param name="aStrParaId"></param>
    ''' <returns></returns>
    ''' <remarks>El borrado al final invoca a ProcessRowDeleteOnReceive_FromCliente() donde se hace lo que se hace en el borrado por servidor </remarks>
    Protected Function CrearCeldaBorrarAsync(ByVal aStrParaId As String) As TableCell
        Dim C As New TableCell
        C.CssClass = " PWTableCell  PWTableCellHeaderIcon "
        Try
            Dim IMG As New HtmlControls.HtmlImage
            ' The suffix "_A" keeps this ID apart from the "_V" image and the hidden button of the
            ' server-side variant.
            IMG.ID = "CAMPOFORM_BTELIMINARDESDETAB_A" & NombreControlUnico & "_" & aStrParaId
            IMG.Attributes("class") = " PWicono PWicono_app_celda_tabla "
            IMG.Style.Item("cursor") = "pointer"
            IMG.Src = IIf(CampoForm.ConBajas, _Apunte.cAppIco.UrlIcoXNombre("campoform_dar_de_baja.gif", MiCom), _Apunte.cAppIco.UrlIcoXNombre("campoform_borrar.gif", MiCom))

            Dim sTxt As String = IIf(CampoForm.ConBajas, "¬Dar de baja", "¬Eliminar")
            sTxt = CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_tooltip", sTxt)

            cUtilMisc.faux_set_tooltip(pPag, IMG, MiCom.GetWord(sTxt, Nothing), cUtilMisc.TooltipPosition.top, "")

            'Un click en eliminar NO puede hacer que se envíen los datos. No es usable: si hay un campo oblidado se pierden datos

            Dim sConfirm As String = IIf(CampoForm.ConBajas, "¬Se va a dar de baja el registro. Esta operación no podra deshacerse.", "¬Se va a eliminar el registro. Esta operación no podra deshacerse.")
            sConfirm = CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_txt_confirm", sConfirm)

            Dim SidAux As String = strParaId2Id(aStrParaId)
            ' The user must confirm before CampoFormDeleteAsync runs. It receives the image
            ' selector, the field name, the record id derived from aStrParaId, and the container's
            ' form getter.
            IMG.Attributes("onclick") = cUtilMisc.ConfirmAnGoXEval(MiCom, sConfirm, Nothing, _Apunte.cApunteGen.eTiposDeAlert.Normal, "CampoFormDeleteAsync('#" & IMG.ID & "','" & CampoForm.Nombre & "','" & SidAux & "',GetForm" & MiControlFormularioContenedor.NombreControl & ")", Nothing, True)

            C.Controls.Add(IMG)
            C.HorizontalAlign = HorizontalAlign.Center
            C.VerticalAlign = VerticalAlign.Top
            ' The cell stops click propagation so clicking around the icon does not trigger
            ' handlers on enclosing elements.
            C.Attributes("onclick") = "javascript:StopEvent(event);"
            C.Style.Item("cursor") = "default"
            Return C
        Catch ex As Exception
            Return C
        End Try
    End Function


    ''' <summary>
    ''' CrearCeldaBorrar crear la celda que va en el proceso de eliminar (provocar el borrado) 
    ''' + confirmacion
    ''' </summary>
    ''' <param name="aStrParaId">Creamos un boton asociado (el eliminar verdadero)</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Se asocia un boton tambien para que pueda ser un ID enviado por AjaxFormEnviar. 
    ''' La celda, en el click hace un evento click del B asociado.
    ''' </remarks>
    Protected Function CrearCeldaBorrar(ByVal aStrParaId As String) As TableCell
        ' The asynchronous delete is used unless CONFIG_FORM_BOTONES_ASINCRONOS is off or the form
        ' uses the FichaWizardHorizontal style. Those cases use the hidden server button below.
        If MiCom.Habilitado("CONFIG_FORM_BOTONES_ASINCRONOS") And CampoForm.FormularioParaDatos.Estilo <> _Apunte.cCatalogFormulario.eEstiloTabs.FichaWizardHorizontal Then Return CrearCeldaBorrarAsync(aStrParaId)

        Dim C As New TableCell
        C.CssClass = " PWTableCell  PWTableCellHeaderIcon "
        Try
            Dim IMG As New HtmlControls.HtmlImage
            IMG.ID = "CAMPOFORM_BTELIMINARDESDETAB_V" & NombreControlUnico & "_" & aStrParaId
            IMG.Attributes("class") = " PWicono PWicono_app_celda_tabla "
            IMG.Style.Item("cursor") = "pointer"
            IMG.Src = IIf(CampoForm.ConBajas, _Apunte.cAppIco.UrlIcoXNombre("campoform_dar_de_baja.gif", MiCom), _Apunte.cAppIco.UrlIcoXNombre("campoform_borrar.gif", MiCom))

            Dim sTxt As String = IIf(CampoForm.ConBajas, "¬Dar de baja", "¬Eliminar")
            sTxt = CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_tooltip", sTxt)

            cUtilMisc.faux_set_tooltip(pPag, IMG, MiCom.GetWord(sTxt, Nothing), cUtilMisc.TooltipPosition.top, "")

            'Un click en eliminar NO puede hacer que se envíen los datos. No es usable: si hay un campo oblidado se pierden datos
            Dim BT As New Button
            ' The button is hidden and is clicked by script after the confirmation. It must be
            ' recreated with this same ID on postback, or ASP.NET will not raise its Click event.
            BT.ID = "CAMPOFORM_BTELIMINARDESDETAB" & NombreControlUnico & "_" & aStrParaId
            BT.Style.Item("display") = "none"

            Dim sConfirm As String = IIf(CampoForm.ConBajas, "¬Se va a dar de baja el registro. Esta operación no podra deshacerse.", "¬Se va a eliminar el registro. Esta operación no podra deshacerse.")
            sConfirm = CampoForm.PropiedadesAvanzadas.ItemValueSTR("del_reg_txt_confirm", sConfirm)

            ' The confirmation targets BT.ID, so BT's ID has to be set before this line.
            IMG.Attributes("onclick") = cUtilMisc.ConfirmAnGoXId(MiCom, sConfirm, Nothing, _Apunte.cApunteGen.eTiposDeAlert.Normal, BT.ID, Nothing, True)
            AddHandler BT.Click, AddressOf BTeliminar2_Click

            C.Controls.Add(IMG)
            C.Controls.Add(BT)
            C.HorizontalAlign = HorizontalAlign.Center
            C.VerticalAlign = VerticalAlign.Top
            C.Attributes("onclick") = "javascript:StopEvent(event);"
            C.Style.Item("cursor") = "default"
            Return C
        Catch ex As Exception
            Return C
        End Try
    End Function


    ''' <summary>
    ''' Celda capacidad nuevo.
    ''' La celda de cabecera NO puede estar en el aspx. La ponemos por código aquí o en el web
    ''' Es más: NO es nada diferente de las demás cabeceras comunes. Si no la pones en el webform NO se pintará
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function CrearCeldaAniadir() As TableHeaderCell
        Dim c As New TableHeaderCell
        c.CssClass = " PWTableCellHeader  PWTableCellHeaderIcon "

        BTAniadirDesdeTabla = New ImageButton
        BTAniadirDesdeTabla.CssClass = " PWicono PWicono_app_celda_tabla "
        BTAniadirDesdeTabla.ImageUrl = _Apunte.cAppIco.UrlIcoXNombre("campoform_nuevo.gif", MiCom)
        Dim sTxt As String = CampoForm.PropiedadesAvanzadas.ItemValueSTR("new_reg_txt", "¬Nuevo registro")
        Dim sToolTip As String = CampoForm.PropiedadesAvanzadas.ItemValueSTR("new_reg_tooltip", sTxt)

        BTAniadirDesdeTabla.ID = "CAMPOFORM_BTANIADIR" & NombreControlUnico
        cUtilMisc.faux_set_tooltip(pPag, BTAniadirDesdeTabla, MiCom.GetWord(sToolTip, Nothing), cUtilMisc.TooltipPosition.top, "")
        ' The wait screen is shown on the client before the postback starts.
        BTAniadirDesdeTabla.OnClientClick = "javascript:PantallaEnEspera('');"
        AddHandler BTAniadirDesdeTabla.Click, AddressOf BTaniadirDesdeTabla_Click_img
        c.Controls.Add(BTAniadirDesdeTabla)
        c.HorizontalAlign = HorizontalAlign.Center
        c.VerticalAlign = VerticalAlign.Top

        Return c
    End Function


    ''' <summary>
    ''' Crea la fila que creará un nuevo regitro al ser pulsada. 
    ''' Usa la propiedad new_reg_txt
    ''' </summary>
    ''' <param name="colspan">Número de columnas que ocupará la primera celda (abarcando total por defecto)</param>
    ''' <returns></returns>
    ''' <remarks>La propiedad new_reg_txt se usa como cabecera de la fila</remarks>
    Protected Overridable Function Crear_Link_AniadirEnTabla(ByVal colspan As Integer) As TableRow
        Dim c As New TableCell
        c.ColumnSpan = colspan
        ' The same row object is reused. Clearing its cells keeps repeated calls from stacking a
        ' second link cell. TRFinal_NuevoRegistro must already exist.
        TRFinal_NuevoRegistro.Cells.Clear()
        TRFinal_NuevoRegistro.Cells.Add(c)
        TRFinal_NuevoRegistro.CssClass = " PWTableRowNuevoRegistro "
        Dim sTxt As String = CampoForm.PropiedadesAvanzadas.ItemValueSTR("new_reg_txt", "¬Nuevo registro")
        Dim lb As New LinkButton
        lb.Text = MiCom.GetWord(sTxt, Nothing)
        lb.CssClass = " text-links PWLink "
        ' This fixed ID lets the link raise its Click event on postback.
        lb.ID = CAMPOFORM_LBANIADIR & NombreControlUnico

        AddHandler lb.Click, AddressOf BTaniadirDesdeTabla_Click
        c.HorizontalAlign = HorizontalAlign.Left
        c.Controls.Add(lb)
        Return TRFinal_NuevoRegistro
    End Function

    ''' <summary>
    ''' COnstruir la celda de radio o de checkbox en la seleccion
    ''' </summary>
    ''' <param name="aModoseleccion"></param>
    ''' <returns></returns>
    ''' <remarks>ID con los valores de IDREGDATOS, separados por #</remarks>
    Protected Function CrearCeldaSeleccion(ByVal aStrParaId As String, ByVal aModoseleccion As _Apunte.eCampoFormularioModoSeleccion, ByVal aSeleccionable As Boolean) As TableCell
        Dim C As New TableCell
        C.CssClass = " PWTableCell  PWTableCellHeaderIcon "
        ' The cell is five pixels wider than a button. An Ancho_Boton of 20 gives 25px.
        C.Style.Item("width") = (Me.Ancho_Boton + 5).ToString & "px"
        C.Style.Item("max-width") = (Me.Ancho_Boton + 5).ToString & "px"
        C.HorizontalAlign = HorizontalAlign.Center
        C.VerticalAlign = VerticalAlign.Top
        C.Attributes("onclick") = "javascript:StopEvent(event);"
        C.Style.Item("cursor") = "default"

        'sinrejilla: 11969: hay que recogerlo asi para que no salga feo

        Dim aId As String = strParaId2Id(aStrParaId)

        Try
            Dim Check As New HtmlControls.HtmlInputCheckBox
            Dim radio As New HtmlControls.HtmlInputRadioButton

            Dim Valor As Boolean = False
            ' Rows not listed in Seleccionados get an empty cell with no checkbox or radio.
            If Not Datoform.Seleccionados.Contains(aId) Then Return C

            Dim SelectionSentence As String = Datoform.SQLSeleccion2(aId, ModoSeleccion = _Apunte.eCampoFormularioModoSeleccion.MultipleConCeldaSeleccionar)
            ' The selection sentence is sent to the browser only in encrypted form.
            SelectionSentence = _Comunes.cUtilCrypto.FastEncrypt(SelectionSentence, "<AJAXFORM_ENCRYPTION_KEY>", "")
            Valor = Datoform.Seleccionados.EstaSeleccionado(aId)


            Dim AuxStrAJAX As String = String.Empty
            ' '__thisID__' is a placeholder. It is replaced below by the ID of the checkbox or
            ' radio that owns the handler.
            AuxStrAJAX = "javascript:CAMPOFORM_AJAXSELECT(" & Str2JavascriptParametro(SelectionSentence, "'") & ",'__thisID__'); "
            ' Setting the touched field marks the form as changed for the check made before
            ' leaving the page.
            If ComprobarCambiosAntesDeSalir Then
                AuxStrAJAX &= " document.getElementById('" & Me.Ref2HiddenControlTouch.ID & "').value='1'; "
            End If

            If aModoseleccion = _Apunte.eCampoFormularioModoSeleccion.MultipleConCeldaSeleccionar Then


                Check.ID = CAMPOFORM_CHKSELEC & NombreControlUnico & "_" & aStrParaId
                Check.Checked = Valor
                Check.Disabled = Not aSeleccionable
                Dim aux As System.Web.UI.AttributeCollection = Check.Attributes
                aux.Item("onchange") &= AuxStrAJAX.Replace("__thisID__", Check.ID)
                C.Controls.Add(Check)
            ElseIf aModoseleccion = _Apunte.eCampoFormularioModoSeleccion.Unico Then
                radio.ID = CAMPOFORM_CHKSELEC & NombreControlUnico & "_" & aStrParaId
                ' Every row radio shares this Name, so the browser keeps at most one of them
                ' checked.
                radio.Name = CAMPOFORM_CHKSELEC & NombreControlUnico
                radio.Checked = Valor
                radio.Disabled = Not aSeleccionable

                Dim aux As System.Web.UI.AttributeCollection = radio.Attributes
                aux.Item("onchange") &= AuxStrAJAX.Replace("__thisID__", radio.ID)
                C.Controls.Add(radio)

            End If
        Catch ex As Exception
        End Try
        Return C
    End Function


    ''' <summary>
    ''' Iniciarliza los datos de la cabecera de un icono
    ''' </summary>
    ''' <param name="C"></param>
    ''' <remarks></remarks>
    Protected Sub InicializarIconoCabecera(ByRef C As TableHeaderCell)
        C.CssClass = " PWTableCellHeader  PWTableCellHeaderIcon "
        C.Style.Item("width") = (Me.Ancho_Boton + 5).ToString & "px"
        C.Style.Item("max-width") = (Me.Ancho_Boton + 5).ToString & "px"
        C.HorizontalAlign = HorizontalAlign.Center
        C.VerticalAlign = VerticalAlign.Top
    End Sub


    ''' <summary>
    ''' Cabecera para la seleccion
    ''' </summary>
    ''' <param name="aModoseleccion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function pCrearCeldaCabeceraSeleccion(ByVal aModoseleccion As _Apunte.eCampoFormularioModoSeleccion, ByVal aSeleccionable As Boolean) As TableHeaderCell
        Dim C As New TableHeaderCell
        InicializarIconoCabecera(C)
        Try
            ' The clear-selection header exists only for single selection when rows are
            ' selectable.
            If aModoseleccion = _Apunte.eCampoFormularioModoSeleccion.Unico And aSeleccionable Then

                Dim radio As New HtmlControls.HtmlInputRadioButton
                ' The hidden radio shares the row radios' Name. Checking it unchecks every row
                ' radio, and its own ID differs from theirs.
                radio.ID = CAMPOFORM_CHKBORRAR & NombreControlUnico
                radio.Name = CAMPOFORM_CHKSELEC & NombreControlUnico
                radio.Checked = False
                radio.Style.Item("display") = "none"
                C.Controls.Add(radio)
                Dim AuxStrAJAX As String = String.Empty
                ' An empty record id is passed here, as opposed to the row id passed in
                ' CrearCeldaSeleccion.
                Dim SelectionSentence As String = Datoform.SQLSeleccion2(String.Empty, ModoSeleccion = _Apunte.eCampoFormularioModoSeleccion.MultipleConCeldaSeleccionar)
                SelectionSentence = _Comunes.cUtilCrypto.FastEncrypt(SelectionSentence, "<AJAXFORM_ENCRYPTION_KEY>", "")

                AuxStrAJAX = "CAMPOFORM_AJAXSELECT(" & Str2JavascriptParametro(SelectionSentence, "'") & ",'" & radio.ID & "'); "
                If ComprobarCambiosAntesDeSalir Then
                    AuxStrAJAX &= " document.getElementById('" & Me.Ref2HiddenControlTouch.ID & "',document.getElementById('" & radio.ID & "')).value='1';"
                End If

                Dim Boton As New HtmlControls.HtmlImage
                Boton.Attributes("class") = " PWicono PWicono_app_celda_tabla "
                Boton.Src = _Apunte.cAppIco.UrlIcoXNombre("campoform_borrar_seleccion.gif", MiCom)
                Boton.Style.Item("cursor") = "pointer"
                Boton.Attributes("onclick") = "javascript:document.getElementById('" & radio.ID & "').checked=true; " & AuxStrAJAX
                Boton.Alt = MiCom.GetWord("¬Borrar selección", Nothing)
                cUtilMisc.faux_set_tooltip(pPag, Boton, Boton.Alt, cUtilMisc.TooltipPosition.top, "")
                C.Controls.Add(Boton)
            End If

        Catch ex As Exception
        End Try
        Return C
    End Function

    ''' <summary>
    ''' Crear boton de editar para la fila. Boton de servidor fijo (no dinámico). 
    ''' </summary>
    ''' <param name="aStrParaId">STr para el id de fila del componente (registro de la tabla de datos)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pCrearBotornDeEditarRow(ByVal aStrParaId As String) As Button
        Dim BT As New Button
        '63198=humanizar el ID
        BT.ID = CAMPOFORM_BUTTONROWEDIT & Me.NombreControlUnico & aStrParaId
        BT.Style.Item("display") = "none"
        AddHandler BT.Click, AddressOf Me.BTedit_Click
        ' The button goes into DivTablaDatos rather than a cell, and it stays hidden.
        DivTablaDatos.Controls.Add(BT)
        Return BT
    End Function

    ''' <summary>
    ''' Crea una fila con el aviso de que no se pueden añadir registros hasta guardar
    ''' </summary>
    ''' <param name="Numcolumnas">Número de columnas que ocupará la celda</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CrearTableRowAvisoNoSePuedenAniadirRegistros(ByVal Numcolumnas As Integer) As TableRow
        Dim C As New TableCell
        C.ColumnSpan = Numcolumnas
        Dim TR As New TableRow
        C.CssClass = " PWTitulo2 "
        C.Style.Item("text-align") = "center"
        C.Style.Item("padding-top") = "5px"
        C.Text = MiCom.GetWord("¬No se puede añadir una fila. Antes debe guardar", Nothing)
        TR.Cells.Add(C)
        Return TR
    End Function

#End Region

#Region "Oculto"

    ''' <summary>
    ''' Se crea un Button y se pone como no visible. Tiene el ID ordinario con "CAMPOFORM_BTEDITAR" delante, de momento.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Cuando  se haga clic en el boton del tag <A href> se invocará al click de este B y edita la ficah 
    ''' padre sin tener problemas de accesibilidad del@s formulari@s de jerarquia superior. </remarks>
    Protected Overridable Function CrearBotonOcultoDeEditar() As Button
        BTEditar = New Button
        ' One hidden edit button per control instance. Its ID must be the same on every postback
        ' for BTedit_Click to run.
        BTEditar.ID = "CAMPOFORM_BTEDITAR" & NombreControlUnico
        AddHandler BTEditar.Click, AddressOf BTedit_Click
        BTEditar.Style.Item("display") = "none"
        Return BTEditar
    End Function


    Protected Sub CrearBotonDeExportarAExcel(ByVal aL As System.Web.UI.WebControls.Label)
        Dim aKL As System.Web.UI.Control = Nothing

        Dim Modo As String = MiCom.Get_ConfigValue2String("CONFIG_EXPORT_XLS_MODO", "xlsx")

        ' Only "html", ignoring case and surrounding spaces, selects the HTML export. Any other
        ' value, including the default "xlsx", uses the XLSX export.
        If Modo.ToLower.Trim = "html" Then
            aKL = pCrearBotonDeExportarAExcel_HTML(aL)
        Else '"xlsx"
            aKL = pCrearBotonDeExportarAExcel_NPOI_XLSX(aL)
        End If
        cUtilMisc.faux_set_tooltip(pPag, aKL, MiCom.GetWord("¬Exportar a Excel", Nothing), cUtilMisc.TooltipPosition.top, "")
        ' A Label that has child controls renders them instead of its Text. Existing text is
        ' therefore moved into a span placed before the button, so it is not lost.
        If cUtilCadena.IsNull(aL.Text) Then
            aL.Controls.Add(aKL)
        Else
            Dim newspan As HtmlGenericControl = New HtmlGenericControl("span")
            newspan.InnerText = aL.Text
            aL.Text = String.Empty
            aL.Controls.Add(newspan)
            aL.Controls.Add(aKL)
        End If

    End Sub

#End Region
End Class
