' Shallow comparison that returns True or information about the unequal property.
Imports OneOf
Imports OneOf.Types

Public Interface IShallowEquatable(Of T)
    Function ShallowEquals(other As T) As OneOf(Of [True], UnequalPropertyValueInfo)
End Interface
