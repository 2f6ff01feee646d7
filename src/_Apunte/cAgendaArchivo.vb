Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' A document attached to an activity (AGENDA_ARCHIVO, origin type 0 and the activity id as
    ''' origin; the content is kept in the row). Until it is stored, the file waits in the
    ''' temporary path it was uploaded to.
    ''' </summary>
    <Serializable()>
    Public Class cAgendaArchivo

        <NonSerialized()> Private ReadOnly pCom As cComunArea
        Private pId As String = String.Empty

        Public Property Nombre As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property Fecha As _Comunes.cALVAVEXFecha
        Public Property Tamano As Double
        ''' <summary>The contract of who added the file.</summary>
        Public Property IdContrato As Double
        Public Property QuienIncorporaNb As String = String.Empty
        Public Property QuienIncorporaApell As String = String.Empty
        Public Property TipoOrigen As Integer
        Public Property IdOrigen As String = String.Empty
        Public Property RutaArchivoTemporal As String = String.Empty
        ''' <summary>Changed in memory and still to be saved with the activity.</summary>
        Public Property Modificado As Boolean
        ''' <summary>To be removed when the activity is saved.</summary>
        Public Property MarcadoParaBorrar As Boolean

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
        End Sub

        ''' <summary>
        ''' The stored files of an origin (0: an activity), oldest first, keyed by id.
        ''' </summary>
        Friend Shared Function ArchivosXOrigen(ByVal aCom As cComunArea, ByVal aTipoOrigen As Integer, ByVal aIdOrigen As String) As Collection
            Dim Lista As New Collection
            Dim dt As DataTable = aCom.BaseDatos.Tabla("SELECT f.IdArchivo, f.TipoOrigen, f.IdOrigen, f.Nombre, f.Descripcion, f.Fecha, f.Tamano, f.IdContrato, e.Nombre AS NbIncorpora, e.Apellidos AS ApellIncorpora " _
                & "FROM AGENDA_ARCHIVO f LEFT JOIN VW_EMPLEADO e ON e.IdContrato = f.IdContrato " _
                & "WHERE f.TipoOrigen = @p0 AND f.IdOrigen = @p1 ORDER BY f.Fecha, f.IdArchivo", aTipoOrigen, aIdOrigen)
            For Each Fila As DataRow In dt.Rows
                Dim A As New cAgendaArchivo(aCom)
                A.pId = Convert.ToString(Fila("IdArchivo"))
                A.TipoOrigen = CInt(Fila("TipoOrigen"))
                A.IdOrigen = Convert.ToString(Fila("IdOrigen"))
                A.Nombre = Convert.ToString(Fila("Nombre"))
                A.Descripcion = Convert.ToString(Fila("Descripcion"))
                A.Fecha = New _Comunes.cALVAVEXFecha(If(IsDBNull(Fila("Fecha")), Nothing, CDate(Fila("Fecha"))))
                A.Tamano = If(IsDBNull(Fila("Tamano")), 0, CDbl(Fila("Tamano")))
                A.IdContrato = If(IsDBNull(Fila("IdContrato")), 0, CDbl(Fila("IdContrato")))
                A.QuienIncorporaNb = Convert.ToString(Fila("NbIncorpora")).Trim
                A.QuienIncorporaApell = Convert.ToString(Fila("ApellIncorpora")).Trim
                Lista.Add(A, A.pId)
            Next
            Return Lista
        End Function

        Public ReadOnly Property Id As String
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property EnBaseDeDatos As Boolean
            Get
                Return pId <> String.Empty
            End Get
        End Property

        Public ReadOnly Property QuienIncorporaNombrecompleto As String
            Get
                Return (QuienIncorporaNb & " " & QuienIncorporaApell).Trim
            End Get
        End Property

        ''' <summary>
        ''' Who added the file may remove it, and so may a super administrator.
        ''' </summary>
        Public ReadOnly Property PuedoborrarElArchivo As Boolean
            Get
                Return pCom.SUPERADMINISTRADOR OrElse IdContrato = pCom.MiContratoId
            End Get
        End Property

        ''' <summary>
        ''' Stores the uploaded file (its bytes read from RutaArchivoTemporal) and takes the id the
        ''' database gives it. False when it could not be stored.
        ''' </summary>
        Public ReadOnly Property Insert As Boolean
            Get
                Try
                    Dim Contenido As Byte() = IO.File.ReadAllBytes(RutaArchivoTemporal)
                    Dim FechaArchivo As Object = Nothing
                    If Fecha IsNot Nothing AndAlso Not Fecha.IsNothing Then FechaArchivo = CDate(Fecha.Fecha)
                    pId = Convert.ToString(pCom.BaseDatos.Escalar("INSERT INTO AGENDA_ARCHIVO (TipoOrigen, IdOrigen, Nombre, Descripcion, Fecha, Tamano, IdContrato, Contenido) " _
                        & "VALUES (@p0, @p1, @p2, @p3, COALESCE(@p4, LOCALTIMESTAMP), @p5, @p6, @p7) RETURNING IdArchivo",
                        TipoOrigen, IdOrigen, Nombre, If(Descripcion, String.Empty), FechaArchivo, CLng(Tamano), CInt(IdContrato), Contenido))
                    Modificado = False
                    Return True
                Catch ex As Exception
                    pCom.TrataError(ex.Message, "cAgendaArchivo.Insert", Nombre, False)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Removes the stored file; a file not yet stored has nothing to remove. False when the
        ''' removal failed.
        ''' </summary>
        Public ReadOnly Property Delete As Boolean
            Get
                Try
                    If EnBaseDeDatos Then pCom.BaseDatos.Ejecutar("DELETE FROM AGENDA_ARCHIVO WHERE IdArchivo = @p0", CInt(pId))
                    Return True
                Catch ex As Exception
                    pCom.TrataError(ex.Message, "cAgendaArchivo.Delete", pId, False)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Saves the description of a stored file.
        ''' </summary>
        Public Sub UpdateDesc()
            pCom.BaseDatos.Ejecutar("UPDATE AGENDA_ARCHIVO SET Descripcion = @p0 WHERE IdArchivo = @p1", If(Descripcion, String.Empty), CInt(pId))
            Modificado = False
        End Sub

        ''' <summary>
        ''' Writes the file to aRutaDestino: the stored content, or the temporary upload of a file
        ''' not yet stored. False when there is nothing to write.
        ''' </summary>
        Public Function ExtractFichero(ByVal aRutaDestino As String) As Boolean
            Try
                If Not EnBaseDeDatos Then
                    IO.File.Copy(RutaArchivoTemporal, aRutaDestino, True)
                    Return True
                End If
                Dim dt As DataTable = pCom.BaseDatos.Tabla("SELECT Contenido FROM AGENDA_ARCHIVO WHERE IdArchivo = @p0", CInt(pId))
                If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return False
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(aRutaDestino)))
                IO.File.WriteAllBytes(aRutaDestino, CType(dt.Rows(0)(0), Byte()))
                Return True
            Catch ex As Exception
                pCom.TrataError(ex.Message, "cAgendaArchivo.ExtractFichero", pId, False)
                Return False
            End Try
        End Function

    End Class

End Namespace
