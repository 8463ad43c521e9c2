Public Module modListExtensions

  ''' <summary>
  ''' Replace the content of a list in a performant way.
  ''' </summary>
  ''' <param name="list">The list to change the contents of.</param>
  ''' <param name="collection">The new list.</param>
  <Runtime.CompilerServices.Extension()>
  Public Sub ReplaceContent(Of T)(list As List(Of T), collection As IEnumerable(Of T))
    ' Clear runs first, so a collection lazily built from this same list is read empty and the
    ' list ends empty.
    list.Clear()
    ' Releases the old backing array, so capacity follows the new content.
    list.TrimExcess()
    list.AddRange(collection)
  End Sub
End Module
