' Shows an image field by copying its stored file into the application's TmpFiles folder and
' pointing a relative web path at it. NombreFicheroParacontrolWeb picks the file name, and
' RutaRelativaWeb and RutaServidor both build their paths from it. DownloadImagen writes the file
' there once and records its MD5. AddControls_Generico puts the optional label and the image
' container into the parent control.
Imports System.Web.UI

Public Class cControlCampoImagen_Base
    Inherits cControlCampoSelectorArchivos

    Protected ContenedorControlImagen As HtmlControls.HtmlGenericControl 'Div para el control completo 


    Public Sub New(ByRef P As System.Web.UI.Page)
        MyBase.New(P)
        ContenedorControlImagen = New HtmlControls.HtmlGenericControl("div")
    End Sub

    ''' <summary>
    ''' Adds the uploaded file's extension to the base temporary name, for example a base name plus
    ''' ".png".
    ''' </summary>
    Protected Overrides Function pTmpfile() As String
        Dim Extension As New IO.FileInfo(Fup.FileName)
        pTmpfile = MyBase.pTmpfile & Extension.Extension
    End Function

    Public Overridable ReadOnly Property NombreFicheroParacontrolWeb() As String
        Get
            ' The checks run in order: deletion gives no image, then a pending upload uses its
            ' temporary file name (a path ending in abc.jpg gives "abc.jpg"), then an empty value
            ' gives no image, and only then is a stored name generated.
            If DatoArchivo.Borrar Then Return String.Empty
            If DatoArchivo.Modificar AndAlso Not _Comunes.cUtilCadena.IsNull(DatoArchivo.RutaFicheroTemporal) Then
                Dim FichUpload As New IO.FileInfo(DatoArchivo.RutaFicheroTemporal)
                Return FichUpload.Name
            End If
            If pDatoProceso.ObjValor Is Nothing Then Return String.Empty
            If pDatoProceso.ObjValor.ToString = String.Empty Then Return String.Empty
            Return pGenerarNombreFicheroImagen()
        End Get
    End Property

    Protected Overridable Function pGenerarNombreFicheroImagen() As String 'Cuidadin con esta función!!! solo se utiliza al final y en los limpiar archivos temporales
        'Genera uno único
        Dim NombreFichero As String = NombreControlUnico & "_" & pPag.Session.SessionID.GetHashCode.ToString()
        NombreFichero = Math.Abs(NombreFichero.GetHashCode).ToString()
        Return NombreFichero
    End Function

    Public ReadOnly Property RutaRelativaWeb() As String
        Get
            If _Comunes.cUtilCadena.IsNull(NombreFicheroParacontrolWeb) Then Return String.Empty
            Return "./TmpFiles/" & NombreFicheroParacontrolWeb
        End Get
    End Property
    Public ReadOnly Property RutaServidor() As String
        Get
            Dim RutaDestino As String = GetPhysycalPath()
            ' When no name applies, this is just the TmpFiles folder path.
            Return RutaDestino & NombreFicheroParacontrolWeb
        End Get
    End Property
    Protected Friend Overrides Function GetPhysycalPath() As String
        ' The host's separator is added only when missing, e.g. /app becomes /app/TmpFiles/.
        Dim ServerPath As String = pPag.Request.PhysicalApplicationPath + IIf(pPag.Request.PhysicalApplicationPath.EndsWith(IO.Path.DirectorySeparatorChar), "", IO.Path.DirectorySeparatorChar) & "TmpFiles" & IO.Path.DirectorySeparatorChar
        Return ServerPath
    End Function

    Protected Function DownloadImagen() As Boolean
        Try
            If _Comunes.cUtilCadena.IsNull(NombreFicheroParacontrolWeb) Then Return False

            Dim F As New IO.FileInfo(RutaServidor)
            ' Once the file has been extracted, later requests reuse the copy on disk instead of
            ' extracting again.
            If F.Exists And (Not DatoArchivo.PrimeraCargaDelFichero) Then Return True

            If DatoArchivo.ExtractFichero(RutaServidor) Then
                ' The MD5 is taken from the copy just written, and the first-load flag is cleared
                ' so the reuse check above applies next time.
                DatoArchivo.MD5Hash = _Comunes.cUtilTmpFiles.checkMD5(RutaServidor)
                DatoArchivo.PrimeraCargaDelFichero = False
                Return True
            End If

            Return False
        Catch ex As Exception
            ' Any exception is reported as a page alert and turned into False, so callers only see
            ' failure.
            cUtilMisc.MensajeAlert(ex, MiCom, "cControlCampoImagen.DownloadImagen", _Apunte.cApunteGen.eTiposDeAlert.Excepcion, pPag, "MyBody")
            Return False
        End Try
    End Function

    Overrides Sub AddControls_Generico(ByRef Ctrl As Control, Optional SoloLectura As Boolean = False, Optional Posicionar As Boolean = True, Optional IncluirLabel As Boolean = True, Optional TopBase As Integer = 0, Optional LeftBase As Integer = 0, Optional EsVisible As Boolean = True)
        Try
            ' The controls are created before the label and container are added, so the label
            ' comes first in the parent.
            CreateControls(SoloLectura, Posicionar, IncluirLabel, TopBase, LeftBase, EsVisible)
            If IncluirLabel Then
                Ctrl.Controls.Add(fAux_CrearLabel(Posicionar, TopBase, LeftBase, EsVisible, ""))
            End If
            Ctrl.Controls.Add(ContenedorControlImagen)
            ' A line break is added only for unpositioned, non-responsive layouts; positioned
            ' controls and responsive mode need none.
            If Not Posicionar And Not ModoRenderizacion = _Apunte.cCatalogFormulario.eModoRenderizacion.Responsive Then fAux_SaltoLinea(Ctrl)
        Catch ex As Exception
            ' Exceptions that p_Es_Excepcion_X_ViewState recognises get no extra information.
            If Not p_Es_Excepcion_X_ViewState(ex) Then cUtilMisc.AddInfo2Exception(Me, ex, "cControlCampoImagen.AddControls[" & NombreControl & "]")
        End Try

    End Sub

End Class
