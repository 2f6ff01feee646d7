' Builds the page's controls in OnInit, then restores the list from the session on a postback or
' starts a new one. OnLoad rereads the rows and builds the pager, so that the pager's, the sort
' button's and the Excel button's click events can run. Those handlers only change the list's page
' or order, or send the export and end the request. OnPreRender then rereads the rows with those
' changes, draws the table, its sortable headers and the pager, and stores the list again under
' ClaveSesion. The list object is the only state carried from one request to the next.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Apunte
Imports _Comunes

''' <summary>
''' WFListaActividades.aspx?IdRep=: the list of the current user's activities
''' (cTablaListaActividades over Vw_Tarea_Trabajo_Corta), by pages, sorted by the column whose
''' header is clicked, exportable to Excel. A row opens its activity in WFProceso.aspx; closing
''' that activity comes back to the first glance of repository IdRep
''' (cUtilcomportamientoAlCerrarAgenda). The list's state (page, order) lives in the session,
''' one per repository, while the user stays on the page.
''' The page is built in code: register it in web.config system.web/httpHandlers.
''' </summary>
Public Class WFListaActividades
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Set in OnInit. Without a session, ComunAreaDeLaPagina redirects with endResponse True, so
    ''' the request ends and the later stages never run.
    ''' </summary>
    Private pCom As cComunArea
    ''' <summary>
    ''' Restored from the session on a postback or built by NuevaLista, and written back to the
    ''' session in every OnPreRender.
    ''' </summary>
    Private pLista As cTablaListaActividades
    Private pIdRep As String = String.Empty
    Private pTitulo As HtmlGenericControl
    Private pMensaje As HtmlGenericControl
    Private pContenedor As HtmlGenericControl
    Private pPaginador As CMenuDePaginacionPrimervistazo
    Private pHdOrden As HiddenField
    Private pBtnOrden As Button
    Private pBtnExcel As Button

    ''' <summary>
    ''' One key per repository, so lists opened for different repositories keep separate state:
    ''' IdRep "7" gives "WFListaActividades_7", and no IdRep gives "WFListaActividades_".
    ''' </summary>
    Private ReadOnly Property ClaveSesion As String
        Get
            Return "WFListaActividades_" & pIdRep
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        pCom = WFFormulario.ComunAreaDeLaPagina(Me)
        If pCom Is Nothing Then Exit Sub
        pIdRep = If(Request.QueryString("IdRep"), String.Empty).Trim

        ' The controls are created in OnInit so they exist before posted values and click events
        ' are bound to them.
        ConstruirPagina()

        ' A first visit never reuses the stored list, so coming back to the page starts again at
        ' page 1 in the default order.
        If IsPostBack Then pLista = TryCast(Session(ClaveSesion), cTablaListaActividades)
        If pLista Is Nothing Then pLista = NuevaLista()
        ' Points the list at this request's page object, since a list taken from the session was
        ' built with an earlier one.
        pLista.pPag = Me
    End Sub

    ''' <summary>
    ''' The list of the current user's activities (one row per activity they take part in), by
    ''' date and time, from page 1.
    ''' </summary>
    Private Function NuevaLista() As cTablaListaActividades
        Dim L As New cTablaListaActividades(pCom, Me)
        L.Id = "LISTAACTIVIDADES"
        L.SqlSelect = XXXXPrimerVistazoArbolNodeTag.SQL_CON_CAMPOS
        ' @p0 is bound to the first entry of SqlValores, the user's contract id, so only this
        ' user's rows are read.
        L.SqlWhere = "WHERE IDCONTRATO = @p0"
        L.SqlValores = {CInt(pCom.MiContratoId)}
        L.SqlOrder = XXXXPrimerVistazoArbolNodeTag.SQL_ORDER
        L.pPaginaActual = 1
        Return L
    End Function

    Private Sub ConstruirPagina()
        Controls.Add(New LiteralControl("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf))

        Dim Cabecera As New HtmlHead
        Dim Titulo As New HtmlTitle
        Titulo.Text = pCom.GetWord("¬Lista de actividades", Nothing)
        Cabecera.Controls.Add(Titulo)
        Cabecera.Controls.Add(New LiteralControl("<meta charset='utf-8'/>" & vbCrLf))
        Cabecera.Controls.Add(cScriptCliente.Cabecera(Me))
        Cabecera.Controls.Add(New LiteralControl("<style>" & ESTILO & "</style>" & vbCrLf))
        Controls.Add(Cabecera)

        Controls.Add(New LiteralControl(vbCrLf & "<body>" & vbCrLf))
        Dim Formulario As New HtmlForm
        Formulario.ID = "FormListaActividades"
        Controls.Add(Formulario)

        pTitulo = New HtmlGenericControl("h3")
        pTitulo.Attributes("class") = " PWTitulo "
        Formulario.Controls.Add(pTitulo)

        Dim Barra As New HtmlGenericControl("div")
        Barra.Attributes("class") = " PWcabecera_toolbar "
        Formulario.Controls.Add(Barra)
        pBtnExcel = New Button
        pBtnExcel.ID = "BtnExportarExcel"
        pBtnExcel.CssClass = " btn btn-default PWButton "
        pBtnExcel.Text = pCom.GetWord("¬Exportar a Excel", Nothing)
        AddHandler pBtnExcel.Click, AddressOf BtnExcel_Click
        Barra.Controls.Add(pBtnExcel)

        pMensaje = New HtmlGenericControl("div")
        pMensaje.Attributes("class") = " PWTextError "
        Formulario.Controls.Add(pMensaje)

        pContenedor = New HtmlGenericControl("div")
        pContenedor.ID = "DivListaActividades"
        ' The table is rebuilt from the list in every OnPreRender, so keeping it in view state
        ' would only add weight.
        pContenedor.EnableViewState = False
        Formulario.Controls.Add(pContenedor)

        pPaginador = New CMenuDePaginacionPrimervistazo(pCom, "LISTAACTIVIDADES")
        ' The pager's click calls IrAPagina, which only moves the page number; OnPreRender reads
        ' that page afterwards.
        pPaginador.MetodoParaIrAUnaPagina = AddressOf IrAPagina
        Formulario.Controls.Add(pPaginador)

        ' OrdenarListaActividades in SCRIPT writes the column key into this field and clicks the
        ' hidden button. Both IDs are static because the script finds them by those exact IDs.
        pHdOrden = New HiddenField
        pHdOrden.ID = "HdOrdenListaActividades"
        pHdOrden.ClientIDMode = ClientIDMode.Static
        Formulario.Controls.Add(pHdOrden)
        pBtnOrden = New Button
        pBtnOrden.ID = "BtnOrdenListaActividades"
        pBtnOrden.ClientIDMode = ClientIDMode.Static
        pBtnOrden.Style("display") = "none"
        AddHandler pBtnOrden.Click, AddressOf BtnOrden_Click
        Formulario.Controls.Add(pBtnOrden)

        Formulario.Controls.Add(New LiteralControl("<script type='text/javascript'>" & SCRIPT & "</script>"))
        Controls.Add(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>"))
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If Not IsPostBack Then
            ' Recorded only on the first request, so that closing an activity opened from here
            ' comes back to this page; postbacks add nothing more.
            cUtilcomportamientoAlCerrarAgenda.COMPORTAMIENTO_ALCERRAR_ANTERIOR_RegistrarPaginaenHistorico(pCom, Me)
        End If
        ' The pager's buttons must exist, as the user saw them, before their click is raised.
        If ActualizarLista(False) Then ConstruirPaginador()
    End Sub

    ''' <summary>
    ''' Reads the rows of the list and its columns again. False (with the message shown) when the
    ''' query failed.
    ''' </summary>
    Private Function ActualizarLista(ByVal aParaExcel As Boolean) As Boolean
        ' On failure the message is shown and the columns are not loaded, so callers skip the
        ' table and the pager.
        If Not pLista.ActualizarDatos() Then
            pMensaje.InnerText = pCom.GetWord("¬Error al cargar la lista de actividades", Nothing)
            Return False
        End If
        pLista.CargarColumnas(aParaExcel)
        Return True
    End Function

    Private Sub ConstruirPaginador()
        pPaginador.ConstruirMenuDePaginacion(TryCast(pLista.pSel, cSelectPaginacionManual_), pLista.pPaginaActual, True, Me)
    End Sub

    Private Sub IrAPagina(ByVal aPagina As Integer)
        ' Only records the page; the rows are read in OnPreRender, after every event handler has
        ' run.
        pLista.pPaginaActual = aPagina
    End Sub

    Private Sub BtnOrden_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The key is cleared after use so that it is not posted again with the next postback and
        ' made to sort a second time.
        If pHdOrden.Value <> String.Empty Then pLista.OrdenaPorColumna(pHdOrden.Value)
        pHdOrden.Value = String.Empty
    End Sub

    ''' <summary>
    ''' Sends every row of the list, in its current order and without images, as an Excel sheet.
    ''' </summary>
    Private Sub BtnExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' True loads the columns meant for export, which leave out the images shown on screen.
        If Not ActualizarLista(True) Then Exit Sub
        Dim Div As New HtmlGenericControl("div")
        pLista.InsertarTablaParaExportarAExcel(Div)
        ' The invariant culture fixes the writer's formatting, whatever culture
        ' ComunAreaDeLaPagina set on the thread.
        Dim Texto As New IO.StringWriter(CultureInfo.InvariantCulture)
        Div.RenderControl(New HtmlTextWriter(Texto))
        ' Response.End below stops the request, so OnPreRender does not run and the list is not
        ' saved on this request.
        pCom.BaseDatos.Cerrar()

        Response.Clear()
        Response.ContentType = "application/vnd.ms-excel"
        Response.ContentEncoding = Text.Encoding.UTF8
        Response.AddHeader("Content-Disposition", "attachment; filename=ListaActividades.xls")
        ' The file is an HTML table sent as an Excel attachment. The meta charset matches the
        ' UTF-8 ContentEncoding, so accented text arrives intact.
        Response.Write("<html><head><meta http-equiv='Content-Type' content='text/html; charset=utf-8'/></head><body>" & Texto.ToString & "</body></html>")
        Response.End()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Try
            ' Rereading here shows the page or order chosen by this request's event handlers.
            If ActualizarLista(False) Then
                pLista.InsertarTabla(pContenedor, False, False)
                PrepararOrdenacion(pContenedor, pLista)
                ConstruirPaginador()
                pTitulo.InnerText = pCom.GetWord("¬Lista de actividades", Nothing) & " (" & pLista.Sel.Count.ToString & ")"
            Else
                pTitulo.InnerText = pCom.GetWord("¬Lista de actividades", Nothing)
            End If
        Catch ex As Exception
            pLista.TrataError(ex, "WFListaActividades.OnPreRender")
            pMensaje.InnerText = ex.Message
        End Try
        ' Saved even after an error, so the page and order survive to the next postback.
        Session(ClaveSesion) = pLista
    End Sub

    ''' <summary>
    ''' Clicking a column's header sorts by it (again: the other way round); here and in
    ''' WFPrimerVistazoForm.
    ''' </summary>
    Friend Shared Sub PrepararOrdenacion(ByVal aContenedor As Control, ByVal aLista As cTablaListaActividades)
        ' The list's table is expected to be the container's first control, with its header in the
        ' first row.
        If aContenedor.Controls.Count = 0 OrElse Not TypeOf aContenedor.Controls(0) Is Table Then Exit Sub
        Dim Tabla As Table = CType(aContenedor.Controls(0), Table)
        If Tabla.Rows.Count = 0 OrElse aLista.Columnas.Count = 0 Then Exit Sub
        Dim Cabecera As TableRow = Tabla.Rows(0)
        ' Columns are matched from the right, so leading cells with no column of their own are
        ' skipped. With 6 header cells and 4 columns, Primera is 2, and column 1 goes to cell 2.
        Dim Primera As Integer = Cabecera.Cells.Count - aLista.Columnas.Count
        If Primera < 0 Then Exit Sub
        ' Columnas is read from index 1 up to its count, so column i sits in cell Primera + i - 1.
        For i As Integer = 1 To aLista.Columnas.Count
            Dim Columna As cColumnaListaActividades = CType(aLista.Columnas(i), cColumnaListaActividades)
            Dim Celda As TableCell = Cabecera.Cells(Primera + i - 1)
            ' A header that already has an onclick keeps it and is not made sortable.
            If Celda.Attributes("onclick") = String.Empty Then
                ' JavaScriptStringEncode with True wraps the key in quotes and escapes it, so any
                ' column key makes a valid call.
                Celda.Attributes("onclick") = "OrdenarListaActividades(" & HttpUtility.JavaScriptStringEncode(Columna.Clave, True) & ");"
                Celda.Style("cursor") = "pointer"
            End If
            ' The comparison ignores case. Only the column of the last sort gets the class for its
            ' direction.
            If String.Equals(Columna.Clave, aLista.UltimoOrden, StringComparison.OrdinalIgnoreCase) Then
                Celda.CssClass &= If(aLista.UltimoAsc, " PWOrdenAsc ", " PWOrdenDesc ")
            End If
        Next
    End Sub


    ''' <summary>
    ''' Added to the head after cScriptCliente's styles, so it sets the page's base font and margin.
    ''' </summary>
    Private Const ESTILO As String = "body{font-family:Verdana,Arial,sans-serif;font-size:12px;margin:10px}"

    ''' <summary>
    ''' What the rows, marks, previews and headers of the lists of activities call (here and in
    ''' WFPrimerVistazoForm): each asks ajxtool.asmx (cScriptCliente's LlamarAjax).
    ''' </summary>
    Friend Const SCRIPT As String = "
function primerVistazoSelecionar(ag) {
  LlamarAjax('ajxtool.asmx/primerVistazoSelecionar', { ag: String(ag), modo: 0, busqueda: 0, URLOrigen: location.href }, function (r) {
    if (r && r[0]) { if (r[0] == 'end session') location.href = './default.aspx'; else alert(r[0]); return; }
    if (r && r[1]) eval(r[1]);
  });
}
function CerrarSiAbierta(nombre) { }
function Seleccion2HiddenValue() { }
function OrdenarListaActividades(clave) {
  document.getElementById('HdOrdenListaActividades').value = clave;
  ShowPantallaEnEspera();
  document.getElementById('BtnOrdenListaActividades').click();
}
function MarcaDeSeguimiento(img, valor, id, otro) {
  LlamarAjax('ajxtool.asmx/agendaMarcaCampoForm', { idagenda: String(id), marca: valor == 1 }, function (r) {
    if (r !== true) return;
    img.style.display = 'none';
    document.getElementById(otro).style.display = 'inline';
    var tr = document.getElementById('TRListaActiv' + id);
    if (tr) tr.className = valor == 1 ? tr.className + ' rowmarcado ' : tr.className.replace(/ rowmarcado /g, ' ');
  });
}
function PreviewAgendaIfr(id) {
  var tr = document.getElementById('TRPrevieW' + id), td = document.getElementById('TDPrevieW' + id);
  if (!tr) return;
  if (tr.style.display != 'none') { tr.style.display = 'none'; td.innerHTML = ''; return; }
  td.innerHTML = ""<iframe style='width:100%;height:300px;border:0' src='./WFProcesoPrint.aspx?id="" + encodeURIComponent(id) + ""&preview=1'></iframe>"";
  tr.style.display = '';
  LlamarAjax('ajxtool.asmx/agendaVistoCampoForm', { idagenda: String(id) }, function (r) {
    var fila = document.getElementById('TRListaActiv' + id);
    if (r === true && fila) fila.className = fila.className.replace(/ rowdestacado /g, ' ');
  });
}
"

End Class
