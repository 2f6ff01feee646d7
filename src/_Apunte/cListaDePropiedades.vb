Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The properties of one catalog component, by name (case does not matter). Used both for
    ''' the properties stored for a component (PropiedadesAvanzadas, read with the ItemValue*
    ''' functions and a default) and for every property a kind of component may have, with its
    ''' current value (Todas_Las_Propiedades_Posibles, which the designer shows and edits).
    ''' </summary>
    Public Class cListaDePropiedades

        Private ReadOnly pLista As New List(Of cPropiedad)
        Private ReadOnly pXNombre As New Dictionary(Of String, cPropiedad)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Sub Add(ByVal aPropiedad As cPropiedad)
            If aPropiedad Is Nothing Then Exit Sub
            If pXNombre.ContainsKey(aPropiedad.Nombre) Then
                pLista.Remove(pXNombre(aPropiedad.Nombre))
                pXNombre.Remove(aPropiedad.Nombre)
            End If
            pLista.Add(aPropiedad)
            pXNombre.Add(aPropiedad.Nombre, aPropiedad)
        End Sub

        ''' <summary>
        ''' Gives a stored property a new value (or removes it when the value is Nothing).
        ''' </summary>
        Public Sub EstablecerValor(ByVal aNombre As String, ByVal aValor As String)
            If pXNombre.ContainsKey(aNombre) Then
                pLista.Remove(pXNombre(aNombre))
                pXNombre.Remove(aNombre)
            End If
            If aValor IsNot Nothing Then Add(New cPropiedad(aNombre, aValor))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pLista.Count
            End Get
        End Property

        Public ReadOnly Property Propiedades As List(Of cPropiedad)
            Get
                Return pLista
            End Get
        End Property

        Public Function Contains(ByVal aNombre As String) As Boolean
            If aNombre Is Nothing Then Return False
            Return pXNombre.ContainsKey(aNombre)
        End Function

        Public Function Item(ByVal aNombre As String) As cPropiedad
            If aNombre Is Nothing OrElse Not pXNombre.ContainsKey(aNombre) Then Return Nothing
            Return pXNombre(aNombre)
        End Function

        ''' <summary>
        ''' The properties of one group, in their order.
        ''' </summary>
        Public Function Grupo(ByVal aGrupo As String) As List(Of cPropiedad)
            Dim Res As New List(Of cPropiedad)
            For Each P As cPropiedad In pLista
                If String.Equals(P.Grupo, aGrupo, StringComparison.OrdinalIgnoreCase) Then Res.Add(P)
            Next
            Return Res
        End Function

