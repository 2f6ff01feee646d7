' Wraps calls to stored procedures and returns their outcome as a small XML response.
' EjecutarProcedimientoInvox turns the children of an ObtenerURL node into procedure parameters.
' It reads the resultado, descError and URL columns and passes them to RetornarXML, which builds
' the response and optionally logs it. The other database helpers look up a procedure name, check
' an origin hash or store a trace row. Only ObtenerSP_BD rethrows after logging; the others log
' the error and return an empty string or nothing.
Imports System.Xml
Imports Newtonsoft.Json.Linq

Imports _Comunes
Imports _Apunte
Imports System.Collections.Generic

Public Class WSInvoxToPlan_Utilidades
    Public Shared Function RetornarXML(ByVal resultado As String, ByVal descError As String, ByVal URL As String, ByVal aCom As cComunArea) As String
        Dim xml As String = String.Empty


        ' The response is built by string concatenation, so every value is escaped with
        ' SecurityElement.Escape; for example "a<b" is written as "a&lt;b".
        xml = "<?xml version=""1.0"" encoding=""utf-8""?>"
        xml = xml & "<response>"
        xml = xml & "<resultado>" & System.Security.SecurityElement.Escape(resultado) & "</resultado>"
        ' A blank or whitespace-only value still produces an empty <DescError/> element, so the
        ' response always has its three child elements.
        If descError.Trim <> String.Empty Then
            xml = xml & "<DescError>" & System.Security.SecurityElement.Escape(descError) & "</DescError>"
        Else
            xml = xml & "<DescError/>"
        End If

        If URL.Trim <> String.Empty Then
            xml = xml & "<URL>" & System.Security.SecurityElement.Escape(URL) & "</URL>"
        Else
            xml = xml & "<URL/>"
        End If

        xml = xml & "</response>"

        ' Logging happens only when a context is passed. The level is TRAZA when resultado is "OK"
        ' ignoring case and spaces (" ok " qualifies) and ERROR otherwise.
        If aCom IsNot Nothing Then
            aCom.Log("WSInvoxToPlan " & (resultado & " " & descError).Trim, IIf(resultado.ToUpper.Trim = "OK", "TRAZA", "ERROR"), "", "")
        End If

        Return xml
    End Function

    Private Shared Function getMd5Hash(ByVal input As String) As String
        ' Convert the input string to a byte array and compute the hash.
        Dim md5Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        ' Encoding.Default is the machine's ANSI code page, so non-ASCII input can hash
        ' differently on machines with other settings.
        Dim data As Byte() = md5Hasher.ComputeHash(System.Text.Encoding.Default.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            ' "x2" writes each byte as two lowercase hex digits, so the 16-byte MD5 digest becomes
            ' a 32-character string.
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()
    End Function 'getMd5Hash

    Private Shared Function verifyMd5Hash(ByVal input As String, ByVal hash As String) As Boolean
        ' Hash the input. 
        Dim hashOfInput As String = getMd5Hash(input)

        ' Create a StringComparer an compare the hashes.
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        ' The comparison ignores case, so a hash supplied in uppercase hex still matches.
        If 0 = comparer.Compare(hashOfInput, hash) Then
            Return True
        Else
            Return False
        End If

    End Function 'verifyMd5Hash

    Public Shared Function ObtenerSP_BD(ByVal TipoOperacion As String, ByVal IdConfiguracion As String, ByVal aCom As cComunArea) As String
        Dim Sp As String = String.Empty
        Dim NombreProc As String = "PT_CTI_TipoOperacion_ObtenerSP"
        Try
            Dim param As New Dictionary(Of String, Object)
            param.Add("TipoOperacion", TipoOperacion)
            ' CInt throws on non-numeric text. The catch below logs the error and rethrows it, so
            ' callers see the failure instead of an empty name.
            param.Add("IdConfiguracion", CInt(IdConfiguracion))

            Dim Q As cSelect_ = aCom.BaseDatos.EjecutarPA(NombreProc, param, CDebugItem.eTipoCodigo.Consulta_Automatica, NombreProc, -1)
            ' Only the first column of the first row is used; no rows leaves the empty string.
            If Not Q.EOF Then
                Sp = Q.Campo(0).ToString
            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC("Se produjo un error al ejecutar el procedimiento almacenado " & NombreProc & ":" & vbCrLf & ex.Message, aCom, "ObtenerSP_BD", False)
            Throw ex
        End Try

        Return Sp
    End Function

    Public Shared Function ComprobarOrigen_BD(ByVal IdOrigenMd5 As String, ByVal aCom As cComunArea) As String
        Dim Origen As New DataSet
        Dim NombreProc As String = "PT_CTI_IdOrigen_Comprobar"

        Dim Resultado As String = String.Empty
        Try
            Dim param As New Dictionary(Of String, Object)
            param.Add("IdOrigenMd5", IdOrigenMd5)

            ' Errors are logged and swallowed, so an empty result can mean either no row or a
            ' failed call.
            Dim Q As cSelect_ = aCom.BaseDatos.EjecutarPA(NombreProc, param, CDebugItem.eTipoCodigo.Edicion_Automatica, NombreProc, -1)
            If Not Q.EOF Then
                Resultado = Q.Campo(0).ToString
            End If
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC("Se produjo un error al ejecutar el procedimiento almacenado:" & NombreProc & ":" & vbCrLf & ex.Message, aCom, "ComprobarOrigen_BD", False)

        End Try

        Return Resultado
    End Function

    Public Shared Function EjecutarProcedimientoInvox(ByVal nombreProc As String, ByVal xmlDoc As XmlDocument, ByVal aCom As cComunArea) As String
        Dim Resultado As String = String.Empty
        Try
            Dim param As New Dictionary(Of String, Object)
            ' Each child element except TipoOperacion becomes a parameter named after the element,
            ' with its trimmed text as the value. A missing ObtenerURL node or a repeated element
            ' name raises an exception that lands in the catch.
            For Each Nodo As XmlNode In xmlDoc.SelectSingleNode("//ObtenerURL").ChildNodes
                If Nodo.Name <> "TipoOperacion" Then
                    param.Add(Nodo.Name, Nodo.InnerText.Trim)
                End If
            Next

            Dim Q As cSelect_ = aCom.BaseDatos.EjecutarPA(nombreProc, param, CDebugItem.eTipoCodigo.Edicion_Automatica, "Procedimiento INVOX:" & nombreProc, -1)

            ' Columns are read by name with empty defaults, so any column the procedure does not
            ' return becomes an empty element.
            Resultado = RetornarXML(Q.CampoSiExiste("resultado", String.Empty).ToString, Q.CampoSiExiste("descError", String.Empty).ToString, Q.CampoSiExiste("URL", String.Empty).ToString, aCom)

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC("Se ha producido un error en el método '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "' " & vbCrLf & ex.Message, aCom, "EjecutarProcedimientoInvox", False)
        End Try

        ' After an error this is the empty string, not an XML response.
        Return Resultado
    End Function

    Public Shared Sub GuardarTraza(ByVal Resultado As String, ByVal xmlEntrada As String, ByVal xmlSalida As String, ByVal aCom As cComunArea)
        Dim NombreProc As String = "PT_CTI_WS_Trazabilidad_Insertar"

        Try
            Dim param As New Dictionary(Of String, Object)
            param.Add("Resultado", Resultado)
            param.Add("XMLEntrada", xmlEntrada)
            param.Add("XMLSalida", xmlSalida)

            ' The returned rows are ignored, and failures are logged but not rethrown, so writing
            ' the trace never interrupts the caller.
            aCom.BaseDatos.EjecutarPA(NombreProc, param, CDebugItem.eTipoCodigo.Edicion_Automatica, NombreProc, -1)
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC("Se produjo un error al ejecutar el procedimiento almacenado:" & NombreProc & ":" & vbCrLf & ex.Message, aCom, "GuardarTraza", False)

        End Try

    End Sub
End Class
