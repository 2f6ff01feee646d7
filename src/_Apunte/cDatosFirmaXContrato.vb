' Holds one signer's contract id, name and date as read-only strings set once in the constructor.
' cDatosFirmaXDocumento builds one from each firma element's idcontrato, nombre and fecha
' attributes and keys them by contract id.
Namespace _Apunte

    ''' <summary>
    ''' One signer of a document (cDatosFirmaXDocumento): who and when.
    ''' </summary>
    Public Class cDatosFirmaXContrato

        Private ReadOnly pIdContrato As String
        Private ReadOnly pNombre As String
        ''' <summary>
        ''' The date is kept as the attribute text as read, unparsed.
        ''' </summary>
        Private ReadOnly pFecha As String

        Public Sub New(ByVal aIdContrato As String, ByVal aNombre As String, ByVal aFecha As String)
            pIdContrato = aIdContrato
            pNombre = aNombre
            pFecha = aFecha
        End Sub

        Public ReadOnly Property IdContrato As String
            Get
                Return pIdContrato
            End Get
        End Property

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property Fecha As String
            Get
                Return pFecha
            End Get
        End Property

    End Class

End Namespace
