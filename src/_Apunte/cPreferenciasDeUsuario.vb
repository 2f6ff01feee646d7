Namespace _Apunte

    ''' <summary>
    ''' The preferences of the signed-in user that the pages remember (SYS_PREFERENCIAUSUARIO, by
    ''' the user's DNI): kept in the session under "PreferenciasDeUsuario"; each change is stored.
    ''' </summary>
    Public Class cPreferenciasDeUsuario

        Private ReadOnly pCom As cComunArea
        Private pDesplegarBifurcaciones As Boolean

        Public Sub New(ByVal aCom As cComunArea)
            pCom = aCom
            pDesplegarBifurcaciones = cListaDePropiedades.Texto2Bool(Leer("DESPLEGARBIFURCACIONES"), False)
        End Sub

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                Return pCom.BaseDatos
            End Get
        End Property

        Private Function Leer(ByVal aClave As String) As String
            Dim V As Object = pCom.BaseDatos.Escalar("SELECT VALOR FROM SYS_PREFERENCIAUSUARIO WHERE DNI = @p0 AND CLAVE = @p1", pCom.MiDNI, aClave)
            If V Is Nothing Then Return Nothing
            Return V.ToString
        End Function

        Private Sub Guardar(ByVal aClave As String, ByVal aValor As String)
            pCom.BaseDatos.Ejecutar("DELETE FROM SYS_PREFERENCIAUSUARIO WHERE DNI = @p0 AND CLAVE = @p1", pCom.MiDNI, aClave)
            pCom.BaseDatos.Ejecutar("INSERT INTO SYS_PREFERENCIAUSUARIO (DNI, CLAVE, VALOR) VALUES (@p0, @p1, @p2)", pCom.MiDNI, aClave, aValor)
        End Sub

        ''' <summary>
        ''' The menu of the branches of a process stays open (pinned).
        ''' </summary>
        Public Property DesplegarBifurcaciones As Boolean
            Get
                Return pDesplegarBifurcaciones
            End Get
            Set(ByVal value As Boolean)
                pDesplegarBifurcaciones = value
                Guardar("DESPLEGARBIFURCACIONES", If(value, "1", "0"))
            End Set
        End Property

    End Class

End Namespace
