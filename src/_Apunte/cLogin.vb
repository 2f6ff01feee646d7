Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The sign-in of a person: it checks the user, the password and the contract in force, and
    ''' writes the access to the log (type LOGIN, or LOGINERR when it is refused) with where it came
    ''' from and the address of the request.
    ''' </summary>
    Public Class cLogin
        Inherits cClaseBaseConCCom

        Private ReadOnly pRequest As System.Web.HttpRequest

        ''' <summary>
        ''' The name the person typed to sign in (alias or DNI); it goes to the log.
        ''' </summary>
        Public Property Ultimo_Login As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea, ByVal aRequest As System.Web.HttpRequest)
            MyBase.New(aCom)
            pRequest = aRequest
        End Sub

        ''' <summary>
        ''' Signs in the person aDNI with aPassword. aIdentidadYaValidada: another authenticator
        ''' (directory, certificate, Windows, token) already proved who it is, so the password is not
        ''' compared. aActualizarUltimoAcceso writes the time of this access to the user
        ''' (SYS_USUARIO.ULTIMOACCESO). aTipoValidacion names the authenticator for the log. On
        ''' refusal, Mensaje says why (translated).
        ''' </summary>
        Public Function ValidarLogin_XDNI(ByVal aDNI As String, ByVal aPassword As String, ByVal aDesde_ParaLog As String, ByVal aDatos_ParaLog As String, ByVal aLugarAcceso_ParaLog As String, ByVal aActualizarUltimoAcceso As Boolean, ByVal aIdentidadYaValidada As Boolean, ByRef Mensaje As String, ByVal aTipoValidacion As String) As Boolean
            Mensaje = String.Empty
            Try
                Dim Usuario As New cUsuario(MiCom.BaseDatos)
                If Not Usuario.LoadXDNI(aDNI) Then
                    Return pRechazar("¬El usuario no existe", aDNI, aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion, Mensaje)
                End If
                If Not Usuario.Activo Then
                    Return pRechazar("¬El usuario no está activo", aDNI, aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion, Mensaje)
                End If
                If Not aIdentidadYaValidada AndAlso Not String.Equals(If(aPassword, String.Empty), Usuario.Password, StringComparison.Ordinal) Then
                    Return pRechazar("¬Usuario o contraseña incorrectos", aDNI, aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion, Mensaje)
                End If
                Dim Contratos As Object = MiCom.BaseDatos.Escalar("SELECT COUNT(*) FROM SYS_CONTRATO WHERE DNI = @p0 AND ACTIVO AND (FECHABAJA IS NULL OR FECHABAJA >= CURRENT_DATE)", Usuario.DNI)
                If CInt(Contratos) = 0 Then
                    Return pRechazar("¬El usuario no tiene acceso a la aplicación", aDNI, aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion, Mensaje)
                End If

                If aActualizarUltimoAcceso Then
                    MiCom.BaseDatos.Ejecutar("UPDATE SYS_USUARIO SET ULTIMOACCESO = LOCALTIMESTAMP WHERE DNI = @p0", Usuario.DNI)
                End If
                MiCom.Log(pTraza("OK", aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion), "LOGIN", aLugarAcceso_ParaLog, Usuario.UserAlias)
                Return True
            Catch ex As Exception
                Mensaje = ex.Message
                MiCom.Log(pTraza(ex.Message, aDesde_ParaLog, aDatos_ParaLog, aLugarAcceso_ParaLog, aTipoValidacion), "LOGINERR", aLugarAcceso_ParaLog, aDNI)
                Return False
            End Try
        End Function

        Private Function pRechazar(ByVal aMotivo As String, ByVal aDNI As String, ByVal aDesde As String, ByVal aDatos As String, ByVal aLugar As String, ByVal aTipo As String, ByRef Mensaje As String) As Boolean
            Mensaje = MiCom.GetWord(aMotivo)
            MiCom.Log(pTraza(Mensaje, aDesde, aDatos, aLugar, aTipo), "LOGINERR", aLugar, aDNI)
            Return False
        End Function

        Private Function pTraza(ByVal aResultado As String, ByVal aDesde As String, ByVal aDatos As String, ByVal aLugar As String, ByVal aTipo As String) As String
            Dim IP As String = String.Empty
            If pRequest IsNot Nothing Then
                IP = pRequest.ServerVariables("REMOTE_ADDR")
            End If
            Return "Login[" & Ultimo_Login & "] " & aResultado & " |Desde:" & aDesde & "|Datos:" & aDatos & "|Lugar:" & aLugar & "|Tipo:" & aTipo & "|IP:" & IP
        End Function

    End Class

End Namespace
