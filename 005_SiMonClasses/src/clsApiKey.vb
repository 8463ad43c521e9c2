' Holds an API key record with an active flag and a validity window, and plugs it into DevOps
' change tracking through IDevOpsChangeable and ISavable. The record is identified by SName alone,
' both in GetIdentifier and in GetIdentifierProperties. ShallowEquals passes both keys to
' ShallowCompareHelper.AreShallowEqual and returns either True or an UnequalPropertyValueInfo.
Imports OneOf

Public Class clsApiKey
    Implements IDevOpsChangeable(Of clsApiKey)
    Implements ISavable

    ''' <summary>
    ''' ID has no ShallowEqualProperty attribute, unlike every other data property here.
    ''' </summary>
    Public Property ID As Integer

    <ShallowEqualProperty(True, False)>
    Public Property SName As String

    <ShallowEqualProperty(True, False)>
    Public Property Description As String

    <ShallowEqualProperty(True, False)>
    Public Property IsActive As Boolean

    <ShallowEqualProperty(True, False)>
    Public Property ValidFrom As DateTime

    <ShallowEqualProperty(True, False)>
    Public Property ValidTo As DateTime

    <ShallowEqualProperty(True, False)>
    Public Property Key As String


    <ShallowEqualProperty(True, False)>
    Public Property Access As Integer

    ''' <summary>
    ''' These ignore attributes keep the flag out of System.Text.Json, Newtonsoft and XML
    ''' serialization, so it never travels with the stored key.
    ''' </summary>
    <Text.Json.Serialization.JsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges


    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    ''' <summary>
    ''' Both bounds are compared with UtcNow and are inclusive. A key whose ValidFrom or ValidTo
    ''' equals the current instant still passes, and an inactive key fails before the dates are
    ''' checked.
    ''' </summary>
    Public Function IsValid() As Boolean
        Dim utcNow = DateTime.UtcNow

        If Not Me.IsActive Then Return False
        If utcNow < ValidFrom Then Return False
        If ValidTo < utcNow Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Only the upper bound is checked, so an inactive key or one whose ValidFrom lies in the
    ''' future is not reported as expired.
    ''' </summary>
    Public Function IsExpired() As Boolean
        Dim utcNow = DateTime.UtcNow

        Return ValidTo < utcNow

    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.SName
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ApiKey
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(SName)}
    End Function


    Public Function ShallowEquals(other As clsApiKey) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsApiKey).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
