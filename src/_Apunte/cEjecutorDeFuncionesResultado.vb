Imports System.Diagnostics

Namespace _Apunte

    ''' <summary>
    ''' Carries out the result functions of a calculation (cCalculoAccionResultados), one after the
    ''' other, while each lets the next go on. This base does what needs neither a page nor a form
    ''' on screen, only the database: run a button's calculation (ExecButton), call a URL from the
    ''' server (ExecUrl), set a value of a record (SetValor), and execute a rule (ExeRule). The
    ''' executors of src derive from it and handle the actions on the page (open forms and URLs,
    ''' refresh, ...), leaving the rest to this one. Each action carried out goes to the debug
    ''' buffer of the database.
    ''' </summary>
    Public Class cEjecutorDeFuncionesResultado
        Inherits cClaseBaseConBd

        Private ReadOnly pRutaTmp As String
        Private ReadOnly pEsquemaXML As cSys_EsquemaXMLBase
        Private pContinuar As Boolean = True
        Private ReadOnly pControlRecursividad As New HashSet(Of String)

        ''' <param name="aRutaTmp">The folder for the temporary files the actions make.</param>
        ''' <param name="aEsquemaXML">The schema the actions work in; Nothing: the common area's.</param>
        Public Sub New(ByVal aCom As cComunArea, ByVal aRutaTmp As String, Optional ByVal aEsquemaXML As cSys_EsquemaXMLBase = Nothing)
            MyBase.New(aCom)
            pRutaTmp = If(aRutaTmp, String.Empty)
            pEsquemaXML = aEsquemaXML
        End Sub

        Public Overridable ReadOnly Property MiEsquemaXML As cSys_EsquemaXMLBase
            Get
                If pEsquemaXML IsNot Nothing Then Return pEsquemaXML
                Return MiCom.MiEsquemaXML
            End Get
        End Property

        ''' <summary>
        ''' Whether the actions after the current one may run. An action may clear it; after a
        ''' sequence it says whether the sequence ran to its end.
        ''' </summary>
        Public Property Continuar As Boolean
            Get
                Return pContinuar
            End Get
            Set(ByVal value As Boolean)
                pContinuar = value
            End Set
        End Property

        ''' <summary>
        ''' The buttons (field|record|parent) whose calculation this executor has run through
        ''' ExecButton, so that a button that ends up calling itself is refused.
        ''' </summary>
        Protected ReadOnly Property pControlRecursividadParaExecButton As HashSet(Of String)
            Get
                Return pControlRecursividad
            End Get
        End Property

        ''' <summary>
        ''' Carries out the actions in order on the server. Stops at the first that fails (False,
        ''' its message in aMensaje) or that does not let the next run (True, Continuar False).
        ''' </summary>
        Public Function EjecutarFuncionesResultado(ByVal aFunciones As cCalculoAccionResultados, ByRef aMensaje As String) As Boolean
            pContinuar = True
            If aFunciones Is Nothing Then Return True
            For Each accion As cAccionResultadoCalculo In aFunciones
                Dim continuarAccion As Boolean = True
                Dim mensaje As String = String.Empty
                Dim ok As Boolean
                Dim inicio As Date = Date.Now
                Dim reloj As Stopwatch = Stopwatch.StartNew
                pContinuar = True
                Try
                    ok = EjecutarFuncionResultado(accion, continuarAccion, mensaje)
                Catch ex As Exception
                    ok = False
                    mensaje = ex.Message
                End Try
                Depurar(accion.ToString, "[" & Me.GetType.Name & "] " & If(ok, "Ok", "Error") & If(continuarAccion AndAlso pContinuar, String.Empty, ", fin"), inicio, reloj, If(ok, String.Empty, mensaje))
                If Not String.IsNullOrEmpty(mensaje) Then aMensaje = If(String.IsNullOrEmpty(aMensaje), mensaje, aMensaje & vbCrLf & mensaje)
                If Not ok Then
                    pContinuar = False
                    Return False
                End If
                If Not (continuarAccion AndAlso pContinuar) Then
                    pContinuar = False
                    Return True
                End If
            Next
            pContinuar = True
            Return True
        End Function

        ''' <summary>
        ''' The same for the caller that names the kind of calculation the actions come from.
        ''' </summary>
        Public Function EjecutarFuncionesResultado(Of T)(ByVal aFunciones As cCalculoAccionResultados, ByRef aMensaje As String) As Boolean
            Return EjecutarFuncionesResultado(aFunciones, aMensaje)
        End Function

        ''' <summary>
        ''' Turns the actions, in order, into the browser script that carries them out (for the ajax
        ''' calls of the form). Stops at the first that gives a message (the error, in aMensaje) or
        ''' that does not let the next run; Continuar then says whether all ran.
        ''' </summary>
        ''' <param name="aUrl">The address of the page the call comes from.</param>
        Public Function EjecutarFuncionesResultadoAsincronas(ByVal aFunciones As cCalculoAccionResultados, ByRef aMensaje As String, ByVal aUrl As String) As String
            Dim script As New System.Text.StringBuilder
            pContinuar = True
            If aFunciones Is Nothing Then Return String.Empty
            For Each accion As cAccionResultadoCalculo In aFunciones
                Dim continuarAccion As Boolean = True
                Dim mensaje As String = String.Empty
                Dim js As String
                Dim inicio As Date = Date.Now
                Dim reloj As Stopwatch = Stopwatch.StartNew
                pContinuar = True
                Try
                    js = EjecutarFuncionResultadoAsincrona(accion, mensaje, continuarAccion, If(aUrl, String.Empty))
                Catch ex As Exception
                    js = String.Empty
                    mensaje = ex.Message
                End Try
                Depurar(accion.ToString & If(String.IsNullOrEmpty(js), String.Empty, vbCrLf & js), "[" & Me.GetType.Name & "] script", inicio, reloj, mensaje)
                If Not String.IsNullOrEmpty(mensaje) Then
                    aMensaje = mensaje
                    pContinuar = False
                    Return script.ToString
                End If
                script.Append(js)
                If Not (continuarAccion AndAlso pContinuar) Then
                    pContinuar = False
                    Return script.ToString
                End If
            Next
            pContinuar = True
            Return script.ToString
        End Function

        ''' <summary>
        ''' Carries out one action: ExecButton, ExecUrl, SetValor; DoNothing ends the sequence;
        ''' the actions that need a page or a form on screen have nothing to do here and let the
        ''' sequence go on.
        ''' </summary>
        Public Overridable Function EjecutarFuncionResultado(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef Continuar As Boolean, ByRef aMensaje As String) As Boolean
            Continuar = True
            aMensaje = String.Empty
            If aResultadoAccion Is Nothing Then Return True
            Select Case aResultadoAccion.TiPoFuncion
                Case cAccionResultadoCalculo.eTipoFuncion.DoNothing
                    Continuar = False
                    Return True
                Case cAccionResultadoCalculo.eTipoFuncion.ExecButton
                    Dim ok As Boolean = pAccionExecButton(aResultadoAccion, aMensaje)
                    Continuar = ok
                    Return ok
                Case cAccionResultadoCalculo.eTipoFuncion.ExecUrl
                    Return pAccionExecUrl(aResultadoAccion, aMensaje)
                Case cAccionResultadoCalculo.eTipoFuncion.SetValor
                    Return pAccionSetValor(aResultadoAccion, aMensaje)
                Case Else
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' The browser script of one action. What this base carries out it does on the server
        ''' (ExecButton, ExecUrl, SetValor) and answers no script; DoNothing stops the script there.
        ''' </summary>
        Public Overridable Function EjecutarFuncionResultadoAsincrona(ByRef aResultadoAccion As cAccionResultadoCalculo, ByRef aMensaje As String, ByRef continuar As Boolean, ByVal url As String) As String
            continuar = True
            aMensaje = String.Empty
            If aResultadoAccion Is Nothing Then Return String.Empty
            Select Case aResultadoAccion.TiPoFuncion
                Case cAccionResultadoCalculo.eTipoFuncion.DoNothing
                    continuar = False
                    Return " throw 'fin'; "
                Case cAccionResultadoCalculo.eTipoFuncion.ExecButton, cAccionResultadoCalculo.eTipoFuncion.ExecUrl, cAccionResultadoCalculo.eTipoFuncion.SetValor
                    Dim mensaje As String = String.Empty
                    If Not EjecutarFuncionResultado(aResultadoAccion, continuar, mensaje) Then aMensaje = If(String.IsNullOrEmpty(mensaje), MiCom.GetWord("¬No se ha podido realizar la operación", Nothing), mensaje)
                    Return String.Empty
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' ExecButton(Elemento, IdRegistro[, IdRegistroPadre]): runs the OnClick calculation of the
        ''' design element Elemento of the form of record IdRegistro and carries out its actions
        ''' (pAccionExecButton_EjecutarCalculo). The same button twice in one sequence is refused.
        ''' </summary>
        Protected Overridable Function pAccionExecButton(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
            Dim IdCampo As String = aResultadoAccion.Parametro(0, String.Empty)
            Dim IdRegistro As String = aResultadoAccion.Parametro(1, String.Empty)
            Dim IdRegistroPadre As String = aResultadoAccion.Parametro(2, String.Empty)
            If _Comunes.cUtilCadena.IsNull(IdCampo) Then
                MensajeError = MiCom.GetWord("¬Falta el elemento del botón", Nothing) & ": ExecButton"
                Return False
            End If

            Dim Calc As cCalculo_ConFuncionesComoResultados = cCatalogFormulario.EjecutarBotonDeUnFormulario_(MiCom, IdCampo, IdRegistro, IdRegistroPadre, True, MensajeError)
            If Calc Is Nothing Then Return _Comunes.cUtilCadena.IsNull(MensajeError)

            Dim IdExecButton As String = IdCampo & "|" & IdRegistro & "|" & IdRegistroPadre
            If pControlRecursividadParaExecButton.Contains(IdExecButton) Then
                MensajeError = MiCom.GetWord("¬Llamada recursiva a ExecButton", Nothing) & ":" & IdExecButton
                Return False
            End If
            pControlRecursividadParaExecButton.Add(IdExecButton)
            Return pAccionExecButton_EjecutarCalculo(Calc, MensajeError)
        End Function

        ''' <summary>
        ''' Carries out the actions of a button's calculation with a new executor of this kind.
        ''' </summary>
        Protected Overridable Function pAccionExecButton_EjecutarCalculo(ByVal Calc As cCalculo_ConFuncionesComoResultados, ByRef MensajeError As String) As Boolean
            Dim ejecutor As New cEjecutorDeFuncionesResultado(MiCom, pRutaTmp, pEsquemaXML)
            Return ejecutor.EjecutarFuncionesResultado(Calc.FuncionesResultadoCalculo, MensajeError)
        End Function

        ''' <summary>
        ''' ExecUrl(Url): calls the address from the server (a GET) and ignores the page it
        ''' answers. A relative address is taken from the site the request came to.
        ''' </summary>
        Protected Overridable Function pAccionExecUrl(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
            Dim url As String = aResultadoAccion.Parametro(0, String.Empty).Trim
            If url = String.Empty Then Return True
            Try
                Dim uri As Uri = Nothing
                If Not Uri.TryCreate(url, UriKind.Absolute, uri) Then
                    If System.Web.HttpContext.Current Is Nothing Then
                        MensajeError = MiCom.GetWord("¬Dirección no válida", Nothing) & ": " & url
                        Return False
                    End If
                    Dim actual As Uri = System.Web.HttpContext.Current.Request.Url
                    uri = New Uri(New Uri(actual.GetLeftPart(UriPartial.Authority) & System.Web.HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/"), url)
                End If
                Using cliente As New Net.WebClient
                    cliente.DownloadString(uri)
                End Using
                Return True
            Catch ex As Exception
                MensajeError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' SetValor(Formulario, IdRegistro, Campo, Valor): writes Valor in the field Campo of the
        ''' record IdRegistro of the form Formulario.
        ''' </summary>
        Protected Overridable Function pAccionSetValor(ByRef aResultadoAccion As cAccionResultadoCalculo, Optional ByRef MensajeError As String = "") As Boolean
            Dim nbFormulario As String = aResultadoAccion.Parametro(0, String.Empty).Trim
            Dim idRegistro As String = aResultadoAccion.Parametro(1, String.Empty).Trim
            Dim nbCampo As String = aResultadoAccion.Parametro(2, String.Empty).Trim
            Dim valor As String = aResultadoAccion.Parametro(3, String.Empty)
            If nbFormulario = String.Empty OrElse idRegistro = String.Empty OrElse nbCampo = String.Empty Then
                MensajeError = MiCom.GetWord("¬En los parametros faltan o están incompletos los datos", Nothing) & ": SetValor"
                Return False
            End If
            Return GuardarValor(nbFormulario, idRegistro, nbCampo, valor, MensajeError)
        End Function

        ''' <summary>
        ''' Writes a value in one field of one record of a form (its column only).
        ''' </summary>
        Protected Function GuardarValor(ByVal aNbFormulario As String, ByVal aIdRegistro As String, ByVal aNbCampo As String, ByVal aValor As String, ByRef MensajeError As String) As Boolean
            Dim f As New cCatalogFormulario(MiCom)
            If Not f.LoadXNombre(aNbFormulario, Nothing, True, True, aIdRegistro) Then
                MensajeError = MiCom.GetWord("¬El formulario no existe", Nothing) & " [" & aNbFormulario & "]"
                Return False
            End If
            Dim campo As cCatalogProcesoCampo = Nothing
            Dim dato As cDatoProceso = Nothing
            Try
                campo = f.CamposFormulario(aNbCampo)
                dato = f.DatosFormulario(aNbCampo)
            Catch ex As ArgumentException
            End Try
            If campo Is Nothing OrElse dato Is Nothing Then
                MensajeError = MiCom.GetWord("¬No se encuentra el campo", Nothing) & " [" & aNbFormulario & "." & aNbCampo & "]"
                Return False
            End If
            dato.ObjValor = aValor
            If Not f.SaveASimpleValue(campo.ColumnName) Then
                MensajeError = MiCom.GetWord("¬No se ha podido realizar la operación", Nothing) & " [" & aNbFormulario & "." & aNbCampo & "]"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Executes the rule aRegla (its name or id) on the record aElemento of the rule's form:
        ''' evaluates its conditions on the record's data and writes the result (and the verdict)
        ''' in its fields. aValor receives the result.
        ''' </summary>
        Public Function ExeRule(ByVal aRegla As String, ByVal aElemento As String, ByRef aMensajeError As String, ByRef aValor As String) As Boolean
            Dim regla As New cRegla(MiCom)
            If Not regla.Load(aRegla) Then
                aMensajeError = MiCom.GetWord("¬No existe la regla", Nothing) & " [" & aRegla & "]"
                Return False
            End If
            Dim ejecucion As cRegla.cEjecucion = regla.Ejecutar(aElemento, String.Empty, aMensajeError)
            If ejecucion Is Nothing Then Return False
            aValor = ejecucion.Resultado
            If regla.CampoResultado <> String.Empty AndAlso ejecucion.HayResultado Then
                If Not GuardarValor(regla.Formulario, aElemento, regla.CampoResultado, ejecucion.Resultado, aMensajeError) Then Return False
            End If
            If regla.CampoDictamen <> String.Empty AndAlso ejecucion.HayDictamen Then
                If Not GuardarValor(regla.Formulario, aElemento, regla.CampoDictamen, ejecucion.Dictamen, aMensajeError) Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' One action in the debug buffer of the database.
        ''' </summary>
        Private Sub Depurar(ByVal aTexto As String, ByVal aInfo As String, ByVal aInicio As Date, ByVal aReloj As Stopwatch, ByVal aError As String)
            Dim bd As _Comunes.cbasedatos = BaseDatos
            If bd Is Nothing OrElse bd.debug Is Nothing Then Exit Sub
            bd.debug.Add(New _Comunes.CDebugItem(_Comunes.CDebugItem.eTipoCodigo.Trazas, aTexto, aInfo, aInicio, CInt(aReloj.ElapsedMilliseconds), aError))
        End Sub

    End Class

End Namespace
