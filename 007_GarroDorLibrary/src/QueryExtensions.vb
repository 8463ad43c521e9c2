' Builds comma-separated lists of single-quoted SQL literals from names, doubling any embedded
' quote; for example a'b and c become 'a''b','c'.
Imports System.Runtime.CompilerServices
Imports System.Text

Public Module QueryExtensions

    <Extension()>
    Public Sub AppendSNameForQuery(builder As StringBuilder, sname As String)
        ' A comma is added only when the builder already holds text, and Nothing is appended as
        ' ''.
        If builder.Length > 0 Then builder.Append(","c)
        builder.Append("'"c).Append(If(sname, "").Replace("'", "''")).Append("'"c)
    End Sub

    <Extension()>
    Public Function AppendSNamesForQuery(snames As List(Of String)) As String
        Dim lStringBuilder = New StringBuilder()
        For Each sname In snames
            ' Blank names are dropped, so an empty or all-blank list yields an empty string.
            If String.IsNullOrWhiteSpace(sname) Then Continue For
            If lStringBuilder.Length > 0 Then lStringBuilder.Append(","c)
            lStringBuilder.Append("'"c).Append(sname.Replace("'", "''")).Append("'"c)
        Next
        Return lStringBuilder.ToString()
    End Function

End Module
