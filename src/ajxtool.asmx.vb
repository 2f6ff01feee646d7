' Exposes script-callable JSON web methods that act on objects held in the ASP.NET session:
' debug-buffer control for the database layer, opening or closing a process (agenda) page, pinning
' the branch menu, and saving answers, follow-up marks and seen flags. Most methods follow one
' pattern: load the common area and/or an auxiliary page from session, reopen its database, do the
' work, then close the database in a Finally block. getCComunAux sets the pAux and pCom fields
' that the cCom, BD, Agenda and Proceso properties read, so it must run before those properties
' are used. Results reach the client as string arrays, with an error message in one slot and
' JavaScript or CSS text in another.
Option Explicit On
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.XPath

Imports System.Web.Script.Services
Imports _Comunes.cHERRAMIENTAS


<System.ComponentModel.ToolboxItem(False)> _
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ScriptService()> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ajxtool
    Inherits System.Web.Services.WebService

	''' <summary>
	''' Fallback common area for cCom when no auxiliary page is loaded; getCComunAux first sets it
	''' from "VariablesGlobales" and then replaces it with the auxiliary page's own common area.
	''' </summary>
	Private pCom As _Apunte.cComunArea = Nothing

#Region " DeBuG "

    ''' <summary>
    ''' Walks every session entry and clears the debug buffer of each value that is a common area or
    ''' an auxiliary page. Entries with non-string keys are skipped. Each entry has its own Try, so
    ''' a failing entry does not stop the others.
    ''' </summary>
    <WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub DebugClear()
		For Each dato As Object In HttpContext.Current.Session.Keys
			If (TypeOf (dato) Is String) Then
				Try
					Dim obj As Object
					obj = CType(HttpContext.Current.Session.Item(dato), Object)
					If (TypeOf (obj) Is _Apunte.cComunArea) Then
						pAux_DebugClear(CType(obj, _Apunte.cComunArea))
					End If
					If (TypeOf (obj) Is cAuxPage_) Then
						pAux_DebugClear(CType(obj, cAuxPage_))
					End If
				Catch ex As Exception

				End Try
			End If
		Next

	End Sub
	''' <summary>
	''' Same session walk as DebugClear, but it resumes recording in every debug buffer it finds.
	''' </summary>
	<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
	Public Sub DebugContinue()
		For Each dato As Object In HttpContext.Current.Session.Keys
			If (TypeOf (dato) Is String) Then
				Try
					Dim obj As Object
					obj = CType(HttpContext.Current.Session.Item(dato), Object)
					If (TypeOf (obj) Is _Apunte.cComunArea) Then
						pAux_DebugContinue(CType(obj, _Apunte.cComunArea))
					End If
					If (TypeOf (obj) Is cAuxPage_) Then
						pAux_DebugContinue(CType(obj, cAuxPage_))
					End If
				Catch ex As Exception

				End Try
			End If
		Next

	End Sub
	''' <summary>
	''' Same session walk as DebugClear, but it pauses recording in every debug buffer it finds.
	''' </summary>
	<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
	Public Sub DebugPause()
		For Each dato As Object In HttpContext.Current.Session.Keys
			If (TypeOf (dato) Is String) Then
				Try
					Dim obj As Object
					obj = CType(HttpContext.Current.Session.Item(dato), Object)
					If (TypeOf (obj) Is _Apunte.cComunArea) Then
						pAux_DebugPause(CType(obj, _Apunte.cComunArea))
					End If
					If (TypeOf (obj) Is cAuxPage_) Then
						pAux_DebugPause(CType(obj, cAuxPage_))
					End If
				Catch ex As Exception

				End Try
			End If
		Next

	End Sub
	''' <summary>
	''' Drains the debug buffer of the "VariablesGlobales" common area into table rows. In each row,
	''' slot 0 is the row CSS class and slot 1 is the HTML cells. A status of 0 only clears the
	''' buffer. It returns Nothing when there is no database or buffer, when no non-command item was
	''' extracted, or when any exception occurs, including a missing session entry.
	''' </summary>
	<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
	Public Function DebugGetBuffer(ByVal status As Integer) As String()()
		Try

			Dim otComun As _Apunte.cComunArea = CType(HttpContext.Current.Session.Item("VariablesGlobales"), _Apunte.cComunArea)
			Dim otDb As _Comunes.cbasedatos = otComun.BaseDatos
			If (otDb Is Nothing) Then Return Nothing
			If (otDb.debug Is Nothing) Then Return Nothing

			If (status = 0) Then
				otDb.debug.Clear()
				Return Nothing
			End If

			Dim otItem As _Comunes.CDebugItem
			otItem = otDb.debug.Extract

			Dim Resultado()() As String = Nothing
			Dim N As Integer = 0
			' Extract consumes items, so a second call sees only items added after this one.
			While Not (otItem Is Nothing)
				' Command items produce no row, but the loop must still advance past them.
				If (otItem.Tipo = _Comunes.CDebugItem.eTipoCodigo.Command) Then
					otItem = otDb.debug.Extract
				Else
					' The array grows by one row per item; N is always the index of the next free
					' row.
					ReDim Preserve Resultado(N)
					Resultado(N) = New String(1) {}
					Dim sNuevaFilaCol1 As String
					' Untyped items get an empty title in the type column.
					sNuevaFilaCol1 = CStr(IIf(otItem.Tipo = _Comunes.CDebugItem.eTipoCodigo.NoTipificado, String.Empty, otItem.Tipo.ToString))
					Dim sCls As String = pUtilTipoDebug2CSSClass(otItem.Tipo)
					If (String.IsNullOrEmpty(otItem.Err)) Then
						' The thresholds are strict: 600 ms gives slow2, 200 ms gives slow1, and
						' exactly 100 ms gives neither. An error replaces both speed classes.
						If (otItem.Mseg > 500) Then
							sCls += "  PWTableRowDebug slow2 "
						ElseIf (otItem.Mseg > 100) Then
							sCls += "  PWTableRowDebug slow1 "
						End If
					Else
						sCls += "  PWTableRowDebug error "
						sNuevaFilaCol1 += "!!!"
					End If

					Dim sNuevaFilaCol2 As String
					sNuevaFilaCol2 = otItem.FHora.ToString("HH:mm:ss")


					Resultado(N)(0) = sCls
					Resultado(N)(1) = "<td class=' typecolumn  PWTableCell ' title=" + _Comunes.cUtilCadena.Str2JavascriptParametro(sNuevaFilaCol1, "'") + "></td>"
					Resultado(N)(1) += "<td class=' PWTableCell '>" + sNuevaFilaCol2 + "</td>"
					Resultado(N)(1) += "<td class=' PWTableCell '>" + otItem.Mseg.ToString + "</td>"
					Resultado(N)(1) += "<td class=' PWTableCell '>" + pPrepareDebugInfo(otItem) + "</td>"
					' This modifies the extracted item itself, putting the extra info above the
					' SQL text.
					If (Not String.IsNullOrEmpty(otItem.AdicionaInfo2Debug)) Then
						otItem.SQl = otItem.AdicionaInfo2Debug + vbCrLf + otItem.SQl
					End If
					' The SQL is HTML-encoded first. vbCrLf is replaced before lone vbCr or vbLf,
					' so a CR-LF pair becomes one break instead of two.
					Resultado(N)(1) += "<td class=' PWTableCell ' colspan='5'>" + System.Web.HttpUtility.HtmlEncode(otItem.SQl).Replace(vbCrLf, "</br>").Replace(vbCr, "</br>").Replace(vbLf, "</br>") + "</td>" + vbCrLf

					' An error adds a second row directly after its item's row; N is advanced here
					' and again at the end of the item.
					If Not (String.IsNullOrEmpty(otItem.Err)) Then
						N += 1

						ReDim Preserve Resultado(N)
						Resultado(N) = New String(1) {}
						Resultado(N)(0) = " PWTableRowDebug   PWTableRowDebug error "
						' The cell starts as Nothing, and concatenating onto Nothing yields just
						' the appended text.
						Resultado(N)(1) += "<td class=' PWTableCell ' colspan='5'>" + otItem.Err.Replace(vbCrLf, "</br>").Replace(vbCr, "</br>").Replace(vbLf, "</br>") + "</td>"

					End If
					otItem = otDb.debug.Extract
					N += 1
				End If
			End While
			' Stores the common area back under the same session key after draining its buffer.
			HttpContext.Current.Session.Item("VariablesGlobales") = otComun

			Return Resultado

		Catch ex As Exception
			Return Nothing
		End Try


	End Function
	''' <summary>
	''' Aux-page overload that forwards to the overload for the page's own common area.
	''' </summary>
	Private Shared Sub pAux_DebugClear(ByVal aAuxPage As cAuxPage_)
		If (aAuxPage Is Nothing) Then Exit Sub
		pAux_DebugClear(aAuxPage.pb_Com)
	End Sub
	''' <summary>
	''' Each missing link (area, database, buffer) exits silently instead of throwing.
	''' </summary>
	Private Shared Sub pAux_DebugClear(ByVal aCom As _Apunte.cComunArea)
		If (aCom Is Nothing) Then Exit Sub
		Dim otdb As _Comunes.cbasedatos = aCom.BaseDatos
		If (otdb Is Nothing) Then Exit Sub
		If (otdb.debug Is Nothing) Then Exit Sub
		otdb.debug.Clear()
	End Sub

	''' <summary>
	''' Turns separators into line breaks and bolds parenthesised parts. For example, "a,b(c)"
	''' becomes "a&lt;/br&gt;b&lt;/br&gt;&lt;b&gt;c&lt;/b&gt;&lt;/br&gt;". A Nothing Info throws,
	''' which makes DebugGetBuffer return Nothing.
	''' </summary>
	Private Shared Function pPrepareDebugInfo(ByVal aDbgItem As _Comunes.CDebugItem) As String
		Dim sResult As String = aDbgItem.Info.Replace(vbCrLf, "</br>").Replace("|", "</br>").Replace(",", "</br>").Replace("(", "</br><b>").Replace(")", "</b></br>")
		Return sResult
	End Function

	''' <summary>
	''' Maps a debug type to row classes on top of the base " PWTableRowDebug ". Lista and
	''' ListaPreparar are matched but add nothing, so they get only the base class, the same as
	''' unlisted types. Trazas repeats the base class and adds traza.
	''' </summary>
	Private Shared Function pUtilTipoDebug2CSSClass(ByVal aTipo As _Comunes.CDebugItem.eTipoCodigo) As String
		Dim sResult As String = " PWTableRowDebug "
		Select Case aTipo
			Case _Comunes.CDebugItem.eTipoCodigo.CargaAgenda, _Comunes.CDebugItem.eTipoCodigo.CargaAgendaTraza : sResult += " PWDbgAgenda "
			Case _Comunes.CDebugItem.eTipoCodigo.Arbol : sResult += " PWDbgArbol "
			Case _Comunes.CDebugItem.eTipoCodigo.Aviso : sResult += " PWDbgAviso "
			Case _Comunes.CDebugItem.eTipoCodigo.Calendario : sResult += " PWDbgCalendario "
			Case _Comunes.CDebugItem.eTipoCodigo.Campo : sResult += " PWDbgCampo "
			Case _Comunes.CDebugItem.eTipoCodigo.CampoForm : sResult += " PWDbgCampo PWDbgCampoForm "
			Case _Comunes.CDebugItem.eTipoCodigo.ED_ArbolValores, _Comunes.CDebugItem.eTipoCodigo.ED_Nomina, _Comunes.CDebugItem.eTipoCodigo.ED_NominaPreparar, _Comunes.CDebugItem.eTipoCodigo.ED_NominaRehacer, _Comunes.CDebugItem.eTipoCodigo.ED_Reestructurar : sResult += " PWDbgED "
			Case _Comunes.CDebugItem.eTipoCodigo.Formulario : sResult += " PWDbgFormulario "
			Case _Comunes.CDebugItem.eTipoCodigo.Lista, _Comunes.CDebugItem.eTipoCodigo.ListaPreparar
			Case _Comunes.CDebugItem.eTipoCodigo.Rendimiento, _Comunes.CDebugItem.eTipoCodigo.SQL : sResult += " PWDbgSistema "
			Case _Comunes.CDebugItem.eTipoCodigo.PrimerVistazo : sResult += " PWDbgPrimerVistazo "
			Case _Comunes.CDebugItem.eTipoCodigo.Repositorio : sResult += " PWDbgRepositorio "
			Case _Comunes.CDebugItem.eTipoCodigo.Tab : sResult += " PWDbgTab "
			Case _Comunes.CDebugItem.eTipoCodigo.WebService : sResult += " PWDbgWebService "
			Case _Comunes.CDebugItem.eTipoCodigo.Trazas : sResult += " PWTableRowDebug traza "
		End Select
		Return sResult
	End Function
	''' <summary>
	''' Aux-page overload that forwards to the overload for the page's own common area.
	''' </summary>
	Private Shared Sub pAux_DebugPause(ByVal aAuxPage As cAuxPage_)
		If (aAuxPage Is Nothing) Then Exit Sub
		pAux_DebugPause(aAuxPage.pb_Com)
	End Sub
	''' <summary>
	''' Pauses the buffer; it exits quietly if the area, database or buffer is missing.
	''' </summary>
	Private Shared Sub pAux_DebugPause(ByVal aCom As _Apunte.cComunArea)
		If (aCom Is Nothing) Then Exit Sub
		Dim otdb As _Comunes.cbasedatos = aCom.BaseDatos
		If (otdb Is Nothing) Then Exit Sub
		If (otdb.debug Is Nothing) Then Exit Sub
		otdb.debug.Pause()
	End Sub
	''' <summary>
	''' Aux-page overload that forwards to the overload for the page's own common area.
	''' </summary>
	Private Shared Sub pAux_DebugContinue(ByVal aAuxPage As cAuxPage_)
		If (aAuxPage Is Nothing) Then Exit Sub
		pAux_DebugContinue(aAuxPage.pb_Com)
	End Sub
	''' <summary>
	''' Resumes the buffer; it exits quietly if the area, database or buffer is missing.
	''' </summary>
	Private Shared Sub pAux_DebugContinue(ByVal aCom As _Apunte.cComunArea)
		If (aCom Is Nothing) Then Exit Sub
		Dim otdb As _Comunes.cbasedatos = aCom.BaseDatos
		If (otdb Is Nothing) Then Exit Sub
		If (otdb.debug Is Nothing) Then Exit Sub
		otdb.debug.Continuar()
	End Sub
#End Region

#Region " Proceso como Operación por el monton "
	''' <summary>
	''' Builds the JavaScript that opens process ag, returned in Resultado(1), with an error text in
	''' Resultado(0). A missing session gives "end session". An empty ag returns both slots empty. A
	''' new window is used in Seguimiento mode or when the config flag for searches (busqueda &gt;
	''' 0) or for normal lists is enabled.
	''' </summary>
	<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
	Public Function primerVistazoSelecionar(ByVal ag As String, ByVal modo As Integer, ByVal busqueda As Integer, ByVal URLOrigen As String) As String()
		Dim Resultado(1) As String

		Dim otC As _Apunte.cComunArea = CType(Session.Item("VariablesGlobales"), _Apunte.cComunArea)
		If (otC Is Nothing) Then
			Resultado(0) = "end session"
			Return Resultado
		End If
		otC.Reabrir()

		Try
			Dim abrir_window As Boolean
			Dim eModoF As cAuxListaActividades.eModoFuncionamiento
			If (_Comunes.cUtilCadena.IsNull(ag)) Then Return Resultado
			eModoF = CType(modo, cAuxListaActividades.eModoFuncionamiento)
			abrir_window = (eModoF = cAuxListaActividades.eModoFuncionamiento.Seguimiento)
			If (busqueda > 0) Then
				abrir_window = abrir_window Or otC.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA_EN_BUSQUEDAS")
			Else
				abrir_window = abrir_window Or otC.Habilitado("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA")
			End If


			Dim ventanaName As String
			ventanaName = cUtilMisc.AuxWindowName(otC, "Proceso_" + ag)

			Dim StrRedir As String
			' The agenda id is URL-escaped before it goes into the query string.
			StrRedir = "./WFProceso.aspx?id=" + Uri.EscapeDataString(ag)
			If (abrir_window) Then

				' A config value of "_tab" opens the page with no window features; any other value
				' opens a fixed 1000x800 popup.
				Dim sDestino As String = otC.Get_ConfigValue2String("CONFIG_ABRIR_PROCESO_EN_NUEVA_VENTANA", String.Empty).ToLower.Trim
				If (sDestino = "_tab") Then
					Resultado(1) = cUtilMisc.getAbrirVentana_JAVASCRIPT_ConCredencial(otC, StrRedir, ventanaName, String.Empty, False)
				Else
					Resultado(1) = cUtilMisc.getAbrirVentana_JAVASCRIPT_ConCredencial(otC, StrRedir, ventanaName, "toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,status=0,width=1000,height=800", False)
				End If

				Return Resultado
			Else
				' navigate=1 is added before the credential is created, so the credential is made
				' for the exact URL the frame will load.
				StrRedir += "&navigate=1"
				otC.CrearCredencial(StrRedir, "")
				'Comportamiento al cerrar guardamos memoria de origen
				cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ORIGEN_GuardarMemoriaDeOrigenAlAbrirUnaAgenda_ASINCRONO(otC, ag, URLOrigen)

				Select Case eModoF
					' Closes any window already showing this process, then navigates the
					' grandparent frame.
					Case cAuxListaActividades.eModoFuncionamiento.BusquedasPredefinidas
						Resultado(1) = "CerrarSiAbierta(" _
										 + _Comunes.cUtilCadena.Str2JavascriptParametro(ventanaName) + "); parent.parent.location.href=" _
										 + _Comunes.cUtilCadena.str2JqueryParametro(_Comunes.cUtilCadena.Str2URLParam(StrRedir)) + ";"

					Case cAuxListaActividades.eModoFuncionamiento.Primervistazo
						Dim sObjPare As String
						sObjPare = "parent"
						' From a search, the target frame is one level further up: "parent.parent"
						' instead of "parent".
						If (busqueda > 0) Then
							sObjPare += ".parent"
						End If
						Resultado(1) = "CerrarSiAbierta(" + _Comunes.cUtilCadena.Str2JavascriptParametro("Proceso_" + ag, "'") + "); " + sObjPare + ".location.href=" _
														 + _Comunes.cUtilCadena.Str2JavascriptParametro(StrRedir, "'") + ";"

					Case cAuxListaActividades.eModoFuncionamiento.Seguimiento
						'Nada que hacer
				End Select
			End If
			Return Resultado

		Catch ex As Exception
			' The exception message goes back to the caller in slot 0 and is also reported.
			Resultado(0) = ex.Message
			Me.TrataErropAux(Resultado(0), "primerVistazoSelecionar")
			Return Resultado
		Finally
			Cerrar(BD)
		End Try
	End Function
#End Region

#Region " Declaraciones "
	''' <summary>
	''' Returns the loaded auxiliary page only when it is a cWFProcesoAux_; otherwise it returns
	''' Nothing.
	''' </summary>
	Protected ReadOnly Property pAuxAg() As cWFProcesoAux_
		Get
			If (pAux Is Nothing) Then Return Nothing
			If (Not TypeOf (pAux) Is cWFProcesoAux_) Then Return Nothing
			Return CType(pAux, cWFProcesoAux_)
		End Get
	End Property
	''' <summary>
	''' Prefers the auxiliary page's common area; pCom is used only when no page is loaded.
	''' </summary>
	Protected ReadOnly Property cCom() As _Apunte.cComunArea
		Get
			If (pAux Is Nothing) Then
				Return pCom
			Else
				Return pAux.pb_Com
			End If
		End Get
	End Property

	Protected ReadOnly Property BD() As _Comunes.cbasedatos
		Get
			If (cCom Is Nothing) Then Return Nothing
			Return cCom.BaseDatos
		End Get
	End Property

	''' <summary>
	''' Returns Nothing when no auxiliary page is loaded; otherwise it reads the agenda through
	''' pAuxAg.
	''' </summary>
	Protected ReadOnly Property Agenda() As _Apunte.cAgenda
		Get
			If (pAux Is Nothing) Then Return Nothing
			Return pAuxAg.pAgenda
		End Get
	End Property
	Protected ReadOnly Property Proceso() As _Apunte.cProceso
		Get
			If (Agenda Is Nothing) Then Return Nothing
			Return Agenda.Proceso
		End Get
	End Property

