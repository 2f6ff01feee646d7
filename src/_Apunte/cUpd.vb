Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The updates of the database. SYS_VERSION keeps the version of the database
    ''' (VERSION_BBDD_PLANWEB); SYS_UPD_SCRIPT holds the update scripts, each for one data model
    ''' (DATAMODEL 1 or 2; 0 for both). A script is pending when it is mandatory and newer than the
    ''' version, or optional and never run well.
    ''' </summary>
    Public Class cUpd

        Public Const CLAVE_VERSION As String = "VERSION_BBDD_PLANWEB"

        Private ReadOnly pBD As _Comunes.cbasedatos
        Private ReadOnly pDataModel As enum_DatamodelVersion

        Public Sub New(ByVal aBD As _Comunes.cbasedatos, ByVal aDataModel As enum_DatamodelVersion)
            pBD = aBD
            pDataModel = aDataModel
        End Sub

        ''' <summary>
        ''' The version of the database; 0 when it has none yet.
        ''' </summary>
        Public ReadOnly Property Check_VERSION_BBDD_PLANWEB As Long
            Get
                Dim V As Object = pBD.Escalar("SELECT VERSION FROM SYS_VERSION WHERE CLAVE = @p0", CLAVE_VERSION)
                If V Is Nothing Then Return 0
                Return CLng(V)
            End Get
        End Property

        Public Sub Set_VERSION_BBDD_PLANWEB(ByVal Version As Long)
            If pBD.Ejecutar("UPDATE SYS_VERSION SET VERSION = @p1 WHERE CLAVE = @p0", CLAVE_VERSION, Version) = 0 Then
                pBD.Ejecutar("INSERT INTO SYS_VERSION (CLAVE, VERSION) VALUES (@p0, @p1)", CLAVE_VERSION, Version)
            End If
        End Sub

        ''' <summary>
        ''' The pending scripts of the data model, oldest first. With RegistrarComprobacion the time
        ''' of this check is kept in SYS_VERSION. An error gives an empty list and MensajeError.
        ''' </summary>
        Public Function CheckAll(ByRef MensajeError As String, ByVal RegistrarComprobacion As Boolean) As List(Of cScript)
            Dim Lista As New List(Of cScript)
            Try
                Dim Version As Long = Check_VERSION_BBDD_PLANWEB
                Dim Dt As DataTable = pBD.Tabla(
                    "SELECT S.NOMBRE, S.DESCRIPCION, S.FVERSION, S.OPCIONAL, S.SQL FROM SYS_UPD_SCRIPT S" &
                    " WHERE S.DATAMODEL IN (0, @p0)" &
                    " AND ((NOT S.OPCIONAL AND S.FVERSION > @p1)" &
                    "  OR (S.OPCIONAL AND NOT EXISTS (SELECT 1 FROM SYS_UPD_EJECUCION E WHERE E.NOMBRE = S.NOMBRE AND E.OK)))" &
                    " ORDER BY S.FVERSION, S.NOMBRE", CInt(pDataModel), Version)
                For Each R As DataRow In Dt.Rows
                    Lista.Add(New cScript(CStr(R("NOMBRE")), If(IsDBNull(R("DESCRIPCION")), CStr(R("NOMBRE")), CStr(R("DESCRIPCION"))),
                                          CLng(R("FVERSION")), CBool(R("OPCIONAL")), If(IsDBNull(R("SQL")), String.Empty, CStr(R("SQL")))))
                Next
                If RegistrarComprobacion Then
                    If pBD.Ejecutar("UPDATE SYS_VERSION SET FCOMPROBACION = CURRENT_TIMESTAMP WHERE CLAVE = @p0", CLAVE_VERSION) = 0 Then
                        pBD.Ejecutar("INSERT INTO SYS_VERSION (CLAVE, VERSION, FCOMPROBACION) VALUES (@p0, @p1, CURRENT_TIMESTAMP)", CLAVE_VERSION, Version)
                    End If
                End If
            Catch ex As Exception
                MensajeError = ex.Message
                Lista.Clear()
            End Try
            Return Lista
        End Function

    End Class

End Namespace
