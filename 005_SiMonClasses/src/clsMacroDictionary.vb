''' <summary>
''' Dictionary whose own indexer returns the default of TValue for a missing key instead of
''' throwing, and adds or overwrites on set. Through a Dictionary-typed reference the base indexer,
''' which throws, applies.
''' </summary>
Public Class clsMacroDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Default Public Overloads Property Item(ByVal key As TKey) As TValue
        Get
            Dim value As TValue
            If Not Me.TryGetValue(key, value) Then
                Return Nothing  ' Rückgabe von default, wenn der Key nicht gefunden wird
            End If
            Return value
        End Get
        Set(ByVal value As TValue)
            MyBase.Item(key) = value
        End Set
    End Property

End Class
