' Checks that credentials are issued per URL and that the database update tool works, using HTTP
' calls to the running site and a direct database connection. Each test builds its common areas
' through pCom, which signs them in with a contract number and keeps them so that Dispose can
' close their connections. pAzar supplies random ids, so each test works on addresses of its own.
' The credential tests issue a credential through the first-glance web method or CrearCredencial,
' sometimes age its row in SYS_CREDENCIAL, and then ask ComprobarCredencial. The update tests
' insert their own scripts with pScript, call CheckPlanBDUpdates and CheckPlanBDExecute through a
' signed-in session, and remove what they made in Finally blocks.
Imports System.Net
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' The core: credentials by URL (cCredencial, SYS_CREDENCIAL) and the updates of the database
''' (ajxtool CheckPlanBDUpdates and CheckPlanBDExecute, SYS_UPD_SCRIPT, SYS_UPD_EJECUCION,
''' SYS_VERSION).
''' </summary>
Public Class CredencialTests
    Implements IDisposable

    ''' <summary>
    ''' This is the message ComprobarCredencial leaves in its ByRef argument when it refuses an
    ''' address, and also when a superadministrator passes without a credential. The page shows it
    ''' without its first character, so it is compared there through Substring(1).
    ''' </summary>
    Private Const NO_ENCONTRADO As String = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado"

