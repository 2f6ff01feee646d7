' Stand-in for Ajax.NET (namespace Ajax): the attribute that marks a Shared method as callable
' from a page's script, and the session access that the method asks for (read-only, the only one
' the program asks for).
Namespace Ajax

    Public Enum HttpSessionStateRequirement
        Read
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class AjaxMethodAttribute
        Inherits Attribute

        Public Sub New(requirement As HttpSessionStateRequirement)
        End Sub
    End Class

End Namespace
