Imports System.IO
Imports System.Web.UI

Namespace _Comunes

    Public Class cUtilHTML

        ''' <summary>
        ''' El HTML que genera el control ya construido.
        ''' </summary>
        Public Shared Function RenderControl(ByVal Control As Control) As String
            Using sw As New StringWriter
                Using hw As New HtmlTextWriter(sw)
                    Control.RenderControl(hw)
                End Using
                Return sw.ToString
            End Using
        End Function

    End Class

End Namespace
