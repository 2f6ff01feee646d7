Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

''' <summary>
''' INVOX telephony: the web service INVOX asks for the page of a call (WSInvoxToPLAN, traced in
''' CTI_WS_Trazabilidad), and the call, SMS and contact actions of calculations, which reach the
''' INVOX stand-in (stubs/INVOX: one JSON line a request in the file of setting INVOX_Registro).
''' </summary>
Public Class InvoxTests
    Implements IDisposable

    ' The INVOX switchboard of db/060_invox.sql sends md5('INVOX').
    Private Const ORIGEN As String = "edacc845ca0356336e703062ac90c4ca"

    <Fact>
    Public Sub J31_ObtenerURL_answers_the_page_of_a_call_from_a_known_origin_and_traces_it()
        Dim telefono As String = pTelefonoNuevo()
        Dim parametros As String = "<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>" & telefono & "</Telefono></ObtenerURL>"
        Dim r As String = Post("/WSInvoxToPLAN.asmx/ObtenerURL", "parametros=" & Uri.EscapeDataString(parametros), False)
        Assert.Contains("<resultado>OK</resultado>", r)
        Assert.Contains("/Default.aspx?telefono=" & telefono & "</URL>", r)
        Assert.Equal("OK", pTraza(parametros))
    End Sub

    <Fact>
    Public Sub J31_ObtenerURL_answers_KO_for_an_unknown_origin_and_traces_it()
        Dim parametros As String = "<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><IdOrigen>" & Guid.NewGuid().ToString("N") & "</IdOrigen><Telefono>600111222</Telefono></ObtenerURL>"
        Dim r As String = Post("/WSInvoxToPLAN.asmx/ObtenerURL", "parametros=" & Uri.EscapeDataString(parametros), False)
        Assert.Contains("<resultado>KO</resultado>", r)
        Assert.Contains("El IdOrigen recibido no está admitido.", r)
        Assert.Equal("KO", pTraza(parametros))
    End Sub

    <Fact>
    Public Sub J31_ObtenerURLconApp_answers_for_the_program_and_refuses_an_application_without_database()
        Dim telefono As String = pTelefonoNuevo()
        Dim parametros As String = "<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>" & telefono & "</Telefono></ObtenerURL>"
        Dim r As String = Post("/WSInvoxToPLAN.asmx/ObtenerURLconApp", "app=&parametros=" & Uri.EscapeDataString(parametros), False)
        Assert.Contains("<resultado>OK</resultado>", r)
        Assert.Contains("?telefono=" & telefono & "</URL>", r)

        ' An application of its own (ConexionBD_<app>) that has no database: KO, and no trace.
        Dim otra As String = parametros.Replace(telefono, pTelefonoNuevo())
        r = Post("/WSInvoxToPLAN.asmx/ObtenerURLconApp", "app=NOEXISTE&parametros=" & Uri.EscapeDataString(otra), False)
        Assert.Contains("<resultado>KO</resultado>", r)
        Assert.Contains("ConexionBD_NOEXISTE", r)
        Assert.Null(pTraza(otra))
    End Sub

    ' What INVOX may send wrong: each answered KO with its reason, and traced KO.
    <Theory>
    <InlineData("<ObtenerURL><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>1</Telefono></ObtenerURL>", "No se ha enviado el parámetro obligatorio 'TipoOperacion'.")>
    <InlineData("<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><Telefono>1</Telefono></ObtenerURL>", "No se ha enviado el parámetro obligatorio 'IdOrigen'.")>
    <InlineData("<ObtenerURL><TipoOperacion>A&amp;B</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>1</Telefono></ObtenerURL>", "No se encontró el procedimiento asociado al Tipo de Operacion 'A&B'.")>
    <InlineData("<ObtenerURL><TipoOperacion>FAX</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>1</Telefono></ObtenerURL>", "No se encontró el procedimiento asociado al Tipo de Operacion 'FAX'.")>
    <InlineData("<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen></ObtenerURL>", "No se ha enviado el parámetro obligatorio 'Telefono'.")>
    <InlineData("<ObtenerURL><TipoOperacion>LLAMADA</TipoOperacion><IdOrigen>" & ORIGEN & "</IdOrigen><Telefono>1", "Se ha producido un error: ")>
    Public Sub J31_ObtenerURL_answers_KO_with_the_reason_of_a_wrong_request(ByVal aParametros As String, ByVal aMotivo As String)
        ' The same request traced before would hide this one's trace: each run its own (a comment
        ' before the document's element, which the service does not read).
        Dim parametros As String = "<!-- " & Guid.NewGuid().ToString("N") & " -->" & aParametros
        Dim r As String = HttpUtility.HtmlDecode(Post("/WSInvoxToPLAN.asmx/ObtenerURL", "parametros=" & Uri.EscapeDataString(parametros), False))
        Assert.Contains("<resultado>KO</resultado>", r)
        Assert.Contains("<DescError>" & aMotivo, r)
        Assert.Equal("KO", pTraza(parametros))
    End Sub

    ' The sample form ej_ficha.invox: each button asks INVOX, in the postback of the form, for
    ' its request to the telephone the form holds (not yet saved).
    <Theory>
    <InlineData("ED_LLAMAR", "CALL", "PhoneExterno")>
    <InlineData("ED_SMS", "SMS", "SmsPhone")>
    <InlineData("ED_CONTACTO", "CONTACT", "ContactPhone")>
    Public Sub J31_a_button_of_a_form_asks_INVOX_for_its_call_SMS_or_contact(ByVal aBoton As String, ByVal aOperacion As String, ByVal aCampoTelefono As String)
        Dim cookies As CookieContainer = Sesion()
        Dim ruta As String = "/WFFormulario.aspx?form=ej_ficha.invox&id=1"
        Dim html As String = [Get](ruta, cookies)
        Dim telefono As String = pTelefonoNuevo()
        Dim campos As New List(Of String)
        For Each m As Match In Regex.Matches(html, "<input type=""(?:hidden|text)""[^>]*>")
            Dim nombre As Match = Regex.Match(m.Value, "name=""([^""]+)""")
            If Not nombre.Success Then Continue For
            Dim valor As String = Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value
            If nombre.Groups(1).Value = "TXT_ej_ficha_invox__telefono" Then valor = telefono
            campos.Add(nombre.Groups(1).Value & "=" & Uri.EscapeDataString(HttpUtility.HtmlDecode(valor)))
        Next
        Dim boton As String = Regex.Match(html, "name=""(LinkButton_Labelej_ficha_invox__" & aBoton & "__TAB_\d+)""").Groups(1).Value
        Assert.NotEmpty(boton)
        campos.Add(boton & "=")
        Post(ruta, String.Join("&", campos), False, cookies)

        Dim peticion As String = Assert.Single(pPeticionesInvox(pRegistroDelHost()), Function(l) l.Contains("""" & aCampoTelefono & """:""" & telefono & """"))
        Assert.Contains("""Operacion"":""" & aOperacion & """", peticion)
        Assert.Contains("""Usuario"":""10000001""", peticion)
    End Sub

    ' The actions as a calculation's result gives them, run in process on the executor of the
    ' web pages: what each asks of INVOX, and what stops it.
    <Fact>
    Public Sub J31_an_SMS_goes_at_the_date_given_and_not_at_all_with_a_wrong_date()
        Dim telefono As String = pTelefonoNuevo()
        Dim mensaje As String = String.Empty
        Assert.True(pEjecutar("[@PGSFunc!Accion_Inbox_SMS(1, u1, s1, " & telefono & ", PLAN, 24/12/2030, 'Hola, mundo')]", mensaje), mensaje)
        Dim peticion As String = Assert.Single(pPeticionesInvox(_INVOX.InvoxRegistro.Ruta), Function(l) l.Contains(telefono))
        Assert.Contains("""SmsFecha"":""2030-12-24 00:00:00""", peticion)
        Assert.Contains("""SmsMessage"":""Hola, mundo""", peticion)

        Dim otro As String = pTelefonoNuevo()
        Assert.False(pEjecutar("[@PGSFunc!Accion_Inbox_SMS(1, u1, s1, " & otro & ", PLAN, 31/02/2030, Hola)]", mensaje))
        Assert.DoesNotContain(pPeticionesInvox(_INVOX.InvoxRegistro.Ruta), Function(l) l.Contains(otro))

        ' An action that went well before it, such as an information, lets it go.
        Dim tras As String = pTelefonoNuevo()
        Assert.True(pEjecutar("[@PGSFunc!Info()][@PGSFunc!Accion_Inbox_SMS(1, u1, s1, " & tras & ", PLAN, 24/12/2030, Hola)]", mensaje), mensaje)
        Assert.Single(pPeticionesInvox(_INVOX.InvoxRegistro.Ruta), Function(l) l.Contains(tras))
    End Sub

    <Fact>
    Public Sub J31_a_contact_needs_seven_parameters_and_keeps_only_a_numeric_priority_and_valid_dates()
        Dim telefono As String = pTelefonoNuevo()
        Dim mensaje As String = String.Empty
        Assert.False(pEjecutar("[@PGSFunc!Accion_Invox_Contact(1, u1, , " & telefono & ", VENTAS, extra)]", mensaje))
        Assert.DoesNotContain(pPeticionesInvox(_INVOX.InvoxRegistro.Ruta), Function(l) l.Contains(telefono))

        Assert.True(pEjecutar("[@PGSFunc!Accion_Invox_Contact(1, u1, m1, " & telefono & ", VENTAS, extra, c9, alta, 01/03/2030, 99/99/2030)]", mensaje), mensaje)
        Dim peticion As String = Assert.Single(pPeticionesInvox(_INVOX.InvoxRegistro.Ruta), Function(l) l.Contains(telefono))
        Assert.Contains("""ContactId"":""c9"",""Prioridad"":0,""FechaInicio"":""2030-03-01 00:00:00"",""FechaExpiracion"":"""",""FechaMaxima"":""""", peticion)
    End Sub

    <Fact>
    Public Sub J31_a_call_goes_with_its_extra_data_and_lets_the_actions_after_it_run()
        Dim telefono As String = pTelefonoNuevo()
        Dim otro As String = pTelefonoNuevo()
        Dim mensaje As String = String.Empty
        Assert.True(pEjecutar("[@PGSFunc!Accion_Inbox_Call(1, u1, m1, 100, " & telefono & ", 'pedido 7')][@PGSFunc!Accion_Inbox_Call(1, u1, m1, 100, " & otro & ")]", mensaje), mensaje)
        Dim peticiones As String() = pPeticionesInvox(_INVOX.InvoxRegistro.Ruta)
        Assert.Contains("""DatosExtra"":""pedido 7""", Assert.Single(peticiones, Function(l) l.Contains(telefono)))
        Assert.Contains("""DatosExtra"":""""", Assert.Single(peticiones, Function(l) l.Contains(otro)))
    End Sub

#Region " Helpers "

    ' The common areas a test builds, whose connections go back to the pool when it ends (the
    ' database serves the hosts and tests of others too).
    Private ReadOnly pComs As New List(Of _Apunte.cComunArea)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each com As _Apunte.cComunArea In pComs
            com.BaseDatos.Cerrar()
        Next
    End Sub

    Private Shared ReadOnly pAzar As New Random()

    ''' <summary>
    ''' A telephone number no other test run has used, to find this run's requests and traces.
    ''' </summary>
    Private Shared Function pTelefonoNuevo() As String
        SyncLock pAzar
            Return "6" & pAzar.Next(10000000, 99999999).ToString() & Date.Now.ToString("fff")
        End SyncLock
    End Function

    Private Function pCom() As _Apunte.cComunArea
        Dim mensaje As String = String.Empty
        Dim com As _Apunte.cComunArea = New cMotorDeArranque().ArrancarDesdeWebConfig(Ajustes(), mensaje)
        Assert.True(com IsNot Nothing, mensaje)
        pComs.Add(com)
        Return com
    End Function

    ''' <summary>
    ''' The result of the trace of a request (CTI_WS_Trazabilidad), Nothing when it has none.
    ''' </summary>
    Private Function pTraza(ByVal aParametros As String) As String
        Return CStr(pCom().BaseDatos.Escalar("SELECT RESULTADO FROM CTI_WS_Trazabilidad WHERE XMLEntrada = @p0 ORDER BY IdTraza DESC LIMIT 1", aParametros))
    End Function

    ''' <summary>
    ''' Runs the result functions of a calculation's text with the web executor of the program.
    ''' </summary>
    Private Function pEjecutar(ByVal aFunciones As String, ByRef aMensaje As String) As Boolean
        Dim com As _Apunte.cComunArea = pCom()
        com.BuscarDatosGenerales_ConIdContrato(1)
        Dim ejecutor As New cEjecutorDeFuncionesResultado_Para_Usar_En_Web(com, Nothing, Nothing)
        aMensaje = String.Empty
        Return ejecutor.EjecutarFuncionesResultado(New _Apunte.cCalculoAccionResultados(com.BaseDatos, aFunciones), aMensaje)
    End Function

    Private Shared Function pPeticionesInvox(ByVal aFichero As String) As String()
        If Not File.Exists(aFichero) Then Return New String() {}
        Return File.ReadAllLines(aFichero)
    End Function

    ''' <summary>
    ''' The file where the host's INVOX stand-in records (setting INVOX_Registro of src/web.config).
    ''' </summary>
    Private Shared Function pRegistroDelHost() As String
        Dim carpeta As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While carpeta IsNot Nothing AndAlso Not File.Exists(Path.Combine(carpeta.FullName, "src", "web.config"))
            carpeta = carpeta.Parent
        End While
        Assert.NotNull(carpeta)
        Dim config As New Xml.XmlDocument()
        config.Load(Path.Combine(carpeta.FullName, "src", "web.config"))
        Return config.SelectSingleNode("//appSettings/add[@key='INVOX_Registro']/@value").Value
    End Function


#End Region

End Class
