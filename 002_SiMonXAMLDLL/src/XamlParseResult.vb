''' <summary>
''' Holds a parse outcome: the parsed object, a success flag and any exception.
''' </summary>
Public Class XamlParseResult
    Public Property ParsedXaml As Object
    Public Property WasSuccessful As Boolean
    Public Property ParseException As Exception
End Class
