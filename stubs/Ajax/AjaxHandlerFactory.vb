' Stand-in for Ajax.NET's request handler: a page's script posts to
' ajax/<Type>,<Assembly>.ashx?_method=<Name> with the arguments as form fields; the handler
' calls the Shared method marked <AjaxMethod> and answers its result as JSON.
Imports System.Reflection
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.SessionState

Namespace Ajax

    Public Class AjaxHandlerFactory
        Implements IHttpHandlerFactory

        Public Function GetHandler(context As HttpContext, requestType As String, url As String, pathTranslated As String) As IHttpHandler Implements IHttpHandlerFactory.GetHandler
            Dim typeName As String = IO.Path.GetFileNameWithoutExtension(Uri.UnescapeDataString(context.Request.Url.AbsolutePath))
            Dim t As Type = Type.GetType(typeName, False, True)
            If t Is Nothing Then Throw New HttpException(404, "Unknown type " & typeName)
            Dim m As MethodInfo = t.GetMethod(context.Request("_method"), BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
            Dim attr As AjaxMethodAttribute = If(m Is Nothing, Nothing, DirectCast(Attribute.GetCustomAttribute(m, GetType(AjaxMethodAttribute)), AjaxMethodAttribute))
            If attr Is Nothing Then Throw New HttpException(404, "No Ajax method " & context.Request("_method"))
            Return New MethodHandler(m)
        End Function

        Public Sub ReleaseHandler(handler As IHttpHandler) Implements IHttpHandlerFactory.ReleaseHandler
        End Sub

        ''' <summary>
        ''' Every method is given read-only session access here, whatever requirement its AjaxMethod
        ''' attribute names, because this stub ignores that argument; Ajax.NET sets the session
        ''' access from that requirement.
        ''' </summary>
        Private Class MethodHandler
            Implements IHttpHandler, IReadOnlySessionState

            Private ReadOnly pMethod As MethodInfo

            Public Sub New(m As MethodInfo)
                pMethod = m
            End Sub

            Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
                Get
                    Return False
                End Get
            End Property

            Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
                Dim pars As ParameterInfo() = pMethod.GetParameters()
                Dim args(pars.Length - 1) As Object
                For i As Integer = 0 To pars.Length - 1
                    Dim v As String = context.Request.Form(pars(i).Name)
                    args(i) = If(v Is Nothing, Nothing, Convert.ChangeType(v, pars(i).ParameterType))
                Next
                context.Response.ContentType = "application/json"
                context.Response.Write(New JavaScriptSerializer().Serialize(pMethod.Invoke(Nothing, args)))
            End Sub
        End Class
    End Class

End Namespace
