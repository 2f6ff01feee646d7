' Builds an iframe result from the first row of a DataTable: named columns fill the URL and
' credential fields plus the inherited visible and CSS class fields, and each remaining column
' becomes a Parameters entry. The constructor sets all state; the class changes it nowhere else.
Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The result of an iframe element's OnLoad calculation: the page it shows (URL), the
    ''' credentials to reach it (DOMAIN, USER, PASSWORD) and, as Parameters, every other column
    ''' not read by cCalculoResultado (name and value), which the element adds to the URL.
    ''' </summary>
    Public Class cCalculoFormularioResultadoIframe
        Inherits cCalculoResultado

        ''' <summary>
        ''' Matched against the lowercased column name, so entries must stay lowercase; "URL" or
        ''' "Campo" is thus kept out of Parameters, while "id" goes in.
        ''' </summary>
        Private Shared ReadOnly ColumnasIframe As String() = {"url", "domain", "user", "password", "resultado", "visible", "escritura", "obligatorio", "cssclass", "estatico", "ponerfoco", "campo"}

        Private pURL As String = String.Empty
        Private pDomain As String = String.Empty
        Private pUser As String = String.Empty
        Private pPassword As String = String.Empty
        Private ReadOnly pParameters As New Dictionary(Of String, String)

        Public Sub New(ByVal aDatos As DataTable)
            ' With no table or no rows every field keeps its initial value and Parameters stays
            ' empty; rows after the first are ignored.
            If aDatos Is Nothing OrElse aDatos.Rows.Count = 0 Then Exit Sub
            Dim fila As DataRow = aDatos.Rows(0)
            pURL = Texto(fila, "url")
            pDomain = Texto(fila, "domain")
            pUser = Texto(fila, "user")
            pPassword = Texto(fila, "password")
            pVisible = Entero(fila, "visible", -1)
            pCssClass = Texto(fila, "cssclass")
            For Each c As DataColumn In aDatos.Columns
                ' Keys keep the column's own casing; the invariant culture keeps numeric text
                ' independent of server locale.
                If Array.IndexOf(ColumnasIframe, c.ColumnName.ToLower) < 0 Then pParameters(c.ColumnName) = Convert.ToString(ValorDe(fila(c)), Globalization.CultureInfo.InvariantCulture)
            Next
        End Sub

        Private Shared Function Texto(ByVal aFila As DataRow, ByVal aColumna As String) As String
            ' A missing column yields an empty string rather than an exception from the row
            ' indexer, so queries may omit credentials.
            If Not aFila.Table.Columns.Contains(aColumna) Then Return String.Empty
            Return _Comunes.cUtilCadena.aPantalla(aFila(aColumna))
        End Function

        Public ReadOnly Property URL As String
            Get
                Return pURL
            End Get
        End Property

        Public ReadOnly Property Domain As String
            Get
                Return pDomain
            End Get
        End Property

        Public ReadOnly Property User As String
            Get
                Return pUser
            End Get
        End Property

        Public ReadOnly Property password As String
            Get
                Return pPassword
            End Get
        End Property

        Public ReadOnly Property Parameters As Dictionary(Of String, String)
            Get
                Return pParameters
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Leaves the password out. With URL "a.aspx", domain "D", user "u" and two parameters
            ' this gives "URL=a.aspx USER=D/u PARAMETROS=2".
            Return "URL=" & pURL & If(pUser = String.Empty, String.Empty, " USER=" & If(pDomain = String.Empty, String.Empty, pDomain & "/") & pUser) & " PARAMETROS=" & pParameters.Count
        End Function

    End Class

End Namespace
