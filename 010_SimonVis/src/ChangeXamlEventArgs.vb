Imports SiMon_Languages

''' <summary>
''' Contains the information needed for a certain change of the xaml structure and declaration parts, in the most abstract way possible.
''' </summary>
Public Class ChangeXamlEventArgs
    Inherits EventArgs

    Public Sub New(targetschema As String, targetgrid As String, replaces As String())
        Me.TargetSchema = targetschema
        Me.TargetGrid = targetgrid
        Me.Replaces = replaces
    End Sub

    Public ReadOnly Property TargetSchema As String
    Public ReadOnly Property TargetGrid As String
    Public ReadOnly Property Replaces As String()

    Public Function GetReadableReplaces() As String
        ' No entries or a single entry counts as no replacements, since no pair can be formed.
        If Replaces Is Nothing OrElse Replaces.Length <= 1 Then Return Resources.no_replaces
        Dim n As Integer = Replaces.Length
        Dim sb As New System.Text.StringBuilder()
        Try
            ' Replaces holds pairs: an even index is the search text and the next entry is its
            ' replacement. For example, {"a","b","c"} gives "a -> b, c -> ".
            For i As Integer = 0 To n - 1 Step 2
                If i < n Then sb.Append(Replaces(i)).Append(" -> ")
                If i + 1 < n Then sb.Append(Replaces(i + 1)) Else sb.Append("")
                If i + 2 < n Then sb.Append(", ")
            Next
        Catch ex As Exception
            Return String.Join(", ", Replaces)
        End Try
        Return sb.ToString()
    End Function
End Class
