''' <summary>
''' Short form of an enum member (e.g. "WRN" for PushLogLevel.Warning).
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class EnumShortcutAttribute
    Inherits Attribute

    Public ReadOnly Property Shortcut As String

    Public Sub New(shortcut As String)
        Me.Shortcut = shortcut
    End Sub
End Class
