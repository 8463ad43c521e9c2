' Keeps a keyed dictionary in which every read and write waits on one single-slot semaphore, so
' only one caller touches the entries at a time. Items are added under an explicit key or under
' one derived by an optional key selector, and a subclass can veto keys by overriding IsKeyValid.
' The two value-enumerating iterators hold the semaphore while they run.
Imports System.Threading

Public Class ThreadSafeDictionary(Of TKey, TValue)
Protected ReadOnly Property KeysAndItems As New Dictionary(Of TKey, TValue)
''' <summary>
''' SemaphoreSlim is not reentrant, so filters, key selectors and IsKeyValid overrides must not call
''' back into this dictionary or they will block forever.
''' </summary>
Protected ReadOnly Property CollectionSemaphore As New SemaphoreSlim(1, 1)
Protected ReadOnly Property KeySelector As Func(Of TValue, TKey)
Protected ReadOnly Property KeySelectorIsSet As Boolean = False

Public Sub New()

End Sub
Public Sub New(keySelector As Func(Of TValue, TKey))
Me.KeySelector = keySelector
KeySelectorIsSet = keySelector IsNot Nothing
End Sub

Protected Overridable Function IsKeyValid(key As TKey) As Boolean
Return True
End Function

Public Function GetValue(filter As Func(Of TValue, Boolean)) As TValue
Try
CollectionSemaphore.Wait()

' Returns Nothing (the default of TValue) when no value matches the filter.
Return KeysAndItems.Select(Function(x) x.Value).FirstOrDefault(filter)
Finally
CollectionSemaphore.Release()
End Try
End Function

Public Function Add(key As TKey, value As TValue) As Boolean
Try
CollectionSemaphore.Wait()

If Not IsKeyValid(key) Then
Trace.TraceWarning("Key was not valid")
Return False
End If

' Assigning through the indexer replaces an existing entry with the same key rather than failing.
KeysAndItems(key) = value

Return True
Finally
CollectionSemaphore.Release()
End Try
End Function
Public Function Add(value As TValue) As Boolean
Try
CollectionSemaphore.Wait()

Dim key As TKey = Nothing
If Not TryGetKeyFromValue(value, key) Then
Trace.TraceWarning("Cannot add client without valid key")
Return False
End If

KeysAndItems(key) = value

Return True
Finally
CollectionSemaphore.Release()
End Try
End Function

''' <summary>
''' Takes no lock itself; both callers already hold the semaphore.
''' </summary>
Protected Function TryGetKeyFromValue(value As TValue, ByRef key As TKey) As Boolean
If Not KeySelectorIsSet Then
Trace.TraceWarning("Cannot add item without key (and without configured key-selector)")
Return False
End If

key = KeySelector(value)
Return IsKeyValid(key)
End Function

Public Function Remove(key As TKey) As Boolean
Try
CollectionSemaphore.Wait()

Return KeysAndItems.Remove(key)
Finally
CollectionSemaphore.Release()
End Try
End Function

Public Sub Clear()
Try
CollectionSemaphore.Wait()

KeysAndItems.Clear()
Finally
CollectionSemaphore.Release()
End Try
End Sub

''' <summary>
''' The semaphore is taken at the first MoveNext and released only when the loop ends or the
''' enumerator is disposed, so abandon a partial enumeration only by disposing it.
''' </summary>
Public Iterator Function GetAllValues() As IEnumerable(Of TValue)
Try
CollectionSemaphore.Wait()

For Each Item As KeyValuePair(Of TKey, TValue) In KeysAndItems
Yield Item.Value
Next
Finally
CollectionSemaphore.Release()
End Try
End Function

Public Iterator Function GetValues(filter As Func(Of TValue, Boolean)) As IEnumerable(Of TValue)
Try
CollectionSemaphore.Wait()

For Each Item In KeysAndItems.Select(Function(x) x.Value).Where(filter)
Yield Item
Next
Finally
CollectionSemaphore.Release()
End Try
End Function

End Class
