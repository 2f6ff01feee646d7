Imports System.Globalization

Namespace _Comunes

    ''' <summary>
    ''' Fecha que puede estar vacía (IsNothing), con sus partes y formatos. Base de cCIBFecha,
    ''' cCIBHora, cCIBFechaHora, cCIBFechaHoraSegundos y cALVAVEXFecha, que solo cambian el formato
    ''' por defecto de ToString().
    ''' </summary>
    <Serializable()>
    Public MustInherit Class cCIBFechaBase

        ''' <summary>
        ''' Formatos que se prueban, en este orden, tras el que pasa quien llama. Las cadenas solo de
        ''' dígitos son el formato interno: yyyyMMdd, yyyyMMddHHmm, yyyyMMddHHmmss y HHmm (hora).
        ''' </summary>
        Private Shared ReadOnly FormatosAdmitidos() As String = {
            "yyyyMMddHHmmss", "yyyyMMddHHmm", "yyyyMMdd", "HHmm",
            "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy H:mm", "dd/MM/yyyy",
            "d/M/yyyy HH:mm:ss", "d/M/yyyy H:mm", "d/M/yyyy",
            "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
            "HH:mm:ss", "HH:mm", "H:mm"}

        Protected pFecha As Date
        Protected pEsNada As Boolean = True

        ''' <summary>
        ''' Valor vacío, una fecha (Date o cualquier cCIBFechaBase) o un texto. El texto se lee
        ''' primero con Formato (en Cultura, o invariante), luego con los formatos admitidos y por
        ''' último como fecha de Cultura o de la cultura actual. Nothing, DBNull, el texto vacío o
        ''' lo que no se puede leer dan una fecha vacía. Una hora sola (p. ej. "1030") queda en el
        ''' día 1/1/0001.
        ''' </summary>
        Protected Sub New(ByVal Valor As Object, Optional ByVal Formato As String = Nothing, Optional ByVal Cultura As CultureInfo = Nothing)
            If Valor Is Nothing OrElse Valor Is DBNull.Value Then Return
            If TypeOf Valor Is cCIBFechaBase Then
                Dim Otra As cCIBFechaBase = DirectCast(Valor, cCIBFechaBase)
                pEsNada = Otra.pEsNada
                pFecha = Otra.pFecha
                Return
            End If
            If TypeOf Valor Is Date Then
                Asignar(CDate(Valor))
                Return
            End If
            Dim Texto As String = Valor.ToString.Trim
            If Texto = String.Empty Then Return
            Dim Leida As Date
            Dim Numero As Integer
            ' Una hora numérica de tres cifras (930) es 09:30.
            If Texto.Length = 3 AndAlso Integer.TryParse(Texto, NumberStyles.None, CultureInfo.InvariantCulture, Numero) Then Texto = "0" & Texto
            Dim Estilo As DateTimeStyles = DateTimeStyles.NoCurrentDateDefault Or DateTimeStyles.AllowWhiteSpaces
            If Not String.IsNullOrEmpty(Formato) AndAlso
               Date.TryParseExact(Texto, Formato, If(Cultura, CultureInfo.InvariantCulture), Estilo, Leida) Then
                Asignar(Leida)
            ElseIf Date.TryParseExact(Texto, FormatosAdmitidos, CultureInfo.InvariantCulture, Estilo, Leida) Then
                Asignar(Leida)
            ElseIf Date.TryParse(Texto, If(Cultura, CultureInfo.CurrentCulture), Estilo, Leida) Then
                Asignar(Leida)
            End If
        End Sub

        ''' <summary>
        ''' Fecha a partir de sus partes. Si año, mes o día están vacíos o no forman una fecha
        ''' válida, queda vacía.
        ''' </summary>
        Protected Sub New(ByVal Anio As String, ByVal Mes As String, ByVal Dia As String, ByVal Hora As Integer, ByVal Minuto As Integer, ByVal Segundo As Integer)
            Dim a, m, d As Integer
            If Not Integer.TryParse(Anio, a) OrElse Not Integer.TryParse(Mes, m) OrElse Not Integer.TryParse(Dia, d) Then Return
            If a < 1 OrElse a > 9999 OrElse m < 1 OrElse m > 12 OrElse d < 1 OrElse d > Date.DaysInMonth(a, m) Then Return
            If Hora < 0 OrElse Hora > 23 OrElse Minuto < 0 OrElse Minuto > 59 OrElse Segundo < 0 OrElse Segundo > 59 Then Return
            Asignar(New Date(a, m, d, Hora, Minuto, Segundo))
        End Sub

        Private Sub Asignar(ByVal Valor As Date)
            pFecha = Valor
            pEsNada = False
        End Sub

        ''' <summary>
        ''' Formato de ToString() sin argumentos.
        ''' </summary>
        Protected MustOverride ReadOnly Property FormatoPorDefecto As String

        Public Shared Function IsNothingOrNull(ByVal Fecha As cCIBFechaBase) As Boolean
            Return Fecha Is Nothing OrElse Fecha.IsNothing
        End Function

        Public ReadOnly Property IsNothing As Boolean
            Get
                Return pEsNada
            End Get
        End Property

        ''' <summary>
        ''' La fecha; vacía, Date.MinValue.
        ''' </summary>
        Public ReadOnly Property Fecha As Date
            Get
                If pEsNada Then Return Date.MinValue
                Return pFecha
            End Get
        End Property

        ''' <summary>
        ''' Partes de la fecha como texto con ceros ("2024", "03", "05"); vacía, cadena vacía.
        ''' </summary>
        Public ReadOnly Property Anio As String
            Get
                Return ToString("yyyy")
            End Get
        End Property

        Public ReadOnly Property Mes As String
            Get
                Return ToString("MM")
            End Get
        End Property

        Public ReadOnly Property Dia As String
            Get
                Return ToString("dd")
            End Get
        End Property

        ''' <summary>
        ''' Hora, minuto y segundo; vacía, 0. Asignar hora o minuto cambia solo esa parte, y en una
        ''' fecha vacía no hace nada.
        ''' </summary>
        Public Property Hora As Integer
            Get
                Return IIf(pEsNada, 0, pFecha.Hour)
            End Get
            Set(ByVal value As Integer)
                If pEsNada Then Return
                pFecha = pFecha.Date.AddHours(value).AddMinutes(pFecha.Minute).AddSeconds(pFecha.Second)
            End Set
        End Property

        Public Property Minuto As Integer
            Get
                Return IIf(pEsNada, 0, pFecha.Minute)
            End Get
            Set(ByVal value As Integer)
                If pEsNada Then Return
                pFecha = pFecha.Date.AddHours(pFecha.Hour).AddMinutes(value).AddSeconds(pFecha.Second)
            End Set
        End Property

        Public ReadOnly Property Segundo As Integer
            Get
                Return IIf(pEsNada, 0, pFecha.Second)
            End Get
        End Property

        ''' <summary>
        ''' La fecha con Formato de .NET ("dd/MM/yyyy HH:mm") en la cultura actual; vacía, cadena
        ''' vacía. Sin formato, el de la clase.
        ''' </summary>
        Public Overloads Function ToString(ByVal Formato As String) As String
            If pEsNada Then Return String.Empty
            If String.IsNullOrEmpty(Formato) Then Formato = FormatoPorDefecto
            Return pFecha.ToString(Formato)
        End Function

        Public Overrides Function ToString() As String
            Return ToString(FormatoPorDefecto)
        End Function

    End Class

End Namespace
