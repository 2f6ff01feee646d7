' Provides the web form field for attaching a single file to a record: choosing, replacing,
' downloading, deleting and optionally signing it. CreateControls builds a container holding a
' hidden FileUpload, a name text box, image buttons and a small script. Choosing a file fires the
' input's onchange, which clicks a hidden server button and posts back to
' pFileUpload_OnChange_SubirFicheroAlServidor; deleting works the same way through a hidden delete
' button. With automatic saving the change is written at once; otherwise it is recorded in the
' Modificar, Borrar and temporary-path members of DatoArchivo. AsignarValor, ModificarDatoProceso
' and DownloadFile later read those members. Every handler uses controls that CreateControls
' creates, so it must run before any event arrives.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes
Imports _Comunes.cUtilCadena

Public Class cControlCampoSelectorArchivos
    Inherits cControlCampoConFormularioModal

    ''' <summary>
    ''' Only hands the page to the base class; Fup, LBNombre and the buttons stay Nothing until
    ''' CreateControls builds them.
    ''' </summary>
    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    ''' <summary>
    ''' Asks MiCom on every read whether the configuration key is enabled. When it is false,
    ''' EstablecerReadOnlyEnPreRender forces the name box to read-only and ModificarDatoProceso does
    ''' not copy a typed name into the value, except when an upload is pending.
    ''' </summary>
    Public ReadOnly Property SePuedeModificarElNombreDelFichero() As Boolean
        Get
            Dim ret = MiCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_MODIFICARNOMBRE")
            Return ret
        End Get
    End Property

#Region "Controles"
    Protected Const ESTADO_SINCAMBIOS = ""
    Protected Const ESTADO_MODIFICADO = "1"
    Protected Const ESTADO_BORRADO = "2"

    ''' <summary>
    ''' Used only by DimensionarControl_Responsive: the container gets this minimum width, and the
    ''' file input and name box get it minus three button widths. With a button width of 20, for
    ''' example, that is 120 - 60 = 60px.
    ''' </summary>
    Protected MINWIDTHSELECTOR As Integer = 120 ' mitad más grande que el boton por defecto (60px)

    ''' <summary>
    ''' Forwards straight to the base field; CampoArchivo reads the same object through its
    ''' file-specific type.
    ''' </summary>
    Public Overloads Overrides Property CampoFormulario() As _Apunte.cCatalogProcesoCampo
        Get
            Return MyBase.pCampoFormulario
        End Get
        Set(ByVal value As _Apunte.cCatalogProcesoCampo)
            MyBase.pCampoFormulario = value
        End Set
    End Property

    ''' <summary>
    ''' Yields Nothing when no process datum is bound, which the upload and delete handlers check
    ''' for. Otherwise the datum is returned converted to the file-specific datum type.
    ''' </summary>
    Public ReadOnly Property DatoArchivo As cDatoProcesoArchivo
        Get
            If DatoProceso Is Nothing Then Return Nothing
            Return DatoProceso
        End Get
    End Property

    ''' <summary>
    ''' Gives access to the file-specific settings read across this class: allowed extensions,
    ''' maximum size in KB, automatic saving and electronic signature.
    ''' </summary>
    Public ReadOnly Property CampoArchivo As cCatalogProcesoCampo_Archivo
        Get
            Return CampoFormulario
        End Get
    End Property

    Private WithEvents BTNDel As System.Web.UI.WebControls.ImageButton

    ''' <summary>
    ''' Shows the current or pending file name, and when renaming is allowed the user can edit it.
    ''' Its text is what ModificarDatoProceso stores as the new name.
    ''' </summary>
    Protected LBNombre As TextBox
    ''' <summary>
    ''' Created with the instance rather than in CreateControls, so the object and its value survive
    ''' control rebuilds. It holds the last accepted name for the client-side empty-name check and
    ''' for restoring the name when a deletion is pending.
    ''' </summary>
    Protected HIDDENNombreOld As New HiddenField

    ''' <summary>
    ''' BTNUp is the visible add image, which only runs client script. BTNOpen posts back to
    ''' DownloadFile. BTNDelV is the visible delete image that clicks the hidden server button
    ''' BTNDelH.
    ''' </summary>
    Protected BTNUp As System.Web.UI.HtmlControls.HtmlImage
    Protected BTNOpen As System.Web.UI.WebControls.ImageButton

    Protected BTNDelV As System.Web.UI.HtmlControls.HtmlImage
    Protected BTNDelH As System.Web.UI.WebControls.Button

    Protected BTNFirmar As System.Web.UI.WebControls.ImageButton
    Protected BTNFirmarBack As System.Web.UI.WebControls.ImageButton
    Protected BTNNoFirmarBack As System.Web.UI.HtmlControls.HtmlButton

    Protected BTNDatosFirma As System.Web.UI.WebControls.ImageButton
    Protected DivFirmaIframe As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected DivFirma As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected DivFirmaCab As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' The file input is never shown directly; BTNUp's script opens it, and its onchange clicks
    ''' BTNHidden to post the chosen file back.
    ''' </summary>
    Protected Fup As FileUpload
    Protected BTNHidden As Button
    Protected BTNCancel As System.Web.UI.HtmlControls.HtmlImage

    'Path para los ficheros temporales cuando se suben
    Protected RutaTmpDelFichero As String = ""
    ''' <summary>
    ''' Both ids carry the record id, so controls for different records do not share ids.
    ''' </summary>
    Protected HiddenIdAgenda As HiddenField
    Protected HiddenTabla As HiddenField

    ''' <summary>
    ''' Loaded by CreateControls only when the field has electronic signature enabled and the record
    ''' already has an id; otherwise both stay Nothing.
    ''' </summary>
    Protected DatosFirmaXDocumento As cDatosFirmaXDocumento = Nothing
    Protected DatosFirmaXContrato As cDatosFirmaXContrato = Nothing
#End Region

    ''' <summary>
    ''' Builds the temporary file name from a 14-digit timestamp down to the second, an underscore
    ''' and RamdomString(10). The random part keeps two uploads in the same second apart, and the
    ''' file is opened with CreateNew, so an existing name raises an error instead of being
    ''' overwritten.
    ''' </summary>
    Protected Overridable Function pTmpfile() As String
        Dim ret As String = Date.Now.ToString("yyyyMMddHHmmss") & "_" & RamdomString(10)
        Return ret
    End Function

    ''' <summary>
    ''' Wired to BTNHidden.Click in pCrearBotonOcultoParaHaceClick; its postback is triggered by the
    ''' file input's onchange script, not by a visible button.
    ''' </summary>
    Protected Overridable Sub aFileUpload_OnChange(ByVal sender As Object, ByVal e As System.EventArgs)
        pFileUpload_OnChange_SubirFicheroAlServidor()
    End Sub


    ''' <summary>
    ''' Validates the posted file, writes it to the temporary folder, then either stores it at once
    ''' (automatic saving) or leaves it pending in DatoArchivo for the next full save. Each failed
    ''' check alerts the user and returns False; any exception is logged and alerted, and also
    ''' returns False.
    ''' </summary>
    Protected Overridable Function pFileUpload_OnChange_SubirFicheroAlServidor() As Boolean
        Try
            MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "] Inicio", _Apunte.cComunArea.eLogTipo.TRAZA, "", "")

            ' An empty FileName means the postback arrived without a selected file.
            If IsNull(Fup.FileName) Then
                Dim ErrFormat As String = MiCom.GetWord("¬El fichero está vacío", Nothing)
                cUtilMisc.LogErrorYAlert(Me, ErrFormat, MiCom, "pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "]", pPag, "MyBody")

                Return False
            End If

            ' Without a bound datum there is nowhere to record the file or its pending state.
            If DatoArchivo Is Nothing Then
                Dim ErrFormat As String = MiCom.GetWord("¬El archivo está vacío en base de datos", Nothing)
                cUtilMisc.LogErrorYAlert(Me, ErrFormat, MiCom, "pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "]", pPag, "MyBody")

                Return False
            End If

            MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "] Fichero=" & Fup.FileName & "(" & Fup.FileBytes.Length.ToString & "ByTes)", _Apunte.cComunArea.eLogTipo.TRAZA, "", "")

            ' Prohibido shows its own alert, so this step only stops.
            If Prohibido(Fup.FileName) Then
                Return False
            End If

            ' Rejects a named but zero-byte file and marks the field with a format error before
            ' alerting.
            If Fup.FileBytes.Length <= 0 Then
                Dim ErrFormat As String = MiCom.GetWord("¬El fichero está vacío", Nothing)
                pAuxErrorDeFormato(ErrFormat)

                cUtilMisc.LogErrorYAlert(Me, ErrFormat, MiCom, "pFileUpload_OnChange_SubirFicheroAlServidor" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "]", pPag, "MyBody")
                Return False
            End If

            ' TamanioValido alerts on its own when the size exceeds the field's KB limit.
            If Not TamanioValido(Fup.FileBytes.Length) Then
                Return False
            End If

            Dim NewTempFile As String = pTmpfile()
            ' Guardar fichero
            Dim PhycalPath As String = GetPhysycalPath()
            'Borrado de ficheros '... más límpio, más rapido, más soportado... aquí los barre!!
            cUtilTmpFiles.BorrarFicherosAntiguos(PhycalPath, MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")

            ' If a file with this name already exists, CreateNew raises an error, and the Catch
            ' below turns it into an alert and a False result.
            Dim bf As New IO.FileStream(PhycalPath & NewTempFile, IO.FileMode.CreateNew, IO.FileAccess.Write)
            bf.Write(Fup.FileBytes, 0, Fup.FileBytes.Length)

            bf.Close()
            ' The file passed every check, so any format error left by an earlier failed attempt
            ' is cleared.
            pAuxQuitarErrorDeFormato()

            ' Recording the length keeps AsignarValor from flagging this value as empty in the
            ' database.
            DatoArchivo.SavedDataLength = Fup.FileBytes.Length
            LBNombre.Text = Fup.FileName

            HIDDENNombreOld.Value = Fup.FileName
            DatoArchivo.ObjValor = Fup.FileName

            ' SaveASimpleValue is called only when automatic saving is on, because AndAlso skips
            ' it otherwise. If the save returns False, the file falls through to the pending path
            ' in the Else branch.
            If CampoArchivo.Guardar_Automaticamente AndAlso
                MiFormulario.SaveASimpleValue(DatoArchivo.fColumnName) Then
                ' The file is stored now, so the temporary path, name and flags are cleared and
                ' nothing is left pending for ModificarDatoProceso.
                DatoArchivo.SubirFichero(PhycalPath & NewTempFile)
                DatoArchivo.RutaFicheroTemporal = String.Empty
                DatoArchivo.NombreFicheroTemporal = String.Empty

                DatoArchivo.Modificar = False
                DatoArchivo.Borrar = False

                MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor(Y guardar)[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "] Fin Ok", _Apunte.cComunArea.eLogTipo.TRAZA, "", "")

                ' DatoArchivo now holds a stored file, so the delete and add buttons are
                ' re-scripted to ask for confirmation before replacing or deleting it immediately.
                pCrearControlBotonEliminarArchivo_EstablecerEvento()
                pCrearControlBotonParaSubirArchivo_EstablecerEvento()
                Return True
            Else
                ' Pending path: Modificar plus the temporary path and original name tell
                ' ModificarDatoProceso, AsignarValor and DownloadFile that an unsaved upload
                ' exists. Tocado and Marcar_HaCambiado flag the form as changed.
                DatoArchivo.Borrar = False
                DatoArchivo.Modificar = True
                DatoArchivo.RutaFicheroTemporal = PhycalPath & NewTempFile
                DatoArchivo.NombreFicheroTemporal = Fup.FileName
                DatoArchivo.PrimeraCargaDelFichero = False

                Tocado()
                DatoArchivo.Marcar_HaCambiado()

                MiCom.Log("pFileUpload_OnChange_SubirFicheroAlServidor[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "] Fin Ok", _Apunte.cComunArea.eLogTipo.TRAZA, "", "")
                Return True
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "pFileUpload_OnChange_SubirFicheroAlServidor", pPag, "MyBody")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True and alerts when the name is banned. It first runs the global forbidden-type
    ''' check, then, if the field has an allowed list, requires the extension to be in it. With no
    ''' allowed list, every name that passes the global check is accepted.
    ''' </summary>
    Protected Overridable Function Prohibido(ByVal Nombrefichero As String) As Boolean
        Dim ErrFormat As String = ""
        If CampoArchivo.MiCom.ComprobarSiFicheroEsDeUnTipoProhibido(Nombrefichero, ErrFormat) Then
            pAuxErrorDeFormato(ErrFormat)

            cUtilMisc.LogErrorYAlert(Me, ErrFormat, MiCom, MiCom.GetWord("¬Prohibido", Nothing), pPag, "MyBody")
            Return True

        ElseIf IsNull(CampoArchivo.ListaPermitidos) Then
            'Si no hay lista de permitidos es porque no se ha cofificado el campo
            'Puede estar en fase de creación
            Return False
        Else
            ' Only the name's extension is used.
            Dim fi As New IO.FileInfo(Nombrefichero)

            ' For example, "Informe.PDF" gives ".PDF", which becomes "pdf" and is compared with
            ' the comma-separated entries exactly. With "pdf,docx" it matches, while an entry
            ' written as " docx" (with a space) would not match "docx".
            Dim EXT As String = fi.Extension.ToLower.Trim.Replace(".", "")

            ' A name with no extension yields an empty EXT and is always rejected when an allowed
            ' list exists.
            If IsNull(EXT) Or Not CampoArchivo.ListaPermitidos.Split(","c).Contains(EXT) Then
                ErrFormat = _
                MiCom.GetWord("¬El tipo de fichero no está permitido", Nothing) & " (" & "." & EXT & ") " & vbCrLf & _
                IIf(IsNull(MiCom.GetWord("¬este campo solo admite", Nothing)), "", MiCom.GetWord("¬este campo solo admite", Nothing) & ": " & CampoArchivo.ListaPermitidos)

                cUtilMisc.LogErrorYAlert(Me, ErrFormat, MiCom, MiCom.GetWord("¬Prohibido", Nothing), pPag, "MyBody")
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' LongitudMaxima is in KB, and a negative value disables the check. The byte count is divided
    ''' by 1024 without rounding. With a 1000 KB limit, 1,024,000 bytes (exactly 1000) passes, while
    ''' 1,024,500 bytes (about 1000.49) is rejected.
    ''' </summary>
    Protected Function TamanioValido(ByVal Longitud As Long) As Boolean


        Try
            Dim Msg As String = ""
            If CampoArchivo.LongitudMaxima < 0 Then Return True

            If (Longitud / 1024) > CampoArchivo.LongitudMaxima Then
                Msg = MiCom.GetWord("¬El archivo excede el tamaño máximo permitido para este campo", Nothing) & " (" & CampoArchivo.LongitudMaxima.ToString & "Kb)"
                MiCom.Log("TamanioValido[" & MiFormulario.Nombre & "," & CampoFormulario.Nombre & "] " & Msg, "ERROR", "", "")

                cUtilMisc.LogErrorYAlert(Me, Msg, MiCom, "TamanioValido", pPag, "MyBody")

                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "TamanioValido", pPag, "MyBody")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the whole containing form control instead of this field alone, so the signing
    ''' scripts are emitted again for every control.
    ''' </summary>
    Protected Sub ActualizarFirma(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            'Se actualizar todo porque debido al motivo de los scripts...
            MiControlFormularioContenedor.ReConstruirControl(False, True, True)

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectorArchivos.ActualizarFirma[" & Me.NombreControl & "]", pPag, "MyBody")
        End Try
    End Sub


    ''' <summary>
    ''' Serves the file to the browser. A pending deletion serves nothing. A pending upload is
    ''' served from its temporary path under the name in the text box. Otherwise the stored file is
    ''' extracted into a fresh temporary file and served from there, which avoids streaming straight
    ''' from the database.
    ''' </summary>
    Protected Sub DownloadFile(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Try

            ' The same folder is swept of old files on every download, just as on upload.
            Dim PhycalPath As String = GetPhysycalPath()
            'Borrado de ficheros '... más límpio, más rapido, más soportado... aquí los barre!!
            cUtilTmpFiles.BorrarFicherosAntiguos(PhycalPath, MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")
            If DatoArchivo.Borrar Then
                Exit Sub
            End If

            ' The temporary copy is served only while an upload is pending and its path is set; if
            ' the file is no longer on disk, the click does nothing.
            If DatoArchivo.Modificar And Not IsNull(DatoArchivo.RutaFicheroTemporal) Then

                Dim lItem As New System.IO.FileInfo(DatoArchivo.RutaFicheroTemporal)
                Dim NombreFinal As String = LBNombre.Text
                Dim URL As String = "./TmpFiles/"

                If lItem.Exists Then
                    cUtilMisc.OpenFile(pPag, DatoArchivo.RutaFicheroTemporal, NombreFinal)
                End If
            Else
                'El archivo se ha copiado del servidor en un fichero temporal y se descarga desde ahí, lo que ahorra llamadas a la BD
                'Como las respuestas Response.Binary.Write parecen no estar preparadas para soportar assincronía en el navegador.
                'Si se hace una segunda peticion de otro fichero a la BD el primero se corta ya que se ha lanzado un nuevo hilo.
                'Así por ejemplo el siguiente error: WebResource.axd Recurso no encontrado.

                If IsNull(MiFormulario.IdRegistroDatos) Then Return 'mientras se guarda el documento "por primera vez" no se puede consultar el archivo desde la BD

                Dim DatoArchivoXBD As cDatoProcesoArchivo = pDatoProceso
                ' A blank name falls back to "Archivo" so the download always has a file name.
                Dim Nombre As String = IIf(LBNombre.Text.Trim = "", "Archivo", LBNombre.Text.Trim)

                Dim Habilitado As Boolean = MiCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE")

                Nombre = cUtilCadena.NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(Nombre, Habilitado)
                ' Builds the work file name from the time plus the name's hash code with any minus
                ' sign removed, so a hash of -1234 becomes "1234".
                Dim NombreTrabajoTemp As String = Date.Now.ToString("yyyyMMdd_hhmmss_") & Nombre.GetHashCode.ToString.Replace("-", "")

                ' Every storage setting takes the same steps: extract to the work path, and if
                ' that returns False, stop silently; otherwise open the file.
                Select Case DatoProceso.MiCom.Get_ConfigValue2("CONFIG_FILE_STORAGE")
                    Case "UFDOC"
                        Dim PathFicheroTrabajo As String = PhycalPath & NombreTrabajoTemp
                        If Not DatoArchivoXBD.ExtractFichero(PathFicheroTrabajo) Then Return
                        cUtilMisc.OpenFile(pPag, PathFicheroTrabajo, Nombre)
                    Case "BDPLAN"
                        Dim PathFicheroTrabajo As String = PhycalPath & NombreTrabajoTemp
                        If Not DatoArchivoXBD.ExtractFichero(PathFicheroTrabajo) Then Return

                        cUtilMisc.OpenFile(pPag, PathFicheroTrabajo, Nombre)
                    Case Else
                        Dim PathFicheroTrabajo As String = PhycalPath & NombreTrabajoTemp
                        If Not DatoArchivoXBD.ExtractFichero(PathFicheroTrabajo) Then Return

                        cUtilMisc.OpenFile(pPag, PathFicheroTrabajo, Nombre)
                End Select
            End If
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectorArchivos.DownloadFile[" & Me.NombreControl & "]", pPag, "Mybody")
        End Try


    End Sub

    ''' <summary>
    ''' Clears the field. With automatic saving and a successful single-value save, the stored file
    ''' is deleted at once; otherwise Borrar is set so the next full save removes it. It does
    ''' nothing if a deletion is already pending or no datum is bound.
    ''' </summary>
    Protected Overridable Sub DeleteFile(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If DatoArchivo Is Nothing Then Exit Sub

            If DatoArchivo.Borrar Then Exit Sub

            ' A pending upload's temporary file is removed from disk, since it will never be
            ' stored.
            If DatoArchivo.Modificar AndAlso Not IsNull(DatoArchivo.RutaFicheroTemporal) Then
                Dim lItem As New System.IO.FileInfo(DatoArchivo.RutaFicheroTemporal)

                If lItem.Exists Then
                    lItem.Delete()
                End If


            End If

            LBNombre.Text = String.Empty
            HIDDENNombreOld.Value = String.Empty

            DatoArchivo.ObjValor = Nothing
            DatoArchivo.RutaFicheroTemporal = String.Empty
            DatoArchivo.NombreFicheroTemporal = String.Empty

            ' As in the upload path, SaveASimpleValue runs only when automatic saving is on, and a
            ' False result falls back to the pending deletion.
            If CampoArchivo.Guardar_Automaticamente AndAlso
                MiFormulario.SaveASimpleValue(DatoArchivo.fColumnName) Then

                DatoArchivo.BorrarFichero()

                DatoArchivo.Modificar = False
                DatoArchivo.Borrar = False

                ' The field is now empty, so the buttons go back to their unconfirmed scripts.
                pCrearControlBotonEliminarArchivo_EstablecerEvento()
                pCrearControlBotonParaSubirArchivo_EstablecerEvento()
            Else
                ' Modificar is cleared so a pending upload cannot also be applied;
                ' ModificarDatoProceso will then clear the value and temporary fields.
                DatoArchivo.Borrar = True
                DatoArchivo.Modificar = False
                Tocado()

            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectorArchivos.DeleteFile[" & Me.NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub

    ''' <summary>
    ''' In a grid the container fills its cell regardless of the configured control width.
    ''' </summary>
    Public Overrides Sub DimensionarControl_ParaGrid()
        MyBase.DimensionarControl_ParaGrid()
        Contenedor.Style("width") = "100%"
    End Sub


    ''' <summary>
    ''' Widths become fluid, but minimum widths keep room for the file name next to three buttons.
    ''' </summary>
    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        Fup.Style("width") = "100%"
        LBNombre.Style("width") = "100%"


        Contenedor.Style("min-width") = MINWIDTHSELECTOR & "px"
        Fup.Style("min-width") = MINWIDTHSELECTOR - Ancho_Boton * 3 & "px" '3 iconos + borde (aunque en lectura haya 4 iconos)
        LBNombre.Style("min-width") = MINWIDTHSELECTOR - Ancho_Boton * 3 & "px" '3 iconos + borde (aunque en lectura haya 4 iconos)
    End Sub

    ''' <summary>
    ''' Builds the field, then appends the optional label and the container to Ctrl. In absolute,
    ''' non-responsive layout without positioning, a line break follows so the next field starts on
    ''' a new line.
    ''' </summary>
    Public Overrides Sub AddControls_Generico(ByRef Ctrl As Control, _
                                              Optional ByVal SoloLectura As Boolean = False, _
                                              Optional ByVal Posicionar As Boolean = True, _
                                              Optional ByVal IncluirLabel As Boolean = True, _
                                              Optional ByVal TopBase As Integer = 0, _
                                              Optional ByVal LeftBase As Integer = 0, _
                                              Optional ByVal EsVisible As Boolean = True)
        Try
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            If IncluirLabel Then Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            Ctrl.Controls.Add(Contenedor)
            If Not Posicionar And (pModoCreacion <> cControlElementoFormulario.eModoCreacionControl.Responsive) Then fAux_SaltoLinea(Ctrl)

        Catch ex As Exception
            ' Exceptions recognised as view-state exceptions are swallowed; any other one is
            ' passed to AddInfo2Exception with this control's name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoSelectorArchivos.AddControls[" & NombreControl & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Script for Internet Explorer 10 and earlier. Param 1 shows the inline file input and the
    ''' cancel image while hiding the name box and the other buttons; any other value restores them.
    ''' The add and delete images are checked for existence because they are only rendered when the
    ''' field is editable.
    ''' </summary>
    Protected Const VerUploadFileOld As String = _
    " function VerUploadFile_REEMPLAZARXNOMBRECONTROL(Param) {" & _
                                "AuxFup=document.getElementById('FUP_REEMPLAZARXNOMBRECONTROL'); " & _
                                "AuxTxt=document.getElementById('TXT_REEMPLAZARXNOMBRECONTROL'); " & _
                                "AuxUp=document.getElementById('UP_REEMPLAZARXNOMBRECONTROL'); " & _
                                "AuxOp=document.getElementById('OPEN_REEMPLAZARXNOMBRECONTROL'); " & _
                                "AuxDel=document.getElementById('DELV_REEMPLAZARXNOMBRECONTROL'); " & _
                                "AuxCanc=document.getElementById('CANC_REEMPLAZARXNOMBRECONTROL'); " & _
                                "if(Param==1){ " & _
                                    "AuxFup.style.display='inline';" & _
                                    "AuxTxt.style.display='none';" & _
                                    "if (AuxUp) {AuxUp.style.display='none';}" & _
                                    "AuxOp.style.display='none';" & _
                                    "if (AuxDel) { AuxDel.style.display='none';}" & _
                                    "AuxCanc.style.display='inline'; " & _
                              "}else {" & _
                                    "AuxFup.style.display='none';" & _
                                    "AuxTxt.style.display='inline';" & _
                                    "if (AuxUp) {AuxUp.style.display='inline';}" & _
                                    "AuxOp.style.display='inline';" & _
                                    "if (AuxDel) {AuxDel.style.display='inline';}" & _
                                    "AuxCanc.style.display='none'; " & _
                                 "}" & _
                         "}" & vbCrLf

    ''' <summary>
    ''' Script for other browsers: it clicks the hidden file input to open the system picker, and
    ''' the input's onchange then posts back. The placeholder is replaced with NombreControlUnico so
    ''' the ids match the controls created with that suffix.
    ''' </summary>
    Protected Const VerUploadFileNEW As String = _
 " function VerUploadFile_REEMPLAZARXNOMBRECONTROL(Param) {" & _
                             "AuxFup=document.getElementById('FUP_REEMPLAZARXNOMBRECONTROL'); " & vbCrLf & _
                             "if(Param==1){  AuxFup.click(); HidePantallaEnEspera(); } " & _
                     "}" & vbCrLf

    ''' <summary>
    ''' Rebuilds the whole field on every call, including the rebuilds triggered by mode changes. It
    ''' creates the controls first, fills the name, then decides which buttons are shown from
    ''' Editable, the read-only setting and the signature state, and finally sizes and positions the
    ''' container.
    ''' </summary>
    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, _
                           Optional ByVal Posicionar As Boolean = True, _
                           Optional ByVal IncluirLabel As Boolean = True, _
                           Optional ByVal TopBase As Integer = 0, _
                           Optional ByVal LeftBase As Integer = 0, _
                           Optional ByVal EsVisible As Boolean = True)

        ' Only fields of the file or PDF type get controls; any other type leaves the container
        ' untouched.
        If pCampoFormulario Is Nothing Then Exit Sub

        If pCampoFormulario.Tipo(False).TipoCampo <> _Apunte.eTipoCampoformulario.archivo And _
            pCampoFormulario.Tipo(False).TipoCampo <> _Apunte.eTipoCampoformulario.PDF Then Exit Sub

        ' The options are saved so CambiarModoSoloLectura and CambiarModoObligatorio can rebuild
        ' with the same layout.
        GuardaUltimasOpciones(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

        Dim infoCambios As Boolean = SenialarCambios()
        ' False only when the field is not editable and the advanced property readonly_download
        ' (default True) is false. The open button is then added only when the field is not marked
        ' read-only.
        Dim soloLecturaComoFinalUsuario As Boolean = If(Not Editable AndAlso Not CType(CampoArchivo, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("readonly_download", True), False, True)

        ' The container is reused between rebuilds, so old children are removed first.
        Contenedor.Controls.Clear()
        Contenedor.ID = "CONTROLSELECTORARCHIVOS_" & NombreControlUnico
        Contenedor.Style("vertical-align") = "top"
        Contenedor.Style("white-space") = "nowrap"
        Contenedor.Attributes("class") = CampoFormulario.cssClass_Modif

        ' Dropping files onto the container is enabled only for editable, visible fields with
        ' upload_filedrop set. The data attributes give the client script the control, form and
        ' record to target.
        If Editable And CType(CampoArchivo, _Apunte.cCatalogComponentePlan).PropiedadesAvanzadas.ItemValueBool("upload_filedrop", False) And
            Visible Then
            Contenedor.Attributes("class") &= " PWDropFile "
            Contenedor.Attributes("ondragover") = "javascript:overDropFile(this,event);"
            Contenedor.Attributes("ondragleave") = "javascript:leaveDropFile(this,event);"
            Contenedor.Attributes("ondrop") = "javascript:DropFile(this,event);"
            Contenedor.Attributes("data-ctrl") = NombreControl
            Contenedor.Attributes("data-nbform") = Me.MiFormulario.Nombre
            Contenedor.Attributes("data-idreg") = Me.MiFormulario.IdRegistroDatos
        End If


        Dim SoyCampoDeCalculoAssincrono = Me.SoyObjetoDeCalculo_Asincrono
        pCrearBotonOcultoParaHaceClick()

        pCrearControlfileUpload(infoCambios)
        pCrearControlTextoDeshabilitadoParaSoloLectura(infoCambios)
        pCrearControlesOcultos()
        ' Runs after the name box and hidden old-name field exist, and before the buttons are
        ' scripted, so LBNombre already shows the current name.
        Me.AsignarValor()

        pCrearControlBotonParaSubirArchivo()

        If soloLecturaComoFinalUsuario = True Or Not CampoFormulario.Sololectura_ Then
            pCrearControlBotonParaAbrirArchivo()
        End If

        Dim MostrarFirmaElectronica As Boolean = False
        Dim TipoFirmaRecogidaPrevia As Boolean = False
        Dim TipoFirmaRecogidaMovil As Boolean = False
        Dim MostrarDatosFirmas As Boolean = False

        ' Signing needs a saved record, because the signature data is keyed by the record id.
        If CampoArchivo.FirmaElectronica And Not IsNull(MiFormulario.IdRegistroDatos) Then
            MostrarFirmaElectronica = True

            TipoFirmaRecogidaPrevia = False

            MostrarDatosFirmas = False

            ' The signature columns are named from the file column, so a file column "doc" uses
            ' "docdatos" and "docfirma".
            DatosFirmaXDocumento = New cDatosFirmaXDocumento(MiCom, MiFormulario.TablaDatos, DatoArchivo.fColumnName & "datos", DatoArchivo.fColumnName, DatoArchivo.fColumnName & "firma", MiFormulario.NbCampoID, MiFormulario.NombreColumnaPadreId, MiFormulario.IdRegistroDatos, MiFormulario.IdRegistroDatosPadre)
            If DatosFirmaXDocumento.Load() Then
                MostrarDatosFirmas = DatosFirmaXDocumento.Con_Firmas
                ' If the current contract has already signed, the sign option is hidden and the
                ' signature-data button uses the variant icon.
                DatosFirmaXContrato = DatosFirmaXDocumento.DatosFirmaXContrato(MiCom.MiContratoId.ToString)

                If Not DatosFirmaXContrato Is Nothing Then
                    MostrarFirmaElectronica = False
                    TipoFirmaRecogidaPrevia = True
                End If
            End If

            If MostrarDatosFirmas Then
                pCrearControlBotonParaDatosDefirma(TipoFirmaRecogidaPrevia, DatosFirmaXDocumento)
            End If
        End If

        pCrearControlBotonEliminarArchivo()
        pCrearControlBotonCancelarSubidaDelArchivo()

        Dim contenedorInterno As New HtmlControls.HtmlGenericControl("span")
        Contenedor.Controls.Add(contenedorInterno)
        Dim TextWidth As Integer = Me.ControlWidth - Ancho_Boton

        ' The older browser gets the script that swaps the inline file input with the name and
        ' buttons.
        If cUtilMisc.EsExplorer10_O__Menor(pPag) Then
            contenedorInterno.Controls.Add(cUtilMisc.fAux_Script(VerUploadFileOld.Replace("REEMPLAZARXNOMBRECONTROL", NombreControlUnico)))
        Else
            contenedorInterno.Controls.Add(cUtilMisc.fAux_Script(VerUploadFileNEW.Replace("REEMPLAZARXNOMBRECONTROL", NombreControlUnico)))
        End If

        ' The file input is rendered only when it can actually be used, or when the field is an
        ' asynchronous calculation object.
        If Editable Or SoyCampoDeCalculoAssincrono Then
            contenedorInterno.Controls.Add(Me.Fup)
        End If
        contenedorInterno.Controls.Add(LBNombre)
        contenedorInterno.Controls.Add(Me.BTNHidden)
        contenedorInterno.Controls.Add(Me.HiddenIdAgenda)
        contenedorInterno.Controls.Add(HIDDENNombreOld)

        Dim contenedorInternoBTNS As New HtmlControls.HtmlGenericControl("span")
        Contenedor.Controls.Add(contenedorInternoBTNS)
        contenedorInternoBTNS.Attributes("class") = " input-group-addon  PWControlSelectorDeArchivos_Btns "

        If Editable Then
            contenedorInternoBTNS.Controls.Add(BTNUp)
            TextWidth -= Ancho_Boton
        End If

        If soloLecturaComoFinalUsuario = True Or Not CampoFormulario.Sololectura_ Then
            contenedorInternoBTNS.Controls.Add(BTNOpen)
        End If

        If Editable Then
            contenedorInternoBTNS.Controls.Add(BTNDelV)
            contenedorInternoBTNS.Controls.Add(BTNDelH)
            TextWidth -= Ancho_Boton
        End If

        ' Shown only when both signing buttons exist. The back button stays hidden and is placed
        ' straight in the container rather than among the buttons.
        If MostrarFirmaElectronica AndAlso (Not BTNFirmar Is Nothing And Not BTNFirmarBack Is Nothing) Then
            contenedorInternoBTNS.Controls.Add(BTNFirmar)
            BTNFirmarBack.Style("display") = "none"
            Contenedor.Controls.Add(BTNFirmarBack)
            TextWidth -= Ancho_Boton
        End If

        If MostrarDatosFirmas And Not BTNDatosFirma Is Nothing Then
            contenedorInternoBTNS.Controls.Add(BTNDatosFirma)
            TextWidth -= Ancho_Boton
        End If

        ' The cancel image is always present but starts hidden; only the older-browser script
        ' makes it visible.
        contenedorInternoBTNS.Controls.Add(BTNCancel)


        'Con esto no limitamos el crecimiento. El limite debe ser Visible
        Contenedor.Style("width") = Me.ControlWidth & "px"

        ' Absolute placement adds the caller's base offsets to the field's own coordinates.
        If Posicionar Then
            Contenedor.Style("position") = "absolute"
            Contenedor.Style("overflow") = "visible"
            Contenedor.Style("left") = (Me.ControlLeft + LeftBase).ToString & "px"
            Contenedor.Style("top") = (Me.ControlTop + TopBase).ToString & "px"
        End If

        CambiarModoVisible(EsVisible)
    End Sub

    ''' <summary>
    ''' Fup's onchange clicks this button by its id. The client handler shows the wait screen and
    ''' returns true so the postback goes ahead.
    ''' </summary>
    Protected Overridable Sub pCrearBotonOcultoParaHaceClick()
        BTNHidden = New Button
        BTNHidden.ID = "BTNHID_" & NombreControlUnico
        BTNHidden.Style.Add("display", "none")
        BTNHidden.Attributes.Add("runat", "server")
        BTNHidden.OnClientClick = "javascript: PantallaEnEspera('',0); return true;"
        AddHandler BTNHidden.Click, AddressOf aFileUpload_OnChange
    End Sub

    ''' <summary>
    ''' The input is hidden by style; CSS classes mark changed, mandatory or disabled states.
    ''' </summary>
    Protected Overridable Sub pCrearControlfileUpload(ByVal infoCambios As Boolean)


        Fup = New FileUpload
        Fup.ID = "FUP_" & NombreControlUnico
        Fup.Style("display") = "none"
        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            Fup.Style("width") = ControlWidth - Ancho_Boton & "px" 'En InternetExplorer no funciona el white opace con porcentajes
        End If
        Fup.CssClass = " form-control PWTextBox  PWControlSelectorDeArchivos_Fup "

        If infoCambios Then
            Fup.CssClass &= IIf(Editable, " PWTextBox_mark " & IIf(CampoFormulario.Obligatorio_, " PWTextBoxObligatorio ", String.Empty), " PWTextBoxDisabled_mark ")
        Else
            Fup.CssClass &= IIf(Editable, " form-control PWTextBox " & IIf(CampoFormulario.Obligatorio_, " PWTextBoxObligatorio ", String.Empty), " PWTextBoxDisabled ")
        End If

        Fup.Enabled = Editable
        ' If the click on the hidden button fails, the wait screen is closed and the error is
        ' alerted instead of leaving the page blocked.
        Fup.Attributes.Add("onchange", " try { document.getElementById('BTNHID_" & NombreControlUnico & "').click(); } catch(exx) { HidePantallaEnEspera(); alert('fileupload exception:' + exx.message);} ")

    End Sub

    ''' <summary>
    ''' MaxLength 500 matches the truncation in ModificarDatoProceso.
    ''' </summary>
    Protected Overridable Sub pCrearControlTextoDeshabilitadoParaSoloLectura(ByVal infoCambios As Boolean)

        LBNombre = New TextBox
        LBNombre.ID = "TXT_" & NombreControlUnico
        HIDDENNombreOld.ID = "HIDDTXTOLD_" & NombreControlUnico


        LBNombre.MaxLength = 500
        If SePuedeModificarElNombreDelFichero Then
            ' When renaming is allowed, the client check receives the hidden old-name id so it can
            ' react to a name being emptied.
            LBNombre.Attributes("onchange") = "javascript:ConfirmarBorradoDeNombre(this,'" & HIDDENNombreOld.ID & "','" & cUtilCadena.CambiarCaracteresEspecialesHtmlAlert(MiCom.GetWord("¬El nombre del fichero no puede estar vacío", Nothing)) & "');"
            If ComprobarCambiosAntesDeSalir Then AniadirControlDeCambios()
        End If

        LBNombre.CssClass = _PWResources.cAppCSS.UtilTextbox(CampoFormulario.Obligatorio_, CampoFormulario.ConError.EsError, Not Editable, infoCambios)
        ' Read-only is settled at PreRender, after any mode change made since the box was created.
        AddHandler LBNombre.PreRender, AddressOf EstablecerReadOnlyEnPreRender


        ' In read-only mode the box shows a pending state directly: empty for a deletion, the
        ' chosen file's name for an upload.
        If Not Editable Then
            LBNombre.ReadOnly = True
            LBNombre.EnableViewState = True

            If DatoArchivo.Borrar Then
                LBNombre.Text = String.Empty

            ElseIf DatoArchivo.Modificar Then
                LBNombre.Text = DatoArchivo.NombreFicheroTemporal

            End If

        End If

        ' For example, with a width of 300, a button width of 20 and an editable field, the box is
        ' 300 - 60 plus the extra allowance for that browser.
        If cUtilMisc.EsExplorer7_O_Menor(pPag) Then
            LBNombre.Style("width") = ControlWidth - Ancho_Boton * IIf(Editable, 3, 1) + ANCHO_ADICIONAL_PARA_EXPLORER_ & "px"
        End If

        AddPlaceHolder(LBNombre)
    End Sub

    ''' <summary>
    ''' The record id in these ids keeps controls for different records from clashing.
    ''' </summary>
    Protected Overridable Sub pCrearControlesOcultos()

        HiddenIdAgenda = New HiddenField()
        HiddenIdAgenda.ID = "HIDDIDAGENDA_" & MiFormulario.IdRegistroDatos & "_" & NombreControlUnico

        HiddenTabla = New HiddenField()
        HiddenTabla.ID = "HIDDTABLA_" & MiFormulario.IdRegistroDatos & "_" & NombreControlUnico

    End Sub

    Protected Overridable Sub pCrearControlBotonParaSubirArchivo()
        BTNUp = New HtmlControls.HtmlImage
        BTNUp.ID = "UP_" & NombreControlUnico
        BTNUp.Src = cAppIco.UrlIcoXNombre("campo_aniadir.gif", MiCom)
        BTNUp.Style.Add("cursor", "pointer")
        BTNUp.Alt = MiCom.GetWord("¬Añadir", Nothing)
        cUtilMisc.faux_set_tooltip(pPag, BTNUp, BTNUp.Alt, cUtilMisc.TooltipPosition.top, "")

        pCrearControlBotonParaSubirArchivo_EstablecerEvento()
    End Sub

    ''' <summary>
    ''' With automatic saving and a stored file, adding replaces that file at once, so the user
    ''' confirms first: confirming opens the picker, cancelling closes the wait screen. The
    ''' placeholder in the message is replaced with the datum's text.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonParaSubirArchivo_EstablecerEvento()
        If Editable Then
            If CampoFormulario.Guardar_Automaticamente AndAlso Not DatoArchivo.IsNull Then
                Dim msg As String = MiCom.GetWord("¬Se va a reemplazar el documento SUSTITUIRXDOCUMENTO. Esta operación no podra deshacerse. ¿Desea continuar?", Nothing)
                BTNUp.Attributes("onclick") = cUtilMisc.ConfirmAnGoXEval(MiCom, msg.Replace("SUSTITUIRXDOCUMENTO", DatoArchivo.ToString), Nothing, , "VerUploadFile_" & NombreControlUnico & "(1);" _
                                                                                                                , "HidePantallaEnEspera();" _
                                                                                                                , False)
            Else
                BTNUp.Attributes.Add("onclick", "javascript:VerUploadFile_" & NombreControlUnico & "(1);")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The icon reflects the current file's extension; clicking posts back to DownloadFile.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonParaAbrirArchivo()
        BTNOpen = New ImageButton
        BTNOpen.ID = "OPEN_" & NombreControlUnico
        BTNOpen.ImageUrl = pAuxIconoXTipoFichero(MiCom, DatoArchivo)
        cUtilMisc.faux_set_tooltip(pPag, BTNOpen, MiCom.GetWord("¬Descargar", Nothing), cUtilMisc.TooltipPosition.top, "")

        AddHandler BTNOpen.Click, AddressOf DownloadFile

    End Sub

    ''' <summary>
    ''' The flag only selects the icon. The tooltip lists each signer's name on its own line under a
    ''' heading.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonParaDatosDefirma(ByVal firmadoXElUsuarioActual As Boolean, ByVal aDatosFirmaXDocumento As cDatosFirmaXDocumento)
        BTNDatosFirma = New ImageButton
        BTNDatosFirma.ID = "DTSGN_" & NombreControlUnico
        If firmadoXElUsuarioActual Then
            BTNDatosFirma.ImageUrl = cAppIco.UrlIcoXNombre("campoarchivo_datosfirma.gif", MiCom)
        Else
            BTNDatosFirma.ImageUrl = cAppIco.UrlIcoXNombre("campoarchivo_datosConMifirma.gif", MiCom)
        End If

        If Not aDatosFirmaXDocumento Is Nothing Then
            Dim Lista = aDatosFirmaXDocumento.ListaFirmantes()
            Dim ListaFirmantesTTP As String = MiCom.GetWord("¬Lista de firmantes:", Nothing)
            For Each Rowfirm As cDatosFirmaXContrato In Lista.Values
                ListaFirmantesTTP &= vbCrLf & Rowfirm.Nombre & " "
            Next

            cUtilMisc.faux_set_tooltip(pPag, BTNDatosFirma, _
                                                MiCom.GetWord(ListaFirmantesTTP, Nothing), _
                                       cUtilMisc.TooltipPosition.top, "")
        End If
    End Sub

    ''' <summary>
    ''' The visible image only forwards its click to the hidden server button, whose postback runs
    ''' DeleteFile. That postback goes ahead only if PantallaEnEspera('') does not return false.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonEliminarArchivo()

        BTNDelV = New HtmlControls.HtmlImage
        BTNDelV.ID = "DELV_" & NombreControlUnico

        BTNDelV.Src = cAppIco.UrlIcoXNombre("campo_limpiar.gif", MiCom)
        cUtilMisc.faux_set_tooltip(pPag, BTNDelV, MiCom.GetWord("¬Eliminar", Nothing), cUtilMisc.TooltipPosition.top, "")

        BTNDelH = New Button
        BTNDelH.ID = "DEL_" & NombreControlUnico
        BTNDelH.Enabled = Editable
        BTNDelH.Text = "X"
        BTNDelH.Style("display") = "none"

        BTNDelH.OnClientClick = "javascript:return PantallaEnEspera('');"

        AddHandler BTNDelH.Click, AddressOf DeleteFile
        pCrearControlBotonEliminarArchivo_EstablecerEvento()
    End Sub

    ''' <summary>
    ''' With automatic saving and a stored file, deleting is immediate, so a confirmation stands
    ''' before the click on BTNDelH; otherwise jQuery clicks it directly.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonEliminarArchivo_EstablecerEvento()
        If CampoArchivo.Guardar_Automaticamente AndAlso Not DatoArchivo.IsNull Then
            Dim msg As String = MiCom.GetWord("¬Se va a eliminar el documento. Esta operación no podra deshacerse. ¿Desea continuar?", Nothing)
            BTNDelV.Attributes("onclick") = cUtilMisc.ConfirmAnGoXId(MiCom, msg, Nothing, , BTNDelH.ID, Nothing, True)
        Else
            BTNDelV.Attributes("onclick") = "$('#" & BTNDelH.ID & "').click();"
        End If
    End Sub

    ''' <summary>
    ''' Calls the toggle script with 0 to restore the name and buttons; only the older-browser
    ''' script acts on that value.
    ''' </summary>
    Protected Overridable Sub pCrearControlBotonCancelarSubidaDelArchivo()
        BTNCancel = New HtmlControls.HtmlImage
        BTNCancel.ID = "CANC_" & NombreControlUnico
        BTNCancel.Src = cAppIco.UrlIcoXNombre("campo_salir.gif", MiCom)
        BTNCancel.Alt = MiCom.GetWord("¬Cancelar", Nothing)
        cUtilMisc.faux_set_tooltip(pPag, BTNCancel, BTNCancel.Alt, cUtilMisc.TooltipPosition.top, "")
        BTNCancel.Style.Add("display", "none")
        BTNCancel.Style.Add("cursor", "pointer")
        BTNCancel.Attributes.Add("onclick", "javascript:VerUploadFile_" & NombreControlUnico & "(0);")


    End Sub

    ''' <summary>
    ''' Uses the datum's value as the file name, or an empty name when there is no datum or value,
    ''' which gives the default icon.
    ''' </summary>
    Public Shared Function pAuxIconoXTipoFichero(ByVal aCom As _Apunte.cComunArea, ByVal aDatoArchivo As cDatoProcesoArchivo) As String
        Dim nombre As String = ""

        If Not aDatoArchivo Is Nothing AndAlso Not aDatoArchivo.ObjValor Is Nothing Then
            nombre = aDatoArchivo.ObjValor.ToString
        End If

        Dim ext = pAuxIconoXTipoFichero(aCom, nombre)
        Return ext
    End Function

    ''' <summary>
    ''' The extension runs from the last dot, so "Informe.Final.PDF" gives ".pdf" and the PDF icon.
    ''' Any other extension, or a name without a dot, gets the generic download icon.
    ''' </summary>
    Public Shared Function pAuxIconoXTipoFichero(ByVal aCom As _Apunte.cComunArea, ByVal aNombrefichero As String) As String
        Dim Nombre As String = "campo_download.gif"

        Dim ext As String
        If Not IsNull(aNombrefichero) AndAlso aNombrefichero.Contains(".") Then
            ext = aNombrefichero.ToLower.Substring(aNombrefichero.LastIndexOf(".")).Trim

            Select Case ext.Trim
                Case ".pdf"
                    Nombre = "pdf.gif"

            End Select

        End If

        Return cAppIco.UrlIcoXNombre(Nombre, aCom)
    End Function

    Protected Overridable Sub EstablecerReadOnlyEnPreRender(sender As Object, e As EventArgs)
        'En PreRender porque depende del valor de Editable que se puede haber cambiado de modo respecto al valor del control creado.
        If Not SePuedeModificarElNombreDelFichero Then
            DirectCast(sender, TextBox).ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the stored name, overridden by pending state: empty for a pending deletion, the chosen
    ''' file's name for a pending upload. The hidden old name follows what is shown. Any exception
    ''' makes it return False without a message.
    ''' </summary>
    Public Overrides Function AsignarValor(Optional ByRef Mensaje As String = "") As Boolean
        Try
            If Not DatoArchivo Is Nothing Then
                If DatoArchivo.ObjValor Is Nothing Then
                    LBNombre.Text = String.Empty
                    HIDDENNombreOld.Value = String.Empty
                Else

                    ' When the configuration asks for it, a stored name with no saved bytes and no
                    ' pending change is marked as a format error, while the name is still shown.
                    Dim ComprobarArchivosAbiertos As Boolean = MiCom.ComprobarDatosArchivo
                    If ComprobarArchivosAbiertos AndAlso (DatoArchivo.SavedDataLength <= 0 And
                        Not IsNull(DatoArchivo.ObjValor.ToString) And Not (DatoArchivo.Borrar Or DatoArchivo.Modificar)) Then
                        pAuxErrorDeFormato(MiCom.GetWord("¬El archivo está vacío en base de datos", Nothing))
                    End If

                    LBNombre.Text = DatoArchivo.ObjValor.ToString

                    If DatoArchivo.Borrar Then
                        LBNombre.Text = String.Empty
                    ElseIf DatoArchivo.Modificar Then
                        LBNombre.Text = DatoArchivo.NombreFicheroTemporal
                    End If

                    HIDDENNombreOld.Value = LBNombre.Text

                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the edited name back into the datum before the form is saved. An empty box keeps the
    ''' previous name, which is cut to 500 characters and checked against the banned types and
    ''' characters. A pending upload always takes the name; a pending deletion clears the value and
    ''' temporary fields. It returns False on any validation failure or exception.
    ''' </summary>
    Public Overrides Function ModificarDatoProceso(Optional ByRef Mensaje As String = "") As Boolean
        Try
            Dim aDatoArchivo As cDatoProcesoArchivo = pDatoProceso
            Dim AntNombre As String = String.Empty
            If Not aDatoArchivo.ObjValor Is Nothing Then AntNombre = aDatoArchivo.ObjValor.ToString

            Dim aNuevonombre As String = IIf(IsNotNull(LBNombre.Text), LBNombre.Text, AntNombre)

            If aNuevonombre.Length > 500 Then aNuevonombre = aNuevonombre.Substring(0, 500)

            ' Only reached when both the box and the previous value are empty; a pending deletion
            ' then falls back to the hidden old name for validation.
            If IsNull(aNuevonombre) And DatoArchivo.Borrar Then aNuevonombre = HIDDENNombreOld.Value


            If Not IsNull(aNuevonombre) AndAlso Prohibido(aNuevonombre) Then
                Return False
            ElseIf Not ValidarCaracteresProhibidos(aNuevonombre, Mensaje, CARACTERES_PERMITIDOS_SIEMPRE_EN_EL_CAMPO) Then
                Return False
            End If

            If SePuedeModificarElNombreDelFichero Then
                aDatoArchivo.ObjValor = aNuevonombre
            End If

            ' A pending upload stores the name even when renaming is disabled, because the name
            ' belongs to the new file.
            If DatoArchivo.Modificar Then

                If Prohibido(aNuevonombre) Then
                    Return False
                End If

                Dim RutaFicheroTemporal As String = aDatoArchivo.RutaFicheroTemporal
                Dim NombreFicheroTemporal = aDatoArchivo.NombreFicheroTemporal

                'Hay una subida de fichero pendiente que no se ha guardado todavia.
                'Por eso el flag MODIFICAR
                aDatoArchivo.ObjValor = aNuevonombre

            ElseIf DatoArchivo.Borrar Then
                aDatoArchivo.ObjValor = Nothing
                aDatoArchivo.RutaFicheroTemporal = String.Empty
                aDatoArchivo.NombreFicheroTemporal = String.Empty
            End If


            Return True
        Catch ex As Exception
            Mensaje = ex.Message
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoSelectorArchivos.ModificarDatoProceso", pPag, "MyBody")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empty means no value, a database null or an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property Vacio() As Boolean
        Get
            If pDatoProceso.ObjValor Is Nothing Or pDatoProceso.ObjValor Is DBNull.Value Then
                Return True
            ElseIf pDatoProceso.ObjValor = "" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reserves four button widths to the right of the control. For example, with left 100, width
    ''' 200 and a button width of 20, that gives 380; a label ending at 160 leaves 380 as the
    ''' result.
    ''' </summary>
    Public Overrides ReadOnly Property MaxLeft() As Integer
        Get
            Dim LabelMaxLeft As Integer = LabelLeft + LabelWidth
            Dim ControlMaxLeft As Integer = ControlLeft + ControlWidth + (Ancho_Boton * 4)

            If LabelMaxLeft > ControlMaxLeft Then
                Return LabelMaxLeft
            Else
                Return ControlMaxLeft
            End If
        End Get
    End Property

    ''' <summary>
    ''' In responsive mode, sizes are reapplied each time the field becomes visible.
    ''' </summary>
    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        If Contenedor Is Nothing Then Return
        Contenedor.Visible = value

        If Me.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Responsive And value Then
            DimensionarControl_Responsive()
        End If
    End Sub

    ''' <summary>
    ''' A field forced to read-only never switches to editable. The field is only rebuilt when the
    ''' requested mode differs from the one it was built with.
    ''' </summary>
    Public Overrides Sub CambiarModoSoloLectura(ByVal SLvalue As Boolean)
        If Contenedor Is Nothing Then Return
        If ForzarSiempreSoloLectura And Not SLvalue Then Exit Sub

        If Not pCampoFormulario Is Nothing Then
            pCampoFormulario.Sololectura_ = SLvalue
        End If

        If pSoloLectura <> SLvalue Then 'No se ha creado según value
            Contenedor.Controls.Clear()
            CreateControls(SLvalue, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If
    End Sub

    ''' <summary>
    ''' Always rebuilds, so the mandatory CSS classes are recalculated.
    ''' </summary>
    Public Overrides Sub CambiarModoObligatorio(ByVal OBlvalue As Boolean?)
        MyBase.CambiarModoObligatorio(OBlvalue)
        CreateControls(pSoloLectura, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
    End Sub

    ''' <summary>
    ''' Removes the error class for this level from the file input and name box, then adds it back
    ''' only when ConError is set, so repeated calls do not stack it. With an error, the name box
    ''' also gets the error text as its tooltip.
    ''' </summary>
    Public Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)

        If Fup Is Nothing Then Exit Sub
        Dim cssClass As String = Fup.Attributes("class")
        If cssClass Is Nothing Then cssClass = ""
        cssClass = cssClass.Replace(Me(NivelError), "").Replace("  ", " ")

        If ConError Then cssClass &= " " & Me(NivelError)
        Fup.Attributes("class") = cssClass


        cssClass = LBNombre.CssClass
        If cssClass Is Nothing Then cssClass = ""
        cssClass = cssClass.Replace(Me(NivelError), "").Replace("  ", " ")

        If ConError Then
            cssClass &= " " & Me(NivelError)
            cUtilMisc.faux_set_tooltip(pPag, Me.LBNombre, MiCom.GetWord(CampoFormulario.ConError.ConErrorFormatoTxt, Nothing), cUtilMisc.TooltipPosition.top, "")


        End If
        LBNombre.CssClass = cssClass
    End Sub
    ''' <summary>
    ''' Appends to the name box's onchange so that editing the name sets the form's touch field to
    ''' '1'; it does nothing unless change tracking and renaming are both enabled.
    ''' </summary>
    Public Overrides Sub AniadirControlDeCambios()
        If Not ComprobarCambiosAntesDeSalir OrElse Not SePuedeModificarElNombreDelFichero Then Return
        Dim atts As AttributeCollection = LBNombre.Attributes : atts("onchange") &= " document.getElementById('" & Ref2HiddenControlTouch.ID & "').value='1';"
    End Sub

End Class
