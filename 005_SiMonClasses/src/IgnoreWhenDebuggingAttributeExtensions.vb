' Reports whether an enum value's declared member carries IgnoreWhenDebuggingAttribute, and
' returns False for any structure type that is not an enum.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Module IgnoreWhenDebuggingAttributeExtensions

    <Extension>
    Friend Function CanBeIgnoredWhenDebugging(Of T As Structure)(enumValue As T) As Boolean
        Dim enumType = GetType(T)

        If Not enumType.IsEnum Then
            Return False
        End If

        ' ToString gives the member name of a defined value, and GetField uses that name to reach
        ' the attributes declared on that member.
        Dim fi = enumType.GetField(enumValue.ToString())
        Return fi.GetCustomAttribute(Of IgnoreWhenDebuggingAttribute)() IsNot Nothing

    End Function
End Module
