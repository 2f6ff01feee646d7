' Builds the ASP.NET controls and HTML strings that show an agenda item's phase history,
' participants, attached files, one day's participant availability, activity-state menu and link
' to the next item, and it opens and deletes the item's files. The three WebControls table
' builders share one pattern: they read visibility flags from cCom, add a header row whose cells
' mirror the per-row conditions, append one row per item, put the table in the caller's container
' and, for mail, call Preview_TableStyleForMailIt last to turn CSS classes into inline styles.
' Client behaviour depends on JavaScript function names written into onclick attributes and on
' element ids built from record or contract ids. Errors go to cClaseBase.TrataErrorSTATIC, after
' which those three builders return 0.
Imports System.IO
Imports _Comunes
Imports _Apunte

''' <summary>
''' Every member is Shared and the nested types are enums, so the class holds no state of its own;
''' callers pass the agenda, cCom and the container on each call.
''' </summary>
Public Class cAuxProceso


    ''' <summary>
    ''' Renders the phase history of a process-type agenda into Controlcontenedor. It returns the
    ''' number of answered history entries, plus 1 if at least one open phase entry was rendered;
    ''' for example three answered entries and two open ones give 3 + 1 = 4, and final entries count
    ''' towards neither. It returns 0 for non-process agendas, when AGENDA_PROCESO_FASES is hidden,
    ''' and when an exception is caught.
    ''' </summary>
    Public Shared Function CargaHistoricoFases(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByVal IdFaseActual As String, ByRef Controlcontenedor As Web.UI.Control, ByVal ModoPresentacion As eModoPresentacionProceso, ByVal Mailit As Boolean, ByVal ForZarRefresco As Boolean) As Integer
        Try
            ' Both early exits happen before Controlcontenedor.Controls.Clear, so in those cases
            ' the container keeps whatever it already held.
            If aAgenda.Tipo <> eCatalogAgenda.Proceso Then Return 0

            Dim Proc As cProceso = aAgenda.Proceso
            If Not cCom.EsVisible("AGENDA_PROCESO_FASES") Then Return 0
            Dim sAux As New System.Text.StringBuilder
            ' These flags are read once and decide columns in both the header and every row; a
            ' column added to one must be added under the same condition to the other, or the
            ' cells shift.
            Dim VisibleTiempoRespuesta As Boolean = cCom.EsVisible("AGENDA_PROCESO_FASES_TIEMPORESPUESTA")
            Dim VisibleRol As Boolean = cCom.EsVisible("AGENDA_PROCESO_FASES_ROL")
            Dim VisibleEstampas As Boolean = cCom.EsVisible("AGENDA_PROCESO_FASES_CONTROLDELAFASE")

            ' Becomes True after the first pending entry is rendered with its role instead of a
            ' person; the check at the top of the loop then skips later pending entries.
            Dim EstaPendiente As Boolean = False

            ' Clears only after the visibility checks have passed, so the creator line and the
            ' table replace earlier output.
            Controlcontenedor.Controls.Clear()
            Dim ConRegla As Boolean = cCom.Habilitado("CONFIG_PROCESO_MOTOR_DE_REGLAS")

            Dim Rta As Integer = 0
            Dim Rta2 As Integer = 0
            If cCom.EsVisible("AGENDA_PROCESO_FASES_FECHACREACION") Then
                Dim GrCreador As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                ' In mail mode the line carries no class and no left indent; otherwise it uses
                ' PWFondo and a 30px indent.
                GrCreador.Attributes("class") = IIf(Mailit, String.Empty, "PWFondo")
                GrCreador.Style("width") = "100%"
                GrCreador.Style("padding-left") = IIf(Mailit, "0", "30px")
                ' The creation time FNew is converted from the system time zone to the user's
                ' before it is formatted with FormatoFechaHora.
                GrCreador.InnerText = " Creador: " & aAgenda.Creador.NombreCompleto & " " & TimezoneSistema_A_TimeZoneUsuario(aAgenda.FNew, cCom).ToString(cCom.FormatoFechaHora)
                Controlcontenedor.Controls.Add(GrCreador)
            End If

            Dim Tabla As New Web.UI.WebControls.Table
            Tabla.CellPadding = 0
            Tabla.CellSpacing = 0
            ' PrimerVistazo caps the table at 1200px; every other mode stretches it to the
            ' container width.
            If ModoPresentacion = eModoPresentacionProceso.PrimerVistazo Then
                Tabla.Style("max-width") = "1200px"
            Else
                Tabla.Style("width") = "100%"
            End If

            Tabla.CssClass = " table table-condensed PWTable"

            ' Header order is phase, response, date, optional response time, optional role, name,
            ' optional rule, then a blank filler; the loop below adds row cells in the same order.
            Dim TRH As New Web.UI.WebControls.TableHeaderRow
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Fase"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Respuesta"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Fecha"), "", " PWTableCellHeader "))
            If VisibleTiempoRespuesta Then TRH.Cells.Add(NewHCell(cCom.GetWord("¬Tiempo respuesta"), "", " PWTableCellHeader "))
            If VisibleRol Then TRH.Cells.Add(NewHCell(cCom.GetWord("¬Rol"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Nombre"), "", " PWTableCellHeader "))
            If ConRegla Then
                TRH.Cells.Add(NewHCell(cCom.GetWord("¬Regla"), "", " PWTableCellHeader "))
            End If
            TRH.Cells.Add(NewHCell("&nbsp;", "", " PWTableCellHeader "))
            Tabla.Rows.Add(TRH)
            TRH.CssClass = " PWTableHeader "

            'incluyo una fila para cmarcar los apuntes de la fase acutal 
            Dim TRNuevaFase As New Web.UI.WebControls.TableRow
            ' VB compares a String with Nothing as if it were an empty string, so the creator row
            ' is added only when IdAgenda is non-empty. It shows the creation time and the
            ' creator's name as the first line of history.
            If aAgenda.IdAgenda <> Nothing Then
                TRNuevaFase.CssClass = " PWTableRow PWTableRow1 "
                TRNuevaFase.Cells.Add(NewCell("", "", " PWTableCell "))
                TRNuevaFase.Cells.Add(NewCell("", "", " PWTableCell "))
                Dim FechaInicio As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(aAgenda.FNew, cCom)
                TRNuevaFase.Cells.Add(NewCell(FechaInicio.ToString(cCom.FormatoFechaHora), "", " PWTableCell "))
                TRNuevaFase.Cells.Add(NewCell("", "", " PWTableCell "))
                If VisibleRol Then TRNuevaFase.Cells.Add(NewCell(cCom.GetWord("¬Creador"), "", " PWTableCell "))
                TRNuevaFase.Cells.Add(NewCell(aAgenda.Creador.NombreCompleto, "", " PWTableCell "))
                If ConRegla Then
                    TRNuevaFase.Cells.Add(NewCell(cCom.GetWord("¬Regla"), "", " PWTableCellHeader "))
                End If
                TRNuevaFase.Cells.Add(NewCell("&nbsp;", "", " PWTableCell "))
                Tabla.Rows.Add(TRNuevaFase)
            End If

            Dim Color As Boolean = False
            Dim NivelAnt As Integer = -1

            If Proc.HistorialProceso(ForZarRefresco) IsNot Nothing Then

                Dim fHoraNuevaFase As String = aAgenda.FNew.ToString("yyyyMMddHHmm")
                Dim FechaAnterior As String = String.Empty

                For i As Integer = 0 To Proc.HistorialProceso(False).Count - 1
                    Dim objHistorial As cProcesoHistorialApunte = Proc.HistorialProceso(False).Item(i)

                    ' Applies only when the phase-control column is hidden; when VisibleEstampas
                    ' is True every pending entry is listed. A skipped entry changes neither the
                    ' row stripe nor NivelAnt.
                    If Not VisibleEstampas AndAlso objHistorial.EstaPendiente AndAlso EstaPendiente Then Continue For ' Capamos para que solo haya un apunte pendiente

                    ' When the first history entry belongs to the creator's contract, the creator
                    ' row is taken out because the history already starts with that person. Index
                    ' 0 is never skipped by the check above because EstaPendiente starts False.
                    If i = 0 And (aAgenda.Creador.IDContrato = objHistorial.ContratoId) Then
                        Tabla.Rows.Remove(TRNuevaFase)
                    End If

                    Dim TR As New Web.UI.WebControls.TableRow
                    ' The row joins the table before its cells are filled; Color starts False, so
                    ' the first history row gets PWTableRow2, and the stripe flips only for rows
                    ' that are rendered.
                    Tabla.Rows.Add(TR)
                    TR.CssClass = IIf(Color, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 ")
                    Color = Not Color

                    Dim TDTiempoRespuesta As String = String.Empty
                    Dim FaseDesc As String = String.Empty
                    Dim TDRespuesta As String = String.Empty
                    Dim fHora As String = String.Empty
                    ' Starts True so that entries with no usable date never get the "new" badge.
                    Dim fhoraEsVieja As Boolean = True
                    If cUtilCadena.IsNull(objHistorial.FechaHora) Then
                        fHora = String.Empty
                    Else
                        ' The stored text is wrapped in a cCIBFecha built with the pattern
                        ' dd/MM/yyyy; when that yields IsNothing, the date cell stays empty.
                        Dim oFechaHora As New cCIBFecha(objHistorial.FechaHora, "dd/MM/yyyy")
                        If oFechaHora.IsNothing Then
                            fHora = String.Empty
                        Else
                            Dim fh As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oFechaHora, cCom)
                            fHora = fh.ToString(cCom.FormatoFechaHora)
                            Dim fhSistema As New cCIBFechaHora(oFechaHora)
                            ' The "new" test compares system-time dates, taken before any
                            ' time-zone shift, with the date of the current participant's
                            ' OriginalFUlAcc; an entry dated later is marked new.
                            fhoraEsVieja = (fhSistema.Fecha <= aAgenda.ParticipanteActual.OriginalFUlAcc.Fecha)
                        End If
                    End If

                    ' Entries come in three kinds: a final one, an open phase with no response id,
                    ' and an answered one; only the last two can get the "+ " prefix on their
                    ' time.
                    If objHistorial.EsFinal Then
                        ' Acaba el proceso
                        FaseDesc = cCom.GetWord("¬Fin del proceso")
                        ' The duration runs between the entry's start and FNew, both as
                        ' yyyyMMddHHmm strings. It is computed even when the response-time column
                        ' is hidden, but it is written out only when that column is visible.
                        TDTiempoRespuesta = "=" + cUtilFechaHora.DiferenciaEntreFechaHoras(fHoraNuevaFase, objHistorial.FechaHoraIni)
                    Else
                        If cUtilCadena.IsNull(objHistorial.CatalogRespuestaId) Then
                            ' Fase actual
                            FaseDesc = IIf(objHistorial.CatalogFaseId = IdFaseActual, cCom.GetWord("¬Fase actual"), String.Empty)
                            ' The elapsed time of an open phase runs from its start to the
                            ' server's current clock, formatted the same way as the stored times.
                            If VisibleTiempoRespuesta Then TDTiempoRespuesta = cUtilFechaHora.DiferenciaEntreFechaHoras(objHistorial.FechaHoraIni, System.DateTime.Now.ToString("yyyyMMddHHmm"))
                            ' Assigned rather than added, so any number of open phases contributes
                            ' exactly 1 to the return value.
                            Rta2 = 1 'fases actuales
                        Else
                            ' Apunte
                            FaseDesc = IIf(objHistorial.Nivel > NivelAnt, cCom.GetWord("¬Avance proceso"), cCom.GetWord("¬Retroceder proceso"))
                            ' For answered entries the duration runs from the phase start to the
                            ' moment of the answer.
                            If VisibleTiempoRespuesta Then TDTiempoRespuesta = cUtilFechaHora.DiferenciaEntreFechaHoras(objHistorial.FechaHoraIni, objHistorial.FechaHora)

                            ' Counts only answered, non-final entries.
                            Rta = Rta + 1 'fases resueltas
                        End If
                        ' When the column is hidden the text stays empty and gets no prefix.
                        If Not cUtilCadena.IsNull(TDTiempoRespuesta) Then
                            TDTiempoRespuesta = "+ " & TDTiempoRespuesta
                        End If
                    End If
                    ' Phase and response names have their icon marker stripped before translation;
                    ' the trailing &nbsp; keeps the cell from rendering empty.
                    TR.Cells.Add(NewCell(cCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(objHistorial.CatalogFaseNB)) & "&nbsp;", "", " PWTableCell "))
                    TR.Cells.Add(NewCell(cCom.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(objHistorial.CatalogRespuestaNB)) & "&nbsp;", "", " PWTableCell "))

                    Dim TD As Web.UI.WebControls.TableCell = NewCell(fHora, "", " PWTableCell ")
                    TR.Cells.Add(TD)
                    ' The badge comes from CSS classes plus a translated tooltip, not from the
                    ' cell text.
                    If Not fhoraEsVieja Then
                        TD.CssClass &= " PWiconoCss  PWNew "
                        TD.ToolTip = cCom.GetWord("¬Nuevo")
                    End If

                    If VisibleTiempoRespuesta Then
                        TR.Cells.Add(NewCell(TDTiempoRespuesta, "", " PWTableCell "))
                    End If

                    If VisibleRol Then
                        TR.Cells.Add(NewCell(cCom.GetWord(objHistorial.CatalogTipoRolNB), "", " PWTableCell "))
                    End If

                    ' With the stamps column hidden, a pending entry shows its role in the name
                    ' column instead of a person. When the role column is already visible the cell
                    ' is left blank, so the role is not repeated. EstaPendiente then suppresses
                    ' later pending entries.
                    If Not VisibleEstampas AndAlso objHistorial.EstaPendiente Then
                        TR.Cells.Add(NewCell(IIf(VisibleRol, String.Empty, cCom.GetWord(objHistorial.CatalogTipoRolNB)), "", " PWTableCell "))
                        EstaPendiente = True
                    Else
                        TR.Cells.Add(NewCell(cCom.CadenaNombre_(objHistorial.Nombre, objHistorial.Apellidos), "", " PWTableCell "))
                    End If

                    ' Entries with rule evaluations get a clickable icon and a hidden detail row
                    ' right after them. The ids TRFASES_REGLA_ and TDFASES_REGLA_ followed by the
                    ' entry id must match the lookups in fEvaluacionDeReglas below.
                    If ConRegla Then
                        If objHistorial.ContReglas > 0 Then
                            Dim imgRegla As String = "<img src='" & cAppIco.UrlIcoXNombre("proceso_fases_reglas.gif", cCom) & "' alt='" & cCom.GetWord("¬Inicio") & "'/>"
                            Dim TD2 = NewCell(imgRegla, "", " PWTableCell ")
                            TD2.Attributes("title") = cCom.GetWord("¬Log de evaluación de reglas")
                            TD2.Style.Item("cursor") = "pointer"
                            TD2.Attributes("onclick") = "javascript:fEvaluacionDeReglas('" & objHistorial.Id & "');"
                            TR.Cells.Add(TD2)
                            Dim TR2 As New Web.UI.WebControls.TableRow
                            Dim TDX As New Web.UI.WebControls.TableCell
                            ' All header cells are added before the loop, so this span covers the
                            ' full table width for the AJAX result.
                            TDX.ColumnSpan = TRH.Cells.Count
                            TDX.ID = "TDFASES_REGLA_" & objHistorial.Id
                            TR2.Style("display") = "none"
                            TR2.ID = "TRFASES_REGLA_" & objHistorial.Id
                            TR2.Cells.Add(TDX)
                            Tabla.Rows.Add(TR2)
                            ' Each detail row adds one statement that hides it; this text is
                            ' embedded in fEvaluacionDeReglas, so opening one log closes every
                            ' other one.
                            sAux.Append(" document.getElementById('" & TR2.ID & "').style.display='none';" & vbCrLf)
                        Else
                            ' An empty cell keeps the rule column aligned for entries without
                            ' evaluations.
                            TR.Cells.Add(NewCell(String.Empty, "", " PWTableCell "))
                        End If
                    End If
                    TR.Cells.Add(NewCell("&nbsp;", "", " PWTableCell "))

                    NivelAnt = objHistorial.Nivel
                    FechaAnterior = objHistorial.FechaHora
                Next

            End If

            ' The table goes after the creator line inside the container.
            Controlcontenedor.Controls.Add(Tabla)

            If ConRegla Then
                ' The script is emitted only when the rule column exists, because only those rows
                ' call it.
                Dim Jx As New Text.StringBuilder("function fEvaluacionDeReglas(ApunteId) { ")
                Jx.AppendLine(" var ROW = document.getElementById('TRFASES_REGLA_' + ApunteId ); ")
                ' ROWVisible is True when the row is hidden at the moment of the click, meaning
                ' the click should open it. After all rows are hidden, a click on an open row
                ' clears its cell and stops; a click on a closed row fetches the log and shows it.
                Jx.AppendLine(" var ROWVisible=(ROW.style.display=='none'); ")
                Jx.AppendLine(" var CELL = document.getElementById('TDFASES_REGLA_' + ApunteId ); ")
                Jx.AppendLine(sAux.ToString)
                Jx.AppendLine(" if(!ROWVisible){ CELL.innerHTML=''; return;}")
                Jx.AppendLine(" var jsparams={IdHis:ApunteId};")
                ' Posts the entry id as the JSON property IdHis to
                ' ws/ajxtool.asmx/EvaluacionDeReglas under cUtilUrlPathName. The reply passes
                ' through Resd before it fills the cell, errors go to TrataErrAjax with code
                ' AJ050, and requests time out after 5000 ms. This relies on jQuery being loaded
                ' on the page.
                Jx.AppendLine(" $.ajax({type:'POST',url:cUtilUrlPathName+'/ws/ajxtool.asmx/EvaluacionDeReglas',contentType:'application/json; charset=utf-8',dataType:'json', data:JSON.stringify(jsparams), success:function(Res){Res=Resd(Res);ROW.style.display='table-row';CELL.innerHTML=Res;}, error: function (xhr) {TrataErrAjax('AJ050', xhr)}, timeout:5000,async:true}); ")
                Jx.AppendLine(" }")
                Controlcontenedor.Controls.Add(fAux_Script(Jx.ToString))
            End If
            ' Must run after every row exists, because it rewrites each row's classes into inline
            ' styles.
            If Mailit Then Preview_TableStyleForMailIt(Tabla)

            Return Rta + Rta2
        Catch ex As Exception
            ' On error the container may already be cleared and may hold the creator line or part
            ' of the table; the function then returns 0.
            cClaseBase.TrataErrorSTATIC(ex, cCom, "CargaHistoricoFases", False)
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Members carry explicit values, and 7 to 9 are left unassigned.
    ''' </summary>
    Enum eModoDeUsarElSelectorDeEmpleados
        SinDefinir = 0
        CampoFormulario = 1
        Delegar = 2
        RolSeleccionable = 3
        RolAreaSeleccionable = 4
        RolGrupoSeleccionable = 5
        AniadirDelegado = 6
        AniadirParticipantes = 10
        AniadirNotificados = 11
    End Enum

    ''' <summary>
    ''' In this file OperativaPlan enables icons and editing controls, Impresion hides the download
    ''' button, and PrimerVistazo caps table width at 1200px. Cliente and PaginaSimple have no
    ''' branch of their own and follow the paths for modes that are neither OperativaPlan nor
    ''' Impresion.
    ''' </summary>
    Enum eModoPresentacionProceso
        OperativaPlan = 0
        Impresion = 1
        PrimerVistazo = 2
        Cliente = 3
        PaginaSimple = 4
    End Enum


    ''' <summary>
    ''' Renders the agenda's participants in the key order of Participantes_OrdenadaXNombre and
    ''' returns the number of participant rows, which is all rows minus the header. It returns 0
    ''' when AGENDA_PARTICIPANTES is hidden, when there is no participant dictionary, or on error.
    ''' Identif is written into the onclick scripts that change, ask or remove participants.
    ''' </summary>
    Public Shared Function CargarListaParticipantes(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByRef Controlcontenedor As Web.UI.Control, ByVal ModoPresentacion As eModoPresentacionProceso, ByVal Mail As Boolean, ByVal Identif As String) As Integer
        Try
            If Not cCom.EsVisible("AGENDA_PARTICIPANTES") Then Return 0
            ' The icon column and the text mode column exclude each other: icons appear only in
            ' interactive OperativaPlan output, and text appears in every other mode or in mail.
            ' Both need AGENDA_PARTICIPANTES_ICONO.
            Dim VisibleImagen As Boolean = cCom.EsVisible("AGENDA_PARTICIPANTES_ICONO") And ModoPresentacion = eModoPresentacionProceso.OperativaPlan And Not Mail
            Dim VisibleModo As Boolean = cCom.EsVisible("AGENDA_PARTICIPANTES_ICONO") And (ModoPresentacion <> eModoPresentacionProceso.OperativaPlan Or Mail)
            Dim VisibleSolicitudRespuesta As Boolean = (ModoPresentacion = eModoPresentacionProceso.OperativaPlan AndAlso cCom.EsVisible("AGENDA_RESPUESTAS") AndAlso cCom.EsVisible("AGENDA_PARTICIPANTES_SOLICITARRESPUESTA")) And Not Mail
            ' AndAlso ensures the interested-participants lookup runs only when the other
            ' conditions hold; the same lookup is repeated for every row below.
            Dim VisibleInteresados As Boolean = (ModoPresentacion = eModoPresentacionProceso.OperativaPlan AndAlso cCom.EsVisible("AGENDA_RESPUESTAS") AndAlso cCom.EsVisible("AGENDA_PARTICIPANTES_MARCAR_INTERESADOS") AndAlso aAgenda.ParticipantesInteresados_En_Respuesta(aAgenda.ParticipanteActual) IsNot Nothing) And Not Mail
            ' Mail output is treated as print output, so it never gets the edit column.
            Dim PresentacionParaImpresion As Boolean = ModoPresentacion = eModoPresentacionProceso.Impresion Or Mail
            Dim PresentacionParaEditar As Boolean = Not PresentacionParaImpresion

            Dim Participantes As Generic.SortedDictionary(Of String, cAgendaTrabajo) = aAgenda.Participantes_OrdenadaXNombre(False)
            Dim Solicitudes As Collection = aAgenda.SolicitudesDeRespuesta(True)
            If Participantes Is Nothing Then Return 0

            Dim Tabla As New Web.UI.WebControls.Table
            Tabla.CellSpacing = 0
            Tabla.CellPadding = 0
            If ModoPresentacion = eModoPresentacionProceso.PrimerVistazo Then
                Tabla.Style("max-width") = "1200px"
            End If
            Tabla.CssClass = " table table-condensed PWTable"

            ' Starts True, so the first participant row gets PWTableRow1, unlike the phase
            ' history.
            Dim Color As Boolean = True

            Dim TRH As New Web.UI.WebControls.TableHeaderRow
            TRH.CssClass = " PWTableHeader "

            ' These header cells must follow the same conditions as the per-row cells for icon or
            ' mode, interest, meeting attendance, response request and edit.
            If VisibleImagen Or VisibleModo Then TRH.Cells.Add(NewHCell(String.Empty, "", " PWTableCellHeader "))
            If VisibleInteresados Then TRH.Cells.Add(NewHCell(String.Empty, "", " PWTableCellHeader "))

            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Nombre"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Actividad"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬F.Ultimo acceso"), "", " PWTableCellHeader "))
            If aAgenda.Tipo = eCatalogAgenda.Reunion Then TRH.Cells.Add(NewHCell(cCom.GetWord("¬Asiste"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Incorporado"), "", " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Fecha incorporación"), "", " PWTableCellHeader "))
            ' Each row below always adds both cells, the request state and the button cell, even
            ' when no button is shown.
            If VisibleSolicitudRespuesta Then
                Dim TD As Web.UI.WebControls.TableCell = NewHCell(cCom.GetWord("¬Solicitud de respuesta"), "", " PWTableCellHeader ")
                TRH.Cells.Add(TD)
                TD.ColumnSpan = 2 'ocupa espacio para dos celdillas
            End If

            If PresentacionParaEditar Then
                TRH.Cells.Add(NewHCell(String.Empty, "", " PWTableCellHeader "))
            End If

            Tabla.Rows.Add(TRH)


            For Each kPart As String In Participantes.Keys
                Dim oApltePart As cAgendaTrabajo = Participantes.Item(kPart)
                Dim TR As New Web.UI.WebControls.TableRow
                ' Participants who have not seen the item get " rowdestacado ";
                ' Preview_TablRowStyleForMailIt looks for that exact text, spaces included, to
                ' bold the row in mail, so the spacing must stay.
                TR.CssClass = IIf(Color, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 ") & IIf(oApltePart.Visto, String.Empty, " rowdestacado ")
                ' The row id is built from the contract id, giving one id per participant.
                TR.ID = "TRParticipante_" & oApltePart.ContratoId
                Color = Not Color

                'icono
                If VisibleImagen Then
                    ' The creator always gets the creator icon, whatever its mode.
                    If oApltePart.ContratoId = aAgenda.Creador.IDContrato Then
                        TR.Cells.Add(NewCell("<img src='" & cAppIco.UrlIcoXNombre("proceso_participantes_creador.gif", cCom) & "' title=" & cUtilCadena.Str2JavascriptParametro(cCom.GetWord("¬Creador"), "'") & ">", "16px", " PWTableCell "))
                    Else
                        ' Participants in ParaTomarInteres mode get a fixed icon. For other modes,
                        ' a user allowed to modify the participant gets a toggle button; otherwise
                        ' a static icon for Entidad or for message is shown.
                        Select Case oApltePart.Modo
                            Case eModoAgenda.ParaTomarInteres
                                TR.Cells.Add(NewCell("<img src='" & cAppIco.UrlIcoXNombre("proceso_participantes_tomadecisiones.gif", cCom) & "' title=" & cUtilCadena.Str2JavascriptParametro(cCom.GetWord("¬Participante"), "'") & ">", "16px", " PWTableCell "))
                            Case Else
                                If aAgenda.PuedoModificarAlParticipante(oApltePart) And cCom.EsVisible("AGENDA_PARTICIPANTES_CAMBIARMENSAJEPARTI") Then
                                    Dim TDX As New Web.UI.WebControls.TableCell
                                    TDX.CssClass = " PWTableCell "
                                    Dim SpanCMParticipante As New Web.UI.HtmlControls.HtmlGenericControl("span")
                                    SpanCMParticipante.Attributes("class") = " PWicono PWicono_app_toolbar  btn btn-default PWButton "
                                    SpanCMParticipante.ID = "ImageButtonModificarParticipante_" & oApltePart.ContratoId
                                    ' The button shows the current mode and offers the other one:
                                    ' Entidad appears as participant with "change to message", and
                                    ' any other mode appears as message with "change to
                                    ' participant". Its click calls CambiarModoParticipante with
                                    ' Identif and the contract id.
                                    If oApltePart.Modo = eModoAgenda.Entidad Then
                                        SpanCMParticipante.Style("background-image") = "url('" & cAppIco.UrlIcoXNombre("proceso_participantes_participante_BT.gif", cCom) & "')"
                                        SpanCMParticipante.Attributes("title") = cCom.GetWord("¬Participante") & ". " & cCom.GetWord("¬Cambiar a mensaje")
                                    Else
                                        SpanCMParticipante.Style("background-image") = "url('" & cAppIco.UrlIcoXNombre("proceso_participantes_mensaje_BT.gif", cCom) & "')"
                                        SpanCMParticipante.Attributes("title") = cCom.GetWord("¬Mensaje") & ". " & cCom.GetWord("¬Cambiar a participante")
                                    End If
                                    SpanCMParticipante.Attributes("onclick") = "javascript:CambiarModoParticipante(this," & cUtilCadena.Str2JavascriptParametro(Identif, "'") & ",'" & oApltePart.ContratoId.ToString & "');"
                                    TDX.Controls.Add(SpanCMParticipante)
                                    TR.Cells.Add(TDX)
                                Else
                                    If oApltePart.Modo = eModoAgenda.Entidad Then
                                        TR.Cells.Add(NewCell("<img src='" & cAppIco.UrlIcoXNombre("proceso_participantes_participante.gif", cCom) & "'title=" & cUtilCadena.Str2JavascriptParametro(cCom.GetWord("¬Participante"), "'") & ">", "16px", " PWTableCell "))
                                    Else
                                        TR.Cells.Add(NewCell("<img src='" & cAppIco.UrlIcoXNombre("proceso_participantes_mensaje.gif", cCom) & "' title=" & cUtilCadena.Str2JavascriptParametro(cCom.GetWord("¬Mensaje"), "'") & ">", "16px", " PWTableCell "))
                                    End If
                                End If
                        End Select
                    End If
                ElseIf VisibleModo Then
                    ' In the text column, Notificar shows "Mensaje", while ParaTomarInteres and
                    ' Entidad show "Participante".
                    If oApltePart.ContratoId = aAgenda.Creador.IDContrato Then
                        TR.Cells.Add(NewCell(cCom.GetWord("¬Creador"), "30px", " PWTableCell "))
                    Else
                        Dim txtmodo As String = String.Empty
                        Select Case oApltePart.Modo
                            Case eModoAgenda.Notificar : txtmodo = "¬Mensaje"
                            Case eModoAgenda.ParaTomarInteres, eModoAgenda.Entidad : txtmodo = "¬Participante"
                        End Select
                        TR.Cells.Add(NewCell(cCom.GetWord(txtmodo), "30px", " PWTableCell "))
                    End If
                End If

                If VisibleInteresados Then
                    Dim TD As Web.UI.WebControls.TableCell = NewCell(String.Empty, "", " PWTableCell ")
                    TR.Cells.Add(TD)
                    ' Marks the row when this contract id is in the set returned for the current
                    ' participant.
                    If aAgenda.ParticipantesInteresados_En_Respuesta(aAgenda.ParticipanteActual).Contains(oApltePart.ContratoId) Then
                        TD.CssClass &= " PWiconoCss interesado "
                        TD.ToolTip = cCom.GetWord("¬Interesado")
                    End If
                End If

                TR.Cells.Add(NewCell(oApltePart.ParticipanteNombreCompleto, "", " PWTableCell "))
                TR.Cells.Add(NewCell(oApltePart.ActividadNb, "", " PWTableCell "))

                Dim TD2 As Web.UI.WebControls.TableCell = Nothing
                ' When no last access is recorded, the current user's own row falls back to the
                ' agenda's FUltAcc; other participants show "Sin fecha de acceso".
                If oApltePart.FUltAcc.IsNothing Then
                    If oApltePart.ContratoId = cCom.MiContratoId Then
                        Dim FechaHora As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(aAgenda.FUltAcc, cCom)
                        TD2 = NewCell(FechaHora.ToString(cCom.FormatoFechaHora), "", " PWTableCell ")
                    Else
                        TD2 = NewCell(cCom.GetWord("¬Sin fecha de acceso"), "", " PWTableCell ")
                    End If
                Else
                    Dim FechaHora As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oApltePart.FUltAcc, cCom)
                    TD2 = NewCell(FechaHora.ToString(cCom.FormatoFechaHora), "", " PWTableCell ")
                End If
                TR.Cells.Add(TD2)


                If aAgenda.Tipo = eCatalogAgenda.Reunion Then
                    Dim aux As String = String.Empty
                    ' 0 shows No, 1 shows Sí, and 2 or any other value leaves the cell empty.
                    Select Case oApltePart.Confirmado
                        Case 0 : aux = cCom.GetWord("¬No")
                        Case 1 : aux = cCom.GetWord("¬Sí")
                        Case 2 : aux = String.Empty
                    End Select
                    TR.Cells.Add(NewCell(aux, "", " PWTableCell "))
                End If

                TR.Cells.Add(NewCell(oApltePart.QuienIncorporaNombreCompleto, "", " PWTableCell "))
                If oApltePart.CuandoIncorpora.IsNothing Then
                    TR.Cells.Add(NewCell(String.Empty, "", " PWTableCell "))
                Else
                    Dim FechaHora As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oApltePart.CuandoIncorpora, cCom)
                    TD2 = NewCell(FechaHora.ToString(cCom.FormatoFechaHora), "", " PWTableCell ")
                    TR.Cells.Add(TD2)
                    ' The raw incorporation date is compared with the date of the current
                    ' participant's OriginalFUlAcc, so a participant added after that last access
                    ' is marked as new.
                    If (oApltePart.CuandoIncorpora.Fecha > aAgenda.ParticipanteActual.OriginalFUlAcc.Fecha) Then
                        TD2.CssClass &= " PWiconoCss  PWNew "
                        TD2.ToolTip = cCom.GetWord("¬Nuevo participante")
                    End If
                End If

                If VisibleSolicitudRespuesta Then
                    'Mostar la solicitar respuesta
                    Dim HayRespuestaSolicitada As Boolean = False
                    Dim MeHaSolicitadoRespuesta As Boolean = False

                    'estado de la solicitud de respuesta
                    Dim TDX As New Web.UI.WebControls.TableCell
                    TDX.CssClass = " PWTableCell "
                    ' Fills HayRespuestaSolicitada and MeHaSolicitadoRespuesta by reference; those
                    ' two flags choose the button below.
                    Dim GrX As Web.UI.Control = CargarEstado_solicitudRespuesta(cCom, Solicitudes, oApltePart.ContratoId, HayRespuestaSolicitada, MeHaSolicitadoRespuesta)
                    TDX.Controls.Add(GrX)
                    TDX.ID = "EstadoSolicitarRespuesta_" & oApltePart.ContratoId
                    TR.Cells.Add(TDX)

                    Dim GrControl As New Web.UI.HtmlControls.HtmlGenericControl("span")
                    GrControl.ID = "ImageButtonSolicitarRespuesta_" & oApltePart.ContratoId
                    GrControl.Attributes("class") = " PWicono PWicono_app_toolbar  btn btn-default PWButton "

                    ' Without Identif the button is still rendered, but it does nothing on click.
                    If cUtilCadena.IsNotNull(Identif) Then
                        GrControl.Attributes("onclick") = "javascript:solicitarRespuesta(" & cUtilCadena.Str2JavascriptParametro(Identif, "'") & ",this);"
                    End If

                    TDX = New Web.UI.WebControls.TableCell
                    TDX.CssClass = " PWTableCell "
                    ' If the current user has asked this participant, the button removes the
                    ' request. On the current user's own row, when someone has asked them, no
                    ' button appears. Otherwise the button asks for a response. The cell is added
                    ' in every case to fill the second spanned column.
                    If HayRespuestaSolicitada Then
                        GrControl.Style("background-image") = "url('" & cAppIco.UrlIcoXNombre("actividad_quitarsolicitudrespuesta.gif", cCom) & "')"
                        GrControl.Attributes("title") = cCom.GetWord("¬Quitar Solic. Respuesta")
                        TDX.Controls.Add(GrControl)
                    ElseIf Not MeHaSolicitadoRespuesta Then
                        GrControl.Style("background-image") = "url('" & cAppIco.UrlIcoXNombre("actividad_solicitarrespuesta.gif", cCom) & "')"
                        GrControl.Attributes("title") = cCom.GetWord("¬Solicitar respuesta")
                        TDX.Controls.Add(GrControl)
                    End If
                    TR.Cells.Add(TDX)
                End If


                If PresentacionParaEditar Then
                    ' Deletion takes two steps: the visible span opens a confirmation through
                    ' ConfirmAnGoXId aimed at the hidden input's id, and that hidden input's
                    ' onclick calls QuitarParticipante with Identif, the contract id and whether
                    ' users are removing themselves.
                    If aAgenda.PuedoEliminarDeLaAgendaAlParticipante(oApltePart) Then
                        Dim GrControl As New Web.UI.HtmlControls.HtmlGenericControl("span")
                        Dim BtnSuprPart As New Web.UI.HtmlControls.HtmlInputButton
                        Dim TitEli As String = cCom.GetWord("¬Eliminar participante")
                        Dim Icon As String = "deleteuser.gif"
                        Dim Clase As String = " PWicono PWicono_app_toolbar  btn btn-default PWButton "
                        Dim Self As Boolean = False
                        ' Removing oneself uses another icon, the dangerous class and a different
                        ' title, and it passes true as the last QuitarParticipante argument.
                        If cCom.MiContratoId.ToString = oApltePart.ContratoId Then
                            Icon = "deleteuserself.gif"
                            Clase &= " dangerous "
                            TitEli = cCom.GetWord("¬Eliminarme como participante")
                            Self = True
                        End If
                        GrControl.Style("background-image") = "url('" & cAppIco.UrlIcoXNombre(Icon, cCom) & "')"
                        GrControl.Attributes("class") = Clase
                        GrControl.Attributes("title") = TitEli
                        BtnSuprPart.ID = "ImageButtonSuprimirParticipante_" & oApltePart.ContratoId
                        BtnSuprPart.Style("display") = "none"

                        Dim preguntaDeConfirmacion As String = cCom.GetWord("¬Se va a eliminar de la actividad el participante") & " " & oApltePart.ParticipanteNombreCompleto.ToString
                        GrControl.Attributes("onclick") = ConfirmAnGoXId(cCom, preguntaDeConfirmacion, Nothing, cApunteGen.eTiposDeAlert.Informacion, BtnSuprPart.ID, Nothing, False)
                        BtnSuprPart.Attributes("onclick") = "javascript:QuitarParticipante(this," & cUtilCadena.Str2JavascriptParametro(Identif, "'") & _
                                                                            ",'" & oApltePart.ContratoId.ToString & "'," & IIf(Self, "true", "false") & ");"

                        Dim TDX As New Web.UI.WebControls.TableCell
                        TDX.CssClass = " PWTableCell "
                        TDX.Controls.Add(GrControl)
                        TDX.Controls.Add(BtnSuprPart)
                        TR.Cells.Add(TDX)
                    Else
                        ' An empty cell keeps the edit column aligned when this participant cannot
                        ' be removed.
                        TR.Cells.Add(NewCell("", "", " PWTableCell "))
                    End If


                End If

                Tabla.Rows.Add(TR)
            Next

            ' The container is cleared only here, so early returns and errors leave its earlier
            ' content in place.
            Controlcontenedor.Controls.Clear()
            Controlcontenedor.Controls.Add(Tabla)
            If Mail Then Preview_TableStyleForMailIt(Tabla)
            ' For example, three participants give four rows with the header, so 3 is returned.
            Return Tabla.Rows.Count - 1
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, cCom, "CargarListaParticipantes", False)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds the request-state block for one participant row. Through the two ByRef flags it
    ''' reports whether the current user asked CParticipante for a response, and whether
    ''' CParticipante is the current user and has been asked. Only requests where the current user
    ''' is the requester or the target are considered.
    ''' </summary>
    Public Shared Function CargarEstado_solicitudRespuesta(ByVal cCom As _Apunte.cComunArea, ByVal SResp As Collection, ByVal CParticipante As String, ByRef LeHeSolicitadoRespuesta As Boolean, ByRef MeHaSolicitadoRespuesta As Boolean) As Web.UI.Control

        ' Reset first so that values left in the caller's variables never carry over.
        LeHeSolicitadoRespuesta = False
        MeHaSolicitadoRespuesta = False

        Dim RTA As New Web.UI.HtmlControls.HtmlGenericControl("div")
        For Each oSR As cAgendaSolicitudRespuesta In SResp
            If oSR.IdPerseguido = cCom.MiContratoId Or oSR.IdSolicitante = cCom.MiContratoId Then
                Dim LeHeSolicitadoEsta As Boolean = False
                Dim MeHaSolicitadoEsta As Boolean = False
                'pÏn el icono del bombillo encendido si la solicitud esta pendiente, 
                'si es el persguido 
                If oSR.IdSolicitante = cCom.MiContratoId And CStr(oSR.IdPerseguido) = CParticipante Then
                    LeHeSolicitadoEsta = True
                    LeHeSolicitadoRespuesta = True
                End If

                ' True only on the current user's own row; every request aimed at them adds a line
                ' naming the requester.
                If oSR.IdPerseguido = cCom.MiContratoId And cCom.MiContratoId = CParticipante Then
                    MeHaSolicitadoEsta = True
                    MeHaSolicitadoRespuesta = True
                End If

                ' Lines about requests received can stack up; the first request the user sent to
                ' this participant adds one line and ends the loop.
                If MeHaSolicitadoEsta Then
                    Dim GrX As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    GrX.Attributes("class") = " PWRespuestaSolicitada "
                    ' The requester's name and the request time are joined with a line break in
                    ' InnerHtml.
                    GrX.InnerHtml = cCom.CadenaNombre_(oSR.SolicitanteNB, oSR.SolicitanteApell) & ". " & cCom.GetWord("¬Ha solicitado respuesta") & "</br>" & oSR.FechaHora.ToString(cCom.FormatoFechaHora)
                    RTA.Controls.Add(GrX)
                ElseIf LeHeSolicitadoEsta Then
                    Dim GrX As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    GrX.Attributes("class") = " PWRespuestaSolicitada "
                    GrX.InnerHtml = cCom.GetWord("¬Respuesta solicitada") & "</br>" & oSR.FechaHora.ToString(cCom.FormatoFechaHora)
                    RTA.Controls.Add(GrX)
                    Exit For
                End If
            End If

        Next
        Return RTA
    End Function


    ''' <summary>
    ''' Renders the agenda's attached files and returns the number of rows after the header. It
    ''' returns 0 when AGENDA_DOCUMENTOS is hidden, when the file collection is Nothing, or on
    ''' error.
    ''' </summary>
    Public Shared Function CargarListaArchivos(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByRef Controlcontenedor As Web.UI.Control, ByVal ModoPresentacion As eModoPresentacionProceso, ByVal Mail As Boolean) As Integer
        Try
            If Not cCom.EsVisible("AGENDA_DOCUMENTOS") Then Return 0
            ' Delete buttons and editable descriptions appear only in OperativaPlan, and the
            ' download button appears everywhere except Impresion. Mail affects only the final
            ' styling here.
            Dim VisibleBtnEliminar As Boolean = ModoPresentacion = eModoPresentacionProceso.OperativaPlan
            Dim VisibleBtnVer As Boolean = ModoPresentacion <> eModoPresentacionProceso.Impresion
            Dim Editable As Boolean = ModoPresentacion = eModoPresentacionProceso.OperativaPlan
            ' Cleared before the collection check, so a Nothing collection leaves the container
            ' empty.
            Controlcontenedor.Controls.Clear()
            Dim Archivos As Collection = aAgenda.Archivos(False)
            If Archivos Is Nothing Then Return 0

            Dim Tabla As New Web.UI.WebControls.Table
            Tabla.CellSpacing = 0
            Tabla.CellSpacing = 0
            If ModoPresentacion = eModoPresentacionProceso.PrimerVistazo Then
                Tabla.Style("max-width") = "1200px"
            Else
                Tabla.Style("width") = "100%"
            End If

            Tabla.CssClass = " table table-condensed PWTable"

            Dim Color As Boolean = True

            Dim TRH As New Web.UI.WebControls.TableHeaderRow
            TRH.CssClass = " PWTableHeader "
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Archivo"), String.Empty, " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Fecha"), String.Empty, " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Tamaño"), String.Empty, " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Insertado por.."), String.Empty, " PWTableCellHeader "))
            TRH.Cells.Add(NewHCell(cCom.GetWord("¬Descripción"), String.Empty, " PWTableCellHeader "))
            ' The two button columns get a fixed width of 50.
            If VisibleBtnVer Then TRH.Cells.Add(NewHCell(String.Empty, 50, " PWTableCellHeader "))
            If VisibleBtnEliminar Then TRH.Cells.Add(NewHCell(String.Empty, 50, " PWTableCellHeader "))
            Tabla.Rows.Add(TRH)

            If Archivos.Count = 0 Then
                Dim xR As New Web.UI.WebControls.TableRow
                Dim xD As New Web.UI.WebControls.TableCell
                ' When the collection is empty, a single centred cell with "No hay documentos"
                ' sits under the header.
                xD.ColumnSpan = 11
                xD.Style("text-align") = "center"
                xD.Text = cCom.GetWord("¬No hay documentos")
                xR.Cells.Add(xD)
                Tabla.Rows.Add(xR)
            End If

            For Each oArchivo As cAgendaArchivo In Archivos

                ' Files flagged by DeleteArchivo_Agenda stay in the collection but are not shown.
                If oArchivo.MarcadoParaBorrar Then Continue For

                ' Description editing is allowed in OperativaPlan for a super administrator, for
                ' the file's uploader, or when the uploader is the agenda's creator. The delete
                ' button uses PuedoborrarElArchivo instead.
                Dim PuedoBorrarFichero As Boolean = Editable And (cCom.SUPERADMINISTRADOR Or oArchivo.IdContrato = cCom.MiContratoId _
                  Or oArchivo.IdContrato = aAgenda.Creador.IDContrato)

                ' Unsaved files have an empty Id, so their key is taken from the hash of their
                ' temporary path with the minus sign removed; for example, a hash of -12345 gives
                ' 12345. IIf evaluates both arguments, so RutaArchivoTemporal must be non-null
                ' even for saved files.
                Dim ApunteId As String = IIf(oArchivo.Id = String.Empty, oArchivo.RutaArchivoTemporal.GetHashCode.ToString.Replace("-", String.Empty), oArchivo.Id)

                Dim TR As New Web.UI.WebControls.TableRow
                TR.CssClass = IIf(Color, " PWTableRow PWTableRow1 ", " PWTableRow PWTableRow2 ")
                TR.ID = "TRArchivo_" & ApunteId
                Color = Not Color
                ' Names and descriptions are HTML-encoded because cell text is written as markup,
                ' as the &nbsp; cells in this file show.
                TR.Cells.Add(NewCell(System.Web.HttpUtility.HtmlEncode(oArchivo.Nombre), "", " PWTableCell "))

                Dim TD As Web.UI.WebControls.TableCell = Nothing
                If oArchivo.Fecha.IsNothing Then
                    TD = NewCell(String.Empty, "", " PWTableCell ")
                Else
                    Dim FechaHora As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oArchivo.Fecha, cCom)
                    ' Only the date part is shown for files.
                    TD = NewCell(FechaHora.ToString(cCom.FormatoFecha), "", " PWTableCell ")
                    If oArchivo.Fecha.Fecha > aAgenda.ParticipanteActual.OriginalFUlAcc.Fecha Then
                        TD.CssClass &= " PWiconoCss  PWNew "
                        TD.ToolTip = cCom.GetWord("¬Nuevo documento")
                    End If
                End If

                TR.Cells.Add(TD)


                Dim TamanoId As String = String.Empty
                Dim Tamano As Double = 0
                Dim U As String = String.Empty
                ' Sizes below 1024 are shown in bytes, below 1048576 in KB, and otherwise in MB,
                ' always with two decimals. For example, 1536 bytes gives 1.5, printed as 1.50 KB,
                ' and 3145728 bytes gives 3.00 MB.
                If oArchivo.Tamano < 1024 Then
                    Tamano = oArchivo.Tamano
                    U = " Bytes"
                ElseIf oArchivo.Tamano < 1048576 Then
                    Tamano = oArchivo.Tamano / 1024
                    U = " KB"
                Else
                    Tamano = oArchivo.Tamano / 1048576
                    U = " MB"
                End If
                ' With CONFIG_CULTURA on, the user's CultureInfo sets the separators, for example
                ' 1,50 with a decimal comma; otherwise the current thread's culture applies.
                If cCom.Habilitado("CONFIG_CULTURA") Then
                    TamanoId = Tamano.ToString("N2", cCom.MiEmpleadoObject.CultureInfo)
                Else
                    TamanoId = Tamano.ToString("N2")
                End If

                TR.Cells.Add(NewCell(TamanoId & U, "", " PWTableCell "))
                TR.Cells.Add(NewCell(oArchivo.QuienIncorporaNombrecompleto, "", " PWTableCell "))

                ' Editable descriptions become a text box whose change event calls
                ' ListaArchivos_changeDesc with the row key.
                If PuedoBorrarFichero Then
                    Dim TXT As Web.UI.WebControls.TableCell = NewCell(String.Empty, String.Empty, " PWTableCell ")
                    Dim TK As New Web.UI.HtmlControls.HtmlInputText
                    TK.ID = "TDVistaProcArch_Desc_" & ApunteId
                    TK.Attributes("onchange") = "javascript:ListaArchivos_changeDesc(this,'" & ApunteId & "');"
                    TK.Style("width") = "100%"
                    TK.Style("height") = "100%"
                    TK.Value = oArchivo.Descripcion
                    TXT.Controls.Add(TK)
                    TR.Cells.Add(TXT)
                Else
                    TR.Cells.Add(NewCell(System.Web.HttpUtility.HtmlEncode(oArchivo.Descripcion), "", " PWTableCell "))
                End If

                If VisibleBtnVer Then

                    Dim Gr As New Web.UI.HtmlControls.HtmlGenericControl("span")
                    Gr.ID = "BTNAbrirArchivo_" & ApunteId
                    Gr.Attributes("title") = cCom.GetWord("¬Descargar")
                    Gr.Attributes("class") = " PWicono PWicono_app_toolbar "
                    Gr.Style("background-image") = cAppIco.CSSUrlIcoXNombre("actividad_archivos_download.gif", cCom)
                    ' Download works through the page elements ButtonDFicheroH and ButtonDFichero,
                    ' which must exist: the file Id goes into the first, and then the second is
                    ' clicked.
                    Gr.Attributes("onclick") = "$('#ButtonDFicheroH').val('" & oArchivo.Id & "'); $('#ButtonDFichero').click();"
                    Dim TDX As New Web.UI.WebControls.TableCell
                    TDX.Attributes("class") = " PWTableCell "
                    TDX.Controls.Add(Gr)
                    TR.Cells.Add(TDX)

                End If

                ' Requires OperativaPlan and the file's own PuedoborrarElArchivo. The click asks
                ' for confirmation and then evaluates ListaArchivos_Remove with WFProceso plus the
                ' agenda id, and the row key.
                If VisibleBtnEliminar AndAlso oArchivo.PuedoborrarElArchivo Then
                    Dim Gr As New Web.UI.HtmlControls.HtmlGenericControl("span")
                    Dim OnclidR As String = String.Empty
                    Dim TDX As New Web.UI.WebControls.TableCell
                    TDX.CssClass = " PWTableCell "
                    Gr.Attributes("class") = " PWicono PWicono_app_toolbar  btn btn-default PWButton "
                    Gr.ID = "BTNEliminarArchivo_" & ApunteId
                    Gr.Attributes("title") = cCom.GetWord("¬Eliminar")
                    Gr.Style("background-image") = cAppIco.CSSUrlIcoXNombre("actividad_archivos_eliminar.gif", cCom)
                    OnclidR = "ListaArchivos_Remove('" & "WFProceso" & aAgenda.IdAgenda & "','" & ApunteId & "');"
                    Dim preguntaDeConfirmacion As String = cCom.GetWord("¬Se va a eliminar de la actividad el documento") & " " & oArchivo.Nombre
                    Gr.Attributes("onclick") = ConfirmAnGoXEval(cCom, preguntaDeConfirmacion, Nothing, cApunteGen.eTiposDeAlert.Informacion, OnclidR, String.Empty, False)
                    TDX.Controls.Add(Gr)
                    TR.Cells.Add(TDX)
                End If

                Tabla.Rows.Add(TR)
            Next

            Controlcontenedor.Controls.Add(Tabla)
            If Mail Then Preview_TableStyleForMailIt(Tabla)
            Return Tabla.Rows.Count - 1
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, cCom, "CargarListaArchivos", False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Removes or flags one file of the agenda; unknown ids are ignored. When
    ''' CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR is on and the process is not new, the stored
    ''' file is deleted at once and dropped from the collection only if Delete returns True.
    ''' Otherwise it is only flagged MarcadoParaBorrar, which hides it from CargarListaArchivos.
    ''' </summary>
    Public Shared Sub DeleteArchivo_Agenda(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByVal IdArchivo As String, ByVal EsNuevoProceso As Boolean)
        Try
            If aAgenda.Archivos(False).Contains(IdArchivo) Then
                If cCom.Habilitado("CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR") And Not EsNuevoProceso Then
                    Dim arch As cAgendaArchivo = CType(aAgenda.Archivos(False)(IdArchivo), cAgendaArchivo)
                    If arch.Delete Then aAgenda.Archivos(False).Remove(IdArchivo)
                Else
                    CType(aAgenda.Archivos(False)(IdArchivo), cAgendaArchivo).MarcadoParaBorrar = True
                End If
            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, cCom, "DeleteArchivo_Agenda", False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one agenda file to the client through cUtilMisc.OpenFile. Files with no Id are sent
    ''' from their temporary path. Stored files are first extracted into the application's TmpFiles
    ''' folder, and nothing is sent when the extraction returns False.
    ''' </summary>
    Public Shared Sub AbrirArchivo_Agenda(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByVal IdArchivo As String, ByVal P As System.Web.UI.Page)
        Try
            If aAgenda.Archivos(False).Contains(IdArchivo) Then

                Dim ArchivoC As cAgendaArchivo = aAgenda.Archivos(False)(IdArchivo)

                If cUtilCadena.IsNull(ArchivoC.Id) Then
                    cUtilMisc.OpenFile(P, ArchivoC.RutaArchivoTemporal, ArchivoC.Nombre)
                Else
                    If cCom.Get_ConfigValue2("CONFIG_FILE_STORAGE") = "UFDOC" Then
                        'GUARDAR UFDOC
                        Dim CarpetaTmp As String = P.Request.PhysicalApplicationPath + IIf(P.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") + "TmpFiles\"
                        ' Only the file-name part of Nombre is kept, and the target is used only
                        ' if its full path still begins with the TmpFiles folder, so names that
                        ' resolve elsewhere are never extracted.
                        Dim PathFichDestino As String = CarpetaTmp & Path.GetFileName(ArchivoC.Nombre)
                        If Path.GetFullPath(PathFichDestino).StartsWith(Path.GetFullPath(CarpetaTmp), StringComparison.OrdinalIgnoreCase) AndAlso ArchivoC.ExtractFichero(PathFichDestino) Then
                            cUtilMisc.OpenFile(P, PathFichDestino, ArchivoC.Nombre)
                        End If
                    Else
                        'LeerGuardarBDGestord
                        Dim PathFichDestino As String = P.Request.PhysicalApplicationPath + IIf(P.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") + "TmpFiles\A" & ArchivoC.Nombre.GetHashCode.ToString
                        If ArchivoC.ExtractFichero(PathFichDestino) Then
                            cUtilMisc.OpenFile(P, PathFichDestino, ArchivoC.Nombre)
                        End If
                    End If


                End If

            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, cCom, "AbrirArchivo_Agenda", False)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the current participant as seen or unseen and, in either case, removes the agenda id
    ''' from the session collection PRIMERVISTAZO_AVISO_NUEVO_SINLEER. Contains and Remove on a VB
    ''' Collection work on keys, so the entries must be keyed by IdAgenda.
    ''' </summary>
    Public Shared Sub MarcarcomoVisto(ByRef aAgenda As _Apunte.cAgenda, ByVal P As System.Web.UI.Page, ByVal Visto As Boolean)
        aAgenda.ParticipanteActual.MarcarcomoVisto(Visto)
        Dim SinLeer As Collection = CType(P.Session("PRIMERVISTAZO_AVISO_NUEVO_SINLEER"), Collection)
        If SinLeer IsNot Nothing Then
            If SinLeer.Contains(aAgenda.IdAgenda) Then SinLeer.Remove(aAgenda.IdAgenda)
        End If

    End Sub

    ''' <summary>
    ''' Adds the date chooser and the empty WFProceso_Horario div that the client-side
    ''' CargarHorarioParticipantes fills for this agenda. The start-up call is registered once per
    ''' page under the control id jsCargarHorarioParticipantes, so calling this twice does not load
    ''' the grid twice.
    ''' </summary>
    Public Shared Sub CargarHorarioParticipantes_(ByVal cCom As _Apunte.cComunArea, ByVal aAgenda As _Apunte.cAgenda, ByVal Controlcontenedor As Web.UI.Control, ByVal Pg As Web.UI.Page, ByVal FechaHorario As cCIBFecha)
        Try
            Dim Grupo As New Web.UI.HtmlControls.HtmlGenericControl("div")

            ' A missing or empty date means today, taken from the database clock and shifted to
            ' the user's time zone. The parameter is ByVal, so the caller's value is unchanged.
            If FechaHorario Is Nothing OrElse FechaHorario.IsNothing Then
                FechaHorario = New cCIBFecha(TimezoneSistema_A_TimeZoneUsuario(New cCIBFecha(cCom.BaseDatos.Now), cCom), "dd/MM/yyyy")
            End If

            Grupo.ID = "WFProceso_GrupoHorario"

            Dim GrEti As New Web.UI.HtmlControls.HtmlGenericControl("span")
            Grupo.Controls.Add(GrEti)
            GrEti.Attributes("class") = " PWTexto "
            GrEti.InnerText = cCom.GetWord("¬Comprobar disponibilidad en otra fecha")

            Dim GrD As New Web.UI.HtmlControls.HtmlGenericControl("span")
            Grupo.Controls.Add(GrD)

            Dim TK As New Web.UI.HtmlControls.HtmlInputText
            GrD.Controls.Add(TK)
            TK.ID = "WFProceso_Horario_Fecha"
            TK.Attributes("class") = " form-control PWTextBox "
            TK.Style("width") = "100px"
            TK.Style("display") = "inline"
            TK.Value = FechaHorario.ToString(cCom.FormatoFecha)
            ' Changing the date reloads the grid; the Volver link calls ActualizarHorario instead.
            TK.Attributes("onchange") = "CargarHorarioParticipantes('" & aAgenda.IdAgenda & "');"
            Grupo.Controls.Add(fAux_Script(Script_Para_ActivarDatepicker(aAgenda.MiCom(), "WFProceso_Horario_Fecha")))

            Dim GrB As New Web.UI.HtmlControls.HtmlGenericControl("span")
            Grupo.Controls.Add(GrB)
            GrB.Attributes("class") = " text-links PWLink "
            GrB.InnerText = cCom.GetWord("¬Volver")
            GrB.Attributes("onclick") = "ActualizarHorario('" & aAgenda.IdAgenda & "');"

            Dim GR As New Web.UI.HtmlControls.HtmlGenericControl("div")
            GR.ID = "WFProceso_Horario"
            Grupo.Controls.Add(GR)

            Controlcontenedor.Controls.Add(Grupo)

            If Pg IsNot Nothing AndAlso Pg.FindControl("jsCargarHorarioParticipantes") Is Nothing Then
                Dim Jx As String = "CargarHorarioParticipantes('" & aAgenda.IdAgenda & "'); "
                Pg.Controls.Add(fAux_Script(Jx, "jsCargarHorarioParticipantes"))
            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, cCom, "CargarHorarioParticipantes", False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the HTML of one day's availability grid: a date header over 24 hour columns, then
    ''' one bar per participant except those who are only notified. Each bar holds a span for the
    ''' agenda's own slot (solic) and one span per busy activity (ocup), placed with percentage
    ''' margins and widths of the 1440-minute day. On error the exception message is returned
    ''' instead of HTML.
    ''' </summary>
    Public Shared Function CargarHorarioParticipantes(ByVal aAgenda As _Apunte.cAgenda, ByVal FechaHorario As cCIBFechaHora) As String

        Dim CM As _Apunte.cComunArea = aAgenda.MiCom


        Try
            Dim ActividadesHorarios As Collection = aAgenda.ActividadParticipantesXFecha(FechaHorario)

            Dim Tb As New Web.UI.HtmlControls.HtmlTable
            Tb.Attributes("class") = " table table-condensed PWTable"
            Dim TR As Web.UI.HtmlControls.HtmlTableRow
            Dim th As Web.UI.HtmlControls.HtmlTableCell

            TR = New Web.UI.HtmlControls.HtmlTableRow
            Tb.Rows.Add(TR)
            TR.Attributes("class") = " PWTableHeader "
            th = New Web.UI.HtmlControls.HtmlTableCell
            TR.Cells.Add(th)
            th.Attributes("class") = " PWTableCellHeader  nombre "

            th = New Web.UI.HtmlControls.HtmlTableCell
            TR.Cells.Add(th)
            th.Attributes("class") = " PWTableCellHeader  fecha "
            ' Spans the 24 hour columns of the row below.
            th.ColSpan = 24
            Dim FechaHorarioUsuario As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(FechaHorario, CM)
            th.InnerText = FechaHorarioUsuario.ToString(CM.FormatoFecha)


            TR = New Web.UI.HtmlControls.HtmlTableRow
            Tb.Rows.Add(TR)
            TR.Attributes("class") = " PWTableHeader "
            th = New Web.UI.HtmlControls.HtmlTableCell
            TR.Cells.Add(th)
            th.Attributes("class") = " PWTableCellHeader  nombre "
            th.InnerText = CM.GetWord("¬Nombre")

            For i As Integer = 0 To 23
                th = New Web.UI.HtmlControls.HtmlTableCell
                TR.Cells.Add(th)
                th.Attributes("class") = " hora "
                ' Hours get two digits: 5 becomes 05, and 14 stays 14.
                th.InnerText = IIf(i <= 9, "0", String.Empty) & i.ToString
            Next


            Dim TD As Web.UI.HtmlControls.HtmlTableCell

            For Each oAgTrab As cAgendaTrabajo In aAgenda.Participantes(False)
                If oAgTrab.Modo = eModoAgenda.Notificar Then Continue For

                TR = New Web.UI.HtmlControls.HtmlTableRow
                Tb.Rows.Add(TR)
                TR.Attributes("class") = " PWTableRow "
                TD = New Web.UI.HtmlControls.HtmlTableCell
                TR.Cells.Add(TD)
                TD.Attributes("class") = " PWTableCell  nombre "
                TD.InnerText = oAgTrab.ParticipanteNombreCompleto
                TD = New Web.UI.HtmlControls.HtmlTableCell
                TR.Cells.Add(TD)
                TD.Attributes("class") = " PWTableCell "
                TD.ColSpan = 24

                ' Participants with no activities that day keep an empty bar, because the row and
                ' its cells are already added.
                If Not ActividadesHorarios.Contains(oAgTrab.ContratoId) Then Continue For
                TD.Style("position") = "relative"
                Dim ActivitiesHoras As ArrayList = ActividadesHorarios.Item(oAgTrab.ContratoId)

                If Not aAgenda.Fecha.IsNothing Then

                    ' The offset of the agenda's start, its date plus its hour and minute, from
                    ' FechaHorario.Truncar.
                    Dim TSDifMin As System.TimeSpan = aAgenda.Fecha.Fecha.AddHours(aAgenda.Hora.Fecha.Hour).AddMinutes(aAgenda.Hora.Fecha.Minute) - FechaHorario.Truncar
                    Dim GrSP As New Web.UI.HtmlControls.HtmlGenericControl("span")
                    TD.Controls.Add(GrSP)
                    GrSP.Attributes("class") = " solic "
                    GrSP.Style("float") = "left"
                    GrSP.Style("position") = "absolute"

                    ' For example, an offset of 630 minutes gives 630 / 1440 * 100 = 43.75 % as
                    ' the left margin. A DuracionEstimada of 90 gives a width of 6.25 %, and the
                    ' right margin is 100 - 50 = 50 %. The formula treats DuracionEstimada as
                    ' minutes.
                    Dim PercentIni As Double = TSDifMin.TotalMinutes / 1440 * 100
                    Dim PercentDur As Double = aAgenda.DuracionEstimada / 1440 * 100
                    Dim PercentFin As Double = 100 - (PercentIni + PercentDur)

                    ' InvariantCulture keeps a dot as the decimal separator in the CSS, whatever
                    ' the server culture.
                    GrSP.Style("margin-left") = PercentIni.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"
                    GrSP.Style("width") = PercentDur.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"
                    GrSP.Style("margin-right") = PercentFin.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"
                End If

                Dim Indice As Integer = 0
                For Each oActividades As cAgenda.cActividadHorario In ActivitiesHoras
                    Dim FHI As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oActividades.FechaHoraInicio, CM)
                    Dim FHF As cCIBFechaHora = TimezoneSistema_A_TimeZoneUsuario(oActividades.FechaHoraFin, CM)

                    ' Overwrites the activity objects' start and end with the user-time values, so
                    ' anything that reads these objects later sees converted times.
                    oActividades.FechaHoraInicio = New cCIBFecha(FHI, "dd/MM/yyyy")
                    oActividades.FechaHoraFin = New cCIBFecha(FHF, "dd/MM/yyyy")

                    Indice += 1
                    Dim GrSO As New Web.UI.HtmlControls.HtmlGenericControl("span")
                    TD.Controls.Add(GrSO)
                    GrSO.Attributes("class") = " ocup "
                    GrSO.Style("float") = "left"
                    GrSO.Style("position") = "absolute"
                    ' Meetings, visits and holidays add a class; other types keep only ocup.
                    Select Case oActividades.Tipo
                        Case eCatalogAgenda.Reunion : GrSO.Attributes("class") &= " meeting "
                        Case eCatalogAgenda.Visita : GrSO.Attributes("class") &= " visit "
                        Case eCatalogAgenda.Vacaciones : GrSO.Attributes("class") &= " holydays "
                    End Select
                    ' Position comes from the activity's own PercentIni and PercentDay, not from
                    ' the converted times above.
                    Dim PercentIni As Double = oActividades.PercentIni
                    Dim PercentDur As Double = oActividades.PercentDay
                    Dim PercentFin As Double = 100 - (PercentIni + PercentDur)

                    GrSO.Style("margin-left") = PercentIni.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"
                    GrSO.Style("width") = PercentDur.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"
                    GrSO.Style("margin-right") = PercentFin.ToString("G", System.Globalization.CultureInfo.InvariantCulture) + "%"

                    ' Holidays show a translated tooltip; other activities show their Agenda text.
                    If oActividades.SonVacaciones Then
                        GrSO.Attributes("title") = CM.GetWord("¬Vacaciones")
                    Else
                        GrSO.Attributes("title") = oActividades.Agenda
                    End If

                Next

            Next

            ' The table is rendered into a StringBuilder so the result can be returned as a
            ' string.
            Dim SB As New System.Text.StringBuilder
            Dim SR As New IO.StringWriter(SB)
            Dim TX As New Web.UI.Html32TextWriter(SR)
            Tb.RenderControl(TX)

            Return SB.ToString

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, CM, "CargarHorarioParticipantes", False)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns preview HTML of the agenda's responses, or empty text when AGENDA_RESPUESTAS is
    ''' hidden. An agenda without an id previews only the unsaved response; otherwise the web
    ''' messages since Fecha_AnteriorAcceso are shown together with it. The unread count returned in
    ''' PendienteLeer is discarded.
    ''' </summary>
    Public Shared Function CargarRespuestas(ByVal AxP As cWFProcesoAux_, ByVal RespuestaSinGuardar As String) As String
        If Not AxP.pb_Com.EsVisible("AGENDA_RESPUESTAS") Then Return String.Empty
        Dim vp As New cVistaPrevia(AxP.pb_Com, False)
        If cUtilCadena.IsNull(AxP.pAgenda.IdAgenda) Then
            vp.GenerarPreviewRespuesta(RespuestaSinGuardar)
        Else
            Dim PendienteLeer As Integer = 0
            vp.GenerarPreviewWebMensajes(AxP.pAgenda.IdAgenda, AxP.Fecha_AnteriorAcceso, RespuestaSinGuardar, PendienteLeer)
        End If
        Return vp.HtmlC.ToString
    End Function

    ''' <summary>
    ''' Returns an HTML list of the activity states offered for this agenda, or empty text when
    ''' there are fewer than two. Pendiente, Finalizada and BorrarMensaje items call
    ''' Actividad_MarcarParaPendiente, Actividad_MarcarParaFinalizar or Actividad_MarcarParaMensaje
    ''' with the agenda id, or with "0" when the agenda has none; other states have no handler.
    ''' </summary>
    Public Shared Function CargarLista_EstadosActividad(ByVal Agenda As _Apunte.cAgenda) As String

        Dim CM As _Apunte.cComunArea = Agenda.MiCom

        Dim Lx As New Text.StringBuilder("<ul>")

        Dim EstadosAct As Dictionary(Of eEstadoActividad, String) = Agenda.ListaDe_EstadosActividad
        Dim EstadoActual As eEstadoActividad = Agenda.EstadoActividad

        If EstadosAct.Count <= 1 Then Return String.Empty

        For Each Est As eEstadoActividad In EstadosAct.Keys

            ' The icon URL is taken from the state through cAgenda.IcoXEstadoActividad and goes
            ' straight into the inline background-image style.
            Dim Imagen As String = _Apunte.cAppIco.CSSUrlIcoXId_html(cAgenda.IcoXEstadoActividad(Est), CM)

            If Est = eEstadoActividad.Pendiente Then
                Lx.AppendLine("<li><a Class='dropdown-item  PWArbolTitulo  PWiconoCss text' href='#' " & " style=""background-image:" & Imagen & "; min-width: 90px;""" & "onclick='javascript:Actividad_MarcarParaPendiente(""" & IIf(cUtilCadena.IsNull(Agenda.IdAgenda), "0", Agenda.IdAgenda) & """,this);'>" & CM.GetWord(EstadosAct(Est)) & "</a></li>")
            ElseIf Est = eEstadoActividad.Finalizada Then
                Lx.AppendLine("<li><a Class='dropdown-item  PWArbolTitulo  PWiconoCss text' " & " style=""background-image:" & Imagen & "; min-width: 90px;""" & "href='#' onclick='javascript:Actividad_MarcarParaFinalizar(""" & IIf(cUtilCadena.IsNull(Agenda.IdAgenda), "0", Agenda.IdAgenda) & """,this);'>" & CM.GetWord(EstadosAct(Est)) & "</a></li>")
            ElseIf Est = eEstadoActividad.BorrarMensaje Then
                Lx.AppendLine("<li><a Class='dropdown-item  PWArbolTitulo  PWiconoCss text' " & " style=""background-image:" & Imagen & "; min-width: 90px;""" & "href='#' onclick='javascript:Actividad_MarcarParaMensaje(""" & IIf(cUtilCadena.IsNull(Agenda.IdAgenda), "0", Agenda.IdAgenda) & """,this);'>" & CM.GetWord(EstadosAct(Est)) & "</a></li>")
            Else
                Lx.AppendLine("<li><a Class='dropdown-item  PWArbolTitulo ' href='#');'>" & CM.GetWord(EstadosAct(Est)) & "</a></li>")
            End If
        Next

        Lx.Append("</ul>")

        Return Lx.ToString

    End Function

    ''' <summary>
    ''' Adds to the menu element a clickable block with the next agenda's description cut at 100
    ''' characters. With AbiertoEnNuevaVentana it opens WFProceso.aspx for that id in a new window.
    ''' Otherwise it asks about unsaved changes (INFO_Tocado) and then clicks a hidden button that
    ''' navigates in place with navigate=1. Exceptions are passed on to the caller.
    ''' </summary>
    Public Shared Sub Agenda_AddSiguienteS(ByVal aCom As _Apunte.cComunArea, ByVal Siguiente As _Apunte.cAgenda, ByVal auxTabMenuButtonSiguiente As Web.UI.HtmlControls.HtmlControl, ByVal AbiertoEnNuevaVentana As Boolean, ByVal Tab As String)
        Try
            If Siguiente Is Nothing Then Exit Sub

            Dim FP As String
            Dim BtnSelect As Web.UI.HtmlControls.HtmlInputButton
            Dim Grx As New Web.UI.HtmlControls.HtmlGenericControl("div")
            Grx.InnerText = cUtilCadena.EfectoTruncar(aCom.GetWord(Siguiente.Descripcion_), 100)
            auxTabMenuButtonSiguiente.Controls.Add(Grx)

            BtnSelect = New Web.UI.HtmlControls.HtmlInputButton
            BtnSelect.ID = "BtnIrASiguiente_" & Siguiente.IdAgenda
            BtnSelect.Style("display") = "none"
            Grx.Style("cursor") = "pointer"

            FP = ""
            If AbiertoEnNuevaVentana Then

                FP = "./WFProceso.aspx?Id=" & Siguiente.IdAgenda
                ' Appended to any existing onclick; a Tab equal to _tab adds an empty third
                ' argument.
                Grx.Attributes("onclick") &= " AbrirVentanaTruncada('" & FP & "','" & "Proceso_" & Siguiente.IdAgenda & "' " & IIf(Tab = "_tab", ",''", String.Empty) & " );"

            Else

                Dim mCN As String = aCom.GetWord("¬Si cierra sin grabar los cambios se perderán")
                FP = "./WFProceso.aspx?Id=" & Siguiente.IdAgenda & "&navigate=1"
                Grx.Attributes("onclick") = ConfirmarCambiosAntesDeEjecutarXId(aCom, "INFO_Tocado", mCN, Nothing, cApunteGen.eTiposDeAlert.Advertencia, BtnSelect.ID, Nothing, True)

                BtnSelect.Attributes("onclick") = "location.href=" & cUtilCadena.Str2JavascriptParametro(FP, "'") & ";"
                auxTabMenuButtonSiguiente.Controls.Add(BtnSelect)

            End If

            ' After either branch, a credential is created for the built URL on the next agenda's
            ' cCom.
            Siguiente.MiCom.CrearCredencial(FP, "")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Prepares a WebControls table for mail: classes are removed and fixed inline styles are set
    ''' on the table, its header rows and its body rows.
    ''' </summary>
    Public Shared Sub Preview_TableStyleForMailIt(ByVal T As Web.UI.WebControls.Table)
        T.CssClass = String.Empty
        T.Style("width") = "100%"
        T.Style("max-width") = "100%"
        T.Style("margin-bottom") = "20px"
        T.Style("padding") = "3px"
        For Each TR As Web.UI.WebControls.TableRow In T.Rows
            ' Header rows get grey header styling; every other row gets body styling.
            If TypeOf TR Is Web.UI.WebControls.TableHeaderRow Then
                Preview_TableHeaderRowStyleForMailIt(CType(TR, Web.UI.WebControls.TableHeaderRow))
            Else
                Preview_TablRowStyleForMailIt(TR)
            End If
        Next
    End Sub


    Public Shared Sub Preview_TablRowStyleForMailIt(ByVal TR As Web.UI.WebControls.TableRow)
        ' Must run before the class is cleared, because the bold style depends on the rowdestacado
        ' class set by CargarListaParticipantes.
        If TR.CssClass.Contains(" rowdestacado ") Then
            TR.Style("color") = "#000"
            TR.Style("font-weight") = "bold"
        End If
        TR.CssClass = String.Empty
        TR.Attributes.Remove("class")
        TR.Style("background-color") = "#fff"
        For Each TD As Web.UI.WebControls.TableCell In TR.Cells
            Preview_THCellStyleForMailIt(TD)
        Next
    End Sub

    Public Shared Sub Preview_TableHeaderRowStyleForMailIt(ByVal THR As Web.UI.WebControls.TableHeaderRow)
        THR.CssClass = String.Empty
        THR.Attributes.Remove("class")
        THR.Style("background-color") = "#fff"
        ' The loop casts each cell to TableHeaderCell, so every cell in a header row must be of
        ' that type or the cast fails.
        For Each TH As Web.UI.WebControls.TableHeaderCell In THR.Cells
            Preview_TableHeaderCellStyleForMailIt(TH)
        Next
    End Sub

    Public Shared Sub Preview_TableHeaderCellStyleForMailIt(ByVal THcell As Web.UI.WebControls.TableHeaderCell)
        THcell.Style("text-align") = "center"
        THcell.Style("background-color") = "#f5f5f5"
        THcell.Style("color") = "#333"
        THcell.Style("border") = "1px solid #ddd"
        THcell.Style("font-weight") = "bold"
        THcell.Style("padding") = "3px"
        THcell.Style("width") = "auto"
        THcell.CssClass = String.Empty
    End Sub

    ''' <summary>
    ''' Despite its name, this styles body cells; header cells use
    ''' Preview_TableHeaderCellStyleForMailIt.
    ''' </summary>
    Public Shared Sub Preview_THCellStyleForMailIt(ByVal TC As Web.UI.WebControls.TableCell)
        TC.Style("line-height") = "1.5"
        TC.Style("vertical-align") = "top"
        TC.Style("border") = "1px solid #ddd"
        TC.Style("padding") = "3px"
        TC.Style("width") = "auto"
        TC.CssClass = String.Empty
    End Sub

    ''' <summary>
    ''' Overload for HtmlTable: it sets the same table styles, and every row, header or not, goes
    ''' through the HtmlTableRow overload below.
    ''' </summary>
    Public Shared Sub Preview_TableStyleForMailIt(ByVal T As Web.UI.HtmlControls.HtmlTable)
        T.Attributes.Remove("class")
        T.Style("width") = "100%"
        T.Style("max-width") = "100%"
        T.Style("margin-bottom") = "20px"
        T.Style("padding") = "3px"
        For Each TR As Web.UI.HtmlControls.HtmlTableRow In T.Rows
            Preview_TablRowStyleForMailIt(TR)
        Next
    End Sub


    Public Shared Sub Preview_TablRowStyleForMailIt(ByVal TR As Web.UI.HtmlControls.HtmlTableRow)
        TR.Attributes.Remove("class")
        TR.Style("background-color") = "#fff"
        For Each TD As Web.UI.HtmlControls.HtmlTableCell In TR.Cells
            If TR.TagName = "th" Then
                Preview_THCellStyleForMailIt(TD)
            Else
                Preview_THCellStyleForMailIt(TD)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Header-cell styling for HtmlTableCell: centred bold text on a grey background, with the
    ''' class attribute removed.
    ''' </summary>
    Public Shared Sub Preview_TableHeaderCellStyleForMailIt(ByVal THcell As Web.UI.HtmlControls.HtmlTableCell)
        THcell.Style("text-align") = "center"
        THcell.Style("background-color") = "#f5f5f5"
        THcell.Style("color") = "#333"
        THcell.Style("border") = "1px solid #ddd"
        THcell.Style("font-weight") = "bold"
        THcell.Style("padding") = "3px"
        THcell.Attributes.Remove("class")
    End Sub

    ''' <summary>
    ''' Body-cell styling for HtmlTableCell: top alignment, 1.5 line height, a light border and
    ''' padding, with the class attribute removed.
    ''' </summary>
    Public Shared Sub Preview_THCellStyleForMailIt(ByVal TC As Web.UI.HtmlControls.HtmlTableCell)
        TC.Style("line-height") = "1.5"
        TC.Style("vertical-align") = "top"
        TC.Style("border") = "1px solid #ddd"
        TC.Style("padding") = "3px"
        TC.Attributes.Remove("class")
    End Sub

End Class
