Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports OneOf

Public Module ShallowCompareExtensions

    ''' <summary>Me.AreShallowEqual(other): compares the ShallowEqualProperty properties (ShallowCompareHelper).</summary>
    <Extension>
    Public Function AreShallowEqual(Of T As IShallowEquatable(Of T))(item1 As T, item2 As T) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo)
        Return ShallowCompareHelper.AreShallowEqual(item1, item2)
    End Function

    ''' <summary>Properties marked NotUsed are left out when properties are copied by reflection.</summary>
    <Extension>
    Public Function ShouldSkipDuringReflection(prop As PropertyInfo) As Boolean
        Return prop.GetCustomAttribute(Of NotUsedAttribute)() IsNot Nothing
    End Function
End Module
