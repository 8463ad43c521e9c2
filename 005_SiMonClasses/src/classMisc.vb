' Defines metadata for macro templates and trigger entries, along with small settings and value
' holders used around them. Both metadata classes derive from a common base that raises
' property-change notifications and reports validity as a OneOf of ValidMetaData or
' InvalidMetaData. The template validates its own short name first, then asks each input and
' output entry, and returns the first failure it finds. Its equality compares the scalar fields
' and checks the lists by count and membership, and its deep clone copies the lists element by
' element. The remaining classes carry import sources, init flags, a keyed data-config dictionary,
' timestamped strings and key/value pairs, two of them as SQLite rows.
Imports System.ComponentModel
Imports SQLite
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports SiMon_Classes.CSharp
Imports CryptoLib
Imports Newtonsoft.Json
Imports SiMon_Logging.SharedResources
Imports OneOf
Imports SiMon_Classes.CSharp.LanguageSupport

<JsonObject(MemberSerialization:=MemberSerialization.OptIn)>
Public Class clsMacroTemplateMetaData : Inherits clsMetaDataBase : Implements IEquatable(Of clsMacroTemplateMetaData), ICloneable(Of clsMacroTemplateMetaData)

    ''' <summary>
    ''' A single shared instance with constructor defaults, so every caller that uses Empty sees the
    ''' same object.
    ''' </summary>
    Public Shared ReadOnly Empty As clsMacroTemplateMetaData = New clsMacroTemplateMetaData()

    <JsonPropertyName("sname"), JsonProperty(PropertyName:="sname")>
    Public Property SName As String

    <JsonPropertyName("header"), JsonProperty(PropertyName:="header")>
    Public Property Header As String

    <JsonPropertyName("description"), JsonProperty(PropertyName:="description")>
    Public Property Description As String

    <JsonPropertyName("maxMacroInstances"), JsonProperty(PropertyName:="maxMacroInstances")>
    Public Property MaxMacroInstances As Integer = -1

    <JsonPropertyName("inputDK"), JsonProperty(PropertyName:="inputDK")>
    Public Property InputDKs As List(Of clsIODKMetaData) = New List(Of clsIODKMetaData)()

    <JsonPropertyName("outputDK"), JsonProperty(PropertyName:="outputDK")>
    Public Property OutputDKs As List(Of clsIODKMetaData) = New List(Of clsIODKMetaData)()

    <JsonPropertyName("toolTipSchema"), JsonProperty(PropertyName:="toolTipSchema")>
    Public Property ToolTipSchema As String = ""

    <JsonPropertyName("descriptionSchema"), JsonProperty(PropertyName:="descriptionSchema")>
    Public Property DescriptionSchema As String = ""

    <JsonPropertyName("ioSchema"), JsonProperty(PropertyName:="ioSchema")>
    Public Property IOSchema As String = ""


    Public Overloads Function Equals(other As clsMacroTemplateMetaData) As Boolean Implements IEquatable(Of clsMacroTemplateMetaData).Equals
        ' String.Equals without a comparison argument is ordinal and case-sensitive, unlike the
        ' case-insensitive check in clsTriggerDKMetaData. Any mismatch among the six schema and
        ' text fields returns False.
        If Not (String.Equals(SName, other.SName) AndAlso
                String.Equals(Header, other.Header) AndAlso
                String.Equals(Description, other.Description) AndAlso
                String.Equals(ToolTipSchema, other.ToolTipSchema) AndAlso
                String.Equals(DescriptionSchema, other.DescriptionSchema)) OrElse
                Not String.Equals(IOSchema, other.IOSchema) Then
            Return False
        End If
        If Not InputDKs.Count = other.InputDKs.Count Then Return False
        If Not OutputDKs.Count = other.OutputDKs.Count Then Return False
        If Not MaxMacroInstances = other.MaxMacroInstances Then Return False

        ' Order is ignored here: each element of this list only has to be found somewhere in the
        ' other list, using the element type's default equality.
        For Each inputDK As clsIODKMetaData In InputDKs
            If Not other.InputDKs.Contains(inputDK) Then Return False
        Next

        For Each outputDK As clsIODKMetaData In OutputDKs
            If Not other.OutputDKs.Contains(outputDK) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Checks run in a fixed order (sname, then inputs, then outputs), and only the first failure
    ''' is reported.
    ''' </summary>
    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

        If String.IsNullOrWhiteSpace(SName) Then Return New InvalidMetaData("No valid sname", Me)

        If InputDKs.Count > 0 Then
            ' Find selects the first entry whose result matches the invalid branch. Because Find
            ' returns the entry rather than its result, validation is run a second time on the
            ' next line to return that entry's InvalidMetaData.
            Dim firstErrNode = InputDKs.Find(Function(dk) Not dk.IsValidMetaData().Match(Function(valid) True, Function(invalid) False))
            If Not firstErrNode Is Nothing Then Return firstErrNode.IsValidMetaData()
        End If

        If OutputDKs.Count > 0 Then
            Dim firstErrNode = OutputDKs.Find(Function(dk) Not dk.IsValidMetaData().Match(Function(valid) True, Function(invalid) False))
            If Not firstErrNode Is Nothing Then Return firstErrNode.IsValidMetaData()
        End If

        Return ValidMetaData.Default


    End Function

    ''' <summary>
    ''' This is a shallow copy, so InputDKs and OutputDKs are the same list objects as the
    ''' original's.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' IsHighlighted is not copied, so the clone starts un-highlighted, and it has no
    ''' PropertyChanged subscribers.
    ''' </summary>
    Public Function DeepClone() As clsMacroTemplateMetaData Implements ICloneable(Of clsMacroTemplateMetaData).DeepClone

        ' Select is lazy; the element clones are created only when AddRange enumerates them below.
        Dim inputClones = InputDKs.Select(Function(x) x.DeepClone())

        Dim outputClones = OutputDKs.Select(Function(x) x.DeepClone())

        Dim result = New clsMacroTemplateMetaData() With {.Description = Description,
                                                          .Header = Header,
                                                          .SName = SName,
                                                          .MaxMacroInstances = MaxMacroInstances,
                                                          .ToolTipSchema = ToolTipSchema,
                                                          .DescriptionSchema = DescriptionSchema,
                                                          .IOSchema = IOSchema}


        result.InputDKs.AddRange(inputClones)
        result.OutputDKs.AddRange(outputClones)

        Return result

    End Function
End Class

Public MustInherit Class clsMetaDataBase : Implements INotifyPropertyChanged

    Public MustOverride Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)

    ''' <summary>
    ''' Excluded from Newtonsoft output; the derived classes are opt-in anyway, so this is UI state
    ''' only.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property IsHighlighted As Boolean
        Get
            Return _IsHighlighted
        End Get
        Set
            ' PropertyChanged is raised on every set, even when the value does not change.
            _IsHighlighted = Value
            RaisePropertyChanged(NameOf(IsHighlighted))
        End Set
    End Property
    Private _IsHighlighted As Boolean


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName supplies the calling property's name when the argument is omitted; the
    ''' setters in this file pass NameOf explicitly.
    ''' </summary>
    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class

