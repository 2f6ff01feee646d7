Imports System.IO

Namespace _Apunte

    ''' <summary>
    ''' A file or image field. The form's table keeps the file's name in the field's column and
    ''' its content in column name + "datos" (and a signature in name + "firma"). A file chosen in
    ''' the page waits in the temporary folder until the form is saved.
    ''' </summary>
    Public Class cCatalogProcesoCampo_Archivo
        Inherits cCatalogProcesoCampo

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        ''' <summary>
        ''' The extensions allowed, separated by "," (property extensiones; images (the control
        ''' IMAGEN) and PDF fields allow theirs by default; empty: any that the program does not forbid).
        ''' </summary>
        Public ReadOnly Property ListaPermitidos As String
            Get
                Dim L As String = pPropiedadesAvanzadas.ItemValueSTR("extensiones", String.Empty).ToLowerInvariant.Replace(".", String.Empty).Replace(" ", String.Empty)
                If L <> String.Empty Then Return L
                Dim T As cCatalogFormularioTipoDatos = Tipo(False)
                If T IsNot Nothing Then
                    If T.TipoCampo = eTipoCampoformulario.PDF Then Return "pdf"
                    If T.CatalogTipoControl.ToUpperInvariant = "IMAGEN" Then Return "jpg,jpeg,png,gif,bmp"
                End If
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The largest file allowed, in Kb (property tamaniomaximo; negative: no limit).
        ''' </summary>
        Public ReadOnly Property LongitudMaxima As Double
            Get
                Return pPropiedadesAvanzadas.ItemValueDbl("tamaniomaximo", MiCom.Get_ConfigValue2DoubleValue("CONFIG_FILE_MAXSIZE_KB", -1))
            End Get
        End Property

        ''' <summary>
        ''' The file can be signed electronically (property firmaelectronica).
        ''' </summary>
        Public ReadOnly Property FirmaElectronica As Boolean
            Get
                Return pPropiedadesAvanzadas.ItemValueBool("firmaelectronica", False)
            End Get
        End Property

        ''' <summary>
        ''' Takes a file sent from the page: checks its kind and size, writes it to the temporary
        ''' folder and leaves it pending in the field's value (saved with the form, or at once
        ''' when the field saves automatically). Answers the temporary file's name; aError gets
        ''' the reason when the file is refused.
        ''' </summary>
        Public Function CargarFichero(ByVal aContenido As Stream, ByVal aNombreFichero As String, ByVal aExtension As String, ByVal aLongitud As Long, ByRef aError As String) As String
            Try
                Dim Ext As String = If(aExtension, String.Empty).Trim.TrimStart("."c).ToLowerInvariant
                If cUtilCadena.IsNull(Ext) Then Ext = Path.GetExtension(aNombreFichero).TrimStart("."c).ToLowerInvariant
                Dim Msg As String = String.Empty
                If MiCom.ComprobarSiFicheroEsDeUnTipoProhibido(aNombreFichero, Msg) Then
                    aError = If(cUtilCadena.IsNull(Msg), MiCom.GetWord("¬Tipo de fichero no permitido"), Msg)
                    Return String.Empty
                End If
                Dim Permitidos As String = ListaPermitidos
                If Not cUtilCadena.IsNull(Permitidos) AndAlso Not Permitidos.Split(","c).Contains(Ext) Then
                    aError = MiCom.GetWord("¬este campo solo admite") & ": " & Permitidos
                    Return String.Empty
                End If
                If LongitudMaxima >= 0 AndAlso aLongitud / 1024.0 > LongitudMaxima Then
                    aError = MiCom.GetWord("¬El archivo excede el tamaño máximo permitido para este campo") & " (" & LongitudMaxima.ToString & "Kb)"
                    Return String.Empty
                End If
                Dim Carpeta As String = MiCom.GetPhysycalTmpPath
                If Not Carpeta.EndsWith(Path.DirectorySeparatorChar.ToString) Then Carpeta &= Path.DirectorySeparatorChar
                Directory.CreateDirectory(Carpeta)
                Dim NombreTemporal As String = "UP_" & Guid.NewGuid.ToString("N") & If(Ext = String.Empty, String.Empty, "." & Ext)
                Using F As New FileStream(Carpeta & NombreTemporal, FileMode.CreateNew, FileAccess.Write)
                    aContenido.CopyTo(F)
                End Using

                Dim D As cDatoProcesoArchivo = TryCast(MiDatoProceso, cDatoProcesoArchivo)
                If D IsNot Nothing Then
                    D.ObjValor = aNombreFichero
                    D.SavedDataLength = CInt(Math.Min(aLongitud, Integer.MaxValue))
                    If Guardar_Automaticamente() AndAlso pFormulario IsNot Nothing AndAlso pFormulario.SaveASimpleValue(ColumnName) Then
                        D.SubirFichero(Carpeta & NombreTemporal)
                        D.RutaFicheroTemporal = String.Empty
                        D.NombreFicheroTemporal = String.Empty
                        D.Modificar = False
                        D.Borrar = False
                    Else
                        D.Borrar = False
                        D.Modificar = True
                        D.RutaFicheroTemporal = Carpeta & NombreTemporal
                        D.NombreFicheroTemporal = aNombreFichero
                        D.PrimeraCargaDelFichero = False
                        D.Marcar_HaCambiado()
                    End If
                End If
                Return NombreTemporal
            Catch ex As Exception
                aError = ex.Message
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
