Imports Newtonsoft.Json
Imports OneOf

''' <summary>
''' Finds the metadata line ("'meta: {json}") in the code of a macro, macro template or formula and
''' parses it. The line is the first code line, or the second when the first is the
''' "'TriggerDK:" line.
''' </summary>
Public MustInherit Class clsMetaDataParserBase(Of T As Class)
    Implements IMetaDataParserBase(Of T)

    ''' <summary>
    ''' A match ignores leading blanks and case, so "  'META: {...}" counts as a metadata line. The
    ''' text after these six characters is taken as JSON.
    ''' </summary>
    Protected Friend Const _MetaIdentifier As String = "'meta:"
    Protected Friend Const _TriggerIdentifier As String = "'TriggerDK:"

    ''' <summary>
    ''' _SName and _Code are fixed by the constructor. The other three fields are only filled by
    ''' ParseData, so before it runs HasMetaData is False and the line is -1.
    ''' </summary>
    Private ReadOnly _SName As String
    Private ReadOnly _Code As String
    Private _MetaData As T
    Private _HasMetaData As Boolean
    ''' <summary>
    ''' -1 means no metadata line was found. Otherwise the field holds the 1-based line number,
    ''' which is 1 or 2.
    ''' </summary>
    Private _MetaDataLine As Integer = -1

    ''' <summary>
    ''' The constructor does not parse. The derived constructors call ParseData when their parseData
    ''' argument is True.
    ''' </summary>
    Public Sub New(sName As String, code As String)
        _SName = sName
        _Code = code
    End Sub

    ''' <summary>
    ''' The argument is the trimmed text after "'meta:". ParseData catches a JsonException thrown
    ''' here, and any other exception reaches its caller.
    ''' </summary>
    Protected MustOverride Function ParseMetaStringToMetaData(metastring As String) As T
    Protected MustOverride Function GetEmptyMetaDataItem() As T

    ''' <summary>Case-insensitive test of the line start, leading blanks ignored.</summary>
    Protected Shared Function StringStartsWith(line As String, identifier As String) As Boolean
        ' A Nothing line, for example FirstOrDefault on empty code, counts as no match instead of
        ' throwing.
        If line Is Nothing Then Return False
        Return line.TrimStart().StartsWith(identifier, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Finds the metadata line (1-based line number) in line 1, or in line 2 after a TriggerDK line.
    ''' </summary>
    Protected Friend Overridable Function TryGetMetaString(macrocode As String, ByRef metaDataString As String, ByRef metaDataFoundInLine As Integer) As Boolean
        ' Both outputs are reset first, so every False return leaves Nothing and -1.
        metaDataString = Nothing
        metaDataFoundInLine = -1
        If String.IsNullOrWhiteSpace(macrocode) Then Return False

        ' The lines come from GetMacroCodeLines, that is, the code given to the constructor.
        Dim lines = GetMacroCodeLines()
        Dim index = If(lines.Length > 1 AndAlso StringStartsWith(lines(0), _TriggerIdentifier), 1, 0)
        If lines.Length <= index OrElse Not StringStartsWith(lines(index), _MetaIdentifier) Then Return False

        metaDataString = lines(index)
        metaDataFoundInLine = index + 1
        Return True
    End Function

    ''' <summary>
    ''' Splits macro code into its metadata line ("'meta: ...", line 1 or after the TriggerDK line)
    ''' and the remaining code. False when the code has no metadata line.
    ''' </summary>
    Public Shared Function TryGetMetaStringFromMacroCode(code As String, ByRef metaString As String, ByRef codeWithoutMeta As String) As Boolean
        ' Unlike TryGetMetaString, this Shared method works on the code passed in and needs no
        ' parser instance. On every False return, codeWithoutMeta is the unchanged input.
        metaString = Nothing
        codeWithoutMeta = code
        If String.IsNullOrWhiteSpace(code) Then Return False
        ' CRLF is turned into LF before splitting, so Windows and Unix line endings split alike. A
        ' lone CR is not split.
        Dim lines = code.Replace(vbCrLf, vbLf).Split(vbLf).ToList()
        Dim index = If(lines.Count > 1 AndAlso StringStartsWith(lines(0), _TriggerIdentifier), 1, 0)
        If lines.Count <= index OrElse Not StringStartsWith(lines(index), _MetaIdentifier) Then Return False
        metaString = lines(index)
        ' Only the metadata line is removed; a TriggerDK line stays. The rest is joined with
        ' Environment.NewLine, so LF-only input comes back with the platform's line break.
        lines.RemoveAt(index)
        codeWithoutMeta = String.Join(Environment.NewLine, lines)
        Return True
    End Function

    ''' <summary>Reads the metadata line; a line that does not parse leaves no metadata.</summary>
    Public Sub ParseData() Implements IMetaDataParserBase.ParseData
        ' _MetaData is cleared first, so a repeated call cannot keep metadata from an earlier
        ' parse.
        Dim metaLine As String = Nothing
        _MetaData = Nothing
        ' _MetaDataLine is filled through the ByRef argument in the same call.
        _HasMetaData = TryGetMetaString(_Code, metaLine, _MetaDataLine)
        If Not _HasMetaData Then Return

        ' The identifier is cut by its length after TrimStart. Because the match ignored case,
        ' "'META:" is cut the same way. "  'meta: {"id":"a"}" gives {"id":"a"}.
        Dim json = metaLine.TrimStart().Substring(_MetaIdentifier.Length).Trim()
        ' If parsing fails, _HasMetaData stays True while _MetaData is Nothing. That separates a
        ' broken line from a missing one: IsMetaDataInCorrectFormat returns False, while
        ' HasMetaData returns True.
        Try
            _MetaData = ParseMetaStringToMetaData(json)
        Catch ex As JsonException
            _MetaData = Nothing
        End Try
    End Sub

    Public Function DoesTriggerDKExists() As Boolean Implements IMetaDataParserBase.DoesTriggerDKExists
        ' Only the first line is tested. Nothing code gives an empty array and so False.
        Return StringStartsWith(GetMacroCodeLines().FirstOrDefault(), _TriggerIdentifier)
    End Function

    Public Function HasMetaData() As Boolean Implements IMetaDataParserBase.HasMetaData
        ' HasMetaData is True once a metadata line was found, even if its JSON did not parse.
        Return _HasMetaData
    End Function

    ''' <summary>True when a metadata line was found and parsed; foundInLine is its 1-based line.</summary>
    Public Function IsMetaDataInCorrectFormat(ByRef foundInLine As Integer) As Boolean Implements IMetaDataParserBase.IsMetaDataInCorrectFormat
        ' foundInLine is set even on False: -1 when no line exists, or the line number when the
        ' line exists but did not parse.
        foundInLine = _MetaDataLine
        Return _HasMetaData AndAlso _MetaData IsNot Nothing
    End Function

    ''' <summary>Parsed metadata that, where it can tell, says it is valid.</summary>
    Public Function HasValidMetaData() As Boolean Implements IMetaDataParserBase.HasValidMetaData
        ' Parsed metadata whose type does not derive from clsMetaDataBase counts as valid.
        ' Otherwise IsT0 means IsValidMetaData returned its first case, ValidMetaData.
        If _MetaData Is Nothing Then Return False
        Dim metaBase = TryCast(_MetaData, clsMetaDataBase)
        Return metaBase Is Nothing OrElse metaBase.IsValidMetaData().IsT0
    End Function

    Public Function GetSName() As String Implements IMetaDataParserBase.GetSName
        Return _SName
    End Function

    Public Function GetMacroCode() As String Implements IMetaDataParserBase.GetMacroCode
        Return _Code
    End Function

    Public Function GetMacroCodeLines() As String() Implements IMetaDataParserBase.GetMacroCodeLines
        ' Nothing code yields an empty array, while an empty string yields one empty line.
        If _Code Is Nothing Then Return Array.Empty(Of String)()
        Return _Code.Replace(vbCrLf, vbLf).Split(vbLf)
    End Function

    ''' <summary>The parsed metadata, Nothing when there is none.</summary>
    Public Function GetFullMetaData() As T Implements IMetaDataParserBase(Of T).GetFullMetaData
        Return _MetaData
    End Function

    Public Function GetEmptyMetaData() As T Implements IMetaDataParserBase(Of T).GetEmptyMetaData
        ' Each call asks the derived class for a fresh item, and both derived classes create a new
        ' instance.
        Return GetEmptyMetaDataItem()
    End Function

    Public Function TryGetFullMetaData(ByRef result As T) As Boolean Implements IMetaDataParserBase(Of T).TryGetFullMetaData
        ' result is Nothing when ParseData has not run, found no line, or could not parse it.
        result = _MetaData
        Return result IsNot Nothing
    End Function
End Class

''' <summary>Parses the metadata line of a macro.</summary>
Public Class clsMacroMetaDataParser
    Inherits clsMetaDataParserBase(Of clsMacroMetaData)
    Implements IMacroMetaDataParser

    ''' <summary>
    ''' MacroText is passed as the code. A Nothing macro throws a NullReferenceException when sName
    ''' is read.
    ''' </summary>
    Public Sub New(macro As clsMacro, Optional parseData As Boolean = True)
        Me.New(macro.sName, macro.MacroText, parseData)
    End Sub

    Public Sub New(sName As String, macroCode As String, Optional parseData As Boolean = True)
        MyBase.New(sName, macroCode)
        ' Me. is needed because VB names are case-insensitive, so the parameter parseData would
        ' otherwise hide the method ParseData.
        If parseData Then Me.ParseData()
    End Sub

    Public Function ParseMetaCodeToMetaData(metastring As String) As clsMacroMetaData Implements IMacroMetaDataParser.ParseMetaCodeToMetaData
        ' Blank text gives Nothing, which ParseData records as a found but unusable line.
        ' Malformed JSON throws a Json.NET JsonException; ParseData catches it, but direct callers
        ' do not.
        If String.IsNullOrWhiteSpace(metastring) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of clsMacroMetaData)(metastring)
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsMacroMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    Protected Overrides Function GetEmptyMetaDataItem() As clsMacroMetaData
        Return New clsMacroMetaData
    End Function

    Public Function GetReplaces() As Dictionary(Of String, clsMacroReplacesMetaData) Implements IMacroMetaDataParser.GetReplaces
        ' GetReplaces returns Nothing when no metadata was parsed.
        Return GetFullMetaData()?.Replaces
    End Function

    Public Function GetMetaMacroType() As MetaMacroType Implements IMacroMetaDataParser.GetMetaMacroType
        Dim meta = GetFullMetaData()
        ' Without parsed metadata the type defaults to Templated. A parsed line lacking
        ' "metaMacroType" gives the enum's default value instead.
        Return If(meta Is Nothing, MetaMacroType.Templated, meta.MetaMacroType)
    End Function

    Public Function GetMacroTriggerDKs() As List(Of String) Implements IMacroMetaDataParser.GetMacroTriggerDKs
        ' Like the other getters, GetMacroTriggerDKs returns Nothing when there is no parsed
        ' metadata.
        Return GetFullMetaData()?.MacroTriggerDKs
    End Function

    Public Function GetMacroTemplate() As String Implements IMacroMetaDataParser.GetMacroTemplate
        Return GetFullMetaData()?.MacroTemplate
    End Function
