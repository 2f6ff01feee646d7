' Authenticates a web request by its client certificate. Autenticar checks in order that the page
' exists, that a certificate is present, and that it is valid and within its dates, stopping at
' the first failure with a message in the ByRef Mensaje. It then logs the certificate subject and
' passes it to a stored procedure named in configuration, and the first column of the first row
' returned becomes ValidUser. The value pTipo set in the constructor serves both as the trace type
' and as the configuration key that names that procedure.
Imports _UtilWS.cUtilLogin
Imports _Apunte
Imports _Comunes
Imports System.Web.UI
Imports System.Web
Imports System.Web.Mail
Imports System.Security.Cryptography.X509Certificates

Public Class cAutenticadorCert
    Inherits _UtilWS.cAutenticador
    ''' <summary>
    ''' Page whose Request supplies the client certificate and which is passed to every login trace;
    ''' Autenticar fails with ERRPAG while it is Nothing.
    ''' </summary>
    Public Pag As Page = Nothing
    ''' <summary>
    ''' User code returned by the procedure; it is reset to empty at the start of each Autenticar
    ''' and ValidUserXProcedimiento call, so it only means something after a True result.
    ''' </summary>
    Public ValidUser As String = String.Empty
    Protected Const ERRPAG = "¬La referencia de página no existe"
    Protected Const ERRCertificadoNull = "¬El certificado es Null"
    Protected Const ERRCertificadoIsNotPresent = "¬El Certificado no está presente "
    Protected Const ERRCertificadoNoValido = "¬El Certificado no es válido "
    Protected Const ERRCertificadoNovigente = "¬El Certificado no está vigente "
    Protected Const ERRCodigoDeUSuarioNoEnCErt = "¬El Certificado no contiene un código de usuario válido"
    Protected Const ERRProc = "¬Error de configuración. No se ha indicado el método para identificar usuario"

    Public Sub New(ByVal aCom As cComunArea, ByVal aPag As System.Web.UI.Page)
        MyBase.New(Nothing)
        Me.MiCom = aCom
        Me.Pag = aPag
        Me.pTipo = "ASPX_DEFCERT"
    End Sub

    ''' <summary>
    ''' Any exception is turned into Mensaje and logged under LOGINERR instead of propagating, so
    ''' callers only ever see False plus a message.
    ''' </summary>
    Public Overloads Overrides Function Autenticar(ByRef Mensaje As String) As Boolean
        Mensaje = String.Empty
        Me.ValidUser = String.Empty
        Try

            If Me.Pag Is Nothing Then
                Mensaje = ERRPAG
                Autenticar = False
                Exit Function
            End If
            Dim Cert As HttpClientCertificate = Me.Pag.Request.ClientCertificate

            If Cert Is Nothing Then
                Mensaje = ERRCertificadoNull
                Autenticar = False
                Exit Function
            End If
            If Not Cert.IsPresent Then
                Mensaje = ERRCertificadoIsNotPresent
                Autenticar = False
                Exit Function
            End If
            ' The overridable check fills Mensaje itself, which is why nothing is assigned here.
            If Not ComprobarSiElCertificadoEsValido(Cert, Mensaje) Then
                Autenticar = False
                Exit Function
            End If

            'subject


            Dim RCert As String = IIf(Cert.Subject Is Nothing, String.Empty, Cert.Subject)
            ' A Nothing subject becomes an empty string, so the trace and the procedure always get
            ' a string; the subject is traced before the lookup, even when the lookup later fails.
            Me.MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, Me.pTipo, String.Empty, "subject:" & RCert, cUtilLogin.eFormatoTraza.FormatoGeneral), "TRAZA")

            ' A configured name that is empty or only spaces counts as no method configured and
            ' yields ERRProc.
            Dim ProcName As String = MiCom.Get_ConfigValue2(Me.pTipo).Trim
            If Not String.IsNullOrEmpty(ProcName) Then
                Autenticar = ValidUserXProcedimiento(ProcName, RCert, Mensaje)
                Exit Function
            Else
                Mensaje = ERRProc
                Autenticar = False
                Exit Function
            End If
        Catch ex As Exception
            Mensaje = ex.Message
            Me.MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, Me.pTipo, String.Empty, Mensaje, cUtilLogin.eFormatoTraza.FormatoGeneral), "LOGINERR")
            Autenticar = False
        End Try
    End Function
    ''' <summary>
    ''' Sends the subject as the single parameter "subject"; exceptions come back as a message
    ''' prefixed with this method's name, which Autenticar does not log.
    ''' </summary>
    Protected Function ValidUserXProcedimiento(ByVal ProcName As String, ByVal subject As String, ByRef mensaje As String) As Boolean
        Try
            Me.ValidUser = String.Empty
            Dim Pipi As New System.Collections.Generic.Dictionary(Of String, Object)
            Pipi.Add("subject", subject)
            Dim S As cSelect_ = Me.MiCom.BaseDatos.EjecutarPA(ProcName, Pipi, CDebugItem.eTipoCodigo.ninguno, String.Empty, -1)
            ' EOF means no row matched, leaving ValidUser empty and producing
            ' ERRCodigoDeUSuarioNoEnCErt below.
            If Not S.EOF Then Me.ValidUser = S.Campo(0).ToString
            If cUtilCadena.IsNull(ValidUser) Then
                mensaje = ERRCodigoDeUSuarioNoEnCErt
                Return False
            Else
                Me.MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, Me.pTipo, Me.ValidUser, "validUser:" & Me.ValidUser, cUtilLogin.eFormatoTraza.FormatoGeneral), "TRAZA")
                Return True
            End If
        Catch ex As Exception
            mensaje = "ValidUserXProcedimiento.Exception:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects a certificate whose IsValid is false, then one whose period does not contain the
    ''' current local time; e.g. a ValidUntil of yesterday gives ERRCertificadoNovigente.
    ''' </summary>
    Protected Overridable Function ComprobarSiElCertificadoEsValido(ByVal Cert As HttpClientCertificate, ByRef Mensaje As String) As Boolean
        If Not Cert.IsValid Then
            Mensaje = ERRCertificadoNoValido
            ComprobarSiElCertificadoEsValido = False
        ElseIf Cert.ValidFrom > Date.Now Or _
               Cert.ValidUntil < Date.Now Then
            Mensaje = ERRCertificadoNovigente
            ComprobarSiElCertificadoEsValido = False
        Else
            ComprobarSiElCertificadoEsValido = True
        End If
    End Function


End Class
