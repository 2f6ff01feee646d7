Imports System.Xml

Namespace _Comunes

    ''' <summary>
    ''' Lectura de atributos de un nodo XML con valor por defecto cuando el nodo o el atributo no
    ''' existen.
    ''' </summary>
    Public Class cUtilXML

        Public Shared Function strAttribute(ByVal Nodo As XmlNode, ByVal Nombre As String, Optional ByVal PorDefecto As String = "") As String
            If Nodo Is Nothing OrElse Nodo.Attributes Is Nothing Then Return PorDefecto
            Dim Atributo As XmlAttribute = Nodo.Attributes(Nombre)
            If Atributo Is Nothing Then Return PorDefecto
            Return Atributo.Value
        End Function

        ''' <summary>
        ''' El atributo como entero; si falta o no es un entero, PorDefecto. Los enumerados se pasan
        ''' y se reciben como su valor entero.
        ''' </summary>
        Public Shared Function IntAttribute(ByVal Nodo As XmlNode, ByVal Nombre As String, ByVal PorDefecto As Integer) As Integer
            Dim Valor As Integer
            If Integer.TryParse(strAttribute(Nodo, Nombre, String.Empty).Trim, Valor) Then Return Valor
            Return PorDefecto
        End Function

        ''' <summary>
        ''' El atributo como booleano con las reglas de cUtilCadena.Str2Bool ("1", "true"…).
        ''' </summary>
        Public Shared Function BoolAttribute(ByVal Nodo As XmlNode, ByVal Nombre As String, ByVal PorDefecto As Boolean) As Boolean
            Return cUtilCadena.Str2Bool(strAttribute(Nodo, Nombre, Nothing), PorDefecto)
        End Function

    End Class

End Namespace
