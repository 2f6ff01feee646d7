' Implements an ASP.NET web service over agenda items and their process and form data: it lists a
' process's visible branches, advances a process to a new phase, reads and saves form data as XML
' or JSON, moves files in and out of form fields or table columns, and runs a named rule. Every
' public method first calls cUtilWS.ComprobarAutenticacionWebService and keeps the returned
' cComunArea in the field micom, which the private helpers then use without checking it again. A
' Nothing result ends the call early. Script methods build a result object and write its ToJson
' output straight to the response, while the functions ending in App, ExeRule and the Set methods
' return the object to the caller instead. When the service is disposed, micom is handed to
' cUtilMisc.SalirDeLaPagina and stored back in the session under "VariablesGlobales".
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Text.RegularExpressions
Imports _Apunte
Imports _Comunes
Imports _UtilWS.cUtilWS

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<System.Web.Script.Services.ScriptService()> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WSagenda
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Context object for the current call, assigned by each web method from the authentication
    ''' result. pBifurcacionesVisibles, pAvanzarProceso and pActualizaFormXML read it directly, so
    ''' they must only run after a successful authentication. The Disposed handler later copies it
    ''' into the session.
    ''' </summary>
    Protected micom As cComunArea = Nothing
    ''' <summary>
    ''' Holds the aControlInfo string of the last call on this instance that authenticated
    ''' successfully.
    ''' </summary>
    Protected ControlInfo As String = String.Empty

    ''' <summary>
    ''' Finaliza los recursos ocupados por micom
    ''' </summary>
    ''' <remarks>Solo se deberían finlizar cuando no se va a volver a acceder a micom</remarks>
    Protected Sub Finalizar_MiCom()

        ' Nothing here means no call authenticated. Only the database connection is closed; micom
        ' itself stays assigned, so the Disposed handler can still store it in the session.
        If micom Is Nothing Then Exit Sub
        If Not micom.BaseDatos Is Nothing Then micom.BaseDatos.Cerrar()

    End Sub