#End Region

#Region " Tratar Error y Cerrar BD "
	''' <summary>
	''' Reports the error only when an auxiliary page with a common area is loaded, and always
	''' returns False.
	''' </summary>
	Protected Function TrataErropAux(ByVal TxtError As String, ByRef AdicionalInfo As String) As Boolean
		If (pAux IsNot Nothing AndAlso pAux.pb_Com IsNot Nothing) Then
			TrataErropAux(pAux.pb_Com, TxtError, AdicionalInfo)
		End If
		Return False
	End Function
	''' <summary>
	''' Forwards the error to the common area's handler and always returns False.
	''' </summary>
	Protected Function TrataErropAux(ByVal acom As _Apunte.cComunArea, ByVal TxtError As String, ByRef AdicionalInfo As String) As Boolean
		If (acom IsNot Nothing) Then
			acom.TrataError(TxtError, AdicionalInfo, "", True)
		End If
		Return False
	End Function
	''' <summary>
	''' Closes the database of the loaded auxiliary page; it does nothing when no page is loaded.
	''' </summary>
	Protected Sub Close()
		If (pAux IsNot Nothing AndAlso pAux.pb_Com IsNot Nothing) Then
			Me.Close(pAux.pb_Com)
		End If
	End Sub
	''' <summary>
	''' A Nothing area is ignored.
	''' </summary>
	Protected Sub Close(ByVal aCom As _Apunte.cComunArea)
		If (aCom Is Nothing) Then Exit Sub
		aCom.BaseDatos.Cerrar()
	End Sub

#End Region

	''' <summary>
	''' Loads the auxiliary page stored under identif and reopens its database. The global area's
	''' debug buffer is attached to the page's database, so its queries show up in the buffer that
	''' DebugGetBuffer reads. The global area must be read before pCom is overwritten with the
	''' page's area. Returns False with "end session" when the page is missing, or with the
	''' exception text on failure.
	''' </summary>
	Protected Function getCComunAux(ByVal identif As String, ByRef Mensaje As String) As Boolean
		Try
			pAux = CType(Session.Item(identif), cAuxPage_)
			pCom = CType(Session.Item("VariablesGlobales"), _Apunte.cComunArea)
			If (pAux Is Nothing) Then
				Mensaje = "end session"
				Return False
			End If
			pAux.pb_Com.Reabrir()
			If (pCom IsNot Nothing) Then
				pAux.pb_Com.BaseDatos.debug = pCom.BaseDatos.debug
			End If
			pCom = pAux.pb_Com
			Return True
		Catch ex As Exception
			Mensaje = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Like getCComunAux, but it also requires the page to hold an agenda, failing with "No Existe"
	''' otherwise.
	''' </summary>
	Protected Function getProcesoAux(ByVal identif As String, ByRef Mensaje As String) As Boolean
		Try
			If Not (getCComunAux(identif, Mensaje)) Then Return False
			If (pAuxAg.pAgenda Is Nothing) Then
				Mensaje = "No Existe"
				Return False
			End If
			Return True
		Catch ex As Exception
			Mensaje = ex.Message
			Return False
		End Try
	End Function

