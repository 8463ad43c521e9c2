''' <summary>
''' Defines small result types: an error holding the name of an argument that was Nothing, an error
''' with a shared Default instance, and a structure that describes unequal property values by a
''' reason, the item type and the list of differing properties.
''' </summary>
Public Class NullArgumentError
    Public ReadOnly Property ArgumentName As Object

    Public Sub New(argumentName As Object)
        _ArgumentName = argumentName
    End Sub
End Class

Public Class SameTypeError
    Public Shared [Default] As New SameTypeError

End Class

Public Structure UnequalPropertyValueInfo
    Public ReadOnly Property Reason As String
    Public ReadOnly Property ItemType As Type
    Public ReadOnly Property UnequalProperties As List(Of Reflection.PropertyInfo)

    ''' <summary>
    ''' The reason-only form fills ItemType with Object and an empty list, so neither is Nothing
    ''' after this constructor.
    ''' </summary>
    Public Sub New(reason As String)
        _Reason = reason
        _ItemType = GetType(Object)
        _UnequalProperties = New List(Of Reflection.PropertyInfo)
    End Sub

    Public Sub New(itemType As Type, unequalProperties As List(Of Reflection.PropertyInfo), Optional reason As String = "")
        _ItemType = itemType
        _UnequalProperties = unequalProperties
        _Reason = reason
    End Sub

End Structure
