Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A role (SYS_ROL) and the contracts that hold it (SYS_ROL_CONTRATO), for example to narrow a
    ''' search of employees to the people of a role.
    ''' </summary>
    Public Class cCatalogRol
        Inherits cClaseBaseConCCom

        Private pId As String = String.Empty
        Private pNombre As String = String.Empty
        Private pContratosRol As List(Of cContratoRolInfo)

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The role object for a kind of role (aTipoRol); every kind is served by this class. The
        ''' role is not loaded: call LoadXId.
        ''' </summary>
        Public Shared Function GetApropiateRolObject(ByVal aCom As cComunArea, ByVal aIdRol As String, ByVal aTipoRol As String) As cCatalogRol
            Return New cCatalogRol(aCom)
        End Function

        Public Function LoadXId(ByVal aIdRol As String) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(If(aIdRol, String.Empty).Trim(), Id) Then Return False
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla("SELECT IDROL, NOMBRE FROM SYS_ROL WHERE IDROL = @p0", Id)
            If Dt.Rows.Count = 0 Then Return False
            pId = Convert.ToString(Dt.Rows(0)("IDROL"))
            pNombre = Convert.ToString(Dt.Rows(0)("NOMBRE"))
            pContratosRol = Nothing
            Return True
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        ''' <summary>
        ''' The contracts of the role, read on first use.
        ''' </summary>
        Public ReadOnly Property ContratosRol As IEnumerable(Of cContratoRolInfo)
            Get
                If pContratosRol Is Nothing Then
                    pContratosRol = New List(Of cContratoRolInfo)
                    If pId <> String.Empty Then
                        For Each R As DataRow In MiCom.BaseDatos.Tabla("SELECT IDCONTRATO FROM SYS_ROL_CONTRATO WHERE IDROL = @p0 ORDER BY IDCONTRATO", CInt(pId)).Rows
                            pContratosRol.Add(New cContratoRolInfo(Convert.ToString(R("IDCONTRATO"))))
                        Next
                    End If
                End If
                Return pContratosRol
            End Get
        End Property

    End Class

End Namespace
