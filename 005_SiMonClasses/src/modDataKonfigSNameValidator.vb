' Checks names against a fixed pattern: a letter or underscore, then at least one more letter,
' digit, underscore or dot.
Imports System.Text.RegularExpressions

Public Module modDataKonfigSNameValidator

    Private Const _ValidSNamePattern As String = "^[A-Za-z_][A-Za-z0-9_\.]+$"

    Private ReadOnly _ValidSNameRegex As New Regex(_ValidSNamePattern)

    Public Function IsValidSName(dksname As String) As Boolean

        ' Null or blank input is rejected before the regex runs. Under the pattern, "a" fails
        ' because it needs at least two characters, while "a1" and "_x.y" pass.
        If String.IsNullOrWhiteSpace(dksname) Then Return False

        Return _ValidSNameRegex.IsMatch(dksname)

    End Function

End Module
