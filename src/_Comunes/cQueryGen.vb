' Builds a SELECT in steps and runs it. AddCondition and Add_OrderBy each return the same object,
' so calls can be chained. Every condition records a cParam in Parameters, in call order.
' Build_Select joins the table, columns, conditions and order into SQL text.
' Build_And_Execute_Select then renames each named parameter to a positional one and passes the
' values to TablaConTipo. Set Table and Columnas before building.
Imports System.Data

Namespace _Comunes

    ''' <summary>
    ''' Builds a SELECT from its parts (table, columns, conditions, order) with every value bound
    ''' as a parameter, and runs it.
    ''' </summary>
    Public Class cQueryGen

        Public Enum eTipoCond
            Igual
        End Enum

        Public Enum eTipoDato
            EntComilla
        End Enum

        ''' <summary>
        ''' A named value bound to the query.
        ''' </summary>
        Public Class cParam
            Public ReadOnly Nombre As String
            Public ReadOnly Valor As Object

            Public Sub New(ByVal aNombre As String, ByVal aValor As Object)
                Nombre = aNombre
                Valor = aValor
            End Sub
        End Class

        ''' <summary>
        ''' A parameter used as an expression.
        ''' </summary>
        Public Class cExpParameter
            Public ReadOnly Param As cParam

            Public Sub New(ByVal aParam As cParam)
                Param = aParam
            End Sub

            Public Overrides Function ToString() As String
                ' Renders as @Nombre, the placeholder that Build_And_Execute_Select later
                ' renumbers.
                Return "@" & Param.Nombre
            End Function
        End Class

        ''' <summary>
        ''' A function applied to an expression: NOMBRE(expresion).
        ''' </summary>
        Public Class cExpFuncion
            Private ReadOnly pNombre As String
            Private ReadOnly pArgumento As Object

            Public Sub New(ByVal aNombre As String, ByVal aArgumento As cExpParameter)
                pNombre = aNombre
                pArgumento = aArgumento
            End Sub

            Public Overrides Function ToString() As String
                ' A cExpParameter argument named "x" under "UPPER" gives UPPER(@x).
                Return pNombre & "(" & pArgumento.ToString() & ")"
            End Function
        End Class

        Private ReadOnly pBD As cbasedatos
        Private ReadOnly pCondiciones As New List(Of String)
        Private ReadOnly pOrden As New List(Of String)

        Public Property Table As String
        ''' <summary>
        ''' Items are joined by their ToString, so plain strings and cExp objects can be mixed.
        ''' </summary>
        Public ReadOnly Property Columnas As New List(Of Object)
        Public ReadOnly Property Parameters As New List(Of cParam)
        Public Property DbgTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.Consulta_Automatica
        Public Property DbgInfo As String = String.Empty

        Public Sub New(ByVal aBD As cbasedatos, Optional ByVal aTabla As String = Nothing)
            pBD = aBD
            Table = aTabla
        End Sub

        ''' <summary>
        ''' Adds "aColumna = @aNombreParam", with aValor bound to it.
        ''' </summary>
        Public Function AddCondition(ByVal aColumna As String, ByVal aCond As eTipoCond, ByVal aTipo As eTipoDato, ByVal aNombreParam As String, ByVal aValor As Object) As cQueryGen
            ' EntComilla binds the value's text, so 5 is bound as "5"; Nothing stays Nothing
            ' rather than failing on ToString.
            Parameters.Add(New cParam(aNombreParam, If(aTipo = eTipoDato.EntComilla AndAlso aValor IsNot Nothing, aValor.ToString(), aValor)))
            ' Conditions are later joined with AND, so every one of them must hold.
            pCondiciones.Add(aColumna & " = @" & aNombreParam)
            Return Me
        End Function

        Public Function Add_OrderBy(ByVal aColumna As String) As cQueryGen
            pOrden.Add(aColumna)
            Return Me
        End Function

        ''' <summary>
        ''' The SELECT text; DUAL (Oracle's one-row table) becomes no FROM at all on PostgreSQL.
        ''' </summary>
        Public Function Build_Select() As String
            ' With no columns the query selects every column (*).
            Dim sql As String = "SELECT " & If(Columnas.Count = 0, "*", String.Join(", ", Columnas))
            ' DUAL keeps its FROM only on Oracle; on any other connection the FROM is left out, so
            ' "dual" on SQL Server gives just "SELECT ...".
            If Not String.IsNullOrEmpty(Table) AndAlso Not (Table.ToUpper() = "DUAL" AndAlso pBD.TipoConexion <> enumtipoconexion.Oracle) Then sql &= " FROM " & Table
            If pCondiciones.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", pCondiciones)
            If pOrden.Count > 0 Then sql &= " ORDER BY " & String.Join(", ", pOrden)
            Return sql
        End Function

        Public Function Build_And_Execute_Select() As cSelect_
            Dim sql As String = Build_Select()
            Dim valores As New List(Of Object)
            For Each p As cParam In Parameters
                ' Names become positional in Parameters order: with "id" then "tipo", @id becomes
                ' @p0 and @tipo becomes @p1. An @name in a column expression gets a value only if
                ' its cParam is also in Parameters.
                sql = sql.Replace("@" & p.Nombre, "@p" & valores.Count)
                valores.Add(p.Valor)
            Next
            ' The values array follows the same order as the @pN names.
            Return New cSelect_(pBD, pBD.TablaConTipo(sql, DbgTipo, DbgInfo, -1, valores.ToArray()))
        End Function

    End Class

End Namespace
