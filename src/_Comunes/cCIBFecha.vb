Imports System.Globalization

Namespace _Comunes

    ''' <summary>
    ''' Fecha (con hora opcional) que puede estar vacía. ToString() da "dd/MM/yyyy".
    ''' </summary>
    <Serializable()>
    Public Class cCIBFecha
        Inherits cCIBFechaBase

        ''' <summary>
        ''' Desde un Date, otra fecha de esta familia o un texto leído con Formato y Cultura (ver
        ''' cCIBFechaBase).
        ''' </summary>
        Public Sub New(ByVal Valor As Object, Optional ByVal Formato As String = Nothing, Optional ByVal Cultura As CultureInfo = Nothing)
            MyBase.New(Valor, Formato, Cultura)
        End Sub

        ''' <summary>
        ''' Desde sus partes; sin año, mes o día válidos queda vacía.
        ''' </summary>
        Public Sub New(ByVal Anio As String, ByVal Mes As String, ByVal Dia As String, ByVal Hora As Integer, ByVal Minuto As Integer, ByVal Segundo As Integer)
            MyBase.New(Anio, Mes, Dia, Hora, Minuto, Segundo)
        End Sub

        Protected Overrides ReadOnly Property FormatoPorDefecto As String
            Get
                Return "dd/MM/yyyy"
            End Get
        End Property

    End Class

End Namespace
