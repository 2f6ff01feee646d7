' Shared helpers for hosting forms on a page. One builds a cControlFormulario into a container div
' and sizes the div from the built form, and another streams a file stored in a form field to the
' browser through a temporary copy. The last helper runs result functions that an earlier step
' left in session state. The helpers keep no state of their own; the only shared state is the
' ParametroResultado session entry and the TmpFiles folder under the application root.
Imports _Apunte
Imports System.Web


Public Class cUtilForm



    Public Shared Sub Formulario_Vacio(ByVal DivDelFormulario As System.Web.UI.HtmlControls.HtmlControl)
        ' Removes any earlier form from the container and gives it the plain background class.
        DivDelFormulario.Controls.Clear()
        DivDelFormulario.Attributes("class") = " PWFondo "
    End Sub

    Public Shared Function CrearControlFormulario_(ByVal F As _Apunte.cCatalogFormulario, ByVal DivDelFormulario As System.Web.UI.HtmlControls.HtmlControl, ByVal P As System.Web.UI.Page, Optional ByVal SoloLectura As Boolean = False, Optional ByVal IDParaControlFormulario As String = "DIVControlFormulario", Optional ByVal aRef2HiddenControlTouch As System.Web.UI.Control = Nothing, Optional ByVal MostrarBotonDeGrabar As Boolean = False, Optional ByVal MostrarBotonDeAniadir As Boolean = False, Optional ByVal MostrarBotonDeBorrar As Boolean = False, Optional ByVal MostrarTitulo As Boolean = True, Optional ByRef aControlElementoDisenoSubformularioContenedor As cControlElementoSubformulario = Nothing, Optional ByVal aSecuencialParaDiferenciarFormularios As String = Nothing) As cControlFormulario


        Try
            If F Is Nothing Then
                cUtilForm.Formulario_Vacio(DivDelFormulario)
                ' With no form definition the container is emptied and Nothing is returned, so
                ' callers must check for Nothing.
                Return Nothing
            Else
                Dim CF As cControlFormulario
                CF = cControlFormulario.GetApropiateControlFormulario(P, F, aRef2HiddenControlTouch)

                CF.SecuencialParalDiferenciarFormularios = aSecuencialParaDiferenciarFormularios
                CF.MostrarBotonDeGrabar = MostrarBotonDeGrabar
                CF.MostrarBotonDeAniadir = MostrarBotonDeAniadir
                CF.MostrarBotonDeBorrar = MostrarBotonDeBorrar
                CF.Ref2HiddenControlTouch = aRef2HiddenControlTouch
                CF.MostrarTituloTabUnico = MostrarTitulo
                CF.pControlElementoDisenoSubformularioContenedor = aControlElementoDisenoSubformularioContenedor

                ' The form must be built before it is measured, because Altoform_ and Anchoform
                ' are read below to size the container.
                CF.ConstruirControl(SoloLectura, 0, 0, False, False)


                DivDelFormulario.Controls.Clear()
                DivDelFormulario.Controls.Add(CF)

                DivDelFormulario.Style("width") = "100%"

                ' MVC rendering leaves height to the page. Other modes use fixed pixel sizes with
                ' a 30px margin, so an Altoform_ of 400 gives "430px".
                If CF.ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.ParaVistasMVC Then
                    CF.Style("width") = "100%"
                Else
                    If CF.Expandible Then
                        ' An expandible form gets a minimum height instead of a fixed height, so
                        ' the container can grow with its content.
                        DivDelFormulario.Style("min-height") = "" & CF.Altoform_ + 30 & "px"
                    Else
                        DivDelFormulario.Style("height") = "" & CF.Altoform_ + 30 & "px"
                    End If

                    CF.Style("height") = "" & CF.Altoform_ + 30 & "px"
                    CF.Style("width") = "" & CF.Anchoform + 30 & "px"
                End If

                CF.ID = IDParaControlFormulario

                Return CF
            End If

        Catch ex As Exception
            ' Errors are not rethrown; they are shown as a danger alert in the page body and
            ' Nothing is returned.
            cUtilMisc.sMensajeAlert(ex.Message, "cUtilForm.CrearControlFormulario", _Apunte.cApunteGen.eTiposDeAlert.Danger, P, "MyBody")
            Return Nothing
        End Try


    End Function

    Public Shared Function DownloadFileFromCampo(ByRef aCom As _Apunte.cComunArea, ByRef aP As System.Web.UI.Page, ByVal NBFormulario As String, ByVal aId As String, ByVal aCampo As String) As Boolean

        Try
            Dim F As cCatalogFormulario = New cCatalogFormulario(aCom)

            ' Returns False when no form with that name loads; otherwise the work is done by the
            ' overload that takes a form object.
            If F.LoadXNombre(NBFormulario, Nothing) Then
                Return DownloadFileFromCampo(aCom, aP, F, aId, aCampo)
            Else
                Return False
            End If

        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "DownloadFileFromCampo")
            Return False
        End Try


    End Function


    Public Shared Function DownloadFileFromCampo(ByRef aCom As _Apunte.cComunArea, ByRef aP As System.Web.UI.Page, ByVal F As _Apunte.cCatalogFormulario, ByVal aId As String, ByVal aCampo As String) As Boolean
        'mantendar a descargar el contendido de archivo

        Try

            Dim ConvertirCaracteresEspeciales As Boolean = aCom.Habilitado("CONFIG_CAMPO_SELECTORARCHIVOS_NORMALIZARNOMBRE")

            ' si alguien modifica la ruta del tmp hay que tener encuenta las 
            'rutas de upload y de cnclose.
            Dim CarpetaTmp As String = aP.Request.PhysicalApplicationPath & IIf(aP.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") & "TmpFiles\"
            ' Old temporary files are purged on each download, using the age limit from
            ' configuration.
            _Comunes.cUtilTmpFiles.BorrarFicherosAntiguos(CarpetaTmp, aCom.Get_ConfigValue2("CONFIG_FILE_TIME_TMP_FILES"))


            ' Field keys in DatosFormulario are lower-case, so the requested field name is lowered
            ' before the lookup.
            If F.DatosFormulario.Contains(aCampo.ToLower) Then

                Dim D As cDatoProceso = F.DatosFormulario.Item(aCampo.ToLower)
                ' AndAlso ensures the record is loaded by id only when the field is a file field.
                If TypeOf D Is cDatoProcesoArchivo AndAlso F.CargarDatosDelformularioXId(aId) Then
                    Dim DA As cDatoProcesoArchivo = D


                    ' The stored value supplies the download name, falling back to "file", and is
                    ' then normalised for use as a file name.
                    Dim NBFICHER As String = "file"
                    If DA.ObjValor IsNot Nothing Then
                        NBFICHER = DA.ObjValor.ToString()
                    End If

                    NBFICHER = _Comunes.cUtilCadena.NormalizarCadenaParaNombreDeFichero_ElminandoacentosYSimilares(NBFICHER, ConvertirCaracteresEspeciales)


                    ' The temporary name combines a timestamp, ten random characters and the hash
                    ' of the download name, so that concurrent downloads of the same file do not
                    ' collide in the shared folder.
                    Dim NBFICHERTMP As String = CarpetaTmp & DateTime.Now.ToString("yyyyMMddhhmmss_") & _Comunes.cUtilCadena.RamdomString(10) & NBFICHER.GetHashCode.ToString()

                    If DA.ExtractFichero(NBFICHERTMP) Then

                        ' The temporary copy is sent under the normalised display name; each unmet
                        ' condition above ends in a False return.
                        cUtilMisc.OpenFile(aP, NBFICHERTMP, NBFICHER)
                        Return True
                    End If


                End If

            End If

            Return False
        Catch ex As Exception
            cClaseBase.TrataErrorSTATIC(ex, aCom, "DownloadFileFromCampo")
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Ejecuta, si toca, el cálculo POSTBACK. En Mensaje, la razón del error o NOTHING
    ''' </summary>
    ''' <param name="cform"></param>
    ''' <param name="pPag"></param>
    ''' <param name="mensajeError"></param>
    ''' <returns>FALSE, si falla, pero es por error de precondiciones</returns>
    ''' <remarks></remarks>
    Public Shared Function ContinuarTrasEjecutarCalculoPostback(ByVal cform As cControlFormulario, ByVal pPag As System.Web.UI.Page, ByRef mensajeError As String) As Boolean

        ' An empty entry means there is nothing to run, and the caller may continue.
        Dim Parametro As Object = HttpContext.Current.Session("ParametroResultado")

        If _Comunes.cUtilCadena.IsNull(Parametro) Then
            Return True
        Else
            ' The entry is cleared before the functions run, so the same stored value is processed
            ' only once even if they fail.
            HttpContext.Current.Session("ParametroResultado") = Nothing

            Dim manager As cEjecutorDeFuncionesResultado_ParaUsarEnFormularios = New cEjecutorDeFuncionesResultado_ParaUsarEnFormularios(cform, pPag)


            Dim r As Boolean = manager.EjecutarFuncionesResultado(Parametro, mensajeError)

            ' A failure returns False only when it comes with a message. A failure without a
            ' message, like a success, returns the manager's Continuar flag.
            If r = False And _Comunes.cUtilCadena.IsNotNull(mensajeError) Then
                mensajeError = IIf(_Comunes.cUtilCadena.IsNull(mensajeError), "¬No se ha podido realizar la operación", mensajeError)
                Return r
            Else
                Return manager.Continuar
            End If

        End If

    End Function


End Class
