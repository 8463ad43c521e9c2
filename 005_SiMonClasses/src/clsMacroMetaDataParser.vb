''' <summary>
''' Base for all package metadata entries. sname starts as an empty string rather than Nothing,
''' and overwriteable starts as True unless a caller sets it.
''' </summary>
Public Class PMEntryBase
    Public Property sname As String = ""
    Public Property overwriteable As Boolean = True
End Class

Public Class PMallgMacroCodeEntry
    Inherits PMEntryBase

End Class

''' <summary>
''' Cannot be created directly. tags starts as an empty list, so callers can add to it without a
''' null check.
''' </summary>
Public MustInherit Class PMSchemaBase
    Inherits PMEntryBase

    Public Property description As String = ""
    Public Property tags As New List(Of String)

End Class
''' <summary>
''' Represents the SimonEntry meta data "xaml"
''' </summary>
Public Class PMXamlResourceEntry
    Inherits PMSchemaBase
End Class

Public Class PMxamlEntry
    Inherits PMSchemaBase

End Class
''' <summary>
''' Represents the SimonEntry meta data "macrovorlage"
''' </summary>
Public Class PMmacroTemplateEntry
    Inherits PMEntryBase
End Class
''' <summary>
''' Represents the SimonEntry meta data "macroimage"
''' </summary>
Public Class PMmacroEditorPageEntry
    Inherits PMEntryBase
End Class
''' <summary>
''' Represents the SimonEntry meta data "macro"
''' </summary>
Public Class PMmacroEntry
    Inherits PMEntryBase
End Class
''' <summary>
''' Represents the SimonEntry meta data "image"
''' </summary>
Public Class PMimageEntry
    Inherits PMEntryBase
End Class
''' <summary>
''' Represents the SimonEntry meta data "xamarin"
''' </summary>
Public Class PMxamarinEntry
    Inherits PMSchemaBase
End Class
''' <summary>
''' Represents the SimonEntry meta data "xamlstyle"
''' </summary>
Public Class PMxamlStyleEntry
    Inherits PMXamlResourceEntry

End Class
''' <summary>
''' Represents the SimonEntry meta data "avaloniastyle"
''' </summary>
Public Class PMAvaloniaStyleEntry
    Inherits PMXamlResourceEntry

End Class
''' <summary>
''' Represents the SimonEntry meta data "xamarinstyle"
''' </summary>
Public Class PMxamarinStyleEntry
    Inherits PMXamlResourceEntry

End Class
''' <summary>
''' Represents the SimonEntry meta data "avaloniaschema"
''' </summary>
Public Class PMAvaloniaSchemaEntry
    Inherits PMSchemaBase

End Class
''' <summary>
''' Represents the SimonEntry meta data "avaloniaresource"
''' </summary>
Public Class PMAvaloniaResourceEntry
    Inherits PMXamlResourceEntry

End Class
''' <summary>
''' Represents the SimonEntry meta data "MarkDown"
''' </summary>
Public Class PMMarkdownEntry
    Inherits PMEntryBase

    ''' <summary>
    ''' Defaults to False, so an entry stays hidden unless this is set.
    ''' </summary>
    Public Property IsVisibleToUser As Boolean
    ''' <summary>
    ''' Unlike sname, this has no initialiser and stays Nothing until assigned.
    ''' </summary>
    Public Property Content As String

End Class
''' <summary>
''' Represents the SimonEntry meta data history
''' </summary>
Public Class PMVersionHistory
    ''' <summary>
    ''' Has no initialiser and stays Nothing until assigned, while Comments always starts as an
    ''' empty list.
    ''' </summary>
    Public Property Version As String
    Public Property Comments As New List(Of String)
End Class

''' <summary>
''' Represents the SimonEntry meta data dependency
''' </summary>
Public Class PMdependencyEntry
    ''' <summary>
    ''' Both parts start as String.Empty, so an unset entry still formats without Nothing.
    ''' </summary>
    Public Property package() As String = String.Empty
    Public Property version() As String = String.Empty
    ''' <summary>
    ''' Returns The file string representing this dependency entry
    ''' </summary>
    Public Function GetDependencyFileString()
        ' Joins the parts with a semicolon, e.g. package "Core", version "1.2" gives
        ' "Core;1.2", and an unset entry gives ";".
        Return String.Format("{0};{1}", package, version)
    End Function

End Class
