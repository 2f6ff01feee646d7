Imports System.Web

Namespace _Apunte

    ''' <summary>
    ''' Addresses of the application's icons. Icons live in one folder of the web application
    ''' (CONFIG_RUTA_ICONOS, "Iconos/" by default). An icon id is a file name without its extension
    ''' (".png" is added) unless it already carries one, or a full address.
    ''' </summary>
    Public Class cAppIco

        Public Const RUTA_ICONOS_X_DEFECTO As String = "Iconos/"
        Public Const EXTENSION_X_DEFECTO As String = ".png"

        Private Shared Function RutaIconos(ByVal aCom As cComunArea) As String
            Dim Ruta As String = RUTA_ICONOS_X_DEFECTO
            If aCom IsNot Nothing Then Ruta = aCom.Get_ConfigValue2String("CONFIG_RUTA_ICONOS", RUTA_ICONOS_X_DEFECTO)
            If String.IsNullOrEmpty(Ruta) Then Ruta = RUTA_ICONOS_X_DEFECTO
            If Not Ruta.EndsWith("/") Then Ruta &= "/"
            Return Ruta
        End Function

        Private Shared Function EsDireccionCompleta(ByVal aNombre As String) As Boolean
            Return aNombre.Contains("://") OrElse aNombre.StartsWith("/") OrElse aNombre.StartsWith("data:")
        End Function

        ''' <summary>
        ''' The address of an icon file by its file name ("campo_ver.gif").
        ''' </summary>
        Public Shared Function UrlIcoXNombre(ByVal aNombre As String, ByVal aCom As cComunArea) As String
            If String.IsNullOrEmpty(aNombre) Then Return String.Empty
            If EsDireccionCompleta(aNombre) Then Return aNombre
            Return RutaIconos(aCom) & aNombre
        End Function

        ''' <summary>
        ''' The address of an icon by its id; an empty id has no icon (empty string).
        ''' </summary>
        Public Shared Function UrlIcoXId(ByVal aId As String, ByVal aCom As cComunArea) As String
            If String.IsNullOrEmpty(aId) Then Return String.Empty
            aId = aId.Trim()
            If aId = String.Empty Then Return String.Empty
            If EsDireccionCompleta(aId) Then Return aId
            If IO.Path.HasExtension(aId) Then Return UrlIcoXNombre(aId, aCom)
            Return UrlIcoXNombre(aId & EXTENSION_X_DEFECTO, aCom)
        End Function

        ''' <summary>
        ''' UrlIcoXId encoded to sit inside an HTML attribute or a CSS url().
        ''' </summary>
        Public Shared Function UrlIcoXId_html(ByVal aId As String, ByVal aCom As cComunArea) As String
            Return HttpUtility.HtmlAttributeEncode(UrlIcoXId(aId, aCom))
        End Function

        ''' <summary>
        ''' A CSS background value, url('…'), for an icon by id.
        ''' </summary>
        Public Shared Function CSSUrlIcoXId_html(ByVal aId As Object, ByVal aCom As cComunArea) As String
            If aId Is Nothing Then Return String.Empty
            Dim Url As String = UrlIcoXId_html(aId.ToString(), aCom)
            If Url = String.Empty Then Return String.Empty
            Return "url('" & Url & "')"
        End Function

        ''' <summary>
        ''' A CSS background value, url('…'), for an icon by file name.
        ''' </summary>
        Public Shared Function CSSUrlIcoXNombre(ByVal aNombre As String, ByVal aCom As cComunArea) As String
            Dim Url As String = UrlIcoXNombre(aNombre, aCom)
            If Url = String.Empty Then Return String.Empty
            Return "url('" & Url & "')"
        End Function

    End Class

End Namespace
