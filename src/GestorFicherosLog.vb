' Appends timestamped plain-text entries to the log file whose path is held in RutaLog, which the
' constructor sets and the property can change between calls. Each of the three writers opens the
' file in Append mode, writes its lines and then closes it, so no handle is held between calls and
' every entry lands at the end of the file. EscribeCabecera and EscribeError write the same block
' of request parameters after two blank lines. EscribeError adds free text and the exception's
' message and stack trace. EscribeLinea writes a single line.
Imports Microsoft.VisualBasic

Public Class GestorFicherosLog
    Private _rutaLog As String
    Public Property RutaLog() As String
        Get
            Return _rutaLog
        End Get
        Set(value As String)
            _rutaLog = value
        End Set
    End Property
    Public Sub New(ByVal rutaLog As String)
        _rutaLog = rutaLog
    End Sub

    Public Sub EscribeCabecera(ByVal url As String, ByVal tabla As String, ByVal columnaFichero As String, ByVal columnaNombre As String, ByVal nombreFichero As String, ByVal condicionColumna As String, ByVal condicionValor As String)
        Dim fs As IO.FileStream
        ' FileMode.Append creates the file if it is missing and positions at its end;
        ' FileAccess.Write is the only access Append permits.
        fs = IO.File.Open(Me.RutaLog, System.IO.FileMode.Append, IO.FileAccess.Write)
        Dim sw As IO.StreamWriter
        sw = New IO.StreamWriter(fs)
        ' The two empty lines visually separate this block from whatever earlier entries the file
        ' holds.
        sw.WriteLine("")
        sw.WriteLine("")
        ' Date.Now is read again for each line, so lines within one block can carry slightly
        ' different times.
        sw.WriteLine(Date.Now.ToString & " - Url: " & url)
        sw.WriteLine(Date.Now.ToString & " - Tabla: " & tabla)
        sw.WriteLine(Date.Now.ToString & " - Columna Fichero: " & columnaFichero)
        sw.WriteLine(Date.Now.ToString & " - Columna Nombre: " & columnaNombre)
        sw.WriteLine(Date.Now.ToString & " - Nombre Fichero: " & nombreFichero)
        sw.WriteLine(Date.Now.ToString & " - Condicion Columna: " & condicionColumna)
        sw.WriteLine(Date.Now.ToString & " - Condicion Valor: " & condicionValor)
        ' Closing the writer flushes its buffer to the stream; the stream is then closed
        ' explicitly as well.
        sw.Close()
        fs.Close()
    End Sub
    Public Sub EscribeLinea(ByVal texto As String)
        Dim fs As IO.FileStream
        fs = IO.File.Open(Me.RutaLog, System.IO.FileMode.Append, IO.FileAccess.Write)
        Dim sw As IO.StreamWriter
        sw = New IO.StreamWriter(fs)
        ' Output format: current date/time, " - ", then the text, e.g. "<timestamp> - Proceso
        ' iniciado".
        sw.WriteLine(Date.Now.ToString & " - " & texto)
        sw.Close()
        fs.Close()
    End Sub
    ''' <summary>
    ''' ex is dereferenced for Message and StackTrace, so the caller must pass a non-Nothing
    ''' exception.
    ''' </summary>
    Public Sub EscribeError(ByVal url As String, ByVal tabla As String, ByVal columnaFichero As String, ByVal columnaNombre As String, ByVal nombreFichero As String, ByVal condicionColumna As String, ByVal condicionValor As String, ByVal textoAuxiliar As String, ByVal ex As Exception)
        Dim fs As IO.FileStream
        fs = IO.File.Open(Me.RutaLog, System.IO.FileMode.Append, IO.FileAccess.Write)
        Dim sw As IO.StreamWriter
        sw = New IO.StreamWriter(fs)
        sw.WriteLine("")
        sw.WriteLine("")

        sw.WriteLine(Date.Now.ToString & " - Url: " & url)
        sw.WriteLine(Date.Now.ToString & " - Tabla: " & tabla)
        sw.WriteLine(Date.Now.ToString & " - Columna Fichero: " & columnaFichero)
        sw.WriteLine(Date.Now.ToString & " - Columna Nombre: " & columnaNombre)
        sw.WriteLine(Date.Now.ToString & " - Nombre Fichero: " & nombreFichero)
        sw.WriteLine(Date.Now.ToString & " - Condicion Columna: " & condicionColumna)
        sw.WriteLine(Date.Now.ToString & " - Condicion Valor: " & condicionValor)
        ' textoAuxiliar goes on its own line between the parameter block and the error detail.
        sw.WriteLine(Date.Now.ToString & " - " & textoAuxiliar)

        sw.WriteLine(Date.Now.ToString & " - Detalle del error:")
        sw.WriteLine(Date.Now.ToString & " - " & ex.Message)
        sw.WriteLine(Date.Now.ToString & " - " & ex.StackTrace)
        sw.Close()
        fs.Close()
    End Sub

End Class
