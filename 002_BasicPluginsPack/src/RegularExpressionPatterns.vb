''' <summary>
''' Declares the public class RegularExpressionPatterns, which defines no members of its own.
''' </summary>
Public Class RegularExpressionPatterns

End Class
