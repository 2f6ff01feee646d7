Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The check of a token presented to a web service (cUtilWS.ValidarToken): Load reads it
    ''' (SYS_TOKEN) and Validar accepts it while it is enabled and not expired; Contrato is the
    ''' contract it signs in. WSInfo names the service that asks, for the log.
    ''' </summary>
    Public Class cTokenWebSeal
        Inherits cClaseBaseConCCom

        Private ReadOnly pWSInfo As String
        Private pContrato As String = String.Empty
        Private pHabilitado As Boolean
        Private pCaduca As Boolean
        Private pFechaCaducidad As Date = Date.MaxValue
        Private pCargado As Boolean

        Public Property ClaveToken As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea, ByVal aWSInfo As String)
            MyBase.New(aCom)
            pWSInfo = If(aWSInfo, String.Empty)
        End Sub

        Public ReadOnly Property Contrato As String
            Get
                Return pContrato
            End Get
        End Property

        ''' <summary>
        ''' Reads the token ClaveToken. False, with Mensaje, when there is no such token.
        ''' </summary>
        Public Function Load(ByRef Mensaje As String) As Boolean
            pCargado = False
            If String.IsNullOrEmpty(ClaveToken) OrElse ClaveToken.Trim() = String.Empty Then
                Mensaje = MiCom.GetWord("¬(WS) No se ha indicado el token")
                Return False
            End If
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla("SELECT IDCONTRATO, CADUCA, FECHACADUCIDAD, HABILITADO FROM SYS_TOKEN WHERE CLAVE = @p0", ClaveToken.Trim())
            If Dt.Rows.Count = 0 Then
                Mensaje = MiCom.GetWord("¬(WS) El token no es válido")
                MiCom.Log("Token desconocido en " & pWSInfo, "LOGINERR", pWSInfo, String.Empty)
                Return False
            End If
            Dim R As DataRow = Dt.Rows(0)
            pContrato = Convert.ToString(R("IDCONTRATO"))
            pCaduca = CBool(R("CADUCA"))
            pFechaCaducidad = If(IsDBNull(R("FECHACADUCIDAD")), Date.MaxValue, CDate(R("FECHACADUCIDAD")))
            pHabilitado = CBool(R("HABILITADO"))
            pCargado = True
            Return True
        End Function

        ''' <summary>
        ''' True while the token read by Load is enabled and not past its expiry; otherwise False
        ''' with Mensaje.
        ''' </summary>
        Public Function Validar(ByRef Mensaje As String) As Boolean
            If Not pCargado Then
                Mensaje = MiCom.GetWord("¬(WS) El token no es válido")
                Return False
            End If
            If Not pHabilitado Then
                Mensaje = MiCom.GetWord("¬(WS) El token está deshabilitado")
                MiCom.Log("Token deshabilitado en " & pWSInfo, "LOGINERR", pWSInfo, pContrato)
                Return False
            End If
            If pCaduca AndAlso pFechaCaducidad <= MiCom.BaseDatos.Now() Then
                Mensaje = MiCom.GetWord("¬(WS) El token ha caducado")
                MiCom.Log("Token caducado en " & pWSInfo, "LOGINERR", pWSInfo, pContrato)
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
