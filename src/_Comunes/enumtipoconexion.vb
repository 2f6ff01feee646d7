Namespace _Comunes

    ''' <summary>
    ''' The kind of database server. SQLServer is served here by PostgreSQL (Npgsql), with the
    ''' T-SQL of the given SQL translated on its way (stubs/SqlServer).
    ''' </summary>
    Public Enum enumtipoconexion
        SQLServer
        Oracle
        PostgreSQL
    End Enum

End Namespace
