' Stand-in for SQL Server: the program's SQL Server connections are served by PostgreSQL here,
' and the T-SQL that the given SQL uses is rewritten to PostgreSQL on its way to the server:
' DELETE without FROM, GETDATE() and DATEADD(unit, n, date).
Imports System.Text.RegularExpressions

Namespace SqlServer

    ''' <summary>
    ''' Only the units in Unidades are translated. SQL Server's DATEADD also takes quarter (qq, q),
    ''' dayofyear (dy, y), weekday (dw) and millisecond (ms); with any of these, Unidades(args(0))
    ''' throws KeyNotFoundException.
    ''' </summary>
    Public NotInheritable Class cTraductorTSQL

        Private Shared ReadOnly Unidades As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"yy", "year"}, {"yyyy", "year"}, {"year", "year"}, {"mm", "month"}, {"m", "month"}, {"month", "month"},
            {"dd", "day"}, {"d", "day"}, {"day", "day"}, {"wk", "week"}, {"ww", "week"}, {"week", "week"},
            {"hh", "hour"}, {"hour", "hour"}, {"mi", "minute"}, {"n", "minute"}, {"minute", "minute"},
            {"ss", "second"}, {"s", "second"}, {"second", "second"}}

        Public Shared Function Traducir(ByVal aSQL As String) As String
            If aSQL Is Nothing Then Return Nothing
            ' SQL Server accepts DELETE without FROM whether or not a WHERE follows. This rewrite
            ' only adds FROM when the table name is followed directly by WHERE, so "DELETE table"
            ' on its own reaches PostgreSQL unchanged.
            Dim sql As String = Regex.Replace(aSQL, "\bDELETE\s+(?!FROM\b)([\w\.\[\]""]+)\s+WHERE\b", "DELETE FROM $1 WHERE", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "LOCALTIMESTAMP", RegexOptions.IgnoreCase)
            Dim m As Match = Regex.Match(sql, "\bDATEADD\s*\(", RegexOptions.IgnoreCase)
            While m.Success
                Dim args As New List(Of String)
                Dim nivel As Integer = 0, inicio As Integer = m.Index + m.Length, i As Integer = inicio
                Do
                    Dim c As Char = sql(i)
                    If c = "("c Then nivel += 1
                    If c = ")"c Then nivel -= 1
                    If (c = ","c AndAlso nivel = 0) OrElse nivel < 0 Then
                        args.Add(sql.Substring(inicio, i - inicio).Trim())
                        inicio = i + 1
                    End If
                    i += 1
                Loop Until nivel < 0
                Dim pg As String = "(" & args(2) & " + (" & args(1) & ") * INTERVAL '1 " & Unidades(args(0)) & "')"
                sql = sql.Substring(0, m.Index) & pg & sql.Substring(i)
                m = Regex.Match(sql, "\bDATEADD\s*\(", RegexOptions.IgnoreCase)
            End While
            Return sql
        End Function

    End Class

End Namespace
