' Drives the running web program over HTTP to check the agenda's activity actions, the rules on
' who may do them, and the activity lists and the Kanban and agenda boards of a form. Tests create
' their data through NuevaActividad, NuevoProceso or direct inserts, then open the activity with
' Abrir, whose session key identif most later ajax calls on that activity carry. Ajax and PostBack
' send requests under the test's cookie session, and Lista turns an ajax answer into strings. Each
' result is checked in the answer and in the stored rows, which Bd and Participacion read through
' one shared common area started on first use. Two tests drive a browser through Navegador
' instead.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' The agenda: the actions on an activity open in WFProceso.aspx (ajxtool's methods on the
''' cWFProcesoAux_ the page keeps in the session under its hidden field identif), and the lists and
''' boards of activities (WFListaActividades.aspx, the Kanban and agenda view fields of a form).
''' Each test makes its own activities through the mobile API (crearAgenda14) and reads what was
''' stored through the program's own database access.
''' </summary>
Public Class AgendaTests

    ''' <summary>
    ''' The day every activity made by NuevaActividad is set on, sent as the integer fecha of
    ''' crearAgenda14; tests that call the page's own methods spell the same day as text.
    ''' </summary>
    Private Const FECHA As Integer = 20270301

#Region "J24 Activity actions"

    ''' <summary>
    ''' The default session's user is contract 1, which is why its participation rows are read with
    ''' contract 1 throughout.
    ''' </summary>
    <Fact>
    Public Sub J24_the_mark_and_the_state_of_an_open_activity_are_stored()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 marca y estado", 1, 45)
        Dim identif As String = Abrir(s, id)

        ' The answer's first element is empty on success, and the fourth is the button's new
        ' label, which now offers to remove the mark.
        Dim r As String() = Lista(Ajax(s, "agendaMarca", New With {identif}))
        Assert.Equal("", r(0))
        Assert.Equal("Quitar marca de seguimiento", r(3))
        Assert.Equal(1, Participacion(id, 1, "marca"))

        ' est 1 finishes the activity and stores the given duration in minutes: "01:30" is 1 × 60
        ' + 30 = 90.
        r = Lista(Ajax(s, "CambiarEstadoXActividad", New With {.IdAgenda = id.ToString, .DurEstValue = "01:30", .est = 1}))
        Assert.Equal("Finalizada", r(1))
        Assert.Equal(90, Participacion(id, 1, "minutos"))

        ' From the lists (no open activity): the mark by activity id.
        Assert.True(CBool(Ajax(s, "agendaMarcaCampoForm", New With {.idagenda = id.ToString, .marca = False})))
        ' agendaMarcaCampoForm works from the activity id alone, so it needs no state in the
        ' session, and marca False clears the mark the open page set.
        Assert.Equal(0, Participacion(id, 1, "marca"))
    End Sub

    <Fact>
    Public Sub J24_participants_are_found_added_changed_asked_and_removed()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 participantes", 2, 60)
        Dim identif As String = Abrir(s, id)
        ' Reused for both searches so the answer before and after adding can be compared; the
        ' accented query is expected to find the participant.
        Dim buscar = New With {.query = "martín", .Mode = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}

        ' The second element of the answer is itself JSON text: an array of objects with value,
        ' active and exist, deserialized here into dictionaries.
        Dim hallados As Object() = CType(New JavaScriptSerializer().DeserializeObject(Lista(Ajax(s, "autocompletePartUiSearchList", buscar))(1)), Object())
        Dim luis As Dictionary(Of String, Object) = hallados.Cast(Of Dictionary(Of String, Object)).Single(Function(e) CStr(e("value")) = "3")
        ' exist tells whether the contract already takes part; contract 3 does not yet.
        Assert.Equal(False, luis("exist"))

        ' An empty answer means the participant was added; the Mode sent is stored as modo, and
        ' idcontratoincorpora records who added him, here contract 1.
        Assert.Equal("", Ajax(s, "autocompletePartUiSelected", New With {.value = "3", .Mode = "1", .Name = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}))
        Assert.Equal(1, Participacion(id, 3, "modo"))
        Assert.Equal(1, Participacion(id, 3, "idcontratoincorpora"))
        Assert.Contains("""value"":""3"",""active"":true,""exist"":true", Lista(Ajax(s, "autocompletePartUiSearchList", buscar))(1))

        ' Switches the participant's mode: 1 becomes 0, and the third element is the label for the
        ' next switch.
        Dim r As String() = Lista(Ajax(s, "agendaCambiarModoParticipante", New With {identif, .c = "3"}))
        Assert.Equal("Participante. Cambiar a mensaje", r(2))
        Assert.Equal(0, Participacion(id, 3, "modo"))

        ' The request is stored with the session's user as requester and contract 3 as the one
        ' asked.
        r = Lista(Ajax(s, "agendaSoliciturRespuesta", New With {identif, .c = "3"}))
        Assert.Equal("Quitar Solic. Respuesta", r(2))
        Assert.Equal(1L, Bd("SELECT COUNT(*) FROM agenda_solicitudrespuesta WHERE idagenda = @p0 AND idsolicitante = 1 AND idperseguido = 3", id))

        ' The heading counts the creator and Luis; the fourth element is the list's markup, which
        ' also shows the pending request.
        r = Lista(Ajax(s, "ReloadParticipante", New With {identif}))
        Assert.Equal("Participantes (2)", r(2))
        Assert.Contains("Luis Martín Pérez", r(3))
        Assert.Contains("Respuesta solicitada", r(3))

        ' Removing a participant also deletes every answer request on the activity.
        Assert.Equal("", Ajax(s, "agendaQuitarParticipante", New With {identif, .c = "3"}))
        Assert.Equal(0L, Bd("SELECT COUNT(*) FROM agenda_trabajo WHERE idagenda = @p0 AND idcontrato = 3", id))
        Assert.Equal(0L, Bd("SELECT COUNT(*) FROM agenda_solicitudrespuesta WHERE idagenda = @p0", id))
    End Sub

    ' The page hands the timetable the activity's hour as the user sees it, and the other
    ' activities' bars stand at their hours in the user's zone (Europe/Madrid).
    <Fact>
    Public Sub J24_the_timetable_shows_what_else_keeps_the_participants_busy_that_day_in_the_user_s_zone()
        Dim s As CookieContainer = Sesion()
        ' A random suffix makes the bar's title unique, so the regex below finds this run's
        ' activity and no earlier one.
        Dim otra As String = "J24 ocupado " & Guid.NewGuid.ToString("N").Substring(0, 6)
        ' The hora argument carries the hour times 100 (1000 is checked as hour 10 below); this
        ' activity of contract 1 overlaps the day of the one opened.
        NuevaActividad(s, otra, 1, 60, 1000)
        Dim id As Integer = NuevaActividad(s, "J24 horario", 2, 30, 1200)
        Dim html As String = Nothing
        Abrir(s, id, html)
        ' Turns a wall-clock hour on the test machine into the user's zone; on a machine that runs
        ' in that zone it returns the same hour.
        Dim Usuario = Function(aHora As Integer) TimeZoneInfo.ConvertTime(New Date(2027, 3, 1, aHora, 0, 0), TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById("Europe/Madrid"))
        Assert.Contains("id=""WFProceso_Hora"" type=""hidden"" value=""" & Usuario(12).ToString("HH:mm") & """", html)

        Dim tabla As String = CStr(Ajax(s, "CargarHorarioParticipantes", New With {.IdAgenda = id.ToString, .strFechaHorario = "01/03/2027", .strFechaAgenda = "01/03/2027", .strHoraMinuto = "12:00", .StrDurHoraMinuto = "00:30"}))
        Assert.Contains("Administrador del Sistema", tabla)
        ' The bar's left margin is its start as a share of the 1440 minutes of a day and its width
        ' the 60 minutes of its duration: a start at 10:00 gives 600 / 1440 × 100 ≈ 41.67% and a
        ' width of ≈ 4.17%, both printed with the invariant culture.
        Assert.Contains("margin-left:" & (Usuario(10).TimeOfDay.TotalMinutes / 1440 * 100).ToString("G", System.Globalization.CultureInfo.InvariantCulture) & "%;width:" & (60 / 1440 * 100).ToString("G", System.Globalization.CultureInfo.InvariantCulture) & "%;", Regex.Match(tabla, "<span[^>]*title=""" & otra & """[^>]*>").Value)
    End Sub

    <Fact>
    Public Sub J24_an_answer_is_stored_and_listed()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 respuesta", 1, 30)
        Dim identif As String = Abrir(s, id)

        ' With t set and c clear the answer is a one-element array holding an empty string, and
        ' the text is stored under the answering contract.
        Assert.Equal({""}, Lista(Ajax(s, "agendaRespuestaResponder", New With {identif, .t = True, .c = False, .r = "Revisado el presupuesto"})))
        Assert.Equal("Revisado el presupuesto", Bd("SELECT texto FROM agenda_respuesta WHERE idagenda = @p0 AND idcontrato = 1", id))
        Assert.Contains("Revisado el presupuesto", CStr(Ajax(s, "CargarRespuestasAsinc", New With {.IdVsesion = identif, .RNS = ""})))
    End Sub

    <Fact>
    Public Sub J24_the_answers_and_the_requests_for_one_show_their_times_in_the_user_s_zone()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 horas de las respuestas", 1, 30)
        Dim identif As String = Abrir(s, id)
        ' A request and an answer stored at the same instant must show the same time, because both
        ' go through the same conversion to the user's zone.
        Bd("INSERT INTO agenda_solicitudrespuesta (idagenda, idsolicitante, idperseguido, fechahora, observaciones) VALUES (@p0, 1, 3, TIMESTAMP '2027-03-01 12:00', '')", id)
        Bd("INSERT INTO agenda_respuesta (idagenda, idcontrato, fechahora, texto) VALUES (@p0, 1, TIMESTAMP '2027-03-01 12:00', 'A la vez')", id)
        ' Collects every day-and-time in the answers' markup; exactly the two rows inserted above
        ' must appear.
        Dim horas As String() = Regex.Matches(CStr(Ajax(s, "CargarRespuestasAsinc", New With {.IdVsesion = identif, .RNS = ""})), "\d\d/\d\d/\d{4} \d\d:\d\d").Cast(Of Match).Select(Function(m) m.Value).ToArray
        Assert.Equal(2, horas.Length)
        Assert.Equal(horas(0), horas(1))
    End Sub

    <Fact>
    Public Sub J24_client_and_project_chosen_change_the_open_activity()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 cliente y proyecto", 1, 30)
        Dim identif As String = Abrir(s, id)

        ' The creator gets the client's projects to choose from.
        Dim opciones As String = CStr(Ajax(s, "DropDownListCliente_Changed", New With {.IdCliente = "1", .IdAgenda = id.ToString}))
        ' Only the projects of the chosen client are offered, so a project that client lacks is
        ' absent.
        Assert.Contains("<option value='1'>[1] Reforma de oficinas</option>", opciones)
        Assert.DoesNotContain("Catálogo online", opciones)
        ' The project choice is kept for the activity: reloading the same client's list marks
        ' project 2 as selected.
        Ajax(s, "DropDownListProyecto_Changed", New With {.IdProyecto = "2", .IdAgenda = id.ToString})
        Assert.Contains("<option value='2' selected>", CStr(Ajax(s, "DropDownListCliente_Changed", New With {.IdCliente = "1", .IdAgenda = id.ToString})))

        ' The quick search over the projects available to the user, and the one picked.
        Dim hallados As String = CStr(Ajax(s, "autocompleteUiProyectList", New With {.buscar = "mirador", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}))
        Assert.Contains("""value"":""4""", hallados)
        Assert.DoesNotContain("""value"":""1""", hallados)
        ' The second element is the chosen project's id and the third its label, client name and
        ' project name joined by a dash.
        Dim r As String() = Lista(Ajax(s, "autocompleteProyecto_Select", New With {.proy = "4", .IdValue = "", .IdVsesion = identif}))
        Assert.Equal("4", r(1))
        Assert.Equal("Hotel Mirador - Renovación de la web", r(2))
        ' Choosing project 4 also set its client, so that client's list shows 4 selected.
        Assert.Contains("<option value='4' selected>", CStr(Ajax(s, "DropDownListCliente_Changed", New With {.IdCliente = "3", .IdAgenda = id.ToString})))
    End Sub

    <Fact>
    Public Sub J24_a_delegate_is_found_and_given_the_control_of_a_process()
        Dim s As CookieContainer = Sesion()
        ' A process activity, since delegates are offered only on the process page this test
        ' opens.
        Dim id As Integer = NuevoProceso(s)
        Dim identif As String = Abrir(s, id)
        Dim buscar = New With {.query = "ana", .Mode = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}
        Assert.Contains("""value"":""2"",""active"":true,""exist"":false", Lista(Ajax(s, "autocompleteDelegUiSearchList", buscar))(1))

        ' Mode A gives control; the answer's second element is "ok" when stored.
        Assert.Equal("ok", Lista(Ajax(s, "autocompleteDelegUiSelected", New With {.value = "2", .Mode = "A", .Name = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}))(1))
        ' Giving control sets delegado in the process control row and also makes the delegate a
        ' participant.
        Assert.Equal(1, CInt(Bd("SELECT delegado FROM wf_proceso_control WHERE idagenda = @p0 AND idcontrato = 2", id)))
        Assert.Equal(1L, Bd("SELECT COUNT(*) FROM agenda_trabajo WHERE idagenda = @p0 AND idcontrato = 2", id))
        Assert.Contains("""value"":""2"",""active"":true,""exist"":true", Lista(Ajax(s, "autocompleteDelegUiSearchList", buscar))(1))
    End Sub

    <Fact>
    Public Sub J24_closing_the_activity_ends_its_state_in_the_session()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 cerrar", 1, 30)
        Dim identif As String = Abrir(s, id)

        ' nw True with tk False answers no message and a script that only closes the window.
        Dim r As String() = Lista(Ajax(s, "agendaClose", New With {identif, .nw = True, .tk = False}))
        Assert.Null(r(0))
        Assert.Equal(" window.close();", r(1))
        ' The same identif now finds no state in the session, so the method answers "end session"
        ' and stores nothing.
        Assert.Equal("end session", Lista(Ajax(s, "agendaMarca", New With {identif}))(0))
        Assert.Equal(0, Participacion(id, 1, "marca"))
    End Sub

    ' In headless Chromium, as a person uses the page: its controls reach their ajax methods and
    ' the page shows each change.
    <Fact>
    Public Sub J24_on_the_process_page_a_person_adds_changes_and_removes_a_participant_marks_answers_and_handles_documents()
        Using N As New Navegador()
            Dim id As Integer = NuevaActividad(N.Cookies, "J24 en el navegador", 1, 30)
            N.Abrir("/WFProceso.aspx?Id=" & id)
            ' Reads an element's text through jQuery in the page, so the checks see what the page
            ' shows after each ajax answer.
            Dim Texto = Function(aId As String) CStr(N.Script("return $('#" & aId & "').text();"))
            Dim Clic = Sub(aCss As String) N.Driver.FindElement(OpenQA.Selenium.By.CssSelector(aCss)).Click()

            N.Driver.FindElement(OpenQA.Selenium.By.Id("WFProceso_BuscarParticipante")).SendKeys("Martín")
            ' Esperar polls its condition and returns whether it became true in time; here it
            ' waits for the suggestion menu to appear.
            Assert.True(N.Esperar(Function() CBool(N.Script("return $('.ui-menu-item:visible').length > 0;"))))
            Clic(".ui-menu-item")
            Assert.True(N.Esperar(Function() Texto("WFProceso_Participantes_Contenido").Contains("Luis Martín Pérez")))
            ' The mode is read before the click so the wait checks for a change, whatever the
            ' starting value.
            Dim Modo As Integer = Participacion(id, 3, "modo")
            Clic("#ImageButtonModificarParticipante_3")
            Assert.True(N.Esperar(Function() Participacion(id, 3, "modo") <> Modo))
            Clic("#TRParticipante_3 span[title='Eliminar participante']")
            ' Removal asks for confirmation through a browser alert, which must be accepted before
            ' the request is sent.
            N.Driver.SwitchTo().Alert().Accept()
            Assert.True(N.Esperar(Function() Not Texto("WFProceso_Participantes_Contenido").Contains("Luis")))

            Clic("#WFProceso_Marca")
            Assert.True(N.Esperar(Function() Participacion(id, 1, "marca") = 1))
            N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Finalizada")).Click()
            Assert.True(N.Esperar(Function() Texto("WFProceso_Estado") = "Finalizada"))
            N.Driver.FindElement(OpenQA.Selenium.By.Id("WFProceso_TxtRespuesta")).SendKeys("Respuesta J24 del navegador")
            Clic("#WFProceso_BtnResponder")
            Assert.True(N.Esperar(Function() Texto("WFProceso_Respuestas_Contenido").Contains("Respuesta J24 del navegador")))

            Dim Ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "j24-navegador.txt")
            IO.File.WriteAllText(Ruta, "J24")
            ' Sending the path to the file input chooses the file, as a person picking it would.
            N.Driver.FindElement(OpenQA.Selenium.By.Id("WFProceso_Archivos")).SendKeys(Ruta)
            Clic("#WFProceso_Subir")
            Assert.True(N.Esperar(Function() Texto("WFProceso_Documentos_Contenido").Contains("j24-navegador.txt")))
            Clic("#WFProceso_Documentos_Contenido span[id^='BTNEliminarArchivo_']")
            N.Driver.SwitchTo().Alert().Accept()
            Assert.True(N.Esperar(Function() Not Texto("WFProceso_Documentos_Contenido").Contains("j24-navegador.txt")))
            ' idorigen is compared as text, the same way the preview test stores it.
            Assert.Equal(0, CInt(Bd("SELECT COUNT(*) FROM agenda_archivo WHERE idorigen = @p0", id.ToString)))

            ' A client chosen: the project the list shows selected (its only one) is the activity's, as the next activity shows.
            N.Script("$('#WFProceso_Cliente').val('3').change();")
            ' $.active counts jQuery requests still running; waiting for zero lets the client
            ' change finish storing before the next activity is created.
            Assert.True(N.Esperar(Function() CBool(N.Script("return $.active == 0 && $('#WFProceso_ProyectoLista').val() == '4';"))))
            ' The session key is built as WFProceso followed by the id, the form Abrir checks, so
            ' the open page's state can be named without reading the page.
            Ajax(N.Cookies, "NuevaActividadSiguiente", New With {.aIdentif = "WFProceso" & id, .nw = False, .aFecha = "01/03/2027", .aHora = "10:00", .aDur = "00:30", .aTpAg = "1", .aTpPr = "", .aAsunto = "J24 siguiente", .CopyP = False})
            ' The next activity copies the client and project of this one, read as one text:
            ' client 3 and project 4 give "3 4".
            Assert.Equal("3 4", CStr(Bd("SELECT idcliente || ' ' || idproyecto FROM agenda WHERE idagendaanterior = @p0", id)))
            ' Only errors from undefined names or calls to non-functions fail the test; other
            ' browser log entries are allowed.
            Assert.Empty(N.Errores().Where(Function(e) e.Contains("is not defined") OrElse e.Contains("is not a function")))
        End Using
    End Sub

#End Region

#Region "J24 Rules"

    <Fact>
    Public Sub Rule_who_may_change_or_remove_a_participant()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "Regla participantes", 2, 30)
        Dim identif As String = Abrir(s, id)
        ' Both are added by the creator, so the creator is recorded as the one who added them.
        Anadir(s, identif, 2)
        Anadir(s, identif, 3)

        ' Ana was added by the administrator, who created the activity: Luis is not hers to change.
        Dim ana As CookieContainer = Sesion("agarcia", "agarcia")
        Abrir(ana, id)
        ' The text every refused action answers with.
        Const REHUSADO As String = "El recurso al que intenta acceder no se encuentra o está deshabilitado"
        ' Ana may not change Luis, whom the creator added, nor remove him, nor remove the creator;
        ' no row changes.
        Assert.Equal(REHUSADO, Lista(Ajax(ana, "agendaCambiarModoParticipante", New With {identif, .c = "3"}))(0))
        Assert.Equal(REHUSADO, Ajax(ana, "agendaQuitarParticipante", New With {identif, .c = "3"}))
        Assert.Equal(REHUSADO, Ajax(ana, "agendaQuitarParticipante", New With {identif, .c = "1"}))
        Assert.Equal(0, Participacion(id, 3, "modo"))
        Assert.Equal(3L, Bd("SELECT COUNT(*) FROM agenda_trabajo WHERE idagenda = @p0", id))

        ' Her own part she may change and leave; the creator can't be removed, not even by himself.
        Assert.Null(Lista(Ajax(ana, "agendaCambiarModoParticipante", New With {identif, .c = "2"}))(0))
        Assert.Equal(1, Participacion(id, 2, "modo"))
        Assert.Equal("", Ajax(ana, "agendaQuitarParticipante", New With {identif, .c = "2"}))
        ' Even the creator's own session is refused when removing the creator.
        Assert.Equal(REHUSADO, Ajax(s, "agendaQuitarParticipante", New With {identif, .c = "1"}))
        Assert.Equal(2L, Bd("SELECT COUNT(*) FROM agenda_trabajo WHERE idagenda = @p0", id))
        Assert.Equal(0L, Bd("SELECT COUNT(*) FROM agenda_trabajo WHERE idagenda = @p0 AND idcontrato = 2", id))
    End Sub

    <Fact>
    Public Sub Rule_finishing_takes_the_time_given_else_the_expected_one_and_informative_is_a_mode()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "Regla estados", 1, 45)
        Abrir(s, id)
        ' An empty duration makes finishing fall back to the activity's expected time.
        Dim Estado = Function(e As Integer) Lista(Ajax(s, "CambiarEstadoXActividad", New With {.IdAgenda = id.ToString, .DurEstValue = "", .est = e}))

        Assert.Equal("Finalizada", Estado(1)(1))
        ' The 45 minutes given at creation.
        Assert.Equal(45, Participacion(id, 1, "minutos"))
        Assert.Equal("Informativa", Estado(2)(1))
        Assert.Equal(2, Participacion(id, 1, "modo"))
        ' Back to pending clears both the mode and the minutes.
        Assert.Equal("Pendiente", Estado(0)(1))
        Assert.Equal(0, Participacion(id, 1, "modo"))
        Assert.Equal(0, Participacion(id, 1, "minutos"))

        ' A cancelled activity keeps its state.
        Dim anulada As Integer = NuevaActividad(s, "Regla anulada", 1, 45)
        ' Cancelled directly in the database, since the test only needs the flag set.
        Bd("UPDATE agenda SET anulada = 1 WHERE idagenda = @p0", anulada)
        Abrir(s, anulada)
        ' A cancelled activity answers no new state and keeps its minutes at zero, even with a
        ' duration given.
        Assert.Null(Lista(Ajax(s, "CambiarEstadoXActividad", New With {.IdAgenda = anulada.ToString, .DurEstValue = "01:00", .est = 1}))(1))
        Assert.Equal(0, Participacion(anulada, 1, "minutos"))
    End Sub

    <Fact>
    Public Sub Rule_only_employees_in_force_are_offered_as_participants()
        Dim s As CookieContainer = Sesion()
        Dim identif As String = Abrir(s, NuevaActividad(s, "Regla activos", 2, 30))
        ' Marta Ruiz's contract ended.
        Assert.Equal("[]", Lista(Ajax(s, "autocompletePartUiSearchList", New With {.query = "ruiz", .Mode = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}))(1))
    End Sub

    <Fact>
    Public Sub Rule_asking_for_an_answer_again_withdraws_the_request()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "Regla solicitud", 2, 30)
        Dim identif As String = Abrir(s, id)
        Anadir(s, identif, 3)

        Ajax(s, "agendaSoliciturRespuesta", New With {identif, .c = "3"})
        ' A second request for the same participant withdraws the first, deletes it and returns
        ' the label that asks again.
        Dim r As String() = Lista(Ajax(s, "agendaSoliciturRespuesta", New With {identif, .c = "3"}))
        Assert.Equal("Solicitar respuesta", r(2))
        Assert.Equal(0L, Bd("SELECT COUNT(*) FROM agenda_solicitudrespuesta WHERE idagenda = @p0", id))
    End Sub

    <Fact>
    Public Sub Rule_an_answer_to_the_requesters_is_new_to_them_only_settles_their_requests_and_may_finish()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "Regla respuesta", 2, 40)
        Dim identif As String = Abrir(s, id)
        Anadir(s, identif, 2)
        Anadir(s, identif, 3)
        ' Only contract 3 is asked; Ana is a participant but no requester.
        Ajax(s, "agendaSoliciturRespuesta", New With {identif, .c = "3"})
        ' Opening the activity as Ana marks it seen for her, which is what the check after the
        ' answer must find unchanged.
        Abrir(Sesion("agarcia", "agarcia"), id)
        Assert.Equal(1, Participacion(id, 2, "visto"))

        Dim luis As CookieContainer = Sesion("lmartin", "lmartin")
        Abrir(luis, id)
        ' Luis answers with c set; the answer is a one-element array holding an empty string.
        Assert.Equal({""}, Lista(Ajax(luis, "agendaRespuestaResponder", New With {identif, .t = False, .c = True, .r = "Hecho"})))
        Assert.Equal(0L, Bd("SELECT COUNT(*) FROM agenda_solicitudrespuesta WHERE idagenda = @p0", id))
        ' The creator, who asked, sees the activity as new again, while Ana, who did not ask,
        ' keeps it seen.
        Assert.Equal(0, Participacion(id, 1, "visto"))
        Assert.Equal(1, Participacion(id, 2, "visto"))
        ' The answer with c set also finishes Luis's part with the 40 expected minutes, the
        ' fallback shown by the finishing rule.
        Assert.Equal(40, Participacion(id, 3, "minutos"))
    End Sub

    <Fact>
    Public Sub Rule_a_participant_added_to_a_stored_activity_is_stored_and_makes_it_new_to_the_others()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "Regla incorporar", 2, 30)
        Dim identif As String = Abrir(s, id)
        Anadir(s, identif, 2)
        Assert.Equal(0, Participacion(id, 2, "visto"))
        ' Ana sees it (from her lists: the activity's preview).
        Assert.True(CBool(Ajax(Sesion("agarcia", "agarcia"), "agendaVistoCampoForm", New With {.idagenda = id.ToString})))
        Assert.Equal(1, Participacion(id, 2, "visto"))

        ' Adding a third participant makes the activity new to both non-creators, while the
        ' creator, who added him, keeps it seen.
        Anadir(s, identif, 3)
        Assert.Equal(0, Participacion(id, 2, "visto"))
        Assert.Equal(0, Participacion(id, 3, "visto"))
        Assert.Equal(1, Participacion(id, 1, "visto"))
        ' A contract that does not exist is refused with "No existe" and nothing is added.
        Assert.Equal("No existe", Ajax(s, "autocompletePartUiSelected", New With {.value = "999999", .Mode = "0", .Name = "", .nbForm = "", .IdValue = "", .IdVsesion = identif, .nbcampo = ""}))
    End Sub

    <Fact>
    Public Sub J24_closing_an_activity_goes_to_the_home_page_or_for_a_token_to_WFAbandon_which_ends_the_session()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevaActividad(s, "J24 abandono", 1, 30)
        Dim identif As String = Abrir(s, id)
        ' Without a new window or token, closing sends the page to the activity list.
        Assert.Equal(" location.href='./WFListaActividades.aspx?IdRep=1'", Lista(Ajax(s, "agendaClose", New With {identif, .nw = False, .tk = False}))(1))
        ' Reopened because the close above ended the activity's state in the session.
        Abrir(s, id)
        ' With a token, closing also goes to WFAbandon, whose visit ends the whole session.
        Assert.Equal(" window.close(); location.href='./WFAbandon.aspx';", Lista(Ajax(s, "agendaClose", New With {identif, .nw = True, .tk = True}))(1))
        Assert.Contains("<div id=""WFAbandon_Mensaje"" class="" PWTextError "">La sesión ha finalizado</div>", HttpUtility.HtmlDecode([Get]("/WFAbandon.aspx", s)))
        ' After that any ajax method answers "end session", not only those on the closed activity.
        Assert.Equal("end session", Lista(Ajax(s, "primerVistazoSelecionar", New With {.ag = "1", .modo = 0, .busqueda = 0, .URLOrigen = ""}))(0))
    End Sub

#End Region

#Region "J25 Lists and boards"

    <Fact>
    Public Sub J25_the_list_shows_the_users_activities_sorted_by_a_column_and_exports_them_to_Excel()
        Dim s As CookieContainer = Sesion()
        Dim nueva As Integer = NuevaActividad(s, "J25 lista", 1, 30)
        Const RUTA As String = "/WFListaActividades.aspx?IdRep=1"
        Dim html As String = [Get](RUTA, s)
        ' The heading's count is the number of the user's rows in the list's view.
        Assert.Contains("Lista de actividades (" & Bd("SELECT COUNT(*) FROM vw_tarea_trabajo_corta WHERE idcontrato = 1").ToString & ")", html)

        ' Posting the order field and its button once sorts by Id ascending; posting the same
        ' column again sorts it descending, with the newest activity first.
        html = PostBack(RUTA, html, s, {"HdOrdenListaActividades", "Id"}, {"BtnOrdenListaActividades", ""})
        Dim ids As List(Of Integer) = FilasDeLaLista(html)
        Assert.Equal(ids.OrderBy(Function(i) i), ids)
        html = PostBack(RUTA, html, s, {"HdOrdenListaActividades", "Id"}, {"BtnOrdenListaActividades", ""})
        ids = FilasDeLaLista(html)
        Assert.Equal(nueva, ids(0))
        Assert.Equal(ids.OrderByDescending(Function(i) i), ids)

        ' The export answers a whole HTML document rather than the page, in the same row order.
        Dim excel As String = PostBack(RUTA, html, s, {"BtnExportarExcel", "Exportar a Excel"})
        Assert.StartsWith("<html><head><meta http-equiv='Content-Type'", excel)
        ' Only the rows shown are compared, as the page shows one page of rows while the export
        ' may hold more.
        Assert.Equal(ids, FilasDeLaLista(excel).Take(ids.Count))
        Assert.Contains("J25 lista", excel)
        Assert.DoesNotContain("<img", excel)
    End Sub

    <Fact>
    Public Sub J25_the_preview_of_an_activity_shows_its_participants_documents_and_phases_without_edit_controls()
        Dim s As CookieContainer = Sesion()
        Dim id As Integer = NuevoProceso(s)
        Anadir(s, Abrir(s, id), 2)
        ' The document is inserted directly, with the activity id as text and its content turned
        ' to bytes by convert_to.
        Bd("INSERT INTO agenda_archivo (tipoorigen, idorigen, nombre, tamano, idcontrato, contenido) VALUES (0, @p0, 'orden_del_dia.txt', 5, 1, convert_to('orden', 'UTF8'))", id.ToString)
        ' Decoded first so accented names and the file name match as plain text.
        Dim html As String = HttpUtility.HtmlDecode([Get]("/WFProcesoPrint.aspx?id=" & id & "&preview=1", s))
        Assert.Contains("[" & id & "] J24 proceso", html)
        Assert.Matches("(?s)<div id=""WFProcesoPrint_Participantes"">.*Administrador del Sistema.*Ana García López", html)
        Assert.Matches("(?s)<div id=""WFProcesoPrint_Documentos"">.*orden_del_dia.txt", html)
        Assert.Matches("(?s)<div id=""WFProcesoPrint_Fases"">.*Solicitud", html)
        ' The program's script, written into every page, is not the page's controls.
        Assert.DoesNotContain("onclick", Regex.Replace(html, "(?s)<script.*?</script>", ""))
        Assert.DoesNotContain("window.print();", html)
        ' print=1 adds the call that opens the print dialog; preview=1 does not.
        Assert.Contains("window.print();", [Get]("/WFProcesoPrint.aspx?id=" & id & "&print=1", s))
    End Sub

    <Fact>
    Public Sub J25_the_list_goes_by_pages()
        ' lmartin's rows are those of contract 3, the contract the counts below read.
        Dim s As CookieContainer = Sesion("lmartin", "lmartin")
        Dim n As Integer = CInt(Bd("SELECT COUNT(*) FROM vw_tarea_trabajo_corta WHERE idcontrato = 3"))
        ' Tops the list up to at least 21 rows so there is a second page: with n = 5 it adds 16;
        ' with n above 20 it adds none.
        For i As Integer = n To 20
            NuevaActividad(s, "J25 página " & i, 3, 15, 800 + i)
        Next
        n = CInt(Bd("SELECT COUNT(*) FROM vw_tarea_trabajo_corta WHERE idcontrato = 3"))
        Const RUTA As String = "/WFListaActividades.aspx?IdRep=1"
        Dim html As String = [Get](RUTA, s)
        Dim pagina1 As List(Of Integer) = FilasDeLaLista(html)
        Assert.Equal(20, pagina1.Count)
        ' Rounds up to whole pages of 20: n = 21 gives 2, n = 40 gives 2, n = 41 gives 3.
        Dim paginas As Integer = (n + 19) \ 20
        Assert.Contains("Página 1/" & paginas, HttpUtility.HtmlDecode(html))

        ' A postback raised by the link whose control name ends in the page number, as the
        ' browser's __doPostBack would send.
        html = PostBack(RUTA, html, s, {"__EVENTTARGET", "CONTROLDEPAGINACION_LISTAACTIVIDADES_LINKBUTTON_PAGINACION_ESPECIFICA2"}, {"__EVENTARGUMENT", ""})
        Dim pagina2 As List(Of Integer) = FilasDeLaLista(html)
        Assert.Contains("Página 2/" & paginas, HttpUtility.HtmlDecode(html))
        ' The second page holds the rest up to 20: with n = 21 it holds 1 row.
        Assert.Equal(Math.Min(20, n - 20), pagina2.Count)
        Assert.Empty(pagina1.Intersect(pagina2))

        ' "See all" drops the pages.
        html = PostBack(RUTA, html, s, {"__EVENTTARGET", "CONTROLDEPAGINACION_LISTAACTIVIDADES_LINKBUTTON_PAGINACION_SWITCHCONTROLDEPAGINACION_LISTAACTIVIDADES_LINKBUTTON_PAGINACION_SWITCH0"}, {"__EVENTARGUMENT", ""})
        Assert.Equal(n, FilasDeLaLista(html).Count)
    End Sub

    <Fact>
    Public Sub J25_a_card_moved_on_the_Kanban_board_changes_its_lane()
        Dim s As CookieContainer = Sesion()
        ' RETURNING id gives the new row's key, which Bd returns as the query's first value.
        Dim tablero As Integer = CInt(Bd("INSERT INTO ej_tablero (nombre, idproyecto) VALUES ('J25 tablero', 1) RETURNING id"))
        Dim tarea As Integer = CInt(Bd("INSERT INTO ej_tarea (idtablero, titulo, estado) VALUES (@p0, 'J25 tarea', 'Pendiente') RETURNING id", tablero))
        Dim ruta As String = "/WFFormulario.aspx?form=ej_tablero.tablero&id=" & tablero
        Dim html As String = [Get](ruta, s)
        ' The board's control key is read from the move button's name, since every field and lane
        ' id of the board is built from it.
        Dim kb As String = Regex.Match(html, "name=""CAMPOFORM_BTMOVER_(KB_\w+)""").Groups(1).Value
        For Each carril As String In {"Pendiente", "Encurso", "Hecha"}
            Assert.Contains(kb & ".addLane(new KanbanLane('" & kb & "_LN_" & carril & "'", html)
        Next
        Assert.Contains("title: 'J25 tarea'", html)
        Assert.Contains("id: '" & kb & "_LN_Pendiente_CRD_" & tarea & "'", html)

        ' The board the move answers shows the card in its new lane.
        Assert.Contains("id: '" & kb & "_LN_Hecha_CRD_" & tarea & "'", PostBack(ruta, html, s, {"CAMPOFORM_KANBAN_HIDDENIDSEL_" & kb, tarea.ToString}, {"CAMPOFORM_KANBAN_HIDDENIDGROUPSEL_" & kb, "Hecha"}, {"CAMPOFORM_BTMOVER_" & kb, ""}))
        Assert.Equal("Hecha", Bd("SELECT estado FROM ej_tarea WHERE id = @p0", tarea))
        ' A fresh load draws it there too, so the move was stored, not only drawn.
        Assert.Contains("id: '" & kb & "_LN_Hecha_CRD_" & tarea & "'", [Get](ruta, s))
    End Sub

    ' In headless Chromium: the board draws its lanes and cards, and a card dragged to another lane
    ' stays there after the move's postback and when the page is opened again.
    <Fact>
    Public Sub J25_in_the_browser_the_Kanban_board_draws_its_lanes_and_a_dragged_card_stays_in_its_new_lane()
        Dim tablero As Integer = CInt(Bd("INSERT INTO ej_tablero (nombre, idproyecto) VALUES ('J25 navegador', 1) RETURNING id"))
        Dim tarea As Integer = CInt(Bd("INSERT INTO ej_tarea (idtablero, titulo, estado) VALUES (@p0, 'J25 arrastrada', 'Pendiente') RETURNING id", tablero))
        Using N As New Navegador()
            N.Abrir("/WFFormulario.aspx?form=ej_tablero.tablero&id=" & tablero)
            ' Finds the lane whose cards include the test's card and returns that lane's title.
            Dim Carril = Function() CStr(N.Script("return $('.kanban-card:contains(""J25 arrastrada"")').closest('.kanban-lane').find('.kanban-lane-title').text();"))
            ' The lane titles are drawn in this order, with a lane for cards not yet assigned
            ' first.
            Assert.Equal("No Asignado|Pendiente|En curso|Hecha", CStr(N.Script("return $('.kanban-lane-title').map(function () { return $(this).text(); }).get().join('|');")))
            Assert.Equal("Pendiente", Carril())
            Dim Tarjeta = N.Driver.FindElement(OpenQA.Selenium.By.XPath("//div[contains(@class,'kanban-card')][contains(.,'J25 arrastrada')]"))
            Dim Hecha = N.Driver.FindElement(OpenQA.Selenium.By.XPath("//div[@class='kanban-lane'][contains(.,'Hecha')]"))
            ' A drag made of separate pointer steps, so the board's own drag handling runs and
            ' posts the move.
            Call New OpenQA.Selenium.Interactions.Actions(N.Driver).ClickAndHold(Tarjeta).MoveToElement(Hecha).Release().Perform()
            ' The stored state is awaited first, then the redrawn page.
            Assert.True(N.Esperar(Function() CStr(Bd("SELECT estado FROM ej_tarea WHERE id = @p0", tarea)) = "Hecha"))
            Assert.True(N.Esperar(Function() Carril() = "Hecha"))
            N.Abrir("/WFFormulario.aspx?form=ej_tablero.tablero&id=" & tablero)
            Assert.Equal("Hecha", Carril())
        End Using
    End Sub

    <Fact>
    Public Sub J25_the_agenda_view_shows_the_users_activities_of_the_project_with_their_marks()
        Dim s As CookieContainer = Sesion()
        Dim tablero As Integer = CInt(Bd("INSERT INTO ej_tablero (nombre, idproyecto) VALUES ('J25 agenda', 2) RETURNING id"))
        ' The extra arguments set the hour and the project: this activity and Ana's are on the
        ' board's project 2, the other one on project 1.
        Dim marcada As Integer = NuevaActividad(s, "J25 marcada", 1, 30, 900, 2)
        Dim otra As Integer = NuevaActividad(s, "J25 otro proyecto", 1, 30, 900, 1)
        Dim ajena As Integer = NuevaActividad(Sesion("agarcia", "agarcia"), "J25 de Ana", 1, 30, 900, 2)
        Assert.True(CBool(Ajax(s, "agendaMarcaCampoForm", New With {.idagenda = marcada.ToString, .marca = True})))

        Dim html As String = [Get]("/WFFormulario.aspx?form=ej_tablero.tablero&id=" & tablero, s)
        ' Each row's click handler names the field and the activity id, with its quotes encoded as
        ' &#39; in the markup.
        Dim filas As List(Of Integer) = Regex.Matches(html, "CampoFormOnClickAsincrono\(&#39;actividades&#39;,&#39;(\d+)&#39;").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).ToList
        Assert.Contains(marcada, filas)
        Assert.DoesNotContain(otra, filas)
        Assert.DoesNotContain(ajena, filas)
        ' The field shows every row the view holds for the user and the project, no more and no
        ' fewer.
        Assert.Equal(CInt(Bd("SELECT COUNT(*) FROM vw_agenda_vista WHERE xcontrato = 1 AND idproyecto = 2")), filas.Count)
        ' On a marked row the button to unmark is shown and the button to mark is hidden.
        Assert.Matches("id=""CAMPOFORM_BTDESMARCA\w+_" & marcada & """[^>]*display:inline", html)
        Assert.Matches("id=""CAMPOFORM_BTMARCA\w+_" & marcada & """[^>]*display:none", html)
        Assert.Contains("alt=""Visita""", html)
    End Sub

#End Region

#Region "Auxiliares"

    ''' <summary>
    ''' A new activity of the session's user (created through the mobile API), on FECHA.
    ''' </summary>
    Private Shared Function NuevaActividad(ByVal aSesion As CookieContainer, ByVal aAsunto As String, ByVal aTipo As Integer, ByVal aMinutos As Integer, Optional ByVal aHora As Integer = 900, Optional ByVal aProyecto As Integer = 0) As Integer
        ' The id is read from the result field of the service's JSON answer; when it is absent the
        ' group's value is empty and CInt throws, failing the test at once.
        Dim r As String = Post("/Service.asmx/crearAgenda14", New JavaScriptSerializer().Serialize(New With {.token = "", .fecha = FECHA, .hora = aHora, .duracionEstimada = aMinutos.ToString, .proyecto = aProyecto, .asunto = aAsunto, .lugar = "", .descripcion = "", .tipo = aTipo, .origen = 0}), True, aSesion)
        Return CInt(Regex.Match(r, """resultado"":""(\d+)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' A new process activity (kind of process 1) that follows a new activity of the session's
    ''' user: the next activity its page creates (NuevaActividadSiguiente).
    ''' </summary>
    Private Shared Function NuevoProceso(ByVal aSesion As CookieContainer) As Integer
        ' The new activity's identif is what NuevaActividadSiguiente needs to know which activity
        ' comes before.
        Dim identif As String = Abrir(aSesion, NuevaActividad(aSesion, "J24 antes del proceso", 1, 30))
        Dim r As String() = Lista(Ajax(aSesion, "NuevaActividadSiguiente", New With {.aIdentif = identif, .nw = False, .aFecha = "01/03/2027", .aHora = "10:00", .aDur = "00:30", .aTpAg = "5", .aTpPr = "1", .aAsunto = "J24 proceso", .CopyP = False}))
        ' The new activity's id is read from the address in the answer's second element.
        Return CInt(Regex.Match(r(1), "Id=(\d+)").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Opens the activity's page as the lists do (primerVistazoSelecionar issues its address); the
    ''' key of its state in the session (hidden field identif), and the page in html.
    ''' </summary>
    Private Shared Function Abrir(ByVal aSesion As CookieContainer, ByVal aId As Integer, Optional ByRef html As String = Nothing) As String
        ' The second element of the answer is a script that sets location.href to the page's
        ' relative address, which is then loaded with the same session.
        Dim ir As String = Lista(Ajax(aSesion, "primerVistazoSelecionar", New With {.ag = aId.ToString, .modo = 0, .busqueda = 0, .URLOrigen = ""}))(1)
        html = [Get]("/" & Regex.Match(ir, "location\.href='\./([^']*)'").Groups(1).Value, aSesion)
        Dim identif As String = Regex.Match(html, "name=""identif"" id=""identif"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        ' Fails at once if the page did not open, as the key must be WFProceso followed by the
        ' activity id.
        Assert.Equal("WFProceso" & aId, identif)
        Return identif
    End Function

    ''' <summary>
    ''' Adds a contract as participant with mode 0 and asserts the empty answer that means success.
    ''' </summary>
    Private Shared Sub Anadir(ByVal aSesion As CookieContainer, ByVal aIdentif As String, ByVal aContrato As Integer)
        Assert.Equal("", Ajax(aSesion, "autocompletePartUiSelected", New With {.value = aContrato.ToString, .Mode = "0", .Name = "", .nbForm = "", .IdValue = "", .IdVsesion = aIdentif, .nbcampo = ""}))
    End Sub

    ''' <summary>
    ''' Calls a method of ajxtool.asmx with the session; its answer (d).
    ''' </summary>
    Private Shared Function Ajax(ByVal aSesion As CookieContainer, ByVal aMetodo As String, ByVal aDatos As Object) As Object
        Dim js As New JavaScriptSerializer()
        Dim r As String = Post("/ajxtool.asmx/" & aMetodo, js.Serialize(aDatos), True, aSesion)
        ' Script services wrap their JSON answer in a "d" member; any other answer, such as an
        ' error page, throws with the method name and the raw text.
        Dim d As Dictionary(Of String, Object) = TryCast(js.DeserializeObject(r), Dictionary(Of String, Object))
        If d Is Nothing OrElse Not d.ContainsKey("d") Then Throw New InvalidOperationException(aMetodo & ": " & r)
        Return d("d")
    End Function

    Private Shared Function Lista(ByVal aRespuesta As Object) As String()
        ' Keeps Nothing elements as Nothing, so tests can tell an absent message from an empty
        ' one.
        Return CType(aRespuesta, Object()).Select(Function(o) If(o Is Nothing, Nothing, CStr(o))).ToArray
    End Function

    ''' <summary>
    ''' Posts the page back as the browser does: its hidden fields, with aCampos (name, value)
    ''' set or added.
    ''' </summary>
    Private Shared Function PostBack(ByVal aRuta As String, ByVal aHtml As String, ByVal aSesion As CookieContainer, ByVal ParamArray aCampos As String()()) As String
        ' Keyed by field name: a repeated hidden name keeps its last value, and a given field
        ' replaces the page's.
        Dim campos As New Dictionary(Of String, String)
        ' Only hidden inputs are sent from the page; any other field the postback needs must come
        ' in aCampos.
        For Each m As Match In Regex.Matches(aHtml, "<input[^>]*type=""hidden""[^>]*>")
            Dim nombre As Match = Regex.Match(m.Value, "name=""([^""]*)""")
            If Not nombre.Success Then Continue For
            Dim valor As Match = Regex.Match(m.Value, "value=""([^""]*)""")
            ' Names and values are decoded from the markup before being encoded again for the form
            ' body.
            campos(HttpUtility.HtmlDecode(nombre.Groups(1).Value)) = If(valor.Success, HttpUtility.HtmlDecode(valor.Groups(1).Value), "")
        Next
        For Each c As String() In aCampos
            campos(c(0)) = c(1)
        Next
        ' Sent form-encoded rather than as JSON, as the browser posts a page.
        Return Post(aRuta, String.Join("&", campos.Select(Function(c) HttpUtility.UrlEncode(c.Key) & "=" & HttpUtility.UrlEncode(c.Value))), False, aSesion)
    End Function

    ''' <summary>
    ''' The ids of the rows of the list, in order: a row whose click opens another activity is left out.
    ''' </summary>
    Private Shared Function FilasDeLaLista(ByVal aHtml As String) As List(Of Integer)
        ' Each row id must be followed, before the row ends, by either the end of the row or an
        ' opening call for that same id; a row whose first opening call names another activity
        ' matches neither and is skipped.
        Return Regex.Matches(aHtml, "<tr[^>]*id=""TRListaActiv(\d+)""(?:(?!</tr>|primerVistazoSelecionar).)*(?:primerVistazoSelecionar\(&#39;\1&#39;|</tr>)", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).ToList
    End Function

    ''' <summary>
    ''' A column of AGENDA_TRABAJO for one participant of one activity.
    ''' </summary>
    Private Shared Function Participacion(ByVal aIdAgenda As Integer, ByVal aContrato As Integer, ByVal aColumna As String) As Integer
        ' The column name is written into the query text, while the ids go as @p0 and @p1.
        Return CInt(Bd("SELECT " & aColumna & " FROM agenda_trabajo WHERE idagenda = @p0 AND idcontrato = @p1", aIdAgenda, aContrato))
    End Function

    ''' <summary>
    ''' Started by the first Bd call and reused by every later query in the test run.
    ''' </summary>
    Private Shared pCom As _Apunte.cComunArea

    ''' <summary>
    ''' The first value of a query, through the program's database access (a common area started
    ''' from the tests' settings, Entorno.Ajustes).
    ''' </summary>
    Private Shared Function Bd(ByVal aSQL As String, ByVal ParamArray aValores As Object()) As Object
        If pCom Is Nothing Then
            Dim mensaje As String = String.Empty
            ' Started from the tests' settings, not from the web program's configuration file.
            pCom = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        End If
        ' The connection is closed after every query, even a failing one, while the common area
        ' stays for the next call.
        Try
            Return pCom.BaseDatos.Escalar(aSQL, aValores)
        Finally
            pCom.BaseDatos.Cerrar()
        End Try
    End Function

#End Region

End Class