#Region " J8 Credentials by URL "

    <Fact>
    Public Sub J8_a_process_opened_from_the_first_glance_gets_a_credential_that_the_check_finds()
        Dim ag As String = pAzar()
        ' The call runs in an administrator session (Sesion() with no user). The answer's "d" must
        ' carry the process address with "&navigate=1", which is the URL the credential is issued
        ' for.
        Dim r As String = Post("/ajxtool.asmx/primerVistazoSelecionar", "{""ag"":""" & ag & """,""modo"":0,""busqueda"":0,""URLOrigen"":""""}", True, Sesion())
        Assert.Contains("./WFProceso.aspx?id=" & ag & "&navigate=1", pRespuesta(r))

        ' Checked for another user (not a superadministrator): the credential is for any contract.
        Dim mensaje As String = String.Empty
        ' Contract 2 is not a superadministrator, so the check below must find a real credential
        ' instead of passing through the superadministrator rule.
        Dim com As _Apunte.cComunArea = pCom(2)
        Assert.True(cCredencial.ComprobarCredencial(com, "./WFProceso.aspx?id=" & ag & "&navigate=1", mensaje), mensaje)
        ' The credential is bound to the whole address. The same id without "&navigate=1" is
        ' refused with the not-found message.
        Assert.False(cCredencial.ComprobarCredencial(com, "./WFProceso.aspx?id=" & ag, mensaje))
        Assert.Equal(NO_ENCONTRADO, mensaje)
    End Sub

    <Fact>
    Public Sub J8_the_check_reads_the_URL_without_regard_to_case_and_spaces()
        Dim url As String = "./WFFormulario.aspx?form=ej_ficha.ficha&id=" & pAzar()
        ' The credential is created with contract 1 and checked with contract 2, which shows it is
        ' not tied to the contract that issued it.
        Assert.NotNull(cCredencial.CrearCredencial(pCom(1), url))
        Dim mensaje As String = String.Empty
        ' The address differs from the issued one only in case and in spaces at both ends and
        ' around "?", "=" and "&". The id is everything after the last "=", so for "...&id=123456"
        ' it is "123456".
        Assert.True(cCredencial.ComprobarCredencial(pCom(2), "  ./wfformulario.ASPX ? form= ej_ficha.ficha & ID=" & url.Substring(url.LastIndexOf("="c) + 1) & " ", mensaje), mensaje)
    End Sub

    <Fact>
    Public Sub J8_superadministrators_pass_the_check_without_a_credential_and_are_told()
        Dim mensaje As String = String.Empty
        ' No credential was issued for this random id, so the True comes only from the
        ' superadministrator rule, while the message still reports that none was found.
        Assert.True(cCredencial.ComprobarCredencial(pCom(1), "./WFProceso.aspx?id=" & pAzar(), mensaje))
        Assert.Equal(NO_ENCONTRADO, mensaje)
    End Sub

    ' SEGURIDAD_CREDENCIALES is 15 (hours) in db/010_core.sql; the check deletes the older ones.
    <Fact>
    Public Sub J8_a_credential_lasts_the_hours_of_the_option_and_is_cleaned_after()
        Dim com As _Apunte.cComunArea = pCom(2)
        Dim urlViva As String = "./WFProceso.aspx?id=" & pAzar()
        Dim urlCaducada As String = "./WFProceso.aspx?id=" & pAzar()
        Dim viva As cCredencial = cCredencial.CrearCredencial(com, urlViva)
        Dim caducada As cCredencial = cCredencial.CrearCredencial(com, urlCaducada)
        ' This moves the first row 14 hours back, inside the 15-hour option, and the second row 16
        ' hours back, past it.
        com.BaseDatos.Ejecutar("UPDATE SYS_CREDENCIAL SET FECHA = LOCALTIMESTAMP - INTERVAL '14 hours' WHERE ID = @p0", viva.Credencial)
        com.BaseDatos.Ejecutar("UPDATE SYS_CREDENCIAL SET FECHA = LOCALTIMESTAMP - INTERVAL '16 hours' WHERE ID = @p0", caducada.Credencial)

        Dim mensaje As String = String.Empty
        Assert.True(cCredencial.ComprobarCredencial(com, urlViva, mensaje), mensaje)
        ' One check both refuses the expired address and deletes the rows past the limit, so the
        ' count right after it is zero.
        Assert.False(cCredencial.ComprobarCredencial(com, urlCaducada, mensaje))
        Assert.Equal(0L, CLng(com.BaseDatos.Escalar("SELECT COUNT(*) FROM SYS_CREDENCIAL WHERE ID = @p0", caducada.Credencial)))
    End Sub

    <Fact>
    Public Sub J8_issuing_a_URL_again_renews_its_credential_instead_of_adding_one()
        Dim com As _Apunte.cComunArea = pCom(2)
        Dim url As String = "./WFProceso.aspx?id=" & pAzar()
        Dim primera As cCredencial = cCredencial.CrearCredencial(com, url)
        ' The first row is aged past the limit before the address is issued again, so the renewal
        ' must also bring FECHA back to now.
        com.BaseDatos.Ejecutar("UPDATE SYS_CREDENCIAL SET FECHA = LOCALTIMESTAMP - INTERVAL '16 hours' WHERE ID = @p0", primera.Credencial)
        Dim segunda As cCredencial = cCredencial.CrearCredencial(com, url)

        ' The same ID means the existing row was reused rather than a second one added. Contrato
        ' "2" is the contract that issued it.
        Assert.Equal(primera.Credencial, segunda.Credencial)
        Assert.Equal("2", segunda.Contrato)
        ' The renewed FECHA falls within the last hour, not 16 hours back.
        Assert.Equal(1L, CLng(com.BaseDatos.Escalar("SELECT COUNT(*) FROM SYS_CREDENCIAL WHERE ID = @p0 AND FECHA > LOCALTIMESTAMP - INTERVAL '1 hour'", segunda.Credencial)))
        Dim mensaje As String = String.Empty
        Assert.True(cCredencial.ComprobarCredencial(com, url, mensaje), mensaje)
    End Sub

    ' The process page checks the credential of its address on its first request: as the first
    ' glance issued it for agarcia it opens; another activity's, typed, is refused; a
    ' superadministrator, or anyone with the option off, opens it.
    <Fact>
    Public Sub J8_the_process_page_opens_by_the_address_issued_to_the_user_and_refuses_another()
        Dim ana As CookieContainer = Sesion("agarcia", "agarcia")
        ' Two new activities of the same user. Only the first goes through the first glance, so
        ' only it gets a credential.
        Dim mia As String = pNuevaActividad(ana), otra As String = pNuevaActividad(ana)
        Assert.Contains("./WFProceso.aspx?id=" & mia & "&navigate=1", pRespuesta(Post("/ajxtool.asmx/primerVistazoSelecionar", "{""ag"":""" & mia & """,""modo"":0,""busqueda"":0,""URLOrigen"":""""}", True, ana)))
        ' The title "[id] J8 credencial" comes from the subject pNuevaActividad gives the
        ' activity.
        Assert.Contains("<h3 class="" PWTitulo "">[" & mia & "] J8 credencial</h3>", [Get]("/WFProceso.aspx?id=" & mia & "&navigate=1", ana))

        Dim tecleada As String = "/WFProceso.aspx?id=" & otra & "&navigate=1"
        ' Once HTML-decoded, the whole page body is the refusal message without its first
        ' character.
        Assert.Equal(NO_ENCONTRADO.Substring(1), WebUtility.HtmlDecode([Get](tecleada, ana)))
        ' Sesion() with no user is the superadministrator, who opens the address without a
        ' credential.
        Assert.Contains("[" & otra & "] J8 credencial</h3>", [Get](tecleada, Sesion()))
        Dim sinOpcion As CookieContainer
        Dim com As _Apunte.cComunArea = pCom(1)
        ' The option is off only while this sign-in runs. Finally turns it back on even if the
        ' sign-in fails, so other tests find it enabled. The last assertion therefore checks the
        ' state the session took when it signed in.
        com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = false WHERE CLAVE = 'SEGURIDAD_CREDENCIALES'")
        Try
            sinOpcion = Sesion("agarcia", "agarcia")
        Finally
            com.BaseDatos.Ejecutar("UPDATE SYS_OPCION SET HABILITADO = true WHERE CLAVE = 'SEGURIDAD_CREDENCIALES'")
        End Try
        Assert.Contains("[" & otra & "] J8 credencial</h3>", [Get](tecleada, sinOpcion))
    End Sub

