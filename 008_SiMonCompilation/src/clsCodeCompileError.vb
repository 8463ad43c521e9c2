' Describes a failed compilation: the code exactly as it was compiled, the Roslyn diagnostics, and
' the separator used to split that code into lines. The line list is built on first use and then
' cached.
Imports Microsoft.CodeAnalysis

Public Class clsCodeCompileError

    Private ReadOnly _LazyCompiledCodeLines As Lazy(Of List(Of String))
    Public ReadOnly Property CompiledCode As String
    Public ReadOnly Property LineSeparator As String
    Public ReadOnly Property Errors As New List(Of Diagnostic)

    Public Function GetCompiledCodeLines() As List(Of String)
        Return _LazyCompiledCodeLines.Value
    End Function

    Public Sub New(compiledCode As String, errors As List(Of Diagnostic), lineSeparator As String)
        _CompiledCode = compiledCode
        _Errors = errors
        _LineSeparator = lineSeparator
        ' Lazy runs the split only the first time GetCompiledCodeLines is called. Every later call
        ' returns the same list instance.
        _LazyCompiledCodeLines = New Lazy(Of List(Of String))(
            Function()
                ' StringSplitOptions.None keeps empty entries, so positions match the source
                ' lines. For example, "a", blank, "b" joined by the separator gives three items.
                Dim result As String() = compiledCode.Split(lineSeparator, StringSplitOptions.None)
                Dim lines As List(Of String)
                If result Is Nothing Then
                    lines = Nothing
                Else
                    lines = result.ToList
                End If
                If lines Is Nothing Then
                    lines = New List(Of String)
                End If
                Return lines
            End Function)
    End Sub
End Class
