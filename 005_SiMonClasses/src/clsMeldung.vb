Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>A message (notification) sent by rules and macros.</summary>
Public Class clsMeldung
    Implements IDevOpsChangeable(Of clsMeldung), ISavable

    ''' <summary>
    ''' The numbers are set explicitly. Json.NET writes enums as numbers by default, so renumbering
    ''' would change the meaning of saved Typ values.
    ''' </summary>
    Public Enum MeldungTyp
        Email = 0
        SMS = 1
        PUSH = 2
        Snapshot = 3
        CollectiveMessage = 4
        Net_WCF = 5
        PNP_WCF = 6
    End Enum

    ''' <summary>
    ''' ID has no ShallowEqualProperty attribute. Identity for DevOps is sName.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    <ShallowEqualProperty>
    Public Property Typ As MeldungTyp
    ''' <summary>Recipient (address, number, push target).</summary>
    <ShallowEqualProperty>
    Public Property Ziel As String
    ''' <summary>
    ''' Text1 to Text5 form the message body. getFullTextForEmail joins them.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property Text1 As String
    <ShallowEqualProperty>
    Public Property Text2 As String
    <ShallowEqualProperty>
    Public Property Text3 As String
    <ShallowEqualProperty>
    Public Property Text4 As String
    <ShallowEqualProperty>
    Public Property Text5 As String
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>Text1 .. Text5 as mail body, one line each; empty texts are left out.</summary>
    Public Function getFullTextForEmail() As String
        ' Only Nothing and empty strings are dropped, so whitespace-only texts stay. Text1 "A",
        ' Text2 Nothing and Text3 "B" give "A" & vbLf & "B". Lines are separated by LF alone, not
        ' CRLF.
        Return String.Join(vbLf, {Text1, Text2, Text3, Text4, Text5}.Where(Function(t) Not String.IsNullOrEmpty(t)))
    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first value is used. A Nothing or empty array leaves sName as it is.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        ' Messages are filed under DevOpsSaveType.Notification.
        Return DevOpsSaveType.Notification
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    Public Function ShallowEquals(other As clsMeldung) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMeldung).ShallowEquals
        ' ShallowCompareHelper does the comparison and reports either True or the unequal
        ' property.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>A mail account (POP3/SMTP).</summary>
Public Class clsMail
    Implements IDevOpsChangeable(Of clsMail), ISavable

    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    ''' <summary>
    ''' Server, Port, Username, Passwort and SSL take part in shallow comparison.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property Server As String
    <ShallowEqualProperty>
    Public Property Port As Integer
    <ShallowEqualProperty>
    Public Property Username As String
    ''' <summary>
    ''' Passwort may hold plain or encrypted text, as recorded by PwIsCrypted. PwIsCrypted itself
    ''' carries no ShallowEqualProperty attribute.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property Passwort As String
    <ShallowEqualProperty>
    Public Property SSL As Boolean
    ''' <summary>True when Passwort holds the encrypted text.</summary>
    Public Property PwIsCrypted As Boolean
    ''' <summary>
    ''' HasUnsavedChanges is excluded from both XML and JSON.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first value is used. A Nothing or empty array changes nothing.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        ' Mail accounts are filed under DevOpsSaveType.Mail.
        Return DevOpsSaveType.Mail
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    Public Function ShallowEquals(other As clsMail) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMail).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>A SiMon program seen on the network (UDP list).</summary>
Public Class clsSiMonInstanz
    ''' <summary>
    ''' InstanzTyp has explicit numeric values, so the numbers stay fixed if members are reordered.
    ''' </summary>
    Public Enum InstanzTyp
        _Unknown = 0
        _Viewer = 1
        Host = 2
        XNSystem = 3
    End Enum

    ''' <summary>
    ''' clsSiMonInstanz is a plain data holder with no behaviour. LastSeen is a Date.
    ''' </summary>
    Public Property Name As String
    Public Property IP As String
    Public Property Port As Integer
    Public Property Typ As InstanzTyp
    Public Property Version As String
    Public Property LastSeen As Date
End Class
