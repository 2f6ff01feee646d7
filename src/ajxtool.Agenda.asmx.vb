' Exposes the agenda actions that the browser calls as JSON web methods: toggling the follow-up
' mark, response requests and participant modes, removing participants, and listing, describing,
' removing and uploading attached files. Each method first calls getProcesoAux with a session key,
' and goes on only if that returns True. It then works on the agenda held in pAuxAg and the
' helpers pAux and cCom. Most methods reply with a string array whose slot 0 is empty on success
' and holds the error text otherwise. Several of them write pAux back into Session under the same
' key once they finish. Uploads pass through pLoadFile, which copies each posted file to a
' temporary path and attaches it to the agenda.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports _Apunte
Imports _Apunte.cAgenda
Imports _Comunes
Imports _Comunes.cUtilFechas
Imports _Comunes.cFechas
Imports _Comunes.cAdminProperty
Imports System.IO
Imports System.Net.Mail


Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Toggles the agenda's follow-up mark. It returns the icon, hover icon and two tooltip texts
    ''' for the new state in slots 1 to 4. Slot 0 carries an error, if any.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function agendaMarca(identif As String) As String()
        Dim respuesta(4) As String
        Dim resul As String = String.Empty

        ' When the process state cannot be obtained, its message is returned at once. This happens
        ' before the Try, so neither Close nor the Session store runs on this path.
        If getProcesoAux(identif, resul) = False Then
            respuesta(0) = resul
            Return respuesta
        End If

        Try
            ' The value passed is the negation of the current mark. The in-memory mark flips only
            ' when the store call reports success, so after a failed update it still matches what
            ' was there before.
            If cAgenda.CambiarMarcaSeguimiento(pAuxAg.pAgenda.IdAgenda, CInt(Not pAuxAg.pAgenda.Marca), pAux.pb_Com) = True Then
                pAuxAg.pAgenda.Marca = Not pAuxAg.pAgenda.Marca
                respuesta(0) = String.Empty
                ' The icons describe the action the user can take next: once the mark is set, the
                ' button offers to remove it, and the reverse.
                If CBool(pAuxAg.pAgenda.Marca) = True Then
                    respuesta(1) = cAppIco.UrlIcoXNombre("desmarcarseguimiento.gif", pAux.pb_Com)
                    respuesta(2) = cAppIco.UrlIcoXNombre("desmarcarseguimiento_hover.gif", pAux.pb_Com)
                    respuesta(3) = pAux.pb_Com.GetWord("¬Quitar marca de seguimiento", Nothing)
                    respuesta(4) = pAux.pb_Com.GetWord("¬Quitar marca de seguimiento", Nothing)
                Else
                    respuesta(1) = cAppIco.UrlIcoXNombre("marcarseguimiento.gif", pAux.pb_Com)
                    respuesta(2) = cAppIco.UrlIcoXNombre("marcarseguimiento_hover.gif", pAux.pb_Com)
                    respuesta(3) = pAux.pb_Com.GetWord("¬Añadir marca de seguimiento", Nothing)
                    respuesta(4) = pAux.pb_Com.GetWord("¬Añadir marca de seguimiento", Nothing)
                End If

            Else
                ' The raw key is kept as the message when pAux or its pb_Com is missing. In that
                ' case no translation and no logging take place.
                respuesta(0) = "¬Error al actualizar la marca de seguimiento"
                If pAux IsNot Nothing AndAlso pAux.pb_Com IsNot Nothing Then
                    respuesta(0) = pAux.pb_Com.GetWord(respuesta(0), Nothing)
                    TrataErropAux(respuesta(0), "agendaMarca(" & identif & ")")
                End If
            End If

        Catch ex As Exception
            TrataErropAux(ex.Message, "agendaMarca(" & identif & ")")
            respuesta(0) = ex.Message
        Finally
            Me.Close()
        End Try

        ' The updated state is written back under the same session key, so the next call with this
        ' identif sees the new mark. A Return inside the Try skips this store, but the Finally
        ' still runs.
        Session(identif) = pAux
        Return respuesta
    End Function

    ''' <summary>
    ''' Toggles a response request from the current user to the participant whose id is c. Slot 1
    ''' returns the icon for the next action and slot 2 its label. Slot 3 returns the rendered HTML
    ''' of the request state.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function agendaSoliciturRespuesta(identif As String, c As String) As String()
        Dim respuesta(3) As String
        Try
            Dim resul As String = String.Empty
            If getProcesoAux(identif, resul) = False Then
                respuesta(0) = resul
                Return respuesta
            End If

            Dim sAux As String = pAux.pb_Com.MiContratoId.ToString
            Dim sols As Collection = pAuxAg.pAgenda.SolicitudesDeRespuesta(True)
            Dim MiSolicitud As Boolean = False
            ' Scans every request, including ones already found, and looks for one where c is the
            ' target and the current contract id is the requester. A request made by someone else
            ' to c does not count as the user's own.
            For Each oSol As cAgendaSolicitudRespuesta In sols
                If oSol.IdPerseguido = c And oSol.IdSolicitante = sAux Then
                    MiSolicitud = True
                End If
            Next
            ' An existing request from this user is deleted, and the icon then offers to request
            ' again. Otherwise a new request is created with the current time, and the icon offers
            ' to withdraw it.
            If MiSolicitud = True Then
                cAgendaSolicitudRespuesta.EliminarSolicitudResuestaXInfo(pAux.pb_Com.BaseDatos, pAuxAg.pAgenda.IdAgenda, pAux.pb_Com.MiContratoId, c)
                respuesta(1) = cAppIco.UrlIcoXNombre("actividad_solicitarrespuesta.gif", pAux.pb_Com)
                respuesta(2) = pAux.pb_Com.GetWord("¬Solicitar respuesta", Nothing)
            Else
                Dim oSolicitud As New cAgendaSolicitudRespuesta(pAux.pb_Com.BaseDatos)
                oSolicitud.IdPerseguido = c
                oSolicitud.IdSolicitante = pAux.pb_Com.MiContratoId.ToString
                oSolicitud.FechaHora = New cALVAVEXFecha(Now)
                oSolicitud.IdAgenda = pAuxAg.pAgenda.IdAgenda
                oSolicitud.Save("")
                respuesta(1) = cAppIco.UrlIcoXNombre("actividad_quitarsolicitudrespuesta.gif", pAux.pb_Com)
                respuesta(2) = pAux.pb_Com.GetWord("¬Quitar Solic. Respuesta", Nothing)
            End If
            ' The state HTML is rebuilt from a fresh read of the requests so that it includes the
            ' change just made. Any failure here is swallowed, so the toggle result is still
            ' returned and slot 3 stays Nothing.
            Try
                Dim estFin As Boolean = False
                Dim nPers As Boolean = False
                respuesta(3) = cUtilMisc.Control2HTML(cAuxProceso.CargarEstado_solicitudRespuesta _
                                                            (pAux.pb_Com, pAuxAg.pAgenda.SolicitudesDeRespuesta(True), CStr(c), estFin, nPers))
            Catch ex As Exception

            End Try

        Catch ex As Exception
            respuesta(0) = ex.Message
            TrataErropAux(ex.Message, "agendaSoliciturRespuesta(" & identif & "," & c & ")")
        Finally
            Me.Close()
        End Try

        Session(identif) = Me.pAux
        Return respuesta

    End Function

    ''' <summary>
    ''' Switches participant c between notified mode and participant mode, after a permission check.
    ''' Slots 1 and 2 return the new icon and tooltip, and slot 3 returns the translated activity
    ''' state of the agenda.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function agendaCambiarModoParticipante(identif As String, c As String) As String()
        Dim respuesta(4) As String
        Try
            Dim resul As String = String.Empty

            If getProcesoAux(identif, resul) = False Then
                respuesta(0) = resul
                Return respuesta
            End If
            ' An unknown participant id is reported as an error in slot 0. Nothing is changed.
            If Me.Agenda.Participantes(False).Contains(c) = False Then
                respuesta(0) = Me.cCom.GetWord("¬Participante", Nothing) & " " & Me.cCom.GetWord("¬No existe", Nothing)
                Return respuesta
            End If

            Dim oPart As cAgendaTrabajo = Me.Agenda.Participantes(False).Item(c)

            ' A participant in waiting mode can never be modified, whoever the caller is, because
            ' every later step can only keep or clear this flag.
            Dim PuedoModificar As Boolean = oPart.Modo <> eModoAgenda.Espera

            ' The agenda's creator and the user who added the participant keep the flag as it is,
            ' and so does the participant acting on themselves. Any other user goes to
            ' NoPuedoModificar. For example, a third user who is not a superadministrator always
            ' ends up with False.
            If cCom.MiContratoId = CDbl(CType(Me.Agenda.Creador, cEmpleadoBase).IDContrato) OrElse cCom.MiContratoId.ToString = oPart.IdContratoQuienIncorpora Then

            ElseIf cCom.MiContratoId <> oPart.ContratoId Then
                GoTo NoPuedoModificar
            End If
            GoTo sigue
NoPuedoModificar:
            ' Reached only by callers with no relation to the participant: the flag survives only
            ' if the user is a superadministrator.
            PuedoModificar = PuedoModificar And (cCom.SUPERADMINISTRADOR)
sigue:
            If PuedoModificar = False Then
                respuesta(0) = Me.cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                Return respuesta
            Else
                Dim modoAnterior As eModoAgenda = oPart.Modo
                ' Only notified switches to participant. Every other mode, including participant,
                ' switches to notified.
                If oPart.Modo = eModoAgenda.notificado Then
                    oPart.Modo = eModoAgenda.Participante
                    respuesta(1) = cAppIco.UrlIcoXNombre("proceso_participantes_participante_BT.gif", Me.cCom)
                    respuesta(2) = Me.cCom.GetWord("¬Participante", Nothing) & ". " & Me.cCom.GetWord("¬Cambiar a mensaje", Nothing)
                Else
                    oPart.Modo = eModoAgenda.notificado
                    respuesta(1) = cAppIco.UrlIcoXNombre("proceso_participantes_mensaje_BT.gif", Me.cCom)
                    respuesta(2) = Me.cCom.GetWord("¬Mensaje", Nothing) & ". " & Me.cCom.GetWord("¬Cambiar a participante", Nothing)
                End If
                oPart.Modificado = True

                ' If the update fails, the previous mode is restored in memory so that the session
                ' copy does not drift from the stored data.
                If Not CBool(oPart.Update()) Then
                    oPart.Modo = modoAnterior
                    respuesta(0) = Me.cCom.GetWord("¬Se ha producido un error al guardar los datos", Nothing)
                    Return respuesta
                Else
                    ' The activity state is read after the save so the client can refresh its
                    ' label once the mode has changed.
                    respuesta(3) = Me.cCom.GetWord(cAgenda.strXEstadoActividad(Me.Agenda.EstadoActividad), Nothing)
                End If
            End If

        Catch ex As Exception
            respuesta(0) = ex.Message
            TrataErropAux(ex.Message, "agendaCambiarModoParticipante(" & identif & "," & c & ")")
        Finally
            Me.Close()
        End Try

        Session(identif) = Me.pAux
        Return respuesta
    End Function


    ''' <summary>
    ''' Removes participant c from the agenda. It returns an empty string on success and also when c
    ''' is not present. Otherwise it returns the translated error text.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function agendaQuitarParticipante(identif As String, c As String) As String
        Dim respuesta As String
        Try
            Dim resul As String = String.Empty

            If getProcesoAux(identif, resul) = False Then
                Return resul
            End If
            If Me.Agenda.Participantes(False).Contains(c) = False Then
                Return String.Empty
            End If

            Dim oPart As cAgendaTrabajo = Me.Agenda.Participantes(False).Item(c)

            ' The agenda decides whether this participant may be removed. A refusal is reported
            ' with the generic not-found message.
            If Me.Agenda.PuedoEliminarDeLaAgendaAlParticipante(oPart) = False Then
                Return cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
            End If

            ' The participant leaves the in-memory collection only after Delete succeeds, so a
            ' failed delete leaves the list unchanged.
            If oPart.Delete Then
                Me.Agenda.Participantes(False).Remove(oPart.ContratoId)
                Return String.Empty
            Else
                TrataErropAux("¬El participante no se puede eliminar", "agendaQuitarParticipante(" & identif & "," & c & ")")
                Return cCom.GetWord("¬El participante no se puede eliminar", Nothing)
            End If

        Catch ex As Exception
            TrataErropAux(ex.Message, "agendaQuitarParticipante(" & identif & "," & c & ")")
            ' On an exception the message is stored here and returned after the Finally has closed
            ' the service. This method never writes Session.
            respuesta = ex.Message
        Finally
            Me.Close()
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Renders the agenda's file list as HTML for the client. Slot 1 holds the agenda id, slot 2
    ''' the section title with a count, and slot 3 the markup.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function ReloadListaArchivos(identif As String) As String()
        Dim respuesta(4) As String
        Try
            Dim resul As String = String.Empty
            ' The error message from getProcesoAux is written straight into slot 0, which then
            ' becomes the reply.
            If getProcesoAux(identif, respuesta(0)) = False Then
                Return respuesta
            End If

            Dim div As New HtmlControls.HtmlGenericControl("div")

            cAuxProceso.CargarListaArchivos(Me.cCom, Me.Agenda, div, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False)

            respuesta(1) = Me.Agenda.IdAgenda
            ' The count is added only when it is positive: with 3 files the title reads Documentos
            ' (3), and with 0 it reads Documentos.
            respuesta(2) = cCom.GetWord("¬Documentos", Nothing) & IIf(Me.pAuxAg.ContadorDeArchivos > 0, " (" & Me.pAuxAg.ContadorDeArchivos.ToString & ")", String.Empty)
            respuesta(3) = cUtilMisc.RenderControl(div)
            respuesta(4) = String.Empty

        Catch ex As Exception
            TrataErropAux(ex.Message, "ReloadListaArchivos(" & identif & ")")
            respuesta(0) = ex.Message
        Finally
            Me.Close()
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' File changes need both the documents visibility key and the new-document visibility key. If
    ''' either is missing, the answer is False.
    ''' </summary>
    Protected ReadOnly Property PuedoModificarArchivos() As Boolean
        Get
            If Not (cCom.EsVisible("AGENDA_DOCUMENTOS")) Then
                Return False
            End If
            If Not (cCom.EsVisible("AGENDA_DOCUMENTOS_NUEVO")) Then
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Removes file fid and replies with the refreshed list from ReloadListaArchivos. An unknown
    ''' fid returns the two-slot array with slot 0 empty.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function ListaArchivos_Remove(identif As String, fid As String) As String()
        Dim respuesta(1) As String
        Try
            If getProcesoAux(identif, respuesta(0)) = False Then
                Return respuesta
            End If
            If Not PuedoModificarArchivos() Then
                respuesta(0) = cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                Return respuesta
            End If
            If Agenda.Archivos(False).Contains(fid) Then
                Dim oFile As cAgendaArchivo = Agenda.Archivos(False).Item(fid)
                'SI ESTA VALOR "SI", ENTONCES HABRA QUE BORRAR EL FICHERO AUTOMATICAMENTE
                If cCom.Habilitado("CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR") Then
                    If Not oFile.Delete Then
                        respuesta(0) = cCom.GetWord("¬Error al borrar el archivo", Nothing)
                        Return respuesta
                    Else
                        Agenda.Archivos(False).Remove(fid)
                    End If
                Else
                    ' Without immediate saving, a file already in the database is only flagged for
                    ' deletion and stays in the collection. A file that exists only in memory is
                    ' simply dropped.
                    If oFile.EnBaseDeDatos Then
                        oFile.MarcadoParaBorrar = True
                    Else
                        Agenda.Archivos(False).Remove(fid)
                    End If
                End If

                Return ReloadListaArchivos(identif)
            End If
        Catch ex As Exception
            TrataErropAux(ex.Message, "ListaArchivos_Remove(" & identif & "," & fid & ")")
            respuesta(0) = ex.Message
        End Try
        Return respuesta
    End Function



    ''' <summary>
    ''' Changes the description of file fid. It returns an empty string on success or when fid is
    ''' unknown, and the error text otherwise.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function ListaArchivos_changeDesc(identif As String, fid As String, desc As String) As String
        Dim respuesta As String = String.Empty
        Try
            If getProcesoAux(identif, respuesta) = False Then
                Return respuesta
            End If
            If Not PuedoModificarArchivos() Then
                Return cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
            End If
            If Agenda.Archivos(False).Contains(fid) Then
                Dim oFile As cAgendaArchivo = Agenda.Archivos(False).Item(fid)
                oFile.Descripcion = desc
                ' Stored files have their description written right away. Files held only in
                ' memory are marked as modified instead.
                If oFile.EnBaseDeDatos Then
                    oFile.UpdateDesc()
                Else
                    oFile.Modificado = True
                End If
            End If

        Catch ex As Exception
            TrataErropAux(ex.Message, "ListaArchivos_changeDesc(" & identif & "," & fid & ")")
            Return ex.Message
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Handles a single upload from a form. The session key comes from the form field myidvsesion
    ''' and the file from the field MyFile. It returns an empty string on success and an AddError
    ''' text on failure.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function LoadFileByFUp() As String
        Dim respuesta As String = String.Empty
        Dim Form As System.Collections.Specialized.NameValueCollection
        Dim fs As HttpFileCollection = Nothing

        Form = HttpContext.Current.Request.Form
        Dim idVSesion As String = HttpContext.Current.Request.Form("myidvsesion")

        If _Comunes.cUtilCadena.IsNull(idVSesion) Then
            Return _Comunes.cUtilCadena.AddError("Variable de sesión no válida")
        Else

            If getProcesoAux(idVSesion, respuesta) = False Then
                TrataErropAux(respuesta, "Agenda_LoadMasiveFiles")
                Return _Comunes.cUtilCadena.AddError(respuesta)
            End If
            If Not PuedoModificarArchivos() Then
                respuesta = cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                TrataErropAux(respuesta, "Agenda_LoadMasiveFiles")
                Return _Comunes.cUtilCadena.AddError(respuesta)
            End If

            fs = HttpContext.Current.Request.Files
            If fs.Count = 0 Then
                Return _Comunes.cUtilCadena.AddError("Fichero no cargado")
            End If
            Dim FilePath As String = cCom.GetPhysycalTmpPath
            ' Old temporary files are purged before the new file is written, using the configured
            ' lifetime.
            cUtilTmpFiles.BorrarFicherosAntiguos(FilePath, cCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")
            Dim MyFile As HttpPostedFile = fs.Item("MyFile")
            ' The detail filled in by pLoadFile is replaced here by a generic translated message.
            If Not pLoadFile(MyFile, respuesta) Then
                respuesta = cCom.GetWord("¬Fichero no cargado", Nothing)
                TrataErropAux(respuesta, "Agenda_LoadMasiveFiles")
                Return _Comunes.cUtilCadena.AddError(respuesta)
            End If
            ' The temporary file reference is cleared after success. The file itself stays
            ' attached to the agenda's collection through pLoadFile.
            pAuxAg.pFicheroTemporal = Nothing
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Handles a multi-file upload. The session key comes from the form field idvsesion. It returns
    ''' the text True when every file loads, and otherwise one AddError text that joins each
    ''' failure's message.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function Agenda_LoadMasiveFiles() As String


        Dim fs As HttpFileCollection = Nothing
        Dim mensaje As String = String.Empty

        Try
            Dim idVSesion As String = HttpContext.Current.Request.Form("idvsesion")

            If getProcesoAux(idVSesion, mensaje) = False Then
                TrataErropAux(mensaje, "Agenda_LoadMasiveFiles")
                Return _Comunes.cUtilCadena.AddError(mensaje)
            End If
            If Not PuedoModificarArchivos() Then
                mensaje = cCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado", Nothing)
                TrataErropAux(mensaje, "Agenda_LoadMasiveFiles")
                Return _Comunes.cUtilCadena.AddError(mensaje)
            End If

            fs = HttpContext.Current.Request.Files
            If fs.Count = 0 Then
                Return _Comunes.cUtilCadena.AddError("Fichero no cargado")
            End If
            Dim FilePath As String = cCom.GetPhysycalTmpPath
            cUtilTmpFiles.BorrarFicherosAntiguos(FilePath, cCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")
            Dim i As Integer
            ' Every posted file is tried, even after one fails. Each error is logged and added to
            ' the message on a new line, so one bad file does not stop the rest.
            For i = 0 To fs.Count - 1
                Dim MyFile As HttpPostedFile = fs.Item(i)
                Dim errores As String = String.Empty
                If Not pLoadFile(MyFile, errores) Then
                    TrataErropAux(errores, "Agenda_LoadMasiveFiles")
                    mensaje &= vbNewLine & errores
                End If
            Next


            If _Comunes.cUtilCadena.IsNull(mensaje) Then
                Return Boolean.TrueString
            End If

            Return _Comunes.cUtilCadena.AddError(mensaje)

        Catch ex As Exception
            Return _Comunes.cUtilCadena.AddError(ex.Message)
        Finally
            Me.Cerrar(cCom)
        End Try
    End Function

    ''' <summary>
    ''' Copies one posted file to a uniquely named temporary file and attaches it to the agenda. It
    ''' returns True on success and leaves any error text in mensaje.
    ''' </summary>
    Protected Function pLoadFile(myfile As HttpPostedFile, ByRef mensaje As String) As Boolean
        mensaje = String.Empty
        Try
            If myfile Is Nothing Then
                mensaje = cUtilCadena.AddError("Fichero no cargado")
                Return TrataErropAux(mensaje, "pLoadFile")
            End If
            Dim nombreFile As String = myfile.FileName
            Dim longitud As Long = myfile.ContentLength
            Dim fi As New System.IO.FileInfo(nombreFile)
            Dim extension As String = fi.Extension.ToLower.Trim.Replace(".", "")

            ' Forbidden file types are rejected before anything is written to disk. The reason is
            ' prefixed with the file name in brackets.
            If cUtilMisc.ComprobarSiFicheroEsDeUnTipoProhibido(Me.cCom, nombreFile, mensaje) Then
                mensaje = cUtilCadena.AddError("(" & myfile.FileName & ")" & mensaje)
                Return TrataErropAux(mensaje, "pLoadFile")
            End If

            ' The temporary name is a 14-digit timestamp, an underscore and 10 random characters.
            ' Because CreateNew throws if that name already exists, a clash ends in the Catch with
            ' the file name in the message.
            Dim nombreRandom As String = System.DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & _Comunes.cUtilCadena.RamdomString(10)
            Dim FilePath As String = Me.cCom.GetPhysycalTmpPath
            Dim NombreFicheroTemp As String = FilePath & nombreRandom

            Dim SourceStream As New System.IO.FileStream(NombreFicheroTemp, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
            Using (SourceStream)


                Dim InputStream As Stream
                InputStream = myfile.InputStream

                Dim sLenData As Integer = 4096
                Dim sLenRead As Integer


                ' The upload is copied in chunks of up to 4096 bytes until the stream position
                ' reaches its length. Only the bytes actually read in each pass are written.
                While InputStream.Position < InputStream.Length
                    Dim bHoldingData(sLenData) As Byte
                    sLenRead = InputStream.Read(bHoldingData, 0, sLenData)
                    SourceStream.Write(bHoldingData, 0, sLenRead)
                End While

                SourceStream.Flush()
                SourceStream.Close()
                SourceStream.Dispose()
            End Using


            ' pFicheroTemporal is replaced on every call, so in a multi-file upload it ends up
            ' holding the last file processed.
            pAuxAg.pFicheroTemporal = New cAgendaArchivo(Me.cCom)
            pAuxAg.pFicheroTemporal.Nombre = nombreFile
            pAuxAg.pFicheroTemporal.Descripcion = String.Empty
            pAuxAg.pFicheroTemporal.Modificado = True

            pAuxAg.pFicheroTemporal.IdContrato = Me.cCom.MiContratoId
            pAuxAg.pFicheroTemporal.QuienIncorporaApell = CType(Me.cCom.MiEmpleadoObject, cEmpleadoBase).Apellidos
            pAuxAg.pFicheroTemporal.QuienIncorporaNb = CType(Me.cCom.MiEmpleadoObject, cEmpleadoBase).Nombre
            pAuxAg.pFicheroTemporal.RutaArchivoTemporal = NombreFicheroTemp
            pAuxAg.pFicheroTemporal.Tamano = longitud

            pAuxAg.pFicheroTemporal.TipoOrigen = 0
            pAuxAg.pFicheroTemporal.IdOrigen = Me.Agenda.IdAgenda
            pAuxAg.pFicheroTemporal.Fecha = New _Comunes.cALVAVEXFecha(Me.cCom.BaseDatos.Now)

            ' The file is inserted at once only when immediate saving is enabled and the agenda
            ' already has an id. After the insert, the other participants see the agenda as not
            ' viewed and its update date is refreshed.
            If Me.cCom.Habilitado("CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR") And cUtilCadena.IsNotNull(Me.Agenda.IdAgenda) Then
                If pAuxAg.pFicheroTemporal.Insert Then
                    pAuxAg.pAgenda.Archivos(False).Add(pAuxAg.pFicheroTemporal, pAuxAg.pFicheroTemporal.Id)
                    pAuxAg.pAgenda.CambiarANoVistoRestoDeParticipantes(True, False, True)
                    pAuxAg.pAgenda.Actualizar_FechaDeActualizacion()
                Else
                    mensaje = cCom.GetWord("¬Error al borrar el archivo", Nothing)
                    Return False
                End If
            Else
                ' In-memory files are keyed by the hash of their temporary path with any minus
                ' sign removed. For example, a hash of -12345 becomes key 12345, the same key as
                ' +12345. If the key is already there, the file is not added.
                If Not pAuxAg.pAgenda.Archivos(False).Contains(pAuxAg.pFicheroTemporal.RutaArchivoTemporal.GetHashCode.ToString.Replace("-", String.Empty)) Then
                    pAuxAg.pAgenda.Archivos(False).Add(pAuxAg.pFicheroTemporal, pAuxAg.pFicheroTemporal.RutaArchivoTemporal.GetHashCode.ToString.Replace("-", String.Empty))
                End If
            End If
            Return True
        Catch ex As Exception
            mensaje = cUtilCadena.AddError("(" & myfile.FileName & ")" & ex.Message)
            Return TrataErropAux(mensaje, "pLoadFile")
        End Try
    End Function

End Class
