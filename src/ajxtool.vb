Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports _Comunes
Imports _Apunte
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Partial Class ajxtool
    Inherits System.Web.Services.WebService


#Region "Auxiliar de proceso"
    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function ReloadParticipante(identif As String) As String()
        Dim strOut(4) As String
        Try
            'Cargar el ID
            If Not getProcesoAux(identif, strOut(0)) Then Return strOut

            Dim divPart As New HtmlGenericControl("div")
            cAuxProceso.CargarListaParticipantes(cCom, Me.Agenda, divPart, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False, identif)

            If cCom.EsVisible("AGENDA_PARTICIPANTES_HORARIO") And Agenda.Tipo <> _Apunte.eCatalogAgenda.Incidencias Then
                cAuxProceso.CargarHorarioParticipantes_(cCom, Agenda, divPart, Nothing, pAuxAg.Fecha_Horario)
            End If

            strOut(1) = Agenda.IdAgenda
            strOut(2) = cCom.GetWord("¬Participantes") & IIf(pAuxAg.ContadorDeParticipantes > 0, " (" & pAuxAg.ContadorDeParticipantes.ToString & ")", String.Empty)
            strOut(3) = cUtilMisc.RenderControl(divPart)
            strOut(4) = cUtilMisc.Script_Para_ActivarDatepicker(cCom, "WFProceso_Horario_Fecha")
        Catch ex As Exception
            TrataErropAux(ex.Message, "ReloadParticipante(" & identif & ")")
            strOut(0) = ex.Message
        Finally
            Me.Close()
        End Try
        Return strOut
    End Function
#End Region


#Region "Auxiliar de Agendas"
    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function DropDownListCliente_Changed(ByVal IdCliente As String, ByVal IdAgenda As String) As String
        Dim pWFAux As cWFProcesoAux_ = HttpContext.Current.Session("WFProceso" & IdAgenda)
        If pWFAux Is Nothing Then Return String.Empty
        pWFAux.ReabrirBD_()
        pWFAux.pAgenda.IdCliente = IdCliente
        Dim sComboProyectos As String = CargaComboProyectosAjax(pWFAux.pAgenda, IdCliente)
        pWFAux.CerrarBD_()
        HttpContext.Current.Session("WFProceso" & IdAgenda) = pWFAux
        Return sComboProyectos
    End Function
    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Sub DropDownListProyecto_Changed(ByVal IdProyecto As String, ByVal IdAgenda As String)
        Dim pWFAux As cWFProcesoAux_ = HttpContext.Current.Session("WFProceso" & IdAgenda)
        If pWFAux Is Nothing Then Exit Sub
        pWFAux.ReabrirBD_()
        pWFAux.pAgenda.IdProyecto = IdProyecto
        pWFAux.CerrarBD_()
        HttpContext.Current.Session("WFProceso" & IdAgenda) = pWFAux
    End Sub
    Private Shared Function CargaComboProyectosAjax(ByVal aAgenda As cAgenda, ByVal IdCliente As String) As String
        Dim lista As Collection
        Dim sbOut As New System.Text.StringBuilder, boolExiste As Boolean

        'cargamos los combos
        Try
            If aAgenda Is Nothing Then Return Nothing
            boolExiste = False
            'PROYECTO
            Dim pCom As cComunArea = aAgenda.MiCom
            If pCom.MiEmpleadoObject.DNI = aAgenda.Creador.DNI Or cUtilCadena.IsNull(aAgenda.IdAgenda) Then
                sbOut.Append("<option value=''>" & pCom.GetWord("¬--- Selecciona un proyecto ---") & "</option>")
                If cUtilCadena.IsNull(IdCliente) Then Return sbOut.ToString
                lista = cProyecto.ListaProyectosDisponibles(pCom, pCom.MiContratoId, IdCliente)
                Dim li As cProyecto
                Dim sLi As String
                Dim Li_ As System.Web.UI.WebControls.ListItem
                For Each li In lista
                    sLi = "[" & li.Id & "] " & pCom.GetWord(li.Nombre)
                    Li_ = New System.Web.UI.WebControls.ListItem(sLi, li.Id)
                    If li.Id = aAgenda.IdProyecto Or lista.Count = 1 Then
                        sbOut.Append("<option value='" & li.Id & "' selected>" & cUtilCadena.Str2InnerHtmlEncode(sLi) & "</option>")
                    Else
                        sbOut.Append("<option value='" & li.Id & "'>" & cUtilCadena.Str2InnerHtmlEncode(sLi) & "</option>")
                    End If
                    If li.Id = aAgenda.IdProyecto Then boolExiste = True
                Next
                If Not boolExiste And Not cUtilCadena.IsNull(aAgenda.IdProyecto) Then
                    sbOut.Append("<option value='" & aAgenda.IdProyecto & "'>[" & aAgenda.IdProyecto & "] " & pCom.GetWord(aAgenda.NBProyecto) & "</option>")
                End If
            Else
                sbOut.Append("<option value='" & aAgenda.IdProyecto & "'>[" & aAgenda.IdProyecto & "] " & pCom.GetWord(aAgenda.NBProyecto) & "</option>")
            End If
            Return sbOut.ToString

        Catch ex As Exception
            If aAgenda IsNot Nothing AndAlso aAgenda.MiCom IsNot Nothing Then
                cClaseBase.TrataErrorSTATIC(ex, aAgenda.MiCom, "WFProceso.CargaComboProyectosAjax", False)
            End If
        End Try
        Return String.Empty
    End Function
