Imports System.Collections.Concurrent
Imports System.Collections.Specialized

''' <summary>
''' A ConcurrentDictionary that raises CollectionChanged when entries are added, replaced or
''' removed through this type (TryAdd, TryRemove, the indexer, Clear).
''' </summary>
Public Class clsObservableConcurrentDictionary(Of TKey, TValue)
    Inherits ConcurrentDictionary(Of TKey, TValue)
    Implements INotifyCollectionChanged

    ''' <summary>
    ''' Handlers run synchronously on the thread that made the change, after the base dictionary has
    ''' applied it.
    ''' </summary>
    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(collection As IEnumerable(Of KeyValuePair(Of TKey, TValue)))
        ' A Nothing collection is replaced by an empty sequence, so the dictionary starts empty
        ' and the base constructor never receives Nothing.
        MyBase.New(If(collection, Enumerable.Empty(Of KeyValuePair(Of TKey, TValue))()))
    End Sub

    ''' <summary>
    ''' Shadows hides the base member only for callers typed as this class; through a
    ''' ConcurrentDictionary reference the base TryAdd runs and raises no event.
    ''' </summary>
    Public Shadows Function TryAdd(key As TKey, value As TValue) As Boolean
        ' An existing key makes the base call return False, and no event is raised.
        If Not MyBase.TryAdd(key, value) Then Return False
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, New KeyValuePair(Of TKey, TValue)(key, value)))
        Return True
    End Function

    Public Shadows Function TryRemove(key As TKey, ByRef value As TValue) As Boolean
        ' value receives the removed entry, which is then passed in the Remove event args; a
        ' missing key returns False without an event.
        If Not MyBase.TryRemove(key, value) Then Return False
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, New KeyValuePair(Of TKey, TValue)(key, value)))
        Return True
    End Function

    Default Public Shadows Property Item(key As TKey) As TValue
        Get
            Return MyBase.Item(key)
        End Get
        Set(value As TValue)
            MyBase.Item(key) = value
            ' Reset is raised both for a new key and for a replaced value, so listeners have to
            ' re-read the whole dictionary.
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Set
    End Property

    Public Shadows Sub Clear()
        MyBase.Clear()
        ' Reset is raised even when the dictionary was already empty.
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub
End Class