#Region "Lectura de valores"

        ''' <summary>
        ''' The text of a property, or Nothing when it is missing or empty.
        ''' </summary>
        Private Function Texto(ByVal aNombre As String) As String
            Dim P As cPropiedad = Item(aNombre)
            If P Is Nothing OrElse P.Valor Is Nothing Then Return Nothing
            Dim v As String = P.Valor.Trim
            If v = String.Empty Then Return Nothing
            Return v
        End Function

        Public Shared Function Texto2Bool(ByVal aTexto As String, ByVal aDefecto As Boolean) As Boolean
            If aTexto Is Nothing Then Return aDefecto
            Select Case aTexto.Trim.ToLowerInvariant
                Case "1", "-1", "true", "s", "si", "sí", "y", "yes", "on", "verdadero"
                    Return True
                Case "0", "false", "n", "no", "off", "falso"
                    Return False
                Case Else
                    Return aDefecto
            End Select
        End Function

        Public Shared Function Texto2Dbl(ByVal aTexto As String, ByVal aDefecto As Double) As Double
            If aTexto Is Nothing Then Return aDefecto
            Dim d As Double
            If Double.TryParse(aTexto.Trim.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return aDefecto
        End Function

        Public Function ItemValueSTR(ByVal aNombre As String, Optional ByVal aDefecto As String = "") As String
            Dim v As String = Texto(aNombre)
            If v Is Nothing Then Return aDefecto
            Return Item(aNombre).Valor
        End Function

        Public Function ItemValueBool(ByVal aNombre As String, Optional ByVal aDefecto As Boolean = False) As Boolean
            Return Texto2Bool(Texto(aNombre), aDefecto)
        End Function

        Public Function ItemValueInt(ByVal aNombre As String, Optional ByVal aDefecto As Integer = 0) As Integer
            Dim v As String = Texto(aNombre)
            If v Is Nothing Then Return aDefecto
            Dim d As Double = Texto2Dbl(v, Double.NaN)
            If Double.IsNaN(d) OrElse d > Integer.MaxValue OrElse d < Integer.MinValue Then Return aDefecto
            Return CInt(Math.Truncate(d))
        End Function

        Public Function ItemValueDbl(ByVal aNombre As String, Optional ByVal aDefecto As Double = 0) As Double
            Return Texto2Dbl(Texto(aNombre), aDefecto)
        End Function

        ''' <summary>
        ''' The property's text; when the component does not have it, the setting of the same name
        ''' (cComunArea configuration); otherwise aDefecto. A default written as a word ("¬…") is
        ''' given in the user's language.
        ''' </summary>
        Public Function ValorStrXClave(ByVal aNombre As String, ByVal aCom As cComunArea, Optional ByVal aDefecto As String = "") As String
            Dim v As String = Texto(aNombre)
            If v Is Nothing AndAlso aCom IsNot Nothing Then
                v = aCom.Get_ConfigValue2String(aNombre, String.Empty)
                If v IsNot Nothing AndAlso v.Trim = String.Empty Then v = Nothing
            End If
            If v IsNot Nothing Then
                If v.StartsWith("¬") AndAlso aCom IsNot Nothing Then Return aCom.GetWord(v)
                Return v
            End If
            If aDefecto IsNot Nothing AndAlso aDefecto.StartsWith("¬") AndAlso aCom IsNot Nothing Then Return aCom.GetWord(aDefecto)
            Return aDefecto
        End Function

        Public Function ValorIntXClave(ByVal aNombre As String, ByVal aCom As cComunArea, Optional ByVal aDefecto As Integer = 0) As Integer
            Dim v As String = ValorStrXClave(aNombre, aCom, Nothing)
            If v Is Nothing Then Return aDefecto
            Dim d As Double = Texto2Dbl(v, Double.NaN)
            If Double.IsNaN(d) OrElse d > Integer.MaxValue OrElse d < Integer.MinValue Then Return aDefecto
            Return CInt(Math.Truncate(d))
        End Function

        Public Function ValorBoolXClave(ByVal aNombre As String, ByVal aCom As cComunArea, Optional ByVal aDefecto As Boolean = False) As Boolean
            Return Texto2Bool(ValorStrXClave(aNombre, aCom, Nothing), aDefecto)
        End Function

        ''' <summary>
        ''' The property's text as ValorStrXClave gives it (aDefecto when nothing holds it), with
        ''' the variables it carries ([@PGS!campo], [@PGSCte!…]) filled from the agenda, the
        ''' additional values and the form given.
        ''' </summary>
        Public Function ValorXClave(ByVal aNombre As String, ByVal aCom As cComunArea, Optional ByVal aAgenda As cAgenda = Nothing, Optional ByVal aValoresAdicionales As Dictionary(Of String, String) = Nothing, Optional ByVal aFormulario As cCatalogFormulario = Nothing, Optional ByVal aDefecto As String = Nothing) As String
            Dim v As String = ValorStrXClave(aNombre, aCom, aDefecto)
            If String.IsNullOrEmpty(v) Then Return v
            Return cUtilSustituirVariables.Sustituir(aCom, v, aAgenda, aValoresAdicionales, aFormulario, cUtilSustituirVariables.eModoLiteral.Texto, True, True, 0)
        End Function

        ''' <summary>
        ''' A property that holds an SQL statement: its text, or empty.
        ''' </summary>
        Public Function SQLxClave(ByVal aNombre As String) As String
            Dim P As cPropiedad = Item(aNombre)
            If P Is Nothing OrElse P.Valor Is Nothing Then Return String.Empty
            Return P.Valor.Trim
        End Function

