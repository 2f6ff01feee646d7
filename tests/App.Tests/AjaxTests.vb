Imports System.IO
Imports System.Web
Imports Xunit

Public Class AjaxTests

    Private Shared Function CallAjax(url As String, query As String) As String
        Dim w As New StringWriter()
        Dim ctx As New HttpContext(New HttpRequest("x.ashx", "http://127.0.0.1/" & url, query), New HttpResponse(w))
        Dim factory As New Ajax.AjaxHandlerFactory()
        factory.GetHandler(ctx, "POST", url, Nothing).ProcessRequest(ctx)
        Return w.ToString()
    End Function

    <Fact>
    Public Sub J32_HolaMundo_answers_a_page_script_call()
        Assert.Equal("""Hola mundo""", CallAjax("ajax/cAjaxAux,App.ashx", "_method=HolaMundo"))
    End Sub

    <Fact>
    Public Sub A_method_without_the_attribute_is_refused()
        Dim ex = Assert.Throws(Of HttpException)(Function() CallAjax("ajax/cAjaxAux,App.ashx", "_method=ToString"))
        Assert.Equal(404, ex.GetHttpCode())
    End Sub

End Class
