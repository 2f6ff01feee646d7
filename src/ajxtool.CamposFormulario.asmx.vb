' Exposes session-aware web methods that browser script calls to run form actions, fetch HTML
' fragments and set per-session values for the form designer and code editor. The three action
' methods follow one path: they read a JSON context, resolve the form and the triggering element,
' reject elements that do not exist or are not allowed, run the element's action, and pack the
' outcome into a cResultadoCalculoAsincrono serialized with ToJson. The outcome is either
' JavaScript that the client evaluates, or a deferral: the result functions are stored in
' Session("ParametroResultado") and the returned script clicks the form's BTN_EjecutarResultado_
' button with Refresh set, so a later request consumes them. Session keys such as ParametroDeUnUso
' and ReloadformDesigner are also shared state that other requests read, so their names must stay
' in step with those readers.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.XML
Imports System.Web
Imports System.Web.Script.Services
Imports Newtonsoft.Json

Imports cc = _Comunes.cUtilCadena

Imports _Apunte
Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Comunes.cUtilXML
Imports _PWResources

Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs a custom button in two rounds. The client first calls with Confirm=False, and the
    ''' button's validation may return a confirm or alert script instead of running the action. The
    ''' confirm script calls back with Confirm=True, so the second round skips validation and goes
    ''' straight to auditing and execution.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function EjecutarCalculoAsincronoBotonPers(JSONDatos As String, Confirm As Boolean) As String
        Dim oRes As New cResultadoCalculoAsincrono

        Try
            Dim XmlContext As System.Xml.XmlNode
            Dim miFormulario As cCatalogFormulario = Nothing
            Dim idBtn As String = String.Empty
            Dim Refresh As String = String.Empty

            XmlContext = Nothing
            ' getCComunCalculoAsinc fills the form, the button id, the refresh URL and the context
            ' from JSONDatos. When it returns False, the response is sent with whatever error text
            ' it left in oRes.mensajeError.
            If Not getCComunCalculoAsinc(JSONDatos, miFormulario, idBtn, Refresh, XmlContext, oRes.mensajeError) Then
                Return oRes.ToJson
            End If
            ' The client sends the control id with a "cabctrlcustom" prefix, and stripping it
            ' leaves the button type id; for example "cabctrlcustom12" becomes "12", then CInt
            ' gives 12.
            idBtn = idBtn.Replace("cabctrlcustom", String.Empty)

            ' Checking this first keeps CInt from throwing on ids such as "abc" and turns them
            ' into a readable error instead.
            If Not IsNumeric(idBtn) Then
                oRes.mensajeError = String.Concat(pCom.GetWord("¬No existe"), " [", idBtn, "]")
                Return oRes.ToJson
            End If
            Dim oBoton As cCatalogProcesoBoton = pAuxBuscar_botonXTipo(CInt(idBtn))

            If oBoton Is Nothing Then
                oRes.mensajeError = String.Concat(pCom.GetWord("¬No existe"), " [", idBtn, "]")
                Return oRes.ToJson
            End If

            ' A button that exists but is not visible is refused, and the message carries an "ED:"
            ' tag so this case can be told apart from a missing button.
            If Not oBoton.Visible Then
                oRes.mensajeError = String.Concat(pCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado"), " [ED: ", idBtn, "]")
                Return oRes.ToJson
            End If
            If Not Confirm Then
                Dim oCalc As cCalculo_ValidacionDeEtiqueta = oBoton.EjecutarCalculo_ValidarAccion(Agenda, miFormulario, oRes.mensajeError)
                ' A non-empty script means the user must confirm or be alerted first. It replaces
                ' any results, disables refresh and returns without executing the action.
                Dim JSc As String = pAuxConfirmOrAlertAccion(oCalc, JSONDatos, "bp")
                If IsNotNull(JSc) Then
                    oRes.resultado.Clear()
                    oRes.resultado.Add(JSc)
                    oRes.Refresh = False

                    Return oRes.ToJson
                End If
            End If
            ' The audit entry is written only once validation has passed or the user has
            ' confirmed, so cancelled confirmations leave no record.
            cAuditoria.LogAudit_Proceso_(cCom, Proceso, cAuditoria.eAuditoriaAccion.EjecucionBotonDefinido, Nothing, miFormulario, oBoton.IdTipo)

            Dim oResDef = oBoton.EvaluarYEjecutaraccion(Agenda, miFormulario, oRes.mensajeError)
            ' An error from the action discards any partial results and turns off refresh, so the
            ' client shows only the message.
            If IsNotNull(oRes.mensajeError) Then
                oRes.resultado.Clear()
                oRes.Refresh = False
                Return oRes.ToJson
            End If
            ' An action that produced no result functions needs nothing from the client, so an
            ' empty, non-refreshing response is enough.
            If Not oResDef.ContieneFunciones Then
                oRes.Refresh = False
                Return oRes.ToJson
            End If

            Dim error_r As String = String.Empty
            Dim resultado As String = String.Empty


            ' Functions that need no refresh run here, and their script is returned directly.
            ' Otherwise they are deferred to the front end through the session and the hidden
            ' result button.
            If Not oResDef.get_ContieneFuncionesRefresco(miFormulario.Estilo) Then
                Dim oEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(cCom, miFormulario)
                resultado = oEjecutor.EjecutarFuncionesResultadoAsincronas(oResDef.FuncionesResultadoCalculo, error_r, Refresh)

                If IsNull(error_r) Then
                    oRes.resultado.Add(resultado)
                    oRes.Refresh = False
                Else
                    oRes.resultado.Clear()
                    oRes.mensajeError = error_r
                End If
            Else
                ' The script only clicks the form's result button, and the page picks up the
                ' functions stored in ParametroResultado on the next line.
                resultado = String.Concat(" $('#BTN_EjecutarResultado_", miFormulario.IdentificadorControlFormulario, "').click(); ")
                Session("ParametroResultado") = oResDef.FuncionesResultadoCalculo
                oRes.resultado.Add(resultado)
                oRes.Refresh = True
            End If
            Return oRes.ToJson

        Catch ex As Exception
            ' Any exception becomes the error message with an empty result list, so the client
            ' always receives the same JSON shape.
            oRes.resultado.Clear()
            oRes.mensajeError = ex.Message
            Return oRes.ToJson
        Finally
            ' Runs on every path, including the early returns above, so each call releases BD.
            Cerrar(BD)
        End Try
    End Function
    ''' <summary>
    ''' Turns a validation outcome into one line of client JavaScript. A Nothing outcome or an empty
    ''' message yields an empty string, which callers read as "proceed". Confirm wins over alerts:
    ''' it builds a confirmAndGoXEval call whose accept handler re-posts the same JSONDatos with
    ''' true and the element type ("bp" for buttons).
    ''' </summary>
    Protected Function pAuxConfirmOrAlertAccion(c As cCalculo_ValidacionDeEtiqueta, JSONDatos As String, TipoElemento As String) As String
        Dim bTodo As Integer
        Dim txtmsg As String
        If c Is Nothing Then
            Return String.Empty
        End If

        txtmsg = c.ResultadoValidacion.MensajeValidador
        bTodo = c.ResultadoValidacion.AlertLevel

        Dim jsres As String = String.Empty
        Dim jsRes_ As String = String.Empty
        If c.ResultadoValidacion.Confirm Then
            ' The callback is quoted twice: its arguments are quoted as JavaScript literals inside
            ' labelOnClickAsincrono_AUX(...), then the whole call is quoted again so the client
            ' receives it as a string to evaluate on accept.
            jsres = "confirmAndGoXEval(" & _
                    Str2JavascriptParametro(txtmsg) & ",null ," & _
                     Str2JavascriptParametro(cCom.GetWord("¬Aceptar")) & "," & _
                     Str2JavascriptParametro(cCom.GetWord("¬Cancelar")) & ",null," & _
                     Str2JavascriptParametro(String.Concat("labelOnClickAsincrono_AUX(", Str2JavascriptParametro(JSONDatos), ",true,", Str2JavascriptParametro(TipoElemento), ")")) & _
                     ");"
            Return jsres
        End If

        If Not IsNull(txtmsg) Then
            Dim t As String = "showError"
            ' AlertLevel picks the display function: 1 gives showWarning and 2 gives showInfo,
            ' while any other value, 0 included, keeps showError. For example, level 2 with
            ' message X produces showInfo(<X quoted>);
            Select Case bTodo
                Case 1
                    t = "showWarning"
                Case 2
                    t = "showInfo"
            End Select
            jsres = String.Concat(t, "(", Str2JavascriptParametro(txtmsg), ");")
        Else
            jsres = String.Empty
        End If
        Return jsres
    End Function
    ''' <summary>
    ''' Deletes one row (idsel) from a grid-like form field and then optionally runs the field's
    ''' after-delete action. The element is the field named by the "disparador" attribute, and it
    ''' must exist in the form and allow deletion.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function DeleteRegistroCampoForm(JSONDatos As String, idsel As String) As String
        Dim ocbd As cbasedatos = Nothing
        Dim oRes As New cResultadoCalculoAsincrono

        Try

            Dim oCom As cComunArea = HttpContext.Current.Session("VariablesGlobales")
            ' DeserializeXmlNode needs JSON with a single root property, which becomes the
            ' document's only element, so ChildNodes(0) is that root. JSON properties prefixed
            ' with "@" become its attributes, read below with empty defaults.
            Dim doc As System.Xml.XmlDocument = JsonConvert.DeserializeXmlNode(JSONDatos)
            Dim XmlContext As System.Xml.XmlNode = doc.ChildNodes(0)
            Dim idsession As String = strAttribute(XmlContext, "idvsesion", "")
            Dim nbform As String = strAttribute(XmlContext, "nbform", "")
            Dim idvalue As String = strAttribute(XmlContext, "idvalue", "")
            Dim nbctrl As String = strAttribute(XmlContext, "disparador", "")
            Dim Refresh As String = strAttribute(XmlContext, "url", "")
            Dim mf As cCatalogFormulario = Nothing

            ' The function's own return variable briefly holds the error text from
            ' RecuperarInfoEjecucionAsincrona. A non-empty value means the form could not be
            ' recovered, and every later Return replaces it with JSON.
            DeleteRegistroCampoForm = RecuperarInfoEjecucionAsincrona(oCom, mf, ocbd, XmlContext, idsession, nbform, idvalue)
            Dim oCm As cComunArea = mf.MiCom
            If IsNotNull(DeleteRegistroCampoForm) Then
                oRes.mensajeError = DeleteRegistroCampoForm
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(oRes.mensajeError, "DeleteRegistroCampoForm(ID=" & idsel & ")", False)
                End If
                Return oRes.ToJson
            ElseIf Not mf.CamposFormulario.Contains(nbctrl) Then
                oRes.mensajeError = AddError(String.Concat(oCm.GetWord("¬Error: No se encuentra el campo disparador del cálculo"), " [", nbctrl, "]"))
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(oRes.mensajeError, "DeleteRegistroCampoForm(ID=" & idsel & ")", False)
                End If
                Return oRes.ToJson
            End If

            Dim oCampo As cCatalogProcesoCampo_Formulario = mf.CamposFormulario(nbctrl)

            If Not oCampo.PermitidoBorrar Then
                oRes.resultado.Clear()
                oRes.mensajeError = AddError(oCm.GetWord("¬No se ha podido realizar la operación:Borrar"))
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(oRes.mensajeError, "DeleteRegistroCampoForm(ID=" & idsel & ")", False)
                End If
                Return oRes.ToJson
            End If

            ' ConBajas is passed through to the delete. On a False result the method returns with
            ' an empty result list and whatever message oRes.mensajeError holds at that point.
            If Not oCampo.EliminarRegistroAsincrono(idsel, oCampo.ConBajas, oRes.mensajeError) Then
                oRes.resultado.Clear()
                Return oRes.ToJson
            End If
            ' The after-delete action runs only when the field has SQL configured for it. Without
            ' it, the response is an empty success.
            If IsNotNull(oCampo.TxtSQLAccionDespuesDeEliminar) Then
                Dim oAccDespues As cCalculo_EdicionCampoFormulario = oCampo.AccionDespuesDeBorrar(idsel, oRes.mensajeError)
                Dim vTodo As Boolean
                Dim resD As String
                Dim oDefaultFront As Boolean

                Dim oDef As cCalculoAccionResultados = Nothing
                oDefaultFront = False

                ' When the after-delete action comes back as Nothing, nothing more is sent. When
                ' it exists but has no functions, oDef stays Nothing and oDefaultFront stays
                ' False, so the executor is handed Nothing.
                If oAccDespues IsNot Nothing Then
                    If oAccDespues.ContieneFunciones Then
                        If oAccDespues.get_ContieneFuncionesRefresco(mf.Estilo) Then
                            oDefaultFront = True
                        End If
                        oDef = oAccDespues.FuncionesResultadoCalculo
                    End If
                Else
                    Return oRes.ToJson
                End If
                Dim Resultado As String = String.Empty
                resD = String.Empty

                vTodo = False

                ' This mirrors the button method: server-side execution returns its script, or
                ' sets an error on failure. A refresh-style result is deferred through
                ' ParametroResultado and the hidden result button.
                If Not oDefaultFront Then
                    Dim oEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(oCm, oCampo.MiFormulario)
                    Resultado = oEjecutor.EjecutarFuncionesResultadoAsincronas(oDef, resD, Refresh)

                    If IsNull(resD) Then
                        oRes.resultado.Add(Resultado)
                        oRes.Refresh = False
                    Else
                        oRes.resultado.Clear()
                        oRes.mensajeError = resD
                    End If
                    vTodo = oEjecutor.Continuar
                Else
                    vTodo = True
                    Session("ParametroResultado") = oAccDespues.FuncionesResultadoCalculo
                    oRes.Refresh = True
                    Resultado = String.Concat(" $('#BTN_EjecutarResultado_", mf.IdentificadorControlFormulario, "').click(); ")
                    oRes.resultado.Add(Resultado)
                End If
                Return oRes.ToJson
            End If
            Return oRes.ToJson

        Catch ex As Exception
            oRes.resultado.Clear()
            oRes.mensajeError = ex.Message
            Return oRes.ToJson
        Finally
            Cerrar(ocbd)
        End Try

    End Function
    ''' <summary>
    ''' Runs the action configured for editing a row (idsel) of a form field, falling back to the
    ''' field's default asynchronous result when there is none. When execution allows it, the method
    ''' also tells the client to run the field's default edit behaviour for that row.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
   <WebMethod(EnableSession:=True)> _
    Public Function EjecutarAccionAlEditarAsincrono(JSONDatos As String, idsel As String) As String
        Dim ocbd As cbasedatos = Nothing
        Dim oRes As New cResultadoCalculoAsincrono

        Try
            Dim oCom As cComunArea = HttpContext.Current.Session("VariablesGlobales")
            Dim doc As System.Xml.XmlDocument = JsonConvert.DeserializeXmlNode(JSONDatos)
            Dim XmlContext As System.Xml.XmlNode = doc.ChildNodes(0)
            Dim idsession As String = strAttribute(XmlContext, "idvsesion", "")
            Dim nbform As String = strAttribute(XmlContext, "nbform", "")
            Dim idvalue As String = strAttribute(XmlContext, "idvalue", "")
            Dim nbctrl As String = strAttribute(XmlContext, "disparador", "")
            Dim Refresh As String = strAttribute(XmlContext, "url", "")
            Dim mf As cCatalogFormulario = Nothing

            Dim err_ As String = RecuperarInfoEjecucionAsincrona(oCom, mf, ocbd, XmlContext, idsession, nbform, idvalue)
            Dim oCm As cComunArea = mf.MiCom
            ' Errors are logged through TrataErrorSTATIC before returning. The call site string
            ' includes idsel so the log entry identifies the row.
            If IsNotNull(err_) Then
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(err_, "EjecutarAccionAlEditarAsincrono(ID=" & idsel & ")", False)
                End If
                oRes.mensajeError = err_
                Return oRes.ToJson
            ElseIf Not mf.CamposFormulario.Contains(nbctrl) Then
                oRes.mensajeError = AddError(String.Concat(oCm.GetWord("¬Error: No se encuentra el campo disparador del cálculo"), " [", nbctrl, "]"))
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(oRes.mensajeError, "EjecutarAccionAlEditarAsincrono(ID=" & idsel & ")", False)
                End If
                Return oRes.ToJson
            End If
            Dim oCampo As cCatalogProcesoCampo_Formulario = mf.CamposFormulario(nbctrl)

            ' An invisible field is refused with a "CampoForm:" tag in the message, the same
            ' pattern the button method uses with "ED:".
            If Not oCampo.Visible_ Then
                oRes.mensajeError = String.Concat(oCm.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado"), " [CampoForm: ", nbctrl, "]")
                If oCm IsNot Nothing Then
                    cClaseBase.TrataErrorSTATIC(oRes.mensajeError, "EjecutarAccionAlEditarAsincrono(ID=" & idsel & ")", False)
                End If
                Return oRes.ToJson
            End If

            cAuditoria.LogAudit_Campoformulario_(oCm, cAuditoria.eAuditoriaAccion.EjecucionBotonDefinido, oCampo)

            'Valores del Formulario
            ActualizarDatosProcesoForm(mf, XmlContext)
            Dim OomD As cCalculo_EdicionCampoFormulario = oCampo.AccionParaEditar(idsel)

            Dim oDef_ As cCalculoAccionResultados, oDefaultFront As Boolean

            oDef_ = Nothing
            oDefaultFront = False

            ' The default result replaces the configured action in two cases: no edit action at
            ' all, or an edit action with no result functions. Only an action with refresh-type
            ' functions switches to the front-end path.
            If OomD IsNot Nothing Then
                If OomD.ContieneFunciones Then
                    If OomD.get_ContieneFuncionesRefresco(mf.Estilo) Then
                        oDefaultFront = True
                    End If

                    oDef_ = OomD.FuncionesResultadoCalculo
                Else
                    oDef_ = oCampo.AccionResultadoPorDefectoAsincrono(idsel)
                End If
            Else
                oDef_ = oCampo.AccionResultadoPorDefectoAsincrono(idsel)
            End If

            Dim Resultado As String, resD As String, todo As Boolean

            Resultado = String.Empty
            resD = String.Empty
            todo = False

            If Not oDefaultFront Then
                Dim oEjecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(oCm, oCampo.MiFormulario)
                Resultado = oEjecutor.EjecutarFuncionesResultadoAsincronas(oDef_, resD, Refresh)
                If IsNull(resD) Then
                    oRes.resultado.Add(Resultado)
                    oRes.Refresh = False
                Else
                    oRes.resultado.Clear()
                    oRes.mensajeError = resD
                End If
                todo = oEjecutor.Continuar
            Else
                todo = True
                Session("ParametroResultado") = OomD.FuncionesResultadoCalculo
                oRes.Refresh = True
            End If
            If todo Then
                ' The [%nbctrl%] token is emitted literally, and idsel is placed between single
                ' quotes in the generated call.
                Resultado = "EjecutarAccionPorDefectoCampoForm('[%nbctrl%]','" & idsel & "');"
                oRes.resultado.Add(Resultado)
            End If

            Return oRes.ToJson

        Catch ex As Exception
            oRes.resultado.Clear()
            oRes.mensajeError = ex.Message
            ' Exceptions are logged through cCom rather than the form's own common object, because
            ' mf may not have been recovered when the error occurred.
            If cCom IsNot Nothing Then
                cClaseBase.TrataErrorSTATIC(ex, cCom, "EjecutarAccionAlEditarAsincrono(ID=" & idsel & ")", False)
            End If
            Return oRes.ToJson
        Finally
            Cerrar(ocbd)
        End Try

    End Function


    ''' <summary>
    ''' Returns HTML describing rule executions for a process history id. The literal "end session"
    ''' is returned when the session holds no common object, and errors are wrapped in a span with
    ''' the PWTextError class.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Function EvaluacionDeReglas(ByVal IdHis As String) As String
        Dim ocbd As cbasedatos = Nothing
        Try
            Dim oCom As cComunArea = HttpContext.Current.Session("VariablesGlobales")

            If oCom Is Nothing Then
                Return "end session"
            End If
            ocbd = oCom.BaseDatos

            ' The connection is reopened before querying and closed in Finally, so each call holds
            ' it only for the duration of the request.
            oCom.Reabrir()

            Dim err As String = String.Empty
            Dim msg As String = cReglaEjecuciones.HTMLXIdHistorialProceso(oCom, IdHis, err)

            If IsNull(err) Then
                Return msg
            End If

            Return "<span class=' PWTextError '>" & err & "</span>"
        Catch ex As Exception
            Return "<span class=' PWTextError '>" & ex.Message & "</span>"
        Finally
            Cerrar(ocbd)
        End Try

    End Function



    ''' <summary>
    ''' Runs a stored procedure named by the caller and concatenates the first column of every
    ''' returned row into one HTML string. An empty name, a procedure no field declares, or no rows
    ''' all yield an empty string.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
   <WebMethod(EnableSession:=True)> _
    Function ContenidoHTMLAsincrono(ByVal Id As String, ProcedimientoFormularioAsincrono As String) As String
        Dim oCom As cComunArea = Nothing
        Try
            Dim ocbd As cbasedatos
            oCom = HttpContext.Current.Session("VariablesGlobales")
            ocbd = oCom.BaseDatos

            If ocbd Is Nothing Then
                Return "Error: End Session"
            End If
            oCom.Reabrir()

            Dim r As String = String.Empty

            If IsNull(ProcedimientoFormularioAsincrono) Then
                Return String.Empty
            End If
            ' Only a procedure that a form field names as its asynchronous one is run.
            If CInt(oCom.BaseDatos.Escalar("SELECT COUNT(*) FROM wf_catalogpropiedad WHERE tipocomponente = 'C' AND nombre = 'procedimientoasincrono' AND valor = @p0", ProcedimientoFormularioAsincrono)) = 0 Then
                Return String.Empty
            End If
            Dim dic As New Dictionary(Of String, Object)
            ' Numeric ids go to the procedure as integers and others as text; for example "42" is
            ' passed as 42, while "A7" stays "A7". The contract id from the session is always
            ' added as CONTRATO.
            If IsNumeric(Id) Then
                dic.Add("ID", CInt(Id))
            Else
                dic.Add("ID", Id)
            End If
            dic.Add("CONTRATO", oCom.MiContratoId)

            Dim rs As cSelect_
            rs = oCom.BaseDatos.EjecutarPA(ProcedimientoFormularioAsincrono, dic, CDebugItem.eTipoCodigo.EjecutorProcedimientoAsincrono)
            Dim sb As New System.Text.StringBuilder(String.Empty)
            If rs.EOF Then
                Return String.Empty
            End If

            While Not rs.EOF
                sb.Append(rs.Campo(0).ToString)
                rs.MoveNext()
            End While
            Return sb.ToString
        Catch ex As Exception
            If oCom IsNot Nothing Then
                cClaseBase.TrataErrorSTATIC(ex, oCom, "ContenidoHTMLAsincrono(ID=" & Id & ")", False)
            End If
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Stores a value under ParametroDeUnUso for a later request to read, and always reports True.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
      <WebMethod(EnableSession:=True)> _
    Function CargarParametroUnSoloUso(ByVal valor As String) As Boolean

        Session("ParametroDeUnUso") = valor

        CargarParametroUnSoloUso = True
    End Function
    ''' <summary>
    ''' idvsesion is a session key whose value is the page helper holding the current form. The
    ''' form's name is written to both ParametroDeUnUso and ReloadformDesigner, and False is
    ''' returned when the helper, the form or the lookup fails.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
       <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function CargarFormularioSession(idvsesion As String) As Boolean
        Try
            Dim vOwner As cAuxPage_ = HttpContext.Current.Session(idvsesion)

            If vOwner Is Nothing Then Return False
            Dim vForm As cCatalogFormulario = vOwner.Formulario

            If vForm Is Nothing Then
                Return False
            End If

            Session("ParametroDeUnUso") = vForm.Nombre
            Session("ReloadformDesigner") = vForm.Nombre
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    <WebMethod(EnableSession:=True)> _
      <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function SetStrParametro(value As String) As Boolean
        Try
            Session("ParametroDeUnUso") = value
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Points the form designer at a form, creating the form first if it does not exist and the
    ''' Yes/No prompt is answered Yes. Success sets ReloadformDesigner so the designer reloads.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    <WebMethod(EnableSession:=True)> _
    Public Function SetFormToLoad(idvsesion As String, value As String) As Boolean
        Dim vOwner As cAuxPage_ = HttpContext.Current.Session(idvsesion)

        Try
            vOwner.pb_Com.Reabrir()

            If Not cSQLDesigner.ExistsForm(vOwner.pb_Com, value) Then
                Dim bRet As Integer
                bRet = MsgBox("El formulario '" & value.ToUpper() & "' no existe. ¿Desea crearlo?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "No existe formulario")
                If bRet = MsgBoxResult.No Then
                    Return False
                End If
                'we need to create this form
                Dim oCat As cCatalogFormulario
                Dim strErr As String
                ' The name is split on "." and its first two parts go to CreateForm with "ID" as
                ' the key column; for example "a.b" gives "a" and "b". A name without a dot makes
                ' str(1) throw, and the Catch turns that into False.
                Dim str() As String = Split(value, ".")
                strErr = String.Empty
                oCat = cCatalogFormulario.CreateForm(vOwner.pb_Com, str(0), str(1), "ID", value, strErr)
                If cUtilCadena.IsNotNull(strErr) Then
                    MsgBox(strErr, MsgBoxStyle.Exclamation, "Error al crear el formulario")
                    Return False
                End If
            End If


            Session("ReloadformDesigner") = value 'Recargar el TREEBD
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The database is closed on every exit once the session helper and its connection
            ' exist, including the early False returns.
            If vOwner IsNot Nothing AndAlso vOwner.pb_Com IsNot Nothing AndAlso vOwner.pb_Com.BaseDatos IsNot Nothing Then vOwner.pb_Com.BaseDatos.Cerrar()
        End Try
    End Function


    ''' <summary>
    ''' Returns a fixed text in snippet format, where each entry is a "#" comment line, a "snippet
    ''' &lt;trigger&gt;" line and a tab-indented body. nbform does not affect the output.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
      <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function CargarListaCamposEditor(nbform As String) As String

        Dim snippet_test As String = "# Prueba campos" & vbCrLf & _
                                     "snippet plan.campo.Nombre" & vbCrLf & vbTab & _
                                     "\[PGS!Nombre]" & vbCrLf & _
                                     "# Prueba campos" & vbCrLf & _
                                     "snippet plan.campo.Nombre2" & vbCrLf & vbTab & _
                                     "\[PGS!Nombre2]" & vbCrLf & _
                                     "# Prueba campos" & vbCrLf & _
                                     "snippet plan.campo.Nombre3" & vbCrLf & vbTab & _
                                     "\[PGS!Nombre3]"
        Return snippet_test

    End Function

    <WebMethod(EnableSession:=True)> _
                                  <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function GetSnippetCampo(nbform As String, idform As String, idvsesion As String, campo As String, Tipocodigo As cCatalogProcesoCampo_EditorCodigo.eTipoCodigo) As String
        Try
            Dim vOwner As cAuxPage_ = HttpContext.Current.Session(idvsesion)

            If vOwner Is Nothing Then
                Return String.Empty
            End If
            Dim vForm As cCatalogFormulario
            vForm = vOwner.Formulario
            If vForm Is Nothing Then
                Return String.Empty
            End If

            Dim nForm As cCatalogFormulario
            ' The field may live in a form other than the page's own, so the form is resolved by
            ' name and id through BuscarFormulario before the field lookup.
            nForm = vForm.BuscarFormulario(nbform, idform, Nothing, True)
            If nForm Is Nothing Then
                Return String.Empty
            End If

            Dim oCampo As cCatalogProcesoCampo_EditorCodigo

            oCampo = nForm.CamposFormulario(campo)

            If oCampo Is Nothing Then Return String.Empty

            Dim scd As String
            scd = String.Empty

            Select Case Tipocodigo
                Case cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.SQL
                    scd &= cSnippetSQL.GetSnippetScope(oCampo.CargarCte, oCampo.CargarForms, oCampo.CargarFunc)
                Case cCatalogProcesoCampo_EditorCodigo.eTipoCodigo.JavaScript
                    scd &= cSnippetJS.GetSnippetScope(oCampo.CargarCte, oCampo.CargarForms, oCampo.CargarFunc)
            End Select

            If oCampo.CargarCampos Then
                scd &= oCampo.pSnippetsCampo(String.Empty, Tipocodigo)
            End If

            If oCampo.CargarForms Then
                scd &= oCampo.pListaForms
            End If

            Return scd
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

End Class
