Imports System.Data
Imports System.Data.Common
Imports System.Diagnostics

Namespace _Comunes

    ''' <summary>
    ''' One connection to the database, with the statements, queries and transactions the program
    ''' runs on it. Every statement is written to the debug buffer (debug), which several
    ''' connections of one session may share.
    ''' </summary>
    Public Class cbasedatos

        ''' <summary>
        ''' The debug buffer read by the step debugger: items wait here until Extract takes them.
        ''' While paused, nothing new is recorded.
        ''' </summary>
        Public Class cDebug
            Private ReadOnly pItems As New Queue(Of CDebugItem)
            Private pPausado As Boolean

            Public Sub Add(ByVal aItem As CDebugItem)
                SyncLock pItems
                    If Not pPausado Then pItems.Enqueue(aItem)
                End SyncLock
            End Sub

            Public Function Extract() As CDebugItem
                SyncLock pItems
                    If pItems.Count = 0 Then Return Nothing
                    Return pItems.Dequeue()
                End SyncLock
            End Function

            Public Sub Clear()
                SyncLock pItems
                    pItems.Clear()
                End SyncLock
            End Sub

            Public Sub Pause()
                pPausado = True
            End Sub

            Public Sub Continuar()
                pPausado = False
            End Sub
        End Class

        Private ReadOnly pConexionString As cConexionString
        Private pConexion As DbConnection
        Private pTransaccion As DbTransaction
        Private pUltimoError As String = String.Empty

        Public Property debug As cDebug = New cDebug()

        Protected Sub New(ByVal aConexionString As cConexionString)
            pConexionString = aConexionString
        End Sub

        ''' <summary>
        ''' The connection object for the kind of server that the connection string names. SQL Server
        ''' is served by PostgreSQL here; Oracle has no provider on this machine.
        ''' </summary>
        Public Shared Function GetApropiateBDObject(ByVal aConexionString As cConexionString) As cbasedatos
            Return New cbasedatos(aConexionString)
        End Function

        Public ReadOnly Property ConnectionString As cConexionString
            Get
                Return pConexionString
            End Get
        End Property

        Public ReadOnly Property TipoConexion As enumtipoconexion
            Get
                Return pConexionString.TipoConexion
            End Get
        End Property

        Public ReadOnly Property ultimoerror As String
            Get
                Return pUltimoError
            End Get
        End Property

        Public ReadOnly Property Estado As ConnectionState
            Get
                If pConexion Is Nothing Then Return ConnectionState.Closed
                Return pConexion.State
            End Get
        End Property

        Public Function Abrir() As Boolean
            Try
                If pConexion Is Nothing Then
                    If TipoConexion = enumtipoconexion.Oracle Then Throw New NotSupportedException("Oracle")
                    pConexion = New Npgsql.NpgsqlConnection(pConexionString.ToString())
                End If
                If pConexion.State <> ConnectionState.Open Then
                    pConexion.Open()
                    cCierreDeConexiones.Anotar(Me)
                End If
                Return True
            Catch ex As Exception
                pUltimoError = ex.Message
                Return False
            End Try
        End Function

        Public Sub Cerrar()
            If pConexion IsNot Nothing Then pConexion.Close()
        End Sub

        ''' <summary>
        ''' Opens the connection again when it was closed or broken.
        ''' </summary>
        Public Sub ReAbrir()
            If pConexion IsNot Nothing AndAlso pConexion.State <> ConnectionState.Open Then
                pConexion.Close()
            End If
            Abrir()
        End Sub

        Public Sub begintransaction()
            Abrir()
            pTransaccion = pConexion.BeginTransaction()
        End Sub

        Public Sub committransaction()
            If pTransaccion IsNot Nothing Then pTransaccion.Commit()
            pTransaccion = Nothing
        End Sub

        Public Sub rollbacktransaction()
            If pTransaccion IsNot Nothing Then pTransaccion.Rollback()
            pTransaccion = Nothing
        End Sub

        ''' <summary>
        ''' A command on the open connection. SQL written for SQL Server passes through the T-SQL
        ''' translation first; values go in as parameters @p0, @p1, … (a value that is a DbParameter
        ''' goes as it is, its type with it).
        ''' </summary>
        Public Function NuevoComando(ByVal aSQL As String, ByVal aValores As Object(), Optional ByVal aTimeOut As Integer = -1) As DbCommand
            If Estado <> ConnectionState.Open Then Abrir()
            Dim cmd As DbCommand = pConexion.CreateCommand()
            cmd.Transaction = pTransaccion
            cmd.CommandText = If(TipoConexion = enumtipoconexion.SQLServer, SqlServer.cTraductorTSQL.Traducir(aSQL), aSQL)
            If aTimeOut > 0 Then cmd.CommandTimeout = aTimeOut
            If aValores IsNot Nothing Then
                For i As Integer = 0 To aValores.Length - 1
                    Dim Dado As DbParameter = TryCast(aValores(i), DbParameter)
                    Dim p As DbParameter = If(Dado Is Nothing, cmd.CreateParameter(), CType(CType(Dado, ICloneable).Clone(), DbParameter))
                    p.ParameterName = "p" & i
                    If Dado Is Nothing Then p.Value = If(aValores(i), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Runs aAccion on a command, recording it in the debug buffer with its time and error.
        ''' On error ultimoerror keeps the message and the exception goes on.
        ''' </summary>
        Private Function Registrar(Of T)(ByVal aSQL As String, ByVal aTipo As CDebugItem.eTipoCodigo, ByVal aInfo As String, ByVal aAccion As Func(Of T)) As T
            Dim reloj As Stopwatch = Stopwatch.StartNew()
            Dim inicio As Date = Date.Now
            Try
                Dim r As T = aAccion()
                debug?.Add(New CDebugItem(aTipo, aSQL, aInfo, inicio, CInt(reloj.ElapsedMilliseconds), String.Empty))
                Return r
            Catch ex As Exception
                pUltimoError = ex.Message
                debug?.Add(New CDebugItem(aTipo, aSQL, aInfo, inicio, CInt(reloj.ElapsedMilliseconds), ex.Message))
                Throw
            End Try
        End Function

        Public Function Tabla(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As DataTable
            Return TablaConTipo(aSQL, CDebugItem.eTipoCodigo.SQL, String.Empty, -1, aValores)
        End Function

        Public Function TablaConTipo(ByVal aSQL As String, ByVal aTipo As CDebugItem.eTipoCodigo, ByVal aInfo As String, ByVal aTimeOut As Integer, ByVal aValores() As Object) As DataTable
            Return Registrar(aSQL, aTipo, aInfo,
                Function()
                    Using cmd As DbCommand = NuevoComando(aSQL, aValores, aTimeOut)
                        Using rd As DbDataReader = cmd.ExecuteReader()
                            Dim dt As New DataTable()
                            dt.Load(rd)
                            Return dt
                        End Using
                    End Using
                End Function)
        End Function

        Public Function Escalar(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As Object
            Return Registrar(aSQL, CDebugItem.eTipoCodigo.SQL, String.Empty,
                Function()
                    Using cmd As DbCommand = NuevoComando(aSQL, aValores)
                        Dim r As Object = cmd.ExecuteScalar()
                        Return If(r Is DBNull.Value, Nothing, r)
                    End Using
                End Function)
        End Function

        Public Function Ejecutar(ByVal aSQL As String, ByVal ParamArray aValores() As Object) As Integer
            Return EjecutarConTipo(aSQL, CDebugItem.eTipoCodigo.Command, String.Empty, -1, aValores)
        End Function

        Private Function EjecutarConTipo(ByVal aSQL As String, ByVal aTipo As CDebugItem.eTipoCodigo, ByVal aInfo As String, ByVal aTimeOut As Integer, ByVal aValores() As Object) As Integer
            Return Registrar(aSQL, aTipo, aInfo,
                Function()
                    Using cmd As DbCommand = NuevoComando(aSQL, aValores, aTimeOut)
                        Return cmd.ExecuteNonQuery()
                    End Using
                End Function)
        End Function

        ''' <summary>
        ''' Runs a statement as given (its SQL stays as written). An error is kept in ultimoerror
        ''' and thrown.
        ''' </summary>
        Public Sub EjecutarComando(ByVal aSQL As String, Optional ByVal aTimeOut As Integer = -1, Optional ByVal aEnTransaccion As Boolean = False, Optional ByVal aTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.Command, Optional ByVal aInfo As String = "")
            EjecutarConTipo(aSQL, aTipo, aInfo, aTimeOut, Nothing)
        End Sub

        ''' <summary>
        ''' Calls a stored procedure (a PostgreSQL function returning rows) with named parameters,
        ''' and answers its rows.
        ''' </summary>
        Public Function EjecutarPA(ByVal aNombreProc As String, ByVal aParametros As Dictionary(Of String, Object), Optional ByVal aTipo As CDebugItem.eTipoCodigo = CDebugItem.eTipoCodigo.ninguno, Optional ByVal aInfo As String = "", Optional ByVal aTimeOut As Integer = -1) As cSelect_
            Dim nombres As New List(Of String)
            Dim valores As New List(Of Object)
            If aParametros IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In aParametros
                    nombres.Add(kv.Key.TrimStart("@"c) & " => @p" & valores.Count)
                    valores.Add(kv.Value)
                Next
            End If
            Dim sql As String = "SELECT * FROM " & aNombreProc & "(" & String.Join(", ", nombres) & ")"
            Return New cSelect_(Me, TablaConTipo(sql, aTipo, aInfo, aTimeOut, valores.ToArray()))
        End Function

        ''' <summary>
        ''' Reads a binary column of one row (aWhere: " WHERE …", or the id column when aDestino is
        ''' a file name and the last step wrote the id). When aDestino is a String it is the file
        ''' the bytes are written to; otherwise it receives the bytes. False when no row has them.
        ''' </summary>
        Public Function LeerArchivo(ByVal aTabla As String, ByVal aCampo As String, ByVal aWhere As String, ByRef aDestino As Object, Optional ByVal aTimeOut As Integer = -1) As Boolean
            Try
                Dim where As String = If(aWhere.TrimStart().StartsWith("WHERE", StringComparison.OrdinalIgnoreCase), aWhere, " WHERE " & aWhere)
                Dim dt As DataTable = TablaConTipo("SELECT " & aCampo & " FROM " & aTabla & " " & where, CDebugItem.eTipoCodigo.SQL, "LeerArchivo", aTimeOut, Nothing)
                If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return False
                Dim bytes As Byte() = CType(dt.Rows(0)(0), Byte())
                If TypeOf aDestino Is String Then
                    IO.File.WriteAllBytes(CStr(aDestino), bytes)
                Else
                    aDestino = bytes
                End If
                Return True
            Catch ex As Exception
                pUltimoError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The database server's clock.
        ''' </summary>
        Public Function Now() As Date
            Return CDate(Escalar("SELECT LOCALTIMESTAMP"))
        End Function

        Public Function ExisteColumna(ByVal aColumna As String, ByVal aTabla As String) As Boolean
            Return CInt(Escalar("SELECT COUNT(*) FROM information_schema.columns WHERE table_name = lower(@p0) AND column_name = lower(@p1)", aTabla, aColumna)) > 0
        End Function

        Public Function ExisteVista(ByVal aVista As String) As Boolean
            Return CInt(Escalar("SELECT COUNT(*) FROM information_schema.views WHERE table_name = lower(@p0)", aVista)) > 0
        End Function

        Public Function IsValidColumnName(ByVal aNombre As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(If(aNombre, String.Empty), "^[A-Za-z_][A-Za-z0-9_]{0,62}$")
        End Function

        Public Function IsValidTableName(ByVal aNombre As String) As Boolean
            Return IsValidColumnName(aNombre)
        End Function

        Public Function NewQueryGenerator() As cQueryGen
            Return New cQueryGen(Me)
        End Function

    End Class

End Namespace