#End Region

#Region "Carga desde el catálogo"

        ''' <summary>
        ''' Groups the stored properties of a set of components, read from wf_catalogpropiedad with
        ''' the columns tipocomponente, idcomponente, nombre, valor: one list per
        ''' "tipocomponente|idcomponente".
        ''' </summary>
        Public Shared Function AgruparXComponente(ByVal aTabla As DataTable) As Dictionary(Of String, cListaDePropiedades)
            Dim Res As New Dictionary(Of String, cListaDePropiedades)(StringComparer.OrdinalIgnoreCase)
            If aTabla Is Nothing Then Return Res
            For Each R As DataRow In aTabla.Rows
                Dim Clave As String = CStr(R("tipocomponente")).Trim & "|" & R("idcomponente").ToString
                If Not Res.ContainsKey(Clave) Then Res.Add(Clave, New cListaDePropiedades)
                Res(Clave).Add(New cPropiedad(CStr(R("nombre")), If(IsDBNull(R("valor")), Nothing, CStr(R("valor")))))
            Next
            Return Res
        End Function

        ''' <summary>
        ''' Every property a kind of component may have (wf_catalogpropiedadposible), each with the
        ''' component's value: the catalog column when the property is one, else the stored
        ''' property, else the definition's default.
        ''' </summary>
        Public Shared Function CargarPosibles(ByVal aBD As _Comunes.cbasedatos, ByVal aTipoComponente As String, ByVal aAlmacenadas As cListaDePropiedades, ByVal aFila As DataRow) As cListaDePropiedades
            Dim Res As New cListaDePropiedades
            Dim T As DataTable = aBD.Tabla("SELECT nombre, titulo, grupo, descripcion, tipovalor, valorxdefecto, valoresparacombo, modificablexdisenio, refrescar, columna FROM wf_catalogpropiedadposible WHERE tipocomponente = @p0 ORDER BY orden, nombre", aTipoComponente)
            For Each R As DataRow In T.Rows
                Dim Nombre As String = CStr(R("nombre"))
                Dim Columna As String = If(IsDBNull(R("columna")), String.Empty, CStr(R("columna")).Trim)
                Dim Valor As String = If(IsDBNull(R("valorxdefecto")), Nothing, CStr(R("valorxdefecto")))
                If Columna <> String.Empty AndAlso aFila IsNot Nothing AndAlso aFila.Table.Columns.Contains(Columna) Then
                    Valor = Valor2Texto(aFila(Columna))
                ElseIf aAlmacenadas IsNot Nothing AndAlso aAlmacenadas.Contains(Nombre) Then
                    Valor = aAlmacenadas.Item(Nombre).Valor
                End If
                Dim TipoValor As cPropiedad.eTipoValor = CType(If(IsDBNull(R("tipovalor")), 0, CInt(R("tipovalor"))), cPropiedad.eTipoValor)
                Dim Modificable As Boolean = Not IsDBNull(R("modificablexdisenio")) AndAlso CBool(R("modificablexdisenio"))
                Dim Refrescar As Boolean = Not IsDBNull(R("refrescar")) AndAlso CBool(R("refrescar"))
                If TipoValor = cPropiedad.eTipoValor.ScriptSimple Then
                    ' A calculation or an SQL: the designer's code editor shows its help.
                    Res.Add(New cPropiedad_Calculo(Nombre, Texto0(R("titulo"), Nombre), Texto0(R("grupo"), String.Empty), Texto0(R("descripcion"), String.Empty),
                                                   Valor, Modificable, Refrescar, Columna))
                Else
                    Res.Add(New cPropiedad(Nombre, Texto0(R("titulo"), Nombre), Texto0(R("grupo"), String.Empty), Texto0(R("descripcion"), String.Empty),
                                           TipoValor, Valor, Texto0(R("valoresparacombo"), String.Empty), Modificable, Refrescar, Columna))
                End If
            Next
            ' Stored properties with no definition are kept as they are.
            If aAlmacenadas IsNot Nothing Then
                For Each P As cPropiedad In aAlmacenadas.Propiedades
                    If Not Res.Contains(P.Nombre) Then Res.Add(P)
                Next
            End If
            Return Res
        End Function

        Private Shared Function Texto0(ByVal aValor As Object, ByVal aDefecto As String) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return aDefecto
            Return CStr(aValor)
        End Function

        Public Shared Function Valor2Texto(ByVal aValor As Object) As String
            If aValor Is Nothing OrElse IsDBNull(aValor) Then Return Nothing
            If TypeOf aValor Is Boolean Then Return If(CBool(aValor), "1", "0")
            If TypeOf aValor Is Double OrElse TypeOf aValor Is Decimal OrElse TypeOf aValor Is Single Then Return Convert.ToString(aValor, Globalization.CultureInfo.InvariantCulture)
            Return aValor.ToString
        End Function

        ''' <summary>
        ''' Stores P.ValorModificado for one component: in its catalog row when the property is a
        ''' column (aTablaCatalogo, by id), else in wf_catalogpropiedad. The lists in memory take the
        ''' new value. Err gets the reason when it fails.
        ''' </summary>
        Public Shared Function GuardarPropiedad(ByVal aBD As _Comunes.cbasedatos, ByVal aTipoComponente As String, ByVal aIdComponente As String, ByVal aIdFormulario As String,
                                                ByVal aTablaCatalogo As String, ByVal P As cPropiedad, ByVal aAlmacenadas As cListaDePropiedades, ByRef Err As String) As Boolean
            Try
                If P Is Nothing Then Err = "?" : Return False
                If Not P.ValidarValorModificado(Err) Then Return False
                Dim Valor As String = P.ValorModificado
                If Valor IsNot Nothing AndAlso Valor.Trim = String.Empty Then Valor = Nothing
                If P.Columna <> String.Empty Then
                    If Not aBD.IsValidColumnName(P.Columna) OrElse Not aBD.IsValidTableName(aTablaCatalogo) Then Err = P.Columna : Return False
                    aBD.Ejecutar("UPDATE " & aTablaCatalogo & " SET " & P.Columna & " = @p0 WHERE id = @p1", Valor2Columna(aBD, aTablaCatalogo, P.Columna, Valor), CInt(aIdComponente))
                Else
                    aBD.Ejecutar("DELETE FROM wf_catalogpropiedad WHERE tipocomponente = @p0 AND idcomponente = @p1 AND nombre = @p2", aTipoComponente, CInt(aIdComponente), P.Nombre)
                    If Valor IsNot Nothing Then
                        aBD.Ejecutar("INSERT INTO wf_catalogpropiedad (tipocomponente, idcomponente, idformulario, nombre, valor) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                     aTipoComponente, CInt(aIdComponente), If(String.IsNullOrEmpty(aIdFormulario), CObj(DBNull.Value), CObj(CInt(aIdFormulario))), P.Nombre, Valor)
                    End If
                    If aAlmacenadas IsNot Nothing Then aAlmacenadas.EstablecerValor(P.Nombre, Valor)
                End If
                P.AceptarValorModificado()
                Return True
            Catch ex As Exception
                Err = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A text value converted to the type of a catalog column (boolean, integer, number or
        ''' text), so that it can go in as a parameter.
        ''' </summary>
        Private Shared Function Valor2Columna(ByVal aBD As _Comunes.cbasedatos, ByVal aTabla As String, ByVal aColumna As String, ByVal aValor As String) As Object
            If aValor Is Nothing Then Return DBNull.Value
            Dim Tipo As Object = aBD.Escalar("SELECT data_type FROM information_schema.columns WHERE table_name = lower(@p0) AND column_name = lower(@p1)", aTabla, aColumna)
            Select Case If(Tipo, String.Empty).ToString
                Case "boolean"
                    Return Texto2Bool(aValor, False)
                Case "integer", "smallint", "bigint"
                    Return CLng(Texto2Dbl(aValor, 0))
                Case "numeric", "double precision", "real"
                    Return CDec(Texto2Dbl(aValor, 0))
                Case Else
                    Return aValor
            End Select
        End Function

#End Region

    End Class

End Namespace
