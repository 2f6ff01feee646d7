' Integration tests drive the mobile web service over HTTP the way the app does, checking sign-in,
' agenda reads and actions, contacts, clients and holiday records against the sample data. Each
' test gets a session from the shared Sesiones fixture or opens a fresh one through Entrar. It
' then calls methods through Llamar and unpacks the answer with Tabla, Fila, Resultado or Ids.
' Activities a test needs come from Crear and are cancelled with Cancelar in a Finally block, so
' later runs and other tests see the same lists. Tests that log out use their own session, because
' logging out a fixture session would break the tests that share it.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The mobile API (Service.asmx through _WebservicesIntegradoPlan.MyClass), called as the app
''' calls it: a JSON POST to /Service.asmx/&lt;Method&gt;, the session kept in its cookie. The ...14
''' methods work on the session that Login14 opens; the others on the token that Login hands out.
''' The activities a test needs it creates itself, on days of 2031, and cancels at the end.
''' </summary>
Public Class MovilTests
    Implements IClassFixture(Of MovilTests.Sesiones)

    ''' <summary>
    ''' xUnit builds one Sesiones for the whole class and hands it to every test through the
    ''' constructor, so sessions opened here outlive a single test and are logged out only when the
    ''' fixture is disposed.
    ''' </summary>
    Private ReadOnly pSesiones As Sesiones

    Public Sub New(ByVal aSesiones As Sesiones)
        pSesiones = aSesiones
    End Sub

#Region " J9 sign-in "

    <Fact>
    Public Sub J9_Login14_opens_a_session_that_Init14_and_ComprobarVersion14_serve()
        Dim c As CookieContainer = Nothing
        ' Uses the shared session; this test only reads, so it leaves the session open for the
        ' other tests.
        Dim tk As String = EnSesion("agarcia", c)
        Dim u As JObject = Fila(Llamar("Init14", c, "token", tk))
        Assert.Equal("agarcia", u.Value(Of String)("alias"))
        ' Contract 2 is the contract of this user, and the other tests check the creator and
        ' holiday contract against this same value.
        Assert.Equal(2, u.Value(Of Integer)("idcontrato"))

        ' versions compare by their numbers; the oldest allowed is MOVIL_VERSION_MINIMA (1.0)
        Assert.Equal("0", Resultado(Llamar("ComprobarVersion14", c, "versionyBuild", "0.9 (120)")))
        ' A bare major.minor with no build in parentheses is accepted as well as the longer form.
        Assert.Equal("1", Resultado(Llamar("ComprobarVersion14", c, "versionyBuild", "1.0")))
        ' Numeric comparison matters here: minor 10 is above minor 0, so 1.10.2 passes where a
        ' text comparison would not settle it the same way.
        Assert.Equal("1", Resultado(Llamar("ComprobarVersion14", c, "versionyBuild", "1.10.2 (35)")))
    End Sub

    <Fact>
    Public Sub J9_Login_hands_out_a_token_that_Init_takes_until_Logout()
        ' No cookies are passed, so only the token returned in resultado links the later calls to
        ' this sign-in.
        Dim tk As String = Resultado(Llamar("Login", Nothing, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 1))
        Assert.Equal("lmartin", Fila(Llamar("Init", Nothing, "token", tk)).Value(Of String)("alias"))
        Assert.Equal("1", Resultado(Llamar("Logout", Nothing, "token", tk)))
        ' The same token, once logged out, is answered with a refusal row rather than an HTTP
        ' error, so the test reads resultado and mensaje.
        Dim r As JObject = Fila(Llamar("Init", Nothing, "token", tk))
        Assert.Equal("-1", r.Value(Of String)("resultado"))
        Assert.Equal("El token es incorrecto", r.Value(Of String)("mensaje"))
    End Sub

    <Fact>
    Public Sub J9_the_14_methods_serve_a_token_of_Login_without_a_session()
        Dim tk As String = Resultado(Llamar("Login", Nothing, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 1))
        Assert.Equal("lmartin", Fila(Llamar("Init14", Nothing, "token", tk)).Value(Of String)("alias"))
        ' Comparing the whole serialised answers shows that Resumen14 gives exactly what Resumen13
        ' gives for a Login token with no session cookie.
        Assert.Equal(Llamar("Resumen13", Nothing, "token", tk, "idDinamico", -1).ToString(), Llamar("Resumen14", Nothing, "token", tk, "idDinamico", -1).ToString())
        Assert.Equal("1", Resultado(Llamar("Logout14", Nothing, "token", tk)))
        ' Logout14 also invalidates the token for the older Init method.
        Assert.Equal("-1", Resultado(Llamar("Init", Nothing, "token", tk)))
    End Sub

    <Theory>
    <InlineData("agarcia", "otra", "Usuario o contraseña incorrectos")>
    <InlineData("nadie", "nadie", "El usuario no existe")>
    <InlineData("mruiz", "mruiz", "El usuario no tiene acceso a la aplicación")>
    Public Sub J9_Login_refuses_a_wrong_password_an_unknown_user_and_one_without_contract(ByVal aUsuario As String, ByVal aPassword As String, ByVal aMensaje As String)
        ' Each refusal comes back as a one-row table with resultado -1 and a message, never as a
        ' token.
        Dim r As JObject = Fila(Llamar("Login", Nothing, "parametro1", aUsuario, "parametro2", aPassword, "parametro3", 1))
        Assert.Equal("-1", r.Value(Of String)("resultado"))
        Assert.Equal(aMensaje, r.Value(Of String)("mensaje"))
    End Sub

    <Fact>
    Public Sub J9_Logout14_ends_the_session_and_the_tokens_of_the_users_devices()
        ' a device signed in, one given its push token later (both recorded with their token), a
        ' token without device, and the session that logs out
        Dim tkDispositivo As String = Resultado(Llamar("Login13", Nothing, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 2,
            "deviceToken", "push", "udid", "movil-" & Guid.NewGuid().ToString("N"), "nombreDispositivo", "Tableta"))
        ' This token gets its push token afterwards through TokenDispositivo rather than at
        ' sign-in.
        Dim tkPush As String = Resultado(Llamar("Login", Nothing, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 1))
        ' A fresh udid on each run keeps the device record from colliding with ones left by
        ' earlier runs.
        Assert.Equal("1", Resultado(Llamar("TokenDispositivo", Nothing, "token", tkPush, "tokenDispositivo", "push", "udid", "movil-" & Guid.NewGuid().ToString("N"))))
        ' This token never has a push token, and it is the one expected to survive the Logout14
        ' below.
        Dim tkSinDispositivo As String = Resultado(Llamar("Login", Nothing, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 1))
        Dim c As CookieContainer = Nothing
        ' Entrar rather than EnSesion, because this session is logged out below and must not be a
        ' shared one.
        Dim tk As String = Entrar("lmartin", c)
        ' A blank udid is refused, so this session records no device of its own.
        Assert.Equal("-1", Resultado(Llamar("TokenDispositivo14", c, "token", tk, "tokenDispositivo", "push", "udid", " ")))

        Assert.Equal("1", Resultado(Llamar("Logout14", c, "token", tk)))
        ' Raw text is checked because after Logout14 the answer may not hold a Table for Fila to
        ' read; the alias must simply be absent.
        Assert.DoesNotContain("lmartin", Post("/Service.asmx/Init14", "{""token"":""" & tk & """}", True, c))
        Assert.Equal("-1", Resultado(Llamar("Init", Nothing, "token", tk)))
        ' The tokens tied to the push value "push" end with the session, whichever way they got
        ' their device token.
        Assert.Equal("-1", Resultado(Llamar("Init", Nothing, "token", tkDispositivo)))
        Assert.Equal("-1", Resultado(Llamar("Init", Nothing, "token", tkPush)))
        ' The token without a device is left alone, so Logout14 only reaches tokens recorded with
        ' a device token.
        Assert.Equal("lmartin", Fila(Llamar("Init", Nothing, "token", tkSinDispositivo)).Value(Of String)("alias"))
    End Sub

#End Region

#Region " J10 agenda reads "

    <Fact>
    Public Sub J10_Resumen14_counts_what_Lista14_and_NumeroNotificaciones14_list()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim resumen As List(Of JObject) = Tabla(Llamar("Resumen14", c, "token", tk, "idDinamico", -1))
        ' The summary always answers lists 0 to 6 in this order; a missing or extra list fails
        ' here before the per-list checks.
        Assert.Equal({0, 1, 2, 3, 4, 5, 6}, resumen.Select(Function(l) l.Value(Of Integer)("idlista")).ToArray())
        For Each l As JObject In resumen
            Dim filas As List(Of JObject) = Tabla(Llamar("Lista14", c, "token", tk, "idLista", l.Value(Of Integer)("idlista")))
            Assert.Equal(l.Value(Of Integer)("numero"), filas.Count)
            ' nuevas counts only the rows still unread, those with visto 0.
            Assert.Equal(l.Value(Of Integer)("nuevas"), filas.Where(Function(f) f.Value(Of Integer)("visto") = 0).Count())
        Next
        ' idDinamico 4 narrows the summary to list 4, whose count is the unread number
        ' NumeroNotificaciones14 must match.
        Dim sinLeer As Integer = Fila(Llamar("Resumen14", c, "token", tk, "idDinamico", 4)).Value(Of Integer)("numero")
        Assert.Equal(sinLeer, Fila(Llamar("NumeroNotificaciones14", c, "token", tk)).Value(Of Integer)("numero"))
        ' A list id outside 0 to 6 is refused with -1 rather than answered empty.
        Assert.Equal("-1", Resultado(Llamar("Lista14", c, "token", tk, "idLista", 9)))
    End Sub

    <Fact>
    Public Sub J10_Detalle14_shows_the_activity_and_marks_it_read()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310303)
        Try
            ' Action 7 puts the new activity in list 4, so the read mark set by Detalle14 has
            ' something to clear.
            Assert.Equal("1", Resultado(Llamar("Accion14", c, "token", tk, "idElemento", id, "Accion", 7)))
            Assert.Contains(id, Ids(Llamar("Lista14", c, "token", tk, "idLista", 4)))

            Dim d As JObject = Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString()))
            Assert.Equal("Sala 2", d.Value(Of String)("lugar"))
            ' The hour is stored as hhmm, so the 16:30 sent by Crear reads back as 1630.
            Assert.Equal(1630, d.Value(Of Integer)("hora"))
            ' Detalle14 answers visto as it stood before this call; the read mark it sets shows
            ' only in the next Lista14.
            Assert.Equal(0, d.Value(Of Integer)("visto"))
            Assert.DoesNotContain(id, Ids(Llamar("Lista14", c, "token", tk, "idLista", 4)))
        Finally
            Cancelar(c, tk, id)
        End Try
    End Sub

    <Fact>
    Public Sub J10_Detalle14_refuses_an_activity_the_user_is_not_in_or_that_does_not_exist()
        Dim cOtro As CookieContainer = Nothing
        Dim tkOtro As String = EnSesion("lmartin", cOtro)
        ' The other user creates the activity, so the user checked below is neither its creator
        ' nor a participant.
        Dim ajena As Integer = Crear(cOtro, tkOtro, 20310304)
        Try
            Dim c As CookieContainer = Nothing
            Dim tk As String = EnSesion("agarcia", c)
            Dim r As JObject = Fila(Llamar("Detalle14", c, "token", tk, "idElem", ajena.ToString()))
            Assert.Equal("-1", r.Value(Of String)("resultado"))
            Assert.Equal("No tiene acceso a la actividad", r.Value(Of String)("mensaje"))
            ' Visibilidad14 answers visible 0 instead of a refusal message, unlike the three calls
            ' around it.
            Assert.Equal(0, Fila(Llamar("Visibilidad14", c, "token", tk, "idelemento", ajena)).Value(Of Integer)("visible"))
            Assert.Equal("No tiene acceso a la actividad", Fila(Llamar("Fases14", c, "agenda", ajena, "token", tk)).Value(Of String)("mensaje"))
            ' documentacionAgenda takes no token and relies on the cookie session alone.
            Assert.Equal("No tiene acceso a la actividad", Fila(Llamar("documentacionAgenda", c, "idElemento", ajena)).Value(Of String)("mensaje"))
            ' An unknown id is echoed in the message, which tells it apart from an activity that
            ' exists but is not the user's.
            Assert.Equal("No existe la actividad (987654)", Fila(Llamar("Detalle14", c, "token", tk, "idElem", "987654")).Value(Of String)("mensaje"))
        Finally
            Cancelar(cOtro, tkOtro, ajena)
        End Try
    End Sub

    <Fact>
    Public Sub J10_Agenda14_and_AgendaLista14_show_the_days_with_activities()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310305)
        Try
            ' Single fails if the day appears twice or not at all, so this also checks one row per
            ' day; pendientes 1 assumes the user has no other activity that day.
            Dim dia As JObject = Tabla(Llamar("Agenda14", c, "token", tk, "FechIni", 20310301)).Single(Function(x) x.Value(Of Integer)("fecha") = 20310305)
            Assert.Equal(1, dia.Value(Of Integer)("pendientes"))
            Assert.Contains(id, Ids(Llamar("AgendaLista14", c, "token", tk, "Fecha", 20310305)))
        Finally
            Cancelar(c, tk, id)
        End Try
        ' Checked after the Finally so the cancelled activity is already gone: a day with only
        ' cancelled activities is not listed.
        Assert.DoesNotContain(Tabla(Llamar("Agenda14", c, "token", tk, "FechIni", 20310301)), Function(x) x.Value(Of Integer)("fecha") = 20310305)
    End Sub

    <Fact>
    Public Sub J10_Pestanas14_and_Datos14_answer_the_tabs_and_the_screens()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' The tab keys must come in exactly this order, since the arrays are compared element by
        ' element.
        Assert.Equal({"RESUMEN", "AGENDA", "LISTAS", "CONTACTOS", "CLIENTES", "VACACIONES"},
                     Tabla(Llamar("Pestanas14", c, "token", tk)).Select(Function(x) x.Value(Of String)("clave")).ToArray())
        Assert.Equal("Hotel Mirador", Fila(Llamar("Datos14", c, "token", tk, "tipoPantalla", "contacto", "id", 3)).Value(Of String)("nbcliente"))
        ' An unknown screen type is refused with -1 rather than answered empty.
        Assert.Equal("-1", Resultado(Llamar("Datos14", c, "token", tk, "tipoPantalla", "otra", "id", 3)))
    End Sub

    <Fact>
    Public Sub J10_ObtenerDatos_signs_in_from_its_XML_and_answers_the_pending_activities()
        ' A real container instead of Nothing, because ObtenerDatos opens its session in these
        ' cookies and the following calls reuse it.
        Dim c As New CookieContainer()
        Dim xml As String = "<datos><parametro><nombre>usuario</nombre><valor>lmartin</valor></parametro>" _
            & "<parametro><nombre>password</nombre><valor>lmartin</valor></parametro></datos>"
        ' The user and password come from the XML, not from a token, so this single call both
        ' signs in and answers.
        Dim pendientes As Integer() = Ids(Llamar("ObtenerDatos", c, "idElemento", "1033", "datosXML", xml))
        ' the session it opened lists the same: the pending activities are those of lists 0 to 3
        Dim listas As New List(Of Integer)
        For l As Integer = 0 To 3
            ' An empty token makes Lista14 fall back on the cookie session that ObtenerDatos
            ' opened.
            listas.AddRange(Ids(Llamar("Lista14", c, "token", "", "idLista", l)))
        Next
        ' Logging out before the asserts means the session is closed even when an assert below
        ' fails.
        Llamar("Logout14", c, "token", "")
        Assert.NotEmpty(pendientes)
        Assert.Equal(listas.OrderBy(Function(x) x), pendientes.OrderBy(Function(x) x))
        ' A session that holds the token of Login but no data of its own is answered nothing.
        c = New CookieContainer()
        Llamar("Login", c, "parametro1", "lmartin", "parametro2", "lmartin", "parametro3", 1)
        ' Raw text is compared so that nothing written before the {"d":null} trailer can go
        ' unnoticed, which Llamar would not show.
        Assert.Equal("{""d"":null}", Post("/Service.asmx/ObtenerDatos", "{""idElemento"":""1001"",""datosXML"":""""}", True, c))
    End Sub

#End Region

#Region " J11 agenda actions "

    <Fact>
    Public Sub J11_crearAgenda14_stores_the_activity_with_the_client_of_its_project()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' Project 3 is given so the client can be checked as taken from the project, not from the
        ' request.
        Dim id As Integer = Crear(c, tk, 20310307, aProyecto:=3)
        Try
            Dim d As JObject = Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString()))
            Assert.Equal(20310307, d.Value(Of Integer)("fecha"))
            ' The duration "1:30" that Crear sends is stored in minutes: 1 hour times 60 plus 30
            ' gives 90.
            Assert.Equal(90, d.Value(Of Integer)("duracionestimada"))
            Assert.Equal(3, d.Value(Of Integer)("idproyecto"))
            Assert.Equal(2, d.Value(Of Integer)("idcliente"))
            ' The creator is the contract of the signed-in user, contract 2 as Init14 shows.
            Assert.Equal(2, d.Value(Of Integer)("idcreador"))
            Assert.Equal(1, d.Value(Of Integer)("participo"))
        Finally
            Cancelar(c, tk, id)
        End Try
    End Sub

    <Theory>
    <InlineData(20310307, 2460, 1, 0, "La hora no es correcta (2460)")>
    <InlineData(20310231, 1630, 1, 0, "La fecha no es correcta (20310231)")>
    <InlineData(20310307, 1630, 99, 0, "El tipo de actividad no existe (99)")>
    <InlineData(20310307, 1630, 1, 99, "El proyecto no está disponible (99)")>
    Public Sub J11_crearAgenda14_refuses_a_wrong_hour_date_kind_or_project(ByVal aFecha As Integer, ByVal aHora As Integer, ByVal aTipo As Integer, ByVal aProyecto As Integer, ByVal aMensaje As String)
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' An empty duration is sent so that only the field under test can cause the refusal.
        Dim r As JObject = Fila(Llamar("crearAgenda14", c, "token", tk, "fecha", aFecha, "hora", aHora, "duracionEstimada", "", "proyecto", aProyecto,
            "asunto", "No se crea", "lugar", "", "descripcion", "", "tipo", aTipo, "origen", 0))
        Assert.Equal("-1", r.Value(Of String)("resultado"))
        Assert.Equal(aMensaje, r.Value(Of String)("mensaje"))
    End Sub

    <Fact>
    Public Sub J11_crearAgenda14_with_an_origin_follows_it_with_its_participants_as_a_phase()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim siguiente As Integer = Crear(c, tk, 20310310, aOrigen:=2)
        Try
            ' Origin 2 is recorded as the previous activity of the new one.
            Assert.Equal(2, Fila(Llamar("Detalle14", c, "token", tk, "idElem", siguiente.ToString())).Value(Of Integer)("idagendaanterior"))
            Dim p As List(Of JObject) = Tabla(Llamar("Participantes14", c, "token", tk, "idElemento", siguiente))
            ' Sorted contract lists are compared, so the participants of activity 2 are copied
            ' whatever order either answer uses.
            Assert.Equal(Contratos(Tabla(Llamar("Participantes14", c, "token", tk, "idElemento", 2))), Contratos(p))
            ' Of the copied participants only the signed-in user, contract 2, is marked as
            ' creator.
            Assert.Equal({2}, p.Where(Function(x) x.Value(Of Integer)("creador") = 1).Select(Function(x) x.Value(Of Integer)("idcontrato")).ToArray())

            Dim fases As List(Of JObject) = Tabla(Llamar("Fases14", c, "agenda", siguiente, "token", tk))
            ' The phase chain runs from the origin to the new activity in that order, and the
            ' second entry is flagged as the current phase.
            Assert.Equal({2, siguiente}, fases.Select(Function(x) x.Value(Of Integer)("idagenda")).ToArray())
            Assert.Equal(1, fases(1).Value(Of Integer)("actual"))
            Assert.Equal(1, Fila(Llamar("Visibilidad14", c, "token", tk, "idelemento", siguiente)).Value(Of Integer)("fases"))
        Finally
            Cancelar(c, tk, siguiente)
        End Try
    End Sub

    <Fact>
    Public Sub J11_Accion14_finishes_and_reopens_as_consultarAccion14_and_Boton14_allow()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310312)
        Try
            ' consultarAccion14 tells whether an action is allowed before it is taken: 1 while the
            ' activity is open.
            Assert.Equal("1", Resultado(Llamar("consultarAccion14", c, "token", tk, "idElem", id, "Accion", 1)))
            Assert.Equal("1", Resultado(Llamar("Accion14", c, "token", tk, "idElemento", id, "Accion", 1)))
            Assert.Equal(1, Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString())).Value(Of Integer)("estado"))
            ' A finished activity appears in list 6.
            Assert.Contains(id, Ids(Llamar("Lista14", c, "token", tk, "idLista", 6)))

            ' Once finished, action 1 is no longer allowed, and reopening (action 2) becomes the
            ' enabled button.
            Assert.Equal("0", Resultado(Llamar("consultarAccion14", c, "token", tk, "idElem", id, "Accion", 1)))
            Dim reabrir As JObject = Tabla(Llamar("Boton14", c, "token", tk, "idelemento", id)).Single(Function(x) x.Value(Of Integer)("idaccion") = 2)
            Assert.Equal(1, reabrir.Value(Of Integer)("habilitado"))
            Assert.Equal("1", Resultado(Llamar("Accion14", c, "token", tk, "idElemento", id, "Accion", 2)))
            ' Reopening returns the state from 1 to 0.
            Assert.Equal(0, Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString())).Value(Of Integer)("estado"))
        Finally
            Cancelar(c, tk, id)
        End Try
    End Sub

    <Fact>
    Public Sub J11_only_the_creator_cancels_and_a_cancelled_activity_takes_no_action_or_answer()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310314, aOrigen:=2)
        Dim cOtro As CookieContainer = Nothing
        Dim tkOtro As String = EnSesion("lmartin", cOtro)
        ' Action 10 is the one Cancelar uses; from a user other than the creator it is refused
        ' with resultado 0.
        Dim r As JObject = Fila(Llamar("Accion14", cOtro, "token", tkOtro, "idElemento", id, "Accion", 10))
        Assert.Equal("0", r.Value(Of String)("resultado"))
        Assert.Equal("Sólo quien creó la actividad puede anularla", r.Value(Of String)("mensaje"))

        Assert.Equal("1", Resultado(Llamar("Accion14", c, "token", tk, "idElemento", id, "Accion", 10)))
        ' A cancelled activity has state 3; no Finally is needed because the test cancels it
        ' itself.
        Assert.Equal(3, Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString())).Value(Of Integer)("estado"))
        Assert.Equal("0", Resultado(Llamar("Accion14", c, "token", tk, "idElemento", id, "Accion", 1)))
        ' After cancelling, both actions and answers are refused with 0.
        Assert.Equal("0", Resultado(Llamar("Respuesta14", c, "token", tk, "agenda", id.ToString(), "fecha", "", "texto", "Tarde")))
    End Sub

    <Fact>
    Public Sub J11_Respuesta14_stores_the_answer_that_RespuestaAgendas14_lists()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310317)
        Try
            ' The date text "yyyy-mm-dd hh:mm" is split into two stored numbers: for example 10:15
            ' becomes hora 1015.
            Assert.Equal("1", Resultado(Llamar("Respuesta14", c, "token", tk, "agenda", id.ToString(), "fecha", "2026-01-02 10:15", "texto", "Confirmo la sala")))
            ' A text of only spaces is refused with 0, so exactly one answer is stored and Fila
            ' below reads it.
            Assert.Equal("0", Resultado(Llamar("Respuesta14", c, "token", tk, "agenda", id.ToString(), "fecha", "", "texto", "  ")))
            Dim r As JObject = Fila(Llamar("RespuestaAgendas14", c, "agenda", id, "token", tk))
            Assert.Equal("Confirmo la sala", r.Value(Of String)("texto"))
            Assert.Equal(20260102, r.Value(Of Integer)("fecha"))
            Assert.Equal(1015, r.Value(Of Integer)("hora"))
            ' propia 1 marks the answer as written by the user who asks.
            Assert.Equal(1, r.Value(Of Integer)("propia"))
        Finally
            Cancelar(c, tk, id)
        End Try
    End Sub

    <Fact>
    Public Sub J11_ActualizarPrioridadTipo14_labels_an_activity_of_the_user_only()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        Dim id As Integer = Crear(c, tk, 20310319)
        Try
            ' Labels are stored as the one text sent, spaces included.
            Assert.Equal("1", Resultado(Llamar("ActualizarPrioridadTipo14", c, "token", tk, "idElemento", id, "etiquetas", "urgente cliente")))
            Dim cOtro As CookieContainer = Nothing
            Dim tkOtro As String = EnSesion("lmartin", cOtro)
            ' The other user is refused, and the labels set above must remain unchanged.
            Assert.Equal("0", Resultado(Llamar("ActualizarPrioridadTipo14", cOtro, "token", tkOtro, "idElemento", id, "etiquetas", "ajena")))
            Assert.Equal("urgente cliente", Fila(Llamar("Detalle14", c, "token", tk, "idElem", id.ToString())).Value(Of String)("etiquetas"))
        Finally
            Cancelar(c, tk, id)
        End Try
    End Sub

    <Fact>
    Public Sub J11_documentacionAgenda_lists_the_documents_of_the_activity()
        Dim c As CookieContainer = Nothing
        ' The document of activity 1 is reached through the administrator's session.
        EnSesion("admin", c)
        Dim d As JObject = Tabla(Llamar("documentacionAgenda", c, "idElemento", 1)).Single(Function(x) x.Value(Of String)("nombre") = "acta_visita.txt")
        Assert.Equal("Administrador del Sistema", d.Value(Of String)("quienincorpora"))
        ' Without cookies there is no session, and the raw answer must not name the file at all.
        Assert.DoesNotContain("acta_visita", Post("/Service.asmx/documentacionAgenda", "{""idElemento"":1}"))
    End Sub

#End Region

#Region " J12 contacts and clients "

    <Fact>
    Public Sub J12_ContactosPlan14_finds_people_by_phone_or_name()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' Terms are separated by semicolons; the phone is matched despite its spaces and the name
        ' fragment despite its accent.
        Dim r As List(Of JObject) = Tabla(Llamar("ContactosPlan14", c, "token", tk, "contactos", "600 000 003;garcía"))
        ' tipo joined to id gives keys such as C3 for a contact and E2 for an employee, sorted so
        ' the order of the answer does not matter.
        Assert.Equal({"C3", "E2"}, r.Select(Function(x) x.Value(Of String)("tipo") & x.Value(Of Integer)("id")).OrderBy(Function(x) x).ToArray())
        ' everyone: the active employees (not Marta, whose contract ended) and the contacts
        Dim todos As List(Of JObject) = Tabla(Llamar("ContactosPlan14", c, "token", tk, "contactos", ""))
        Assert.Contains(todos, Function(x) x.Value(Of String)("apellidos") = "Alonso Gil")
        Assert.DoesNotContain(todos, Function(x) x.Value(Of String)("nombre") = "Marta")
    End Sub

    <Fact>
    Public Sub J12_buscadorClientes_answers_the_clients_and_the_projects_of_the_session()
        Dim c As CookieContainer = Nothing
        EnSesion("agarcia", c)
        Dim r As JToken = Llamar("buscadorClientes", c)
        Assert.Contains(Tabla(r), Function(x) x.Value(Of String)("razonsocial") = "Hotel Mirador")
        ' Projects come in a second table, Table1, beside the clients in Table.
        Dim proyecto As JObject = r("Table1").Children(Of JObject)().Single(Function(x) x.Value(Of Integer)("idproyecto") = 3)
        Assert.Equal("Distribuciones Levante S.A.", proyecto.Value(Of String)("nbcliente"))
        ' Without a session the answer holds no table of any kind.
        Assert.DoesNotContain("Table", Post("/Service.asmx/buscadorClientes", "{}"))
    End Sub

#End Region

#Region " J13 holidays of outside staff "

    <Fact>
    Public Sub J13_holidays_are_recorded_listed_by_phone_and_removed()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' Random seven-digit tails keep runs from finding each other's records; Next gives 1000000
        ' to 9999998, so the phone always has nine digits.
        Dim tel As String = "69" & New Random().Next(1000000, 9999999).ToString()
        ' Spaces go after the third and sixth digit, so 691234567 becomes 691 234 567, which the
        ' lookup must still find.
        Dim conEspacios As String = tel.Substring(0, 3) & " " & tel.Substring(3, 3) & " " & tel.Substring(6)
        ' A successful insert answers the new record's id instead of -1; the two dates are
        ' deliberately sent in different formats.
        Assert.NotEqual("-1", Resultado(Llamar("InsertaVacacionesForaneos14", c, "token", tk, "telefono", tel, "fechaInicio", "2026-12-22", "fechaFin", "20261231")))

        Dim v As JObject = Fila(Llamar("ConsultarVacacionesForaneos14", c, "token", tk, "telefono", conEspacios))
        Assert.Equal(20261222, v.Value(Of Integer)("fechainicio"))
        Assert.Equal(20261231, v.Value(Of Integer)("fechafin"))
        ' The holiday is recorded against the contract of the session user, contract 2.
        Assert.Equal(2, v.Value(Of Integer)("idcontrato"))

        Assert.Equal("1", Resultado(Llamar("EliminaVacacionesForaneos14", c, "token", tk, "telefono", tel)))
        Assert.Empty(Tabla(Llamar("ConsultarVacacionesForaneos14", c, "token", tk, "telefono", tel)))
    End Sub

    <Fact>
    Public Sub J13_InsertaVacacionesForaneos14_without_token_records_for_the_session_user()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("lmartin", c)
        Dim tel As String = "68" & New Random().Next(1000000, 9999999).ToString()
        ' The day-first date 01/02 is read as day 01 of month 02, as the fechainicio check below
        ' shows.
        Dim r As String = Resultado(Llamar("InsertaVacacionesForaneos14", c, "token", "", "telefono", tel, "fechaInicio", "01/02/2027", "fechaFin", "2027-02-05"))
        Try
            Dim v As JObject = Fila(Llamar("ConsultarVacacionesForaneos14", c, "token", tk, "telefono", tel))
            ' The id answered by the insert is the id of the stored row.
            Assert.Equal(r, v.Value(Of String)("id"))
            Assert.Equal(20270201, v.Value(Of Integer)("fechainicio"))
            ' With an empty token the session user's contract, 3, is used.
            Assert.Equal(3, v.Value(Of Integer)("idcontrato"))
        Finally
            Llamar("EliminaVacacionesForaneos14", c, "token", tk, "telefono", tel)
        End Try
    End Sub

    <Fact>
    Public Sub J13_a_holiday_needs_a_phone_and_dates_in_order()
        Dim c As CookieContainer = Nothing
        Dim tk As String = EnSesion("agarcia", c)
        ' The end is compared with the start and refused when earlier.
        Assert.Equal("La fecha de fin es anterior a la de inicio", Fila(Llamar("InsertaVacacionesForaneos14", c, "token", tk, "telefono", "600000009", "fechaInicio", "2026-12-22", "fechaFin", "20261201")).Value(Of String)("mensaje"))
        ' A date that cannot be read is echoed in the message.
        Assert.Equal("La fecha no es correcta (mañana)", Fila(Llamar("InsertaVacacionesForaneos14", c, "token", tk, "telefono", "600000009", "fechaInicio", "mañana", "fechaFin", "20261201")).Value(Of String)("mensaje"))
        Assert.Equal("Falta el teléfono", Fila(Llamar("InsertaVacacionesForaneos14", c, "token", tk, "telefono", " ", "fechaInicio", "2026-12-22", "fechaFin", "20261231")).Value(Of String)("mensaje"))
        ' None of the refused calls left a record for that phone.
        Assert.Empty(Tabla(Llamar("ConsultarVacacionesForaneos14", c, "token", tk, "telefono", "600000009")))
    End Sub

#End Region

#Region " Calls "

    ''' <summary>
    ''' The sessions the tests share, one a user, opened by Login14 when first asked for and ended
    ''' by Logout14 after the last test (a signed-in session holds a connection to the database).
    ''' </summary>
    Public Class Sesiones
        Implements IDisposable

        ''' <summary>
        ''' Keyed by user alias, each entry holding the cookies and the token of one open session.
        ''' </summary>
        Private ReadOnly pAbiertas As New Dictionary(Of String, Tuple(Of CookieContainer, String))

        ''' <summary>
        ''' Opens the session only on the first request for a user; later callers get the same
        ''' cookies and token, so all tests of a user share one sign-in.
        ''' </summary>
        Public Function De(ByVal aUsuario As String, ByRef Cookies As CookieContainer) As String
            If Not pAbiertas.ContainsKey(aUsuario) Then
                Dim c As CookieContainer = Nothing
                Dim tk As String = Entrar(aUsuario, c)
                pAbiertas(aUsuario) = Tuple.Create(c, tk)
            End If
            Cookies = pAbiertas(aUsuario).Item1
            Return pAbiertas(aUsuario).Item2
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Every session opened through De is logged out here, once, after the last test of the
            ' class.
            For Each s As Tuple(Of CookieContainer, String) In pAbiertas.Values
                Llamar("Logout14", s.Item1, "token", s.Item2)
            Next
        End Sub
    End Class

    Private Function EnSesion(ByVal aUsuario As String, ByRef Cookies As CookieContainer) As String
        ' Goes through the fixture, so the session returned must not be logged out by the caller.
        Return pSesiones.De(aUsuario, Cookies)
    End Function

    ''' <summary>
    ''' A call of the app: the pairs name, value as its JSON body; the first JSON value of the
    ''' answer (ScriptService writes {"d":null} after what the method writes).
    ''' </summary>
    Private Shared Function Llamar(ByVal aMetodo As String, ByVal aCookies As CookieContainer, ByVal ParamArray aPares() As Object) As JToken
        Dim cuerpo As New JObject()
        ' Names and values alternate; a trailing name with no value is skipped because the loop
        ' stops two short of the end.
        For i As Integer = 0 To aPares.Length - 2 Step 2
            cuerpo(CStr(aPares(i))) = JToken.FromObject(aPares(i + 1))
        Next
        ' SupportMultipleContent lets the reader stop after the first JSON value instead of
        ' failing on the trailer that follows it.
        Dim lector As New JsonTextReader(New StringReader(Post("/Service.asmx/" & aMetodo, cuerpo.ToString(Formatting.None), True, aCookies))) With {.SupportMultipleContent = True}
        Return JToken.ReadFrom(lector)
    End Function

    Private Shared Function Tabla(ByVal aRespuesta As JToken) As List(Of JObject)
        ' The full answer is the assert message, so a refusal or error text shows in the failed
        ' test.
        Assert.True(aRespuesta("Table") IsNot Nothing, aRespuesta.ToString())
        Return aRespuesta("Table").Children(Of JObject)().ToList()
    End Function

    Private Shared Function Fila(ByVal aRespuesta As JToken) As JObject
        Dim t As List(Of JObject) = Tabla(aRespuesta)
        ' An empty table fails here instead of raising an index error.
        Assert.NotEmpty(t)
        Return t(0)
    End Function

    Private Shared Function Resultado(ByVal aRespuesta As JToken) As String
        ' Read as text so the asserts can compare against "1", "0" or "-1", and so an id can be
        ' returned as it stands.
        Return Fila(aRespuesta).Value(Of String)("resultado")
    End Function

    Private Shared Function Ids(ByVal aRespuesta As JToken) As Integer()
        Return Tabla(aRespuesta).Select(Function(x) x.Value(Of Integer)("idagenda")).ToArray()
    End Function

    Private Shared Function Contratos(ByVal aFilas As List(Of JObject)) As Integer()
        ' Sorted so that two participant lists compare equal whatever order the service answers
        ' them in.
        Return aFilas.Select(Function(x) x.Value(Of Integer)("idcontrato")).OrderBy(Function(x) x).ToArray()
    End Function

    ''' <summary>
    ''' Signs in through Login14 (password = alias in the sample data): the session in Cookies,
    ''' the token answered.
    ''' </summary>
    Private Shared Function Entrar(ByVal aUsuario As String, ByRef Cookies As CookieContainer) As String
        ' A fresh container every time, so the new session never shares cookies with another.
        Cookies = New CookieContainer()
        ' Empty device fields keep this session from recording a device or push token.
        Dim tk As String = Resultado(Llamar("Login14", Cookies, "parametro1", aUsuario, "parametro2", aUsuario, "parametro3", 1, "deviceToken", "", "udid", "", "nombreDispositivo", ""))
        ' A refused sign-in answers -1 in place of a token.
        Assert.NotEqual("-1", tk)
        Return tk
    End Function

    ''' <summary>
    ''' A new visit of the user on day aFecha at 16:30 for 1:30, of project aProyecto and
    ''' following activity aOrigen when given, as the author's sample request; its id.
    ''' </summary>
    Private Shared Function Crear(ByVal c As CookieContainer, ByVal tk As String, ByVal aFecha As Integer, Optional ByVal aOrigen As Integer = 0, Optional ByVal aProyecto As Integer = 0) As Integer
        Dim r As JObject = Fila(Llamar("crearAgenda14", c, "token", tk, "fecha", aFecha, "hora", 1630, "duracionEstimada", "1:30", "proyecto", aProyecto,
            "asunto", "Prueba del móvil", "lugar", "Sala 2", "descripcion", "Creada por MovilTests", "tipo", 1, "origen", aOrigen))
        ' On success resultado holds the new activity's id; a refusal's -1 or 0 fails the check
        ' below, with the whole row shown.
        Dim id As Integer = r.Value(Of Integer)("resultado")
        Assert.True(id > 0, r.ToString())
        Return id
    End Function

    Private Shared Sub Cancelar(ByVal c As CookieContainer, ByVal tk As String, ByVal aId As Integer)
        ' The result is not checked, so cleanup in a Finally never hides the assert that failed
        ' first.
        Llamar("Accion14", c, "token", tk, "idElemento", aId, "Accion", 10)
    End Sub

#End Region

End Class
