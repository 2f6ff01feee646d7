Namespace _Apunte

    ''' <summary>
    ''' A branch as the web services give it (cResultadoBifurcaciones): its id, text (translated
    ''' and without icon), help, and whether it asks for a confirmation or an answer.
    ''' </summary>
    Public Class cXMLSer_CatalogProcesoRespuesta

        Public Id As String = String.Empty
        Public Texto As String = String.Empty
        Public MsjAyuda As String = String.Empty
        Public ConfirmarAvanceFase As Boolean
        Public MsjConfirm As String = String.Empty
        Public PedirRespuesta As Boolean
        Public IdFaseDestino As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal aRespuesta As cCatalogProcesoRespuesta)
            Dim Com As cComunArea = aRespuesta.MiCom
            Id = aRespuesta.Id
            Texto = Com.GetWord(cUtilCaracteresEspeciales.QuitarIndicadorDeIcono(aRespuesta.Texto))
            MsjAyuda = If(String.IsNullOrEmpty(aRespuesta.MsjAyuda), String.Empty, Com.GetWord(aRespuesta.MsjAyuda))
            ConfirmarAvanceFase = aRespuesta.ConfirmarAvanceFase
            MsjConfirm = If(String.IsNullOrEmpty(aRespuesta.Msjconfirm), String.Empty, Com.GetWord(aRespuesta.Msjconfirm))
            PedirRespuesta = aRespuesta.PedirRespuesta
            IdFaseDestino = aRespuesta.IdFaseDestino
        End Sub

    End Class

End Namespace
