Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The value of a file or image field: the form's column keeps the file's name (ObjValor) and
    ''' WF_ARCHIVOCAMPO its content, by the form's table, the column and the record. While the
    ''' user works on the form a new file waits in a temporary file (RutaFicheroTemporal,
    ''' Modificar) or a removal waits (Borrar) until the form is saved.
    ''' </summary>
    Public Class cDatoProcesoArchivo
        Inherits cDatoProceso

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea, ByVal aCampo As cCatalogProcesoCampo)
            MyBase.New(aCom, aCampo)
        End Sub

        ''' <summary>Whether the field has no value.</summary>
        Public ReadOnly Property IsNull As Boolean
            Get
                Return SinValor()
            End Get
        End Property

        ''' <summary>A removal of the stored file waits for the form to be saved.</summary>
        Public Property Borrar As Boolean

        ''' <summary>A new file (RutaFicheroTemporal) waits for the form to be saved.</summary>
        Public Property Modificar As Boolean

        ''' <summary>The MD5 of the file last extracted, to tell the browser's copy from a new one.</summary>
        Public Property MD5Hash As String = String.Empty

        ''' <summary>The name the user gave the waiting file, and where it waits.</summary>
        Public Property NombreFicheroTemporal As String = String.Empty
        Public Property RutaFicheroTemporal As String = String.Empty

        ''' <summary>True until the stored file has been extracted once for the page.</summary>
        Public Property PrimeraCargaDelFichero As Boolean = True

        ''' <summary>The length of the last file uploaded, in bytes.</summary>
        Public Property SavedDataLength As Integer

        ''' <summary>
        ''' The record whose file this is: the form's current one unless another is given (a row
        ''' of a subform).
        ''' </summary>
        Public Shadows Property IdRegistroDatos As String
            Get
                Return MyBase.IdRegistroDatos
            End Get
            Set(ByVal value As String)
                pIdRegistroDatos = value
            End Set
        End Property

        Private ReadOnly Property Tabla As String
            Get
                Dim F As cCatalogFormulario = MiFormularioDelCampo
                If F Is Nothing Then Return String.Empty
                Return If(F.TablaDatos, String.Empty).ToLowerInvariant
            End Get
        End Property

        Private ReadOnly Property Columna As String
            Get
                Return fColumnName.ToLowerInvariant
            End Get
        End Property

        ''' <summary>Marks the field as changed by a new file.</summary>
        Public Sub Marcar_HaCambiado()
            Modificar = True
            Borrar = False
        End Sub

        ''' <summary>
        ''' Writes the stored file of the record to aRutaDestino. False when the record has none.
        ''' </summary>
        Public Function ExtractFichero(ByVal aRutaDestino As String) As Boolean
            Try
                Dim Contenido As Object = MiCom.BaseDatos.Escalar("SELECT CONTENIDO FROM WF_ARCHIVOCAMPO WHERE TABLA = @p0 AND COLUMNA = @p1 AND IDREGISTRO = @p2", Tabla, Columna, IdRegistroDatos)
                If Contenido Is Nothing Then Return False
                Dim Carpeta As String = IO.Path.GetDirectoryName(aRutaDestino)
                If Not String.IsNullOrEmpty(Carpeta) AndAlso Not IO.Directory.Exists(Carpeta) Then IO.Directory.CreateDirectory(Carpeta)
                IO.File.WriteAllBytes(aRutaDestino, CType(Contenido, Byte()))
                Return True
            Catch ex As Exception
                TrataError(ex, "ExtractFichero", aRutaDestino)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stores aOrigen (the bytes, a file's path or a stream) as the record's file, under the
        ''' name in ObjValor, replacing the one it had.
        ''' </summary>
        Public Function SubirFichero(ByVal aOrigen As Object) As Boolean
            Dim Bytes As Byte()
            If TypeOf aOrigen Is Byte() Then
                Bytes = CType(aOrigen, Byte())
            ElseIf TypeOf aOrigen Is IO.Stream Then
                Dim S As IO.Stream = CType(aOrigen, IO.Stream)
                If S.CanSeek Then S.Position = 0
                Using M As New IO.MemoryStream
                    S.CopyTo(M)
                    Bytes = M.ToArray
                End Using
            ElseIf aOrigen IsNot Nothing Then
                Bytes = IO.File.ReadAllBytes(aOrigen.ToString)
            Else
                Bytes = New Byte() {}
            End If
            Dim Hash As String
            Using Md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Hash = BitConverter.ToString(Md5.ComputeHash(Bytes)).Replace("-", String.Empty).ToLowerInvariant
            End Using
            Dim Nombre As String = If(IsNull, "Archivo", ObjValor.ToString)
            MiCom.BaseDatos.Ejecutar("INSERT INTO WF_ARCHIVOCAMPO (TABLA, COLUMNA, IDREGISTRO, NOMBRE, TAMANO, MD5, FECHA, IDCONTRATO, CONTENIDO) " _
                & "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, LOCALTIMESTAMP, @p6, @p7) " _
                & "ON CONFLICT (TABLA, COLUMNA, IDREGISTRO) DO UPDATE SET NOMBRE = EXCLUDED.NOMBRE, TAMANO = EXCLUDED.TAMANO, MD5 = EXCLUDED.MD5, " _
                & "FECHA = EXCLUDED.FECHA, IDCONTRATO = EXCLUDED.IDCONTRATO, CONTENIDO = EXCLUDED.CONTENIDO",
                Tabla, Columna, IdRegistroDatos, Nombre, CLng(Bytes.Length), Hash, CInt(MiCom.MiContratoId), Bytes)
            SavedDataLength = Bytes.Length
            MD5Hash = Hash
            PrimeraCargaDelFichero = True
            Return True
        End Function

        ''' <summary>
        ''' Removes the record's stored file; the field is left without a value.
        ''' </summary>
        Public Sub BorrarFichero()
            MiCom.BaseDatos.Ejecutar("DELETE FROM WF_ARCHIVOCAMPO WHERE TABLA = @p0 AND COLUMNA = @p1 AND IDREGISTRO = @p2", Tabla, Columna, IdRegistroDatos)
            ObjValor = Nothing
            MD5Hash = String.Empty
        End Sub

        ''' <summary>
        ''' Gives the stored file the name aNombre, in the field and in the form's record.
        ''' </summary>
        Public Sub CambiarNombre(ByVal aNombre As String)
            ObjValor = aNombre
            MiCom.BaseDatos.Ejecutar("UPDATE WF_ARCHIVOCAMPO SET NOMBRE = @p3 WHERE TABLA = @p0 AND COLUMNA = @p1 AND IDREGISTRO = @p2", Tabla, Columna, IdRegistroDatos, aNombre)
            Dim F As cCatalogFormulario = MiFormularioDelCampo
            If F IsNot Nothing AndAlso Not cUtilCadena.IsNull(IdRegistroDatos) Then F.SaveASimpleValue(fColumnName)
        End Sub

    End Class

End Namespace
