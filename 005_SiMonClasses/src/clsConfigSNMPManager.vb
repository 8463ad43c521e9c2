' Holds the configuration of one SNMP manager and of the items it reads and writes, as observable
' objects that raise property-change notifications for bound views. clsConfigSNMPManager carries
' connection settings and two item collections, and each clsConfigSNMPManagerItem maps one Oid to
' a clsDataKonfig. Both types plug into IDevOpsChangeable comparison: the manager is identified by
' SName and an item by RefSName, and ShallowEquals hands the work to ShallowCompareHelper. The
' read and write address subclasses add only a ShallowEquals typed to themselves.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.ComponentModel
Imports OneOf
Imports OneOf.Types
Public Class clsConfigSNMPManager
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigSNMPManager)
    Implements IInputOutput


    ''' <summary>
    ''' Backing fields for the notifying properties below. Each setter stores the value and then
    ''' calls OnPropertyChanged, which takes the property name from the calling member, so a
    ''' notification is raised even when the new value equals the old one.
    ''' </summary>
    Private _ipadresse As String
    Private _port As Integer
    Private _community As String
    Private _aktiv As Integer
    Private _sname As String
    Private _bez As String
    Private _interval As Integer
    Private _timeout As Integer
    Private _version As String

    Property IPadresse As String
        Set(ByVal value As String)
            _ipadresse = value
            OnPropertyChanged()
        End Set
        Get
            Return _ipadresse
        End Get
    End Property

    Property Port As Integer
        Set(ByVal value As Integer)
            _port = value
            OnPropertyChanged()
        End Set
        Get
            Return _port
        End Get
    End Property

    Property Community As String
        Set(ByVal value As String)
            _community = value
            OnPropertyChanged()
        End Set
        Get
            Return _community
        End Get
    End Property

    Property Aktiv As Integer
        Set(ByVal value As Integer)
            _aktiv = value
            OnPropertyChanged()
        End Set
        Get
            Return _aktiv
        End Get
    End Property

    Property SName As String
        Set(ByVal value As String)
            _sname = value
            OnPropertyChanged()
        End Set
        Get
            Return _sname
        End Get
    End Property

    Property Bez As String
        Set(ByVal value As String)
            _bez = value
            OnPropertyChanged()
        End Set
        Get
            Return _bez
        End Get
    End Property

    Property Interval As Integer
        Set(ByVal value As Integer)
            _interval = value
            OnPropertyChanged()
        End Set
        Get
            Return _interval
        End Get
    End Property

    Property Timeout As Integer
        Set(value As Integer)
            _timeout = value
            OnPropertyChanged()
        End Set
        Get
            Return _timeout
        End Get
    End Property

    Property Version As String
        Set(value As String)
            _version = value
            OnPropertyChanged()
        End Set
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' ReadAddrs and WriteAddrs are auto-properties that start as a fresh empty collection on each
    ''' instance. Adding or removing items raises the collection's own change events, but assigning
    ''' a whole new collection raises no PropertyChanged.
    ''' </summary>
    Property ReadAddrs As New ObservableCollection(Of clsConfigSNMPManagerItem)

    Property WriteAddrs As New ObservableCollection(Of clsConfigSNMPManagerItem)
    ''' <summary>
    ''' The identifier is SName alone, which lines up with the single name that
    ''' GetIdentifierProperties returns.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.SNMP
    End Function

    ''' <summary>
    ''' The property-by-property comparison is done by ShallowCompareHelper, and the result is
    ''' either True or an UnequalPropertyValueInfo describing the mismatch.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigSNMPManager) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigSNMPManager).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    ''' <summary>
    ''' Indicates for the implementing type what properties identify the object
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(SName)}
    End Function
End Class

''' <summary>
''' One Oid mapped to a data configuration. It has persisted settings (DKName, RefSName, Oid, cycle
''' interval, Timeout and Faktor) and the in-memory CycleCountDown and DK.
''' </summary>
Public Class clsConfigSNMPManagerItem
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigSNMPManagerItem)

    Private _dkName As String
    Private _refsname As String
    Private _oid As String
    Private _cyclesinterval As Integer
    ''' <summary>
    ''' A freshly constructed item starts with Timeout 0 and Faktor 1.
    ''' </summary>
    Private _timeout As Integer = 0
    Private _Faktor As Integer = 1
    Private _cycleCountDown As Integer
    Private _dk As clsDataKonfig

    Property DKName As String
        Set(ByVal value As String)
            _dkName = value
            OnPropertyChanged()
        End Set
        Get
            Return _dkName
        End Get
    End Property

    Property RefSName As String
        Set(ByVal value As String)
            _refsname = value
            OnPropertyChanged()
        End Set
        Get
            Return _refsname
        End Get
    End Property

    Property Oid As String
        Set(ByVal value As String)
            _oid = value
            OnPropertyChanged()
        End Set
        Get
            Return _oid
        End Get
    End Property

    Property Cyclesinterval As Integer
        Set(ByVal value As Integer)
            _cyclesinterval = value
            OnPropertyChanged()
        End Set
        Get
            Return _cyclesinterval
        End Get
    End Property

    Property Timeout As Integer
        Set(ByVal value As Integer)
            _timeout = value
            OnPropertyChanged()
        End Set
        Get
            Return _timeout
        End Get
    End Property

    Property Faktor As Integer
        Set(ByVal value As Integer)
            _Faktor = value
            OnPropertyChanged()
        End Set
        Get
            Return _Faktor
        End Get
    End Property

    ''' <summary>
    ''' Excluded from both JSON serializers and from XML serialization, so the countdown lives only
    ''' in memory and starts at 0 on each new instance.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore, XmlIgnore, MemoryColumn>
    Property CycleCountDown As Integer
        Set(ByVal value As Integer)
            _cycleCountDown = value
            OnPropertyChanged()
        End Set
        Get
            Return _cycleCountDown
        End Get
    End Property

    ''' <summary>
    ''' The linked clsDataKonfig is also kept out of serialization; only the DKName text is
    ''' persisted, so DK stays Nothing on a deserialized item until it is assigned.
    ''' </summary>
    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore, XmlIgnore, MemoryColumn>
    Property DK As clsDataKonfig
        Set(ByVal value As clsDataKonfig)
            _dk = value
            OnPropertyChanged()
        End Set
        Get
            Return _dk
        End Get
    End Property

    ''' <summary>
    ''' Items are identified by RefSName rather than by Oid or DKName, consistent with
    ''' GetIdentifierProperties.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return RefSName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.SNMPItem
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(RefSName)}
    End Function

    Public Function ShallowEquals(other As clsConfigSNMPManagerItem) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigSNMPManagerItem).ShallowEquals

        Dim res = ShallowCompareHelper.AreShallowEqual(Me, other)
        Return res
    End Function

End Class

''' <summary>
''' The read and write subclasses add no state. Each implements IDevOpsChangeable for its own type
''' with an Overloads ShallowEquals, so two read addresses compare through the typed overload while
''' the base overload stays available.
''' </summary>
Public Class clsConfigSNMPReadAddress
    Inherits clsConfigSNMPManagerItem
    Implements IDevOpsChangeable(Of clsConfigSNMPReadAddress)


    Public Overloads Function ShallowEquals(other As clsConfigSNMPReadAddress) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigSNMPReadAddress).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

End Class

Public Class clsConfigSNMPWriteAddress
    Inherits clsConfigSNMPManagerItem
    Implements IDevOpsChangeable(Of clsConfigSNMPWriteAddress)

    Public Overloads Function ShallowEquals(other As clsConfigSNMPWriteAddress) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigSNMPWriteAddress).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

End Class
