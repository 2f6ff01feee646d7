' Ties a session to the browser with a second, per-sign-in cookie. Create keeps one random digit
' string in the session and uses another as the cookie name suffix, which it records on the common
' area. The cookie value is the session string encrypted with AdicionalInfo plus the session ID.
' Valida finds the cookie through that suffix, encrypts the session string again the same way and
' compares, so it needs the same AdicionalInfo that Create used.
Imports _Comunes
Imports _Apunte
Public Class cUtilAdCookie

    Public Shared Function Create(ByVal aCom As cComunArea, ByVal P As System.Web.UI.Page, ByVal AdicionalInfo As String, ByRef MsjError As String) As Boolean
        MsjError = ""
        Try

            Dim anewvalue As String = String.Empty
            Dim anewvalueInfo As String = String.Empty
            Dim ClaveEncriptacion As String = String.Empty
            ' Clearing first means a failure before the next assignment leaves no old value
            ' behind.
            P.Session.Item(cAppVSession.CustomCookie) = Nothing
            anewvalueInfo = pGetRandonStrnumber()
            ClaveEncriptacion = pGetRandonStrnumber()
            P.Session.Item(cAppVSession.CustomCookie) = anewvalueInfo
            anewvalue = cUtilCrypto.FastEncrypt(anewvalueInfo, AdicionalInfo & P.Session.SessionID, MsjError)
            aCom.AdicionalSessionId = ClaveEncriptacion
            Dim newcookie As New System.Web.HttpCookie(cAppVSession.CustomCookieName & ClaveEncriptacion)
            If P.Request.IsSecureConnection Then newcookie.Secure = True
            newcookie.Value = anewvalue
            ' The cookie lasts one day from creation, whatever the session timeout.
            newcookie.Expires = DateTime.Now.AddDays(1)
            P.Response.Cookies.Add(newcookie)
            Return True
        Catch ex As Exception
            MsjError = ex.Message
            Return False
        End Try
    End Function

    Protected Shared Function pGetRandonStrnumber() As String
        Dim Pvalue As String = String.Empty
        Dim Bytes(0) As Byte
        Dim I As Integer = 0
        Using X As New System.Security.Cryptography.RNGCryptoServiceProvider
            Do
                Do
                    X.GetBytes(Bytes)
                Loop While Bytes(0) >= 250
                Pvalue = Pvalue & (Bytes(0) Mod 10).ToString
                I += 1
            Loop While I <= 16
        End Using
        Return Pvalue
    End Function
    Public Shared Function Valida(ByVal aCom As cComunArea, ByVal P As System.Web.UI.Page, ByVal AdicionalInfo As String, ByRef MsjError As String) As Boolean
        MsjError = String.Empty
        Try
            Dim anewvalue As String = String.Empty
            Dim ClaveEncriptacion As String = String.Empty
            ' A missing cookie means the browser never got one from Create or did not send it
            ' back.
            Dim xcookie As System.Web.HttpCookie = P.Request.Cookies(cAppVSession.CustomCookieName & aCom.AdicionalSessionId)

            If xcookie Is Nothing Then
                MsjError = ("¬No se ha encontrado la cookie de sesión")
                Return False
            End If
            ClaveEncriptacion = CStr(P.Session.Item(cAppVSession.CustomCookie))
            If ClaveEncriptacion Is Nothing Then
                MsjError = "¬La sesión ha caducado"
                Return False
            End If


            ' This matches only when encrypting the same text with the same key gives the same
            ' output as it did in Create.
            anewvalue = cUtilCrypto.FastEncrypt(ClaveEncriptacion, AdicionalInfo & P.Session.SessionID, MsjError)
            If anewvalue = xcookie.Value Then Return True

            MsjError = "¬El identificador de sesión no es válido"
            Return False
        Catch ex As Exception
            MsjError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expires every incoming cookie whose name starts with the prefix, whatever suffix Create gave
    ''' it, by sending back a copy dated the day before.
    ''' </summary>
    Public Sub Remove(ByVal P As System.Web.UI.Page)
        P.Session.Remove(cAppVSession.CustomCookie)
        P.Response.Cookies.Remove(cAppVSession.CustomCookieName)
        For Each CookieName As String In P.Request.Cookies.AllKeys
            If CookieName IsNot Nothing AndAlso CookieName.StartsWith(cAppVSession.CustomCookieName) Then
                Dim oldcookie As New System.Web.HttpCookie(CookieName)
                oldcookie.Expires = DateTime.Now.AddDays(-1)
                P.Response.Cookies.Set(oldcookie)
            End If
        Next
    End Sub
End Class