#End Region

#Region " J30 Database updates "

    <Fact>
    Public Sub J30_a_pending_update_is_listed_then_executed_recorded_and_no_longer_pending()
        ' Without session cookies the method answers "end session" instead of a list.
        Assert.Equal("end session", pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}")))

        Dim com As _Apunte.cComunArea = pCom(1)
        Dim version As Long = pVersion(com)
        Dim clave As String = Guid.NewGuid().ToString("N")
        ' At one version above SYS_VERSION the script is pending. The GUID key lets the inserted
        ' word be found and deleted.
        Dim script As String = pScript(com, version + 1, False, "INSERT INTO SYS_PALABRA (CLAVE, IDIOMA, TEXTO) VALUES ('" & clave & "', 'xx', 'ok')")
        ' The database has no forms designer (view CATALOGFORMULARIODESIGNER): data model 1.
        Dim otroModelo As String = pScript(com, version + 1, False, "SELECT 1", 2)
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim r As String = pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}", True, cookies))
            Assert.Contains("<li>Prueba " & script & "</li>", r)
            Assert.DoesNotContain(otroModelo, r)

            ' An empty arrayOpts runs only the pending scripts that are not optional.
            Assert.Contains("<b>Ok&nbsp;</b>Prueba " & script & "</li>", pRespuesta(Post("/ajxtool.asmx/CheckPlanBDExecute", "{""arrayOpts"":[]}", True, cookies)))
            Assert.Equal("ok", CStr(com.BaseDatos.Escalar("SELECT TEXTO FROM SYS_PALABRA WHERE CLAVE = @p0", clave)))
            Assert.Equal(True, com.BaseDatos.Escalar("SELECT OK FROM SYS_UPD_EJECUCION WHERE NOMBRE = @p0", script))
            ' The script of data model 2 was neither listed nor run, so it has no execution
            ' record.
            Assert.Null(com.BaseDatos.Escalar("SELECT OK FROM SYS_UPD_EJECUCION WHERE NOMBRE = @p0", otroModelo))
            ' The comparison is >= because other pending scripts run in the same call can move the
            ' version further.
            Assert.True(pVersion(com) >= version + 1)

            ' Once the script has run and been recorded, it is no longer listed as pending.
            Assert.DoesNotContain("Prueba " & script, pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}", True, cookies)))
        Finally
            ' The executed script stays recorded as done. Only the script of the other data model,
            ' which never ran, is removed.
            com.BaseDatos.Ejecutar("DELETE FROM SYS_PALABRA WHERE CLAVE = @p0", clave)
            com.BaseDatos.Ejecutar("DELETE FROM SYS_UPD_SCRIPT WHERE NOMBRE = @p0", otroModelo)
        End Try
    End Sub

    <Fact>
    Public Sub J30_a_failed_update_is_recorded_stays_pending_and_keeps_the_version()
        Dim com As _Apunte.cComunArea = pCom(1)
        Dim version As Long = pVersion(com)
        ' The random table name makes the SQL fail for certain.
        Dim fallido As String = pScript(com, version + 1, False, "SELECT * FROM NO_EXISTE_" & Guid.NewGuid().ToString("N"))
        ' The next script sits one version above the failed one. It still runs and reports Ok, so
        ' one failure does not stop the run.
        Dim siguiente As String = pScript(com, version + 2, False, "SELECT 1")
        Try
            Dim cookies As CookieContainer = Sesion()
            Dim r As String = pRespuesta(Post("/ajxtool.asmx/CheckPlanBDExecute", "{""arrayOpts"":[]}", True, cookies))
            Assert.Contains("<b>ERROR&nbsp;</b></span>Prueba " & fallido & "<div", r)
            Assert.Contains("<b>Ok&nbsp;</b>Prueba " & siguiente & "</li>", r)
            ' The ERROR column keeps the database's message, which names the missing table in
            ' lower case.
            Assert.Contains("no_existe_", CStr(com.BaseDatos.Escalar("SELECT ERROR FROM SYS_UPD_EJECUCION WHERE NOMBRE = @p0 AND NOT OK", fallido)))
            ' The version stays put even though the later script succeeded.
            Assert.Equal(version, pVersion(com))

            r = pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}", True, cookies))
            Assert.Contains("Prueba " & fallido, r)
            Assert.Contains("Prueba " & siguiente, r)
        Finally
            ' Left pending, they would run again at every update of the other tests.
            com.BaseDatos.Ejecutar("DELETE FROM SYS_UPD_SCRIPT WHERE NOMBRE IN (@p0, @p1)", fallido, siguiente)
        End Try
    End Sub

    <Fact>
    Public Sub J30_an_optional_update_runs_only_when_chosen_and_leaves_the_version()
        Dim com As _Apunte.cComunArea = pCom(1)
        Dim clave As String = Guid.NewGuid().ToString("N")
        Dim script As String = pScript(com, pVersion(com) + 1, True, "INSERT INTO SYS_PALABRA (CLAVE, IDIOMA, TEXTO) VALUES ('" & clave & "', 'xx', 'ok')")
        Try
            Dim cookies As CookieContainer = Sesion()
            ' When the optional script is not chosen, it leaves no execution record at all.
            Post("/ajxtool.asmx/CheckPlanBDExecute", "{""arrayOpts"":[]}", True, cookies)
            Assert.Null(com.BaseDatos.Escalar("SELECT OK FROM SYS_UPD_EJECUCION WHERE NOMBRE = @p0", script))
            ' The optional script is listed with a checkbox whose data-script is its name, then a
            ' tab, then its description.
            Assert.Contains("<input type=""checkbox"" data-script=""" & script & """>" & vbTab & "Prueba " & script, pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}", True, cookies)))

            Dim version As Long = pVersion(com)
            ' Naming the script in arrayOpts makes it run.
            Assert.Contains("<b>Ok&nbsp;</b>Prueba " & script & "</li>", pRespuesta(Post("/ajxtool.asmx/CheckPlanBDExecute", "{""arrayOpts"":[""" & script & """]}", True, cookies)))
            Assert.Equal("ok", CStr(com.BaseDatos.Escalar("SELECT TEXTO FROM SYS_PALABRA WHERE CLAVE = @p0", clave)))
            ' Running an optional script leaves SYS_VERSION where it was.
            Assert.Equal(version, pVersion(com))
            Assert.DoesNotContain("Prueba " & script, pRespuesta(Post("/ajxtool.asmx/CheckPlanBDUpdates", "{}", True, cookies)))
        Finally
            com.BaseDatos.Ejecutar("DELETE FROM SYS_PALABRA WHERE CLAVE = @p0", clave)
        End Try
    End Sub

#End Region

#Region " Helpers "

    ' The common areas a test builds, whose connections go back to the pool when it ends (the
    ' database serves the hosts and tests of others too).
    Private ReadOnly pComs As New List(Of _Apunte.cComunArea)

    ''' <summary>
    ''' xUnit builds one instance per test and disposes it afterwards, so this closes only the
    ''' connections that test opened.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each com As _Apunte.cComunArea In pComs
            com.BaseDatos.Cerrar()
        Next
    End Sub

    ''' <summary>
    ''' The Random is shared by every instance. Random is not thread-safe, so pAzar takes it under
    ''' SyncLock.
    ''' </summary>
    Private Shared ReadOnly pAleatorio As New Random()

    Private Shared Function pAzar() As String
        SyncLock pAleatorio
            ' Next excludes its upper bound, so the ids run from 100000 to 999999998, six to nine
            ' digits.
            Return pAleatorio.Next(100000, 999999999).ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' The common area as the program builds it, signed in with a contract (1 admin, a
    ''' superadministrator; 2 agarcia).
    ''' </summary>
    Private Function pCom(ByVal aContrato As Integer) As _Apunte.cComunArea
        Dim mensaje As String = String.Empty
        ' The common area is built from the web.config settings (Ajustes()). When that fails it is
        ' Nothing and the assertion reports mensaje.
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        Assert.True(com IsNot Nothing, mensaje)
        ' The area is kept before signing in, so it is closed by Dispose even if
        ' BuscarDatosGenerales_ConIdContrato throws.
        pComs.Add(com)
        com.BuscarDatosGenerales_ConIdContrato(aContrato)
        Return com
    End Function

    ''' <summary>
    ''' The value ("d") of a JSON answer of a web method; a list, its items one a line.
    ''' </summary>
    Private Shared Function pRespuesta(ByVal aJson As String) As String
        ' Script services wrap the result in "d". A list comes back as an ArrayList and is joined
        ' with line feeds, so Contains searches every item.
        Dim d As Object = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(aJson)("d")
        If TypeOf d Is ArrayList Then Return String.Join(vbLf, CType(d, ArrayList).ToArray())
        Return CStr(d)
    End Function

    ''' <summary>
    ''' A new activity of the session's user (through the mobile API's crearAgenda14); its id.
    ''' </summary>
    Private Shared Function pNuevaActividad(ByVal aSesion As CookieContainer) As String
        ' The subject "J8 credencial" is the title the process page shows for the activity.
        Dim r As String = Post("/Service.asmx/crearAgenda14", "{""token"":"""",""fecha"":20270301,""hora"":900,""duracionEstimada"":""30"",""proyecto"":0,""asunto"":""J8 credencial"",""lugar"":"""",""descripcion"":"""",""tipo"":1,""origen"":0}", True, aSesion)
        ' The id is taken from "resultado":"digits". When nothing matches, the result is "".
        Return Text.RegularExpressions.Regex.Match(r, """resultado"":""(\d+)""").Groups(1).Value
    End Function

    Private Shared Function pVersion(ByVal aCom As _Apunte.cComunArea) As Long
        Return CLng(aCom.BaseDatos.Escalar("SELECT VERSION FROM SYS_VERSION WHERE CLAVE = 'VERSION_BBDD_PLANWEB'"))
    End Function

    ''' <summary>
    ''' A new update script (described "Prueba name"); answers its name.
    ''' </summary>
    Private Shared Function pScript(ByVal aCom As _Apunte.cComunArea, ByVal aVersion As Long, ByVal aOpcional As Boolean, ByVal aSQL As String, Optional ByVal aDataModel As Integer = 0) As String
        ' A GUID makes the name unique. The description "Prueba name" is what the tool lists and
        ' reports, so tests search for "Prueba " & name.
        Dim nombre As String = "prueba_" & Guid.NewGuid().ToString("N")
        aCom.BaseDatos.Ejecutar("INSERT INTO SYS_UPD_SCRIPT (NOMBRE, DESCRIPCION, FVERSION, OPCIONAL, DATAMODEL, SQL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                nombre, "Prueba " & nombre, aVersion, aOpcional, aDataModel, aSQL)
        Return nombre
    End Function


#End Region

End Class
