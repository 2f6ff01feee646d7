Namespace _Apunte

    ''' <summary>
    ''' One update script of the database (a row of SYS_UPD_SCRIPT): its name, the description
    ''' shown to the user, the version it brings the database to (Fversion), whether it is optional,
    ''' and its SQL. Execute runs it and records the run in SYS_UPD_EJECUCION.
    ''' </summary>
    Public Class cScript

        Public ReadOnly Property Nombre As String
        Public ReadOnly Property Descripcion As String
        Public ReadOnly Property Fversion As Long
        Public ReadOnly Property Opcional As Boolean
        Public ReadOnly Property Sql As String

        Private pOk As Boolean = False

        Public Sub New(ByVal aNombre As String, ByVal aDescripcion As String, ByVal aFversion As Long, ByVal aOpcional As Boolean, ByVal aSql As String)
            Nombre = aNombre
            Descripcion = aDescripcion
            Fversion = aFversion
            Opcional = aOpcional
            Sql = aSql
        End Sub

        ''' <summary>
        ''' True once Execute has run the script without error.
        ''' </summary>
        Public ReadOnly Property Ok As Boolean
            Get
                Return pOk
            End Get
        End Property

        ''' <summary>
        ''' Runs the SQL of the script as one statement (it may hold several, separated by ";").
        ''' On error Ok stays False and MensajeError has the error. Every run, good or bad, is
        ''' recorded.
        ''' </summary>
        Public Sub Execute(ByVal aBD As _Comunes.cbasedatos, ByRef MensajeError As String)
            pOk = False
            Try
                aBD.Ejecutar(Sql)
                pOk = True
            Catch ex As Exception
                MensajeError = ex.Message
            End Try
            Try
                aBD.Ejecutar("INSERT INTO SYS_UPD_EJECUCION (NOMBRE, FECHA, OK, ERROR) VALUES (@p0, CURRENT_TIMESTAMP, @p1, @p2)",
                             Nombre, pOk, If(pOk, String.Empty, MensajeError))
            Catch ex As Exception
                If pOk Then MensajeError = ex.Message
            End Try
        End Sub

    End Class

End Namespace
