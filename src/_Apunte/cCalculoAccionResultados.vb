Imports System.Data
Imports System.Text

Namespace _Apunte

    ''' <summary>
    ''' The result functions found in a text (the result of a calculation, or an action written
    ''' directly): every [@PGSFunc!Nombre(p1, p2, ...)] in it, in order, as a cAccionResultadoCalculo.
    ''' The rest of the text is ignored.
    ''' <para>Parameters are separated by commas and trimmed. A parameter between single or double
    ''' quotes keeps its commas, parentheses and spaces (the quotes are dropped; a quote is doubled
    ''' to write it inside). Parentheses inside a parameter must be balanced.</para>
    ''' <para>Example: "[@PGSFunc!OpenForm(clientes.ficha, 15, 1)][@PGSFunc!Info('Hecho, 1 registro')]"
    ''' gives OpenForm with {"clientes.ficha", "15", "1"}, then Info with {"Hecho, 1 registro"}.</para>
    ''' </summary>
    Public Class cCalculoAccionResultados
        Implements IEnumerable(Of cAccionResultadoCalculo)

        Public Const MARCA_FUNCION As String = "[@PGSFunc!"

        ''' <summary>
        ''' Per database (connection string): the function types that can't be answered with
        ''' browser script (TFR_ASINCRONA false), read once from a_TFR_TipoFuncionResultadoCalculo.
        ''' </summary>
        Private Shared ReadOnly pNoAsincronas As New Dictionary(Of String, HashSet(Of Integer))

        Private ReadOnly pBD As _Comunes.cbasedatos
        Private ReadOnly pTexto As String
        Private ReadOnly pAcciones As New List(Of cAccionResultadoCalculo)
        Private ReadOnly pNoReconocidas As New List(Of String)

        Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal aTexto As String)
            pBD = aBD
            pTexto = If(aTexto, String.Empty)
            Analizar()
        End Sub

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return pBD
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return pAcciones.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal aIndice As Integer) As cAccionResultadoCalculo
            Get
                Return pAcciones(aIndice)
            End Get
        End Property

        ''' <summary>
        ''' The names of the functions written in the text that name no action.
        ''' </summary>
        Public ReadOnly Property NoReconocidas As List(Of String)
            Get
                Return pNoReconocidas
            End Get
        End Property

        ''' <summary>
        ''' Whether some action is of one of these types.
        ''' </summary>
        Public Function Contiene(ByVal ParamArray aTipos() As cAccionResultadoCalculo.eTipoFuncion) As Boolean
            For Each a As cAccionResultadoCalculo In pAcciones
                If Array.IndexOf(aTipos, a.TiPoFuncion) >= 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Whether some action needs the form's postback to be carried out (it can't be answered
        ''' with browser script): the types marked so in a_TFR_TipoFuncionResultadoCalculo, and an
        ''' OpenForm whose fourth parameter asks for a modal window inside the form (1, 2, modal,
        ''' modal2).
        ''' </summary>
        Public Function ContieneFuncionesDeRefresco() As Boolean
            For Each a As cAccionResultadoCalculo In pAcciones
                If Not a.Asincrona Then Return True
                If a.TiPoFuncion = cAccionResultadoCalculo.eTipoFuncion.Accion_OpenForm AndAlso a.Parametros.Length >= 4 Then
                    Select Case a.Parametros(3).Trim.ToLower
                        Case "1", "2", "modal", "modal2"
                            Return True
                    End Select
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The text the actions were read from, so that a pending action (kept in session) is not
        ''' taken for an empty value.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return pTexto
        End Function

        Public Function GetEnumerator() As IEnumerator(Of cAccionResultadoCalculo) Implements IEnumerable(Of cAccionResultadoCalculo).GetEnumerator
            Return pAcciones.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pAcciones.GetEnumerator()
        End Function

        ''' <summary>
        ''' Reads every function of the text; a function with no closing ")]" ends the reading.
        ''' </summary>
        Private Sub Analizar()
            Dim pos As Integer = pTexto.IndexOf(MARCA_FUNCION, StringComparison.OrdinalIgnoreCase)
            While pos >= 0
                Dim inicioNombre As Integer = pos + MARCA_FUNCION.Length
                Dim parentesis As Integer = pTexto.IndexOf("("c, inicioNombre)
                Dim cierreSinParametros As Integer = pTexto.IndexOf("]"c, inicioNombre)
                Dim nombre As String
                Dim parametros As New List(Of String)
                Dim siguiente As Integer

                If parentesis < 0 OrElse (cierreSinParametros >= 0 AndAlso cierreSinParametros < parentesis) Then
                    ' [@PGSFunc!Nombre] without parentheses: a function with no parameters.
                    If cierreSinParametros < 0 Then Exit While
                    nombre = pTexto.Substring(inicioNombre, cierreSinParametros - inicioNombre).Trim
                    siguiente = cierreSinParametros + 1
                Else
                    nombre = pTexto.Substring(inicioNombre, parentesis - inicioNombre).Trim
                    Dim fin As Integer = LeerParametros(parentesis + 1, parametros)
                    If fin < 0 Then Exit While
                    siguiente = fin
                End If

                Dim tipo As cAccionResultadoCalculo.eTipoFuncion
                If Not IsNumeric(nombre) AndAlso [Enum].TryParse(nombre, True, tipo) Then
                    pAcciones.Add(New cAccionResultadoCalculo(pBD, tipo, nombre, parametros.ToArray, EsAsincrona(tipo)))
                Else
                    pNoReconocidas.Add(nombre)
                End If
                pos = pTexto.IndexOf(MARCA_FUNCION, siguiente, StringComparison.OrdinalIgnoreCase)
            End While
        End Sub

        ''' <summary>
        ''' Reads the parameters from aInicio (just after the opening parenthesis) up to the
        ''' closing ")" and its "]". Answers the position after the "]", or -1 when they are not
        ''' closed.
        ''' </summary>
        Private Function LeerParametros(ByVal aInicio As Integer, ByVal aParametros As List(Of String)) As Integer
            Dim actual As New StringBuilder
            Dim entreComillas As Boolean = False
            Dim huboComillas As Boolean = False
            Dim comilla As Char = "'"c
            Dim nivel As Integer = 0
            Dim i As Integer = aInicio
            While i < pTexto.Length
                Dim c As Char = pTexto(i)
                If entreComillas Then
                    If c = comilla Then
                        If i + 1 < pTexto.Length AndAlso pTexto(i + 1) = comilla Then
                            actual.Append(c)
                            i += 1
                        Else
                            entreComillas = False
                        End If
                    Else
                        actual.Append(c)
                    End If
                ElseIf (c = "'"c OrElse c = """"c) AndAlso actual.ToString.Trim = String.Empty AndAlso Not huboComillas Then
                    entreComillas = True
                    huboComillas = True
                    comilla = c
                    actual.Clear()
                ElseIf c = "("c Then
                    nivel += 1
                    actual.Append(c)
                ElseIf c = ")"c AndAlso nivel > 0 Then
                    nivel -= 1
                    actual.Append(c)
                ElseIf c = ","c OrElse c = ")"c Then
                    Dim valor As String = If(huboComillas, actual.ToString, actual.ToString.Trim)
                    If c = ")"c Then
                        ' "Nombre()" has no parameters; "Nombre(a, )" has an empty last one.
                        If aParametros.Count > 0 OrElse huboComillas OrElse valor <> String.Empty Then aParametros.Add(valor)
                        Dim j As Integer = i + 1
                        While j < pTexto.Length AndAlso Char.IsWhiteSpace(pTexto(j))
                            j += 1
                        End While
                        If j < pTexto.Length AndAlso pTexto(j) = "]"c Then Return j + 1
                        Return -1
                    End If
                    aParametros.Add(valor)
                    actual.Clear()
                    huboComillas = False
                ElseIf Not huboComillas Then
                    actual.Append(c)
                End If
                i += 1
            End While
            Return -1
        End Function

        ''' <summary>
        ''' Whether a function type can be answered with browser script. Types the table does not
        ''' list are.
        ''' </summary>
        Private Function EsAsincrona(ByVal aTipo As cAccionResultadoCalculo.eTipoFuncion) As Boolean
            If pBD Is Nothing Then Return True
            Dim clave As String = pBD.ConnectionString.ToString
            Dim noAsincronas As HashSet(Of Integer) = Nothing
            SyncLock pNoAsincronas
                pNoAsincronas.TryGetValue(clave, noAsincronas)
            End SyncLock
            If noAsincronas Is Nothing Then
                noAsincronas = New HashSet(Of Integer)
                Dim dt As DataTable = pBD.TablaConTipo("SELECT TFR_ID FROM a_TFR_TipoFuncionResultadoCalculo WHERE TFR_ASINCRONA = FALSE", _Comunes.CDebugItem.eTipoCodigo.Calculo, "cCalculoAccionResultados.EsAsincrona", -1, Nothing)
                For Each r As DataRow In dt.Rows
                    noAsincronas.Add(CInt(r(0)))
                Next
                SyncLock pNoAsincronas
                    pNoAsincronas(clave) = noAsincronas
                End SyncLock
            End If
            Return Not noAsincronas.Contains(CInt(aTipo))
        End Function

    End Class

End Namespace
