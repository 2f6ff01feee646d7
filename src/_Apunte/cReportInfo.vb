Imports System.Globalization

Namespace _Apunte

    ''' <summary>
    ''' A report to show or export: its title, its path on the report server (RutaInforme), the
    ''' values of its parameters and its attributes (how it is shown: "format" to export it to a
    ''' file in that format, "showtoolbar", "scroll", "dashboard", ...), and where it is made
    ''' (Configuracion). Parameters and attributes are given as text, "name=value" entries separated
    ''' by ";" (SetParametros, SetAtributos); attribute names are kept in lower case. Identif names
    ''' the report in the session ("WFReportInfo" plus Identif) while a page shows it.
    ''' </summary>
    Public Class cReportInfo
        Inherits cClaseBaseConCCom

        Public Const SEPARADOR_ENTRADAS As String = ";"
        Public Const SEPARADOR_VALOR As String = "="
        Public Const ATRIBUTO_FORMATO As String = "format"

        ''' <summary>
        ''' A parameter or attribute: its name and its value. It reads as its value wherever text
        ''' is expected.
        ''' </summary>
        Public Class ListItem
            Implements IConvertible

            Private ReadOnly pNombre As String
            Private ReadOnly pValor As String

            Public Sub New(ByVal aNombre As String, ByVal aValor As String)
                pNombre = If(aNombre, String.Empty)
                pValor = If(aValor, String.Empty)
            End Sub

            Public ReadOnly Property Nombre As String
                Get
                    Return pNombre
                End Get
            End Property

            Public ReadOnly Property Valor As String
                Get
                    Return pValor
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return pValor
            End Function

            Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
                Return TypeCode.String
            End Function

            Public Function ToString1(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
                Return pValor
            End Function

            Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
                Return _Comunes.cUtilCadena.Str2Bool(pValor, False)
            End Function

            Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
                Return Convert.ToByte(pValor, provider)
            End Function

            Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
                Return Convert.ToChar(pValor, provider)
            End Function

            Public Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
                Return Convert.ToDateTime(pValor, provider)
            End Function

            Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
                Return Convert.ToDecimal(pValor, provider)
            End Function

            Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
                Return Convert.ToDouble(pValor, provider)
            End Function

            Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
                Return Convert.ToInt16(pValor, provider)
            End Function

            Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
                Return Convert.ToInt32(pValor, provider)
            End Function

            Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
                Return Convert.ToInt64(pValor, provider)
            End Function

            Public Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
                Return Convert.ToSByte(pValor, provider)
            End Function

            Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
                Return Convert.ToSingle(pValor, provider)
            End Function

            Public Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
                Return Convert.ChangeType(pValor, conversionType, provider)
            End Function

            Public Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
                Return Convert.ToUInt16(pValor, provider)
            End Function

            Public Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
                Return Convert.ToUInt32(pValor, provider)
            End Function

            Public Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
                Return Convert.ToUInt64(pValor, provider)
            End Function
        End Class

        ''' <summary>
        ''' The attributes by name (any case), each a ListItem. Add takes the value first and the
        ''' name second, as a Collection does (Add("PDF", "format") sets the format), and replaces
        ''' an attribute of the same name.
        ''' </summary>
        Public Class cListaAtributos
            Inherits Hashtable

            Public Sub New()
                MyBase.New(StringComparer.OrdinalIgnoreCase)
            End Sub

            Public Overrides Sub Add(ByVal aValor As Object, ByVal aNombre As Object)
                Dim Nombre As String = Convert.ToString(aNombre, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                MyBase.Item(Nombre) = New ListItem(Nombre, Convert.ToString(aValor, CultureInfo.InvariantCulture))
            End Sub
        End Class

        Private ReadOnly pIdentif As String = Guid.NewGuid().ToString("N")
        Private pTitulo As String = String.Empty
        Private pRutaInforme As String = String.Empty
        Private pTextoParametros As String = String.Empty
        Private pTextoAtributos As String = String.Empty
        Private pParametros As New List(Of ListItem)
        Private ReadOnly pAtributos As New cListaAtributos
        Private pConfiguracion As cConfigReporting_JasperReports

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The name of this report in the session and in the pages' addresses (?identif=).
        ''' </summary>
        Public ReadOnly Property Identif As String
            Get
                Return pIdentif
            End Get
        End Property

        Public Property Titulo As String
            Get
                Return pTitulo
            End Get
            Set(ByVal value As String)
                pTitulo = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The path of the report on the report server ("/Ventas/Resumen").
        ''' </summary>
        Public Property RutaInforme As String
            Get
                Return pRutaInforme
            End Get
            Set(ByVal value As String)
                pRutaInforme = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The parameters as text ("cliente=3;anio=2024"); setting it replaces them.
        ''' </summary>
        Public Property SetParametros As String
            Get
                Return pTextoParametros
            End Get
            Set(ByVal value As String)
                pTextoParametros = If(value, String.Empty)
                pParametros = New List(Of ListItem)
                For Each Entrada As DictionaryEntry In Entradas(pTextoParametros)
                    pParametros.Add(New ListItem(CStr(Entrada.Key), CStr(Entrada.Value)))
                Next
            End Set
        End Property

        ''' <summary>
        ''' The attributes as text ("format=PDF;showtoolbar=0"); setting it replaces them.
        ''' </summary>
        Public Property SetAtributos As String
            Get
                Return pTextoAtributos
            End Get
            Set(ByVal value As String)
                pTextoAtributos = If(value, String.Empty)
                pAtributos.Clear()
                For Each Entrada As DictionaryEntry In Entradas(pTextoAtributos)
                    pAtributos.Add(Entrada.Value, Entrada.Key)
                Next
            End Set
        End Property

        Private Shared Function Entradas(ByVal aTexto As String) As Collections.SortedList
            Return _Comunes.cUtilCadena.DobleSplit(aTexto, SEPARADOR_ENTRADAS, SEPARADOR_VALOR)
        End Function

        ''' <summary>
        ''' The attributes by name (lower case), each value a ListItem.
        ''' </summary>
        Public ReadOnly Property strAtributos As Hashtable
            Get
                Return pAtributos
            End Get
        End Property

        ''' <summary>
        ''' The parameters by name, each value its text.
        ''' </summary>
        Public ReadOnly Property strParameters As Hashtable
            Get
                Dim H As New Hashtable(StringComparer.OrdinalIgnoreCase)
                For Each P As ListItem In pParametros
                    H(P.Nombre) = P.Valor
                Next
                Return H
            End Get
        End Property

        ''' <summary>
        ''' The parameters in the order given, each a ListItem, keyed by name.
        ''' </summary>
        Public ReadOnly Property ListaParametros2Collection As Collection
            Get
                Dim C As New Collection
                For Each P As ListItem In pParametros
                    If Not C.Contains(P.Nombre) Then C.Add(P, P.Nombre)
                Next
                Return C
            End Get
        End Property

        ''' <summary>
        ''' The attributes' values keyed by name.
        ''' </summary>
        Public ReadOnly Property ListaAtributos2Collection As Collection
            Get
                Dim C As New Collection
                For Each Entrada As DictionaryEntry In pAtributos
                    C.Add(Convert.ToString(Entrada.Value, CultureInfo.InvariantCulture), CStr(Entrada.Key))
                Next
                Return C
            End Get
        End Property

        ''' <summary>
        ''' Whether the report goes to a file (the attribute "format" names its format) rather than
        ''' to the screen.
        ''' </summary>
        Public ReadOnly Property ExportarAFichero As Boolean
            Get
                If Not pAtributos.ContainsKey(ATRIBUTO_FORMATO) Then Return False
                Return Convert.ToString(pAtributos(ATRIBUTO_FORMATO), CultureInfo.InvariantCulture).Trim() <> String.Empty
            End Get
        End Property

        Public ReadOnly Property Configuracion As cConfigReporting_JasperReports
            Get
                If pConfiguracion Is Nothing Then pConfiguracion = New cConfigReporting_JasperReports(MiCom)
                Return pConfiguracion
            End Get
        End Property

        ''' <summary>
        ''' Whether the report server is asked with the configured user and password (both set);
        ''' otherwise ReportViewer goes without them and Jasper with a token.
        ''' </summary>
        Public ReadOnly Property UsarCredenciales As Boolean
            Get
                Return Configuracion.Usuario <> String.Empty AndAlso Configuracion.Password <> String.Empty
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "[" & pIdentif & "] " & pRutaInforme
        End Function

    End Class

End Namespace
