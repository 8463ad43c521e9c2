' Small IEnumerable helpers: an emptiness test that treats Nothing as empty, pairing items with
' their zero-based position, and copying a sequence into an ObservableCollection.
Imports System.Collections.ObjectModel

Public Module modCollectionExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsNullOrEmpty(Of T)(ByVal itemCollection As IEnumerable(Of T)) As Boolean
        If itemCollection Is Nothing Then Return True
        ' ICollection sources answer through Count without enumerating; other sequences are probed
        ' with Any, which starts enumeration once.
        If TypeOf itemCollection Is ICollection(Of T) Then
            Return DirectCast(itemCollection, ICollection(Of T)).Count = 0
        End If
        Return Not (itemCollection.Any())
    End Function

    ''' <summary>
    ''' Iterates each item and delivers the index.
    ''' </summary>
    ''' <typeparam name="T">Item type</typeparam>
    ''' <param name="source">Collection</param>
    ''' <returns>Enumeratable of the pair index and item.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function SelectWithIndex(Of T)(ByVal source As IEnumerable(Of T)) As IEnumerable(Of (T, Integer))
        ' The index comes from the Select overload, so {a,b} yields (a,0) and (b,1).
        Return source.Select(Function(x, i) (x, i))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function AsObservable(Of T)(ByVal collection As IEnumerable(Of T)) As ObservableCollection(Of T)
        Return New ObservableCollection(Of T)(collection)
    End Function
End Module