#Region " Bifurcaciones "
		''' <summary>
		''' Saves the branch-menu pin preference and returns the pin CSS class in slot 0 and the
		''' icon as a CSS url() in slot 1. The preference is set before the common area is checked,
		''' so a missing area still leaves it changed, with empty slots returned.
		''' </summary>
		<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
		Public Function DesplegarMenuBifurcaciones(ByVal Value As Boolean, ByVal idAgenda As Integer) As String()
			Dim otT As _Apunte.cPreferenciasDeUsuario = CType(System.Web.HttpContext.Current.Session("PreferenciasDeUsuario"), _Apunte.cPreferenciasDeUsuario)
			Dim Resultado(2) As String
			If otT Is Nothing Then Return Resultado
			otT.BaseDatos.ReAbrir()
			otT.DesplegarBifurcaciones = Value
			Dim otC As _Apunte.cComunArea = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
			If otC Is Nothing Then Return Resultado
			If (Value) Then
				Resultado(0) = " PWBifurcaciones_Chincheta fijo "
				Resultado(1) = "url(" + _Apunte.cAppIco.UrlIcoXNombre("cabecera_chincheta_fijo.png", otC) + ")"
			Else
				Resultado(0) = " PWBifurcaciones_Chincheta "
				Resultado(1) = "url(" + _Apunte.cAppIco.UrlIcoXNombre("cabecera_chincheta.png", otC) + ")"
			End If

			Return Resultado
		End Function
#End Region

	''' <summary>
	''' Returns a one-item list: an empty string when AddRespuesta succeeds, or the error message.
	''' If AddRespuesta returns False, the list stays empty. The phase is flagged as answered before
	''' the answer is attempted.
	''' </summary>
	<WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
	Public Function agendaRespuestaResponder(ByVal identif As String, ByVal t As Boolean, ByVal c As Boolean, ByVal r As String) As List(Of String)

		Dim mensaje As String
		agendaRespuestaResponder = New List(Of String)

		Try
			mensaje = String.Empty

			'Coger el Proceso Asociado
			If Not (Me.getProcesoAux(identif, mensaje)) Then
				agendaRespuestaResponder.Add(mensaje)
				Exit Function
			End If

			pAuxAg.YaHayRespuestasEnEstaFase = True

			Try
				If pAuxAg.pAgenda.AddRespuesta(r, t, c) Then
					agendaRespuestaResponder.Add(String.Empty)
				End If
			Catch ex As Exception
				agendaRespuestaResponder.Add(ex.Message)
			End Try

		Catch ex As Exception
			Me.TrataErropAux(ex.Message, "agendaRespuestaResponder(" + identif + ")")
		Finally
			Me.Close()
		End Try

	End Function

