' Renders a file-upload field as an embedded PDF viewer, an HTML object element placed after the
' base control's container inside ContenedorControlImagen. CreateControls builds the viewer and
' uses DownloadImagen to decide whether it starts hidden or points at RutaRelativaWeb. The upload,
' delete and pre-render handlers later show, hide or repoint that same PDFViewer field. Because
' those handlers all use PDFViewer, CreateControls must have run first on the same instance.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Imports _Comunes

Imports _Comunes.cUtilCadena
Imports _Apunte
Imports _Apunte.cCatalogProcesoCampo
Imports _Apunte.cCatalogFormulario
Imports _Apunte.cCatalogFormularioElementoDiseno

''' <summary>
''' Specialises the image field base for PDF content: the base supplies upload, download and
''' file-state handling, and this class manages only the viewer element and its layout.
''' </summary>
Public Class cControlCampoImagen_PDF
    Inherits cControlCampoImagen_Base
    '*** Datos globales
    Protected PDFViewer As HtmlControls.HtmlGenericControl


    Public Sub New(ByRef P As Page)
        MyBase.New(P)
    End Sub

    Protected Overrides Function pGenerarNombreFicheroImagen() As String
        ' Adds "PDF_" in front of the base name and the process value's text after it, so a base
        ' name "X" with value "12" becomes "PDF_X_12".
        Dim ficheroBASE As String = "PDF_" & MyBase.pGenerarNombreFicheroImagen & "_" & Me.pDatoProceso.ToString
        Return ficheroBASE
    End Function

    Public Overrides Sub CreateControls(Optional ByVal SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional ByVal TopBase As Integer = 0, Optional ByVal LeftBase As Integer = 0, Optional ByVal EsVisible As Boolean = True)
        Try
            ' With no form field there is nothing to render, so the wrapper is left untouched.
            If Me.pCampoFormulario Is Nothing Then Exit Sub


            ' Clearing first keeps a repeated call from stacking a second viewer and container
            ' into the same wrapper.
            Me.ContenedorControlImagen.Controls.Clear()
            Me.ContenedorControlImagen.ID = "CONTROLCAMPOIMAGEN_" & Me.NombreControlUnico
            Me.ContenedorControlImagen.Attributes("class") = " PWControlSelectorDeArchivosVisor pdf "

            MyBase.CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)

            ' The base call may position Contenedor absolutely; removing those styles lets it flow
            ' inside the wrapper, which carries the position instead.
            Me.Contenedor.Style.Remove("position")
            Me.Contenedor.Style.Remove("top")
            Me.Contenedor.Style.Remove("left")

            ' Narrow fields are widened to a 470px minimum so the name and upload box fit. For
            ' example, ControlWidth 300 gives a 470px container, a 450px upload box, and a name
            ' label of 415px when editable or 450px when not.
            If Me.ControlWidth < 470 Then
                Me.LBNombre.Style("width") = IIf(Me.Editable, "415px", "450px")
                Me.Fup.Style("width") = "450px"
                Me.Contenedor.Style("width") = "470px"
            End If

            Me.ContenedorControlImagen.Controls.Add(Me.Contenedor)

            Me.PDFViewer = New HtmlGenericControl("object")
            Me.PDFViewer.ID = "CTRLIMAGEN_" & Me.NombreControlUnico
            Me.PDFViewer.Attributes("alt") = Me.MiCom.GetWord(Me.pCampoFormulario.Ayuda)

            Me.PDFViewer.Style("margin") = "auto"
            Me.PDFViewer.Style("display") = "block"
            Me.PDFViewer.Style("width") = Me.ControlWidth & "px"
            ' Thirty pixels of the field height are left for the upload row, so ControlHeight 400
            ' gives a 370px viewer.
            Me.PDFViewer.Style("height") = CStr(Me.ControlHeight - 30) & "px"

            Me.PDFViewer.Attributes("type") = "application/pdf"

            'Calcular si tendra imagen...
            Dim ImageSrcActual As String = String.Empty
            ' Only a successful download yields a path; otherwise the viewer is hidden and gets no
            ' data URL.
            If Me.DownloadImagen() Then
                ImageSrcActual = Me.RutaRelativaWeb
            End If

            If ImageSrcActual = String.Empty Then
                Me.PDFViewer.Style("display") = "none"
            Else
                ' The HsInf value is derived from the file's MD5 hash joined with the session id,
                ' so a different file or session normally produces a different URL.
                Me.PDFViewer.Attributes("data") = Me.RutaRelativaWeb & "?HsInf=" & Str2URLEncode((Me.DatoArchivo.MD5Hash & Me.MiCom.MiSesionId).GetHashCode.ToString)
            End If

            Me.ContenedorControlImagen.Controls.Add(Me.PDFViewer)

            ' Absolute mode places the wrapper at the field coordinates plus the offsets, so
            ' ControlLeft 100 and LeftBase 20 give left 120px. Flow layout outside responsive mode
            ' adds a line break after it instead.
            If Posicionar Then
                Me.ContenedorControlImagen.Style("position") = "absolute"
                Me.ContenedorControlImagen.Style("overflow") = "visible"
                Me.ContenedorControlImagen.Style("left") = CStr(ControlLeft + LeftBase) & "px"
                Me.ContenedorControlImagen.Style("top") = CStr(ControlTop + TopBase) & "px"
                Me.ContenedorControlImagen.Style("display") = "inline"
            ElseIf Me.ModoRenderizacion <> cCatalogFormulario.eModoRenderizacion.Responsive Then
                Me.ContenedorControlImagen.Controls.Add(cUtilMisc.fAux_SaltoLinea())
            End If

            Me.CambiarModoVisible(EsVisible)

        Catch ex As Exception
            ' Errors go to the shared handler and are not rethrown to the caller.
            cClaseBase.TrataErrorSTATIC(ex, Me.MiCom, "cControlCampoImagen_PDF.CreateControls")

        End Try
    End Sub

    Protected Overrides Sub EstablecerReadOnlyEnPreRender(ByVal sender As Object, ByVal e As EventArgs)
        ' When the file is marked for modification and the viewer's data differs from the plain
        ' RutaRelativaWeb, the viewer is shown again on the plain path. This is the case after
        ' CreateControls appended the HsInf query. A file marked for deletion is hidden instead.
        MyBase.EstablecerReadOnlyEnPreRender(sender, e)
        If Me.DatoArchivo.Modificar Then
            If Me.PDFViewer.Attributes("data") <> Me.RutaRelativaWeb Then
                'Le damos al campo nuevo fichero o a cancelar...
                Me.PDFViewer.Style("display") = "block"
                Me.PDFViewer.Attributes("data") = Me.RutaRelativaWeb
            End If
        ElseIf Me.DatoArchivo.Borrar Then
            'El estado pasa a ser Quiere borrarlo
            Me.PDFViewer.Style("display") = "none"
        End If
    End Sub

    Protected Overrides Sub aFileUpload_OnChange(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The overridden upload step runs first and may already repoint the viewer; if it
            ' fails, the viewer is left as it was.
            If Not Me.pFileUpload_OnChange_SubirFicheroAlServidor Then Exit Sub

            ' This assignment overwrites what the upload step set, so after a successful upload
            ' the data attribute holds the plain path without the HsInf query.
            If IsNull(Me.RutaRelativaWeb) Then
                Me.PDFViewer.Attributes.Item("data") = String.Empty
                Me.PDFViewer.Style.Item("display") = "none"
            Else
                'Hay fichero temporal
                Me.PDFViewer.Attributes.Item("data") = Me.RutaRelativaWeb
                Me.PDFViewer.Style.Item("display") = "block"
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, Me.MiCom, "aFileUpload_OnChange[" & Me.NombreControl & "]", Me.pPag)
        End Try
    End Sub

    Protected Overrides Function pFileUpload_OnChange_SubirFicheroAlServidor() As Boolean
        ' The base upload result is returned unchanged. The viewer is refreshed here only when the
        ' field saves automatically, the upload succeeded and the file is not marked for
        ' modification.
        Dim res As Boolean = MyBase.pFileUpload_OnChange_SubirFicheroAlServidor
        If CType(Me.CampoArchivo, cCatalogProcesoCampo).Guardar_Automaticamente() Then
            If res AndAlso Not Me.DatoArchivo.Modificar Then
                'Hemos seleccionado un fichero...
                Dim ImageSrcActual As String = String.Empty
                If Me.DownloadImagen() Then
                    ImageSrcActual = Me.RutaRelativaWeb
                End If

                ' A failed download also clears the type attribute, which the success branch sets
                ' back to application/pdf.
                If ImageSrcActual = String.Empty Then
                    Me.PDFViewer.Style("display") = "none"
                    Me.PDFViewer.Attributes("type") = String.Empty
                Else
                    Me.PDFViewer.Attributes("data") = Me.RutaRelativaWeb & "?HsInf=" & Str2URLEncode((Me.DatoArchivo.MD5Hash & Me.MiCom.MiSesionId).GetHashCode.ToString)
                    Me.PDFViewer.Attributes.Item("type") = "application/pdf"

                End If
            End If
        End If

        Return res

    End Function

    Protected Overrides Sub DeleteFile(ByVal sender As Object, ByVal e As System.EventArgs)
        ' After the base removes the file, the viewer loses its URL and is hidden so the old
        ' document is no longer shown.
        MyBase.DeleteFile(sender, e)
        Me.PDFViewer.Attributes.Item("data") = String.Empty
        Me.PDFViewer.Style.Item("display") = "none"
    End Sub

    Public Overrides Sub DimensionarControl_Responsive()
        MyBase.DimensionarControl_Responsive()
        ' Responsive layout replaces the fixed pixel width set in CreateControls with the full
        ' width of the parent.
        Me.PDFViewer.Style("width") = "100%"
    End Sub

End Class
