Imports System.Web
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography

''' <summary>
''' Manejo de cookies
''' </summary>
Public Class cUtilCookies
  ''' <summary>
  ''' Dominio (IPv4, IPv6 o nombre de dominio). Por defecto, el valor es nothing y se comporta como un dominio local.
  ''' </summary>
  Public Shared Property Dominio As String = Nothing

  ''' <summary>
  ''' Obtiene o establece la duracion (en minutos) de las cookies escritas a partir de la última modificación de la constante.
  ''' </summary>
  Public Shared Property MinutosDeVida As Double = 1

  ''' <summary>
  ''' Obtiene o establece la ruta en la que se guardan las cookies.
  ''' </summary>
  Public Shared Property Ruta As String = Nothing

  ''' <summary>
  ''' Obtiene o establece un valor que indica si se podrán leer las cookies únicamente a través del protocolo HTTP. True=Sólo http, Falso=Accesible desde el código del cliente.
  ''' </summary>
  Public Shared Property SoloHttp As Boolean = True

  ''' <summary>
  ''' Lee todos los valores de una cookie con un nombre específico.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie.</param>
  Public Shared Function Leer(nombre As String) As String
    ' Shared settings apply to every cookie written after they change; they are not stored per
    ' cookie.
    Dim iRes As String

    ' Returns Nothing when the request has no cookie with this name.
    If HttpContext.Current.Request.Cookies(nombre) Is Nothing Then
      iRes = Nothing

    Else
      iRes = HttpContext.Current.Request.Cookies(nombre).Value
    End If

    Return iRes
  End Function

  ''' <summary>
  ''' Lee un valor concreto de una cookie.
  ''' </summary>
  ''' <param name="nombreYClave">Un par de valores, en el que la clave corresponde al nombre de la cookie y el valor representa el nombre de la entrada que contiene el valor.</param>
  Public Shared Function Leer(nombreYClave As KeyValuePair(Of String, String)) As String
    Dim iRes As String = Leer(nombreYClave.Key, nombreYClave.Value)

    Return iRes
  End Function

  ''' <summary>
  '''Lee un valor concreto de una cookie.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie.</param>
  ''' <param name="clave">Nombre de la entrada que contiene el valor.</param>
  Public Shared Function Leer(nombre As String, clave As String) As String
    Dim iRes As String

    ' Returns Nothing when either the cookie or the sub-key is missing.
    If System.Web.HttpContext.Current.Request.Cookies(nombre) Is Nothing Then
      iRes = Nothing

    ElseIf System.Web.HttpContext.Current.Request.Cookies(nombre)(clave) Is Nothing Then
      iRes = Nothing

    Else
      iRes = System.Web.HttpContext.Current.Request.Cookies(nombre)(clave)
    End If

    Return iRes
  End Function

  ''' <summary>
  ''' Escribe un valor simple en una cookie, guardándolo en su valor. La cookie no debe tener más valores.
  ''' </summary>
  ''' <param name="nombreYValor">Un par de valores, en el que la clave corresponde al nombre de la cookie y el valor representa el valor que se va a guardar.</param>
  ''' <exception cref="System.Exception">Se intenta guardar un valor simple en una cookie que ya tiene almacenado otro valor simple o cuyo valor simple no ha sido inicializado o cuando se intenta guardar un valor simple en una cookie que ya almacena valores compuestos (subcookies).</exception>
  Public Shared Sub Escribir(nombreYValor As KeyValuePair(Of String, String))
    Escribir(nombreYValor.Key, nombreYValor.Value)
  End Sub

  ''' <summary>
  ''' Escribe un valor simple en una cookie, guardándolo en su valor. La cookie no debe tener más valores.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie.</param>
  ''' <param name="valor">Valor que se va a guardar.</param>
  ''' <exception cref="System.Exception">Se intenta guardar un valor simple en una cookie que ya tiene almacenado otro valor simple o cuyo valor simple no ha sido inicializado o cuando se intenta guardar un valor simple en una cookie que ya almacena valores compuestos (subcookies).</exception>
  Public Shared Sub Escribir(nombre As String, valor As String)
    If HttpContext.Current.Request.Cookies(nombre) Is Nothing Then
      Dim MiCookie As HttpCookie = New HttpCookie(nombre)
      MiCookie.Domain = Dominio

      If Ruta IsNot Nothing Then
        MiCookie.Path = Ruta
      End If

      MiCookie.HttpOnly = SoloHttp

      ' Zero minutes leaves Expires unset, which writes a browser-session cookie; the default of 1
      ' writes a cookie that lasts one minute.
      If MinutosDeVida <> 0 Then
        MiCookie.Expires = DateTime.Now.AddMinutes(MinutosDeVida)
      End If

      MiCookie.Value = valor
      ' Set replaces any response cookie of the same name, so only this single value is sent.
      HttpContext.Current.Response.Cookies.Set(MiCookie)

    Else
      ' A cookie holding sub-keys must not be overwritten with a single value, because its
      ' sub-keys would be lost.
      If HttpContext.Current.Request.Cookies(nombre).HasKeys Then
        Throw New Exception("Se está intentando guardar un valor simple en una cookie que almacena subcookies. Si se guardara, se perderían los valores de las posibles subcookies preexistentes. Nombre de la cookie: """ & nombre & """.")
      End If

      Dim MiCookie As HttpCookie = New HttpCookie(nombre)
      MiCookie.Domain = Dominio

      If Ruta IsNot Nothing Then
        MiCookie.Path = Ruta
      End If

      MiCookie.HttpOnly = SoloHttp

      If MinutosDeVida <> 0 Then
        MiCookie.Expires = DateTime.Now.AddMinutes(MinutosDeVida)
      End If

      MiCookie.Value = valor
      HttpContext.Current.Response.Cookies.Set(MiCookie)
    End If
  End Sub

  ''' <summary>
  ''' Escribe el valor de una subcookie. La cookie no debe almacenar un valor simple.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie.</param>
  ''' <param name="claveYValor">Un par de valores, en el que la clave corresponde al nombre de la entrada que se va a guardar y el valor representa el valor que se va a guardar.</param>
  ''' <exception cref="System.Exception">Se intenta guardar una subcookie en una cookie que ya tiene almacenado un valor simple.</exception>
  Public Shared Sub Escribir(nombre As String, claveYValor As KeyValuePair(Of String, String))
    Escribir(nombre, claveYValor.Key, claveYValor.Value)
  End Sub

  ''' <summary>
  ''' Escribe el valor de una subcookie. La cookie no debe almacenar un valor simple.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie.</param>
  ''' <param name="clave">Nombre de la entrada que se va a guardar.</param>
  ''' <param name="valor">Valor que se va a guardar.</param>
  ''' <exception cref="System.Exception">Se intenta guardar una subcookie en una cookie que ya tiene almacenado un valor simple.</exception>
  Public Shared Sub Escribir(nombre As String, clave As String, valor As String)
    Dim iCook As HttpCookie
    Dim iKey As String

    ' The cookie is absent from the request, so a new cookie is created holding only this sub-key.
    If System.Web.HttpContext.Current.Request.Cookies(nombre) Is Nothing Then
      iCook = New HttpCookie(nombre)
      iCook.Domain = Dominio

      If Ruta IsNot Nothing Then
        iCook.Path = Ruta
      End If

      iCook.HttpOnly = SoloHttp

      If MinutosDeVida <> 0 Then
        iCook.Expires = DateTime.Now.AddMinutes(MinutosDeVida)
      End If

      'no se va sobreescribir la cookie antigua
      iCook.Values(clave) = valor
      System.Web.HttpContext.Current.Response.Cookies.Set(iCook)

    ElseIf System.Web.HttpContext.Current.Request.Cookies(nombre).HasKeys Then
      ' Response.Cookies.Set replaces the whole cookie, so every sub-key the request carried is
      ' copied before the new one is added.
      If System.Web.HttpContext.Current.Request.Cookies(nombre)(clave) Is Nothing Then
        'Se intenta guardar una nueva subclave
        iCook = New HttpCookie(nombre)
        'se guarden los datos antiguos (subclaves)
        iCook.Domain = Dominio

        If Ruta IsNot Nothing Then
          iCook.Path = Ruta
        End If

        If MinutosDeVida <> 0 Then
          iCook.Expires = DateTime.Now.AddMinutes(MinutosDeVida)
        End If

        iCook.HttpOnly = SoloHttp

        For Each iKey In System.Web.HttpContext.Current.Request.Cookies(nombre).Values.AllKeys
          iCook.Values(iKey) = System.Web.HttpContext.Current.Request.Cookies(nombre).Values(iKey)
        Next

        'se guarda el nuevo dato (subclave)
        iCook.Values(clave) = valor
        System.Web.HttpContext.Current.Response.Cookies.Set(iCook)

      Else
        'se reemplaza el valor de la subclave
        iCook = New HttpCookie(nombre)
        iCook.Domain = Dominio

        If Ruta IsNot Nothing Then
          iCook.Path = Ruta
        End If

        If MinutosDeVida <> 0 Then
          iCook.Expires = DateTime.Now.AddMinutes(MinutosDeVida)
        End If

        iCook.HttpOnly = SoloHttp

        For Each iKey In System.Web.HttpContext.Current.Request.Cookies(nombre).Values.AllKeys
          iCook.Values(iKey) = System.Web.HttpContext.Current.Request.Cookies(nombre).Values(iKey)
        Next

        iCook.Values(clave) = valor
        System.Web.HttpContext.Current.Response.Cookies.Set(iCook)
      End If

    Else
      ' A cookie holding a single value cannot take sub-keys without losing that value.
      Throw New Exception("Se está intentando guardar una subcookie en una cookie que tiene un valor simple. Si se guardara, se perdería el valor preexistente. Nombre de la cookie: """ & nombre & """.")
    End If
  End Sub

  ''' <summary>
  ''' Expira todas las cookies accesibles.
  ''' </summary> 
  Public Shared Sub Expirar()
    ' Every cookie is expired at the shared Dominio and Ruta, not at the location where it was
    ' originally written.
    For Each iKey As String In HttpContext.Current.Request.Cookies.AllKeys
      Expirar(iKey, False)
    Next
  End Sub

  ''' <summary>
  ''' Expira una cookie.
  ''' </summary> 
  ''' <param name="nombre">Nombre de la cookie que se va a eliminar.</param>
  ''' <param name="enUbicaciónActual">Indica si se debe eliminar la cookie en la ubicación actual (dominio y ruta) o en la ubicación especificada por la aplicación y <see cref="Dominio"/> y <see cref="Ruta"/>.</param>
  Public Shared Sub Expirar(nombre As String, Optional enUbicaciónActual As Boolean = False)
    If enUbicaciónActual = True Then
      If HttpContext.Current.Request.Cookies(nombre) IsNot Nothing Then
        Expirar(nombre, HttpContext.Current.Request.Cookies(nombre).Domain, HttpContext.Current.Request.Cookies(nombre).Path)
      End If

    Else
      ' The browser deletes a cookie only when the name, domain and path all match where it was
      ' written.
      Expirar(nombre, Dominio, Ruta)
    End If
  End Sub

  ''' <summary>
  ''' Expira una cookie.
  ''' </summary>
  ''' <param name="nombre">Nombre de la cookie que se va a eliminar.</param>
  ''' <param name="dominio">Dominio en el que se ha guardado la cookie (IPv4, IPv6 o nombre de dominio).</param>
  ''' <param name="ruta">Ruta que contiene la cookie que se va a expirar.</param>
  Public Shared Sub Expirar(nombre As String, dominio As String, ruta As String)
    Dim iCook As New HttpCookie(nombre)
    iCook.Domain = dominio
    If ruta IsNot Nothing Then
      iCook.Path = ruta
    End If
    ' A date in the past makes the browser discard the cookie; no value is sent.
    iCook.Expires = DateTime.Now.AddYears(-30)
    HttpContext.Current.Response.Cookies.Set(iCook)
  End Sub
End Class
