Imports System.Data

Namespace _Apunte

    ''' <summary>
    ''' The catalogue of kinds of activity (CATALOGAGENDA): for each kind its name (a word to
    ''' translate), its icon and the minutes an activity of that kind takes when nobody says
    ''' otherwise. It is read once; cComunArea.CatalogAgenda holds it for the session.
    ''' </summary>
    <Serializable()>
    Public Class cCatalogAgenda

        <Serializable()>
        Private Class cTipo
            Public Nombre As String
            Public Icono As String
            Public Minutos As Integer
        End Class

        Private ReadOnly pTipos As New Dictionary(Of Integer, cTipo)

        Public Sub New(ByVal aBD As _Comunes.cbasedatos)
            For Each Fila As DataRow In aBD.Tabla("SELECT Tipo, Nombre, Icono, MinutosPredefinidos FROM CATALOGAGENDA").Rows
                Dim T As New cTipo
                T.Nombre = Convert.ToString(Fila("Nombre"))
                T.Icono = Convert.ToString(Fila("Icono"))
                T.Minutos = If(IsDBNull(Fila("MinutosPredefinidos")), 0, CInt(Fila("MinutosPredefinidos")))
                pTipos(CInt(Fila("Tipo"))) = T
            Next
        End Sub

        ''' <summary>
        ''' The name (word to translate) of kind aTipo; the kind's own name when the catalogue
        ''' lacks it.
        ''' </summary>
        Public Function Nombre(ByVal aTipo As eCatalogAgenda) As String
            If pTipos.ContainsKey(CInt(aTipo)) Then Return pTipos(CInt(aTipo)).Nombre
            Return "¬" & aTipo.ToString
        End Function

        ''' <summary>
        ''' The address of the icon of kind aTipo (empty when it has none).
        ''' </summary>
        Public Function UrlIconoXTipo(ByVal aTipo As eCatalogAgenda, ByVal aCom As cComunArea) As String
            If Not pTipos.ContainsKey(CInt(aTipo)) Then Return String.Empty
            Return cAppIco.UrlIcoXId(pTipos(CInt(aTipo)).Icono, aCom)
        End Function

        ''' <summary>
        ''' The minutes an activity of kind aTipo takes by default (0 when the kind has none).
        ''' </summary>
        Public Function MinutosPredefinidosXtipo(ByVal aTipo As eCatalogAgenda) As Integer
            If Not pTipos.ContainsKey(CInt(aTipo)) Then Return 0
            Return pTipos(CInt(aTipo)).Minutos
        End Function

    End Class

End Namespace
