' Pairs a loaded framework element and its timestamp with the include names it contains.
Imports System.Windows

Public Class CachedSchema

    Public Property LoadedElement As FrameworkElement

    Public Property Timestamp As DateTime

    Public ReadOnly Property ContainedIncludes As New HashSet(Of String)

    ''' <summary>
    ''' Copies into the existing set, so the read-only set instance stays the same.
    ''' </summary>
    Public Sub UpdateIncludes(includes As HashSet(Of String))
        ContainedIncludes.Clear()
        For Each _include As String In includes
            ContainedIncludes.Add(_include)
        Next
    End Sub
End Class
