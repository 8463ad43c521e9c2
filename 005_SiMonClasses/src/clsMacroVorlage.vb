Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>A macro template: code with placeholders (metadata line) that macros fill.</summary>
Public Class clsMacroVorlage
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsMacroVorlage), ISavable, IParamName

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When called from a property without an argument, CallerMemberName supplies that property's
    ''' name for the event.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    ''' <summary>
    ''' MacroText is what clsMacroTemplateMetaDataParser reads for the template's metadata line. It
    ''' and MacroXAML use the two-argument form of ShallowEqualProperty.
    ''' </summary>
    <ShallowEqualProperty(True, True)>
    Public Property MacroText As String
    <ShallowEqualProperty(True, True)>
    Public Property MacroXAML As String
    ''' <summary>
    ''' paramName01 to paramName10 are reached by number through GetParamValue and SetParamValue.
    ''' These property names must keep the two-digit pattern.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property paramName01 As String
    <ShallowEqualProperty>
    Public Property paramName02 As String
    <ShallowEqualProperty>
    Public Property paramName03 As String
    <ShallowEqualProperty>
    Public Property paramName04 As String
    <ShallowEqualProperty>
    Public Property paramName05 As String
    <ShallowEqualProperty>
    Public Property paramName06 As String
    <ShallowEqualProperty>
    Public Property paramName07 As String
    <ShallowEqualProperty>
    Public Property paramName08 As String
    <ShallowEqualProperty>
    Public Property paramName09 As String
    <ShallowEqualProperty>
    Public Property paramName10 As String

    ''' <summary>
    ''' MetaData holds the clsMacroTemplateMetaData that clsMacroTemplateMetaDataParser produces.
    ''' This member and the two lists are excluded from XML and JSON serialization.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property MetaData As clsMacroTemplateMetaData
    <XmlIgnore, JsonIgnore>
    Public Property UsedInputAndTriggerDKs As New List(Of clsIODKMetaData)
    <XmlIgnore, JsonIgnore>
    Public Property UsedOutputDKs As New List(Of clsIODKMetaData)
    ''' <summary>
    ''' FehlerFarbe is ignored only by XmlSerializer, so it still appears in JSON. Its default is
    ''' "0".
    ''' </summary>
    <XmlIgnore>
    Public Property FehlerFarbe As String = "0"
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>paramName01 .. paramName10 by number (1-based); other numbers give Nothing.</summary>
    Public Function GetParamValue(paramID As Integer) As String Implements IParamName.GetParamValue
        ' For example, 7 becomes "paramName07". Numbers outside 1 to 10 find no property and give
        ' Nothing.
        Dim p = Me.GetType().GetProperty($"paramName{paramID:00}")
        Return If(p Is Nothing, Nothing, CStr(p.GetValue(Me)))
    End Function

    Public Sub SetParamValue(paramID As Integer, paramValue As String) Implements IParamName.SetParamValue
        Dim p = Me.GetType().GetProperty($"paramName{paramID:00}")
        ' An unknown number leaves the object unchanged without an error.
        If p IsNot Nothing Then p.SetValue(Me, paramValue)
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first identifier value is taken. A Nothing or empty array changes nothing.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        ' Templates are filed under MacroTemplates, separately from clsMacro's Macros.
        Return DevOpsSaveType.MacroTemplates
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    Public Function ShallowEquals(other As clsMacroVorlage) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMacroVorlage).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
