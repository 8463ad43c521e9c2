' Holds one REST API class definition, its name and body text, as a savable configuration record.
' Through IDevOpsChangeable it reports the REST_API_Classes save category, uses ID as its
' identifier and compares itself to another instance with ShallowCompareHelper, whose result is
' either True or an UnequalPropertyValueInfo. SetIdentifier does nothing, so the ID cannot be set
' through that interface.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports OneOf

Public Class clsConfigApiClass
    Implements ISavable
    Implements IDevOpsChangeable(Of clsConfigApiClass)
    Implements IInputOutput

    ''' <summary>
    ''' ID lacks the ShallowEqualProperty mark that the name and body carry.
    ''' </summary>
    Public Property ID As Long
    <ShallowEqualProperty>
    Public Property ClassName As String
    <ShallowEqualProperty>
    Public Property ClassBody As String


    <Newtonsoft.Json.JsonIgnore> <XmlIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return ID.ToString()
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'no Id
    End Sub

    Public Function ShallowEquals(other As clsConfigApiClass) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigApiClass).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.REST_API_Classes
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(ID)}
    End Function
End Class
