Imports System.Windows

Friend Module Extensions
    ''' <summary>
    ''' Gets the tag of a visual element and casts it to the specified type.
    ''' </summary>
    ''' <typeparam name="Tin"></typeparam>
    ''' <typeparam name="Tout"></typeparam>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetTag(Of Tin As FrameworkElement, Tout)(item As Tin) As Tout
        ' Returns Nothing, or the default for a value type, when the item or its Tag is missing or
        ' the Tag is not a Tout.
        If item IsNot Nothing AndAlso TypeOf item Is FrameworkElement Then
            Dim fe As FrameworkElement = item
            Dim o As Object = fe.Tag
            If o IsNot Nothing AndAlso TypeOf o Is Tout Then Return o
        End If
        Return Nothing
    End Function

End Module
