Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A token (SYS_TOKEN): a key that stands for a contract's sign-in. The web service sign-in
    ''' (WSPlan) hands one out; a page or a later call presents it (tk=…) to act as that contract,
    ''' and it says how it was obtained (TiposDeAutenticacion), whether it gives full access, and
    ''' what to run on arrival (a label of a form, an action). It stops being valid when disabled or
    ''' past its expiry.
    ''' </summary>
    <Serializable()>
    Public Class cToken
        Inherits cClaseBaseConCCom

        Public Enum TiposDeAutenticacion
            Plan = 0
            Login_Manual = 1
            Login_Windows = 2
            Token_SinLogin = 3
            Token_TrasLogin = 4
            Token_PorURL_RedirectToHOME = 5
        End Enum

        Private pClave As String = String.Empty
        Private pCargado As Boolean
        Private pIdContrato As String = String.Empty
        Private pAutenticar As TiposDeAutenticacion = TiposDeAutenticacion.Plan
        Private pAccesoCompleto As Boolean
        Private pCaduca As Boolean
        Private pFechaCaducidad As Date = Date.MaxValue
        Private pHabilitado As Boolean
        Private pIdEtiqueta As String = String.Empty
        Private pIdAsociado As String = String.Empty
        Private pAccion As String = String.Empty

        ''' <summary>
        ''' The token of key aClave, read from the database (Cargado tells whether it exists).
        ''' </summary>
        Public Sub New(ByVal aCom As cComunArea, ByVal aClave As String)
            MyBase.New(aCom)
            pClave = If(aClave, String.Empty).Trim()
            Cargar()
        End Sub

        ''' <summary>
        ''' Creates a token for contract aIdContrato and answers its key. aCaduca: it expires
        ''' aHorasValidez hours from now (otherwise it lasts until disabled).
        ''' </summary>
        Public Shared Function CrearToken(ByVal aCom As cComunArea, ByVal aIdContrato As String, ByVal aTipo As TiposDeAutenticacion, ByVal aAccesoCompleto As Boolean, ByVal aCaduca As Boolean, ByVal aHorasValidez As Integer) As String
            Dim Clave As String = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
            Dim Caducidad As Object = DBNull.Value
            If aCaduca Then Caducidad = aCom.BaseDatos.Now().AddHours(aHorasValidez)
            aCom.BaseDatos.Ejecutar("INSERT INTO SYS_TOKEN (CLAVE, IDCONTRATO, TIPOAUTENTICACION, ACCESOCOMPLETO, CADUCA, FECHACADUCIDAD, HABILITADO) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, true)",
                                    Clave, CInt(Val(aIdContrato)), CInt(aTipo), aAccesoCompleto, aCaduca, Caducidad)
            Return Clave
        End Function

        Public Function Cargar() As Boolean
            pCargado = False
            If pClave = String.Empty OrElse MiCom Is Nothing Then Return False
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla("SELECT IDCONTRATO, TIPOAUTENTICACION, ACCESOCOMPLETO, CADUCA, FECHACADUCIDAD, HABILITADO, IDETIQUETA, IDASOCIADO, ACCION FROM SYS_TOKEN WHERE CLAVE = @p0", pClave)
            If Dt.Rows.Count = 0 Then Return False
            Dim R As DataRow = Dt.Rows(0)
            pIdContrato = Convert.ToString(R("IDCONTRATO"))
            pAutenticar = CType(CInt(R("TIPOAUTENTICACION")), TiposDeAutenticacion)
            pAccesoCompleto = CBool(R("ACCESOCOMPLETO"))
            pCaduca = CBool(R("CADUCA"))
            pFechaCaducidad = If(IsDBNull(R("FECHACADUCIDAD")), Date.MaxValue, CDate(R("FECHACADUCIDAD")))
            pHabilitado = CBool(R("HABILITADO"))
            pIdEtiqueta = Convert.ToString(R("IDETIQUETA"))
            pIdAsociado = Convert.ToString(R("IDASOCIADO"))
            pAccion = Convert.ToString(R("ACCION"))
            pCargado = True
            Return True
        End Function

        ''' <summary>
        ''' True when the token exists, is enabled and has not expired.
        ''' </summary>
        Public ReadOnly Property EsValido As Boolean
            Get
                If Not pCargado OrElse Not pHabilitado Then Return False
                Return Not pCaduca OrElse pFechaCaducidad > MiCom.BaseDatos.Now()
            End Get
        End Property

        Public Sub DeshabilitarToken()
            MiCom.BaseDatos.Ejecutar("UPDATE SYS_TOKEN SET HABILITADO = false WHERE CLAVE = @p0", pClave)
            pHabilitado = False
        End Sub

        Public ReadOnly Property Cargado As Boolean
            Get
                Return pCargado
            End Get
        End Property

        Public ReadOnly Property ClaveToken As String
            Get
                Return pClave
            End Get
        End Property

        Public ReadOnly Property IdContrato As String
            Get
                Return pIdContrato
            End Get
        End Property

        Public ReadOnly Property Autenticar As TiposDeAutenticacion
            Get
                Return pAutenticar
            End Get
        End Property

        Public ReadOnly Property AccesoCompleto As Boolean
            Get
                Return pAccesoCompleto
            End Get
        End Property

        Public ReadOnly Property IdEtiqueta As String
            Get
                Return pIdEtiqueta
            End Get
        End Property

        Public ReadOnly Property IdAsociado As String
            Get
                Return pIdAsociado
            End Get
        End Property

        Public ReadOnly Property Accion As String
            Get
                Return pAccion
            End Get
        End Property

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return MiCom.BaseDatos
            End Get
        End Property

    End Class

End Namespace
