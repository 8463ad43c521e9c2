' Holds one REST API method definition as a savable configuration record: name, return type text,
' body, an active flag and a minimum and maximum version number. It identifies itself by ID,
' reports the REST_API_Methods save category and hands comparison with another instance to
' ShallowCompareHelper, which returns True or an UnequalPropertyValueInfo. SetIdentifier is empty,
' so the identifier cannot be changed through IDevOpsChangeable.
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports OneOf

Public Class clsConfigApiMethod
    Implements ISavable
    Implements IDevOpsChangeable(Of clsConfigApiMethod)
    Implements IInputOutput


    ''' <summary>
    ''' ID is the one value property without ShallowEqualProperty; the six others below all carry
    ''' it.
    ''' </summary>
    Public Property ID As Long
    <ShallowEqualProperty>
    Public Property MethodName As String
    <ShallowEqualProperty>
    Public Property ReturnValueType As String
    <ShallowEqualProperty>
    Public Property MethodBody As String
    <ShallowEqualProperty>
    Public Property IsActive As Integer
    <ShallowEqualProperty>
    Public Property MinVersion As Integer
    <ShallowEqualProperty>
    Public Property MaxVersion As Integer


    <Newtonsoft.Json.JsonIgnore> <XmlIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return ID.ToString()
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'no Id
    End Sub

    Public Function ShallowEquals(other As clsConfigApiMethod) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigApiMethod).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.REST_API_Methods
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(ID)}
    End Function
End Class
