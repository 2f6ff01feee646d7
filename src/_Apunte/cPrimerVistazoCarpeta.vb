Namespace _Apunte

    ''' <summary>
    ''' A folder of the first glance (TIPO 'C'): it only groups the folders and attributes that hang
    ''' from it (Inferiores). The tree leaves out a folder with nothing inside.
    ''' </summary>
    Public Class cPrimerVistazoCarpeta
        Inherits cPrimerVistazoItem

        Public Sub New(ByVal aCom As cComunArea, ByVal aFila As System.Data.DataRow)
            MyBase.New(aCom, aFila, PREFIJO_CARPETA)
        End Sub

    End Class

End Namespace
