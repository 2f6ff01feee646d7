' Authenticates a user name of the form DOMAIN\alias against a configurable list of allowed
' domains, then can run configured stored procedures that create or refresh that user's record.
' The caller sets MiUser and Pag and calls Autenticar, which fills ValidUser with the alias. Only
' after that should it call CrearUsuario or ActualizarUsuario, since both read ValidUser and take
' extra parameters from the page query string. Each method reports through its ByRef Mensaje plus
' a log entry, and turns exceptions into a False result.
Imports System.Web.UI
Imports _Apunte
Imports _Comunes
Imports _UtilWS.WS
Imports System.Text


Public Class cAutenticador_TALNEREX
    Inherits _UtilWS.cAutenticador

    Public Const ErrNoUsuario As String = "¬Error: No hay ningún usuario autenticado"
    Public Const ErrNoDominio As String = "¬Error: El usuario pertenece a un dominio no autorizado"

    ''' <summary>
    ''' Full user name to validate, to be set before Autenticar; the text before the first backslash
    ''' is the domain and the text after the last backslash is the alias.
    ''' </summary>
    Public MiUser As String = String.Empty
    ''' <summary>
    ''' Filled by Autenticar with the alias; CrearUsuario, ActualizarUsuario and Log all read it.
    ''' </summary>
    Public ValidUser As String = String.Empty
    ''' <summary>
    ''' Page used to format log traces and to read procedure parameters from the query string.
    ''' </summary>
    Public Pag As System.Web.UI.Page = Nothing

    Public Sub New()
        MyBase.New(Nothing)
        ' pTipo prefixes the log lines written by Autenticar.
        pTipo = "ASPX_DEFANAVWIN"
    End Sub
    Public Overrides Function Autenticar(ByRef Mensaje As String) As Boolean
        Mensaje = String.Empty
        Try

            MiCom.Log("Validar" & pTipo & ":" & MiUser, "LOGIN", "", "")


            ' An empty user name fails before any configuration is read.
            If _Comunes.cUtilCadena.IsNull(MiUser) Then
                Mensaje = Mensaje & MiCom.GetWord(ErrNoUsuario, Nothing) & " [" & MiUser & "] " & Mensaje
                MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, pTipo, MiUser, Mensaje, cUtilLogin.eFormatoTraza.FormatoGeneral), "LOGINERR", "", "")
                Return False
            End If

            Dim ListaValida = MiCom.Get_ConfigValue2("ASPX_DEFANAVWIN").Trim()

            ' Entries are lowercased, trimmed and keyed by themselves, so each one is stored once;
            ' "Corp | corp|Sales" yields corp and sales.
            Dim ListaValidColl = New Collection
            If Not _Comunes.cUtilCadena.IsNull(ListaValida) Then
                Dim A As String() = ListaValida.Split("|")
                Dim Dt As String
                For i As Integer = 0 To A.Length - 1
                    Dt = A(i).ToLower.Trim
                    If Not ListaValidColl.Contains(Dt) Then
                        ListaValidColl.Add(Dt, Dt)
                    End If
                Next
            End If

            ' With no configured domains any user is accepted: "CORP\jdoe " becomes "jdoe", and a
            ' name without a backslash is used whole.
            If _Comunes.cUtilCadena.IsNull(ListaValida) Or ListaValidColl.Count = 0 Then

                Dim XU = MiUser.Split("\".ToCharArray)
                ValidUser = XU(XU.Length - 1)
                ValidUser = ValidUser.Trim
                MiCom.Log("Validar" & pTipo & ":" & "Alias=" & ValidUser, "LOGIN", "", "")
                Return True
            End If


            ' With a domain list the name must contain a backslash, so a bare alias is rejected;
            ' the domain compares case-insensitively after trimming, and the alias here is not
            ' trimmed.
            Dim XA = MiUser.Split("\".ToCharArray)
            If XA.Length > 1 Then
                Dim dominioActivo = XA(0)
                For Each x As String In ListaValidColl
                    If dominioActivo.ToLower.Trim = x.ToLower.Trim Then
                        ValidUser = XA(XA.Length - 1)
                        MiCom.Log("Validar" & pTipo & ":" & "Alias=" & ValidUser, "LOGIN", "", "")
                        Return True
                    End If
                Next
            End If

            Mensaje = MiCom.GetWord(ErrNoDominio, Nothing)
            MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, pTipo, MiUser, Mensaje, cUtilLogin.eFormatoTraza.FormatoGeneral), "LOGINERR", "", "")
            Return False

        Catch ex As Exception
            Mensaje = ex.Message
            MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, pTipo, MiUser, Mensaje, cUtilLogin.eFormatoTraza.FormatoGeneral), "LOGINERR", "", "")
            Return False
        End Try
    End Function


    Public Function CrearUsuario(ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty

            ' Configuration has the form "procedure|keyParameter|qs1|qs2...", where each further
            ' name is both a procedure parameter and a query-string key.
            Dim ConA = MiCom.Get_ConfigValue2("ASPX_DEFAUTOALTA")
            Dim ProcA = ConA.Split("|")
            Dim Proc = ProcA(0)
            ' An empty procedure name means automatic creation is disabled, which returns True so
            ' the login carries on.
            If _Comunes.cUtilCadena.IsNull(Proc) Then
                Log("CrearUsuario", "Alta automática:Deshabilitado. Se continua el proceso", "TRAZA")
                Return True
            End If

            Dim Parm As New Dictionary(Of String, Object)
            Dim Dni As String = "CODIGO"
            If ProcA.Length >= 2 Then Dni = ProcA(1)
            ' The key parameter is named "CODIGO" unless configured, and carries the alias from
            ' Autenticar.
            Parm.Add(Dni, ValidUser)

            Dim LogPA = String.Empty
            For i As Integer = 2 To ProcA.Length - 1
                If Not _Comunes.cUtilCadena.IsNull(ProcA(i)) Then
                    Dim Valor = Pag.Request.QueryString(ProcA(i))
                    ' Missing or empty query-string values go to the procedure as DBNull; a
                    ' repeated parameter name makes Dictionary.Add throw, which ends in False
                    ' below.
                    Parm.Add(ProcA(i), IIf(String.IsNullOrEmpty(Valor), DBNull.Value, Valor))
                    LogPA = LogPA & "," & Pag.Request.QueryString(ProcA(i))

                End If
            Next

            Log("CrearUsuario", "Alta automática:" & Proc & "(" & ValidUser & LogPA & ")", "TRAZA")
            Dim XRes = MiCom.BaseDatos.EjecutarPA(Proc, Parm, )

            If XRes IsNot Nothing Then
                Dim S As New System.Text.StringBuilder(String.Empty)

                ' The first column of each returned row becomes one line of Mensaje, so success
                ' means the procedure returned no rows or only blank text.
                Do While XRes.EOF = False
                    S.AppendLine(XRes.Campo(0).ToString)
                    XRes.MoveNext()
                Loop
                Mensaje = S.ToString
            End If
            Log("CrearUsuario", "Alta automática, Resultado:" & Mensaje, IIf(_Comunes.cUtilCadena.IsNull(Mensaje), "TRAZA", "ERROR"))
            Return _Comunes.cUtilCadena.IsNull(Mensaje)
        Catch ex As Exception
            Mensaje = ex.Message
            Log("CrearUsuario", "Alta automática, Excepción:" & Mensaje, "ERROR")
            Return False
        End Try
    End Function

    Public Function ActualizarUsuario(ByRef Mensaje As String) As Boolean
        Try
            Mensaje = String.Empty

            Dim ConA = MiCom.Get_ConfigValue2("ASPX_DEFAUTOACT")
            Dim ProcA = ConA.Split("|")
            Dim Proc = ProcA(0)
            If _Comunes.cUtilCadena.IsNull(Proc) Then
                Log("ActualizarUsuario", "Actualización automática:Deshabilitado. Se continua el proceso", "TRAZA")
                Return True
            End If

            Dim UsuarioPlan As New cUsuario(MiCom.BaseDatos)
            ' The user must already exist under the alias; otherwise the update stops with an
            ' access error.
            If Not UsuarioPlan.LoadXAlias(ValidUser) Then
                Mensaje = MiCom.GetWord("WS2000|¬Error de autenticación PLAN. El usuario no tiene acceso a la aplicación", Nothing)
                Log("ActualizarUsuario", "Actualización automática:WS2000|¬Error de autenticación PLAN. El usuario no tiene acceso a la aplicación", "ERROR")
                Return False
            End If

            Dim Parm As New Dictionary(Of String, Object)
            Dim Dni As String = "DNI"
            If ProcA.Length >= 2 Then Dni = ProcA(1)
            ' Val takes the leading numeric part of the stored DNI, so "12345678Z" is passed as
            ' 12345678.
            Parm.Add(Dni, Val(UsuarioPlan.DNI))

            Dim LogPA = String.Empty
            For i As Integer = 2 To ProcA.Length - 1
                If Not _Comunes.cUtilCadena.IsNull(ProcA(i)) Then
                    Dim Valor = Pag.Request.QueryString(ProcA(i))
                    Parm.Add(ProcA(i), IIf(String.IsNullOrEmpty(Valor), DBNull.Value, Valor))
                    LogPA = LogPA & "," & Pag.Request.QueryString(ProcA(i))

                End If
            Next

            Log("ActualizarUsuario", "Actualización automática:" & Proc & "(" & UsuarioPlan.DNI & LogPA & ")", "TRAZA")
            Dim XRes = MiCom.BaseDatos.EjecutarPA(Proc, Parm, )

            If XRes IsNot Nothing Then
                Dim S As New System.Text.StringBuilder(String.Empty)

                Do While XRes.EOF = False
                    S.AppendLine(XRes.Campo(0).ToString)
                    XRes.MoveNext()
                Loop
                Mensaje = S.ToString
            End If
            Log("ActualizarUsuario", "Actualización automática, Resultado:" & Mensaje, IIf(_Comunes.cUtilCadena.IsNull(Mensaje), "TRAZA", "ERROR"))

            Dim MiDNI As String = MiCom.MiDNI
            ' General data and configuration are reloaded after the procedure, whether or not it
            ' returned a message.
            MiCom.BuscarDatosGenerales_ConPersonalId_(MiDNI)
            MiCom.CargarConfiguracionYVisibilidades(System.Configuration.ConfigurationManager.AppSettings, False)

            Return _Comunes.cUtilCadena.IsNull(Mensaje)
        Catch ex As Exception
            Mensaje = ex.Message
            Log("ActualizarUsuario", "Actualización automática, Excepción:" & Mensaje, "ERROR")
            Return False
        End Try
    End Function

    Public Sub Log(Nombre As String, Descripcion As String, Tipo As String)
        ' Traces show the alias once authenticated, and the raw user name before that.
        MiCom.Log(cUtilLogin.GeneraTrazaLogin___(Pag, Nombre, IIf(_Comunes.cUtilCadena.IsNull(ValidUser), MiUser, ValidUser), Descripcion, cUtilLogin.eFormatoTraza.FormatoGeneral), Tipo, "", "")
    End Sub



End Class
