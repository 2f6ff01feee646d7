Imports System.Data

Namespace _Comunes

    ''' <summary>
    ''' The rows of a query, read with a cursor (EOF, MoveNext) and by pages (PageSize,
    ''' AbsolutePage, PageCount), in the manner of a recordset.
    ''' </summary>
    Public Class cSelect_

        Protected pTabla As DataTable
        Protected pFila As Integer
        Private pPageSize As Integer = 10

        Public Sub New(ByVal aBD As cbasedatos, ByVal aSQL As String)
            Me.New(aBD.Tabla(aSQL))
        End Sub

        Public Sub New(ByVal aBD As cbasedatos, ByVal aTabla As DataTable)
            Me.New(aTabla)
        End Sub

        Protected Sub New(ByVal aTabla As DataTable)
            pTabla = aTabla
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return pTabla
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return pTabla.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pFila >= pTabla.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            pFila = 0
        End Sub

        Public Sub MoveNext()
            If Not EOF Then pFila += 1
        End Sub

        Public Sub Close()
            pFila = pTabla.Rows.Count
        End Sub

        Public Property PageSize As Integer
            Get
                Return pPageSize
            End Get
            Set(ByVal value As Integer)
                If value > 0 Then pPageSize = value
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return CInt(Math.Ceiling(Count / pPageSize))
            End Get
        End Property

        ''' <summary>
        ''' The page of the current row (0 past the last row); setting it moves to that page's first
        ''' row.
        ''' </summary>
        Public Property AbsolutePage As Integer
            Get
                If EOF Then Return 0
                Return pFila \ pPageSize + 1
            End Get
            Set(ByVal value As Integer)
                pFila = Math.Max(0, (value - 1) * pPageSize)
            End Set
        End Property

        ''' <summary>
        ''' The value of a column of the current row, by name or index (DBNull for NULL).
        ''' </summary>
        Public Function Campo(ByVal aColumna As Object) As Object
            Return If(TypeOf aColumna Is String, pTabla.Rows(pFila)(CStr(aColumna)), pTabla.Rows(pFila)(CInt(aColumna)))
        End Function

        Private Function ExisteColumna(ByVal aColumna As Object) As Boolean
            If TypeOf aColumna Is String Then Return pTabla.Columns.Contains(CStr(aColumna))
            Return CInt(aColumna) < pTabla.Columns.Count
        End Function

        ''' <summary>
        ''' The value of a column, or aPorDefecto when there is no such column or it is NULL.
        ''' </summary>
        Public Function CampoSiExiste(ByVal aColumna As Object, Optional ByVal aPorDefecto As Object = "") As Object
            If EOF OrElse Not ExisteColumna(aColumna) Then Return aPorDefecto
            Dim v As Object = Campo(aColumna)
            Return If(IsDBNull(v), aPorDefecto, v)
        End Function

        Public Function CampoNum(ByVal aColumna As Object, ByVal aPorDefecto As Object) As Object
            Dim v As Object = Campo(aColumna)
            Return If(IsNumeric(v), v, aPorDefecto)
        End Function

        ''' <summary>
        ''' The number of a column as it is (a decimal keeps its decimals), or aPorDefecto when
        ''' there is no such column or it is NULL or not a number.
        ''' </summary>
        Public Function CampoNumSiExiste(ByVal aColumna As String, Optional ByVal aPorDefecto As Integer = 0) As Object
            Dim v As Object = CampoSiExiste(aColumna, Nothing)
            Return If(v Is Nothing OrElse Not IsNumeric(v), aPorDefecto, v)
        End Function

        ''' <summary>
        ''' A column read as a boolean: aPorDefecto when the column is missing or NULL, aSiVacio
        ''' when it is empty.
        ''' </summary>
        Public Function CampoBoolSiExiste(ByVal aColumna As String, ByVal aPorDefecto As Boolean, ByVal aSiVacio As Boolean) As Boolean
            Dim v As Object = CampoSiExiste(aColumna, Nothing)
            If v Is Nothing Then Return aPorDefecto
            Dim s As String = v.ToString().Trim()
            If s = String.Empty Then Return aSiVacio
            If TypeOf v Is Boolean Then Return CBool(v)
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("S", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Whether any row holds aValor in column aColumna.
        ''' </summary>
        Public Function ExisteDato(ByVal aValor As String, ByVal aColumna As String) As Boolean
            If Not pTabla.Columns.Contains(aColumna) Then Return False
            For Each r As DataRow In pTabla.Rows
                If Not IsDBNull(r(aColumna)) AndAlso CStr(r(aColumna)) = aValor Then Return True
            Next
            Return False
        End Function

    End Class

End Namespace
