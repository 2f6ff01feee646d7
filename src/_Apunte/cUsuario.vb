Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A user of the program (SYS_USUARIO): the person (DNI), the alias and the password they sign
    ''' in with. Loaded by alias, by DNI or by one of the person's contracts (SYS_CONTRATO).
    ''' </summary>
    <Serializable()>
    Public Class cUsuario

        <NonSerialized()> Private ReadOnly pBaseDatos As _Comunes.cbasedatos
        Private pDNI As String = String.Empty
        Private pAlias As String = String.Empty
        Private pPassword As String = String.Empty
        Private pActivo As Boolean

        Private Const SQL_USUARIO As String = "SELECT U.DNI, U.ALIAS, U.PASSWORD, U.ACTIVO FROM SYS_USUARIO U "

        Public Sub New(ByVal aBaseDatos As _Comunes.cbasedatos)
            pBaseDatos = aBaseDatos
        End Sub

        Public ReadOnly Property DNI As String
            Get
                Return pDNI
            End Get
        End Property

        Public ReadOnly Property UserAlias As String
            Get
                Return pAlias
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return pPassword
            End Get
        End Property

        Public ReadOnly Property Activo As Boolean
            Get
                Return pActivo
            End Get
        End Property

        ''' <summary>
        ''' Loads the user whose alias is aAlias (without regard to case or surrounding spaces).
        ''' False when there is none.
        ''' </summary>
        Public Function LoadXAlias(ByVal aAlias As String) As Boolean
            If String.IsNullOrEmpty(aAlias) OrElse aAlias.Trim() = String.Empty Then Return False
            Return pCargar(pBaseDatos.Tabla(SQL_USUARIO & "WHERE lower(U.ALIAS) = lower(@p0)", aAlias.Trim()))
        End Function

        Public Function LoadXDNI(ByVal aDNI As String) As Boolean
            If String.IsNullOrEmpty(aDNI) OrElse aDNI.Trim() = String.Empty Then Return False
            Return pCargar(pBaseDatos.Tabla(SQL_USUARIO & "WHERE upper(U.DNI) = upper(@p0)", aDNI.Trim()))
        End Function

        ''' <summary>
        ''' Loads the person of contract aIdContrato. False when the id is not a number or there is
        ''' no such contract.
        ''' </summary>
        Public Function LoadXContrato(ByVal aIdContrato As Object) As Boolean
            Dim Id As Integer
            If aIdContrato Is Nothing OrElse Not Integer.TryParse(Convert.ToString(aIdContrato).Trim(), Id) Then Return False
            Return pCargar(pBaseDatos.Tabla(SQL_USUARIO & "INNER JOIN SYS_CONTRATO C ON C.DNI = U.DNI WHERE C.IDCONTRATO = @p0", Id))
        End Function

        Private Function pCargar(ByVal aTabla As DataTable) As Boolean
            If aTabla.Rows.Count = 0 Then Return False
            Dim R As DataRow = aTabla.Rows(0)
            pDNI = Convert.ToString(R("DNI"))
            pAlias = Convert.ToString(R("ALIAS"))
            pPassword = Convert.ToString(R("PASSWORD"))
            pActivo = Not IsDBNull(R("ACTIVO")) AndAlso CBool(R("ACTIVO"))
            Return True
        End Function

    End Class

End Namespace
