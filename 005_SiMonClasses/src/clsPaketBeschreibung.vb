' Holds a package's content as one list per kind of entry, along with name, version, creation date
' and version history, and adds two extension helpers over that shape. AddEntry sorts a single
' PMEntryBase into the list that matches its runtime type. GetShortContentInfo reads the lists
' back by reflection to build a count per list. The summary finds lists through their property
' types, so a new List(Of ...) property appears in it with no further changes, while AddEntry only
' fills the lists it tests for by name.
Imports System.Reflection
Imports System.Text
Public Class clsPaketBeschreibung
    Public Property PaketName As String
    Public Property Version As String
    Public Property CreationDate As Date
    ''' <summary>
    ''' Every list property starts as an empty list, so callers can Add at once and
    ''' GetShortContentInfo can read Count; a list property set to Nothing makes GetShortContentInfo
    ''' throw when it casts and counts that value.
    ''' </summary>
    Public Property VersionHistory As List(Of PMVersionHistory) = New List(Of PMVersionHistory)


    Public Property Macros As List(Of PMmacroEntry) = New List(Of PMmacroEntry)
    Public Property MacroTemplates As List(Of PMmacroTemplateEntry) = New List(Of PMmacroTemplateEntry)
    Public Property allgMacroCode As List(Of PMallgMacroCodeEntry) = New List(Of PMallgMacroCodeEntry)

    Public Property XAMLS As List(Of PMxamlEntry) = New List(Of PMxamlEntry)
    Public Property XAMLstyles As List(Of PMxamlStyleEntry) = New List(Of PMxamlStyleEntry)

    Public Property XAMARIN As List(Of PMxamarinEntry) = New List(Of PMxamarinEntry)
    Public Property XAMARINstyles As List(Of PMxamarinStyleEntry) = New List(Of PMxamarinStyleEntry)

    Public Property AvaloniaXamls As List(Of PMAvaloniaSchemaEntry) = New List(Of PMAvaloniaSchemaEntry)
    Public Property AvaloniaStyles As List(Of PMAvaloniaStyleEntry) = New List(Of PMAvaloniaStyleEntry)
    Public Property AvaloniaResources As List(Of PMAvaloniaResourceEntry) = New List(Of PMAvaloniaResourceEntry)

    Public Property MacroEditorPages As List(Of PMmacroEditorPageEntry) = New List(Of PMmacroEditorPageEntry)
    Public Property Images As List(Of PMimageEntry) = New List(Of PMimageEntry)
    Public Property dependencies As List(Of PMdependencyEntry) = New List(Of PMdependencyEntry)
    Public Property MarkdownEntries As List(Of PMMarkdownEntry) = New List(Of PMMarkdownEntry)

End Class

Public Module PaketBeschreibungExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function AddEntry(description As clsPaketBeschreibung, entry As PMEntryBase) As Boolean
        ' addToList runs the given add action and then reports True, so each matching branch
        ' stores the entry and returns success in one expression.
        Dim addToList As Func(Of Action, Boolean) = Function(addAction)
                                                        addAction()
                                                        Return True
                                                    End Function

        ' TypeOf also matches derived types, so the first branch whose type fits wins; an entry
        ' type that derives from a type tested earlier would end up in that earlier list.
        If TypeOf entry Is PMmacroEntry Then
            Return addToList(Sub() description.Macros.Add(DirectCast(entry, PMmacroEntry)))
        ElseIf TypeOf entry Is PMmacroTemplateEntry Then
            Return addToList(Sub() description.MacroTemplates.Add(DirectCast(entry, PMmacroTemplateEntry)))
        ElseIf TypeOf entry Is PMallgMacroCodeEntry Then
            Return addToList(Sub() description.allgMacroCode.Add(DirectCast(entry, PMallgMacroCodeEntry)))
        ElseIf TypeOf entry Is PMxamlEntry Then
            Return addToList(Sub() description.XAMLS.Add(DirectCast(entry, PMxamlEntry)))
        ElseIf TypeOf entry Is PMxamlStyleEntry Then
            Return addToList(Sub() description.XAMLstyles.Add(DirectCast(entry, PMxamlStyleEntry)))
        ElseIf TypeOf entry Is PMxamarinEntry Then
            Return addToList(Sub() description.XAMARIN.Add(DirectCast(entry, PMxamarinEntry)))
        ElseIf TypeOf entry Is PMxamarinStyleEntry Then
            Return addToList(Sub() description.XAMARINstyles.Add(DirectCast(entry, PMxamarinStyleEntry)))
        ElseIf TypeOf entry Is PMAvaloniaSchemaEntry Then
            Return addToList(Sub() description.AvaloniaXamls.Add(DirectCast(entry, PMAvaloniaSchemaEntry)))
        ElseIf TypeOf entry Is PMAvaloniaStyleEntry Then
            Return addToList(Sub() description.AvaloniaStyles.Add(DirectCast(entry, PMAvaloniaStyleEntry)))
        ElseIf TypeOf entry Is PMAvaloniaResourceEntry Then
            Return addToList(Sub() description.AvaloniaResources.Add(DirectCast(entry, PMAvaloniaResourceEntry)))
        ElseIf TypeOf entry Is PMmacroEditorPageEntry Then
            Return addToList(Sub() description.MacroEditorPages.Add(DirectCast(entry, PMmacroEditorPageEntry)))
        ElseIf TypeOf entry Is PMimageEntry Then
            Return addToList(Sub() description.Images.Add(DirectCast(entry, PMimageEntry)))
        ElseIf TypeOf entry Is PMMarkdownEntry Then
            Return addToList(Sub() description.MarkdownEntries.Add(DirectCast(entry, PMMarkdownEntry)))
        End If

        ' An entry whose type none of the branches above test for, or Nothing (TypeOf Nothing Is
        ' ... is False), is not stored, and the caller gets False.
        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetShortContentInfo(description As clsPaketBeschreibung) As String
        ' GetProperties returns the public instance properties, so the scalar ones such as
        ' PaketName, Version and CreationDate are included here and are only dropped by the list
        ' filter below.
        Dim propertyInfos As PropertyInfo() = GetType(clsPaketBeschreibung).GetProperties()
        Dim filteredPropertyInfos As IEnumerable(Of PropertyInfo) = propertyInfos.Where(Function(x) IsListType(x.PropertyType))
        Dim sb As New StringBuilder()
        ' Sorting by property name gives a fixed order that does not depend on how reflection
        ' happens to list the properties.
        For Each propInfo As PropertyInfo In filteredPropertyInfos.OrderBy(Function(x) x.Name)
            ' List(Of T) implements the non-generic ICollection, which gives one way to read Count
            ' whatever the element type is.
            Dim count As Integer = DirectCast(propInfo.GetValue(description), ICollection).Count
            If count = 0 Then Continue For
            ' With 2 Macros, 1 image and all other lists empty, the result is " > Images: 1"
            ' followed by " > Macros: 2", each on its own line; empty lists are left out.
            sb.Append(" > ").Append(propInfo.Name).Append(": ").Append(count).AppendLine()
        Next
        ' When every list is empty the builder has not been written to, and a fixed marker text is
        ' returned in place of an empty string.
        If sb.Length = 0 Then sb.Append("No content?")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Only the exact generic definitions List(Of) and IList(Of) count, so an ObservableCollection
    ''' or a class derived from List(Of T) is not reported.
    ''' </summary>
    Private Function IsListType(propertyType As Type) As Boolean
        If propertyType.IsGenericType Then
            Dim genericTypeDefinition = propertyType.GetGenericTypeDefinition()
            Return ((genericTypeDefinition Is GetType(List(Of)) OrElse genericTypeDefinition Is GetType(IList(Of))))
        End If

        Return False
    End Function
End Module
