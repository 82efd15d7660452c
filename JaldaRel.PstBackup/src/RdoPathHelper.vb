''' <summary>
''' Declares a public class that has no members or behaviour.
''' </summary>
Public Class RdoPathHelper
End Class
