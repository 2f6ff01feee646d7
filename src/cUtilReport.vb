' Configures a Reporting Services ReportViewer in remote mode from a cReportInfo: server address,
' report path, optional credentials, hidden parameters and toolbar settings taken from the
' report's attribute list. When the attributes carry a "format" key, the report is also rendered
' on the server to bytes and written to a temporary file. That file is then either uploaded into
' the supplied cDatoProcesoArchivo or handed to cUtilMisc.OpenFile for the current response.
' Reporting2Extension turns the render format name into a file extension, which is used both to
' complete the file name and to pick the content type.
Imports _Apunte
Imports System.Web.UI

Public Class cUtilReport
    ''' <summary>
    ''' Members start at 1, so a value of 0 matches none of them.
    ''' </summary>
    Public Enum ModoPresentacionReporte
        EnbebidoEnFormulario = 1
        PaginaNueva = 2
        ExportarFichero = 3
    End Enum

    ''' <summary>
    ''' Creates a fresh viewer and fills it through the Sub overload without a cDatoProcesoArchivo,
    ''' so a "format" attribute always ends in the local file and response path.
    ''' </summary>
    Shared Function ContruirReportViewer(ByRef Pg As Page, Ri As _Apunte.cReportInfo, Modo As ModoPresentacionReporte) As Microsoft.Reporting.WebForms.ReportViewer

        Dim RW As New Microsoft.Reporting.WebForms.ReportViewer

        ContruirReportViewer(RW, Pg, Ri, Modo)

        Return RW

    End Function
    ''' <summary>
    ''' Carga un objeto RW con los datos correspondientes creando un fichero en el contexto de la petición
    ''' </summary>
    ''' <param name="RW"></param>
    ''' <param name="Pg"></param>
    ''' <param name="Ri"></param>
    ''' <param name="ModoRep"></param>
    ''' <param name="aDatoArchivo">PArametro opcional que sustituye la necesidad de crear un fichero en local</param>
    ''' <remarks></remarks>
    Shared Sub ContruirReportViewer(ByRef RW As Microsoft.Reporting.WebForms.ReportViewer,
                                    ByRef Pg As Page,
                                    Ri As _Apunte.cReportInfo,
                                    ModoRep As ModoPresentacionReporte,
                                    Optional aDatoArchivo As _Apunte.cDatoProcesoArchivo = Nothing)

        ' In remote mode the report server at Ri.Configuracion.URL does the processing, and
        ' turning off asynchronous rendering makes the viewer render within the same request.
        RW.ProcessingMode = Microsoft.Reporting.WebForms.ProcessingMode.Remote
        RW.AsyncRendering = False
        RW.ServerReport.ReportServerUrl = New Uri(Ri.Configuracion.URL)

        RW.ServerReport.ReportPath = Ri.RutaInforme
        '                   "File Name : <URL ReportingServer>/Pages/ReportViewer.aspx?%2f[Your RDL path and Report Name]&rs:Command=Render
        '          !!!Incluido en la ruta del informe.!!!
        '              "PARAMETERS: <URL ReportingServer>/Pages/Report.aspx?ItemPath=%2f[Your RDL path and Report Name]

        If Ri IsNot Nothing Then
            If Ri.UsarCredenciales Then
                ' Credentials are attached only when UsarCredenciales is set; otherwise the viewer
                ' keeps its default server credentials.
                Dim crk As New ReportViewerCredentials(Ri.Configuracion.Usuario, Ri.Configuracion.Password, Ri.Configuracion.Dominio)
                RW.ServerReport.ReportServerCredentials = crk
            End If

            '---------------------ADD PARAMETERS------------
            Dim r As Collection = Ri.ListaParametros2Collection
            If r.Count > 0 Then
                ' The array is sized from the collection count, and each item is passed with
                ' visible set to False, so the values reach the report without showing in the
                ' prompt area; for example, two list items fill rp(0) and rp(1).
                Dim rp(r.Count - 1) As Microsoft.Reporting.WebForms.ReportParameter
                Dim i As Integer = 0
                For Each li As _Apunte.cReportInfo.ListItem In r
                    rp(i) = New Microsoft.Reporting.WebForms.ReportParameter(li.Nombre, li.Valor, False)
                    i += 1
                Next
                If rp.Length > 0 Then RW.ServerReport.SetParameters(rp)
            End If
            '---------------------ADD PROPERTIES------------
            Dim a As Collection = Ri.ListaAtributos2Collection
            ' These defaults are set before the attributes are read, so any matching attribute
            ' below overrides them.
            RW.ShowBackButton = False
            RW.ShowExportControls = True
            RW.ShowPrintButton = False
            RW.ShowDocumentMapButton = False

            ' Each viewer setting changes only when its key is present in the attribute
            ' collection, and the string value is converted by the cUtilCadena helpers.
            If a.Contains("currentpage") Then RW.CurrentPage = _Comunes.cUtilCadena.Str2Int(a("currentpage"), 0)
            If a.Contains("showbackbutton") Then RW.ShowBackButton = _Comunes.cUtilCadena.Str2Bool(a("showbackbutton"), True)
            If a.Contains("showcredentialprompts") Then RW.ShowCredentialPrompts = _Comunes.cUtilCadena.Str2Bool(a("showcredentialprompts"), True)
            If a.Contains("showdocumentmapbutton") Then RW.ShowDocumentMapButton = _Comunes.cUtilCadena.Str2Bool(a("showdocumentmapbutton"), True)
            If a.Contains("showexportcontrols") Then RW.ShowExportControls = _Comunes.cUtilCadena.Str2Bool(a("showexportcontrols"), True)
            If a.Contains("showfindcontrols") Then RW.ShowFindControls = _Comunes.cUtilCadena.Str2Bool(a("showfindcontrols"), True)
            If a.Contains("showpagenavigationcontrols") Then RW.ShowPageNavigationControls = _Comunes.cUtilCadena.Str2Bool(a("showpagenavigationcontrols"), True)
            If a.Contains("showparameterprompts") Then RW.ShowParameterPrompts = _Comunes.cUtilCadena.Str2Bool(a("showparameterprompts"), True)
            If a.Contains("showprintbutton") Then RW.ShowPrintButton = _Comunes.cUtilCadena.Str2Bool(a("showprintbutton"), True)
            If a.Contains("showpromptareabutton") Then RW.ShowPromptAreaButton = _Comunes.cUtilCadena.Str2Bool(a("showpromptareabutton"), True)
            If a.Contains("showrefreshbutton") Then RW.ShowRefreshButton = _Comunes.cUtilCadena.Str2Bool(a("showrefreshbutton"), True)
            If a.Contains("showreportbody") Then RW.ShowReportBody = _Comunes.cUtilCadena.Str2Bool(a("showreportbody"), True)
            If a.Contains("showtoolbar") Then RW.ShowToolBar = _Comunes.cUtilCadena.Str2Bool(a("showtoolbar"), True)
            If a.Contains("showzoomcontrol") Then RW.ShowZoomControl = _Comunes.cUtilCadena.Str2Bool(a("showzoomcontrol"), True)

            ' Unlike the show* flags, this one passes False as the second argument to Str2Bool.
            If a.Contains("sizetoreportcontent") Then RW.SizeToReportContent = _Comunes.cUtilCadena.Str2Bool(a("sizetoreportcontent"), False)

            If a.Contains("documentname") Then RW.ServerReport.DisplayName = CStr(a("documentname"))
            '-------------------Tipo de presentación.
            If a.Contains("format") Then

                Dim Format As String = a("format")

                Dim warnings() As Microsoft.Reporting.WebForms.Warning = Nothing

                Dim streamids() As String = Nothing
                Dim fname As String = Nothing
                Dim extension As String = Nothing
                Dim mimeType As String = Nothing

                ' Render is called with no device info, and it fills the output variables (name,
                ' extension, MIME type, stream ids, warnings) by reference.
                Dim bytes As Byte() = RW.ServerReport.Render(Format, Nothing, fname, extension, mimeType, streamids, warnings)

                Dim stream As New System.IO.MemoryStream(bytes)


                ' The download name comes from the report title, with the format's extension
                ' appended unless it is already there; for example, title "Ventas" with format
                ' "EXCEL" becomes "Ventas.xls", while "Ventas.xls" is kept as it is.
                Dim NombreFichero As String = Ri.Titulo
                Dim luTempFile As New IO.FileInfo(NombreFichero)

                If luTempFile.Extension.ToLower.Trim.Replace(".", "") <> Reporting2Extension(Format).ToLower.Trim.Replace(".", "") Then
                    NombreFichero &= Reporting2Extension(Format)
                End If
                If aDatoArchivo IsNot Nothing Then '_----------Grabar datos del reporte en un datoproceso
                    ' A timestamp plus ten random characters gives a unique temporary file name,
                    ' which matters because FileMode.CreateNew below throws if the file already
                    ' exists.
                    Dim ID As String = DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & _Comunes.cUtilCadena.RamdomString(10)
                    Dim PathTmp As String = cUtilMisc.GetPhysycalTmpPath(aDatoArchivo.MiCom, Pg.Request.PhysicalApplicationPath)
                    ' Old files in the temporary folder are purged first, with the age limit read
                    ' from the CONFIG_FILE_TIME_TMP_FILES setting.
                    _Comunes.cUtilTmpFiles.BorrarFicherosAntiguos(PathTmp, aDatoArchivo.MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")
                    Dim streamTmp As String = PathTmp & IIf(PathTmp.EndsWith("\"), "", "\") & ID

                    Dim fstream As New System.IO.FileStream(streamTmp, IO.FileMode.CreateNew, IO.FileAccess.Write)
                    fstream.Write(bytes, 0, bytes.Length)
                    fstream.Close()

                    ' The display name is stored before the upload, and the stored file is renamed
                    ' from its temporary ID to that name afterwards.
                    aDatoArchivo.ObjValor = NombreFichero
                    aDatoArchivo.SubirFichero(streamTmp)
                    aDatoArchivo.CambiarNombre(NombreFichero)
                Else
                    ' The response content type follows the extension mapped from the render
                    ' format.
                    Pg.Response.ContentType = cUtilMisc.GetContentType(Reporting2Extension(Format))
                    '-------Grabar fichero en local.
                    Dim ID As String = DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & _Comunes.cUtilCadena.RamdomString(10)
                    Dim PathFicGeneradorInformes As String = Pg.Request.PhysicalApplicationPath
                    ' If the application path ends in "/xls/", that segment is cut off; for
                    ' example, "C:/app/xls/" (length 11) is searched from index 5, the match is
                    ' found at 6, and the result is "C:/app".
                    If PathFicGeneradorInformes.ToLower.EndsWith("/xls/") Then PathFicGeneradorInformes = PathFicGeneradorInformes.Substring(0, PathFicGeneradorInformes.ToLower.IndexOf("/xls/", PathFicGeneradorInformes.Length - 6)).Replace("/xls/", "/")
                    Dim PathGeneradorInformes As String = cUtilMisc.GetPhysycalTmpPath(Ri.MiCom, PathFicGeneradorInformes)
                    _Comunes.cUtilTmpFiles.BorrarFicherosAntiguos(PathGeneradorInformes, Ri.MiCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"), "")
                    Dim Fichero As String = PathGeneradorInformes & ID
                    Dim lFichero As New IO.FileInfo(Fichero.Trim)

                    Dim fs As System.IO.FileStream
                    ' The rendered bytes go to the temporary file, which OpenFile then serves
                    ' under NombreFichero instead of its random ID.
                    fs = lFichero.OpenWrite()
                    fs.Write(bytes, 0, Convert.ToInt32(bytes.Length))
                    fs.Flush()
                    fs.Close()
                    cUtilMisc.OpenFile(Pg, Fichero, NombreFichero)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps render format names to extensions: an empty or null name gives "", the six known names
    ''' get fixed extensions, and any other name is lowercased and prefixed with a dot, so "PDF"
    ''' becomes ".pdf".
    ''' </summary>
    Shared Function Reporting2Extension(TipoReporting As String) As String
        If _Comunes.cUtilCadena.IsNull(TipoReporting) Then Return ""
        TipoReporting = TipoReporting.Trim.ToLower
        Select Case TipoReporting
            Case "excel"
                Return ".xls"
            Case "word"
                Return ".doc"
            Case "html4.0"
                Return ".html"
            Case "excelopenxml"
                Return ".xlsx"
            Case "image"
                Return ".tiff"
            Case "wordopenxml"
                Return ".docx"
            Case Else
                Return "." & TipoReporting
        End Select
    End Function
End Class
