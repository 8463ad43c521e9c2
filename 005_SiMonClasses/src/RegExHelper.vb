' Regex helpers: one splits a "server:port" line into its parts, and the others return the first
' markup comment's text or strip every comment from a markup string.
Imports System.Text.RegularExpressions


Public Module RegExHelper

  Public Function ServerPortSplit(_line As String, ByRef _server As String, ByRef _port As Integer) As Boolean
    ' The greedy server group runs to the last colon that is followed by 2–5 digits, so
    ' "[::1]:8080" gives server "[::1]" and port 8080. The pattern is unanchored, so "host:123456"
    ' gives port 12345, and a one-digit port does not match.
    Dim regExObjectServerPort As New Regex("(?<server>.*):(?<port>\d{2,5})")
    If String.IsNullOrEmpty(_line) Then Return False

    Dim match As Match = regExObjectServerPort.Match(_line)
    If Not match.Success Then Return False

    Dim group = match.Groups("port")
    If group Is Nothing Then Return False
    If Not Integer.TryParse(group.Value, _port) Then Return False
    group = match.Groups("server")
    If group Is Nothing Then Return False
    _server = group.Value

    Return True

  End Function

  Public Function ExtractCommentContent(xaml As String) As String
    Dim commentPattern As String = "<!--(.*?)-->"

    ' Using RegexOptions.Singleline to make '.' match newlines as well
    Dim commentMatches As MatchCollection = Regex.Matches(xaml, commentPattern, RegexOptions.Singleline)

    If commentMatches.Count > 0 Then
      ' The non-greedy group stops at the first closing marker, and only the first comment is
      ' returned, trimmed.
      Return commentMatches(0).Groups(1).Value.Trim()
    End If

    Return String.Empty
  End Function

  Public Function RemoveComments(xaml As String) As String
    Dim commentPattern As String = "<!--.*?-->"

    ' Using RegexOptions.Singleline to make '.' match newlines as well
    Dim xamlWithoutComments As String = Regex.Replace(xaml, commentPattern, String.Empty, RegexOptions.Singleline)
    Return xamlWithoutComments
  End Function

End Module
