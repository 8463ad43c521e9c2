' Holds one BACnet server property entry, identified by refDK alone, with a link to its
' clsDataKonfig that all three serializers skip. Comparison is handed to ShallowCompareHelper.
Imports CommunityToolkit.Mvvm.ComponentModel

Public Class clsBACnetServerProperty
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsBACnetServerProperty)

    <Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property myDK As clsDataKonfig

    Private _Key As String

    ''' <summary>
    ''' Only this setter raises PropertyChanged, named "Key" through the caller-name default of
    ''' OnPropertyChanged.
    ''' </summary>
    Public Property Key As String
        Get
            Return Me._Key
        End Get
        Set(value As String)
            Me._Key = value
            MyBase.OnPropertyChanged()
        End Set
    End Property


    Public Property refDK As String


    <MemoryColumn>
    Public Property instance As String

    Public Property ObjectType As Integer

    Public Property ObjectOrder As Integer

    ''' <summary>
    ''' Uses refDK alone, so two entries with the same refDK share an identifier even when their
    ''' instance differs.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{Me.refDK}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'Uneditable right now
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BACNetServerProperty
    End Function

    Public Function ShallowEquals(other As clsBACnetServerProperty) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IShallowComparable(Of clsBACnetServerProperty).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refDK)}
    End Function
End Class
