' Image field control: builds an outer div with a hidden upload panel and an img preview. The
' stored file is extracted to the temp folder via DownloadImagen. The preview is sized by
' AjustarTamañoImagen, which branches on absolute-position versus responsive rendering. Upload,
' delete and pre-render handlers keep the img src and display in step with the DatoArchivo
' Modificar/Borrar flags. Mouse-over script reveals the upload panel over the image.
' CreateControls must run before the handlers, because they use Img without a null check.
Option Strict Off
Imports System.Web.UI

Public Class cControlCampoImagen
    Inherits cControlCampoImagen_Base

    Protected ContenedorImagen As HtmlControls.HtmlGenericControl
    Protected Img As HtmlControls.HtmlGenericControl


    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
    End Sub

    Protected Overrides Function pGenerarNombreFicheroImagen() As String
        'Genera uno único
        Dim NombreFichero As String = "IMAGEN_" & MyBase.pGenerarNombreFicheroImagen & "_" & pDatoProceso.ToString()
        Return NombreFichero
    End Function

    Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional ByVal Posicionar As Boolean = True, Optional ByVal IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        'Para poder generar el control FileUpload, necesito que se muestre ahí el campo
        Try
            ' Without a form field nothing is built.
            If pCampoFormulario Is Nothing Then Exit Sub

            ' Clearing first makes rebuilds, such as the one in CambiarModoSoloLectura, replace
            ' the old children instead of duplicating them.
            ContenedorControlImagen.Controls.Clear()
            ContenedorControlImagen.ID = "CONTROLCAMPOIMAGEN_" & NombreControlUnico

            ContenedorImagen = New HtmlControls.HtmlGenericControl("div")

            ' The base builds the upload panel (Contenedor, LBNombre, Fup). It starts hidden and
            ' is revealed by the mouse-over script.
            MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            Me.Contenedor.Style.Item("display") = "none"
            If MiControlFormularioContenedor.ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.PosicionAbsoluta Then
                'En este modo de renderizado, le tenemos que reescribir  los estilos, si no nuestro formulario será muy feo
                If ControlWidth < 170 Then '(170= 100(imagen)+50(botón) + margenes
                    LBNombre.Style.Item("width") = IIf(Me.Editable, "115px", "150px")
                    Fup.Style.Item("width") = "150px"
                    Contenedor.Style.Item("width") = "170px"
                End If
            End If

            ' The upload panel is laid over the image's top-left corner, and z-index 200 keeps it
            ' above the preview.
            If Posicionar Then
                Me.Contenedor.Style.Item("position") = "absolute"
                Me.Contenedor.Style.Item("top") = "0px"
                Me.Contenedor.Style.Item("left") = "0px"
                Me.Contenedor.Style("z-index") = "200"
            End If
            ContenedorControlImagen.Controls.Add(Me.Contenedor)

            ' Explicit line breaks are only needed in flow layout that is not responsive.
            If Not Posicionar And Not ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Responsive Then ContenedorControlImagen.Controls.Add(cUtilMisc.fAux_SaltoLinea)

            Img = New HtmlControls.HtmlGenericControl("img")
            Img.ID = "CTRLIMAGEN_" & NombreControlUnico
            ' Alt text is the field's help text translated through MiCom.
            Img.Attributes("alt") = MiCom.GetWord(pCampoFormulario.Ayuda, Nothing)
            'la imagen está centrada, 
            'no tiene salto de línea ni al principio ni al final ni se puede fijar la posición 
            'la imagen (contenedor) no se dimensiona y si se dimensiona la imagen y el contenedor, la imagen cubre el contenedor.
            Img.Style.Item("margin") = "auto"
            ' Block display with auto margins centers the image horizontally.
            Img.Style.Item("display") = "block"


            'Seleccionar Imágen
            Dim SrcAux As String = String.Empty
            ' The preview is shown only if the stored file could be placed in the temp folder.
            If DownloadImagen() Then
                SrcAux = RutaRelativaWeb
            End If
            If SrcAux = String.Empty Then
                Img.Style.Item("display") = "none"
            Else
                ' The HsInf query is a URL-encoded hash of the file's MD5 plus the session id.
                ' Different content or session yields a different URL, so a cached copy of another
                ' image is not reused.
                Img.Attributes("src") = RutaRelativaWeb & "?HsInf=" & _Comunes.cUtilCadena.Str2URLEncode((DatoArchivo.MD5Hash & MiCom.MiSesionId).GetHashCode().ToString)
                AjustarTamañoImagen()
            End If

            ContenedorImagen.Controls.Add(Img)
            ContenedorImagen.Style.Item("width") = ControlWidth & "px"
            ContenedorImagen.Style.Item("height") = ControlHeight & "px"

            'Clase del control
            If _Comunes.cUtilCadena.IsNull(ContenedorImagen.Attributes.Item("class")) Then ContenedorImagen.Attributes.Item("class") = " PWCajaLogo " Else ContenedorImagen.Attributes.Item("class") = ContenedorImagen.Attributes.Item("class").Replace(" PWCajaLogo ", String.Empty) & "  PWCajaLogo "

            ' The ID must be set before PropiedadesVisibilidadControles, which bakes it into the
            ' mouse-over script.
            ContenedorImagen.ID = "DIVCTRLIMAGEN_" & NombreControlUnico


            Me.PropiedadesVisibilidadControles(Me.ContenedorControlImagen)
            ContenedorControlImagen.Controls.Add(ContenedorImagen)
            If Not Posicionar Then Me.ContenedorControlImagen.Controls.Add(cUtilMisc.fAux_SaltoLinea)
            If Posicionar Then
                ContenedorImagen.Style.Item("position") = "absolute"
                ContenedorImagen.Style.Item("top") = "0px"
                ContenedorImagen.Style.Item("left") = "0px"
                Me.ContenedorControlImagen.Style.Item("position") = "absolute"
                Me.ContenedorControlImagen.Style.Item("overflow") = "visible"
                ' + binds tighter than &, so offsets are summed first, e.g. ControlLeft 100 and
                ' LeftBase 20 give "120px".
                Me.ContenedorControlImagen.Style.Item("left") = ControlLeft + LeftBase & "px"
                Me.ContenedorControlImagen.Style.Item("top") = ControlTop + TopBase & "px"
                Me.ContenedorControlImagen.Style.Item("display") = "inline"
            End If
            ' Visibility is applied last so it covers everything just added.
            CambiarModoVisible(EsVisible)

        Catch ex As Exception
            cUtilMisc.MensajeAlert(ex, MiCom, String.Empty, _Apunte.cApunteGen.eTiposDeAlert.Excepcion, pPag, "MyBody")
        End Try

    End Sub

    ''' <summary>
    ''' For responsive layout, fixed sizes are dropped and the image box becomes a flex area 30px
    ''' shorter than the control (the header), e.g. ControlHeight 230 gives 200px. Mouse handlers
    ''' and the hidden display are removed, so the upload panel stays visible.
    ''' </summary>
    Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        ContenedorControlImagen.Style.Remove("width")
        ContenedorControlImagen.Style.Remove("height")
        ContenedorImagen.Style.Remove("width")
        ContenedorImagen.Style.Remove("height")
        ContenedorImagen.Style.Item("height") = (ControlHeight - 30) & "px"
        ContenedorImagen.Style.Item("display") = "flex"
        If Img IsNot Nothing Then Img.Style.Remove("width")
        If Img IsNot Nothing Then Img.Style.Remove("padding-top")
        ContenedorControlImagen.Attributes.Remove("onmouseover")
        ContenedorControlImagen.Attributes.Remove("onmouseout")
        Contenedor.Style.Remove("display")

    End Sub


    Protected Overrides Sub EstablecerReadOnlyEnPreRender(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.EstablecerReadOnlyEnPreRender(sender, e)
        'The Prerender event is raised after the Page object has created all controls that are required in order to render.
        'Mediante java activar la carga de imagen, si corresponde

        If DatoArchivo.Modificar Then
            ' src set with the ?HsInf query never equals the bare path, so a new upload always
            ' replaces it here.
            If Not Img.Attributes("src") = RutaRelativaWeb Then
                Img.Style.Item("display") = "block"
                Img.Attributes("src") = RutaRelativaWeb
                AjustarTamañoImagen()
            End If
        ElseIf DatoArchivo.Borrar Then
            Img.Style.Item("display") = "none"
        End If

    End Sub

    Protected Function AjustarTamañoImagen() As Boolean
        If ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Responsive Then
            Return AjustarTamañoImagen_Responsive()
        Else
            Return AjustarTamañoImagen_PA()
        End If
    End Function
    ''' <summary>
    ''' Fits the image to the control width first. If the resulting height overflows, it fits to
    ''' height instead. E.g. control 200x100, image 400x300: height 150 gives marginTop -25, so
    ''' height becomes 100 and width 133. Because the control is wider than tall and the image is
    ''' landscape, no height style is set.
    ''' </summary>
    Protected Function AjustarTamañoImagen_PA() As Boolean
        Try
            ' Loading the image also checks the file is a readable image; Using releases the file
            ' lock afterwards.
            Using original As System.Drawing.Image = System.Drawing.Image.FromFile(RutaServidor)
                Dim empalagoso As Boolean = ControlWidth > ControlHeight
                Dim horizontal As Boolean = original.Width > original.Height
                Dim NuevoAncho As Decimal = ControlWidth
                Dim NuevoAlto As Decimal = (ControlWidth * original.Height / original.Width)
                Dim marginTop As Decimal = (ControlHeight - NuevoAlto) / 2
                Dim marginLeft As Decimal = 0

                If (marginTop < 0) Then
                    NuevoAlto = ControlHeight
                    NuevoAncho = (ControlHeight * original.Width / original.Height)
                    marginTop = 0
                    marginLeft = (ControlWidth - NuevoAncho) / 2
                End If
                ' Truncation keeps whole pixels; e.g. control 100x200, image 100x50 gives
                ' padding-top 75px, width 100px and height 50px.
                Img.Style.Item("padding-top") = System.Math.Truncate(marginTop).ToString & "px"
                Img.Style.Item("width") = System.Math.Truncate(NuevoAncho).ToString & "px"

                If Not (empalagoso And horizontal) Then
                    Img.Style.Item("height") = System.Math.Truncate(NuevoAlto).ToString & "px"
                End If
            End Using
            Return True
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoImagen.AjustarTamañoImagen_PA", pPag, "MyBody")
            Return False
        End Try
    End Function

    Protected Function AjustarTamañoImagen_Responsive() As Boolean
        Try
            Using original As System.Drawing.Image = System.Drawing.Image.FromFile(RutaServidor)
                'Por no complicarme el calculo uso Responsive con flex, Imagen#Img
                'block-size: 100%
                'inline-size : 100%

                'object-fit : contain
                'Indico que el tamaño máximo de la imagen sea el de el div contenedor
                '100% del ancho confeccionado por css inferior 100%
                '(ControlHeight - 30) siendo la altura de la cabecera del componente 30
                Dim NuevoAncho As Decimal
                Dim horizontal As Boolean = original.Width > original.Height
                ' Landscape images also get width 100%. Both orientations are capped at the
                ' container width and at the control height minus the 30px header.
                If horizontal Then
                    NuevoAncho = ((ControlHeight - 30) * original.Width / original.Height)
                    Img.Style.Item("width") = "100%"
                    Img.Style.Item("max-height") = (ControlHeight - 30).ToString & "px"
                    Img.Style.Item("max-width") = "100%"
                Else
                    Img.Style.Item("max-height") = (ControlHeight - 30).ToString & "px"
                    Img.Style.Item("max-width") = "100%"
                End If
            End Using
            Return True
        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "cControlCampoImagen.AjustarTamañoImagen_Responsive", pPag, "MyBody")
            Return False
        End Try
    End Function

    Protected Sub PropiedadesVisibilidadControles(ByRef Ctrl As HtmlControls.HtmlControl)
        ' Passes the image box and upload panel IDs to the page script that shows and hides the
        ' panel.
        Ctrl.Attributes("onmouseover") = "javascript:MostrarFileUploadImagen('" & ContenedorImagen.ID & "','" & Me.Contenedor.ID & "');"
        Ctrl.Attributes("onmouseout") = "javascript:OcultarFileUploadImagen('" & Me.Contenedor.ID & "');"
    End Sub

    Protected Overrides Sub aFileUpload_OnChange(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            ' Stops here when the base upload fails, e.g. on a size error.
            If Not pFileUpload_OnChange_SubirFicheroAlServidor() Then Exit Sub
            'Si se produce error, de tamaño por ejemplo, se sale.
            If _Comunes.cUtilCadena.IsNull(RutaRelativaWeb) Then
                Img.Attributes("src") = String.Empty
                Img.Style.Item("display") = "none"
            Else
                If AjustarTamañoImagen() Then
                    Img.Attributes("src") = RutaRelativaWeb
                    Img.Style.Item("display") = "block"

                Else
                    ' A file that cannot be loaded as an image is deleted through the normal
                    ' delete path, using a dummy click at 0,0.
                    DeleteFile(sender, New System.Web.UI.ImageClickEventArgs(0, 0))
                End If
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, MiCom, "aFileUpload_OnChange[" & NombreControl & "]", pPag, "Mybody")
        End Try
    End Sub


    Protected Overrides Function pFileUpload_OnChange_SubirFicheroAlServidor() As Boolean
        ' The function name doubles as the result variable, holding the base upload result until
        ' the end.
        pFileUpload_OnChange_SubirFicheroAlServidor = MyBase.pFileUpload_OnChange_SubirFicheroAlServidor

        ' DirectCast throws if CampoArchivo is not a cCatalogProcesoCampo. For auto-saved fields
        ' the preview is reloaded from stored data with the hashed URL, unless a modification is
        ' still pending.
        If DirectCast(CampoArchivo, _Apunte.cCatalogProcesoCampo).Guardar_Automaticamente Then
            If pFileUpload_OnChange_SubirFicheroAlServidor AndAlso Not DatoArchivo.Modificar Then
                Dim SrcAux As String = String.Empty
                If DownloadImagen() Then
                    SrcAux = RutaRelativaWeb
                End If
                If SrcAux = String.Empty Then
                    Img.Style.Item("display") = "none"
                Else

                    Img.Attributes("src") = RutaRelativaWeb & "?HsInf=" & _Comunes.cUtilCadena.Str2URLEncode((DatoArchivo.MD5Hash & MiCom.MiSesionId).GetHashCode().ToString)
                    AjustarTamañoImagen()
                End If
            End If
        End If


        Return pFileUpload_OnChange_SubirFicheroAlServidor
    End Function


    Protected Overrides Sub DeleteFile(ByVal sender As Object, ByVal e As System.EventArgs) 'Boton Aceptar
        MyBase.DeleteFile(sender, e)
        ' After the base delete, the preview is cleared and hidden.
        Img.Attributes("src") = String.Empty
        Img.Style.Item("display") = "none"
    End Sub
    Overrides Sub CambiarModoVisible(ByVal value As Boolean)
        MyBase.CambiarModoVisible(value)
        ' Guard for a control created outside the page tree whose container is still Nothing.
        If ContenedorControlImagen Is Nothing Then Exit Sub 'Esto es para el caso en el que el control se inserta fuera del DOM al ser inicializado y apunta a nulo,
        ContenedorControlImagen.Visible = value
    End Sub

    Overrides Sub CambiarModoSoloLectura(ByVal value As Boolean)
        If ContenedorControlImagen Is Nothing Then Exit Sub 'Esto es para el caso en el que el control se inserta fuera del DOM al ser inicializado y apunta a nulo,
        ' A forced read-only control cannot be switched to editable.
        If ForzarSiempreSoloLectura And Not value Then Exit Sub
        If pCampoFormulario IsNot Nothing Then pCampoFormulario.Sololectura_ = value
        ' Rebuild only when the mode actually changes, reusing the layout arguments stored by the
        ' last build.
        If pSoloLectura <> value Then 'Modificamos modo
            ContenedorControlImagen.Controls.Clear()
            Me.CreateControls(value, pPosicionar, pIncluirLabel, pTopBase, pLeftBase, pVisible)
        End If

    End Sub


    Overrides Sub CambiarModoConError_(ByVal ConError As Boolean, ByVal MarcarTab As Boolean, ByVal NivelError As Integer)
        MyBase.CambiarModoConError_(ConError, MarcarTab, NivelError)
        If ContenedorImagen Is Nothing Then Exit Sub 'Esto es para el caso en el que el control se inserta fuera del DOM al ser inicializado y apunta a nulo,
        Dim Clase As String = ContenedorImagen.Attributes("class") : If Clase Is Nothing Then Clase = ""
        ' Removes the class for this error level and collapses double spaces, then re-adds it only
        ' when ConError is True, so repeated calls never stack it.
        Clase = Clase.Replace(Me.Item(NivelError), "").Replace("  ", " ")
        If ConError Then Clase &= " " & Me.Item(NivelError)
        ContenedorImagen.Attributes("class") = Clase
    End Sub

End Class
