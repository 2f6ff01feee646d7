Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The result of a tab's or block's OnLoad calculation (and of any calculation read as one
    ''' row): what cCalculoResultado reads, plus ESTATICO (1 or more: the tab is shown fixed, with
    ''' no link to switch to it) and PONERFOCO (1: the tab opens selected). RESULTADO, when given,
    ''' is the tab's title.
    ''' </summary>
    Public Class cCalculoResultado_ParaTabOnload
        Inherits cCalculoResultado

        Private pEstatico As Integer = 0
        Private pPonerFoco As Integer = -1

        Public Sub New()
        End Sub

        Public Sub New(ByVal aDatos As DataTable)
            If aDatos IsNot Nothing AndAlso aDatos.Rows.Count > 0 Then LeerFila(aDatos.Rows(0), ColumnasReservadas)
        End Sub

        Protected Overrides Sub LeerFila(ByVal aFila As DataRow, ByVal aNoValor As String())
            MyBase.LeerFila(aFila, aNoValor)
            pEstatico = Entero(aFila, "estatico", 0)
            pPonerFoco = Entero(aFila, "ponerfoco", -1)
        End Sub

        ''' <summary>
        ''' 1 or more: a static tab. The form may change it while it builds its tabs.
        ''' </summary>
        Public Property Estatico As Integer
            Get
                Return pEstatico
            End Get
            Set(ByVal value As Integer)
                pEstatico = value
            End Set
        End Property

        ''' <summary>
        ''' 1: the tab takes the focus; -1 when the calculation does not say. The form may set it.
        ''' </summary>
        Public Property PonerFoco As Integer
            Get
                Return pPonerFoco
            End Get
            Set(ByVal value As Integer)
                pPonerFoco = value
            End Set
        End Property

        Public ReadOnly Property EsUnTabEstatico As Boolean
            Get
                Return pEstatico >= 1
            End Get
        End Property

        Public ReadOnly Property EsUnTabVisible As Boolean
            Get
                Return pVisible <> 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return MyBase.ToString & " ESTATICO=" & pEstatico & " PONERFOCO=" & pPonerFoco
        End Function

    End Class

End Namespace
