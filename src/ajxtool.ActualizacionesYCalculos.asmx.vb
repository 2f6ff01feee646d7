' Session-enabled web methods of ajxtool that answer browser calls with JSON: checking and
' applying database update scripts, running form calculations and button actions, changing visible
' tabs, marking selections and listing a time in other time zones. Most methods read the
' cComunArea stored in Session("VariablesGlobales"), call Reabrir before any database work, and
' call Cerrar in Finally. They return "end session" when that object or its employee is missing.
' The calculation methods share getCComunCalculoAsinc, which turns the posted JSON into an XML
' node, finds the page state stored in Session under the posted idvsesion key, and locates and
' fills the target form. CheckPlanBDUpdates renders a modal whose button posts the chosen optional
' scripts to CheckPlanBDExecute.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Text

Imports _Apunte
Imports _Comunes

Imports System.Xml
Imports Newtonsoft.Json

Imports _PWResources

Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

    ''' <summary> Cambia la fecha de destino en datos a físico de campo diagrama </summary>
    ''' <param name="fCont"></param>
    ''' <param name="cpCont"></param>
    ''' <param name="idVsesion"></param>
    ''' <param name="cCont"></param>
    ''' <param name="rsid"></param>
    ''' <param name="fsid"></param>
    ''' <returns></returns>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)>
    Public Function WFDiagram_changeDest(ByVal fCont As String, ByVal cpCont As String, ByVal idVsesion As String, ByVal cCont As String, ByVal rsid As String, ByVal fsid As String) As String
        Dim mensaje As String = String.Empty
        Dim formCont As _Apunte.cCatalogFormulario = Nothing
        Dim procControl As _Apunte.cCatalogProcesoCampo_DiagramaProceso = Nothing
        ' WFDiagram_Comun fills mensaje, formCont and procControl; when it returns False its
        ' message goes back unchanged and procControl is not touched.
        If WFDiagram_Comun(fCont, cpCont, idVsesion, cCont, mensaje, formCont, procControl) = False Then
            Return mensaje
        End If
        ' ChangeDest reports through mensaje, and that text is the whole response.
        procControl.ChangeDest(rsid, fsid, mensaje)
        Return mensaje
    End Function

    ''' <summary>
    ''' Builds the HTML of a modal that lists pending update scripts without running any of them.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CheckPlanBDUpdates() As String
        Dim com As _Apunte.cComunArea = Nothing

        Dim msg As New System.Text.StringBuilder
        ' The frame starts with an empty title so that an exception raised before the session is
        ' read still yields complete modal markup.
        msg.Append("<div id='MdlActMd' class='modal fade in' role='dialog  modal-lg'><div class='modal-dialog'><div class='modal-content'>" _
                   & "<div class='modal-header PWcabecera_toolbar '><button type='button' class='close PWicono PWicono_app_toolbar' data-dismiss='modal' >&times;</button>" _
                   & "<h4 class='modal-title' style='text-align:center;'>[SUSTITUIRXTITULO]</h4></div><div class='modal-body'>".Replace("[SUSTITUIRXTITULO]", String.Empty))
        Try
            com = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
            If com Is Nothing Then Return "end session"
            ' Once the session object is known, the header is rebuilt with the translated title.
            msg.Clear()
            msg.Append("<div id='MdlActMd' class='modal fade in' role='dialog  modal-lg'><div class='modal-dialog'><div class='modal-content'>" _
                   & "<div class='modal-header PWcabecera_toolbar '><button type='button' class='close PWicono PWicono_app_toolbar' data-dismiss='modal' >&times;</button>" _
                   & "<h4 class='modal-title' style='text-align:center;'>[SUSTITUIRXTITULO]</h4></div><div class='modal-body'>".Replace("[SUSTITUIRXTITULO]", com.GetWord("¬Lista de actualizaciones")))
            If com.MiEmpleadoObject Is Nothing Then Return "end session"
            com.Reabrir()
            ' The data model version depends on whether the view CATALOGFORMULARIODESIGNER exists:
            ' if it does, Version2 is used, otherwise Version1.
            Dim existeFormsDesigner = com.BaseDatos.ExisteVista("CATALOGFORMULARIODESIGNER")
            Dim pUpd As New cUpd(com.BaseDatos, IIf(existeFormsDesigner, enum_DatamodelVersion.DatamodelVersion2, enum_DatamodelVersion.DatamodelVersion1))
            Dim sError As String = String.Empty
            ' With False, CheckAll returns the pending scripts and reports problems through
            ' sError.
            Dim listaDeScripts As List(Of cScript) = pUpd.CheckAll(sError, False)
            ' An empty list with an error text shows the error. An empty list without one shows
            ' the "no updates" text, and only in that case is CheckAll called a second time with
            ' True.
            If listaDeScripts.Count = 0 AndAlso cUtilCadena.IsNotNull(sError) Then
                msg.Append("<div><span class=' PWTextError '>" & sError & "</span></div>")
            ElseIf listaDeScripts.Count = 0 Then
                msg.Append("<p> No hay actualizaciones pendientes </p>")
                pUpd.CheckAll(sError, True)
            Else
                msg.AppendLine("<ul>")
                For Each cScript As cScript In listaDeScripts

                    ' Optional scripts get a checkbox whose data-script attribute holds the script
                    ' name, which is what CheckPlanBDExecute matches against arrayOpts. Mandatory
                    ' scripts are listed as plain items.
                    If cScript.Opcional Then
                        msg.AppendLine("<li class=""opcional""><input type=""checkbox"" data-script=""" & cScript.Nombre & """>" & vbTab & com.GetWord(cScript.Descripcion) & vbCrLf & "</li>")
                    Else
                        msg.AppendLine("<li>" & com.GetWord(cScript.Descripcion) & "</li>")
                    End If
                Next
                msg.AppendLine("</ul>")
            End If
            If listaDeScripts.Count > 0 Then
                ' The inline script collects the names of the checked optional scripts and posts
                ' them as arrayOpts. It replaces MdlActMdContent with the returned HTML. The
                ' request is synchronous with a 10-second timeout.
                msg.Append("<div class='modal-footer'>" _
               & "<button type='button' class='PWButton' id='MdlActMdBT'onclick=""$('#MdlActMd').modal('hide');var arrayOptionals = []; $('.opcional input').each(function(){if(this.checked){arrayOptionals.push(this.getAttribute('data-script'));}});$.ajax({type:'POST',url:cUtilUrlPathName+'/ws/ajxtool.asmx/CheckPlanBDExecute',contentType:'application/json; charset=utf-8',dataType:'json',data: JSON.stringify({arrayOpts: arrayOptionals}), success: function(r) { r=Resd(r); document.getElementById('MdlActMdContent').innerHTML=r;  $('#MdlActMd').modal(); } ,  error:function(r,s,m){alert('onError.CheckPlanBDExecute.'+s+'\n'+m)}, timeout:10000,async:false});"">" & com.GetWord("¬Actualizar modelo de datos") & "</button>" _
               & "</div>")
            End If
        Catch ex As Exception
            ' Errors are written inside the modal body, so the caller still receives the full
            ' modal.
            msg.Append("<div><span class=' PWTextError '>" & ex.Message & "</span></div>")
        Finally
            ' Runs on every path, including the early "end session" returns, when com can still be
            ' Nothing.
            Cerrar(com)
        End Try
        ' Closes the body, content, dialog and outer divs opened in the header.
        msg.Append("</div></div></div></div>")
        Return msg.ToString
    End Function

    ''' <summary>
    ''' Runs the pending scripts and returns the same modal layout, with one result line per
    ''' executed script.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function CheckPlanBDExecute(ByVal arrayOpts As List(Of String)) As String
        Dim com As _Apunte.cComunArea = Nothing

        Dim msg As New System.Text.StringBuilder
        msg.Append("<div id='MdlActMd' class='modal fade in' role='dialog  modal-lg'><div class='modal-dialog'><div class='modal-content'>" _
                   & "<div class='modal-header PWcabecera_toolbar '><button type='button' class='close PWicono PWicono_app_toolbar' data-dismiss='modal' >&times;</button>" _
                   & "<h4 class='modal-title' style='text-align:center;'>[SUSTITUIRXTITULO]</h4></div><div class='modal-body'>".Replace("[SUSTITUIRXTITULO]", String.Empty))
        Try
            com = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
            If com Is Nothing Then Return "end session"
            If com.MiEmpleadoObject Is Nothing Then Return "end session"
            com.Reabrir()
            msg.Clear()
            msg.Append("<div id='MdlActMd' class='modal fade in' role='dialog  modal-lg'><div class='modal-dialog'><div class='modal-content'>" _
                   & "<div class='modal-header PWcabecera_toolbar '><button type='button' class='close PWicono PWicono_app_toolbar' data-dismiss='modal' >&times;</button>" _
                   & "<h4 class='modal-title' style='text-align:center;'>[SUSTITUIRXTITULO]</h4></div><div class='modal-body'>".Replace("[SUSTITUIRXTITULO]", com.GetWord("¬Lista de actualizaciones")))
            Dim existeFormsDesigner = com.BaseDatos.ExisteVista("CATALOGFORMULARIODESIGNER")
            Dim pUpd As New cUpd(com.BaseDatos, IIf(existeFormsDesigner, enum_DatamodelVersion.DatamodelVersion2, enum_DatamodelVersion.DatamodelVersion1))
            Dim sError As String = String.Empty
            ' The pending list is fetched again on the server. The client only chooses among
            ' optional scripts by name.
            Dim listaDeScripts As List(Of cScript) = pUpd.CheckAll(sError, False)
            Dim hayError As Boolean = False
            If listaDeScripts.Count = 0 AndAlso cUtilCadena.IsNotNull(sError) Then
                msg.Append("<div><span class=' PWTextError '>" & sError & "</span></div>")
            ElseIf listaDeScripts.Count = 0 Then
                msg.Append("<p> No hay actualizaciones pendientes </p>")
                pUpd.CheckAll(sError, True)
            Else
                msg.AppendLine("<ul>")
                ' fv starts from the stored version and can only grow during the loop.
                Dim fv As Long = pUpd.Check_VERSION_BBDD_PLANWEB
                For Each cScp As cScript In listaDeScripts
                    sError = String.Empty
                    ' Mandatory scripts always run. Optional scripts run only if their name
                    ' arrived in arrayOpts, and skipped ones add no line to the list.
                    If (cScp.Opcional AndAlso arrayOpts.Contains(cScp.Nombre)) _
                        OrElse (Not cScp.Opcional) Then
                        cScp.Execute(com.BaseDatos, sError)
                    Else
                        Continue For
                    End If
                    If cScp.Ok Then
                        msg.AppendLine("<li><b>Ok&nbsp;</b>" & com.GetWord(cScp.Descripcion) & "</li>")
                        ' Only mandatory scripts that succeed before the first failure raise the
                        ' version. For example, with a stored 100, script 101 ok, 102 failing and
                        ' 103 ok, fv ends at 101, even though 103 still ran.
                        If Not hayError AndAlso Not cScp.Opcional Then
                            If cScp.Fversion > fv Then fv = cScp.Fversion
                        End If
                    Else
                        hayError = True
                        msg.Append("<li><span class=' PWTextError resaltado '><b>ERROR&nbsp;</b></span>" & com.GetWord(cScp.Descripcion))
                        msg.Append("<div class=' PWTextError resaltado '>" & sError & "</div>")
                        msg.Append("</li>")
                    End If
                Next
                msg.AppendLine("</ul>")

                ' The version is written even when some scripts failed, using the highest value
                ' reached. If no script moved it, the stored value is written back.
                pUpd.Set_VERSION_BBDD_PLANWEB(fv)

            End If
        Catch ex As Exception
            msg.Append("<div><span class=' PWTextError '>" & ex.Message & "</span></div>")
        Finally
            Cerrar(com)
        End Try
        msg.Append("</div></div></div></div>")
        Return msg.ToString
    End Function

    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function HelloWorld() As String
        ' Returns a fixed text and uses no session state.
        Dim t As String = "Hola a todos json"
        Return t
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function SeleccionaEnBD(ByVal ClaveInsercion As String, ByVal Value As Boolean) As String
        ' Unlike most methods here, success returns an empty string while failures return
        ' cResultadoCalculoAsincrono JSON, so callers tell them apart by emptiness.
        Dim com As _Apunte.cComunArea = Nothing
        Dim ret As New cResultadoCalculoAsincrono
        Try
            com = System.Web.HttpContext.Current.Session("VariablesGlobales")
            If com Is Nothing Then
                ' Refresh is set together with the "end session" text on both session checks.
                ret.mensajeError = "end session"
                ret.Refresh = True
                Return ret.ToJson
            End If
            If com.MiEmpleadoObject Is Nothing Then
                ret.mensajeError = "end session"
                ret.Refresh = True
                Return ret.ToJson
            End If

            com.Reabrir()
            ' Passes the insertion key and the selected flag to GetQuery2Seleccionados, which does
            ' the work.
            Dim vBool As Boolean = cCatalogProcesoCampo_Formulario.GetQuery2Seleccionados(com, ClaveInsercion, Value)
            com.BaseDatos.Cerrar()
            Return String.Empty
        Catch ex As Exception
            If Not com Is Nothing Then
                ' A user-facing message is built only when com was obtained; otherwise the JSON
                ' goes back without a message set.
                ret.mensajeError = cClaseBase.TrataErrorSTATIC(ex, com, "", True).MensajeDeErroralUsuario(com.ModoMensajeErrorAvanzado)
            End If
            Return ret.ToJson
        Finally
            Cerrar(com)
        End Try
    End Function

    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function ValidarCaptcha(ByVal strCapture As String) As String
        ' The result of SetHashValue for the submitted text is returned as is.
        Dim mensaje As String = _UtilCaptcha.cUtilCatpcha.SetHashValue(strCapture)
        Return mensaje
    End Function

    <System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function show_timezoneList(ByVal dt As String, ByVal hr As String, ByVal s As Boolean) As String
        Dim mensaje As String = String.Empty
        ' When getCComun fails, the method returns Nothing, so the client gets null rather than
        ' text.
        If Not Me.getCComun(mensaje) Then Return Nothing
        Try
            ' An empty date takes the database's current date, formatted with the user's date
            ' format, so it can be joined with hr.
            If _Comunes.cUtilCadena.IsNull(dt) Then dt = BD.Now.ToString(Me.cCom.FormatoFecha)
            ' The date and hour are joined with one space and must together match the chosen
            ' date-time format exactly.
            Dim strFullDate As String = dt & " " & hr
            Dim formatoFechaHora As String = String.Empty
            Dim formatoSoloHora As String = String.Empty
            ' s selects the formats with seconds, both for parsing the input and for printing each
            ' zone's hour.
            If s Then
                formatoFechaHora = Me.cCom.FormatoFechaHoraSegundos
                formatoSoloHora = Me.cCom.FormatoHoraSegundos
            Else
                formatoFechaHora = Me.cCom.FormatoFechaHora
                formatoSoloHora = Me.cCom.FormatoHora
            End If
            Return pshow_timezoneList(Me.cCom, strFullDate, formatoFechaHora, formatoSoloHora)
        Catch ex As Exception
            ' Any error yields an empty string, the same as a parse failure.
            Return String.Empty
        Finally
            Cerrar(Me.cCom)
        End Try
    End Function
    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Protected Function pshow_timezoneList(ByVal aCom As cComunArea, ByVal strFullDate As String, ByVal formatoFecha As String, ByVal formatoSoloHora As String) As String
        Try
            Dim f1 As Date
            Dim date2cnvt As Date
            ' Exact parsing with the user's culture; text that does not match formatoFecha gives
            ' an empty result.
            If Not Date.TryParseExact(strFullDate, formatoFecha, aCom.Cultura, System.Globalization.DateTimeStyles.None, date2cnvt) Then Return String.Empty
            ' The parsed time is read as the employee's own zone time and converted to UTC, which
            ' is then converted into each other zone.
            f1 = aCom.MiEmpleadoObject.TimeZone.ConvertTimeZoneDateToUTC(date2cnvt)

            ' The time zones come from cCom. show_timezoneList passes Me.cCom as aCom, so both
            ' refer to the same object there.
            Dim t = cCom.Get_TimeZonesUtilizadas
            Dim miZona = aCom.MiEmpleadoObject.TimeZone
            Dim sb As New System.Text.StringBuilder
            For Each timetz As cTimeZoneInfo In t.Values
                ' The user's own zone is left out of the list.
                If timetz.Id = miZona.Id Then Continue For
                Dim miHora As Date = timetz.ConvertUTCToTimeZoneDate(f1)
                ' Only the day of month is compared. If 23:30 in the user's zone is 01:30 in
                ' another zone, that line shows the full date-time format instead of just the
                ' hour.
                If date2cnvt.Day = miHora.Day Then
                    sb.AppendLine(miHora.ToString(formatoSoloHora) & " " & timetz.Descripcion)
                Else
                    sb.AppendLine(miHora.ToString(formatoFecha) & " " & timetz.Descripcion)
                End If
            Next
            ' One line per zone: the converted time, a space, then the zone description.
            Return sb.ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ChanGeTaB(ByVal NbF As String, ByVal RidF As String, ByVal Value As Integer) As String
        ' Single-tab variant; pChanGeTaB does the work with Multiple set to False.
        Return pChanGeTaB(False, NbF, RidF, Value)
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function ChanGeTaBMul(ByVal NbF As String, ByVal RidF As String, ByVal Value As Integer) As String
        ' Same as ChanGeTaB but routes to AddFtabXNombreMultiple.
        Return pChanGeTaB(True, NbF, RidF, Value)
    End Function

    ''' <summary>
    ''' Updates the visible-tab information kept in session for a form control. It returns an empty
    ''' string on success, JSON on session or inner errors, and raw exception text from the outer
    ''' handler.
    ''' </summary>
    Protected Function pChanGeTaB(ByVal Multiple As Boolean, ByVal Nombreformulario As String, ByVal IdActualcontrolFormulario As String, ByVal Value As Integer) As String
        Dim com As _Apunte.cComunArea = Nothing
        Dim ret As New cResultadoCalculoAsincrono
        Try
            com = System.Web.HttpContext.Current.Session("VariablesGlobales")
            If com Is Nothing Then
                ret.mensajeError = "end session"
                ret.Refresh = True
                Return ret.ToJson
            End If
            If com.MiEmpleadoObject Is Nothing Then
                ret.mensajeError = "end session"
                ret.Refresh = True
                Return ret.ToJson
            End If

            com.Reabrir()
            Dim ErrorText As String = String.Empty
            Try

                ' The visible-tab collection lives in session and is passed to the add methods,
                ' which take it along with the form name, control id and Value.
                Dim ColF As Microsoft.VisualBasic.Collection = CType(System.Web.HttpContext.Current.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS"), Microsoft.VisualBasic.Collection)

                If Multiple Then
                    cInfoTabsVisiblesParaControlFormulario.AddFtabXNombreMultiple(com, Nombreformulario, IdActualcontrolFormulario, Value, ColF, True, ErrorText)
                Else
                    cInfoTabsVisiblesParaControlFormulario.AddFtabXNombre(com, Nombreformulario, IdActualcontrolFormulario, Value, ColF, True, ErrorText)
                End If

                ' The collection is stored back so later requests see the changed tab.
                System.Web.HttpContext.Current.Session("INFORMACION_DE_TABS_VISIBLES_EN_FORMULARIOS") = ColF

            Catch ex As Exception
                ' Errors from the tab update are turned into a user message and returned as JSON,
                ' unlike the outer Catch.
                BD.Cerrar()
                ret.mensajeError = cClaseBase.TrataErrorSTATIC(ex, com, String.Empty, True).MensajeDeErroralUsuario(com.ModoMensajeErrorAvanzado)
                Return ret.ToJson
            End Try
            Return String.Empty
        Catch ex As Exception

            Return ex.Message
        Finally
            Cerrar(BD)
        End Try
    End Function

    ''' <summary>
    ''' Shared setup for the calculation endpoints. It returns True only when every step succeeds,
    ''' and only then are Formulario, ided, url and aXMLForm usable; otherwise mensajeError explains
    ''' why.
    ''' </summary>
    Protected Function getCComunCalculoAsinc(ByVal JSONDatos As String, ByRef Formulario As cCatalogFormulario, ByRef ided As String, ByRef url As String, ByRef aXMLForm As XmlNode, ByRef mensajeError As String) As Boolean
        Dim Doc As XmlDocument
        Try
            pCom = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
            ' The posted JSON becomes an XML document whose first child is the form node, carrying
            ' the idvsesion, nbform, idvalue, disparador and url attributes.
            Doc = JsonConvert.DeserializeXmlNode(JSONDatos)
            aXMLForm = Doc.ChildNodes(0)
            Dim aIdv As String
            Dim nbform As String
            Dim sideform As String
            aIdv = _Comunes.cUtilXML.strAttribute(aXMLForm, "idvsesion", "")
            nbform = _Comunes.cUtilXML.strAttribute(aXMLForm, "nbform", "")
            sideform = _Comunes.cUtilXML.strAttribute(aXMLForm, "idvalue", "")
            ided = _Comunes.cUtilXML.strAttribute(aXMLForm, "disparador", "")
            url = _Comunes.cUtilXML.strAttribute(aXMLForm, "url", "")
            ' The session check comes after the attributes are read, so those ByRef outputs are
            ' already filled even on this failure.
            If pCom Is Nothing Then
                mensajeError = _Comunes.cUtilCadena.AddError("end session")
                Return False
            End If

            ' The page state is stored in Session under the idvsesion value sent by the client.
            pAux = CType(System.Web.HttpContext.Current.Session(aIdv), cAuxPage_)
            If pAux Is Nothing Then
                mensajeError = _Comunes.cUtilCadena.AddError("end session")
                Return False
            End If
            ' The debug flag is copied from the session-wide object to the page's object before
            ' pCom is replaced by the page's own object on the next line.
            If Not pCom Is Nothing Then
                pAux.pb_Com.BaseDatos.debug = pCom.BaseDatos.debug
            End If

            pCom = pAux.pb_Com
            ' The database is reopened only after pCom points at the page's object.
            Me.BD.ReAbrir()
            Dim rf As _Apunte.cCatalogFormulario
            rf = pAux.Formulario
            If rf Is Nothing Then
                mensajeError = pCom.GetWord("¬Error: No se encuentra el formulario base")
                Return False
            End If

            ' The target form is searched inside the page's base form by name and id value.
            Formulario = rf.BuscarFormulario(nbform, sideform, Nothing, True)
            If Formulario Is Nothing Then
                mensajeError = pCom.GetWord("¬Error: Formulario no encontrado") & " [" & nbform & "]"
                Return False
            End If

            ' Posted field values are loaded into the form so calculations see what the user
            ' typed.
            If Formulario.CargarDatosDelformularioXXML__(aXMLForm, Nothing) = False Then
                mensajeError = pCom.GetWord("¬Error al cargar los datos del formulario") & " [" & nbform & "]"
                Return False
            End If
            Return True
        Catch ex As Exception
            mensajeError = ex.Message
            Return False
        End Try
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function EjecutarCalculoAsincrono(ByVal JSONDatos As String) As String
        Dim ret As New cResultadoCalculoAsincrono

        Try
            Dim Formulario As _Apunte.cCatalogFormulario = Nothing
            Dim ided As String = String.Empty
            Dim url As String = String.Empty
            Dim aXMLForm As XmlNode = Nothing
            If Not Me.getCComunCalculoAsinc(JSONDatos, Formulario, ided, url, aXMLForm, ret.mensajeError) Then
                Return ret.ToJson
            End If
            ' The posted values are loaded into the form a second time before the calculation
            ' runs.
            If Formulario.CargarDatosDelformularioXXML__(aXMLForm, Nothing) = False Then
                ret.mensajeError = pCom.GetWord("¬Error: No se pudo cargar la información del formulario") & "[" & Formulario.Nombre & "]"
                BD.Cerrar()
                Return ret.ToJson
            End If
            ' disparador must be a key of CamposFormulario, the field whose calculation is run.
            If Formulario.CamposFormulario.Contains(ided) = False Then
                ret.mensajeError = pCom.GetWord("¬Error: No se encuentra el campo disparador del cálculo") & "[" & ided & "]"
                BD.Cerrar()
                Return ret.ToJson
            End If

            Dim mCampo As _Apunte.cCatalogProcesoCampo = CType(Formulario.CamposFormulario(ided), _Apunte.cCatalogProcesoCampo)
            Dim Cx As New Microsoft.VisualBasic.Collection
            Dim iii As Integer
            Dim matrizvaloresini() As String, matrizvaloresfin As ArrayList


            matrizvaloresfin = New ArrayList

            ' The calculation writes its output strings into matrizvaloresfin; Cx goes in empty.
            Call mCampo.Ejecuta_Calculo_Asincrono(Nothing, Cx, matrizvaloresfin)
            ReDim matrizvaloresini(Cx.Count)

            ret.resultado.Clear()

            iii = 0
            ' Empty strings are dropped, so resultado holds only non-empty outputs in their
            ' original order.
            For Each s As String In matrizvaloresfin
                If Not cUtilCadena.IsNull(s) Then ret.resultado.Add(s)
            Next

            ret.mensajeError = String.Empty

            ' The JSON is built before the database is closed.
            Dim sJson As String = ret.ToJson
            BD.Cerrar()
            Return sJson
        Catch ex As Exception
            ret.resultado.Clear()
            ret.mensajeError = ex.Message
            Return ret.ToJson
        Finally
            Cerrar(BD)
        End Try

    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function EjecutarCalculoAsincronoGenericButton(ByVal JSONDatos As String, ByVal Confirm As Boolean, ByVal type As String) As String
        ' "bp" routes to the custom-button handler. Any other value, including empty, is treated
        ' as a design element.
        Select Case type
            Case "bp"
                Return EjecutarCalculoAsincronoBotonPers(JSONDatos, Confirm)
            Case Else
                Return EjecutarCalculoAsincronoElemDiseno(JSONDatos, Confirm)

        End Select
    End Function

    ''' <summary>
    ''' Runs the OnClick calculation of a form design element, with an optional validation and
    ''' confirmation step first.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
<System.Web.Script.Services.ScriptMethod(ResponseFormat:=System.Web.Script.Services.ResponseFormat.Json)> _
    Public Function EjecutarCalculoAsincronoElemDiseno(ByVal JSONDatos As String, ByVal Confirm As Boolean) As String
        Dim ret As New cResultadoCalculoAsincrono

        Try
            Dim Formulario As _Apunte.cCatalogFormulario = Nothing
            Dim ided As String = String.Empty
            Dim url As String = String.Empty
            Dim aXMLForm As XmlNode = Nothing
            If Not Me.getCComunCalculoAsinc(JSONDatos, Formulario, ided, url, aXMLForm, ret.mensajeError) Then
                Return ret.ToJson
            End If

            ' Here disparador is the key of a design element, not of a field.
            If Formulario.ElementosDiseno.Contains(ided) = False Then
                ret.mensajeError = pCom.GetWord("¬El elemento de diseño indicado no existe") & " [ED:" & ided & "]"
                Return ret.ToJson
            End If

            Dim ed As _Apunte.cCatalogFormularioElementoDiseno = CType(Formulario.ElementosDiseno(ided), _Apunte.cCatalogFormularioElementoDiseno)
            ' A hidden element is answered as not found or disabled, even if its calculation
            ' exists.
            If ed.Visible_ = False Then
                ret.mensajeError = pCom.GetWord("¬El recurso al que intenta acceder no se encuentra o está deshabilitado") & " [ED: " & ided & "]"
                Return ret.ToJson
            End If
            ' The click is audited before validation, so a click that fails validation is still
            ' logged.
            Call cAuditoria.LogAudit_Boton_(cCom, cAuditoria.eAuditoriaAccion.Pulsar, ed)
            ActualizarDatosProcesoForm(Formulario, aXMLForm)

            Dim mOnClick As _Apunte.cCalculo_ConFuncionesComoResultados = ed.Calculo_OnClick

            ' An element without an OnClick calculation returns Nothing, after auditing and
            ' updating the form data.
            If mOnClick Is Nothing Then Return Nothing
            ' Validation runs only when Confirm is False; a call with Confirm True skips this
            ' whole block.
            If Not ed.Calculo_Validate Is Nothing And Not Confirm Then
                ' A failed validation leaves its text in mensajeError and stops here.
                If ed.Ejecuta_Calculo_Validate_ParaEtiqueta(ret.mensajeError) = False Then
                    ret.resultado.Clear()
                    ret.Refresh = False

                    Return ret.ToJson
                End If

                ' A non-empty text from pAuxConfirmOrAlertAccion is sent back as the only result,
                ' and the OnClick is not run.
                Dim mjsq As String = pAuxConfirmOrAlertAccion(ed.Calculo_Validate, JSONDatos, "ed")
                If cUtilCadena.IsNotNull(mjsq) Then
                    ret.resultado.Clear()
                    ret.resultado.Add(mjsq)
                    ret.Refresh = False
                    Return ret.ToJson
                End If

            End If

            ' The process catalog is passed only when the container is a process form; otherwise
            ' Nothing goes in its place.
            If TypeOf ed.MiFormularioContenedor Is _Apunte.cCatalogFormulario_Proceso Then
                mOnClick.ActualizarResultadoCalculo(Nothing, CType(ed.MiFormularioContenedor, _Apunte.cCatalogFormulario_Proceso).MiCatalogProceso, ed.MiFormularioContenedor, ret.mensajeError, _Comunes.CDebugItem.eTipoCodigo.Ejecucion, ed.TrazaParaDebug & "[ On Click ]")
            Else
                mOnClick.ActualizarResultadoCalculo(Nothing, Nothing, ed.MiFormularioContenedor, ret.mensajeError, _Comunes.CDebugItem.eTipoCodigo.Ejecucion, ed.TrazaParaDebug & "[ On Click ]")
            End If

            If cUtilCadena.IsNotNull(ret.mensajeError) Then
                ret.resultado.Clear()
                ret.Refresh = False
                Return ret.ToJson
            End If

            ' A calculation that has no result functions answers with an empty result and no
            ' refresh.
            If Not mOnClick.ContieneFunciones Then
                ret.Refresh = False
                Return ret.ToJson
            End If
            Dim sRetRef As String = String.Empty
            Dim sRouteES As String = String.Empty

            ' Result functions that need no refresh run now. The executor returns client script in
            ' sRouteES and any error text in sRetRef.
            If Not mOnClick.get_ContieneFuncionesRefresco(Formulario.Estilo) Then
                Dim ejecutor As New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(cCom, ed.MiFormularioContenedor)
                sRouteES = ejecutor.EjecutarFuncionesResultadoAsincronas(mOnClick.FuncionesResultadoCalculo, sRetRef, url)

                If cUtilCadena.IsNull(sRetRef) Then
                    ret.resultado.Add(sRouteES)

                    ' por defecto falso... 
                    ret.Refresh = False
                Else
                    ret.resultado.Clear()
                    ret.mensajeError = sRetRef
                End If
            Else
                ' Functions that need a refresh are deferred. They are stored in
                ' Session("ParametroResultado"), and the client gets a script that clicks the
                ' hidden BTN_EjecutarResultado_ button of the form, or of the page's base form
                ' when the form is a table form.
                If TypeOf Formulario Is _Apunte.cCatalogFormulario_ParaTabla Then
                    sRouteES = " $('#BTN_EjecutarResultado_" & pAux.Formulario.AjaxJSInfoNombreControl & "').click();"
                Else
                    sRouteES = " $('#BTN_EjecutarResultado_" & Formulario.AjaxJSInfoNombreControl & "').click();"
                End If
                Session("ParametroResultado") = mOnClick.FuncionesResultadoCalculo
                ret.resultado.Add(sRouteES)
                ret.Refresh = True
            End If

            Return ret.ToJson
        Catch ex As Exception
            ret.resultado.Clear()
            ret.mensajeError = ex.Message
            Return ret.ToJson

        Finally
            ' The database is closed on every path, including the early returns above.
            Cerrar(BD)
        End Try
    End Function

End Class
