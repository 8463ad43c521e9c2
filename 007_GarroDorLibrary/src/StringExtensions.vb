Imports System.Runtime.CompilerServices

Public Module StringExtensions
    ''' <summary>
    ''' True when the regular expression pattern matches somewhere in input.
    ''' </summary>
    <Extension>
    Public Function Matches(input As String, pattern As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(input, pattern)
    End Function
End Module