#Region " Bifurcaciones Visibles "

    ''' <summary>
    ''' Script method that authenticates with an empty app name, logs the agenda id, and lets
    ''' pBifurcacionesVisibles fill Res. If authentication fails, it writes ToJson with no context
    ''' object and does not call the helper.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSProceso_BifurcacionesVisibles(ByVal aControlInfo As String, ByVal aIdAgenda As String)

        Dim Res As New cResultadoBifurcaciones

        Try
            Dim mTrazaLog As String = "WSProceso_BifurcacionesVisibles([aIdAgenda=" & aIdAgenda & "])"

            ' The returned object becomes micom for the helper below; Nothing means the caller
            ' could not be authenticated.
            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSProceso_BifurcacionesVisibles", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(Nothing, False, True))
                Exit Sub
            End If
            Me.ControlInfo = aControlInfo

            micom.Log(mTrazaLog, , , )

            Try
                pBifurcacionesVisibles(aIdAgenda, Res)
            Catch ex As Exception
                Res.MensajeError = ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
            End Try

            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception

            Res.MensajeError = ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))

        End Try

    End Sub
    ''' <summary>
    ''' Same flow as WSProceso_BifurcacionesVisibles, but App is passed to the authentication and
    ''' included in the logged trace.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSProceso_BifurcacionesVisiblesApp(ByVal App As String, ByVal aControlInfo As String, ByVal aIdAgenda As String)

        Dim Res As New cResultadoBifurcaciones

        Try
            Dim mTrazaLog As String = "WSProceso_BifurcacionesVisiblesApp([App=" & App & "][aIdAgenda=" & aIdAgenda & "])"

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(App, Me, aControlInfo, "WSProceso_BifurcacionesVisiblesApp", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(Nothing, False, True))
                Exit Sub
            End If
            Me.ControlInfo = aControlInfo

            micom.Log(mTrazaLog, , , )

            Try
                pBifurcacionesVisibles(aIdAgenda, Res)
            Catch ex As Exception
                Res.MensajeError = ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
            End Try

            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception

            Res.MensajeError = ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))

        End Try

    End Sub

    ''' <summary>
    ''' Runs four checks in order: the agenda loads, it is a process, its current phase can be
    ''' determined, and the caller's contract holds the phase. The first failing check sets
    ''' MensajeError and returns with Res.Value untouched. Res.Value is filled only when all four
    ''' pass.
    ''' </summary>
    Private Sub pBifurcacionesVisibles(ByVal aIdAgenda As String, ByRef Res As cResultadoBifurcaciones)

        Try
            Dim mAgenda As New cAgenda(micom)
            If Not mAgenda.LoadXId(aIdAgenda) Then
                Res.MensajeError = mAgenda.UltimoError
                Exit Sub
            End If
            If Not mAgenda.Tipo = eCatalogAgenda.Procesos Then
                Res.MensajeError = micom.GetWord("¬(WS) No es un proceso")
                Exit Sub
            End If

            ' A Nothing phase means the process's current position cannot be determined, so there
            ' is nothing to list branches from.
            Dim mFase As cCatalogProcesoFase = mAgenda.Proceso.CatalogFase(True)
            If mFase Is Nothing Then
                Res.MensajeError = micom.GetWord("¬(Ws)No se ha podido determinar la fase actual del proceso")
                Exit Sub
            End If

            ' Contract ids are compared as strings. For example, a caller whose MiContratoId is 17
            ' passes only if "17" is in ContratosFaseActual.
            If Not mAgenda.Proceso.ContratosFaseActual.Contains(micom.MiContratoId.ToString) Then
                Res.MensajeError = micom.GetWord("¬(Ws) El usuario no tiene el control del proceso")
                ' For a final phase, a period, a space and the translated finished-process text
                ' are appended to the message, so the caller can tell a closed process from one
                ' held by someone else.
                If mFase.EsFinal Then Res.MensajeError &= ". " & micom.GetWord("¬proceso finalizado")
                Exit Sub
            End If

            ' The branch list is read from CatalogFase called without an argument, after the
            ' checks above used CatalogFase(True).
            Res.Value = mAgenda.Proceso.CatalogFase.Bifurcaciones_Visibles

        Catch ex As Exception
            Res.MensajeError = ex.Message
        End Try

    End Sub

#End Region

#Region " Avanzar proceso "

    ''' <summary>
    ''' Script entry point that runs pAvanzarProceso with all four flags set to True: validate the
    ''' phase form, the branch and the answer, and execute the phase action.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSProceso_AvanzarProceso(ByVal aControlInfo As String _
                                        , ByVal aIdAgenda As String _
                                        , ByVal aIdBifurcacion As String _
                                        , ByVal aRespuesta As String _
                                        )
        Dim Res As New cResultadoAvanzarProceso()
        ' Starts as an empty string because the outer Catch appends to MensajeError with &= rather
        ' than replacing it.
        Res.MensajeError = ""

        Try

            Dim mTrazaLog As String = "WSProceso_AvanzarProceso([aIdAgenda=" & aIdAgenda & "][aIdBifurcacion=" & aIdBifurcacion & "][aRespuesta=" & aRespuesta & "])"
            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSProceso_AvanzarProceso", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(micom, False, True))
                Exit Sub
            End If

            Me.ControlInfo = aControlInfo
            micom.Log(mTrazaLog, , , )

            Try
                pAvanzarProceso(aIdAgenda, aIdBifurcacion, aRespuesta, True, True, True, True, Res)
            Catch ex As Exception
                Res.MensajeError = ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
            End Try

            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try

    End Sub
    ''' <summary>
    ''' App variant: the caller decides each validation step and whether the phase action runs, and
    ''' the app name goes to authentication and to the log.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSProceso_AvanzarProcesoApp(ByVal app As String _
                                        , ByVal aControlInfo As String _
                                        , ByVal aIdAgenda As String _
                                        , ByVal aIdBifurcacion As String _
                                        , ByVal aRespuesta As String _
                                        , ByVal ValidarFormularioDelaFase As Boolean _
                                        , ByVal ValidarBifurcacion As Boolean _
                                        , ByVal ValidarRespuesta As Boolean _
                                        , ByVal EjecutarAccionAlAvanzar As Boolean)

        Dim Res As New cResultadoAvanzarProceso()
        Res.MensajeError = String.Empty

        Try

            Dim mTrazaLog As String = "WSProceso_AvanzarProcesoApp([app=" & app & "][aIdAgenda=" & aIdAgenda & "][aIdBifurcacion=" & aIdBifurcacion & "][aRespuesta=" & aRespuesta & "])"
            micom = CType(cUtilWS.ComprobarAutenticacionWebService(app, Me, aControlInfo, "WSProceso_AvanzarProcesoApp", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(micom, False, True))
                Exit Sub
            End If

            Me.ControlInfo = aControlInfo
            micom.Log(mTrazaLog, , , )

            Try
                pAvanzarProceso(aIdAgenda, aIdBifurcacion, aRespuesta, ValidarFormularioDelaFase, ValidarBifurcacion, ValidarRespuesta, EjecutarAccionAlAvanzar, Res)
            Catch ex As Exception
                Res.MensajeError = ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
            End Try

            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try

    End Sub


    ''' <summary>
    ''' Delegates the advance to the shared cUtilWS.pAvanzarProceso with micom, the four flags, True
    ''' and Nothing; that routine reports problems through Res.MensajeError. A returned phase is the
    ''' one the process is now in, and only then are IdFaseActual and NbFaseActual filled. A Nothing
    ''' phase leaves both unset.
    ''' </summary>
    Private Sub pAvanzarProceso(ByVal aIdAgenda As String, ByVal aIdBifurcacion As String, ByVal aRespuesta As String, ByVal ValidarFormulario As Boolean, ByVal ValidarBifurcacion As Boolean, ByVal ValidarRespuesta As Boolean, ByVal EjecutarAccion As Boolean, ByRef Res As cResultadoAvanzarProceso)

        Try

            Dim mNuevaFase As cCatalogProcesoFase = _UtilWS.cUtilWS.pAvanzarProceso(micom, aIdAgenda, aIdBifurcacion, aRespuesta, ValidarFormulario, ValidarBifurcacion, ValidarRespuesta, EjecutarAccion, True, Nothing, Res.MensajeError)
            If Not mNuevaFase Is Nothing Then
                Res.IdFaseActual = mNuevaFase.ID
                Res.NbFaseActual = mNuevaFase.Texto
            End If

        Catch ex As Exception
            ' TrataErrorSTATIC builds the user-facing text, tagged with the agenda and branch ids.
            ' The text is appended, so any message the shared routine had already written is kept.
            Res.MensajeError &= cClaseBase.TrataErrorSTATIC(ex, micom, "pAvanzarProceso(" & aIdAgenda & "," & aIdBifurcacion & ")").MensajeDeErrorAlUsuario
        End Try

    End Sub

    ''' <summary>
    ''' Saves one record of a named form from client XML. The XML is parsed, the caller is
    ''' authenticated, the form is loaded by name for IdRegistroDatos, the parent id is set, the
    ''' values are filled from the document's first child node, and everything is stored. Each
    ''' failing step writes a specific message and stops.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSFormulario_ActualizaXML(ByVal aControlInfo As String, _
                                         ByVal NBFormulario As String, _
                                         ByVal IdRegistroDatos As String, _
                                         ByVal IdRegistroDatosPadre As String, _
                                         ByVal aXMLDatos As String)


        Dim Res As New cResutadoBool()
        Res.BoolValue = False
        Res.MensajeError = ""

        Try

            Dim mDoc As New XmlDocument()
            ' With no resolver, external entities and DTD references in the client's XML are not
            ' fetched while parsing.
            mDoc.XmlResolver = Nothing
            ' Parsing happens before authentication. Malformed XML raises here, and the outer
            ' Catch writes the parser's message.
            mDoc.LoadXml(aXMLDatos)

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSFormulario_ActualizaXML", Res.MensajeError), cComunArea)
            ' Unlike the other script methods, nothing is written to the response when
            ' authentication fails here.
            If micom Is Nothing Then Exit Sub

            Dim mFrm As cCatalogFormulario = Nothing
            Try
                mFrm = New cCatalogFormulario(micom)
                If Not mFrm.LoadXNombre(NBFormulario, Nothing, True, True, IdRegistroDatos) Then
                    Res.MensajeError = "Error al cargar el formulario"
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If
                mFrm.IdRegistroDatosPadre = IdRegistroDatosPadre

                ' The document's first child node is handed to the form as its data.
                Dim mXmlNode As XmlNode = CType(mDoc.ChildNodes(0), XmlNode)
                If Not mFrm.CargarDatosDelformularioXXML__(mXmlNode, Nothing) Then
                    Res.MensajeError = "Error al leer los datos del xml"
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If

                ' The save routine receives Res.MensajeError. On failure, that text is replaced by
                ' the generic message below.
                If Not mFrm.GuardarValoresDelFormulario_(mFrm.IdRegistroDatos, Res.MensajeError, True, False, False) Then
                    Res.MensajeError = "Error al guardar valores del formulario"
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If

            Catch ex As Exception
                Res.MensajeError = micom.GetWord("¬Error al guardar los datos del formulario") & ":" & ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
                Exit Sub
            End Try

            ' BoolValue turns True only after loading, filling and saving all succeeded.
            Res.BoolValue = True
            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try


    End Sub
    ''' <summary>
    ''' Actualiza un formulario sin proceso asociado.
    ''' </summary>
    ''' <param name="aControlInfo"></param>
    ''' <param name="aXMLForm"></param>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSFormulario_ActualizaXMLForm(ByVal aControlInfo As String, _
                                         ByVal aXMLForm As String)


        ' Parses the posted form XML and hands it to pActualizaFormXML, which authenticates and
        ' saves. The result is written with the same ToJson flags on success and on failure.
        Dim Res As New cResutadoBool()
        Res.BoolValue = False
        Res.MensajeError = String.Empty

        Try

            Dim mDoc As New XmlDocument()
            mDoc.XmlResolver = Nothing
            mDoc.LoadXml(aXMLForm)

            pActualizaFormXML(aControlInfo, mDoc, Res)
            Context.Response.Write(Res.ToJson(micom, True, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try


    End Sub


    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSFormulario_ActualizaJSON(ByVal aControlInfo As String, _
                                         ByVal aJSONForm As String)


        ' JSON counterpart of WSFormulario_ActualizaXMLForm: the JSON is turned into an
        ' XmlDocument and then follows the same path through pActualizaFormXML.
        Dim Res As New cResutadoBool()
        Res.BoolValue = False
        Res.MensajeError = String.Empty

        Try

            ' The text passes through cUtilWS.UnicodeAString before conversion.
            aJSONForm = cUtilWS.UnicodeAString(aJSONForm)
            ' Json.NET maps the JSON object onto XML elements, so the JSON needs a single root
            ' property. For example, {"form":{"a":"1"}} becomes <form><a>1</a></form>; several
            ' top-level properties make the call throw, and the outer Catch reports it.
            Dim mDoc As XmlDocument = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(aJSONForm)
            pActualizaFormXML(aControlInfo, mDoc, Res)
            Context.Response.Write(Res.ToJson(micom, True, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try


    End Sub
    ''' <summary>
    ''' Shared by the XML and JSON entry points. It authenticates under the name
    ''' WSFormulario_ActualizaFormXML, builds the form structure and values from the document with
    ''' LoadXXML__, then saves to the IdRegistroDatos taken from that document. It writes nothing to
    ''' the response; the caller serialises Res. Errors exit with BoolValue still False.
    ''' </summary>
    Protected Sub pActualizaFormXML(ByVal aControlInfo As String, ByVal aDoc As XmlDocument, ByRef Res As cResutadoBool)

        micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSFormulario_ActualizaFormXML", Res.MensajeError), cComunArea)
        If micom Is Nothing Then Exit Sub

        Dim mFrm As cCatalogFormulario = Nothing
        Try
            mFrm = New cCatalogFormulario(micom)
            ' Both the structure and the record values come from the document itself; no form name
            ' or record id is passed separately.
            If Not mFrm.LoadXXML__(aDoc, True, True, String.Empty, String.Empty) Then
                Res.MensajeError = "Error al cargar del formulario desde XML"
                Exit Sub
            End If
        Catch ex As Exception
            Res.MensajeError = micom.GetWord("¬Error al cargar la estructura del formulario") & ":" & ex.Message
            Exit Sub
        End Try

        Try

            ' Any message the save routine puts in Res.MensajeError is replaced by the generic
            ' text on failure.
            If Not mFrm.GuardarValoresDelFormulario_(mFrm.IdRegistroDatos, Res.MensajeError, True, False, False) Then
                Res.MensajeError = "Error al guardar valores del formulario"
                Exit Sub
            End If

        Catch ex As Exception
            Res.MensajeError = micom.GetWord("¬Error al guardar los datos del formulario") & ":" & ex.Message
            Exit Sub
        End Try

        Res.BoolValue = True

    End Sub

#End Region


    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSFormulario(ByVal aControlInfo As String, _
                                         ByVal NBFormulario As String, _
                                         ByVal IdRegistroDatos As String, _
                                         ByVal IdRegistroDatosPadre As String)

        ' Returns a form as an XML string in strValue. The form is loaded by name with an optional
        ' record and parent id, then serialised with Form2strXML. Authentication failure is
        ' written with the third ToJson flag set, as the outer Catch does.
        Dim Res As New cResultadoString()
        Res.strValue = String.Empty
        Res.MensajeError = String.Empty

        Try

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSFormularios_Actualizaformulario", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(micom, True, True))
                Exit Sub
            End If

            ' Nuevo is True when a record id is supplied, and it is passed as LoadXNombre's fourth
            ' argument.
            Dim Nuevo As Boolean = Not cUtilCadena.IsNull(IdRegistroDatos)

            Dim mFrm As cCatalogFormulario = Nothing
            Try
                If cUtilCadena.IsNull(NBFormulario) Then
                    Res.MensajeError = micom.GetWord("¬Error falta el nombre del formulario")
                End If
                mFrm = New cCatalogFormulario(micom)
                If Not mFrm.LoadXNombre(NBFormulario, Nothing, True, Nuevo, IdRegistroDatos) Then
                    Res.MensajeError = micom.GetWord("¬Error al cargar la estructura del formulario")
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If
                mFrm.IdRegistroDatosPadre = IdRegistroDatosPadre
            Catch ex As Exception
                Res.MensajeError = micom.GetWord("¬Error al cargar la estructura del formulario") & ":" & ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
                Exit Sub
            End Try
            Try
                ' Form2strXML builds the returned text; a failure here is reported separately from
                ' a loading failure.
                Res.strValue = mFrm.Form2strXML()

            Catch ex As Exception
                Res.MensajeError = micom.GetWord("¬Error al generar el XML del formulario") & ":" & ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
                Exit Sub
            End Try

            Context.Response.Write(Res.ToJson(micom, True))

        Catch ex As Exception
            Res.MensajeError &= ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try


    End Sub

#Region "XML Formulario del Proceso actual"
    ''' <summary>
    ''' Retorna el XML del formulario actual de una agenda de tipo proceso
    ''' </summary>
    ''' <param name="aControlInfo">XML con info de autenticación</param>
    ''' <param name="aIdAgenda">Id de la agenda</param>
    <WebMethod(EnableSession:=True)> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub WSProceso_XMLFormularioActual(ByVal aControlInfo As String, ByVal aIdAgenda As String)

        ' The form comes from the current phase for process agendas, or from the agenda itself
        ' otherwise. It is returned as XML converted to JSON, together with a read-only flag
        ' worked out from the caller's rights.
        Dim Res As New cResultadoXML2JSON()
        Res.XMLValue = Nothing
        Res.MensajeError = ""

        Try

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSProceso_XMLFormularioActual", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write(Res.ToJson(micom, True, True))
                Exit Sub
            End If
            Me.ControlInfo = aControlInfo

            Try
                Dim mAgenda As New cAgenda(micom)
                If Not mAgenda.LoadXId(aIdAgenda) Then
                    Res.MensajeError = mAgenda.UltimoError
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If

                Dim mFrm As cCatalogFormulario = Nothing
                Dim SoloLectura As Boolean = False
                ' For processes, a caller who is not among the agenda's participants is refused
                ' outright. A participant who does not hold the current phase still receives the
                ' form, but read-only.
                If mAgenda.Tipo = eCatalogAgenda.Procesos Then
                    Dim mFase As cCatalogProcesoFase = mAgenda.Proceso.CatalogFase(True)
                    If mFase Is Nothing Then
                        Res.MensajeError = micom.GetWord("¬(Ws)No se ha podido determinar la fase actual del proceso")
                        Context.Response.Write(Res.ToJson(micom, True))
                        Exit Sub

                    ElseIf Not mAgenda.Participantes.Contains(micom.MiContratoId.ToString) Then
                        Res.MensajeError = micom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado")
                        Context.Response.Write(Res.ToJson(micom, True))
                        Exit Sub
                    End If
                    Dim PuedeEditar As Boolean = False
                    If mAgenda.Proceso.ContratosFaseActual.Contains(micom.MiContratoId.ToString) Then
                        PuedeEditar = True
                    Else
                        Res.MensajeError = micom.GetWord("¬(Ws) El usuario no tiene el control del proceso")
                    End If
                    mFrm = mAgenda.Proceso.CatalogFase.Formulario
                    If Not PuedeEditar Then
                        SoloLectura = True
                    End If
                    ' A phase can force read-only even for the caller who holds it.
                    If mFase.FormularioXParaLaFaseEnSoloLectura Then
                        SoloLectura = True
                    End If
                Else
                    mFrm = mAgenda.Formulario
                    ' Outside processes, editing is allowed only to a superadministrator or to the
                    ' creator. The creator's DNI text is converted with CDbl and compared
                    ' numerically, so "0123" matches a MiDNI of 123.
                    SoloLectura = Not (micom.SUPERADMINISTRADOR Or CDbl(mAgenda.Creador.DNI) = micom.MiDNI)
                End If

                ' An agenda without a form is not an error: the response carries a Nothing
                ' XMLValue and an empty message.
                If mFrm Is Nothing Then
                    Res.MensajeError = ""
                    Context.Response.Write(Res.ToJson(micom, True))
                    Exit Sub
                End If

                ' Forms not yet loaded up to Estructura_ok are first reloaded by their own name,
                ' so that CargarEstructuraFormulario works on a named form.
                If mFrm.EstadoDecarga < EstadosDeCarga.Estructura_ok Then
                    mFrm.LoadXNombre(mFrm.Nombre, Nothing, False, False, String.Empty, String.Empty, False)
                End If

                With mFrm
                    If Not .CargarEstructuraFormulario() Then
                        Res.MensajeError = micom.GetWord("¬Error al cargar la estructura del formulario")
                        Context.Response.Write(Res.ToJson(micom, True))
                        Exit Sub
                    End If
                    ' Data is loaded using the agenda id as the record id.
                    If Not mFrm.CargarDatosDelformularioXId(aIdAgenda) Then
                        Res.MensajeError = micom.GetWord("¬Error al cargar los datos del formulario")
                        Context.Response.Write(Res.ToJson(micom, True))
                        Exit Sub
                    End If

                    ' Calculations run after the data is loaded and before serialising, so
                    ' computed fields in the XML reflect the stored values.
                    mFrm.EjecucionInternaDeCalculos()
                    Res.XMLValue = mFrm.Form2XML(SoloLectura)
                    Res.MensajeError = String.Empty
                    Context.Response.Write(Res.ToJson(micom, True))

                End With

            Catch ex As Exception
                Res.MensajeError = ex.Message
                Context.Response.Write(Res.ToJson(micom, True))
                Exit Sub
            End Try

        Catch ex As Exception
            Res.MensajeError = ex.Message
            Context.Response.Write(Res.ToJson(micom, True, True))
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Streams a binary column straight to the response. On success the raw bytes are written; on
    ''' any refusal or exception only the literal text "error" is written. If LeerArchivo returns
    ''' False, nothing is written at all.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Sub WSProceso_GetDBFile(ByVal aControlInfo As String, _
                                   ByVal aTab As String, _
                                   ByVal aField As String, ByVal aIdField As String, ByVal aIdValue As String)

        Dim Res As New cResultado()
        Dim mBytes() As Byte = Nothing

        Try

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(String.Empty, Me, aControlInfo, "WSProceso_GetDBFile", Res.MensajeError), cComunArea)
            If micom Is Nothing Then
                Context.Response.Write("error")
                Exit Sub
            End If
            Me.ControlInfo = aControlInfo

            ' Any table can be named here, so only a superadministrator reads through it.
            If Not micom.SUPERADMINISTRADOR OrElse Not EsIdentificadorSql(aTab) OrElse Not EsIdentificadorSql(aField) OrElse Not EsIdentificadorSql(aIdField) Then
                Context.Response.Write("error")
                Exit Sub
            End If

            ' Numeric ids are inserted as they are; anything else is quoted with single quotes
            ' doubled. For example, 42 gives " WHERE Id=42", and ab'c gives " WHERE Id='ab''c'".
            Dim mWhere As String = " WHERE " & aIdField & "=" & IIf(IsNumeric(aIdValue), aIdValue, "'" & Replace(aIdValue, "'", "''") & "'")

            If micom.BaseDatos.LeerArchivo(aTab, aField, mWhere, mBytes) Then Context.Response.BinaryWrite(mBytes)

        Catch ex As Exception
            Context.Response.Write("error")
        End Try

    End Sub

    Private Shared Function EsIdentificadorSql(ByVal aNombre As String) As Boolean
        ' Accepts only letters, digits, underscores, dots and square brackets. For example,
        ' "dbo.[Docs]" passes, while "Docs;x" and an empty string fail.
        Return Not String.IsNullOrEmpty(aNombre) AndAlso Regex.IsMatch(aNombre, "^[\w\.\[\]]+$")
    End Function

    <WebMethod(EnableSession:=True)> _
    Public Sub WSProceso_GetFormFile(ByVal aControlInfo As String, _
                                     ByVal aFormName As String, _
                                     ByVal aField As String, ByVal aIdRowvalue As String)
        ' Binary wrapper over WSProceso_GetFormFileApp with no app name: it decodes the Base64
        ' content when no error was reported, and writes "error" otherwise.
        Dim Res As cResultadoBase64File = WSProceso_GetFormFileApp(String.Empty, aControlInfo, aFormName, aField, aIdRowvalue)
        If cUtilCadena.IsNull(Res.MensajeError) Then Context.Response.BinaryWrite(Convert.FromBase64String(Res.Base64File)) Else Context.Response.Write("error")
    End Sub
    <WebMethod(EnableSession:=True)> _
    Public Function WSProceso_GetFormFileApp(ByVal app As String, _
                                             ByVal aControlInfo As String, _
                                             ByVal aFormName As String, _
                                             ByVal aField As String, ByVal aIdRowvalue As String) As cResultadoBase64File

        ' Fetches a file-type field from a form record and returns its stored value in strValue
        ' and its content as Base64. The file is first extracted to a uniquely named temporary
        ' file, which is deleted again whatever happens.
        Dim Res As New cResultadoBase64File()
        Dim mBytes() As Byte = Nothing

        ' A null app becomes an empty string before it reaches authentication.
        If cUtilCadena.IsNull(app) Then app = String.Empty

        Try

            micom = CType(cUtilWS.ComprobarAutenticacionWebService(app, Me, aControlInfo, "WSProceso_GetFormFileApp", Res.MensajeError), cComunArea)
            If micom Is Nothing Then Return Res

            Me.ControlInfo = aControlInfo

            ' Field names are looked up trimmed and in lower case; for example, " Adjunto " is
            ' looked up as "adjunto".
            aField = aField.ToLower().Trim()


            Dim mFrm As New cCatalogFormulario(micom)
            If mFrm.LoadXNombre(aFormName, Nothing, True, True, aIdRowvalue) Then
                If mFrm.DatosFormulario.Contains(aField) AndAlso TypeOf (mFrm.DatosFormulario(aField)) Is cDatoProcesoArchivo Then
                    Dim mFichero As String = String.Empty
                    Try
                        ' The path is the application folder, then RutaFicherosTemporales, then a
                        ' backslash and a new GUID. The two Replace calls, triple backslash first,
                        ' then collapse doubled separators where the folder and the separator
                        ' meet.
                        mFichero = Web.Hosting.HostingEnvironment.ApplicationPhysicalPath & micom.RutaFicherosTemporales
                        mFichero &= "\" & Guid.NewGuid.ToString()
                        mFichero = mFichero.Replace("\\\", "\").Replace("\\", "\")

                        If CType(mFrm.DatosFormulario(aField), cDatoProcesoArchivo).ExtractFichero(mFichero) Then
                            mBytes = System.IO.File.ReadAllBytes(mFichero)
                            Res.strValue = CType(mFrm.DatosFormulario(aField), cDatoProcesoArchivo).ObjValor
                            Res.Base64File = Convert.ToBase64String(mBytes)
                            ' Returning from inside Try still runs Finally, so the temporary file
                            ' is removed on success too.
                            Return Res
                        End If
                    Catch ex As Exception
                        Res.MensajeError = ex.Message
                    Finally
                        If Not cUtilCadena.IsNull(mFichero) AndAlso System.IO.File.Exists(mFichero) Then System.IO.File.Delete(mFichero)
                    End Try
                End If
                ' Reached when the field is missing or not a file field, when extraction returns
                ' False, or after an exception. The translated prefix is added, followed by a
                ' colon and the earlier message if there was one.
                Res.MensajeError = micom.GetWord("¬Error al descargar el archivo") & IIf(cUtilCadena.IsNull(Res.MensajeError), String.Empty, ":" & Res.MensajeError)
            Else
                Res.MensajeError = micom.GetWord("¬Error al cargar la estructura del formulario")
            End If

        Catch ex As Exception
            Res.MensajeError = ex.Message
        End Try

        Return Res

    End Function
    <WebMethod(EnableSession:=True)> _
    Public Function WSProceso_SetFormBase64FileApp(ByVal app As String, _
                                                   ByVal aControlInfo As String, _
                                         ByVal aFormName As String, _
                                         ByVal aField As String, ByVal aIdRowvalue As String, ByVal aFileName As String, ByVal aBase64File As String) As cResultado
        Try
            ' FromBase64String throws on malformed input; the Catch below turns that into a
            ' prefixed MensajeError instead of a fault.
            Dim mFile() As Byte = System.Convert.FromBase64String(aBase64File)
            Return pWSProceso_SetFormFileApp("WSProceso_SetFormBase64FileApp", app, aControlInfo, aFormName, aField, aIdRowvalue, aFileName, mFile)
        Catch ex As Exception
            Dim Res As New cResultado
            Res.MensajeError = "WSProceso_SetFormBase64FileApp.Exception:" & ex.Message
            Return Res
        End Try
    End Function
    <WebMethod(EnableSession:=True)> _
    Public Function WSProceso_SetFormFileApp(ByVal app As String, _
                                             ByVal aControlInfo As String, _
                                             ByVal aFormName As String, _
                                             ByVal aField As String, ByVal aIdRowvalue As String, ByVal aFileName As String, ByVal aFile() As Byte) As cResultado
        Try
            ' Byte-array entry point; the shared routine does all the work, and any exception it
            ' lets through is reported with this method's name as a prefix.
            Return pWSProceso_SetFormFileApp("WSProceso_SetFormFileApp", app, aControlInfo, aFormName, aField, aIdRowvalue, aFileName, aFile)
        Catch ex As Exception
            Dim Res As New cResultado
            Res.MensajeError = "WSProceso_SetFormFileApp.Exception:" & ex.Message
            Return Res
        End Try
    End Function
    Protected Function pWSProceso_SetFormFileApp(ByVal Method2Log As String, ByVal app As String, _
                                             ByVal aControlInfo As String, _
                                             ByVal aFormName As String, _
                                             ByVal aField As String, ByVal aIdRowvalue As String, ByVal aFileName As String, ByVal aFile() As Byte) As cResultado

        ' Stores an uploaded file in a file-type field of a form record. The file name is written
        ' as the field's value in its column first, and the content is uploaded only if that save
        ' succeeded. An empty MensajeError in the returned result means success.
        Dim Res As New cResultado()
        Res.MensajeError = String.Empty
        Dim mBytes() As Byte = Nothing
        Dim mLngFile As Integer = 0
        ' The length is only used in the trace; a null array is logged as 0 bytes.
        If Not aFile Is Nothing Then mLngFile = aFile.Length

        Dim mTrazaLog As String = Method2Log & _
           "[app=" & app & "]" & _
           "[aFormName=" & aFormName & "]" & _
           "[aField=" & aField & "]" & _
           "[aIdRowvalue=" & aIdRowvalue & "]" & _
           "[aFileName=" & aFileName & "]" & _
           "[LngFile=" & mLngFile & "bt]"

        ' The resulting string is used as the method name for authentication and as the prefix of
        ' its error. Because mTrazaLog already begins with Method2Log, a call named X produces X
        ' followed by "X[app=...]...".
        Method2Log = IIf(cUtilCadena.IsNull(Method2Log), "WSProceso_SetFormFile", Method2Log) & mTrazaLog

        micom = CType(cUtilWS.ComprobarAutenticacionWebService(app, Me, aControlInfo, Method2Log, Res.MensajeError), cComunArea)
        If micom Is Nothing Then
            Res.MensajeError = Method2Log & ":" & Res.MensajeError
            Return Res
        End If

        Me.ControlInfo = aControlInfo
        micom.Log(mTrazaLog, , , )

        aField = aField.ToLower().Trim()

        Dim mFrm As New cCatalogFormulario(micom)
        If mFrm.LoadXNombre(aFormName, Nothing, True, True, aIdRowvalue) Then
            If mFrm.DatosFormulario.Contains(aField) AndAlso TypeOf (mFrm.DatosFormulario(aField)) Is cDatoProcesoArchivo Then
                Dim mDatoArchivo As cDatoProcesoArchivo = CType(mFrm.DatosFormulario(aField), cDatoProcesoArchivo)
                mDatoArchivo.ObjValor = aFileName
                Dim mOk As Boolean = False
                Try
                    ' SaveASimpleValue stores only the file-name column; SubirFichero then sends
                    ' the bytes and is skipped if that first save returned False.
                    mOk = mFrm.SaveASimpleValue(mDatoArchivo.fColumnName)
                    If mOk Then mOk = mDatoArchivo.SubirFichero(aFile)
                Catch ex As Exception
                    ' An exception during either step rolls back the database transaction and
                    ' returns the exception text.
                    micom.BaseDatos.rollbacktransaction()
                    Res.MensajeError = ex.Message
                    Return Res
                End Try
                If mOk Then
                    Res.MensajeError = String.Empty
                    Return Res
                Else
                    Res.MensajeError = "Error al cargar el fichero"
                End If
            Else
                Res.MensajeError = "Error al cargar el fichero"
            End If
        Else
            Res.MensajeError = "Error al cargar el formulario"
        End If

        Return Res

    End Function

    <WebMethod(EnableSession:=True)> _
    Public Function WSProceso_ExeRule(ByVal app As String, ByVal aControlInfo As String, ByVal aRule As String, ByVal aElement As String) As cResultadoString
        ' Runs the rule aRule on aElement through cEjecutorDeFuncionesResultado. Errors go to
        ' MensajeError and output to strValue, and both outcomes return the same Res. This is the
        ' only method here that closes micom's database afterwards, in its Finally block.
        Dim Res As New cResultadoString()
        Try
            micom = CType(cUtilWS.ComprobarAutenticacionWebService(app, Me, aControlInfo, "WSProceso_ExeRule", Res.MensajeError), cComunArea)
            If micom Is Nothing Then Return Res

            Dim ReturnError As String = String.Empty
            Dim mResultado As New cEjecutorDeFuncionesResultado(micom, String.Empty)

            If mResultado.ExeRule(aRule, aElement, Res.MensajeError, Res.strValue) Then
                Return Res
            End If
            Return Res
        Catch ex As Exception
            Res.MensajeError = "Exception:" & ex.Message
            Return Res
        Finally
            Finalizar_MiCom()
        End Try
    End Function

#Region " Código generado por el Diseñador de Servicios de componentes "

    ' Mono's handler of the script (JSON) calls does not dispose the service after the call, as
    ' ASP.NET's does, and WSagenda_Disposed is what closes micom: the request disposes it then.
    Public Sub New()
        ' Registers the instance with cDesechoDeServicios so that it is disposed when the request
        ' ends, which triggers WSagenda_Disposed.
        Stubs.Servicios.cDesechoDeServicios.DesecharAlAcabar(Me)
    End Sub

    Private Sub WSagenda_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed

        ' Runs on disposal whether or not any call authenticated, so micom may be Nothing here.
        Call cUtilMisc.SalirDeLaPagina(micom, Session)
        ' The context is written back to the session only when both exist, so a failed
        ' authentication leaves the session entry unchanged.
        If Not micom Is Nothing AndAlso Not Session Is Nothing Then Session.Item("VariablesGlobales") = micom

    End Sub

#End Region

End Class
