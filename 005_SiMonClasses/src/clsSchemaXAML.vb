Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>A XAML screen of the visualisation.</summary>
Public Class clsSchemaXAML
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsSchemaXAML), ISavable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When this is called from a property setter, CallerMemberName supplies that property's name
    ''' for PropertyChanged.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' ID carries no ShallowEqualProperty mark, unlike sName, bez, bXAML and isStatic.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    <ShallowEqualProperty>
    Public Property bez As String
    ''' <summary>The XAML text.</summary>
    <ShallowEqualProperty(True, True)>
    Public Property bXAML As String
    <ShallowEqualProperty>
    Public Property isStatic As Integer
    ''' <summary>
    ''' The loaded object is left out of XML and JSON serialization, so a deserialized screen has it
    ''' as Nothing.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property myObjectBAML As Object
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' The screen is identified only by sName.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first value is used; a Nothing or empty array leaves sName unchanged.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.XAML
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' The single name listed here matches the property that SetIdentifier writes.
        Return {NameOf(sName)}
    End Function

    ''' <summary>
    ''' Returns either True or an UnequalPropertyValueInfo from
    ''' ShallowCompareHelper.AreShallowEqual.
    ''' </summary>
    Public Function ShallowEquals(other As clsSchemaXAML) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsSchemaXAML).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
