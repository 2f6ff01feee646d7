Namespace _Apunte

    ''' <summary>
    ''' One contract that holds a role (a row of SYS_ROL_CONTRATO).
    ''' </summary>
    Public Class cContratoRolInfo

        Private ReadOnly pIdContrato As String

        Public Sub New(ByVal aIdContrato As String)
            pIdContrato = aIdContrato
        End Sub

        Public ReadOnly Property IdContrato As String
            Get
                Return pIdContrato
            End Get
        End Property

    End Class

End Namespace
