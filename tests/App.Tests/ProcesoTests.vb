' These tests drive the workflow end to end through the program's own entry points. Each one
' creates fresh data the way a user would: a next activity of sample activity 7, a record saved on
' the form page, or a new process catalogue. It then calls the WSagenda and ajxtool methods or
' posts the pages back, and checks the result by reading the database directly with pEscalar.
' Sign-in tokens are cached per user in a shared dictionary, so each account signs in once per
' run. pPostBack rebuilds a page's form from its HTML so that the server gets the hidden state it
' expects, and pSubir builds the multipart bodies for the upload methods.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' The workflow: moving a process on (WSagenda, the process page WFProceso.aspx and its ajax
''' methods), the files of forms and activities, and the editing of a process's diagram. Each test
''' that moves a process creates its own activity through the program (ajxtool
''' NuevaActividadSiguiente from the sample activity 7, which it only reads): the sample process
''' "Solicitud de compra" (1: Solicitud -> 2: Aprobación, where Ana takes the control -> 3:
''' Cerrada; branches 1 Enviar a aprobación, 2 Aprobar, 3 Devolver with an answer) or "Nota de
''' gastos" (4: Borrador, with the form agenda.gasto -> 5: Revisión -> 6: Pagada; branches 4 and 5).
''' </summary>
Public Class ProcesoTests

#Region " J17 Workflow "

    <Fact>
    Public Sub J17_a_process_moves_on_through_a_branch_and_the_phase_s_responsible_takes_the_control()
        ' A new activity of process 1 starts in phase 1, with the control held by the
        ' administrator who created it.
        Dim ag As String = pNuevaActividad(Sesion(), 1)
        Dim tk As String = pToken("admin")

        ' Only phase 1's branch is offered; pBifurcaciones has already turned valuearr into an
        ' array, so Single fails if there is more than one branch.
        Dim visibles As Object() = pBifurcaciones(tk, ag)("valuearr")
        Assert.Equal("Enviar a aprobación", CStr(visibles.Single()("texto")))

        ' Branch 1 asks for no answer, so aRespuesta goes out empty; the answer carries the new
        ' phase's id and name.
        Dim r = pWS("WSProceso_AvanzarProceso", "{""aControlInfo"":""" & tk & """,""aIdAgenda"":""" & ag & """,""aIdBifurcacion"":""1"",""aRespuesta"":""""}")
        Assert.Equal("2", r("IdFaseActual"))
        Assert.Equal("Aprobación", r("NbFaseActual"))
        ' DELEGADO = 0 picks the holder of the control rather than a delegate; contract 2 is phase
        ' 2's responsible.
        Assert.Equal("2", pEscalar("SELECT IDCONTRATO FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0 AND DELEGADO = 0", CInt(ag)))
        ' The closed history row of phase 1 keeps the id of the branch that was taken.
        Assert.Equal("1", pEscalar("SELECT IDCATALOGRESPUESTA FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 AND IDCATALOGFASE = 1", CInt(ag)))
        ' The administrator no longer holds it.
        Assert.Equal("(Ws) El usuario no tiene el control del proceso", pBifurcaciones(tk, ag)("mensajeerror"))
    End Sub

    <Fact>
    Public Sub J17_a_branch_that_asks_for_an_answer_needs_one_and_keeps_it()
        ' The helper result is the new activity's id as text, and the queries below convert it
        ' with CInt.
        Dim ag As String = pNuevaActividad(Sesion(), 1)
        ' The result is ignored; this only brings the process to phase 2, where the control passes
        ' to the second sample user.
        pAvanzar(pToken("admin"), ag, "1")
        ' The token of the user who now holds the control, so that the branches of phase 2 are
        ' offered to them.
        Dim tk As String = pToken("agarcia")
        ' The order of the texts matters: Assert.Equal compares the arrays element by element.
        Assert.Equal({"Aprobar", "Devolver"}, CType(pBifurcaciones(tk, ag)("valuearr"), Object()).Select(Function(b) CStr(b("texto"))).ToArray())

        ' Branch 3 requires an answer, so an empty one is refused before anything moves.
        Assert.Equal("Falta la respuesta", pAvanzar(tk, ag, "3")("MensajeError"))
        ' The refusal leaves the open history row on phase 2.
        Assert.Equal("2", pFaseActual(ag))

        ' Devolver with an answer sends the process back to phase 1.
        Assert.Equal("1", pAvanzar(tk, ag, "3", "Falta el presupuesto")("IdFaseActual"))
        ' The answer is stored on the history row of the branch that was taken.
        Assert.Equal("Falta el presupuesto", pEscalar("SELECT RESPUESTA FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 AND IDCATALOGRESPUESTA = 3", CInt(ag)))
    End Sub

    <Fact>
    Public Sub J17_a_final_phase_ends_the_process_and_nothing_moves_it_after()
        ' A new activity of process 1, moved to phase 2 on the next line so the second user can
        ' close it.
        Dim ag As String = pNuevaActividad(Sesion(), 1)
        pAvanzar(pToken("admin"), ag, "1")
        Dim tk As String = pToken("agarcia")
        ' Branch 2 leads to phase 3, which is final.
        Assert.Equal("3", pAvanzar(tk, ag, "2")("IdFaseActual"))
        ' Ending the process sets the activity's end time, so the column is no longer read back as
        ' "".
        Assert.NotEqual("", pEscalar("SELECT FECHAHORAFINAL FROM AGENDA WHERE IDAGENDA = @p0", CInt(ag)))
        ' All control rows of the activity are removed when the process ends.
        Assert.Equal("0", pEscalar("SELECT COUNT(*) FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0", CInt(ag)))

        ' Once the process has ended, any branch is refused with this exact text, even one that
        ' carries an answer.
        Assert.Equal("proceso finalizado", pAvanzar(tk, ag, "3", "otra vez")("MensajeError"))
        ' Only part of the text is checked here, since this answer may carry more around the
        ' message.
        Assert.Contains("proceso finalizado", CStr(pBifurcaciones(tk, ag)("mensajeerror")))
    End Sub

    <Fact>
    Public Sub J17_a_branch_of_another_phase_is_refused_and_the_process_stays()
        ' The activity is in phase 1, and branch 2 belongs to phase 2.
        Dim ag As String = pNuevaActividad(Sesion(), 1)
        ' The refusal quotes a number in brackets.
        Assert.Equal("La bifurcación no existe en la fase actual (2)", pAvanzar(pToken("admin"), ag, "2")("MensajeError"))
        ' The phase did not move.
        Assert.Equal("1", pFaseActual(ag))
    End Sub

    ' The session's way (an empty aControlInfo) stays behind the licence check (J2): it answers
    ' nothing and moves nothing; the token of a sign-in passes.
    <Fact>
    Public Sub J17_without_a_token_the_licence_check_refuses_and_the_process_stays()
        ' The cookies of the signed-in session are used both to create the activity and for the
        ' calls without a token.
        Dim cookies As CookieContainer = Sesion()
        ' The session that creates the activity is the same one whose cookies go with the
        ' token-less calls.
        Dim ag As String = pNuevaActividad(cookies, 1)
        ' aControlInfo is empty, so the call rests only on the session cookie.
        Dim r = pWS("WSProceso_AvanzarProceso", "{""aControlInfo"":"""",""aIdAgenda"":""" & ag & """,""aIdBifurcacion"":""1"",""aRespuesta"":""""}", cookies)
        ' The answer still parses, but its fields come back empty.
        Assert.Equal("", r("IdFaseActual"))
        ' History rows get FECHAHORA when their phase is closed, so a count of 0 means no phase
        ' was left.
        Assert.Equal("0", pEscalar("SELECT COUNT(*) FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 AND FECHAHORA IS NOT NULL", CInt(ag)))
        ' The visible-branches method answers no list at all, not an empty one.
        Assert.Null(pWS("WSProceso_BifurcacionesVisibles", "{""aControlInfo"":"""",""aIdAgenda"":""" & ag & """}", cookies)("valuearr"))
    End Sub

    <Fact>
    Public Sub J17_the_App_method_skips_the_checks_it_is_told_to()
        ' Process 2, the expense note, starts in phase 4, whose form requires the reason of the
        ' expense.
        Dim ag As String = pNuevaActividad(Sesion(), 2)
        Dim tk As String = pToken("admin")
        ' The reason of the expense note (required in the phase's form) is not written yet.
        Assert.Equal("Motivo del gasto: Campo obligatorio", pAvanzar(tk, ag, "4")("MensajeError"))
        ' Only ValidarFormularioDelaFase is false, so only the form check is skipped; the branch,
        ' the answer and the action on moving are still handled.
        Dim r = pWS("WSProceso_AvanzarProcesoApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aIdAgenda"":""" & ag & """,""aIdBifurcacion"":""4"",""aRespuesta"":""""," _
                    & """ValidarFormularioDelaFase"":false,""ValidarBifurcacion"":true,""ValidarRespuesta"":true,""EjecutarAccionAlAvanzar"":true}")
        ' With the form check skipped, the note reaches phase 5 (Revisión).
        Assert.Equal("5", r("IdFaseActual"))
        ' The result is typed ArrayList because pWS leaves valuearr as the serializer gave it; the
        ' App method's parameter is spelled "App" here, and "app" in the other call.
        Dim visibles As ArrayList = pWS("WSProceso_BifurcacionesVisiblesApp", "{""App"":"""",""aControlInfo"":""" & pToken("agarcia") & """,""aIdAgenda"":""" & ag & """}")("valuearr")
        ' Phase 5 offers one branch to its responsible.
        Assert.Equal("Pagar", CStr(visibles.Cast(Of Object).Single()("texto")))
    End Sub

    <Fact>
    Public Sub J17_the_process_page_moves_the_process_on_with_a_branch_button()
        ' One session is used throughout, because the page's state and its postbacks belong to it.
        Dim cookies As CookieContainer = Sesion()
        Dim ag As String = pNuevaActividad(cookies, 1)
        Dim url As String = "/WFProceso.aspx?Id=" & ag
        ' The first GET makes the page known to the session and returns the title with the process
        ' and phase names.
        Dim html As String = [Get](url, cookies)
        Assert.Contains("Solicitud de compra: Solicitud", html)
        ' A button whose action opens the print view: the page, reloaded after it, opens it once.
        Dim boton As String = pEscalar("INSERT INTO WF_CATALOGBOTON (IDCATALOGPROCESO, IDFASE, IDTIPO, NOMBRE, CALCULO_ACCION) VALUES (1, 1, 7, 'Vista previa', @p0) RETURNING ID", "SELECT '[@PGSFunc!UploadOpenPreview(' || [@PGSCte!IDAGENDA] || ', 0)]'")
        ' The Finally removes the button even when an assertion fails, so later tests on process 1
        ' never meet it.
        Try
            ' The button is pressed by posting its field name with its caption, as a submit button
            ' sends it; the answer of that postback holds the script that opens the print view.
            Assert.Contains("window.open('./WFProcesoPrint.aspx?id=" & ag & "&print=0'", pPostBack(url, [Get](url, cookies), cookies, {"WFProceso_Boton_" & boton, "Vista previa"}))
            ' A fresh GET, whose HTML is also the base of the branch postback below.
            html = [Get](url, cookies)
            ' Reloading does not open the print view a second time.
            Assert.DoesNotContain("window.open('./WFProcesoPrint.aspx", html)
        Finally
            pEscalar("DELETE FROM WF_CATALOGBOTON WHERE ID = @p0", CInt(boton))
        End Try

        ' Posting the field of branch 1 presses that button; the answer field goes with it.
        html = pPostBack(url, html, cookies, {"WFProceso_Bif_1", "", "WFProceso_Respuesta", "Urgente"})
        ' The page escapes the ó of the phase name as &#243;.
        Assert.Contains("Solicitud de compra: Aprobaci&#243;n", html)
        ' After the move the page shows this session no branch buttons.
        Assert.DoesNotContain("WFProceso_Bif_", html)
        Assert.Equal("2", pFaseActual(ag))
        ' The answer typed on the page is kept on the history row of phase 1.
        Assert.Equal("Urgente", pEscalar("SELECT RESPUESTA FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 AND IDCATALOGFASE = 1", CInt(ag)))
    End Sub

    ' The phase's form on the process page (its control takes a HiddenField, built once the
    ' posted values are there): a line of its subform is saved in the user's culture, and the
    ' branch that checks the form waits for the required reason, then saves it.
    <Fact>
    Public Sub J17_the_process_page_saves_the_phase_s_form_and_its_subform_before_moving_on()
        Dim cookies As CookieContainer = Sesion()
        Dim ag As String = pNuevaActividad(cookies, 2)
        Dim url As String = "/WFProceso.aspx?Id=" & ag
        ' The page of an expense note in phase 4 contains the phase's form.
        Dim html As String = [Get](url, cookies)
        ' The form's description field is on the page under its TXT_ name, which the last postback
        ' fills.
        Assert.Contains("name=""TXT_agenda_gasto__descripcion""", html)
        ' The hidden field ties the form to this page's session key, "WFProceso" followed by the
        ' activity id.
        Assert.Contains("id=""HiddenCurrentValueFormXPage"" name=""HiddenCurrentValueFormXPage"" value=""WFProceso" & ag & """", html)

        ' The subform's key (HS_ and a number) is taken from its add-line link; it names every
        ' field of that subform below.
        Dim sub_ As String = Regex.Match(html, "CAMPOFORM_LBANIADIR(HS_\d+)").Groups(1).Value
        ' Posting __EVENTTARGET does what the link's postback does: it opens a new line of the
        ' subform.
        html = pPostBack(url, html, cookies, {"__EVENTTARGET", "CAMPOFORM_LBANIADIR" & sub_})
        ' The amount is typed with a decimal comma, in the user's culture; the .x and .y pair
        ' presses the image button that saves the line.
        html = pPostBack(url, html, cookies, {"TXT_" & sub_ & "__ej_gastolinea_linea__concepto", "Taxi", "TXT_" & sub_ & "__ej_gastolinea_linea__importe", "12,50",
                                              "CAMPOFORM_BTGUARDARYSALIR" & sub_ & ".x", "1", "CAMPOFORM_BTGUARDARYSALIR" & sub_ & ".y", "1"})
        ' 12,50 is stored as the number 12.5 and read back with the invariant culture as 12.50.
        Assert.Equal("Taxi 12.50", pEscalar("SELECT CONCEPTO || ' ' || IMPORTE FROM EJ_GASTOLINEA WHERE IDAGENDA = @p0", CInt(ag)))

        ' Branch 4 is pressed while the description is still empty.
        html = pPostBack(url, html, cookies, {"WFProceso_Bif_4", ""})
        ' The branch that checks the form refuses with the field's message shown on the page.
        Assert.Contains("Motivo del gasto: Campo obligatorio", html)
        ' The refusal leaves the note in phase 4.
        Assert.Equal("4", pFaseActual(ag))

        ' The same branch with the description filled: the form is saved and the process moves.
        html = pPostBack(url, html, cookies, {"WFProceso_Bif_4", "", "TXT_agenda_gasto__descripcion", "Visita al cliente"})
        Assert.Equal("5", pFaseActual(ag))
        ' The description is saved on the activity itself.
        Assert.Equal("Visita al cliente", pEscalar("SELECT DESCRIPCION FROM AGENDA WHERE IDAGENDA = @p0", CInt(ag)))
    End Sub

    <Fact>
    Public Sub J17_NuevaActividadSiguiente_creates_a_process_in_its_first_phase_with_the_participants()
        ' With participants copied, both the creator and the second sample user take part.
        Dim ag As String = pNuevaActividad(Sesion(), 1, True)
        ' Type 5, process 1 and previous activity 7 are read as one text.
        Assert.Equal("5 1 7", pEscalar("SELECT TIPO || ' ' || IDCATALOGPROCESO || ' ' || IDAGENDAANTERIOR FROM AGENDA WHERE IDAGENDA = @p0", CInt(ag)))
        ' Asked for 10:00 in the user's zone (Europe/Madrid), stored in the system's.
        Assert.Equal(TimeZoneInfo.ConvertTime(Date.SpecifyKind(Date.Today.AddHours(10), DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById("Europe/Madrid"), TimeZoneInfo.Local).ToString("HH:mm"), pEscalar("SELECT to_char(HORA, 'HH24:MI') FROM AGENDA WHERE IDAGENDA = @p0", CInt(ag)))
        ' The participants' contracts are 1 and 2, ordered so the text is stable.
        Assert.Equal("1,2", pEscalar("SELECT string_agg(CAST(IDCONTRATO AS varchar), ',' ORDER BY IDCONTRATO) FROM AGENDA_TRABAJO WHERE IDAGENDA = @p0", CInt(ag)))
        ' The process starts in its first phase, under its creator's control, when it is first read.
        Assert.Equal("Enviar a aprobación", CStr(CType(pBifurcaciones(pToken("admin"), ag)("valuearr"), Object()).Single()("texto")))
        ' pFaseActual and the control query come after the branches are read, since the process
        ' starts on that first read.
        Assert.Equal("1", pFaseActual(ag))
        ' The creator, contract 1, holds the control.
        Assert.Equal("1", pEscalar("SELECT IDCONTRATO FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0", CInt(ag)))
    End Sub

    ''' <summary>
    ''' Each row sends one wrong input; "HOY" is replaced by today's date. Row 4 has both type and
    ''' process empty and gets the type's message, so the type is checked before the process. Every
    ''' message begins with ¬ as the method returns it.
    ''' </summary>
    <Theory>
    <InlineData("01/01/2000", "5", "1", "¬La fecha es incorrecta. Tiene que ser posterior a la fecha de la actividad")>
    <InlineData("", "5", "1", "¬Falta la fecha de la próxima actividad")>
    <InlineData("HOY", "5", "", "¬Falta el tipo de proceso")>
    <InlineData("HOY", "", "", "¬Falta el tipo de actividad")>
    Public Sub J17_NuevaActividadSiguiente_refuses_what_is_missing_or_wrong(ByVal aFecha As String, ByVal aTipo As String, ByVal aProceso As String, ByVal aMensaje As String)
        Dim cookies As CookieContainer = Sesion()
        ' Opening activity 7's page registers the session key WFProceso7 that pJsonSiguiente sends
        ' as aIdentif.
        [Get]("/WFProceso.aspx?Id=7", cookies)
        ' The count of activities that follow 7, taken before the call.
        Dim antes As String = pEscalar("SELECT COUNT(*) FROM AGENDA WHERE IDAGENDAANTERIOR = 7")
        ' The date is formatted as dd/MM/yyyy, the same shape pNuevaActividad sends.
        Dim r As String = Post("/ajxtool.asmx/NuevaActividadSiguiente", pJsonSiguiente(If(aFecha = "HOY", Date.Today.ToString("dd/MM/yyyy"), aFecha), aTipo, aProceso, False), True, cookies)
        ' The first element of the answer array is the message.
        Assert.Equal(aMensaje, CStr(pD(r)(0)))
        ' An unchanged count means the refused call created nothing.
        Assert.Equal(antes, pEscalar("SELECT COUNT(*) FROM AGENDA WHERE IDAGENDAANTERIOR = 7"))
    End Sub

    <Fact>
    Public Sub J17_AsumirActividad_gives_the_control_to_a_participant_once()
        ' Participants are copied so that the second sample user takes part without holding the
        ' control.
        Dim ag As String = pNuevaActividad(Sesion(), 1, True)
        ' A second session, signed in as that participant.
        Dim ana As CookieContainer = Sesion("agarcia", "agarcia")
        ' The page opened the way the lists open it offers the participant the take-over.
        Assert.Contains("Asumir el control", pAbrirDesdeLista(ag, ana))

        ' The session key names the activity's process page; the method answers "ok" when the
        ' control moves.
        Assert.Equal("ok", CStr(pD(Post("/ajxtool.asmx/AsumirActividad", "{""aIdentif"":""WFProceso" & ag & """}", True, ana))))
        ' Contract 2 now holds the only control row.
        Assert.Equal("2", pEscalar("SELECT IDCONTRATO FROM WF_PROCESO_CONTROL WHERE IDAGENDA = @p0", CInt(ag)))
        ' The take-over leaves a note among the activity's answers under the new holder's
        ' contract.
        Assert.Contains("ha asumido el control", pEscalar("SELECT TEXTO FROM AGENDA_RESPUESTA WHERE IDAGENDA = @p0 AND IDCONTRATO = 2", CInt(ag)))
        ' Who holds the control has nothing to take over.
        Assert.Equal("", CStr(pD(Post("/ajxtool.asmx/AsumirActividad", "{""aIdentif"":""WFProceso" & ag & """}", True, ana))))
    End Sub

    <Fact>
    Public Sub J17_DesplegarMenuBifurcaciones_pins_the_menu_and_keeps_the_preference()
        ' A third sample account, whose preference this test switches on and back off.
        Dim cookies As CookieContainer = Sesion("lmartin", "lmartin")
        ' Opening activity 7's page gives the session the page context the method works in.
        pAbrirDesdeLista("7", cookies)
        ' Value true pins the menu; the answer is the class list for the pin, spaces included.
        Dim r As Object() = pD(Post("/ajxtool.asmx/DesplegarMenuBifurcaciones", "{""Value"":true,""idAgenda"":7}", True, cookies))
        Assert.Equal(" PWBifurcaciones_Chincheta fijo ", CStr(r(0)))
        ' The preference is stored per user as "1".
        Assert.Equal("1", pEscalar("SELECT VALOR FROM SYS_PREFERENCIAUSUARIO WHERE DNI = '10000003' AND CLAVE = 'DESPLEGARBIFURCACIONES'"))
        ' The page draws the menu pinned from then on.
        Assert.Matches("id=""WFProceso_Bifurcaciones_Chincheta"" class="" PWBifurcaciones_Chincheta fijo ""[^>]*cabecera_chincheta_fijo.png", pAbrirDesdeLista(pNuevaActividad(cookies, 1), cookies))
        ' Unpinning returns the class list without "fijo".
        r = pD(Post("/ajxtool.asmx/DesplegarMenuBifurcaciones", "{""Value"":false,""idAgenda"":7}", True, cookies))
        Assert.Equal(" PWBifurcaciones_Chincheta ", CStr(r(0)))
        ' The preference is set back to "0", so the account is left as it was found.
        Assert.Equal("0", pEscalar("SELECT VALOR FROM SYS_PREFERENCIAUSUARIO WHERE DNI = '10000003' AND CLAVE = 'DESPLEGARBIFURCACIONES'"))
    End Sub

    ' The sample rule: importe >= 1000 gives priority 1 (with more than 100 units, "Pedido grande").
    <Fact>
    Public Sub J17_ExeRule_writes_the_rule_s_result_in_the_record()
        ' 200 units at 7,5 (decimal comma) give an amount of 200 × 7.5 = 1500, which is at least
        ' 1000.
        Dim id As String = pNuevaFicha(Sesion(), "200", "7,5")
        ' The rule is named by aRule and runs on the record whose id is aElement.
        Dim r = pWS("WSProceso_ExeRule", "{""app"":"""",""aControlInfo"":""" & pToken("admin") & """,""aRule"":""prioridad_por_importe"",""aElement"":""" & id & """}")
        ' The rule's result comes back in strValue.
        Assert.Equal("1", r("strValue"))
        ' The same result is written in the record's PRIORIDAD.
        Assert.Equal("1", pEscalar("SELECT PRIORIDAD FROM EJ_FICHA WHERE ID = @p0", CInt(id)))
        ' An unknown rule is refused, and its name is quoted in brackets.
        Assert.Equal("No existe la regla [no_existe]", pWS("WSProceso_ExeRule", "{""app"":"""",""aControlInfo"":""" & pToken("admin") & """,""aRule"":""no_existe"",""aElement"":""" & id & """}")("MensajeError"))
    End Sub

#End Region

#Region " J18 Files of a form or activity "

    <Fact>
    Public Sub J18_a_file_field_of_a_form_takes_a_file_and_gives_it_back()
        ' A record of the sample form to hold files; its numbers do not matter here.
        Dim id As String = pNuevaFicha(Sesion(), "1", "1")
        ' One cached admin token serves every call of this test.
        Dim tk As String = pToken("admin")
        ' The file goes out base64-encoded; the field is written "Documento" here and "documento"
        ' below, and both work.
        Dim r = pWS("WSProceso_SetFormBase64FileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""Documento"",""aIdRowvalue"":""" & id & """,""aFileName"":""nota.txt"",""aBase64File"":""" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("hola")) & """}")
        Assert.Equal("", r("MensajeError"))
        ' The other method takes the file's bytes as a JSON array of numbers.
        r = pWS("WSProceso_SetFormFileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""contrato"",""aIdRowvalue"":""" & id & """,""aFileName"":""c.pdf"",""aFile"":[37,80,68,70]}")
        ' An empty MensajeError means the file was accepted.
        Assert.Equal("", r("MensajeError"))
        ' Both columns keep the files' names.
        Assert.Equal("nota.txt c.pdf", pEscalar("SELECT DOCUMENTO || ' ' || CONTRATO FROM EJ_FICHA WHERE ID = @p0", CInt(id)))
        ' "nombre" is not a file field, so the upload is refused.
        r = pWS("WSProceso_SetFormFileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""nombre"",""aIdRowvalue"":""" & id & """,""aFileName"":""c.pdf"",""aFile"":[37,80,68,70]}")
        Assert.Equal("Error al cargar el fichero", r("MensajeError"))

        ' The stored name comes back in strValue and the content in Base64File.
        r = pWS("WSProceso_GetFormFileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""documento"",""aIdRowvalue"":""" & id & """}")
        Assert.Equal("nota.txt", r("strValue"))
        ' The base64 content is decoded back to the UTF-8 text that was sent.
        Assert.Equal("hola", Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(r("Base64File")))))
        r = pWS("WSProceso_GetFormFileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""contrato"",""aIdRowvalue"":""" & id & """}")
        ' The bytes sent as an array come back in Base64File, decoded here as ASCII.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(Convert.FromBase64String(CStr(r("Base64File")))))
        ' The browser's method answers the file itself.
        Assert.Equal("hola", Post("/WSagenda.asmx/WSProceso_GetFormFile", "aControlInfo=" & tk & "&aFormName=ej_ficha.ficha&aField=documento&aIdRowvalue=" & id, False))
        ' A field that holds no file.
        r = pWS("WSProceso_GetFormFileApp", "{""app"":"""",""aControlInfo"":""" & tk & """,""aFormName"":""ej_ficha.ficha"",""aField"":""nombre"",""aIdRowvalue"":""" & id & """}")
        ' Asking for a file from a field that holds none gives this error.
        Assert.Equal("Error al descargar el archivo", r("MensajeError"))
    End Sub

    ' A file dropped on a file field of the form page: a document field takes any file that is
    ' not forbidden; an image field only images.
    <Fact>
    Public Sub J18_LoadFileByDrop_takes_a_file_for_a_field_of_the_form_page()
        Dim cookies As CookieContainer = Sesion()
        Dim id As String = pNuevaFicha(cookies, "1", "1")
        ' Opening the form page registers the key WFFormulario_ej_ficha_ficha_ and the id, which
        ' idvsesion sends.
        [Get]("/WFFormulario.aspx?form=ej_ficha.ficha&id=" & id, cookies)
        Dim campos As New Dictionary(Of String, String) From {{"idvsesion", "WFFormulario_ej_ficha_ficha_" & id}, {"nombreform", "ej_ficha.ficha"}, {"idregistro", id}, {"nombrecontrol", "documento"}}
        ' An accepted file answers its name, a bar and an upload key that starts with UP_.
        Assert.StartsWith("acta.txt|UP_", pTextoXml(pSubir("/ajxtool.asmx/LoadFileByDrop", campos, {"acta.txt"}, cookies)))
        ' The same post is sent again, aimed at the image field.
        campos("nombrecontrol") = "foto"
        ' The image field refuses a .txt file and lists the extensions it takes.
        Assert.Equal("ERROR:este campo solo admite: jpg,jpeg,png,gif,bmp", pTextoXml(pSubir("/ajxtool.asmx/LoadFileByDrop", campos, {"acta.txt"}, cookies)))
    End Sub

    <Fact>
    Public Sub J18_in_a_browser_a_file_dropped_on_the_documents_field_is_kept_on_save()
        Dim cookies As CookieContainer = Sesion()
        ' The record is made in another session; the browser signs in on its own as the
        ' administrator.
        Dim id As String = pNuevaFicha(cookies, "1", "1")
        Using N As New Navegador()
            N.Abrir("/WFFormulario.aspx?form=ej_ficha.ficha&id=" & id)
            ' The Documentos tab is opened first, so that the file selector is on screen.
            N.Driver.FindElement(OpenQA.Selenium.By.LinkText("Documentos")).Click()
            ' A DataTransfer holding a small text file is dropped on the selector by a script, as
            ' a real drop would do.
            N.Script("var d = new DataTransfer(); d.items.add(new File(['hola'], 'soltado.txt', { type: 'text/plain' }));" &
                     "document.getElementById('CONTROLSELECTORARCHIVOS_ej_ficha_ficha__documento').dispatchEvent(new DragEvent('drop', { dataTransfer: d, bubbles: true, cancelable: true }));")
            ' Esperar polls until the field shows the dropped file's name, for up to 10 s.
            Assert.True(N.Esperar(Function() CStr(N.Script("return $('#TXT_ej_ficha_ficha__documento').val();")) = "soltado.txt"))
            ' The save button is clicked through jQuery.
            N.Script("$('#FORM_ButtonGuardarFormej_ficha_ficha3').click();")
            ' The save finishes in the background, so the database is polled until the name is
            ' stored.
            Assert.True(N.Esperar(Function() pEscalar("SELECT DOCUMENTO FROM EJ_FICHA WHERE ID = @p0", CInt(id)) = "soltado.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub J18_the_documents_of_an_activity_are_uploaded_described_listed_downloaded_and_removed()
        Dim cookies As CookieContainer = Sesion()
        Dim ag As String = pNuevaActividad(cookies, 1)
        ' The process page's session key, registered by the GET that follows.
        Dim identif As String = "WFProceso" & ag
        Dim html As String = [Get]("/WFProceso.aspx?Id=" & ag, cookies)

        ' The single-file method reads its file from the part named MyFile and answers empty on
        ' success.
        Assert.Equal("", pTextoXml(pSubir("/ajxtool.asmx/LoadFileByFUp", New Dictionary(Of String, String) From {{"myidvsesion", identif}}, {"presupuesto.txt"}, cookies, "MyFile")))
        ' Two files in one post; the method answers True.
        Assert.Equal("True", pTextoXml(pSubir("/ajxtool.asmx/Agenda_LoadMasiveFiles", New Dictionary(Of String, String) From {{"idvsesion", identif}}, {"factura.txt", "albaran.txt"}, cookies)))
        ' TIPOORIGEN = 0 selects the files of activities. Sorted by name the ids are albaran,
        ' factura, presupuesto, so ids(2) is presupuesto and ids(1) is factura.
        Dim ids As String() = pEscalar("SELECT string_agg(CAST(IDARCHIVO AS varchar), ',' ORDER BY NOMBRE) FROM AGENDA_ARCHIVO WHERE TIPOORIGEN = 0 AND IDORIGEN = @p0", ag).Split(","c)
        Assert.Equal(3, ids.Length)   ' albaran, factura, presupuesto

        ' Changing a description answers "".
        Assert.Equal("", CStr(pD(Post("/ajxtool.asmx/ListaArchivos_changeDesc", "{""identif"":""" & identif & """,""fid"":""" & ids(2) & """,""desc"":""Primera oferta""}", True, cookies))))
        Assert.Equal("Primera oferta", pEscalar("SELECT DESCRIPCION FROM AGENDA_ARCHIVO WHERE IDARCHIVO = @p0", CInt(ids(2))))
        ' The list is rebuilt: element 2 is the title with the count, and element 3 the list's
        ' HTML.
        Dim lista As Object() = pD(Post("/ajxtool.asmx/ReloadListaArchivos", "{""identif"":""" & identif & """}", True, cookies))
        Assert.Equal("Documentos (3)", CStr(lista(2)))
        ' The list's HTML shows the new description as an input value.
        Assert.Contains("value=""Primera oferta""", CStr(lista(3)))

        ' Downloaded from the page (its download icon) and by the web service.
        html = [Get]("/WFProceso.aspx?Id=" & ag, cookies)
        ' The hidden field ButtonDFicheroH carries the file's id and ButtonDFichero presses the
        ' button; the answer is the file's content, as pSubir wrote it.
        Assert.Equal("contenido de presupuesto.txt", pPostBack("/WFProceso.aspx?Id=" & ag, html, cookies, {"ButtonDFicheroH", ids(2), "ButtonDFichero", ""}))
        ' The web service names the table, the content column, the id column and the id.
        Assert.Equal("contenido de factura.txt", Post("/WSagenda.asmx/WSProceso_GetDBFile", "aControlInfo=" & pToken("admin") & "&aTab=agenda_archivo&aField=contenido&aIdField=idarchivo&aIdValue=" & ids(1), False))
        ' The second sample user's token gets "error" for the same file.
        Assert.Equal("error", Post("/WSagenda.asmx/WSProceso_GetDBFile", "aControlInfo=" & pToken("agarcia") & "&aTab=agenda_archivo&aField=contenido&aIdField=idarchivo&aIdValue=" & ids(1), False))

        ' Removing albaran answers the rebuilt list.
        lista = pD(Post("/ajxtool.asmx/ListaArchivos_Remove", "{""identif"":""" & identif & """,""fid"":""" & ids(0) & """}", True, cookies))
        ' After the removal the title counts two documents.
        Assert.Equal("Documentos (2)", CStr(lista(2)))
        ' The row itself is gone.
        Assert.Equal("0", pEscalar("SELECT COUNT(*) FROM AGENDA_ARCHIVO WHERE IDARCHIVO = @p0", CInt(ids(0))))
    End Sub

    <Fact>
    Public Sub J18_the_upload_methods_refuse_without_the_page_s_session_key()
        Dim cookies As CookieContainer = Sesion()
        ' With no session key in the post, the upload is refused.
        Assert.Equal("ERROR:Variable de sesión no válida", pTextoXml(pSubir("/ajxtool.asmx/LoadFileByFUp", New Dictionary(Of String, String), {"a.txt"}, cookies, "MyFile")))
        ' A key of a page never opened in this session ends in this error.
        Assert.Equal("ERROR:end session", pTextoXml(pSubir("/ajxtool.asmx/Agenda_LoadMasiveFiles", New Dictionary(Of String, String) From {{"idvsesion", "WFProceso999999"}}, {"a.txt"}, cookies)))
        ' A table name that carries more than a name is refused with "error".
        Assert.Equal("error", Post("/WSagenda.asmx/WSProceso_GetDBFile", "aControlInfo=" & pToken("admin") & "&aTab=agenda_archivo;drop&aField=contenido&aIdField=idarchivo&aIdValue=1", False))
    End Sub

#End Region

#Region " J19 Workflow diagram editing "

    <Fact>
    Public Sub J19_the_diagram_of_a_new_process_is_drawn_phase_by_phase_and_branch_by_branch()
        Dim cookies As CookieContainer = Sesion()
        ' A new process with no phases, whose diagram page the helper has already opened.
        Dim p As String = pNuevoCatalogoProceso(cookies)

        ' A phase (fs) with no origin becomes the initial phase; pNodo parses the node that
        ' pDiagrama returns as text.
        Dim f1 = pNodo(pDiagrama(cookies, p, "WFDiagram_createNode", """tipo"":""fs"",""origen"":"""",""destino"":"""""))
        Assert.Equal(True, f1("inicial"))
        ' A phase made from f1 is placed one level down at 280, 60.
        Dim f2 = pNodo(pDiagrama(cookies, p, "WFDiagram_createNode", """tipo"":""fs"",""origen"":""" & CStr(f1("id")) & """,""destino"":"""""))
        Assert.Equal("2 280 60", pEscalar("SELECT NIVEL || ' ' || POSX || ' ' || POSY FROM WF_CATALOGFASE WHERE ID = @p0", CInt(f2("idbd"))))
        ' Creating f2 from f1 also creates one branch from f1 to f2.
        Assert.Equal("1", pEscalar("SELECT COUNT(*) FROM WF_CATALOGRESPUESTA WHERE IDFASEORIGEN = @p0 AND IDFASEDESTINO = @p1", CInt(f1("idbd")), CInt(f2("idbd"))))

        ' A branch (rs) from f2 to f1; its target is f1's diagram id, not its database id.
        Dim b = pNodo(pDiagrama(cookies, p, "WFDiagram_createNode", """tipo"":""rs"",""origen"":""" & CStr(f2("id")) & """,""destino"":""" & CStr(f1("id")) & """"))
        Assert.Equal(CStr(f1("id")), b("target"))
        ' The branch is pointed at f2, and an empty answer means success.
        Assert.Equal("", pDiagrama(cookies, p, "WFDiagram_changeDest", """rsid"":""" & CStr(b("id")) & """,""fsid"":""" & CStr(f2("id")) & """"))
        ' The new destination is stored as f2's database id.
        Assert.Equal(CStr(f2("idbd")), pEscalar("SELECT IDFASEDESTINO FROM WF_CATALOGRESPUESTA WHERE ID = @p0", CInt(b("idbd"))))

        ' The node goes as JSON text inside the JSON body, hence the escaped quotes; x 300.4 is
        ' stored as 300.
        Assert.Equal("", pDiagrama(cookies, p, "WFDiagram_updateNode", """node"":""{\""id\"":\""" & CStr(f2("id")) & "\"",\""tipo\"":\""fs\"",\""x\"":300.4,\""y\"":150}"""))
        Assert.Equal("300 150", pEscalar("SELECT POSX || ' ' || POSY FROM WF_CATALOGFASE WHERE ID = @p0", CInt(f2("idbd"))))

        ' A branch is deleted with tipo "bf", though it was created as "rs".
        Assert.Equal("", pDiagrama(cookies, p, "WFDiagram_deleteNode", """tipo"":""bf"",""id"":""" & CStr(b("id")) & """"))
        Assert.Equal("", pDiagrama(cookies, p, "WFDiagram_deleteNode", """tipo"":""fs"",""id"":""" & CStr(f2("id")) & """"))
        ' Only f1 is left in the process.
        Assert.Equal(CStr(f1("idbd")), pEscalar("SELECT string_agg(CAST(ID AS varchar), ',') FROM WF_CATALOGFASE WHERE IDCATALOGPROCESO = @p0", CInt(p)))
        ' Deleting f2 also removed the branch from f1 that was made with it.
        Assert.Equal("0", pEscalar("SELECT COUNT(*) FROM WF_CATALOGRESPUESTA WHERE IDFASEORIGEN = @p0", CInt(f1("idbd"))))
    End Sub

    ' In headless Chromium: a phase made on the diagram is stored, and the diagram draws the
    ' process's phases and branches when it is opened again.
    <Fact>
    Public Sub J19_in_the_browser_a_phase_made_on_the_diagram_is_stored_and_the_diagram_draws_the_phases()
        Using N As New Navegador()
            ' The browser's own cookies create the process, so the diagram page opened here is in
            ' the same session.
            Dim p As String = pNuevoCatalogoProceso(N.Cookies)
            Dim Ruta As String = "/WFFormulario.aspx?form=wf_catalogproceso.diagrama&id=" & p
            ' A counter of the process's phases, re-read each time it is called.
            Dim Fases = Function() pEscalar("SELECT COUNT(*) FROM WF_CATALOGFASE WHERE IDCATALOGPROCESO = @p0", CInt(p))
            N.Abrir(Ruta)
            ' With nothing selected, "Añadir siguiente" makes the first phase.
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("input[value='Añadir siguiente']")).Click()
            Assert.True(N.Esperar(Function() Fases() = "1"))
            ' The page is reloaded so that it draws the stored phase.
            N.Abrir(Ruta)
            ' The drawn phase is selected, so the next phase is added after it.
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector(".joint-type-basic-rect")).Click()
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("input[value='Añadir siguiente']")).Click()
            Assert.True(N.Esperar(Function() Fases() = "2"))
            ' Reopened, the diagram draws both phases and the branch between them.
            N.Abrir(Ruta)
            Assert.True(N.Esperar(Function() CLng(N.Script("return $('.joint-type-basic-rect').length;")) = 2))
            Assert.Equal(1L, CLng(N.Script("return $('.joint-link').length;")))
            ' "Editar texto" opens the phase's form below the process's name, not over it.
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector(".joint-type-basic-rect")).Click()
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("input[value='Editar texto']")).Click()
            ' The phase's name field must lie more than 100 px below the process's name field.
            Assert.True(N.Esperar(Function() CBool(N.Script("var e = $('input[id$=wf_catalogfase_edicion__nombre]'); return e.length > 0 && e.offset().top > $('#TXT_wf_catalogproceso_diagrama__nombre').offset().top + 100;"))))
            ' A node refused (after a phase of another process) shows the reason the server gives.
            N.Abrir(Ruta)
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector(".joint-type-basic-rect")).Click()
            ' The selected node's database id is set to 4, a phase of another process, in the
            ' graph object the page keeps in jQuery data under a key starting myGraph_.
            N.Script("var d = jQuery.data(document.body); d[Object.keys(d).filter(function (k) { return k.indexOf('myGraph_') == 0; })[0]].seleccion.get('nodo').idbd = 4;")
            N.Driver.FindElement(OpenQA.Selenium.By.CssSelector("input[value='Añadir siguiente']")).Click()
            ' The page's notice ends with the server's reason.
            Assert.True(N.Esperar(Function() CStr(N.Script("return $('#PWAviso').text();")).EndsWith("La fase no pertenece al proceso [4]")))
            ' Only errors of missing names and functions fail the test; other console errors are
            ' let through.
            Assert.Empty(N.Errores().Where(Function(e) e.Contains("is not defined") OrElse e.Contains("is not a function")))
        End Using
    End Sub

    ' The initial phase, a phase some process went through and the nodes of another process are
    ' not removed.
    <Fact>
    Public Sub J19_the_diagram_keeps_what_processes_rest_on()
        Dim cookies As CookieContainer = Sesion()
        ' A new catalogue process, opened in this session, to try the refusals on.
        Dim p As String = pNuevoCatalogoProceso(cookies)
        Dim f1 = pNodo(pDiagrama(cookies, p, "WFDiagram_createNode", """tipo"":""fs"",""origen"":"""",""destino"":"""""))
        ' The initial phase cannot be deleted.
        Assert.Equal("No se puede borrar la fase inicial del proceso", pDiagrama(cookies, p, "WFDiagram_deleteNode", """tipo"":""fs"",""id"":""" & CStr(f1("id")) & """"))
        ' f2 names no node of this new process.
        Assert.Equal("La fase no pertenece al proceso [f2]", pDiagrama(cookies, p, "WFDiagram_deleteNode", """tipo"":""fs"",""id"":""f2"""))
        ' A refused createNode answers an error object with "Message" instead of "d", so the body
        ' is parsed here rather than through pDiagrama.
        Dim r As String = Post("/ajxtool.asmx/WFDiagram_createNode", "{""fCont"":""wf_catalogproceso.diagrama"",""cpCont"":""" & p & """,""idVsesion"":""WFFormulario_wf_catalogproceso_diagrama_" & p & """,""cCont"":""diagrama"",""tipo"":""fs"",""origen"":""f999"",""destino"":""""}", True, cookies)
        Assert.Equal("La fase no pertenece al proceso [f999]", pSerializador.Deserialize(Of Dictionary(Of String, Object))(r)("Message"))
        ' A branch id from outside this process is refused.
        Assert.Equal("La bifurcación no pertenece al proceso [b1]", pDiagrama(cookies, p, "WFDiagram_changeDest", """rsid"":""b1"",""fsid"":""" & CStr(f1("id")) & """"))

        ' Phase 5 (Revisión) of the expense note, once a note has gone through it.
        Dim ag As String = pNuevaActividad(cookies, 2)
        ' Moves a note from phase 4 to phase 5, skipping the form check as in the App test above,
        ' so phase 5 now has history.
        pWS("WSProceso_AvanzarProcesoApp", "{""app"":"""",""aControlInfo"":""" & pToken("admin") & """,""aIdAgenda"":""" & ag & """,""aIdBifurcacion"":""4"",""aRespuesta"":""""," _
            & """ValidarFormularioDelaFase"":false,""ValidarBifurcacion"":true,""ValidarRespuesta"":true,""EjecutarAccionAlAvanzar"":true}")
        ' Opening the diagram of process 2 registers the session key pDiagrama sends for it.
        [Get]("/WFFormulario.aspx?form=wf_catalogproceso.diagrama&id=2", cookies)
        Assert.Equal("No se puede borrar una fase por la que ya han pasado procesos", pDiagrama(cookies, "2", "WFDiagram_deleteNode", """tipo"":""fs"",""id"":""f5"""))
        ' The refused phase is still stored.
        Assert.Equal("1", pEscalar("SELECT COUNT(*) FROM WF_CATALOGFASE WHERE ID = 5"))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' MaxJsonLength is raised because the serializer's default limit throws on long answers such
    ''' as base64 files.
    ''' </summary>
    Private Shared ReadOnly pSerializador As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>The token of a sign-in (Login14's result), the aControlInfo of WSagenda (one a user).</summary>
    Private Shared ReadOnly pTokens As New Dictionary(Of String, String)

    ''' <summary>
    ''' A token is asked for once per user name and then reused by every test in the class.
    ''' </summary>
    Private Shared Function pToken(ByVal aUsuario As String) As String
        If pTokens.ContainsKey(aUsuario) Then Return pTokens(aUsuario)
        ' The user name is sent as both user and password, as the sample accounts are set up.
        Dim r As String = Post("/Service.asmx/Login14", "{""parametro1"":""" & aUsuario & """,""parametro2"":""" & aUsuario & """,""parametro3"":1,""deviceToken"":"""",""udid"":"""",""nombreDispositivo"":""""}")
        ' The token is the hex "resultado" of the answer; if it is not found, "" is cached.
        pTokens(aUsuario) = Regex.Match(r, """resultado"":""([0-9a-f]+)""").Groups(1).Value
        Return pTokens(aUsuario)
    End Function

    ''' <summary>
    ''' The answer of a WSagenda method: the JSON it writes itself (before the framework's
    ''' {"d":null}) or the value of "d".
    ''' </summary>
    Private Shared Function pWS(ByVal aMetodo As String, ByVal aJson As String, Optional ByVal aCookies As CookieContainer = Nothing) As Dictionary(Of String, Object)
        ' Every WSagenda method here is posted as JSON, with cookies only when given.
        Dim r As String = Post("/WSagenda.asmx/" & aMetodo, aJson, True, aCookies)
        ' Methods that write their own JSON leave the framework's {"d":null} after it:
        ' '{"IdFaseActual":"2"}{"d":null}' is cut to '{"IdFaseActual":"2"}' and parsed.
        If r.EndsWith("{""d"":null}") Then Return pSerializador.Deserialize(Of Dictionary(Of String, Object))(r.Substring(0, r.Length - "{""d"":null}".Length))
        ' Otherwise the answer is the framework's wrapper, and "d" holds the object.
        Return CType(pSerializador.Deserialize(Of Dictionary(Of String, Object))(r)("d"), Dictionary(Of String, Object))
    End Function

    ''' <summary>The value ("d") of the JSON answer of an ajax method (a list as an array).</summary>
    ''' <summary>
    ''' The process page of activity aAg, opened as the lists open it (primerVistazoSelecionar
    ''' issues its address).
    ''' </summary>
    Private Shared Function pAbrirDesdeLista(ByVal aAg As String, ByVal aCookies As CookieContainer) As String
        ' The answer is an array whose element 1 is a script that sets location.href.
        Dim r As Object() = pD(Post("/ajxtool.asmx/primerVistazoSelecionar", "{""ag"":""" & aAg & """,""modo"":0,""busqueda"":0,""URLOrigen"":""""}", True, aCookies))
        ' The ./ path is taken from the script and fetched; if nothing matches, the site root is
        ' fetched.
        Return [Get]("/" & Regex.Match(CStr(r(1)), "location\.href='\./([^']*)'").Groups(1).Value, aCookies)
    End Function

    ''' <summary>
    ''' Parses an ajax answer and returns its "d", whatever its type.
    ''' </summary>
    Private Shared Function pD(ByVal aJson As String) As Object
        Dim d As Object = pSerializador.Deserialize(Of Dictionary(Of String, Object))(aJson)("d")
        ' ArrayList is turned into an array so that the tests can index it and use Single.
        If TypeOf d Is ArrayList Then Return CType(d, ArrayList).ToArray()
        Return d
    End Function

    ''' <summary>The text of a form post's XML answer (&lt;string&gt;).</summary>
    Private Shared Function pTextoXml(ByVal aXml As String) As String
        ' Both the full <string>…</string> form and the self-closing <string/> match; the second
        ' leaves group 1 empty, so the result is "".
        Return HttpUtility.HtmlDecode(Regex.Match(aXml, "<string[^>]*>(.*)</string>|<string[^>]*/>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    Private Shared Function pBifurcaciones(ByVal aToken As String, ByVal aIdAgenda As String) As Dictionary(Of String, Object)
        ' The visible branches for the token's user, as a dictionary.
        Dim r = pWS("WSProceso_BifurcacionesVisibles", "{""aControlInfo"":""" & aToken & """,""aIdAgenda"":""" & aIdAgenda & """}")
        ' When the list is missing, valuearr stays Nothing.
        If r("valuearr") IsNot Nothing Then r("valuearr") = CType(r("valuearr"), ArrayList).ToArray()
        Return r
    End Function

    Private Shared Function pAvanzar(ByVal aToken As String, ByVal aIdAgenda As String, ByVal aBifurcacion As String, Optional ByVal aRespuesta As String = "") As Dictionary(Of String, Object)
        ' Empty aRespuesta is the default, for branches that ask no answer.
        Return pWS("WSProceso_AvanzarProceso", "{""aControlInfo"":""" & aToken & """,""aIdAgenda"":""" & aIdAgenda & """,""aIdBifurcacion"":""" & aBifurcacion & """,""aRespuesta"":""" & aRespuesta & """}")
    End Function

    Private Shared Function pJsonSiguiente(ByVal aFecha As String, ByVal aTipo As String, ByVal aProceso As String, ByVal aCopiarParticipantes As Boolean) As String
        ' aIdentif is fixed to activity 7's page, which the caller must have opened in the same
        ' session. The time is 10:00, the length 30 minutes, and CopyP is written as a lowercase
        ' JSON boolean.
        Return "{""aIdentif"":""WFProceso7"",""nw"":false,""aFecha"":""" & aFecha & """,""aHora"":""10:00"",""aDur"":""00:30"",""aTpAg"":""" & aTipo & """,""aTpPr"":""" & aProceso & """,""aAsunto"":""Siguiente"",""CopyP"":" & aCopiarParticipantes.ToString.ToLower & "}"
    End Function

    ''' <summary>
    ''' A new activity of process aProceso, today, the next one of the sample activity 7 (whose
    ''' page it opens), as its page's "next activity" makes it; with aCopiarParticipantes, Ana
    ''' takes part.
    ''' </summary>
    Private Shared Function pNuevaActividad(ByVal aCookies As CookieContainer, ByVal aProceso As Integer, Optional ByVal aCopiarParticipantes As Boolean = False) As String
        ' Activity 7's page is opened first so that its session key exists.
        pAbrirDesdeLista("7", aCookies)
        ' Type 5 is the activity type every new process activity here uses.
        Dim r As String = Post("/ajxtool.asmx/NuevaActividadSiguiente", pJsonSiguiente(Date.Today.ToString("dd/MM/yyyy"), "5", aProceso.ToString, aCopiarParticipantes), True, aCookies)
        ' The answer contains the new activity's process page address, with its id.
        Dim m As Match = Regex.Match(r, "WFProceso\.aspx\?Id=(\d+)")
        ' On failure the message is the whole answer.
        Assert.True(m.Success, r)
        Return m.Groups(1).Value
    End Function

    ''' <summary>
    ''' A new record of the sample form ej_ficha.calculos, saved on the form page (its amount is
    ''' the form's calculation, units by price).
    ''' </summary>
    Private Shared Function pNuevaFicha(ByVal aCookies As CookieContainer, ByVal aUnidades As String, ByVal aPrecio As String) As String
        ' The name is unique, so the saved record can be found by it.
        Dim nombre As String = "Ficha " & Guid.NewGuid.ToString("N")
        Dim url As String = "/WFFormulario.aspx?form=ej_ficha.calculos"
        ' WFFormulario_Tocado marks the form as changed, and the .x/.y pair presses the image
        ' button that saves it.
        pPostBack(url, [Get](url, aCookies), aCookies, {"TXT_ej_ficha_calculos__nombre", nombre, "TXT_ej_ficha_calculos__unidades", aUnidades, "TXT_ej_ficha_calculos__precio", aPrecio,
                                                       "WFFormulario_Tocado", "1", "FORM_ButtonGuardarFormej_ficha_calculos0.x", "1", "FORM_ButtonGuardarFormej_ficha_calculos0.y", "1"})
        ' The new record's id, found by its unique name.
        Dim id As String = pEscalar("SELECT ID FROM EJ_FICHA WHERE NOMBRE = @p0", nombre)
        ' "" would mean the save did not happen.
        Assert.NotEqual("", id)
        Return id
    End Function

    ''' <summary>
    ''' A new kind of process, saved on the page of its diagram form; the page is then opened for
    ''' it, so that its diagram can be edited (the session key of the page).
    ''' </summary>
    Private Shared Function pNuevoCatalogoProceso(ByVal aCookies As CookieContainer) As String
        ' A unique name finds the new process after the save.
        Dim nombre As String = "Proceso " & Guid.NewGuid.ToString("N")
        Dim url As String = "/WFFormulario.aspx?form=wf_catalogproceso.diagrama"
        ' The same save as pNuevaFicha, on the diagram form with only the name filled.
        pPostBack(url, [Get](url, aCookies), aCookies, {"TXT_wf_catalogproceso_diagrama__nombre", nombre, "WFFormulario_Tocado", "1",
                                                       "FORM_ButtonGuardarFormwf_catalogproceso_diagrama0.x", "1", "FORM_ButtonGuardarFormwf_catalogproceso_diagrama0.y", "1"})
        ' The new process's id, found by its unique name.
        Dim id As String = pEscalar("SELECT ID FROM WF_CATALOGPROCESO WHERE NOMBRE = @p0", nombre)
        ' "" would mean the save did not happen.
        Assert.NotEqual("", id)
        ' Opening the saved record registers the key WFFormulario_wf_catalogproceso_diagrama_ and
        ' the id, which pDiagrama sends, and shows the graph script.
        Assert.Contains("jointWF_newGraph(", [Get](url & "&id=" & id, aCookies))
        Return id
    End Function

    ''' <summary>A diagram method on the field "diagrama" of the diagram form of process aProceso.</summary>
    Private Shared Function pDiagrama(ByVal aCookies As CookieContainer, ByVal aProceso As String, ByVal aMetodo As String, ByVal aParametros As String) As String
        ' fCont names the form, cpCont the process, idVsesion the page's session key and cCont the
        ' diagram field; aParametros is added as the last members of the JSON object.
        Return CStr(pD(Post("/ajxtool.asmx/" & aMetodo, "{""fCont"":""wf_catalogproceso.diagrama"",""cpCont"":""" & aProceso & """,""idVsesion"":""WFFormulario_wf_catalogproceso_diagrama_" & aProceso & """,""cCont"":""diagrama""," & aParametros & "}", True, aCookies)))
    End Function

    Private Shared Function pNodo(ByVal aJson As String) As Dictionary(Of String, Object)
        ' Parses a node that a diagram method returned as JSON text.
        Return pSerializador.Deserialize(Of Dictionary(Of String, Object))(aJson)
    End Function

    ''' <summary>
    ''' Posts page aHtml back to aUrl as its form would: its hidden, text and text area fields,
    ''' with aCampos (name, value, name, value...) over them.
    ''' </summary>
    Private Shared Function pPostBack(ByVal aUrl As String, ByVal aHtml As String, ByVal aCookies As CookieContainer, ByVal aCampos As String()) As String
        ' Later names overwrite earlier ones, so aCampos wins over the page's own values.
        Dim campos As New Dictionary(Of String, String)
        ' Each input tag is read whole; its attributes must use double quotes to be seen.
        For Each m As Match In Regex.Matches(aHtml, "<input[^>]*>")
            Dim tipo As String = Regex.Match(m.Value, "type=""([^""]*)""").Groups(1).Value
            ' Only hidden and text inputs are kept, so no submit or image button is pressed unless
            ' aCampos names it; inputs with no type are skipped too.
            If tipo <> "hidden" AndAlso tipo <> "text" Then Continue For
            Dim nombre As Match = Regex.Match(m.Value, "name=""([^""]*)""")
            ' An input with no value is sent as "".
            If nombre.Success Then campos(HttpUtility.HtmlDecode(nombre.Groups(1).Value)) = HttpUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        ' Only text areas whose content has no '<' match; their text is decoded and trimmed.
        For Each m As Match In Regex.Matches(aHtml, "<textarea[^>]*name=""([^""]*)""[^>]*>([^<]*)</textarea>")
            campos(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value).Trim()
        Next
        ' aCampos alternates names and values, so its length must be even.
        For i As Integer = 0 To aCampos.Length - 1 Step 2
            campos(aCampos(i)) = aCampos(i + 1)
        Next
        ' Sent form-encoded, with names and values URL-encoded.
        Return Post(aUrl, String.Join("&", campos.Select(Function(c) HttpUtility.UrlEncode(c.Key) & "=" & HttpUtility.UrlEncode(c.Value))), False, aCookies)
    End Function

    ''' <summary>
    ''' A multipart post of fields aCampos and one text file by name in aFicheros (its content is
    ''' "contenido de " and its name), each under its own part name or aParte.
    ''' </summary>
    Private Shared Function pSubir(ByVal aRuta As String, ByVal aCampos As Dictionary(Of String, String), ByVal aFicheros As String(), ByVal aCookies As CookieContainer, Optional ByVal aParte As String = Nothing) As String
        ' A fresh boundary for each post.
        Dim limite As String = "----" & Guid.NewGuid.ToString("N")
        Dim cuerpo As New Text.StringBuilder
        For Each c In aCampos
            ' Each field is one part with its name and value.
            cuerpo.Append("--" & limite & vbCrLf & "Content-Disposition: form-data; name=""" & c.Key & """" & vbCrLf & vbCrLf & c.Value & vbCrLf)
        Next
        For i As Integer = 0 To aFicheros.Length - 1
            ' Files go under aParte when given, else under f0, f1 and so on; each file's content
            ' is "contenido de " and its name.
            cuerpo.Append("--" & limite & vbCrLf & "Content-Disposition: form-data; name=""" & If(aParte, "f" & i) & """; filename=""" & aFicheros(i) & """" & vbCrLf _
                          & "Content-Type: text/plain" & vbCrLf & vbCrLf & "contenido de " & aFicheros(i) & vbCrLf)
        Next
        ' The closing boundary ends the body.
        cuerpo.Append("--" & limite & "--" & vbCrLf)
        Dim req As HttpWebRequest = CType(WebRequest.Create(Host & aRuta), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "multipart/form-data; boundary=" & limite
        req.CookieContainer = aCookies
        ' The body is sent as UTF-8.
        Dim datos As Byte() = Text.Encoding.UTF8.GetBytes(cuerpo.ToString)
        Using s As IO.Stream = req.GetRequestStream()
            s.Write(datos, 0, datos.Length)
        End Using
        ' GetResponse throws a WebException on an error status, so only successful answers are
        ' read.
        Using r As WebResponse = req.GetResponse(), lector As New IO.StreamReader(r.GetResponseStream())
            Return lector.ReadToEnd()
        End Using
    End Function

    Private Shared Function pFaseActual(ByVal aIdAgenda As String) As String
        ' The open row (FECHAHORA null) comes first; failing that, the newest row. With rows of
        ' phase 1 closed and phase 2 open, the result is "2".
        Return pEscalar("SELECT IDCATALOGFASE FROM WF_HISTORIALPROCESO WHERE IDAGENDA = @p0 ORDER BY (FECHAHORA IS NULL) DESC, ID DESC LIMIT 1", CInt(aIdAgenda))
    End Function

    ''' <summary>
    ''' A value of the database as text ("" for none), read in-process through the program's own
    ''' common area (the settings of the tests' configuration file, as the test host gives it).
    ''' </summary>
    Private Shared Function pEscalar(ByVal aSQL As String, ByVal ParamArray aParametros As Object()) As String
        ' The engine's start-up writes its message here when it fails.
        Dim mensaje As String = String.Empty
        Dim ajustes As New Specialized.NameValueCollection()
        Dim config As New Xml.XmlDocument()
        ' The settings are read from the test host's configuration file on each call.
        config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        For Each add As Xml.XmlElement In config.SelectNodes("/configuration/appSettings/add")
            ajustes(add.GetAttribute("key")) = add.GetAttribute("value")
        Next
        ' Each call starts the program's engine, with its own database connection.
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(ajustes, mensaje)
        ' If the engine does not start, the failure shows its message.
        Assert.True(com IsNot Nothing, mensaje)
        Try
            ' The parameters fill @p0, @p1 and so on, in order.
            Dim v As Object = com.BaseDatos.Escalar(aSQL, aParametros)
            ' A null or DBNull value gives "". Numbers are read with the invariant culture, so
            ' 12.5 reads 12.50, not 12,50.
            Return If(v Is Nothing OrElse IsDBNull(v), String.Empty, Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))
        Finally
            ' The connection is closed even when the query fails.
            com.BaseDatos.Cerrar()
        End Try
    End Function

#End Region

End Class
