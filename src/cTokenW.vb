' Runs the action carried by an access token in the web client. EjecutarAccionToken chooses one
' path by authentication type and token contents: a query-string action, a form button identified
' by IdEtiqueta, a direct action, or a redirect to the configured start page. Each path returns
' success as a Boolean and passes error text back through the ByRef message. Redirects pass False
' so the response is not ended at once. UrlLogin returns the login page that matches the token's
' authentication type.
Imports _Apunte
Imports System.Web
Imports System.Web.UI
Imports _Comunes.cUtilCadena

<Serializable()> _
Public Class cTokenW
    Inherits cToken
    'Esta clase (por ahora) unicamente tiene sentido para el cliente
    'Aqui se realiza la accion que procede segun el objeto token
    'correspondiente
    'Ademas, se ha sobrecargado el metodo "IrAPaginaDeInicio" que 
    'lleva al usuario a la pagina que corresponda. Y una variante de la
    'Reabrir, para llevar a la misma pagina de login en caso de error asociado 
    'al token.

    Sub New(ByVal aCom As cComunArea, ByVal aClave As String)
        MyBase.New(aCom, aClave)
    End Sub

    ''' <summary>
    ''' Order matters. Tokens without login succeed at once, and tokens after login first handle any
    ''' query-string action, stopping unless it asked to continue. Next, redirect-home tokens with
    ''' full access go home; otherwise a label runs, then an action, then full access goes home, and
    ''' anything else returns False.
    ''' </summary>
    Public Overridable Function EjecutarAccionToken(ByRef aMensaje As String, ByRef aPag As System.Web.UI.Page) As Boolean
        If Me.Autenticar = TiposDeAutenticacion.Token_SinLogin Then
            Return True
        End If
        If Me.Autenticar = TiposDeAutenticacion.Token_TrasLogin Then
            Dim Continuar As Boolean = False
            Dim TokenActionRes As Boolean = TokenAction(aMensaje, aPag, Continuar)
            If Not TokenActionRes Or Not Continuar Then Return TokenActionRes
        End If
        If Me.Autenticar = TiposDeAutenticacion.Token_PorURL_RedirectToHOME And Me.AccesoCompleto Then
            Return Me.IrAPaginaDeInicio(aMensaje, aPag)
        ElseIf Not IsNull(Me.IdEtiqueta) Then
            Return Me.ejecutarEtiqueta(aMensaje, aPag)
        ElseIf Not IsNull(Me.Accion) Then
            Return Me.ejecutarAccionDirecta(aMensaje, aPag)
        ElseIf Me.AccesoCompleto Then
            Return Me.IrAPaginaDeInicio(aMensaje, aPag)
        End If
        Return False
    End Function

    'Devuelve FALSE en caso de procesar alguna otra accion comun genérica del Token
    Public Overridable Function TokenAction(ByRef aMensaje As String, aPag As Page, ByRef Continuar As Boolean) As Boolean
        Dim NombreAccion As String = aPag.Request.QueryString("action")
        Continuar = False

        Try

            ' No action parameter means nothing to do here, so the caller continues with the
            ' token's own action.
            If IsNull(NombreAccion) Then
                Continuar = True
                Return True
            End If

            ' Matching ignores case and surrounding spaces, so " OpenForm " opens a form. Any
            ' other action name falls through to False, which stops EjecutarAccionToken.
            NombreAccion = NombreAccion.ToLower.Trim()

            'ACCION OPENFORM
            If (NombreAccion = "openform") Then
                Continuar = False
                Return PreviewFormulario(aMensaje, aPag)
            End If

        Catch ex As Exception
            ' The error is logged and its message returned, and the function falls through to
            ' False.
            aMensaje = ex.Message
            Me.TrataError(ex, "TokenAction")
        End Try

        'Devolver FALSE indica que hay que parar ya...
        Return False
    End Function

    'Lanza un formulario (o lista) en modo solo lectura dentro de un marco modal
    Public Overridable Function PreviewFormulario(ByRef aMensaje As String, ByRef aPag As Page) As Boolean
        Dim res As New cOpenFormInfo
        Try


            res.Nombre = aPag.Request.QueryString("form")
            res.Id = aPag.Request.QueryString("id")
            res.PadreId = aPag.Request.QueryString("padreid")
            Dim SoloLectura As String = aPag.Request.QueryString("readonly")
            SoloLectura = IIf(IsNull(SoloLectura), String.Empty, SoloLectura)
            ' Only an explicit "0" opens the form editable; a missing or any other value gives
            ' read-only.
            res.SoloLectura = IIf(SoloLectura = "0", False, True)

            ' Without a form name an empty page is shown, and the call still counts as handled.
            If IsNull(res.Nombre) Then
                aPag.Response.Redirect("HTMLVacia.htm", False)
                Return True
            End If

            ' Dots are replaced to build the identifier, so form "A.B" with id "7" gives "A_B__7".
            Dim UniqueId As String = (res.Nombre & "__" & res.Id).Replace(".", "_")

            ' Name, id, parent id and token key are URL-encoded, readonly becomes 1 or 0, and the
            ' remaining flags are fixed.
            Dim redir As String = "WFFormulario.aspx?identif=" & Str2URLParam(UniqueId) &
                        "&form=" & Str2URLParam(res.Nombre) &
                        "&id=" & Str2URLParam(res.Id) & "&padreid=" & Str2URLParam(res.PadreId) &
                        "&readonly=" & IIf(res.SoloLectura, "1", "0") & "&noredim=1&cab=0&modo=page&noresize=1&save=0&tk=" & Str2URLParam(Me.ClaveToken)

            ' Passing False leaves the request running, so the method can return True to its
            ' caller.
            aPag.Response.Redirect(redir, False)
            Return True

        Catch ex As Exception
            ' The log context lists the form name and, when present, the id and parent id.
            Me.TrataError(ex.Message, "PreviewFormulario [NbForm=" & res.Nombre & IIf(IsNull(res.Id), String.Empty, ",Id=" & res.Id) & IIf(IsNull(res.PadreId), String.Empty, ",PadreId=" & res.PadreId) & "]")
            aMensaje = ex.Message
            Return False
        End Try

    End Function

    Public Overridable Function ejecutarEtiqueta(ByRef aMensaje As String, ByRef aPag As System.Web.UI.Page) As Boolean
        Try

            Dim RdoFuncionesResultado As cCalculo_ConFuncionesComoResultados =
                cCatalogFormulario.EjecutarBotonDeUnFormulario_(Me.MiCom, Me.IdEtiqueta, Me.IdAsociado, String.Empty, True, aMensaje)
            ' A Nothing result from running the token's button ends with False before any result
            ' function runs.
            If IsNothing(RdoFuncionesResultado) Then Return False


            ' The result functions are run by the token-specific executor, which receives the page
            ' and this token.
            Dim EjecutorDeFuncionesResultado As New cEjecutorDeFuncionesResultado_ParaUsarEnTokens(Me.MiCom, aPag, Me)
            Return EjecutorDeFuncionesResultado.EjecutarFuncionesResultado(Of cCalculo_ConFuncionesComoResultados)(RdoFuncionesResultado.FuncionesResultadoCalculo, aMensaje)

        Catch ex As Exception
            Me.TrataError(ex.Message, "ejecutarEtiqueta")
            aMensaje = ex.Message
            Return False
        End Try
    End Function

    Public Overridable Function ejecutarAccionDirecta(ByRef aMensaje As String, ByRef aPag As System.Web.UI.Page) As Boolean
        Try
            Dim RdoFuncionesResultado As New cCalculoAccionResultados(Me.BaseDatos, Me.Accion)
            Dim EjecutorDeFuncionesResultado As New cEjecutorDeFuncionesResultado_ParaUsarEnTokens(Me.MiCom, aPag, Me)
            Return EjecutorDeFuncionesResultado.EjecutarFuncionesResultado(RdoFuncionesResultado, aMensaje)

        Catch ex As Exception
            Me.TrataError(ex.Message, "ejecutarAccionDirecta")
            aMensaje = ex.Message
            Return False
        End Try
    End Function

    Public Overridable Function IrAPaginaDeInicio(ByRef Mensaje As String, ByRef aPag As System.Web.UI.Page) As Boolean
        Try
            ' The start page comes from configuration and is passed through
            ' AniadirURLHabitualParaControlDeCredenciales before the redirect.
            Dim PaginaDeInicio As String = Me.MiCom.Get_ConfigValue2("CONFIG_PAGINA_DE_INICIO")
            Me.MiCom.AniadirURLHabitualParaControlDeCredenciales(PaginaDeInicio)
            aPag.Response.Redirect(PaginaDeInicio, False)
            Return True
        Catch ex As Exception
            Me.TrataError(ex.Message, "IrAPaginaDeInicio")
            Mensaje = ex.Message
            Return False
        End Try
    End Function

    Public Overridable Overloads Function UrlLogin() As String
        ' Manual and Windows login go to default.aspx, tokens without login go to DefaultNew.aspx,
        ' and every other type gets an empty string.
        If Me.Autenticar = TiposDeAutenticacion.Login_Manual Or
            Me.Autenticar = TiposDeAutenticacion.Login_Windows Then
            Return "./default.aspx?tk=" & Me.ClaveToken
        ElseIf Me.Autenticar = TiposDeAutenticacion.Token_SinLogin Then
            Return "./DefaultNew.aspx?tk=" & Me.ClaveToken
        Else
            Return ""
        End If
    End Function
End Class
