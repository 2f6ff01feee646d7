''' <summary>
''' Produces JavaScript for the JasperReports visualize.js client by filling [SUSTITUIRX...]
''' placeholders in constant script templates. RI2ScripDeAutenticacion builds the body of the auth
''' object, using either credentials or a generated token. RI2ScripVisualizeReport embeds that auth
''' body into one of two templates: one renders the report or dashboard into a page element, the
''' other exports it for download. It then fills in the report path, the report type and the
''' parameter list. Text values are quoted with single quotes through Str2JavascriptParametro. Every
''' placeholder a template contains must have a matching Replace call, or it remains literally in
''' the output script.
''' </summary>
Public Class cUtilReport_Jasper
    Protected Const JASPER_SCRIPT As String = "JasperScript_"
    Public Const JASPER_LIB As String = "JasperLib"
    Public Const VISUALICE_MYVISUALIZE As String = "myvisualize"
    Public Const VISUALICE_RENDERCLASS As String = "PWRenderJasper"
    ''' <summary>
    ''' Begins with a comma because it is inserted right after "error: handleError" in the
    ''' templates. When there are no parameters the placeholder is replaced with an empty string
    ''' instead.
    ''' </summary>
    Public Const VISUALICE_PARAMS As String = ",params:{[SUSTITUIRXLISTA_DE_PARAMETROS]}"
    ''' <summary>
    ''' [SUSTITUIRXDOMINIO] becomes either nothing or a complete ",organization:'...'" entry, so the
    ''' comma is included only when a domain exists.
    ''' </summary>
    Public Const VISUALICE_AUTH_CREDENTIALS As String = "name:[SUSTITUIRXUSUARIO],password:[SUSTITUIRXPASSWORD][SUSTITUIRXDOMINIO]"
    ''' <summary>
    ''' The token placeholder receives an already quoted string, which the script URI-encodes when
    ''' it runs.
    ''' </summary>
    Public Const VISUALICE_AUTH_TOKEN As String = " token: encodeURIComponent([SUSTITUIRXTOKEN]),preAuth:[SUSTITUIRXPREAUTH],tokenName:[SUSTITUIRXTOKENNAME]"

    ''' <summary>
    ''' Renders only when the container element exists and is visible. After starting the call, it
    ''' removes the element whose id is "Hmyvisualize" followed by the container id.
    ''' </summary>
    Public Const VISUALIZE_JASPER As String = vbCrLf &
        "if (document.getElementById('[SUSTITUIRXID]'))" & vbCrLf &
        "if ($('#[SUSTITUIRXID]').is(':visible')){" & vbCrLf &
        " try {visualize({" & vbCrLf &
        "   auth: {[SUSTITUIRXAUTH]}" & vbCrLf &
        "  }, function (v) {           " & vbCrLf &
        "    v('#[SUSTITUIRXID]').[SUSTITUIRXTIPO]({ " & vbCrLf &
        "        resource: [SUSTITUIRXRUTAINFORME], " & vbCrLf &
        "        error: handleError " & vbCrLf &
        "        [SUSTITUIRXPARAMETROS] " & vbCrLf &
        "        });                " & vbCrLf &
        "    function handleError(err) { " & vbCrLf &
        "        alert('visualize.js error:' + err.message); " & vbCrLf &
        "    } " & vbCrLf &
        " });" & vbCrLf &
        " $('#Hmyvisualize[SUSTITUIRXID]').remove();" & vbCrLf &
        " } catch(vsException) {alert(vsException);} " & vbCrLf &
        "}"

    ''' <summary>
    ''' Keeps the created object in "report" so that the success callback from CODE_SUCCESS2FILE can
    ''' call report.export. Unlike the render templates, it checks for no container and uses no
    ''' loader.
    ''' </summary>
    Public Const VISUALIZE_JASPER2DOWNLOAD As String = "  try  { visualize({" & vbCrLf &
        "auth: {[SUSTITUIRXAUTH]}" & vbCrLf &
        "}, function (v) {           " & vbCrLf &
        "    var report = v.[SUSTITUIRXTIPO]({ " & vbCrLf &
        "        resource: [SUSTITUIRXRUTAINFORME], " & vbCrLf &
        "        error: handleError " & vbCrLf &
        "        [SUSTITUIRXPARAMETROS] " & vbCrLf &
        "        [SUSTITUIRXSUCCESS] " & vbCrLf &
        "        });                " & vbCrLf &
        "    function handleError(err) { " & vbCrLf &
        "        alert('visualize.js error:' + err.message); " & vbCrLf &
        "    } " & vbCrLf &
        "});} catch(vsException) {alert(vsException);} "

    ''' <summary>
    ''' Wraps the rendering in a function named myvisualize plus the identifier. The identifier
    ''' therefore has to be valid inside a JavaScript name. If visualize is not yet defined, the
    ''' page's loadScript fetches the library from [SUSTITUIRXURL] with that function as callback;
    ''' otherwise the function runs immediately.
    ''' </summary>
    Public Const CODE_VISUALIZE As String = "var myvisualize[SUSTITUIRXIDENTIF] = function () {" & vbCrLf &
        "if (document.getElementById('[SUSTITUIRXID]'))" & vbCrLf &
        "if ($('#[SUSTITUIRXID]').is(':visible')){" & vbCrLf &
        " try {visualize({" & vbCrLf &
        "   auth: {[SUSTITUIRXAUTH]}" & vbCrLf &
        "  }, function (v) {           " & vbCrLf &
        "    v('#[SUSTITUIRXID]').[SUSTITUIRXTIPO]({ " & vbCrLf &
        "        resource: [SUSTITUIRXRUTAINFORME], " & vbCrLf &
        "        error: handleError " & vbCrLf &
        "        [SUSTITUIRXPARAMETROS] " & vbCrLf &
        "        });                " & vbCrLf &
        "    function handleError(err) { " & vbCrLf &
        "        alert('visualize.js error:' + err.message); " & vbCrLf &
        "    } " & vbCrLf &
        " });" & vbCrLf &
        " $('#Hmyvisualize[SUSTITUIRXID]').remove();" & vbCrLf &
        " } catch(vsException) {alert(vsException);} " & vbCrLf &
        "}}" & vbCrLf &
        "if (typeof(visualize) !== 'function') loadScript('[SUSTITUIRXURL]', myvisualize[SUSTITUIRXIDENTIF]) " & vbCrLf &
        "else myvisualize[SUSTITUIRXIDENTIF]();"

    ''' <summary>
    ''' After the report loads, this exports it in the requested format and navigates the window to
    ''' the resulting link's href, or to the link itself when it has no href.
    ''' </summary>
    Public Const CODE_SUCCESS2FILE As String = ",success: function () {" & vbCrLf &
        " report.export({ outputFormat: [SUSTITUIRXOUTPUTFORMAT]}, function (link) { var url = link.href ? link.href:link; window.location.href = url;}, function (error) { console.log(error);});}"

    ''' <summary>
    ''' Genera el fragmento de autenticación del script de visualize.js, por credenciales o por token.
    ''' </summary>
    Public Shared Function RI2ScripDeAutenticacion(aCom As _Apunte.cComunArea, Ri As _Apunte.cReportInfo) As String
        ' CType throws if the report's configuration is not a JasperReports configuration, so this
        ' requires Jasper-configured report info.
        Dim Config As _Apunte.cConfigReporting_JasperReports
        Dim Atributos As Hashtable = Ri.strAtributos
        Config = CType(Ri.Configuracion, _Apunte.cConfigReporting_JasperReports)
        Dim Resultado As String
        Dim Script As String = String.Empty
        If Ri.UsarCredenciales Then
            Script = VISUALICE_AUTH_CREDENTIALS
            Script = Script.Replace("[SUSTITUIRXUSUARIO]", _Comunes.cUtilCadena.Str2JavascriptParametro(Config.Usuario, "'"))
            Script = Script.Replace("[SUSTITUIRXPASSWORD]", _Comunes.cUtilCadena.Str2JavascriptParametro(Config.Password, "'"))
            Dim Organizacion As String = String.Empty
            ' The organization entry is added only when the configured domain is non-null.
            If Not _Comunes.cUtilCadena.IsNull(Ri.Configuracion.Dominio) Then
                Organizacion = ",organization:" & _Comunes.cUtilCadena.Str2JavascriptParametro(Config.Dominio, "'")
            End If
            Script = Script.Replace("[SUSTITUIRXDOMINIO]", Organizacion)
        Else
            ' The token is built by filling the configured FormatoToken template's [USER], [ROLE],
            ' [ORGANIZATION] and [DATE] markers. A "preuser", "role" or "organization" attribute
            ' overrides the configured user, role or domain respectively.
            Script = VISUALICE_AUTH_TOKEN
            Script = Script.Replace("[SUSTITUIRXPREAUTH]", IIf(Config.PreAuth, "true", "false"))
            Script = Script.Replace("[SUSTITUIRXTOKENNAME]", _Comunes.cUtilCadena.Str2JavascriptParametro(Config.TokenName, "'"))
            Dim Fecha As DateTime
            Dim Dominio, Rol, Usuario As String
            Dim Token As String = Config.FormatoToken
            Usuario = Config.Usuario
            If Atributos.Contains("preuser") Then
                Usuario = Atributos("preuser")
            End If
            ' The user part joins the user and the employee alias, falling back to the DNI when
            ' there is no alias. For example, user "rep" with an empty alias and DNI "123" gives
            ' "rep_123".
            Token = Token.Replace("[USER]", Usuario & "_" & IIf(_Comunes.cUtilCadena.IsNull(aCom.MiEmpleadoObject.NbAlias), aCom.MiDNI, aCom.MiEmpleadoObject.NbAlias))
            Rol = Config.Roles
            If Atributos.Contains("role") Then
                Rol = Atributos("role").valor
            End If
            Token = Token.Replace("[ROLE]", Rol)
            Dominio = Config.Dominio
            If Atributos.Contains("organization") Then
                Dominio = Atributos("organization")
            End If
            Token = Token.Replace("[ORGANIZATION]", Dominio)
            ' The expiry is the database server's current time plus HorasValidez hours, formatted
            ' with FormatoFecha. For example, 10:00 with 2 hours gives 12:00 in that format.
            Fecha = aCom.BaseDatos.Now().AddHours(Config.HorasValidez)
            Token = Token.Replace("[DATE]", Fecha.ToString(Config.FormatoFecha))
            Script = Script.Replace("[SUSTITUIRXTOKEN]", _Comunes.cUtilCadena.Str2JavascriptParametro(Token, "'"))
        End If
        Resultado = Script
        Return Resultado
    End Function

    ''' <summary>
    ''' Genera el script de visualize.js que presenta o descarga el informe en el control indicado.
    ''' </summary>
    Public Shared Function RI2ScripVisualizeReport(aCom As _Apunte.cComunArea, Ri As _Apunte.cReportInfo, IdContainerControl As String, VisualizeURL As String) As String
        Dim Separador As String
        Dim EsDashboard As Boolean
        Dim Atributos As Hashtable = Ri.strAtributos
        Dim Parametros As Hashtable
        Dim Resultado, Script As String
        Dim Autenticacion As String = RI2ScripDeAutenticacion(aCom, Ri)
        Dim SeparadorParametros As String
        Dim sb As System.Text.StringBuilder
        Dim ListaParametros As String
        Dim Success As String = String.Empty
        ' Starts from the loader-wrapped render template. A non-empty "format" attribute swaps in
        ' the download template with the export success callback. The template must be chosen
        ' before the replacements below, which then fill whichever template was picked.
        Script = CODE_VISUALIZE
        Script = Script.Replace("[SUSTITUIRXIDENTIF]", IdContainerControl)
        Dim Formato As String
        If Atributos.Contains("format") Then
            Formato = Atributos("format").ToString.Trim.ToLower
            If _Comunes.cUtilCadena.IsNotNull(Formato) Then
                Success = CODE_SUCCESS2FILE.Replace("[SUSTITUIRXOUTPUTFORMAT]", _Comunes.cUtilCadena.Str2JavascriptParametro(Formato, "'"))
                Script = VISUALIZE_JASPER2DOWNLOAD
                Script = Script.Replace("[SUSTITUIRXSUCCESS]", Success)
            End If
        End If
        ' The download template has neither [SUSTITUIRXURL] nor [SUSTITUIRXID], so these two
        ' replacements leave it unchanged.
        Script = Script.Replace("[SUSTITUIRXURL]", VisualizeURL)
        Script = Script.Replace("[SUSTITUIRXID]", IdContainerControl)
        Script = Script.Replace("[SUSTITUIRXAUTH]", Autenticacion)
        Script = Script.Replace("[SUSTITUIRXRUTAINFORME]", _Comunes.cUtilCadena.Str2JavascriptParametro(Ri.RutaInforme, "'"))
        EsDashboard = False
        If Atributos.Contains("dashboard") Then
            EsDashboard = _Comunes.cUtilCadena.Str2Bool(Atributos("dashboard"), False)
        End If
        ' A true "dashboard" attribute calls v.dashboard; otherwise v.report is used.
        Script = Script.Replace("[SUSTITUIRXTIPO]", IIf(EsDashboard, "dashboard", "report"))
        SeparadorParametros = ","
        If Atributos.Contains("parameterseparator") Then
            SeparadorParametros = Atributos("parameterseparator").valor
        End If
        Parametros = Ri.strParameters
        sb = New System.Text.StringBuilder
        ListaParametros = String.Empty
        Separador = String.Empty
        Dim Clave As String
        Dim Valor As Object
        ' Builds "key:[value]" pairs with a comma before every pair except the first. Keys are
        ' trimmed and quoted. A missing value becomes an empty string, booleans become true/false,
        ' strings are quoted, and numbers are written in invariant culture. For example, anio=5
        ' and activo=True give 'anio':[5],'activo':[true] in the Hashtable's key order.
        If Parametros.Count > 0 Then
            For Each Clave In Parametros.Keys
                Valor = Parametros(Clave)
                sb.Append(Separador & _Comunes.cUtilCadena.Str2JavascriptParametro(Clave.Trim, "'"))
                If Valor Is Nothing Then
                    Valor = String.Empty
                End If
                If Valor Is Nothing Then
                    sb.Append(":[]")
                ElseIf TypeOf Valor Is Boolean Then
                    sb.Append(":[" & IIf(CBool(Valor), "true", "false") & "]")
                ElseIf TypeOf Valor Is String Then
                    sb.Append(":[" & _Comunes.cUtilCadena.Str2JavascriptParametro(Valor.ToString, "'") & "]")
                ElseIf IsNumeric(Valor) Then
                    sb.Append(":[" & CDbl(Valor).ToString(System.Globalization.CultureInfo.InvariantCulture) & "]")
                Else
                    sb.Append(":[" & _Comunes.cUtilCadena.Str2JavascriptParametro(Valor.ToString, "'") & "]")
                End If
                Separador = ","
            Next
            ' With no parameters, ListaParametros stays empty and the params entry is left out of
            ' the script.
            ListaParametros = VISUALICE_PARAMS.Replace("[SUSTITUIRXLISTA_DE_PARAMETROS]", sb.ToString)
        End If
        Script = Script.Replace("[SUSTITUIRXPARAMETROS]", ListaParametros)
        Resultado = Script
        Return Resultado
    End Function
End Class
