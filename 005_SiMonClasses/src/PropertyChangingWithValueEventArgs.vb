''' <summary>
''' Adds an extra object to the standard property-changing event data, passed to the constructor
''' with the property name and read-only afterwards.
''' </summary>
Public Class PropertyChangingWithValueEventArgs
    Inherits System.ComponentModel.PropertyChangingEventArgs


    Public ReadOnly Property ValueAboutToBeChanged As Object

    Public Sub New(ByVal propertyName As String, ByVal valueAboutToBeChanged As Object)
        MyBase.New(propertyName)
        _ValueAboutToBeChanged = valueAboutToBeChanged
    End Sub
End Class
