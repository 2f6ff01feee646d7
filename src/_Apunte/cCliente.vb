' Reads one client row by its numeric id and exposes its id and company name, both "" until a
' LoadXId call succeeds.
Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A client of the company (CLIENTE): the id and company name that combos show for it.
    ''' </summary>
    <Serializable()>
    Public Class cCliente

        ''' <summary>
        ''' Not serialized, so a deserialized copy keeps Id and RazonSocial but has no common area
        ''' to call LoadXId with.
        ''' </summary>
        <NonSerialized()> Private ReadOnly pCom As cComunArea
        Private pId As String = String.Empty
        Private pRazonSocial As String = String.Empty

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        Public Function LoadXId(ByVal aId As String) As Boolean
            Dim Id As Integer
            ' A null id becomes "" and returns False; " 42 " is trimmed and parses to 42.
            If Not Integer.TryParse(Convert.ToString(aId).Trim, Id) Then Return False
            Dim dt As DataTable = pCom.BaseDatos.Tabla("SELECT IdCliente, RazonSocial FROM CLIENTE WHERE IdCliente = @p0", Id)
            ' A failed load leaves the earlier values in place.
            If dt.Rows.Count = 0 Then Return False
            pId = Convert.ToString(dt.Rows(0)("IdCliente"))
            pRazonSocial = Convert.ToString(dt.Rows(0)("RazonSocial")).Trim
            Return True
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property RazonSocial As String
            Get
                Return pRazonSocial
            End Get
        End Property

    End Class

End Namespace
