' Authenticates a web request by a token posted in the form, not by user name and password.
' Autenticar_ hands off to AutenticarVelnoLia. That method reads a pipe-separated configuration
' value and takes the token from the POST field the value names. It then opens the database the
' value gives and runs the named function over the token against the DUAL table, keeping the first
' column returned as ValidUser. Each failure fills ErrorParaMostrarAlUsuario and ErrorParaTraza
' and ends in EsError, which closes any opened database, logs, and returns False.
Imports System.Collections
Imports System.DirectoryServices
Imports System.Web
Imports _Apunte
Imports _Comunes.cUtilCadena
Imports DORBENOR

Imports _UtilWS

Imports System.Collections.Generic
Imports _Comunes
Imports _UtilPactiv

Public Class CAutenticadorVelnoLia
    Inherits cAutenticador

    'Lo relacionado con autenticador Velnolia
    Public Const USUARIO_NO_EXISTE As String = "¬USUARIO_NO_EXISTE"
    Public Const TOKEN_INCORRECTO As String = "¬TOKEN INCORRECTO"
    Public Const USUARIO_NO_AUTENTICADO As String = "¬USUARIO NO AUTENTICADO"
    Public Const ERROR_VALIDAR_TOKEN As String = "¬ERROR VALIDAR TOKEN"
    Public Const EXCEPCION_DE_VALIDACION As String = "¬EXCEPCION_DE_VALIDACION"
    Public Const ERROR_DE_CONFIGURACION As String = "¬ERROR DE CONFIGURACION"
    Public Const CONTACTE As String = "¬Contacte con un administrador de la apliación"

    ''' <summary>
    ''' Public fields carry the state of the last call (error texts, the three configuration parts,
    ''' the received token and the resolved user), so callers can read them after authenticating.
    ''' </summary>
    Public ErrorParaMostrarAlUsuario As String = String.Empty
    Public ErrorParaTraza As String = String.Empty
    Public ParametroToken As String = String.Empty
    Public FuncionDesencriptar As String = String.Empty
    Public CadenConexBD As String = String.Empty
    Public UserToken As String = String.Empty
    Public ValidUser As String = String.Empty

    Protected pReq As System.Web.HttpRequest = Nothing

    ''' <summary>
    ''' The base gets Nothing, and pTipo is set to the same key later used to read the
    ''' configuration; the stored request is where the token is read from.
    ''' </summary>
    Public Sub New(ByVal aReq As System.Web.HttpRequest)
        MyBase.New(Nothing)
        pTipo = "ASPX_DEFBC"
        pReq = aReq
    End Sub

    ''' <summary>
    ''' aUsuario and aPassword are not used; the outcome depends only on the token in the stored
    ''' request.
    ''' </summary>
    Public Overrides Function Autenticar_(ByVal aUsuario As String, ByVal aPassword As String, ByVal acom As cComunArea, ByVal aReqServerVariables As System.Collections.Specialized.NameValueCollection, ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean
        Autenticar_ = AutenticarVelnoLia(acom, aReqServerVariables, Desde_ParaLog, Datos_ParaLog, LugarAcceso_ParaLog)
    End Function

    Public Function AutenticarVelnoLia(ByVal acom As cComunArea, ByVal aReqServerVariables As System.Collections.Specialized.NameValueCollection _
                                    , ByVal Desde_ParaLog As String, ByVal Datos_ParaLog As String, ByVal LugarAcceso_ParaLog As String) As Boolean

        ' MiCom must be set before anything else, because the trace logs and EsError, including
        ' the call in the Catch block, write through it.
        MiCom = acom

        ' Queestoy is updated before each step so an exception trace names the step that failed.
        Dim Queestoy As String = String.Empty
        Dim BDOraCle As _Comunes.cbasedatos = Nothing
        Dim configBC As String() = Nothing
        Dim rowSel As _Comunes.cSelect_

        Try
            Queestoy = "LEER CONFIGUIRACION"
            ' Expected layout is field|function|connection; for example "tok | fn | cs" gives
            ' ParametroToken "tok", FuncionDesencriptar "fn" and CadenConexBD "cs". Parts after
            ' the third are ignored, and a connection string containing a pipe would be cut at it.
            Dim lValCnfg As String = acom.get_Get_ConfigValue2("ASPX_DEFBC")
            configBC = lValCnfg.Split("|"c)
            If configBC.Length < 3 Then
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.ERROR_DE_CONFIGURACION, Nothing) + vbCrLf + acom.GetWord(CAutenticadorVelnoLia.CONTACTE, Nothing)
                ErrorParaTraza = "¬ERROR DE CONFIGURACION[" & lValCnfg & "]"
                ' No database has been opened yet, so EsError receives Nothing and only logs.
                Return EsError(BDOraCle)
            End If
            ' Every part is trimmed, so surrounding spaces do not reach the form field name.
            Me.ParametroToken = configBC(0).Trim()
            Me.FuncionDesencriptar = configBC(1).Trim()
            Me.CadenConexBD = configBC(2).Trim()

            'POR AHORA LEEMOS DE POST.
            Queestoy = "LEER TOKEN"
            Dim KeysForm As System.Collections.Specialized.NameValueCollection = pReq.Form
            ' Only the POST body is read; query string keys are used just for the trace below.
            Me.UserToken = pReq.Form(ParametroToken)
            If IsNotNull(Me.UserToken) Then
                MiCom.Log("[POST] Token recibido", "TRAZA")
            Else
                ' With no token, every form and query key (without its value) goes into the trace to
                ' show what did arrive.
                Dim CadLog1 As String = "POST:"
                For Each clave As String In pReq.Form.AllKeys
                    CadLog1 = CadLog1 + "(" + clave + ")"
                Next
                Dim CadLog2 As String = "GET:"
                For Each clave As String In pReq.QueryString.AllKeys
                    CadLog2 = CadLog2 + "(" + clave + ")"
                Next
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.USUARIO_NO_AUTENTICADO, Nothing)
                ErrorParaTraza = "¬USUARIO NO AUTENTICADO.NoToken[" & pReq.ContentType & "][" & CadLog1 & "]" + vbCrLf + "[" + CadLog2 + "]"
                Return EsError(BDOraCle)
            End If

            Queestoy = "CONECTAR BD"
            Dim datosConex As New cCadenaConexInfo
            datosConex.estilo = ".net"
            datosConex.tipoConex = "odbc"
            datosConex.tipoBD_ = "oracle"
            ' The defaults set just above go in together with the configured string, and the
            ' result is used as the connection string.
            datosConex.cadenaconex = cUtilPactiv.Extraer_TipoConexYTipoBd(Me.CadenConexBD, datosConex.tipoConex, datosConex.tipoBD_, datosConex.estilo)

            ' infoConex is built before the null check below, so that check only stops the
            ' database from being opened.
            Dim infoConex As New _Comunes.cConexionString(datosConex.cadenaconex, datosConex.estilo, datosConex.tipoConex, datosConex.tipoBD_)

            ' This path sets the error fields and logs them through EsError.
            If IsNull(datosConex.cadenaconex) Then
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.ERROR_DE_CONFIGURACION, Nothing) + vbCrLf + acom.GetWord(CAutenticadorVelnoLia.CONTACTE, Nothing)
                ErrorParaTraza = "¬ERROR DE CONFIGURACION. Cadena de conexion no valida"
                Return EsError(BDOraCle)
            End If

            ' From here on BDOraCle is set, so every error path hands it to EsError to be closed.
            BDOraCle = _Comunes.cbasedatos.GetApropiateBDObject(infoConex)
            If Not BDOraCle.Abrir() Then
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.ERROR_VALIDAR_TOKEN, Nothing)
                ErrorParaTraza = "¬ERROR VALIDAR TOKEN.Error al Conectar Base de datos " & BDOraCle.ultimoerror
                Return EsError(BDOraCle)
            End If

            Queestoy = "DESENCRIPTAR:" & Me.FuncionDesencriptar
            Dim NV As New Dictionary(Of String, String)

            ' The generator gets table DUAL, one parameter PTK holding the token, and one column
            ' calling the configured function on that parameter, so the token travels as a
            ' parameter value.
            Dim StSql As _Comunes.cQueryGen = BDOraCle.NewQueryGenerator()
            StSql.Table = "DUAL"
            Dim P As New cQueryGen.cParam("PTK", Me.UserToken)
            StSql.Parameters.Add(P)

            StSql.Columnas.Add(New cQueryGen.cExpFuncion(Me.FuncionDesencriptar, New cQueryGen.cExpParameter(P)))
            rowSel = StSql.Build_And_Execute_Select()

            ' No row back means the token could not be turned into a user.
            If rowSel.EOF Then
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.ERROR_VALIDAR_TOKEN, Nothing)
                ErrorParaTraza = "¬ERROR VALIDAR TOKEN. EOF Token no válido [" & Me.UserToken & "] "
                Return EsError(BDOraCle)
            End If
            ' The first column, as text, is taken as the user name; the next check rejects it when
            ' null.
            Me.ValidUser = rowSel.Campo(0).ToString()
            If IsNull(Me.ValidUser) Then
                ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.ERROR_VALIDAR_TOKEN, Nothing)
                ErrorParaTraza = "¬ERROR VALIDAR TOKEN. NullUser. Token no válido [" & Me.UserToken & "] "
                Return EsError(BDOraCle)
            End If

            ' Only the success path closes here; failure paths close through EsError.
            BDOraCle.Cerrar()

            MiCom.Log("Se ha autenticado al usuario:" & Me.ValidUser, "TRAZA")
            Return True
        Catch ex As Exception
            ' Any exception ends here, and the trace records the step from Queestoy plus the
            ' exception message.
            ErrorParaMostrarAlUsuario = acom.GetWord(CAutenticadorVelnoLia.EXCEPCION_DE_VALIDACION, Nothing)
            ErrorParaTraza = "¬EXCEPCION_DE_VALIDACION" + " [" + Queestoy + "]" + vbCrLf + ex.Message
            Return EsError(BDOraCle)
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection when one was obtained, writes the trace and the user message to the
    ''' log at ERROR level, and returns False in every case so callers can write Return
    ''' EsError(...).
    ''' </summary>
    Private Function EsError(ByVal BDORACle As _Comunes.cbasedatos) As Boolean
        If BDORACle IsNot Nothing Then
            BDORACle.Cerrar()
        End If
        MiCom.Log(Me.ErrorParaTraza, "ERROR")
        If IsNotNull(ErrorParaMostrarAlUsuario) Then
            MiCom.Log(Me.ErrorParaMostrarAlUsuario, "ERROR")
        End If
        If IsNotNull(ErrorParaTraza) Then
            MiCom.Log(Me.ErrorParaTraza, "ERROR")
        End If
        Return False
    End Function

End Class