#Region "Cerrar Proceso"

    ''' <summary>
    ''' Clears the agenda's session data and returns JavaScript in slot 1, with errors in slot 0.
    ''' With nw, the window closes, and tk also sends it to the abandon page. Without nw, the same
    ''' window navigates to the URL computed for single-window mode.
    ''' </summary>
    <WebMethod(EnableSession:=True), ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Function agendaClose(ByVal identif As String, ByVal nw As Boolean, ByVal tk As Boolean) As String()
		Dim jsMensaje(2) As String
		Try

			If Not (Me.getProcesoAux(identif, jsMensaje(0))) Then
				Return jsMensaje
			End If

			cUtilcomportamientoAlCerrarAgenda.LimpiarSesion(Me.Agenda.IdAgenda, Me.Session)

			If (nw) Then
				' IIf returns Object, so & is used to concatenate its result as text.
				jsMensaje(1) = " window.close();" & IIf(tk, " location.href='./WFAbandon.aspx';", "")
			Else
				jsMensaje(1) = " location.href=" + _Comunes.cUtilCadena.Str2JavascriptParametro(cUtilcomportamientoAlCerrarAgenda.SalirDeLaPagina_EnModoVentanaUnica_GetNewURL(Me.cCom, Agenda.IdAgenda, Session), "'")
			End If

		Catch ex As Exception
			jsMensaje(0) = ex.Message
			Me.TrataErropAux(ex.Message, "agendaClose(" + identif + ")")
		Finally
			Me.Close()
		End Try
		Return jsMensaje
	End Function

#End Region

#Region " Guardar si esta marcado en seguimeinto "

    ''' <summary>
    ''' Returns True only when the follow-up mark is stored. A missing session or a failed update is
    ''' reported through TrataErropAux and returns False.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json), WebMethod(EnableSession:=True)>
    Public Function agendaMarcaCampoForm(ByVal idagenda As String, ByVal marca As Boolean) As Boolean
		Dim aux As Boolean
		Dim otC As _Apunte.cComunArea = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
		Try
			If otC Is Nothing Then
				MyClass.TrataErropAux("¬No se ha podido realizar la operación", "agendaMarcaCampoForm(" + idagenda + ")")
				Return False
			End If
			' The database is reopened before the update and closed again in Finally; Close
			' accepts a Nothing area.
			otC.Reabrir()
			If (_Apunte.cAgenda.CambiarMarcaSeguimiento(idagenda, (marca), otC)) Then
				aux = True
			Else
				MyClass.TrataErropAux(otC.GetWord("¬Error al actualizar la marca de seguimiento", Nothing), "agendaMarcaCampoForm(" + idagenda + ")")
				aux = False
			End If
		Catch ex As Exception
			MyClass.TrataErropAux(ex.Message, "agendaMarcaCampoForm(" + idagenda + ")")
			aux = False
		Finally
			MyClass.Close(otC)
		End Try
		Return aux
	End Function