Public Structure ValidMetaData
    ''' <summary>
    ''' Nothing yields the default structure value; ValidMetaData carries no data, so every instance
    ''' is equivalent.
    ''' </summary>
    Public Shared [Default] As ValidMetaData = Nothing
End Structure

Public Structure InvalidMetaData

    Public Sub New(message As String, invalidItem As clsMetaDataBase)

        InvalidMessage = message
        ' Computed once here; a default InvalidMetaData has a null message and HasMessage False.
        HasMessage = Not String.IsNullOrWhiteSpace(message)
        Me.InvalidItem = invalidItem

    End Sub

    Public ReadOnly InvalidMessage As String
    Public ReadOnly HasMessage As Boolean
    Public ReadOnly InvalidItem As clsMetaDataBase

End Structure

<JsonObject(MemberSerialization:=MemberSerialization.OptIn)>
Public Class clsTriggerDKMetaData : Inherits clsMetaDataBase : Implements IEquatable(Of clsTriggerDKMetaData), ICloneable(Of clsTriggerDKMetaData)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' NullValueHandling.Ignore means a null PName is left out when writing, and a JSON null leaves
    ''' the field untouched when reading.
    ''' </summary>
    <JsonProperty(PropertyName:="pname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PName As String
        Get
            Return _PName
        End Get
        Set(value As String)
            _PName = value
            RaisePropertyChanged(NameOf(PName))
        End Set
    End Property
    Private _PName As String

    <JsonProperty(PropertyName:="sname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SName As String
        Get
            Return _SName
        End Get
        Set
            _SName = Value
            RaisePropertyChanged(NameOf(SName))
        End Set
    End Property
    Private _SName As String


    ''' <summary>
    ''' Together with DefaultValue(False), a False value is not written to JSON, and a missing entry
    ''' deserializes as False.
    ''' </summary>
    <JsonProperty(PropertyName:="usesplaceholder", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(False)>
    Public Property UsesPlaceholder As Boolean
        Get
            Return _UsesPlaceholder
        End Get
        Set
            _UsesPlaceholder = Value
            RaisePropertyChanged(NameOf(UsesPlaceholder))
        End Set
    End Property
    Private _UsesPlaceholder As Boolean

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' MemberwiseClone is enough to copy the two strings and the Boolean, but it also copies the
    ''' event field, so the clone keeps the original's PropertyChanged subscribers.
    ''' </summary>
    Public Function DeepClone() As clsTriggerDKMetaData Implements ICloneable(Of clsTriggerDKMetaData).DeepClone
        Return DirectCast(MemberwiseClone(), clsTriggerDKMetaData)
    End Function

    Public Overloads Function Equals(other As clsTriggerDKMetaData) As Boolean Implements IEquatable(Of clsTriggerDKMetaData).Equals
        ' Names are compared ordinally and ignoring case, so "Abc" equals "ABC". IsHighlighted
        ' takes no part in equality.
        Return String.Equals(SName, other.SName, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(PName, other.PName, StringComparison.OrdinalIgnoreCase) AndAlso
            UsesPlaceholder = other.UsesPlaceholder
    End Function

    Public Overrides Function ToString() As String
        ' With PName "abc" and UsesPlaceholder True, this produces: Trigger, identifier: "abc",
        ' identifier is placeholder: True.
        Return $"Trigger, identifier: ""{PName}"", identifier is placeholder: {UsesPlaceholder}"
    End Function

    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)
        ' Only PName is required; SName may be empty and still pass.
        If String.IsNullOrWhiteSpace(PName) Then Return New InvalidMetaData($"Identifier ({NameOf(PName)}) was null or empty", Me)
        Return ValidMetaData.Default
    End Function
End Class

''' <summary>
''' ImportMode records which constructor was used: file mode fills Path, Encrypter and
''' ThreadContext, and resource mode fills ResourceAssembly and ResourceName.
''' </summary>
Public Class clsImportSettings
    Public ReadOnly Property ImportMode As ImportMode

    Public ReadOnly Property Path As String
    Public ReadOnly Property Encrypter As ICrypt
    Public ReadOnly Property ThreadContext As Threading.SynchronizationContext

    Public ReadOnly Property ResourceAssembly As Reflection.Assembly
    Public ReadOnly Property ResourceName As String
    Public Property PrintDebugMessages As Boolean
    Public Property DebugMessageHandler As Action(Of String)

    Public Shared Function FromFile(path As String, Optional basePath As String = Nothing, Optional encrypter As ICrypt = Nothing, Optional threadContext As Threading.SynchronizationContext = Nothing) As clsImportSettings
        ' The paths are joined only when basePath is non-empty and path is not Nothing; for
        ' example, basePath "C:\data" with path "x.json" gives "C:\data\x.json". Path.Combine
        ' returns path unchanged if it is already rooted.
        Dim fullPath = If(String.IsNullOrEmpty(basePath) OrElse path Is Nothing, path, System.IO.Path.Combine(basePath, path))
        Return New clsImportSettings(fullPath, encrypter, threadContext)
    End Function

    Public Shared Function FromResource(Of TAssembly)(resourceName As String) As clsImportSettings
        ' Uses the assembly that declares TAssembly; Encrypter and ThreadContext stay Nothing for
        ' resource imports.
        Dim ass = GetType(TAssembly).Assembly()
        Return New clsImportSettings(ass, resourceName)
    End Function

    Public Sub New(path As String, Optional encrypter As ICrypt = Nothing, Optional threadContext As Threading.SynchronizationContext = Nothing)
        _Path = path
        _Encrypter = encrypter
        _ThreadContext = threadContext
        _ImportMode = ImportMode.File
    End Sub

    Public Sub New(assembly As Reflection.Assembly, resourceName As String)
        ResourceAssembly = assembly
        Me.ResourceName = resourceName
        _ImportMode = ImportMode.Resource
    End Sub

    Public Sub SetDebugMessageHandler(handler As Action(Of String))
        ' Keeps the flag in step with the handler, so passing Nothing turns debug printing off.
        DebugMessageHandler = handler
        PrintDebugMessages = handler IsNot Nothing
    End Sub

End Class

''' <summary>
''' By default, init and dispose are called and data is not loaded from the database.
''' </summary>
Public Class clsMacroAssemblyInitPayload

    Public Property CallInit As Boolean = True
    Public Property CallDispose As Boolean = True
    Public Property LoadDataFromDB As Boolean = False

End Class

Public Class DatakonfigCollection

    Public Sub New(datakonfigs As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig), sNameKeySelectorFunction As Func(Of String, String), description As String)
        ' The dictionary is stored by reference, so later changes made through either the caller
        ' or this object are seen by both.
        Me.Datakonfigs = datakonfigs
        Me.SNameKeySelectorFunction = sNameKeySelectorFunction
        Me.Description = description
    End Sub

    Public ReadOnly Property Datakonfigs As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)
    Public ReadOnly Property SNameKeySelectorFunction As Func(Of String, String)
    Public ReadOnly Property Description As String
End Class


Public Class clsDateString
    Public ReadOnly Property Timestamp As Date
    Public ReadOnly Property StringValue As String
    Public ReadOnly Property Priority As MessagePriority

    Public Sub New(stringValue As String, Optional timestamp As Date? = Nothing, Optional priority As MessagePriority = MessagePriority.Default)
        ' A missing timestamp becomes the local time at which the object is built, not the time it
        ' is logged.
        Me.Timestamp = If(timestamp, Date.Now)
        Me.StringValue = stringValue
        Me.Priority = priority
    End Sub

    ''' <summary>
    ''' Priority is left at the enum's zero value here rather than being set explicitly.
    ''' </summary>
    Public Sub New()
        Timestamp = Date.Now
        StringValue = ""
    End Sub
End Class

Public Module clsDateStringExtensions
    <Extension()>
    Public Sub Add(collection As List(Of clsDateString), stringValue As String, Optional timestamp As Date? = Nothing, Optional priority As MessagePriority = MessagePriority.Default)
        collection.Add(New clsDateString(stringValue, timestamp, priority))
    End Sub
End Module

''' <summary>
''' An immutable pair; both fields are set only in the constructor.
''' </summary>
Public Class clsGenericKeyVal(Of TKey, TValue)
    Public ReadOnly Key As TKey
    Public ReadOnly Value As TValue

    Public Sub New(key As TKey, value As TValue)
        Me.Key = key
        Me.Value = value
    End Sub
End Class

Public Class clsStringBoolKeyVal
    ''' <summary>
    ''' SQLite assigns ID on insert because of PrimaryKey and AutoIncrement; new rows leave it at 0
    ''' before insertion.
    ''' </summary>
    <PrimaryKey, AutoIncrement>
    Public Property ID As Integer

    Public Property Key As String
    Public Property Value As Boolean

End Class

Public Class clsStringIntegerKeyVal
    <PrimaryKey, AutoIncrement>
    Public Property ID As Integer

    Public Property Key As String
    Public Property Value As Integer

End Class
