' Stand-in for the Excel template service (GALVERIX, namespace http://GALVERIX.com/) that the SOAP
' client src/GALVERIX.vb calls: served by the application itself at the path registered in
' web.config (stubs/Galverix.ashx), whose address is the setting GALVERIX_URL (the client's Url).
' It answers the client's SOAP 1.1 calls (document/literal) and keeps the templates (Excel files,
' .xls or .xlsx) in the folder of the setting GALVERIX_Carpeta, each with its remarks:
' - ListarPlantillas: a table NOMBRE, OBSERVACIONES, FECHA (last change), by name.
' - InsertarPlantilla, ModificarPlantilla (False when there is no such template), BorrarPlantilla
'   (False when there is none), RecuperarPlantilla (its bytes).
' - RecuperaArchivo (template, data): the template filled with the data and its formulas worked
'   out, as bytes. Each data set (DatosHoja) goes to its sheet (Hoja, made when the template has
'   none): the names of its columns in row CorrecionFila (0 is the first row) and its rows under
'   them; OcultarHoja hides the sheet.
' - RecuperaURL: the same file, kept among the made ones; the answer is the address that gives it
'   back (GET stubs/Galverix.ashx?archivo=<name>).
' - RecuperaValoresHoja (template, data, sheet): the sheet of the filled template as a table, its
'   first row the names of the columns; RecuperaValorHoja (..., cell): the text of one cell ("B3",
'   or a defined name) of that sheet.
' A failure is answered as a SOAP fault, which the client throws as a SoapException.
Imports System.Data
Imports System.Globalization
Imports System.Web
Imports System.Xml
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Stubs.Galverix

    Public Class cServicioGALVERIX
        Implements IHttpHandler

        Public Const NS_SERVICIO As String = "http://GALVERIX.com/"
        Public Const NS_SOAP As String = "http://schemas.xmlsoap.org/soap/envelope/"
        Public Const CLAVE_CARPETA As String = "GALVERIX_Carpeta"
        Private Const EXTENSION_OBSERVACIONES As String = ".observaciones"

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A data set for a sheet, as the client's DatosHoja sends it.
        ''' </summary>
        Public Class cDatosHoja
            Public Hoja As String = String.Empty
            Public Valores As DataTable
            Public CorrecionFila As Integer
            Public OcultarHoja As Boolean
        End Class

        Private Shared ReadOnly Property Carpeta As String
            Get
                Dim C As String = System.Configuration.ConfigurationManager.AppSettings(CLAVE_CARPETA)
                If String.IsNullOrEmpty(C) Then C = IO.Path.Combine(IO.Path.GetTempPath(), "galverix")
                IO.Directory.CreateDirectory(IO.Path.Combine(C, "plantillas"))
                IO.Directory.CreateDirectory(IO.Path.Combine(C, "generados"))
                Return C
            End Get
        End Property

        Private Shared Function RutaPlantilla(ByVal aNombre As String) As String
            Dim Nombre As String = IO.Path.GetFileName(If(aNombre, String.Empty).Trim())
            If Nombre = String.Empty OrElse Nombre.EndsWith(EXTENSION_OBSERVACIONES) Then Throw New ArgumentException("Nombre de plantilla no válido: " & aNombre)
            Return IO.Path.Combine(Carpeta, "plantillas", Nombre)
        End Function

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            If context.Request.HttpMethod = "GET" Then
                DevolverGenerado(context)
                Exit Sub
            End If
            Dim Operacion As String = String.Empty
            Try
                Dim Doc As New XmlDocument()
                Doc.Load(context.Request.InputStream)
                Dim Cuerpo As XmlElement = Nothing
                For Each N As XmlNode In Doc.DocumentElement.ChildNodes
                    If TypeOf N Is XmlElement AndAlso N.LocalName = "Body" Then Cuerpo = CType(N, XmlElement)
                Next
                Dim Llamada As XmlElement = Nothing
                If Cuerpo IsNot Nothing Then
                    For Each N As XmlNode In Cuerpo.ChildNodes
                        If TypeOf N Is XmlElement Then Llamada = CType(N, XmlElement) : Exit For
                    Next
                End If
                If Llamada Is Nothing Then Throw New ArgumentException("Petición SOAP sin operación")
                Operacion = Llamada.LocalName
                Responder(context, Operacion, Ejecutar(context, Operacion, Llamada))
            Catch ex As Exception
                ResponderFallo(context, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the operation and answers what goes inside its Result (Nothing for none).
        ''' </summary>
        Private Function Ejecutar(ByVal context As HttpContext, ByVal aOperacion As String, ByVal aLlamada As XmlElement) As Object
            Select Case aOperacion
                Case "ListarPlantillas"
                    Return ListarPlantillas()
                Case "InsertarPlantilla"
                    Dim Ruta As String = RutaPlantilla(Texto(aLlamada, "nombre"))
                    If IO.File.Exists(Ruta) Then Throw New InvalidOperationException("La plantilla ya existe: " & Texto(aLlamada, "nombre"))
                    Guardar(Ruta, Texto(aLlamada, "observaciones"), Bytes(aLlamada, "fichero"))
                    Return Nothing
                Case "ModificarPlantilla"
                    Dim Ruta As String = RutaPlantilla(Texto(aLlamada, "nombre"))
                    If Not IO.File.Exists(Ruta) Then Return False
                    Guardar(Ruta, Texto(aLlamada, "observaciones"), Bytes(aLlamada, "fichero"))
                    Return True
                Case "BorrarPlantilla"
                    Dim Ruta As String = RutaPlantilla(Texto(aLlamada, "plantilla"))
                    If Not IO.File.Exists(Ruta) Then Return False
                    IO.File.Delete(Ruta)
                    If IO.File.Exists(Ruta & EXTENSION_OBSERVACIONES) Then IO.File.Delete(Ruta & EXTENSION_OBSERVACIONES)
                    Return True
                Case "RecuperarPlantilla"
                    Return IO.File.ReadAllBytes(RutaExistente(Texto(aLlamada, "plantilla")))
                Case "RecuperaArchivo"
                    Return Libro2Bytes(Rellenar(aLlamada))
                Case "RecuperaURL"
                    Dim Libro As IWorkbook = Rellenar(aLlamada)
                    Dim Nombre As String = Guid.NewGuid().ToString("N") & If(TypeOf Libro Is NPOI.HSSF.UserModel.HSSFWorkbook, ".xls", ".xlsx")
                    IO.File.WriteAllBytes(IO.Path.Combine(Carpeta, "generados", Nombre), Libro2Bytes(Libro))
                    Return context.Request.Url.GetLeftPart(UriPartial.Path) & "?archivo=" & Nombre
                Case "RecuperaValoresHoja"
                    Dim Libro As IWorkbook = Rellenar(aLlamada)
                    Return Hoja2Tabla(Libro, HojaResultados(Libro, Texto(aLlamada, "hojaResultados")))
                Case "RecuperaValorHoja"
                    Dim Libro As IWorkbook = Rellenar(aLlamada)
                    Return ValorDeCelda(Libro, HojaResultados(Libro, Texto(aLlamada, "hojaResultados")), Texto(aLlamada, "valorARecuperar"))
                Case Else
                    Throw New NotSupportedException("Operación desconocida: " & aOperacion)
            End Select
        End Function

        Private Shared Function RutaExistente(ByVal aNombre As String) As String
            Dim Ruta As String = RutaPlantilla(aNombre)
            If Not IO.File.Exists(Ruta) Then Throw New IO.FileNotFoundException("La plantilla no existe: " & aNombre)
            Return Ruta
        End Function

        Private Shared Sub Guardar(ByVal aRuta As String, ByVal aObservaciones As String, ByVal aFichero As Byte())
            IO.File.WriteAllBytes(aRuta, If(aFichero, New Byte() {}))
            IO.File.WriteAllText(aRuta & EXTENSION_OBSERVACIONES, If(aObservaciones, String.Empty), Text.Encoding.UTF8)
        End Sub

        Private Shared Function ListarPlantillas() As DataTable
            Dim Dt As New DataTable("Plantillas")
            Dt.Columns.Add("NOMBRE", GetType(String))
            Dt.Columns.Add("OBSERVACIONES", GetType(String))
            Dt.Columns.Add("FECHA", GetType(Date))
            Dim Ficheros As New List(Of String)(IO.Directory.GetFiles(IO.Path.Combine(Carpeta, "plantillas")))
            Ficheros.Sort(StringComparer.OrdinalIgnoreCase)
            For Each F As String In Ficheros
                If F.EndsWith(EXTENSION_OBSERVACIONES) Then Continue For
                Dim Obs As String = If(IO.File.Exists(F & EXTENSION_OBSERVACIONES), IO.File.ReadAllText(F & EXTENSION_OBSERVACIONES, Text.Encoding.UTF8), String.Empty)
                Dt.Rows.Add(IO.Path.GetFileName(F), Obs, IO.File.GetLastWriteTime(F))
            Next
            Return Dt
        End Function

        ''' <summary>
        ''' The template of the call filled with its data sets, formulas worked out.
        ''' </summary>
        Private Shared Function Rellenar(ByVal aLlamada As XmlElement) As IWorkbook
            Dim Libro As IWorkbook
            Using F As New IO.FileStream(RutaExistente(Texto(aLlamada, "plantilla")), IO.FileMode.Open, IO.FileAccess.Read)
                Libro = WorkbookFactory.Create(F)
            End Using
            For Each D As cDatosHoja In LeerDatos(aLlamada)
                Dim Hoja As ISheet = Libro.GetSheet(D.Hoja)
                If Hoja Is Nothing Then Hoja = Libro.CreateSheet(D.Hoja)
                If D.Valores IsNot Nothing Then
                    Dim n As Integer = Math.Max(0, D.CorrecionFila)
                    Dim Cab As IRow = If(Hoja.GetRow(n), Hoja.CreateRow(n))
                    For c As Integer = 0 To D.Valores.Columns.Count - 1
                        Cab.CreateCell(c).SetCellValue(D.Valores.Columns(c).ColumnName)
                    Next
                    For Each R As DataRow In D.Valores.Rows
                        n += 1
                        Dim Fila As IRow = If(Hoja.GetRow(n), Hoja.CreateRow(n))
                        For c As Integer = 0 To D.Valores.Columns.Count - 1
                            EscribirValor(Fila.CreateCell(c), R(c))
                        Next
                    Next
                End If
                If D.OcultarHoja Then Libro.SetSheetHidden(Libro.GetSheetIndex(Hoja), SheetState.Hidden)
            Next
            Libro.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll()
            Return Libro
        End Function

        Private Shared Sub EscribirValor(ByVal aCelda As ICell, ByVal aValor As Object)
            If aValor Is Nothing OrElse IsDBNull(aValor) Then
                aCelda.SetBlank()
            ElseIf TypeOf aValor Is Boolean Then
                aCelda.SetCellValue(CBool(aValor))
            ElseIf TypeOf aValor Is Date Then
                aCelda.SetCellValue(CDate(aValor))
            ElseIf TypeOf aValor Is String Then
                aCelda.SetCellValue(CStr(aValor))
            ElseIf TypeOf aValor Is IConvertible AndAlso IsNumeric(aValor) Then
                aCelda.SetCellValue(Convert.ToDouble(aValor, CultureInfo.InvariantCulture))
            Else
                aCelda.SetCellValue(Convert.ToString(aValor, CultureInfo.InvariantCulture))
            End If
        End Sub

        Private Shared Function HojaResultados(ByVal aLibro As IWorkbook, ByVal aNombre As String) As ISheet
            Dim Hoja As ISheet = aLibro.GetSheet(aNombre)
            If Hoja Is Nothing Then Throw New ArgumentException("La hoja no existe: " & aNombre)
            Return Hoja
        End Function

        Private Shared Function TextoDeCelda(ByVal aLibro As IWorkbook, ByVal aCelda As ICell) As String
            If aCelda Is Nothing Then Return String.Empty
            Dim Formateador As New DataFormatter(CultureInfo.InvariantCulture)
            Return Formateador.FormatCellValue(aCelda, aLibro.GetCreationHelper().CreateFormulaEvaluator())
        End Function

        Private Shared Function Hoja2Tabla(ByVal aLibro As IWorkbook, ByVal aHoja As ISheet) As DataTable
            Dim Dt As New DataTable(aHoja.SheetName)
            Dim Cab As IRow = aHoja.GetRow(aHoja.FirstRowNum)
            If Cab Is Nothing Then Return Dt
            For c As Integer = 0 To Math.Max(Cab.LastCellNum, 0) - 1
                Dim Nombre As String = TextoDeCelda(aLibro, Cab.GetCell(c))
                If Nombre = String.Empty OrElse Dt.Columns.Contains(Nombre) Then Nombre = "Columna" & (c + 1).ToString(CultureInfo.InvariantCulture)
                Dt.Columns.Add(Nombre, GetType(String))
            Next
            For r As Integer = aHoja.FirstRowNum + 1 To aHoja.LastRowNum
                Dim Fila As IRow = aHoja.GetRow(r)
                Dim Valores(Dt.Columns.Count - 1) As Object
                For c As Integer = 0 To Dt.Columns.Count - 1
                    Valores(c) = If(Fila Is Nothing, String.Empty, TextoDeCelda(aLibro, Fila.GetCell(c)))
                Next
                Dt.Rows.Add(Valores)
            Next
            Return Dt
        End Function

        Private Shared Function ValorDeCelda(ByVal aLibro As IWorkbook, ByVal aHoja As ISheet, ByVal aReferencia As String) As String
            Dim Ref As String = If(aReferencia, String.Empty).Trim()
            Dim Nombre As IName = aLibro.GetName(Ref)
            If Nombre IsNot Nothing Then Ref = Nombre.RefersToFormula
            Dim Celda As New CellReference(Ref)
            Dim Hoja As ISheet = If(Celda.SheetName Is Nothing, aHoja, HojaResultados(aLibro, Celda.SheetName))
            Dim Fila As IRow = Hoja.GetRow(Celda.Row)
            If Fila Is Nothing Then Return String.Empty
            Return TextoDeCelda(aLibro, Fila.GetCell(Celda.Col))
        End Function

        Private Shared Function Libro2Bytes(ByVal aLibro As IWorkbook) As Byte()
            Using M As New IO.MemoryStream()
                aLibro.Write(M)
                Return M.ToArray()
            End Using
        End Function

        Private Shared Function Hijo(ByVal aPadre As XmlElement, ByVal aNombre As String) As XmlElement
            For Each N As XmlNode In aPadre.ChildNodes
                If TypeOf N Is XmlElement AndAlso N.LocalName = aNombre Then Return CType(N, XmlElement)
            Next
            Return Nothing
        End Function

        Private Shared Function Texto(ByVal aPadre As XmlElement, ByVal aNombre As String) As String
            Dim E As XmlElement = Hijo(aPadre, aNombre)
            If E Is Nothing Then Return Nothing
            Return E.InnerText
        End Function

        Private Shared Function Bytes(ByVal aPadre As XmlElement, ByVal aNombre As String) As Byte()
            Dim T As String = Texto(aPadre, aNombre)
            If String.IsNullOrEmpty(T) Then Return New Byte() {}
            Return Convert.FromBase64String(T.Trim())
        End Function

        ''' <summary>
        ''' The data sets of the call (juegoValores, one DatosHoja element each).
        ''' </summary>
        Private Shared Function LeerDatos(ByVal aLlamada As XmlElement) As List(Of cDatosHoja)
            Dim Lista As New List(Of cDatosHoja)
            Dim Juego As XmlElement = Hijo(aLlamada, "juegoValores")
            If Juego Is Nothing Then Return Lista
            For Each N As XmlNode In Juego.ChildNodes
                If Not TypeOf N Is XmlElement Then Continue For
                Dim E As XmlElement = CType(N, XmlElement)
                Dim D As New cDatosHoja
                D.Hoja = If(Texto(E, "Hoja"), String.Empty)
                D.CorrecionFila = CInt(Val(If(Texto(E, "CorrecionFila"), "0")))
                D.OcultarHoja = String.Equals(If(Texto(E, "OcultarHoja"), String.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase)
                Dim V As XmlElement = Hijo(E, "Valores")
                If V IsNot Nothing AndAlso V.HasChildNodes Then
                    Dim Serializador As New Serialization.XmlSerializer(GetType(DataTable), New Serialization.XmlRootAttribute(V.LocalName) With {.Namespace = V.NamespaceURI})
                    D.Valores = CType(Serializador.Deserialize(New XmlNodeReader(V)), DataTable)
                End If
                Lista.Add(D)
            Next
            Return Lista
        End Function

        Private Shared Sub Responder(ByVal context As HttpContext, ByVal aOperacion As String, ByVal aResultado As Object)
            context.Response.ContentType = "text/xml; charset=utf-8"
            Dim Ajustes As New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)}
            Using W As XmlWriter = XmlWriter.Create(context.Response.OutputStream, Ajustes)
                W.WriteStartDocument()
                W.WriteStartElement("soap", "Envelope", NS_SOAP)
                W.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
                W.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
                W.WriteStartElement("Body", NS_SOAP)
                W.WriteStartElement(aOperacion & "Response", NS_SERVICIO)
                If aResultado IsNot Nothing Then
                    W.WriteStartElement(aOperacion & "Result", NS_SERVICIO)
                    If TypeOf aResultado Is DataTable Then
                        CType(aResultado, Serialization.IXmlSerializable).WriteXml(W)
                    ElseIf TypeOf aResultado Is Byte() Then
                        Dim B As Byte() = CType(aResultado, Byte())
                        W.WriteBase64(B, 0, B.Length)
                    ElseIf TypeOf aResultado Is Boolean Then
                        W.WriteString(If(CBool(aResultado), "true", "false"))
                    Else
                        W.WriteString(CStr(aResultado))
                    End If
                    W.WriteEndElement()
                End If
                W.WriteEndElement()
                W.WriteEndElement()
                W.WriteEndElement()
                W.WriteEndDocument()
            End Using
        End Sub

        Private Shared Sub ResponderFallo(ByVal context As HttpContext, ByVal aError As Exception)
            context.Response.Clear()
            context.Response.StatusCode = 500
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.Write("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & NS_SOAP & """><soap:Body><soap:Fault><faultcode>soap:Server</faultcode><faultstring>" &
                                   System.Security.SecurityElement.Escape(aError.Message) & "</faultstring><detail /></soap:Fault></soap:Body></soap:Envelope>")
        End Sub

        ''' <summary>
        ''' GET ?archivo=: a file made by RecuperaURL.
        ''' </summary>
        Private Shared Sub DevolverGenerado(ByVal context As HttpContext)
            Dim Nombre As String = IO.Path.GetFileName(If(context.Request.QueryString("archivo"), String.Empty))
            Dim Ruta As String = IO.Path.Combine(Carpeta, "generados", Nombre)
            If Nombre = String.Empty OrElse Not IO.File.Exists(Ruta) Then
                context.Response.StatusCode = 404
                Exit Sub
            End If
            context.Response.ContentType = If(Nombre.EndsWith(".xls"), "application/vnd.ms-excel", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            context.Response.AddHeader("Content-Disposition", "attachment; filename=""" & Nombre & """")
            context.Response.BinaryWrite(IO.File.ReadAllBytes(Ruta))
        End Sub

    End Class

End Namespace
