' Stand-in for the INVOX telephony service (its HTTP API for calls, SMS and automatic-dialling
' contacts): what the program asks of it is appended, one JSON object a line, to the file that the
' appSettings key INVOX_Registro names (in the system temp folder when the key is absent).
Imports System.Collections.Generic
Imports System.Configuration
Imports System.IO
Imports System.Web.Script.Serialization

Namespace _INVOX

    Public NotInheritable Class InvoxRegistro

        Private Shared ReadOnly pBloqueo As New Object

        ''' <summary>
        ''' The file where the stand-in records each request.
        ''' </summary>
        Public Shared ReadOnly Property Ruta As String
            Get
                Dim valor As String = ConfigurationManager.AppSettings("INVOX_Registro")
                If String.IsNullOrEmpty(valor) Then valor = Path.Combine(Path.GetTempPath(), "app-invox", "peticiones.log")
                Return valor
            End Get
        End Property

        ''' <summary>
        ''' Appends one request (its operation and fields, with the time it was asked) as a JSON line.
        ''' </summary>
        Public Shared Sub Anotar(ByVal aOperacion As String, ByVal aCampos As Dictionary(Of String, Object))
            Dim registro As New Dictionary(Of String, Object)
            registro.Add("Fecha", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            registro.Add("Operacion", aOperacion)
            For Each kv As KeyValuePair(Of String, Object) In aCampos
                registro.Add(kv.Key, kv.Value)
            Next
            Dim linea As String = New JavaScriptSerializer().Serialize(registro)
            Dim fichero As String = Ruta
            SyncLock pBloqueo
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fichero)))
                File.AppendAllText(fichero, linea & Environment.NewLine)
            End SyncLock
        End Sub

        ''' <summary>
        ''' A date as the record shows it: empty for a date not given (DateTime.MinValue).
        ''' </summary>
        Public Shared Function Fecha(ByVal aFecha As Date) As String
            If aFecha = Date.MinValue Then Return String.Empty
            Return aFecha.ToString("yyyy-MM-dd HH:mm:ss")
        End Function

    End Class

End Namespace
