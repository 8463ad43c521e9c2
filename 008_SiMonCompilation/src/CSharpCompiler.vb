''' <summary>
''' Declares a public class with no members, so it holds no state and does nothing.
''' </summary>
Public Class CSharpCompiler

End Class