#End Region

#Region " Guardar si ha sido visualizada "

    ''' <summary>
    ''' Marks the agenda as seen and returns True only on success; failures are reported and return
    ''' False.
    ''' </summary>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json), WebMethod(EnableSession:=True)>
    Public Function agendaVistoCampoForm(ByVal idagenda As String) As Boolean
		Dim aux As Boolean
		Dim otC As _Apunte.cComunArea = CType(System.Web.HttpContext.Current.Session("VariablesGlobales"), _Apunte.cComunArea)
		Try
			If otC Is Nothing Then
				MyClass.TrataErropAux("¬No se ha podido realizar la operación", "agendaVistoCampoForm(" & idagenda & ")")
				Return False
			End If
			otC.Reabrir()
			' With credential security enabled, a credential for the print-preview URL is created
			' before the seen flag is changed.
			If (otC.Habilitado("SEGURIDAD_CREDENCIALES")) Then
				otC.CrearCredencial("./WFProcesoPrint.aspx?id=" + idagenda + "&preview=1", "")
			End If
			If (_Apunte.cAgenda.CambiarVisto(idagenda, otC)) Then
				aux = True
			Else
				MyClass.TrataErropAux(otC.GetWord("¬Error al actualizar si ha sido visto", Nothing), "agendaVistoCampoForm(" & idagenda & ")")
				aux = False
			End If
		Catch ex As Exception
			MyClass.TrataErropAux(ex.Message, "agendaVistoCampoForm(" & idagenda & ")")
			aux = False
		Finally
			MyClass.Close(otC)
		End Try
		Return aux
	End Function

#End Region

End Class
