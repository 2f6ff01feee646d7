''' <summary>
''' Records each page access as one delimited line appended to a text file whose path, daily
''' placeholder and separator come from the area's options. RegistrarAcceso gathers session, client
''' address, user agent, referrer and a database timestamp from the page, cleans each value with
''' ParseaCadena, and writes them under a lock shared by all instances so concurrent requests append
''' whole lines. Failures are reported through Mensaje and a False result instead of being thrown.
''' </summary>
Public Class cRegistradorDeAccesos_BBVATLE
    Inherits cRegistradorDeAccesos

    ''' <summary>
    ''' Option names looked up through MiCom.GetOpcionValue to get the file path, credentials and
    ''' field separator.
    ''' </summary>
    Public OPCION_REGISTRO_ACCESOS_TLE_RUTA As String = "REGACCESOS_TLE_RUTA"
    Public OPCION_REGISTRO_ACCESOS_TLE_CREDENCIALES As String = "REGACCESOS_TLE_CRED"
    Public OPCION_REGISTRO_ACCESOS_TLE_SEPARADOR As String = "REGACCESOS_TLE_SEPARADOR"

    ' Serialises the writes to the log file so that simultaneous accesses do not collide on the open.
    Private Shared ReadOnly CerrojoFichero As New Object()


    Public Sub New(aCom As _Apunte.cComunArea)
        MyBase.New(aCom)
    End Sub

    Public Overrides Function RegistrarAcceso(ByRef Mensaje As String, aP As System.Web.UI.Page, codigoUsuario As String, Nombre As String) As Boolean
        Mensaje = String.Empty

        Dim fs As System.IO.FileStream = Nothing
        Dim w As System.IO.StreamWriter = Nothing
        SyncLock CerrojoFichero
        Try
            Try
                Dim sSessionID As String = aP.Session.SessionID
                Dim sIp As String = aP.Request.ServerVariables("REMOTE_ADDR")
                ' Falls back to REMOTE_HOST when cUtilCadena.IsNull reports REMOTE_ADDR as null.
                If _Comunes.cUtilCadena.IsNull(sIp) Then sIp = aP.Request.ServerVariables("REMOTE_HOST")

                Dim sPaginaWeb As String = aP.Request.ServerVariables("HTTP_USER_AGENT")
                Dim sUrlReferencia As String = aP.Request.ServerVariables("HTTP_REFERER")
                Dim sNow As String = Me.MiCom.BaseDatos.Now().ToString("dd/MM/yyyy HH:mm")


                Dim rutaValor As String = Me.MiCom.GetOpcionValue(OPCION_REGISTRO_ACCESOS_TLE_RUTA)
                Dim SERPARADOR As String = Me.MiCom.GetOpcionValue(OPCION_REGISTRO_ACCESOS_TLE_SEPARADOR)

                ' The two-character text "\t" in the option becomes a real tab; any other value is
                ' used as given.
                Select Case SERPARADOR
                    Case "\t" : SERPARADOR = vbTab
                End Select

                ' The placeholder is replaced with the server date as yyyyMMdd, giving one file
                ' per day, while the logged timestamp comes from the database clock.
                rutaValor = rutaValor.Replace("[*SUSTITUIR_X_FECHA*]", DateTime.Now.ToString("yyyyMMdd"))
                ' Append mode creates the file if it does not exist and positions writes at its
                ' end.
                fs = System.IO.File.Open(rutaValor, IO.FileMode.Append, IO.FileAccess.Write)
                w = New System.IO.StreamWriter(fs, System.Text.Encoding.UTF8)
                ' Field order is timestamp, user code, IP, user agent, referrer, session id, each
                ' followed by the separator, including the last one.
                w.Write(ParseaCadena(sNow, SERPARADOR) & SERPARADOR)
                w.Write(ParseaCadena(codigoUsuario, SERPARADOR) & SERPARADOR)
                w.Write(ParseaCadena(sIp, SERPARADOR) & SERPARADOR)
                w.Write(ParseaCadena(sPaginaWeb, SERPARADOR) & SERPARADOR)
                w.Write(ParseaCadena(sUrlReferencia, SERPARADOR) & SERPARADOR)
                w.Write(ParseaCadena(sSessionID, SERPARADOR) & SERPARADOR)
                w.Write(System.Environment.NewLine)
                ' The Finally block still runs after this Return, closing the writer so buffered
                ' text reaches the file.
                Return True
            Catch ex As Exception
                Mensaje = ex.Message
                Return False
            End Try
        Finally
            ' The writer is closed before the stream so its buffer is flushed while the stream is
            ' still open.
            If w IsNot Nothing Then w.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
        End SyncLock


    End Function


    ''' <summary>
    ''' Removes line breaks and turns the separator into a space so no value can split a record or
    ''' add a field; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function ParseaCadena(valor As String, Separador As String) As String
        If valor Is Nothing Then Return String.Empty
        valor = valor.Replace(System.Environment.NewLine, "")
        valor = valor.Replace(Microsoft.VisualBasic.vbCr, "")
        valor = valor.Replace(Microsoft.VisualBasic.vbLf, "")
        valor = valor.Replace(Separador, " ")
        Dim sParseadoID As String = valor.Trim()
        Return sParseadoID
    End Function


End Class
