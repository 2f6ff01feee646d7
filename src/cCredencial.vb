''' <summary>
''' Issues and checks URL credentials stored in SYS_CREDENCIAL, all gated by the
''' SEGURIDAD_CREDENCIALES feature. CrearCredencial and ComprobarCredencial both normalize the URL
''' with pNormalizaunPocoLaUrl and encrypt it with the same key. A check therefore finds a row only
''' when the encrypted text equals the one stored at creation. ComprobarCredencial first purges rows
''' older than the configured number of hours, so a credential lapses that long after it was last
''' created.
''' </summary>
Public Class cCredencial

    Public Credencial As String = ""
    Public Contrato As String = ""

    ''' <summary>
    ''' Returns Nothing when the feature is off or anything fails. On success the row for this id
    ''' and contract is deleted and reinserted, so its date restarts.
    ''' </summary>
    Public Shared Function CrearCredencial(ByVal aCom As _Apunte.cComunArea, ByVal aURL As String, Optional ByRef aMensaje As String = "") As cCredencial
        Dim cred As cCredencial
        Dim sql As String
        Try
            If Not aCom.Habilitado("SEGURIDAD_CREDENCIALES") Then
                Return Nothing
            End If
            cred = New cCredencial()
            aURL = pNormalizaunPocoLaUrl(aURL)
            cred.Credencial = _Comunes.cUtilCrypto.FastEncrypt(aURL, "<CREDENTIAL_KEY>", aMensaje)
            cred.Contrato = aCom.MiContratoId.ToString()
            sql = "DELETE SYS_CREDENCIAL WHERE ID='" & _Comunes.cUtilCadena.SQL(cred.Credencial, True, -1) & "' AND CONTRATO=" & cred.Contrato & "; INSERT INTO SYS_CREDENCIAL (ID,CONTRATO,FECHA) VALUES ('" & _Comunes.cUtilCadena.SQL(cred.Credencial, True, -1) & "'," & cred.Contrato & ",GETDATE());"
            aCom.BaseDatos.EjecutarComando(sql, -1, False, _Comunes.CDebugItem.eTipoCodigo.Xml, "¬Credenciales por URL")
            Return cred
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Example: " A = 1 &amp;B" becomes "a =1&amp;b". A space before = is kept, while spaces after
    ''' = and around &amp; and ? are removed.
    ''' </summary>
    Private Shared Function pNormalizaunPocoLaUrl(ByVal aUrl As String) As String
        aUrl = aUrl.ToLower().Trim().Replace("   ", " ").Replace("  ", " ")
        aUrl = aUrl.Replace("= ", "=")
        aUrl = aUrl.Replace("& ", "&")
        aUrl = aUrl.Replace(" &", "&")
        aUrl = aUrl.Replace(" ?", "?")
        aUrl = aUrl.Replace("? ", "?")
        Return aUrl
    End Function

    Private Shared Sub BorrarCredencialesCaducadas(ByVal aCom As _Apunte.cComunArea)
        If Not aCom.Habilitado("SEGURIDAD_CREDENCIALES") Then
        Else
            Dim sql As String
            Dim valor As String = CStr(aCom.Get_ConfigValue2("SEGURIDAD_CREDENCIALES"))
            ' A non-numeric setting falls back to 15 hours. A setting of 24 deletes rows dated
            ' more than 24 hours ago.
            Dim horas As Integer = CInt(IIf(IsNumeric(valor), Val(valor), "15"))
            sql = "DELETE SYS_CREDENCIAL WHERE FECHA < DATEADD(hh, -(" & CStr(horas) & "), GETDATE())"
            aCom.BaseDatos.EjecutarComando(sql)
        End If
    End Sub

    Public Shared Function ComprobarCredencial(ByVal aCom As _Apunte.cComunArea, ByVal aURL As String, Optional ByRef aMensaje As String = "") As Boolean
        Dim cred As String
        Dim rs As _Comunes.cSelect_
        Dim sql As String
        Try
            If Not aCom.Habilitado("SEGURIDAD_CREDENCIALES") Then
                Return True
            End If
            ' Super administrators pass the check but still receive the not-found message in
            ' aMensaje.
            If aCom.SUPERADMINISTRADOR Then
                aMensaje = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado"
                Return True
            End If
            aURL = pNormalizaunPocoLaUrl(aURL)
            cred = _Comunes.cUtilCrypto.FastEncrypt(aURL, "<CREDENTIAL_KEY>", aMensaje)
            BorrarCredencialesCaducadas(aCom)
            sql = "SELECT COUNT(*) FROM SYS_CREDENCIAL WHERE ID='" & _Comunes.cUtilCadena.SQL(cred, True, -1) & "';"
            Dim bd As _Comunes.cbasedatos = aCom.BaseDatos
            rs = New _Comunes.cSelect_(bd, sql)
            ' The lookup matches on ID only, whatever the contract. An empty result or a zero
            ' count falls through to the denial message.
            If Not rs.EOF AndAlso CInt(rs.CampoNum(0, Nothing)) > 0 Then
                Return True
            End If
            aMensaje = "¬El recurso al que intenta acceder no se encuentra o está deshabilitado"
            Return False
        Catch ex As Exception
            ' Any exception denies access and returns its message in aMensaje.
            aMensaje = ex.Message
            Return False
        End Try
    End Function

End Class
