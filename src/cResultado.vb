' Result envelopes for web-service replies: a shared error message plus a typed payload in each
' subclass, turned into JSON. ToJson first runs TratamientoRespuesta, which logs the error and can
' blank it, and then serializes. Most types use JavaScriptSerializer, while the branching result
' uses Json.NET with lowercase property names.
Imports _Apunte
Imports _Comunes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports System.Xml


Public Class cResultado
    Public MensajeError As String = String.Empty
    Public ReadOnly Property EsError As Boolean
        Get
            ' Derived each time from MensajeError, so it appears in the JSON and turns false once
            ' the message is hidden.
            Return (Not _Comunes.cUtilCadena.IsNull(MensajeError))
        End Get
    End Property
    Public Overridable Function ToJson(ByVal aCom As _Apunte.cComunArea, Log As Boolean, Optional OcultarMensajeEror As Boolean = False) As String
        Dim Res As String
        Dim js1 As New JavaScriptSerializer()
        ' Runs before serializing, so a hidden message is already empty: MensajeError "x" with
        ' OcultarMensajeEror True serializes as "" with EsError false.
        TratamientoRespuesta(aCom, Log, OcultarMensajeEror)
        Res = js1.Serialize(Me)
        Return Res
    End Function
    Public Overridable Sub TratamientoRespuesta(ByVal aCom As _Apunte.cComunArea, Log As Boolean, OcultarMensajeEror As Boolean)
        ' Logs only when a common area is given, a message exists and logging is requested.
        If Not aCom Is Nothing And Not _Comunes.cUtilCadena.IsNull(MensajeError) And Log = True Then
            aCom.Log(MensajeError, "WSERROR", "", "")
        End If
        ' This changes the object itself, not only its JSON.
        If OcultarMensajeEror Then MensajeError = ""
    End Sub

End Class
Public Class cResutadoBool
    Inherits cResultado

    Public BoolValue As Boolean = False

End Class
Public Class cResutadoInt
    Inherits cResultado

    Public intValue As Int32 = 0

End Class
Public Class cResultadoString
    Inherits cResultado
    Public strValue As String = String.Empty

End Class
Public Class cResultadoBase64File
    Inherits cResultadoString
    Public Base64File As String = String.Empty
End Class
Public Class cResultadoStrArray
    Inherits cResultado
    Public strValueArr() As String

End Class
Public Class cResultadoXML2JSON
    Inherits cResultado
    Public XMLValue As XmlDocument
    ''' <summary>
    ''' The XML document is sent as a JSON string in strValue, which is empty when there is no
    ''' document.
    ''' </summary>
    Overrides Function ToJson(ByVal aCom As _Apunte.cComunArea, Log As Boolean, Optional OcultarMensajeEror As Boolean = False) As String
        Dim Res As String
        Dim aXML2STR As New cResultadoString()
        aXML2STR.MensajeError = MensajeError
        aXML2STR.strValue = ""
        If XMLValue IsNot Nothing Then
            aXML2STR.strValue = JsonConvert.SerializeXmlNode(XMLValue)
        End If

        Dim js1 As New JavaScriptSerializer()
        TratamientoRespuesta(aCom, Log, OcultarMensajeEror)
        Res = js1.Serialize(aXML2STR)
        Return Res
    End Function
End Class
Public Class cResultadoBifurcaciones
    Inherits cResultado

    Public ValueArr() As cXMLSer_CatalogProcesoRespuesta
    WriteOnly Property Value As Collection
        Set(value As Collection)
            ' An empty collection leaves ValueArr as it was.
            If value.Count < 1 Then
                Return
            End If
            ' The array is sized to the collection and filled in iteration order, with each entry
            ' wrapped for serialization.
            ReDim ValueArr(value.Count - 1)
            Dim i As Integer = 0
            For Each x As cCatalogProcesoRespuesta In value
                ValueArr(i) = New cXMLSer_CatalogProcesoRespuesta(x)
                i += 1
            Next
        End Set
    End Property

    Public Overrides Function ToJson(aCom As cComunArea, Log As Boolean, Optional OcultarMensajeEror As Boolean = False) As String
        Dim Res As String
        Dim js1 As New JavaScriptSerializer()
        TratamientoRespuesta(aCom, Log, OcultarMensajeEror)

        Dim setting As New JsonSerializerSettings()
        setting.ContractResolver = New LowercaseContractResolver()
        ' Indented Json.NET output with lowercase names, so MensajeError is written as
        ' "mensajeerror".
        Res = JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented, setting)
        Return Res

    End Function
End Class


Public Class cResultadoAvanzarProceso
    Inherits cResultado
    Public IdFaseActual As String = String.Empty
    Public NbFaseActual As String = String.Empty
End Class

#Region "Utils"
Public Class LowercaseContractResolver
    Inherits Newtonsoft.Json.Serialization.DefaultContractResolver

    Protected Overrides Function ResolvePropertyName(ByVal propertyName As String) As String
        ' Applies to every property name the resolver handles, so "ValueArr" becomes "valuearr".
        Return propertyName.ToLower()
    End Function
End Class
#End Region
