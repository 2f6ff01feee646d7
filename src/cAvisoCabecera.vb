''' <summary>
''' Holds a notice text that CrearAviso turns into a server-side span control, setting it as inner
''' text so it is HTML-encoded when rendered.
''' </summary>
Public Class cAvisoCabecera
    Public Text As String

    Public Sub New(aText As String)
        Me.Text = aText
    End Sub

    Public Sub New()

    End Sub

    Public Function CrearAviso(Optional aId As String = "") As System.Web.UI.Control
        Dim uHtmlGenericControl_avisoCabecera As New System.Web.UI.HtmlControls.HtmlGenericControl("span")
        uHtmlGenericControl_avisoCabecera.ID = aId
        uHtmlGenericControl_avisoCabecera.InnerText = Me.Text
        Return uHtmlGenericControl_avisoCabecera
    End Function

End Class

Public Class cAUxAvisos


    ''' <summary>
    ''' Reads CONFIG_KEEPSESSIONALIVE in seconds with a default of 300 (5*60*1000/1000), then
    ''' multiplies by 1000 to give milliseconds; any exception falls back to 300000.
    ''' </summary>
    Public Shared Function TimeMsegAvisos(cCom As _Apunte.cComunArea) As Long

        Try
            Return cCom.Get_ConfigValue2LongValue("CONFIG_KEEPSESSIONALIVE", DEFAULTTIME_EN_MSG / 1000) * 1000

        Catch ex As Exception
            Return cAUxAvisos.DEFAULTTIME_EN_MSG

        End Try


    End Function

    Public Const DEFAULTTIME_EN_MSG As Integer = 5 * 60 * 1000
    Public Const MINTIME_EN_MSEG As Integer = 30000


End Class
