Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' An employee read from the database by contract, and the searches over employees that the
    ''' selectors and the participant autocompletes use.
    ''' </summary>
    <Serializable()>
    Public Class cEmpleado
        Inherits cEmpleadoBase

        <NonSerialized()> Private ReadOnly pCom As cComunArea

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        ''' <summary>
        ''' Loads the employee of contract aIdContrato. False when the id is not a number or no
        ''' such contract exists.
        ''' </summary>
        Public Function LoadXContrato(ByVal aIdContrato As String) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdContrato).Trim, Id) Then Return False
            Dim dt As DataTable = pCom.BaseDatos.Tabla(SQL_EMPLEADO & "WHERE e.IdContrato = @p0", Id)
            If dt.Rows.Count = 0 Then Return False
            CargarDesdeFila(dt.Rows(0))
            Return True
        End Function

        Public Shared Function ExistXContrato(ByVal aIdContrato As String, ByVal aCom As cComunArea) As Boolean
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdContrato).Trim, Id) Then Return False
            Return CInt(aCom.BaseDatos.Escalar("SELECT COUNT(*) FROM VW_EMPLEADO WHERE IdContrato = @p0", Id)) > 0
        End Function

        ''' <summary>
        ''' The full name of the employee of contract aIdContrato, or an empty string when there is
        ''' none.
        ''' </summary>
        Public Shared Function NombreXId(ByVal aBD As _Comunes.cbasedatos, ByVal aIdContrato As String) As String
            Dim Id As Integer
            If Not Integer.TryParse(Convert.ToString(aIdContrato).Trim, Id) Then Return String.Empty
            Dim dt As DataTable = aBD.Tabla("SELECT Nombre, Apellidos FROM VW_EMPLEADO WHERE IdContrato = @p0", Id)
            If dt.Rows.Count = 0 Then Return String.Empty
            Return (Convert.ToString(dt.Rows(0)("Nombre")).Trim & " " & Convert.ToString(dt.Rows(0)("Apellidos")).Trim).Trim
        End Function

        ''' <summary>
        ''' Employees whose name, surnames, DNI or alias contain every word of aTexto ("*" or "%"
        ''' inside a word stands for any text), by surnames and name, at most aMaxRegistros of them
        ''' (0: no limit), keyed by contract. Inactive contracts only come with aInactivos; a
        ''' comma-separated aContratos keeps the search to those contracts. aModo names the kind of
        ''' search the caller shows ("basic": the words against the names).
        ''' </summary>
        Public Shared Function EmpleadosXTextoBusqueda(ByVal aCom As cComunArea, ByVal aTexto As String, ByVal aInactivos As Boolean, ByVal aContratos As String, ByVal aMaxRegistros As Integer, ByVal aModo As String) As Collection
            Dim Valores As New List(Of Object)
            Dim Condiciones As New List(Of String)

            For Each Palabra As String In Convert.ToString(aTexto).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Condiciones.Add("LOWER(COALESCE(e.Nombre, '') || ' ' || COALESCE(e.Apellidos, '') || ' ' || COALESCE(e.DNI, '') || ' ' || COALESCE(e.NbAlias, '')) LIKE @p" & Valores.Count)
                Valores.Add("%" & Palabra.ToLower.Replace("*", "%") & "%")
            Next
            If Not aInactivos Then Condiciones.Add("e.Activo <> 0")
            If Not String.IsNullOrEmpty(aContratos) Then
                Dim Ids As New List(Of Integer)
                For Each s As String In aContratos.Split(","c)
                    Dim Id As Integer
                    If Integer.TryParse(s.Trim, Id) Then Ids.Add(Id)
                Next
                Condiciones.Add("e.IdContrato = ANY(@p" & Valores.Count & ")")
                Valores.Add(Ids.ToArray)
            End If

            Dim sql As String = SQL_EMPLEADO
            If Condiciones.Count > 0 Then sql &= "WHERE " & String.Join(" AND ", Condiciones) & " "
            sql &= "ORDER BY e.Apellidos, e.Nombre"
            If aMaxRegistros > 0 Then
                sql &= " LIMIT @p" & Valores.Count
                Valores.Add(aMaxRegistros)
            End If

            Dim Resultado As New Collection
            For Each Fila As DataRow In aCom.BaseDatos.Tabla(sql, Valores.ToArray).Rows
                Dim Emp As New cEmpleado(aCom)
                Emp.CargarDesdeFila(Fila)
                If Not Resultado.Contains(Emp.IDContrato) Then Resultado.Add(Emp, Emp.IDContrato)
            Next
            Return Resultado
        End Function

    End Class

End Namespace