#End Region


#Region "Auxiliar de participantes"
    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function CargarHorarioParticipantes(ByVal IdAgenda As String, ByVal strFechaHorario As String, ByVal strFechaAgenda As String, ByVal strHoraMinuto As String, ByVal StrDurHoraMinuto As String) As String
        Dim pBD As cbasedatos = Nothing
        Try
            If cUtilCadena.IsNull(IdAgenda) Then IdAgenda = "0"
            Dim pWFAux As cWFProcesoAux_ = Session("WFProceso" & IdAgenda)
            If pWFAux Is Nothing Then Return String.Empty
            pWFAux.ReabrirBD_()
            pBD = pWFAux.pb_Com.BaseDatos

            Dim DurHoras, DurMinutos As Integer
            Dim FechaAgenda As cCIBFecha
            Dim FechaHoraSistema As cCIBFechaHora
            Dim FechaHorario As cCIBFecha = Nothing
            If cUtilCadena.IsNull(strFechaHorario) Then
                FechaHorario = pWFAux.Fecha_Horario
            Else
                FechaHorario = New cCIBFecha(strFechaHorario, pWFAux.pb_Com.FormatoFecha, pWFAux.pb_Com.Cultura)
                If FechaHorario.IsNothing Then FechaHorario = pWFAux.Fecha_Horario
            End If
            If FechaHorario.IsNothing Then FechaHorario = New cCIBFecha(pWFAux.pb_Com.BaseDatos.Now())

            FechaAgenda = Nothing
            If cUtilCadena.IsNull(strFechaAgenda) Then
                FechaAgenda = pWFAux.pAgenda.Fecha
            Else
                FechaAgenda = New cCIBFecha(strFechaAgenda, pWFAux.pb_Com.FormatoFecha, pWFAux.pb_Com.Cultura)
                If FechaAgenda.IsNothing Then FechaAgenda = pWFAux.pAgenda.Fecha
            End If
            If FechaAgenda.IsNothing Then FechaAgenda = New cCIBFecha(pWFAux.pb_Com.BaseDatos.Now())

            Dim ts As TimeSpan
            Dim Hora As Integer = 0
            Dim Minuto As Integer = 0
            DurHoras = 0
            DurMinutos = 0
            If cUtilCadena.IsNull(strHoraMinuto) Then strHoraMinuto = "00:00"
            If TimeSpan.TryParse(strHoraMinuto, ts) Then
                Hora = ts.Hours
                Minuto = ts.Minutes
            End If
            If cUtilCadena.IsNull(StrDurHoraMinuto) Then StrDurHoraMinuto = "00:00"
            If TimeSpan.TryParse(StrDurHoraMinuto, ts) Then
                DurHoras = ts.Hours
                DurMinutos = ts.Minutes
            End If

            If Hora > 23 Then Hora = 23
            If Hora < 0 Then Hora = 0
            If Minuto > 59 Then Minuto = 59
            If Minuto < 0 Then Minuto = 0
            If DurHoras > 24 Then DurHoras = 24
            If DurHoras < 0 Then DurHoras = 0
            If DurMinutos > 59 Then DurMinutos = 59
            If DurMinutos < 0 Then DurMinutos = 0
            If DurHoras = 24 Then DurMinutos = 0

            FechaHorario.Hora = Hora
            FechaHorario.Minuto = Minuto
            pWFAux.Fecha_Horario = FechaHorario
            pWFAux.pAgenda.Fecha = FechaAgenda
            pWFAux.pAgenda.Hora = New cCIBFecha(Format(Hora, "00") & Format(Minuto, "00"), "dd/MM/yyyy", Nothing)
            pWFAux.pAgenda.DuracionEstimada = DurHoras * 60 + DurMinutos

            FechaHoraSistema = cUtilMisc.TimeZoneUsuario_A_TimezoneSistema(FechaHorario, pWFAux.pb_Com)
            Dim strOut As String = cAuxProceso.CargarHorarioParticipantes(pWFAux.pAgenda, FechaHoraSistema)
            pWFAux.CerrarBD_()
            Session("WFProceso" & IdAgenda) = pWFAux
            Return strOut
        Catch ex As Exception
            Return ex.Message
        Finally
            If pBD IsNot Nothing Then pBD.Cerrar()
        End Try
    End Function

    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function CambiarEstadoXActividad(ByVal IdAgenda As String, ByVal DurEstValue As String, ByVal est As Integer) As String()
        Dim strOut(5) As String
        Dim RecargarParticipantes, RecargarEstados As Boolean
        Dim NuevoEstado As eEstadoActividad
        Dim PuedoModificar, Guardar As Boolean
        Dim Minutos As Integer
        Dim ts As TimeSpan
        Dim divPart As HtmlGenericControl

        If Not getProcesoAux("WFProceso" & IdAgenda, strOut(0)) Then
            TrataErropAux(strOut(0) & "(" & IdAgenda & ")", "CambiarEstadoXActividad")
            Return strOut
        End If
        Try
            If Agenda Is Nothing Then
                strOut(0) = "¬No existe(" & IdAgenda & ")"
                TrataErropAux(strOut(0), "CambiarEstadoXActividad")
                Return strOut
            End If
            RecargarEstados = False
            RecargarParticipantes = False
            Guardar = False
            PuedoModificar = Agenda.PuedoModificarAlParticipante(Agenda.ParticipanteActual)
            NuevoEstado = CType(est, eEstadoActividad)
            Dim modoAnterior As eModoAgenda = Agenda.ParticipanteActual.Modo
            Dim minutosAnteriores As Integer = Agenda.ParticipanteActual.Minutos
            If Agenda.EstadoActividad = NuevoEstado Then Return strOut
            If NuevoEstado = eEstadoActividad.Anulada Or Agenda.EstadoActividad = eEstadoActividad.Anulada Then Return strOut

            If NuevoEstado = eEstadoActividad.Informativa And Agenda.EstadoActividad <> eEstadoActividad.Informativa Then
                If Not PuedoModificar Then
                    strOut(0) = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado"
                    TrataErropAux(strOut(0), "CambiarEstadoXActividad")
                    Return strOut
                End If
                Agenda.ParticipanteActual.Modo = eModoAgenda.Informado
                Guardar = True
                RecargarEstados = True
                RecargarParticipantes = True
            ElseIf NuevoEstado <> eEstadoActividad.Informativa And Agenda.EstadoActividad = eEstadoActividad.Informativa Then
                Agenda.ParticipanteActual.Modo = eModoAgenda.Normal
                Guardar = True
                RecargarEstados = True
                RecargarParticipantes = True
            End If

            If NuevoEstado = eEstadoActividad.Finalizada Then
                If Agenda.ParticipanteActual.Minutos <= 0 Then
                    Minutos = 0
                    If TimeSpan.TryParse(DurEstValue & ":00", ts) Then
                        Minutos = CInt(ts.TotalMinutes)
                    End If
                    If Minutos > 0 Then
                        Agenda.ParticipanteActual.Minutos = Minutos
                    ElseIf Agenda.DuracionEstimada > 0 Then
                        Agenda.ParticipanteActual.Minutos = pAuxAg.pAgenda.DuracionEstimada
                    Else
                        Agenda.ParticipanteActual.Minutos = CInt(cCom.CatalogAgenda.MinutosPredefinidosXtipo(Agenda.Tipo))
                    End If
                End If
                Guardar = True
            ElseIf NuevoEstado = eEstadoActividad.Pendiente Then
                Agenda.ParticipanteActual.Minutos = 0
                Guardar = True
            End If

            If Guardar AndAlso cUtilCadena.IsNotNull(Agenda.IdAgenda) AndAlso Not Agenda.ParticipanteActual.Update() Then
                Agenda.ParticipanteActual.Modo = modoAnterior
                Agenda.ParticipanteActual.Minutos = minutosAnteriores
                strOut(0) = cCom.GetWord("¬Se ha producido un error al guardar los datos")
                TrataErropAux(strOut(0), "CambiarEstadoXActividad")
                Return strOut
            End If

            strOut(1) = cCom.GetWord(cAgenda.strXEstadoActividad(Agenda.EstadoActividad))
            strOut(2) = cAppIco.CSSUrlIcoXId_html(cAgenda.IcoXEstadoActividad(Agenda.EstadoActividad), cCom)
            If RecargarEstados Then
                strOut(3) = cAuxProceso.CargarLista_EstadosActividad(Agenda)
            End If
            If RecargarParticipantes Then
                divPart = New HtmlGenericControl("div")
                cAuxProceso.CargarListaParticipantes(cCom, Agenda, divPart, cAuxProceso.eModoPresentacionProceso.OperativaPlan, False, "WFProceso" & IdAgenda)
                strOut(4) = cUtilMisc.RenderControl(divPart)
            End If
            Return strOut
        Catch ex As Exception
            strOut(0) = ex.Message
            TrataErropAux(strOut(0), "CambiarEstadoXActividad")
            Return strOut
        Finally
            Cerrar(BD)
        End Try
    End Function

    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function CargarRespuestasAsinc(ByVal IdVsesion As String, ByVal RNS As String) As String
        Dim pComGlobal As cComunArea = HttpContext.Current.Session("VariablesGlobales")
        Dim pWFAux As cWFProcesoAux_ = HttpContext.Current.Session(IdVsesion)
        Dim pBD As cbasedatos
        If pWFAux Is Nothing Then Return "Error: al cargar los datos de sesión"
        Dim pCom As cComunArea = pWFAux.pb_Com
        pBD = pCom.BaseDatos
        If pBD Is Nothing Then Return False
        pBD.debug = pComGlobal.BaseDatos.debug
        pCom.Reabrir()
        Dim strOut As String = cAuxProceso.CargarRespuestas(pWFAux, RNS)
        pCom.BaseDatos.Cerrar()
        Return strOut
    End Function

    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function autocompletePartUiSearchList(ByVal query As String, ByVal Mode As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String()
        Dim lista As List(Of cAutocomplete_Item)
        Dim strError As String
        Dim strOut(1) As String
        strError = String.Empty
        If Not getProcesoAux(IdVsesion, strError) Then
            strOut(0) = strError
            TrataErropAux(strOut(0), "autocompletePartUiSearchList")
            Return strOut
        End If
        lista = New List(Of cAutocomplete_Item)
        Try
            Dim Inactivos As Boolean
            Dim js As JavaScriptSerializer
            Dim col As Collection
            Dim MaxRegistros As Integer
            Dim item As cAutocomplete_Item

            Inactivos = False
            MaxRegistros = 100
            col = cEmpleado.EmpleadosXTextoBusqueda(cCom, query, Inactivos, String.Empty, MaxRegistros, "basic")
            For Each emp As cEmpleadoBase In col
                item = New cAutocomplete_Item
                item.label = emp.NombreCompleto
                If cUtilCadena.IsNotNull(emp.NbPuesto) And Not (emp.NbPuesto.StartsWith("[") Or emp.NbPuesto.StartsWith("(")) Then
                    item.label &= " (" & emp.NbPuesto & ")"
                End If
                If cUtilCadena.IsNotNull(emp.NbArea) Then
                    item.label &= " - " & emp.NbArea
                End If
                item.value = emp.IDContrato
                item.active = emp.Activo
                item.exist = Agenda.Participantes(False).Contains(emp.IDContrato)
                lista.Add(item)
            Next
            js = New JavaScriptSerializer
            strOut(1) = js.Serialize(lista)
        Catch ex As Exception
            strOut(0) = ex.Message
            If cCom IsNot Nothing Then
                cClaseBase.TrataErrorSTATIC(ex, cCom, "WFProceso.autocompletePartUiSearchList", False)
            End If
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
        Return strOut
    End Function

    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function autocompleteDelegUiSearchList(ByVal query As String, ByVal Mode As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String()
        Dim lista As List(Of cAutocomplete_Item)
        Dim strError As String
        Dim strOut(1) As String
        strError = String.Empty
        If Not getProcesoAux(IdVsesion, strError) Then
            strOut(0) = strError
            TrataErropAux(strOut(0), "autocompleteDelegUiSearchList")
            Return strOut
        End If
        If Not Agenda.EsProceso Then
            strOut(0) = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado"
            TrataErropAux(strOut(0), "autocompleteDelegUiSearchList")
            Return strOut
        End If
        lista = New List(Of cAutocomplete_Item)
        Try
            Dim IdRol As String
            Dim Inactivos As Boolean
            Dim js As JavaScriptSerializer
            Dim col As Collection
            Dim sbContratos As System.Text.StringBuilder
            Dim MaxRegistros As Integer
            Dim sep As String
            Dim rol As cCatalogRol
            Dim item As cAutocomplete_Item

            sbContratos = New System.Text.StringBuilder
            IdRol = String.Empty
            If cUtilCadena.IsNotNull(IdRol) And IsNumeric(IdRol) Then
                rol = cCatalogRol.GetApropiateRolObject(cCom, IdRol, Nothing)
                If Not rol.LoadXId(IdRol) Then
                    strOut(0) = cCom.GetWord("¬Error al Cargar los datos del rol")
                    TrataErropAux(strOut(0), "autocompleteDelegUiSearchList")
                    Return strOut
                End If
                sep = String.Empty
                For Each cr As cContratoRolInfo In rol.ContratosRol
                    sbContratos.Append(sep & cr.IdContrato)
                    sep = ","
                Next
            End If

            Inactivos = False
            MaxRegistros = 100
            col = cEmpleado.EmpleadosXTextoBusqueda(cCom, query, Inactivos, sbContratos.ToString, MaxRegistros, "basic")
            For Each emp As cEmpleadoBase In col
                item = New cAutocomplete_Item
                item.label = emp.NombreCompleto
                If cUtilCadena.IsNotNull(emp.NbPuesto) And Not (emp.NbPuesto.StartsWith("[") Or emp.NbPuesto.StartsWith("(")) Then
                    item.label &= " (" & emp.NbPuesto & ")"
                End If
                If cUtilCadena.IsNotNull(emp.NbArea) Then
                    item.label &= " - " & emp.NbArea
                End If
                item.value = emp.IDContrato
                item.active = emp.Activo
                item.exist = Proceso.ContratosFaseActual(False).Contains(emp.IDContrato)
                lista.Add(item)
            Next
            js = New JavaScriptSerializer
            strOut(1) = js.Serialize(lista)
        Catch ex As Exception
            strOut(0) = ex.Message
            If cCom IsNot Nothing Then
                cClaseBase.TrataErrorSTATIC(ex, cCom, "WFProceso.autocompleteDelegUiSearchList", False)
            End If
        Finally
            If BD IsNot Nothing Then BD.Cerrar()
        End Try
        Return strOut
    End Function

    <WebMethod(enableSession:=True)> <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function autocompletePartUiSelected(ByVal value As String, ByVal Mode As String, ByVal Name As String, ByVal nbForm As String, ByVal IdValue As String, ByVal IdVsesion As String, ByVal nbcampo As String) As String
        Dim strError As String = String.Empty
        If Not getProcesoAux(IdVsesion, strError) Then Return strError
        Try
            Dim emp As cEmpleado
            Dim IdContrato As String
            Dim Modo As eModoAgenda
            Dim part As cAgendaTrabajo

            IdContrato = value
            Modo = eModoAgenda.Normal
            If IsNumeric(Mode) Then
                Modo = CType(CInt(Mode), eModoAgenda)
            End If
            emp = New cEmpleado(cCom)
            If Not emp.LoadXContrato(IdContrato) Then
                Return cCom.GetWord("¬No existe")
            End If
            If Not pAuxAg.pAgenda.Participantes(False).Contains(emp.IDContrato) Then
                part = pAuxAg.pAgenda.AddParticipante(emp, Modo, strError)
                If part Is Nothing Then
                    Return cCom.GetWord(strError)
                End If
                If cCom.Habilitado("CONFIG_AGENDA_GUARDAR_PARTICIPANTES_AL_INCORPORAR") And cUtilCadena.IsNotNull(pAuxAg.pAgenda.IdAgenda) Then
                    part.Insert()
                    pAuxAg.pAgenda.CambiarANoVistoRestoDeParticipantes(True, False, False)
                    pAuxAg.pAgenda.Actualizar_FechaDeActualizacion()
                End If
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            Cerrar(cCom)
        End Try
        Return String.Empty
    End Function
#End Region



End Class
