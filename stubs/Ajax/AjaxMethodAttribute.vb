' Stand-in for Ajax.NET (namespace Ajax): the attribute that marks a Shared method as callable
' from a page's script, and the session access that the method asks for.
Namespace Ajax

    Public Enum HttpSessionStateRequirement
        None
        Read
        ReadWrite
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class AjaxMethodAttribute
        Inherits Attribute

        Public ReadOnly Property SessionState As HttpSessionStateRequirement

        Public Sub New()
            Me.New(HttpSessionStateRequirement.None)
        End Sub

        Public Sub New(requirement As HttpSessionStateRequirement)
            SessionState = requirement
        End Sub
    End Class

End Namespace
