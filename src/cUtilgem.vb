''' <summary>
''' Declares a public class that has no members and does nothing.
''' </summary>
Public Class cUtilgem
End Class
