''' <summary>
''' Gives the icon URL for an area level by position in a one-entry list. Level 0 gets network.gif,
''' and any level past the end of the list falls back to the default folder image.
''' </summary>
Public Class cIconosAreas
    Public Const DEFAULTFOLDER As String = "pva_carpeta.gif"
    Public Enum eNivelesAreas
        Area1 = 0
    End Enum
    Private Shared Iconos As ArrayList

    Shared Sub New()
        RellenarColeccionDeIconos()
    End Sub

    Private Shared Sub RellenarColeccionDeIconos()
        Iconos = New ArrayList

        Iconos.Add("network.gif")
    End Sub


    Public Shared ReadOnly Property Url(ByVal Nivel As Integer, ByVal acom As _Apunte.cComunArea) As String
        Get
            If Iconos.Count > Nivel Then
                Return _Apunte.cAppIco.UrlIcoXNombre(CStr(Iconos.Item(Nivel)), acom)
            Else
                Return _Apunte.cAppIco.UrlIcoXNombre(DEFAULTFOLDER, acom)
            End If
        End Get

    End Property




End Class
