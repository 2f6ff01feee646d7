Namespace _Apunte

    ''' <summary>
    ''' One contract that holds a role (a row of SYS_ROL_CONTRATO).
    ''' </summary>
    Public Class cContratoRolInfo

        Private ReadOnly pIdRol As String
        Private ReadOnly pIdContrato As String

        Public Sub New(ByVal aIdRol As String, ByVal aIdContrato As String)
            pIdRol = aIdRol
            pIdContrato = aIdContrato
        End Sub

        Public ReadOnly Property IdRol As String
            Get
                Return pIdRol
            End Get
        End Property

        Public ReadOnly Property IdContrato As String
            Get
                Return pIdContrato
            End Get
        End Property

    End Class

End Namespace
