Namespace _Apunte

    ''' <summary>
    ''' One property of a catalog component (form, tab, block, field, design element or data
    ''' type): its definition, from wf_catalogpropiedadposible, and its value for the component.
    ''' A property is either a column of the component's own catalog row (Columna) or a row of
    ''' wf_catalogpropiedad.
    ''' </summary>
    Public Class cPropiedad

        ''' <summary>
        ''' The kind of value, which decides the editor the designer shows for it.
        ''' </summary>
        Public Enum eTipoValor
            STR = 0
            BOOL = 1
            INT = 2
            DEC = 3
            Combo = 4
            ComboEditable = 5
            FechaSinTime = 6
            FechaConTime = 7
            ScriptSimple = 8
        End Enum

        Private ReadOnly pNombre As String
        Private ReadOnly pTitulo As String
        Private ReadOnly pGrupo As String
        Private ReadOnly pDescripcion As String
        Private ReadOnly pTipoValor As eTipoValor
        Private pValor As String
        Private ReadOnly pValoresParaCombo As Dictionary(Of String, String)
        Private ReadOnly pModificableXDisenio As Boolean
        Private ReadOnly pRefrescar As Boolean
        Private ReadOnly pColumna As String
        Private pValorModificado As String = Nothing

        ''' <summary>
        ''' A stored property that has no definition: a text value, not editable by design.
        ''' </summary>
        Public Sub New(ByVal aNombre As String, ByVal aValor As String)
            Me.New(aNombre, aNombre, String.Empty, String.Empty, eTipoValor.STR, aValor, String.Empty, False, False, String.Empty)
        End Sub

        ''' <param name="aValoresParaCombo">The options of a combo, "clave=texto" separated by ";".</param>
        Public Sub New(ByVal aNombre As String, ByVal aTitulo As String, ByVal aGrupo As String, ByVal aDescripcion As String,
                       ByVal aTipoValor As eTipoValor, ByVal aValor As String, ByVal aValoresParaCombo As String,
                       ByVal aModificableXDisenio As Boolean, ByVal aRefrescar As Boolean, ByVal aColumna As String)
            pNombre = If(aNombre, String.Empty)
            pTitulo = If(aTitulo, pNombre)
            pGrupo = If(aGrupo, String.Empty)
            pDescripcion = If(aDescripcion, String.Empty)
            pTipoValor = aTipoValor
            pValor = aValor
            pModificableXDisenio = aModificableXDisenio
            pRefrescar = aRefrescar
            pColumna = If(aColumna, String.Empty)
            If Not String.IsNullOrEmpty(aValoresParaCombo) Then
                pValoresParaCombo = New Dictionary(Of String, String)
                For Each Par As String In aValoresParaCombo.Split(";"c)
                    If Par.Trim = String.Empty Then Continue For
                    Dim i As Integer = Par.IndexOf("="c)
                    Dim Clave As String = If(i < 0, Par, Par.Substring(0, i)).Trim
                    Dim Texto As String = If(i < 0, Par, Par.Substring(i + 1)).Trim
                    If Not pValoresParaCombo.ContainsKey(Clave) Then pValoresParaCombo.Add(Clave, Texto)
                Next
            End If
        End Sub

        Public ReadOnly Property Nombre As String
            Get
                Return pNombre
            End Get
        End Property

        Public ReadOnly Property Titulo As String
            Get
                Return pTitulo
            End Get
        End Property

        Public ReadOnly Property Grupo As String
            Get
                Return pGrupo
            End Get
        End Property

        Public ReadOnly Property Descripcion As String
            Get
                Return pDescripcion
            End Get
        End Property

        Public ReadOnly Property TipoValor As eTipoValor
            Get
                Return pTipoValor
            End Get
        End Property

        ''' <summary>
        ''' The current value, as text (Nothing when the component has none).
        ''' </summary>
        Public ReadOnly Property Valor As String
            Get
                Return pValor
            End Get
        End Property

        ''' <summary>
        ''' The options of a combo property (key to text), or Nothing.
        ''' </summary>
        Public ReadOnly Property ValoresParaCombo As Dictionary(Of String, String)
            Get
                Return pValoresParaCombo
            End Get
        End Property

        Public ReadOnly Property ModificableXDisenio As Boolean
            Get
                Return pModificableXDisenio
            End Get
        End Property

        ''' <summary>
        ''' Whether the designer must redraw the form after the property changes.
        ''' </summary>
        Public ReadOnly Property Refrescar As Boolean
            Get
                Return pRefrescar
            End Get
        End Property

        ''' <summary>
        ''' The column of the component's catalog row that holds the property, or empty when it is
        ''' kept in wf_catalogpropiedad.
        ''' </summary>
        Public ReadOnly Property Columna As String
            Get
                Return pColumna
            End Get
        End Property

        ''' <summary>
        ''' The new value the designer wants to give the property; Modifica_propiedad stores it.
        ''' </summary>
        Public Property ValorModificado As String
            Get
                Return pValorModificado
            End Get
            Set(ByVal value As String)
                pValorModificado = value
            End Set
        End Property

        ''' <summary>
        ''' Takes the modified value as the current one (after it has been stored).
        ''' </summary>
        Public Sub AceptarValorModificado()
            pValor = pValorModificado
        End Sub

        ''' <summary>
        ''' ValorModificado checked against the kind of value; Err gets the reason when it does not
        ''' fit.
        ''' </summary>
        Public Function ValidarValorModificado(ByRef Err As String) As Boolean
            Dim v As String = If(pValorModificado, String.Empty).Trim
            If v = String.Empty Then Return True
            Select Case pTipoValor
                Case eTipoValor.BOOL
                    If v <> "0" AndAlso v <> "1" Then Err = pNombre & ": 0/1" : Return False
                Case eTipoValor.INT
                    Dim i As Long
                    If Not Long.TryParse(v, i) Then Err = pNombre & ": INT" : Return False
                Case eTipoValor.DEC
                    Dim d As Double
                    If Not Double.TryParse(v.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Err = pNombre & ": DEC" : Return False
                Case eTipoValor.Combo
                    If pValoresParaCombo IsNot Nothing AndAlso Not pValoresParaCombo.ContainsKey(v) Then Err = pNombre & ": " & v : Return False
                Case eTipoValor.FechaSinTime, eTipoValor.FechaConTime
                    Dim f As Date
                    If Not Date.TryParse(v, f) Then Err = pNombre & ": " & v : Return False
            End Select
            Return True
        End Function

    End Class

End Namespace