End Class

''' <summary>Parses the metadata line of a macro template.</summary>
Public Class clsMacroTemplateMetaDataParser
    Inherits clsMetaDataParserBase(Of clsMacroTemplateMetaData)
    Implements IMacroTemplateMetaDataParser

    Public Sub New(template As clsMacroVorlage, Optional parseData As Boolean = True)
        ' MacroText is passed as the code. A Nothing template throws when sName is read.
        Me.New(template.sName, template.MacroText, parseData)
    End Sub

    Public Sub New(sName As String, macroCode As String, Optional parseData As Boolean = True)
        MyBase.New(sName, macroCode)
        ' Me. distinguishes the method from the parameter of the same name in case-insensitive VB.
        If parseData Then Me.ParseData()
    End Sub

    Public Function ParseMetaCodeToMetaData(metastring As String) As clsMacroTemplateMetaData Implements IMacroTemplateMetaDataParser.ParseMetaCodeToMetaData
        ' Blank text gives Nothing. Malformed JSON throws a JsonException, which only ParseData
        ' catches.
        If String.IsNullOrWhiteSpace(metastring) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of clsMacroTemplateMetaData)(metastring)
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsMacroTemplateMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    Protected Overrides Function GetEmptyMetaDataItem() As clsMacroTemplateMetaData
        Return New clsMacroTemplateMetaData
    End Function

    Public Function GetInputDKs() As List(Of clsIODKMetaData) Implements IMacroTemplateMetaDataParser.GetInputDKs
        ' GetInputDKs and GetOutputDKs return Nothing without parsed metadata.
        Return GetFullMetaData()?.InputDKs
    End Function

    Public Function GetOutputDKs() As List(Of clsIODKMetaData) Implements IMacroTemplateMetaDataParser.GetOutputDKs
        Return GetFullMetaData()?.OutputDKs
    End Function
End Class

''' <summary>Metadata of a macro: the template it uses and what replaces the template's placeholders.</summary>
Public Class clsMacroMetaData
    ''' <summary>
    ''' The JSON keys are the lowerCamel names given here, as in 'meta:
    ''' {"macroTemplate":"T1","replaces":{}}. Keys missing from the line keep the initializer
    ''' values, an empty ID and empty collections.
    ''' </summary>
    <JsonProperty(PropertyName:="id")>
    Public Property ID As String = ""
    <JsonProperty(PropertyName:="macroTemplate")>
    Public Property MacroTemplate As String
    <JsonProperty(PropertyName:="metaMacroType")>
    Public Property MetaMacroType As MetaMacroType
    <JsonProperty(PropertyName:="macroTriggerDKs")>
    Public Property MacroTriggerDKs As New List(Of String)
    ''' <summary>Keyed by the placeholder name (PName) of the template input.</summary>
    <JsonProperty(PropertyName:="replaces")>
    Public Property Replaces As New Dictionary(Of String, clsMacroReplacesMetaData)
