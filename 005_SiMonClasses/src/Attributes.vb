''' <summary>
''' Marks a property that ShallowCompareHelper compares. EnableTextDiff with NormaliseWhitespace
''' compares texts with normalised line breaks.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ShallowEqualPropertyAttribute
    Inherits Attribute

    Public ReadOnly Property EnableTextDiff As Boolean
    Public ReadOnly Property NormaliseWhitespace As Boolean

    Public Sub New(Optional enableTextDiff As Boolean = False, Optional normaliseWhitespace As Boolean = False)
        Me.EnableTextDiff = enableTextDiff
        Me.NormaliseWhitespace = normaliseWhitespace
    End Sub
End Class

''' <summary>
''' Marks a clsCacheBase member that macros can call for database work (listed by DBWGetAllDBWInfos).
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property, AllowMultiple:=False)>
Public Class DBWFunctionAttribute
    Inherits Attribute

    Public ReadOnly Property FunctionName As String
    Public Property CodeSample As String = ""
    Public Property Description As String = ""
    Public Property DBWType As DBWFunctionType = DBWFunctionType.none

    Public Sub New(functionName As String)
        Me.FunctionName = functionName
    End Sub
End Class

Public Enum DBWFunctionType
    none
    [Select]
End Enum

''' <summary>The control name used in XAML for a XamlControlType member.</summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class SimonControlNameAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>The name (bez) of a system value in the xnsystem table.</summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class XNSystemInfoAttribute
    Inherits Attribute

    Public ReadOnly Property bezString As String

    Public Sub New(bezString As String)
        Me.bezString = bezString
    End Sub
End Class

''' <summary>The websocket API version from which a request is supported.</summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class WebsocketVersionAttribute
    Inherits Attribute

    Public ReadOnly Property Version As Version

    Public Sub New(major As Integer, minor As Integer, build As Integer, revision As Integer)
        Version = New Version(major, minor, build, revision)
    End Sub
End Class

''' <summary>The websocket method identifier of a request.</summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class WebsocketMethodAttribute
    Inherits Attribute

    Public ReadOnly Property Method As String

    Public Sub New(method As String)
        Me.Method = method
    End Sub
End Class

''' <summary>Marks a property that is held in memory only and has no database column.</summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
Public Class MemoryColumnAttribute
    Inherits Attribute
End Class

''' <summary>Tells editors how the text of a property is formatted.</summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class FormattedPropertyAttribute
    Inherits Attribute

    Public ReadOnly Property FormatType As FormatPropertyType

    Public Sub New(formatType As FormatPropertyType)
        Me.FormatType = formatType
    End Sub
End Class

''' <summary>Marks a member that is kept but not used.</summary>
<AttributeUsage(AttributeTargets.All)>
Public Class NotUsedAttribute
    Inherits Attribute
End Class

''' <summary>Base of the attributes that mark methods of macro code run at fixed points (ordered by OrderNumber).</summary>
Public MustInherit Class MacroAttributeBase
    Inherits Attribute

    Public Property OrderNumber As Integer
    Public Property PackageName As String
End Class

''' <summary>Marks a macro method run when the macro assembly is initialised.</summary>
<AttributeUsage(AttributeTargets.Method)>
Public Class MacroInitializeAttribute
    Inherits MacroAttributeBase
End Class

''' <summary>Marks a macro method run when the macro assembly is disposed.</summary>
<AttributeUsage(AttributeTargets.Method)>
Public Class MacroDisposeAttribute
    Inherits MacroAttributeBase
End Class
