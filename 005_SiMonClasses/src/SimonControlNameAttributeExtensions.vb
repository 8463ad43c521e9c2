''' <summary>
''' Reads the SimonControlNameAttribute of a XamlControlType member via
''' modEnumExtensions.GetEnumAttribute and returns its Name, or an empty string when absent.
''' </summary>
Public Module SimonControlNameAttributeExtensions
    <Runtime.CompilerServices.Extension>
    Public Function GetSimonControlName(ByVal simonControl As XamlControlType) As String
        Dim attr As SimonControlNameAttribute = modEnumExtensions.GetEnumAttribute(Of SimonControlNameAttribute)(simonControl)
        If attr Is Nothing Then Return ""
        Return attr.Name
    End Function
End Module
