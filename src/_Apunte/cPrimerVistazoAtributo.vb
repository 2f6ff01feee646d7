Imports System.Data
Imports System.Globalization

Namespace _Apunte

    ''' <summary>
    ''' An attribute of the first glance (TIPO 'A'): a search over the activities, as the parts of
    ''' its SQL (SqL4Select with its FROM, the condition SqlCond that follows it, the order SqlOrden),
    ''' the form whose fields give its columns (CatalogFormularioDesigner) and the number of
    ''' activities it finds (Numero). The texts may hold the variables of
    ''' cUtilSustituirVariables ([@PGSCte!IDCONTRATO], ...); they are kept as written and put in
    ''' place when run.
    ''' With SqlGroup (columns separated by ";", "NBCLIENTE;NBPROYECTO") the attribute splits its
    ''' activities by the values of the first column: CargarAgrupacionesSegunNodo makes one
    ''' attribute per value (Inferiores), whose condition adds that value and whose own SqlGroup is
    ''' the rest of the columns, loaded at once down to the last column; the values go as parameters
    ''' of the query (SqlValores). SqlFromGroup is the FROM of that grouping query (by default the
    ''' FROM of SqL4Select).
    ''' </summary>
    Public Class cPrimerVistazoAtributo
        Inherits cPrimerVistazoItem

        Public Const SEPARADOR_AGRUPACIONES As Char = ";"c

        Private pSqlSelect As String = String.Empty
        Private pSqlCond As String = String.Empty
        Private pSqlValores As Object() = {}
        Private pSqlOrden As String = String.Empty
        Private pSqlGroup As String = String.Empty
        Private pSqlFromGroup As String = String.Empty
        Private pFormulario As String = String.Empty
        Private pActualizarNumero As Boolean = True
        Private pNumero As String = String.Empty

        ''' <summary>
        ''' The attribute of a row of PRIMERVISTAZO_ITEM. An empty SQLSELECT is the short view of
        ''' the activities (XXXXPrimerVistazoArbolNodeTag.SQL_CON_CAMPOS), an empty SQLORDEN its
        ''' order by date and time.
        ''' </summary>
        Public Sub New(ByVal aCom As cComunArea, ByVal aFila As DataRow)
            MyBase.New(aCom, aFila, PREFIJO_ATRIBUTO)
            pSqlSelect = Convert.ToString(aFila("SQLSELECT")).Trim()
            If pSqlSelect = String.Empty Then pSqlSelect = Global.XXXXPrimerVistazoArbolNodeTag.SQL_CON_CAMPOS
            pSqlCond = Convert.ToString(aFila("SQLCOND")).Trim()
            pSqlOrden = Convert.ToString(aFila("SQLORDEN")).Trim()
            If pSqlOrden = String.Empty Then pSqlOrden = Global.XXXXPrimerVistazoArbolNodeTag.SQL_ORDER
            pSqlGroup = Convert.ToString(aFila("SQLGROUP")).Trim()
            pSqlFromGroup = Convert.ToString(aFila("SQLFROMGROUP")).Trim()
            pFormulario = Convert.ToString(aFila("FORMULARIO")).Trim()
            If Not IsDBNull(aFila("ACTUALIZARNUMERO")) Then pActualizarNumero = CBool(aFila("ACTUALIZARNUMERO"))
        End Sub

        ''' <summary>
        ''' A grouping of aPadre: its activities whose column aColumna has the value aValor
        ''' (Nothing: no value).
        ''' </summary>
        Private Sub New(ByVal aPadre As cPrimerVistazoAtributo, ByVal aNumeroAgrupacion As Integer, ByVal aColumna As String, ByVal aValor As Object, ByVal aResto As String)
            MyBase.New(aPadre.MiCom)
            pId = aPadre.Id
            pIdRepositorio = aPadre.IdRepositorio
            pKey = aPadre.Key & "_" & aNumeroAgrupacion.ToString(CultureInfo.InvariantCulture)
            pIdIcono = aPadre.IdIcono
            If aValor Is Nothing Then
                pNombre = "¬(Sin valor)"
            Else
                pNombre = Convert.ToString(aValor, MiCom.Cultura)
            End If
            pSqlSelect = aPadre.SqL4Select
            pSqlValores = aPadre.SqlValores
            If aValor Is Nothing Then
                pSqlCond = AniadirCondicion(aPadre.SqlCond, aColumna & " IS NULL")
            Else
                pSqlCond = AniadirCondicion(aPadre.SqlCond, aColumna & " = @p" & pSqlValores.Length.ToString(CultureInfo.InvariantCulture))
                ' A text goes untyped, as a literal did: the column's type compares it ('ab   ' equals a char(5) 'ab').
                pSqlValores = pSqlValores.Concat({If(TypeOf aValor Is String, New Npgsql.NpgsqlParameter With {.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown, .Value = aValor}, aValor)}).ToArray()
            End If
            pSqlOrden = aPadre.SqlOrden
            pSqlGroup = aResto
            pSqlFromGroup = aPadre.SqlFromGroup
            pFormulario = aPadre.CatalogFormularioDesigner
            pActualizarNumero = aPadre.ActualizarNumero
        End Sub

        Public ReadOnly Property SqL4Select As String
            Get
                Return pSqlSelect
            End Get
        End Property

        ''' <summary>
        ''' What follows the FROM of SqL4Select: "WHERE ..." (or nothing).
        ''' </summary>
        Public ReadOnly Property SqlCond As String
            Get
                Return pSqlCond
            End Get
        End Property

        ''' <summary>
        ''' The values of the parameters that SqlCond names (@p0, @p1, ...): the values of its
        ''' groupings, from the first column down (a text as an untyped parameter).
        ''' </summary>
        Public ReadOnly Property SqlValores As Object()
            Get
                Return pSqlValores
            End Get
        End Property

        Public ReadOnly Property SqlOrden As String
            Get
                Return pSqlOrden
            End Get
        End Property

        Public ReadOnly Property SqlGroup As String
            Get
                Return pSqlGroup
            End Get
        End Property

        ''' <summary>
        ''' The FROM of the grouping query: SQLFROMGROUP, or else the FROM of SqL4Select.
        ''' </summary>
        Public ReadOnly Property SqlFromGroup As String
            Get
                If pSqlFromGroup <> String.Empty Then Return pSqlFromGroup
                Dim i As Integer = pSqlSelect.ToUpperInvariant().IndexOf(" FROM ", StringComparison.Ordinal)
                If i < 0 Then Return String.Empty
                Return pSqlSelect.Substring(i).Trim()
            End Get
        End Property

        ''' <summary>
        ''' The form (by name) whose fields describe the columns of the list; "" for the
        ''' predefined columns only.
        ''' </summary>
        Public ReadOnly Property CatalogFormularioDesigner As String
            Get
                Return pFormulario
            End Get
        End Property

        ''' <summary>
        ''' Whether the tree shows the number of activities of the attribute.
        ''' </summary>
        Public ReadOnly Property ActualizarNumero As Boolean
            Get
                Return pActualizarNumero
            End Get
        End Property

        ''' <summary>
        ''' The number of activities found the last time they were counted ("" before).
        ''' </summary>
        Public ReadOnly Property Numero As String
            Get
                Return pNumero
            End Get
        End Property

        ''' <summary>
        ''' Counts the activities of the attribute now (and keeps the number in Numero). An error of
        ''' the query is thrown.
        ''' </summary>
        Public ReadOnly Property NumeroElementosNodo As Integer
            Get
                Dim SQL As String = "SELECT COUNT(*) FROM (" & Sustituir(pSqlSelect) & " " & Sustituir(pSqlCond) & ") PV"
                Dim N As Integer = CInt(MiCom.BaseDatos.Escalar(SQL, pSqlValores))
                pNumero = N.ToString(CultureInfo.InvariantCulture)
                Return N
            End Get
        End Property

        ''' <summary>
        ''' Reads the groupings of the attribute again: one attribute per value of the first column
        ''' of SqlGroup among its activities (in the order of the values), each with its groupings
        ''' by the next column, down to the last. Without SqlGroup there are none.
        ''' </summary>
        Public Sub CargarAgrupacionesSegunNodo()
            QuitarInferiores()
            If pSqlGroup = String.Empty Then Exit Sub

            Dim Columnas() As String = pSqlGroup.Split(SEPARADOR_AGRUPACIONES)
            Dim Columna As String = Columnas(0).Trim()
            Dim Resto As String = String.Join(SEPARADOR_AGRUPACIONES, Columnas, 1, Columnas.Length - 1).Trim()
            If Columna = String.Empty Then Exit Sub

            Dim SQL As String = "SELECT " & Columna & " AS VALOR, COUNT(*) AS NUMERO " & Sustituir(SqlFromGroup) & " " & Sustituir(pSqlCond) _
                                & " GROUP BY " & Columna & " ORDER BY 1"
            Dim Dt As DataTable = MiCom.BaseDatos.Tabla(SQL, pSqlValores)
            Dim n As Integer = 0
            For Each R As DataRow In Dt.Rows
                n += 1
                Dim Valor As Object = If(IsDBNull(R("VALOR")), Nothing, R("VALOR"))
                Dim Agrupacion As New cPrimerVistazoAtributo(Me, n, Columna, Valor, Resto)
                Agrupacion.pNumero = Convert.ToString(R("NUMERO"), CultureInfo.InvariantCulture)
                AniadirInferior(Agrupacion)
                If Resto <> String.Empty Then Agrupacion.CargarAgrupacionesSegunNodo()
            Next
        End Sub

        ''' <summary>
        ''' The repository whose first glance has the attribute aIdAtributo; "" when there is none.
        ''' </summary>
        Public Shared Function RepositorioXPrimervistazoAtributo(ByVal aBD As _Comunes.cbasedatos, ByVal aIdAtributo As Object) As String
            Dim Id As Integer
            If aIdAtributo Is Nothing OrElse Not Integer.TryParse(aIdAtributo.ToString().Trim(), Id) Then Return String.Empty
            Dim R As Object = aBD.Escalar("SELECT IDREPOSITORIO FROM PRIMERVISTAZO_ITEM WHERE ID = @p0 AND TIPO = 'A'", Id)
            If R Is Nothing Then Return String.Empty
            Return R.ToString()
        End Function

        Private Function Sustituir(ByVal aTexto As String) As String
            Return cUtilSustituirVariables.SustituirVariables(MiCom, aTexto)
        End Function

        ''' <summary>
        ''' aCondicion ("WHERE ..." or nothing) and also aAdicional.
        ''' </summary>
        Private Shared Function AniadirCondicion(ByVal aCondicion As String, ByVal aAdicional As String) As String
            Dim Cond As String = If(aCondicion, String.Empty).Trim()
            If Cond = String.Empty Then Return "WHERE (" & aAdicional & ")"
            If Cond.StartsWith("WHERE", StringComparison.OrdinalIgnoreCase) Then
                Return "WHERE (" & Cond.Substring(5).Trim() & ") AND (" & aAdicional & ")"
            End If
            Return Cond & " AND (" & aAdicional & ")"
        End Function

    End Class

End Namespace
