Namespace _Apunte

    ''' <summary>
    ''' A report that a user keeps for JasperReports' visualize.js (JASPER_INFORME), as
    ''' JasperVisualize4Plan hands it out in JSON: its id, its name and its content (the design the
    ''' client saved; Nothing in the list of reports).
    ''' </summary>
    Public Class JasperVisualize4Plan_ReportInfo

        Public Property id As Integer
        Public Property name As String = String.Empty
        Public Property content As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal aId As Integer, ByVal aNombre As String, ByVal aContenido As String)
            id = aId
            name = aNombre
            content = aContenido
        End Sub

    End Class

End Namespace
