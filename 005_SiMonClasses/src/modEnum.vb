' Lists every member of an enum type with its GetEnumDescription text, wrapped in
' EnumValueDescription objects; a non-enum type yields an empty sequence. The query is deferred,
' so descriptions are read on enumeration.
Imports System.Reflection

Public Module modEnumHelper
    Public Function GetAllValuesAndDescriptions(ByVal type As Type) As IEnumerable(Of EnumValueDescription)
        If Not type.IsEnum Then Return Enumerable.Empty(Of EnumValueDescription)
        Return From e In [Enum].GetValues(type).OfType(Of [Enum])
               Select New EnumValueDescription With {
                     .EnumValue = e,
                     .EnumDescription = GetEnumDescription(e)
               }
    End Function
End Module

Public Class EnumValueDescription
    Public Property EnumValue As Object
    Public Property EnumDescription As String
End Class