End Class

''' <summary>What replaces one template input: a data point name or a fixed value.</summary>
Public Class clsMacroReplacesMetaData
    ''' <summary>
    ''' InputType tells whether Value names a data point or is a fixed value; ValueType gives its
    ''' data type.
    ''' </summary>
    <JsonProperty(PropertyName:="inputType")>
    Public Property InputType As MetaValueInputType
    <JsonProperty(PropertyName:="value")>
    Public Property Value As String
    <JsonProperty(PropertyName:="valueType")>
    Public Property ValueType As clsDataKonfig.DataKonfigTyp
End Class

''' <summary>Metadata of a formula.</summary>
Public Class clsFormulaMetaData
    ''' <summary>
    ''' "id" is the only key read for a formula. It defaults to an empty string.
    ''' </summary>
    <JsonProperty(PropertyName:="id")>
    Public Property ID As String = ""
End Class

''' <summary>An input or output data point of a macro template.</summary>
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)>
Public Class clsIODKMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsIODKMetaData), ICloneable(Of clsIODKMetaData)

    ''' <summary>
    ''' With OptIn serialization, only members marked JsonProperty are read or written. The
    ''' parameterless constructor lets Json.NET create instances.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ioElementType As IOElementType)
        Me.IOElementType = ioElementType
    End Sub

    ''' <summary>
    ''' "pname" and "header" are left out of written JSON when Nothing. The other keys are always
    ''' written.
    ''' </summary>
    <JsonProperty(PropertyName:="sname")>
    Public Property SName As String
    ''' <summary>Placeholder name that macros replace (clsMacroMetaData.Replaces).</summary>
    <JsonProperty(PropertyName:="pname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PName As String
    <JsonProperty(PropertyName:="header", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Header As String
    <JsonProperty(PropertyName:="istrigger")>
    Public Property IsTrigger As Boolean
    <JsonProperty(PropertyName:="isplaceholder")>
    Public Property IsPlaceholder As Boolean
    <JsonProperty(PropertyName:="ishidden")>
    Public Property IsHidden As Boolean
    <JsonProperty(PropertyName:="isrequired")>
    Public Property IsRequired As Boolean
    <JsonProperty(PropertyName:="dktype")>
    Public Property DKType As clsDataKonfig.DataKonfigTyp
    <JsonProperty(PropertyName:="position")>
    Public Property Position As Integer
    <JsonProperty(PropertyName:="ioelementtype")>
    Public Property IOElementType As IOElementType

    Public Function DeepClone() As clsIODKMetaData Implements ICloneable(Of clsIODKMetaData).DeepClone
        ' MemberwiseClone copies field values. The members declared here are strings, booleans,
        ' enums and integers, so changing the copy's properties does not affect the original.
        Return DirectCast(MemberwiseClone(), clsIODKMetaData)
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Overloads Function Equals(other As clsIODKMetaData) As Boolean Implements IEquatable(Of clsIODKMetaData).Equals
        If other Is Nothing Then Return False
        ' All ten properties must match, and strings are compared ordinally and case-sensitively;
        ' two Nothing strings are equal. List(Of T).Contains and similar lookups use this overload
        ' through IEquatable.
        Return String.Equals(SName, other.SName) AndAlso String.Equals(PName, other.PName) AndAlso String.Equals(Header, other.Header) AndAlso
            IsTrigger = other.IsTrigger AndAlso IsPlaceholder = other.IsPlaceholder AndAlso IsHidden = other.IsHidden AndAlso
            IsRequired = other.IsRequired AndAlso DKType = other.DKType AndAlso Position = other.Position AndAlso IOElementType = other.IOElementType
    End Function

    ''' <summary>A placeholder needs a PName, any other entry an SName.</summary>
    Public Overrides Function IsValidMetaData() As OneOf(Of ValidMetaData, InvalidMetaData)
        ' A placeholder needs a PName and may have an empty SName; any other entry needs an SName
        ' and may lack a PName. IsPlaceholder True with PName " " is therefore invalid.
        If IsPlaceholder AndAlso String.IsNullOrWhiteSpace(PName) Then Return New InvalidMetaData($"Placeholder ({NameOf(PName)}) was null or empty", Me)
        If Not IsPlaceholder AndAlso String.IsNullOrWhiteSpace(SName) Then Return New InvalidMetaData($"{NameOf(SName)} was null or empty", Me)
        Return ValidMetaData.Default
    End Function
End Class
