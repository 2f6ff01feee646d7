' Loads one contact by numeric id, with its client's business name, and shows it as text; until
' LoadXId succeeds, ToString returns an empty string.
Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A contact person of a client (CONTACTO), shown as "name surnames (client)".
    ''' </summary>
    <Serializable()>
    Public Class cContacto

        ''' <summary>
        ''' The database handle is left out when the object is serialized; only the loaded texts
        ''' travel with it.
        ''' </summary>
        <NonSerialized()> Private ReadOnly pBD As _Comunes.cbasedatos
        Private pId As String = String.Empty
        Private pNombre As String = String.Empty
        Private pApellidos As String = String.Empty
        Private pNbCliente As String = String.Empty

        Public Sub New(ByVal aBD As _Comunes.cbasedatos)
            pBD = aBD
        End Sub

        Public Function LoadXId(ByVal aId As String) As Boolean
            Dim Id As Integer
            ' A non-numeric id returns False without querying; Convert.ToString turns Nothing into
            ' empty text, which also fails the parse.
            If Not Integer.TryParse(Convert.ToString(aId).Trim, Id) Then Return False
            ' The LEFT JOIN keeps contacts that have no client; RazonSocial is then DBNull, read
            ' as empty text, so ToString adds no parentheses.
            Dim dt As DataTable = pBD.Tabla("SELECT c.IdContacto, c.Nombre, c.Apellidos, cl.RazonSocial FROM CONTACTO c LEFT JOIN CLIENTE cl ON cl.IdCliente = c.IdCliente WHERE c.IdContacto = @p0", Id)
            If dt.Rows.Count = 0 Then Return False
            With dt.Rows(0)
                pId = Convert.ToString(.Item("IdContacto"))
                pNombre = Convert.ToString(.Item("Nombre")).Trim
                pApellidos = Convert.ToString(.Item("Apellidos")).Trim
                pNbCliente = Convert.ToString(.Item("RazonSocial")).Trim
            End With
            Return True
        End Function

        Public Overrides Function ToString() As String
            ' Trim drops the joining space when a part is empty: "Ana" with no surnames and client
            ' "Acme" gives "Ana (Acme)".
            Dim Texto As String = (pNombre & " " & pApellidos).Trim
            If pNbCliente <> String.Empty Then Texto &= " (" & pNbCliente & ")"
            Return Texto
        End Function

    End Class

End Namespace
