' Renders an image design element as a div holding an img whose source is a JPEG cached in the
' application's TmpFiles folder. AddControls_Generico first checks the visibility calculation,
' then positions and sizes the container and calls DownloadImagen, which creates the cached file
' only when it is missing. The stored file is extracted to a temporary "_Borrame" path, re-saved
' as JPEG at RutaServidor, and the temporary file is deleted. Responsive creation takes the schema
' path, which skips the DLDatos check; other modes take the database path, which needs a positive
' DLDatos and turns any exception into False. RutaServidor and RutaRelativaWeb build the same file
' name, so the server file and the browser URL match.
Imports _Apunte
Imports _Comunes

Public Class cControlElementoImagen
    Inherits cControlElementoDiseno
    Protected pExtensionImagen As String = ""
    Protected MyImagen As System.Web.UI.HtmlControls.HtmlImage = Nothing

    ''' <summary>
    ''' Created once per instance and cleared at the start of each build.
    ''' </summary>
    Protected Contenedor As New System.Web.UI.HtmlControls.HtmlGenericControl("div")


    Sub New(ByRef Pag As System.Web.UI.Page)
        MyBase.New(Pag)


    End Sub

    Public Overrides Sub AddControls_Generico(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, _
                                              Optional IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal Topleft As Integer = 0, Optional EsVisible As Boolean = True)
        Try


            Contenedor.Controls.Clear()
            ' Visibility is evaluated only when a non-blank onload calculation exists. If it
            ' yields false, nothing is added to Ctrl.
            If pElementoDiseno.Calculo_Onload IsNot Nothing AndAlso pElementoDiseno.Calculo_Onload.StrCalculo.Trim <> "" Then
                If Not Calculo2EsVisible() Then Exit Sub
            End If

            If Posicionar Then
                Contenedor.Style("position") = "absolute"
                Contenedor.Style("top") = (Me.ControlTop + TopBase) & "px"
                Contenedor.Style("left") = (Me.ControlLeft + Topleft) & "px"
            End If

            Contenedor.Style("width") = Me.ControlWidth & "px"
            Contenedor.Style("height") = Me.ControlHeight & "px"
            Contenedor.ID = "Img_" & Me.NombreControlUnico


            If DownloadImagen() Then
                ' A successful download gives the logo classes; a failed one gives the empty-logo
                ' class and no img.
                Contenedor.Attributes("class") = " PWCajaLogo PWCajaCampoImagen " & (" " & pElementoDiseno.CssClass_Actual & " ").Trim


                MyImagen = New System.Web.UI.HtmlControls.HtmlImage

                MyImagen.Style("width") = Me.ControlWidth & "px"
                MyImagen.Style("height") = Me.ControlHeight & "px"
                MyImagen.Src = RutaRelativaWeb
                Contenedor.Controls.Add(MyImagen)

                ' In responsive rendering the fixed sizes are dropped, so CSS decides the size.
                If ModoRenderizacion = cCatalogFormulario.eModoRenderizacion.Responsive Then
                    MyImagen.Style.Remove("width")
                    MyImagen.Style.Remove("height")
                    Contenedor.Style.Remove("width")
                    Contenedor.Style.Remove("height")
                End If
            Else
                Contenedor.Attributes("class") = " PWCajaLogoVacio PWCajaCampoImagen "
            End If

            If cUtilCadena.IsNotNull(ElementoDiseno.CssClass_Actual) Then
                Contenedor.Attributes("class") = Contenedor.Attributes("class") & " " & ElementoDiseno.CssClass_Actual
            End If

            Ctrl.Controls.Add(Contenedor)
            ' Visibility is applied after the container has been attached.
            CambiarModoVisible(EsVisible)
        Catch ex As Exception
            ' Exceptions judged to come from ViewState are ignored. Any other exception is passed
            ' to AddInfo2Exception with the element name.
            If Not p_Es_Excepcion_X_ViewState(ex) Then
                cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoElementoImagen.AddControls[" & NombreControl & "]")
            End If
        End Try
    End Sub


    Public Overrides Sub AddControls_ParaResponsive(ByRef Ctrl As System.Web.UI.Control, Optional SoloLectura As Boolean = False, Optional IncluirLabel As Boolean = True, Optional EsVisible As Boolean = True)
        ' The mode is set before the build, so DownloadImagen takes the schema path.
        pModoCreacion = eModoCreacionControl.Responsive


        AddControls_Generico(Ctrl, SoloLectura, False, IncluirLabel, , , EsVisible)
    End Sub

    Public Overrides Sub DimensionarControl_ProporcionesAbsolutas()
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()

    End Sub

    ''' <summary>
    ''' An existing file is reused as it is and is never rewritten while it exists.
    ''' </summary>
    Protected Function DownloadImagen_FromEsquemaXML() As Boolean
        Dim di As New System.IO.FileInfo(RutaServidor)

        If di.Exists Then
            Return True
        End If

        If Not pElementoDiseno.ExtractFichero(RutaServidor & "_Borrame") Then Return False

        Dim Imagen As System.Drawing.Image = System.Drawing.Image.FromFile(RutaServidor & "_Borrame")

        ' Image.FromFile keeps the source file locked until it is disposed, so disposal must come
        ' before the temporary file is deleted. Finally guarantees both steps even if Save fails.
        Try
            Imagen.Save(RutaServidor, System.Drawing.Imaging.ImageFormat.Jpeg)
        Finally
            Imagen.Dispose()
            System.IO.File.Delete(RutaServidor & "_Borrame")
        End Try
        Return True
    End Function
    Protected Function DownloadImagen() As Boolean
        If pModoCreacion = eModoCreacionControl.Responsive Then
            Return DownloadImagen_FromEsquemaXML()
        Else
            Return DownloadImagen_FromBD()
        End If

    End Function

    Protected Function DownloadImagen_FromBD() As Boolean

        Try
            ' A DLDatos of zero or less yields no image.
            If pElementoDiseno.DLDatos <= 0 Then
                Return False
            End If

            Dim di As New System.IO.FileInfo(RutaServidor)

            If di.Exists Then
                Return True
            End If

            If Not pElementoDiseno.ExtractFichero(RutaServidor & "_Borrame") Then Return False

            Dim Imagen As System.Drawing.Image = System.Drawing.Image.FromFile(RutaServidor & "_Borrame")

            Try
                Imagen.Save(RutaServidor, System.Drawing.Imaging.ImageFormat.Jpeg)
            Finally
                Imagen.Dispose()
                System.IO.File.Delete(RutaServidor & "_Borrame")
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ReadOnly Property RutaServidor() As String
        Get
            ' A backslash is added only when the physical path lacks one.
            Dim Ruta As String = pPag.Request.PhysicalApplicationPath & IIf(pPag.Request.PhysicalApplicationPath.EndsWith("\"), "", "\") & "TmpFiles\"

            ' For example, Id 7, DLDatos 12 and form "Alta.Cliente" give "7_12_Alta_Cliente.jpg".
            Return Ruta & CType(pElementoDiseno, cCatalogFormularioElementoGenerico).Id & "_" & pElementoDiseno.DLDatos.ToString & "_" & pElementoDiseno.NombreFormulario.Replace(".", "_") & ".jpg"
        End Get
    End Property

    ReadOnly Property RutaRelativaWeb() As String
        Get
            Return "./TmpFiles/" & CType(pElementoDiseno, cCatalogFormularioElementoGenerico).Id & "_" & pElementoDiseno.DLDatos.ToString & "_" & pElementoDiseno.NombreFormulario.Replace(".", "_") & ".jpg"
        End Get
    End Property

    Public Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        If Contenedor Is Nothing Then Exit Sub

        ' Hidden visibility keeps the container's space in the layout. pVisible records the new
        ' state.
        Contenedor.Style("visibility") = IIf(value, "visible", "hidden")

        pVisible = value
    End Sub
End Class
