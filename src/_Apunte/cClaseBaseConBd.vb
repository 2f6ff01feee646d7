Namespace _Apunte

    ''' <summary>
    ''' Base of the classes that read and write the database of their common area.
    ''' </summary>
    Public Class cClaseBaseConBd
        Inherits cClaseBaseConCCom

        Public Sub New()
        End Sub

        Public Sub New(ByVal aCom As cComunArea)
            MyBase.New(aCom)
        End Sub

        Public ReadOnly Property BaseDatos As _Comunes.cbasedatos
            Get
                If MiCom Is Nothing Then Return Nothing
                Return MiCom.BaseDatos
            End Get
        End Property

    End Class

End Namespace
