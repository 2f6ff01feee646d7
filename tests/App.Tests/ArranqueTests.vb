' Smoke tests against the running site. Each named .asmx service must answer its description page.
' The /ajax page-script handler must run a method marked for script calls and refuse one that is
' not.
Imports Xunit

Public Class ArranqueTests

    <Theory>
    <InlineData("Service")>
    <InlineData("WSagenda")>
    <InlineData("WSPlan")>
    <InlineData("WSAspx")>
    <InlineData("WSGantt")>
    <InlineData("WSInvoxToPLAN")>
    <InlineData("ajxtooltnod")>
    <InlineData("JasperVisualize4Plan")>
    <InlineData("ajxtool")>
    <InlineData("ajxtoolDesigner")>
    <InlineData("ajxtoolResponsive")>
    Public Sub J1_each_web_service_answers_its_description(ByVal aServicio As String)
        ' Requested with no method, an .asmx URL answers the service's help page, whose text
        ' carries the class name followed by "Web Service".
        Dim html As String = [Get]("/" & aServicio & ".asmx")
        Assert.Contains(aServicio & " Web Service", html)
    End Sub

    <Fact>
    Public Sub J32_HolaMundo_answers_a_page_script_call()
        ' The expected text keeps its quotes because the method's result arrives as a JSON string.
        Assert.Equal("""Hola mundo""", Post("/ajax/cAjaxAux,App.ashx?_method=HolaMundo", "", False))
    End Sub

    <Fact>
    Public Sub J32_a_method_without_the_Ajax_attribute_is_refused()
        Assert.DoesNotContain("Hola", Post("/ajax/cAjaxAux,App.ashx?_method=ToString", "", False))
    End Sub

End Class
