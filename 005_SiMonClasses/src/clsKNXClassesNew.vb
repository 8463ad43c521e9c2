' Defines the configuration objects for KNX IP networks and MQTT brokers, together with their read
' and write data points. A clsConfigKNXNet holds the endpoint and two collections of data points.
' Each clsConfigKNXData names its network and data configuration by the strings refNet and refDK,
' while the object links myKNXNet and myDK are kept out of XML and JSON serialization. Every class
' implements IDevOpsChangeable: it reports a save type and an identifier, and compares itself to
' another instance through AreShallowEqual. Setters that call the ObservableObject method
' OnPropertyChanged report their own property name through CallerMemberName.
Imports System.Collections.ObjectModel
Imports CommunityToolkit.Mvvm.ComponentModel

Public Class clsConfigKNXData
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigKNXData)
    Implements IInputOutput


    ''' <summary>
    ''' Back-reference to the owning network, ignored by XmlSerializer, Newtonsoft.Json and
    ''' System.Text.Json, so it is neither written nor restored and stays Nothing after
    ''' deserialization until code assigns it.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property myKNXNet As clsConfigKNXNet

    ''' <summary>
    ''' Like myKNXNet, this linked object is skipped by all three serializers; only the plain-value
    ''' properties of this class are written.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property myDK As clsDataKonfig
    Private _address As String
    ''' <summary>
    ''' address, KNXTyp_main, KNXTyp_sub, KNXTyp, refDK and doRequest carry ShallowEqualProperty;
    ''' refNet does not.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property address As String
        Get
            Return _address
        End Get
        Set(value As String)
            _address = value
        End Set
    End Property
    Private _KNXTyp_main As Integer
    <MemoryColumn>
    <ShallowEqualProperty>
    Public Property KNXTyp_main As Integer
        Get
            Return _KNXTyp_main
        End Get
        Set(value As Integer)
            _KNXTyp_main = value
        End Set
    End Property

    Private _KNXTyp_sub As Integer
    <MemoryColumn>
    <ShallowEqualProperty>
    Public Property KNXTyp_sub As Integer
        Get
            Return _KNXTyp_sub
        End Get
        Set(value As Integer)
            _KNXTyp_sub = value
        End Set
    End Property

    Private _KNXTyp As String
    <ShallowEqualProperty>
    <FormattedProperty(FormatPropertyType.KNXType)>
    Public Property KNXTyp As String
        Get
            Return _KNXTyp
        End Get
        Set(value As String)
            _KNXTyp = value

            ' Splits at the first dot: the part before goes to KNXTyp_main and the part after to
            ' KNXTyp_sub, so "9.001" gives 9 and 1. With no dot, or a dot as the first character,
            ' both numbers keep their earlier values. A part that is not a whole number makes
            ' TryParse write 0, so "9.1.2" gives 9 and 0. Setting KNXTyp_main or KNXTyp_sub
            ' directly does not update this text.
            Dim ind = value.IndexOf(".")
            If ind > 0 Then
                Integer.TryParse(value.Substring(0, ind), _KNXTyp_main)
                Integer.TryParse(value.Substring(ind + 1), _KNXTyp_sub)
            End If
        End Set
    End Property
    Public Property refNet As String
    <ShallowEqualProperty>
    Public Property refDK As String
    <ShallowEqualProperty>
    Public Property doRequest As Integer

    ''' <summary>
    ''' Joins refDK, refNet, address and the two type numbers with the separator "#~#~#". For refDK
    ''' "A", refNet "N", address "1/2/3" and KNXTyp "9.001", the result is
    ''' "A#~#~#N#~#~#1/2/3#~#~#9#~#~#1". A Nothing string becomes an empty segment in the
    ''' interpolation.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refDK}#~#~#{refNet}#~#~#{address}#~#~#{KNXTyp_main}#~#~#{KNXTyp_sub}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsConfigKNXData) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXData).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.KNXData
    End Function

    ''' <summary>
    ''' Names only refNet and refDK, while GetIdentifier also folds in address and both type
    ''' numbers.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refNet), NameOf(refDK)}
    End Function
End Class

''' <summary>
''' Read-direction data point with the base properties unchanged. It adds an IDevOpsChangeable
''' implementation for its own type, so instances can be compared as clsConfigKNXReadData.
''' </summary>
Public Class clsConfigKNXReadData
    Inherits clsConfigKNXData
    Implements IDevOpsChangeable(Of clsConfigKNXReadData)
    Implements IInputOutput

    ''' <summary>
    ''' Overloads rather than overrides: a call whose argument is statically typed clsConfigKNXData
    ''' still binds to the base ShallowEquals.
    ''' </summary>
    Public Overloads Function ShallowEquals(other As clsConfigKNXReadData) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXReadData).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function
End Class
''' <summary>
''' Write-direction counterpart of clsConfigKNXReadData, with the same shape and its own typed
''' ShallowEquals.
''' </summary>
Public Class clsConfigKNXWriteData
    Inherits clsConfigKNXData
    Implements IDevOpsChangeable(Of clsConfigKNXWriteData)
    Implements IInputOutput
    Public Overloads Function ShallowEquals(other As clsConfigKNXWriteData) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXWriteData).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function
End Class
Public Class clsConfigKNXNet
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigKNXNet)
    Implements IInputOutput
    Implements ISavable


    ''' <summary>
    ''' Live connection object, typed as Object and excluded from all three serializers, so a
    ''' deserialized net has Nothing here.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public myKNXconnection As Object
    Private _localIP As String
    <MemoryColumn>
    <ShallowEqualProperty>
    Public Property localIP As String
        Get
            Return _localIP
        End Get
        Set(value As String)
            _localIP = value
            ' OnPropertyChanged without an argument lets CallerMemberName supply "localIP"; every
            ' other setter in this class raises its notification the same way.
            OnPropertyChanged()
        End Set
    End Property
    Private _interval As Integer
    <ShallowEqualProperty>
    Public Property interval As Integer
        Get
            Return _interval
        End Get
        Set(value As Integer)
            _interval = value
            OnPropertyChanged()
        End Set
    End Property
    Private _counter As Integer
    <NotUsed>
    Public Property counter As Integer
        Get
            Return _counter
        End Get
        Set(value As Integer)
            _counter = value
            OnPropertyChanged()
        End Set
    End Property


    Private _sname As String
    Public Property sname As String
        Get
            Return _sname
        End Get
        Set(value As String)
            _sname = value
            OnPropertyChanged()
        End Set
    End Property
    Private _ip As String

    <ShallowEqualProperty>
    <FormattedProperty(FormatPropertyType.IP)>
    Public Property ip As String
        Get
            Return _ip
        End Get
        Set(value As String)
            _ip = value
            OnPropertyChanged()
        End Set
    End Property
    Private _port As Integer

    <ShallowEqualProperty>
    Public Property port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
            OnPropertyChanged()
        End Set
    End Property

    Enum KNXipTyp
        tunneling = 0
        router = 1
    End Enum
    Private _ipTyp As KNXipTyp

    <ShallowEqualProperty>
    Public Property ipTyp As KNXipTyp
        Get
            Return _ipTyp
        End Get
        Set(value As KNXipTyp)
            _ipTyp = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Created empty with each instance and ignored by serialization, so a deserialized net starts
    ''' with empty ReadData and WriteData collections that deserialization does not fill.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property ReadData As New ObservableCollection(Of clsConfigKNXReadData)

    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property WriteData As New ObservableCollection(Of clsConfigKNXWriteData)

    ''' <summary>
    ''' Backed by _HasUnsavedChanged, excluded from serialization, and raises PropertyChanged under
    ''' the name HasUnsavedChanges whenever it is set.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanged
        End Get
        Set(value As Boolean)
            _HasUnsavedChanged = value
            OnPropertyChanged()
        End Set
    End Property
    Dim _HasUnsavedChanged As Boolean


    ''' <summary>
    ''' The net is identified by sname alone. SetIdentifier writes the first value back into sname,
    ''' ignoring a null or empty array and any extra values.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sname
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sname = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigKNXNet) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigKNXNet).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.KNXNet
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sname)}
    End Function
End Class

''' <summary>
''' Plain class without ObservableObject: none of its setters raise change notification, and
''' HasUnsavedChanges is a bare auto-property excluded from serialization.
''' </summary>
Public Class clsConfigMQTTBroker
    Implements IDevOpsChangeable(Of clsConfigMQTTBroker)
    Implements IInputOutput
    Implements ISavable

    Private _ipadresse As String
    <ShallowEqualProperty>
    Public Property IPadresse As String
        Get
            Return _ipadresse
        End Get
        Set(value As String)
            _ipadresse = value
        End Set
    End Property
    Private _port As Integer
    <ShallowEqualProperty>
    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property
    Private _aktiv As Integer
    Private _sname As String
    Public Property SName As String
        Get
            Return _sname
        End Get
        Set(value As String)
            _sname = value
        End Set
    End Property
    Private _bez As String
    <ShallowEqualProperty>
    Public Property Bez As String
        Get
            Return _bez
        End Get
        Set(value As String)
            _bez = value
        End Set
    End Property
    Private _Username As String
    <ShallowEqualProperty>
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property
    Private _Pass As String
    <ShallowEqualProperty>
    Public Property Pass As String
        Get
            Return _Pass
        End Get
        Set(value As String)
            _Pass = value
        End Set
    End Property
    Private _TLS As Integer
    <ShallowEqualProperty>
    Public Property TLS As Integer
        Get
            Return _TLS
        End Get
        Set(value As Integer)
            _TLS = value
        End Set
    End Property
    Private _ProtocollVersion As String = ""
    <ShallowEqualProperty>
    Public Property ProtocollVersion As String
        Get
            Return _ProtocollVersion
        End Get
        Set(value As String)
            _ProtocollVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Topic items for reading and writing. Unlike ReadData and WriteData of clsConfigKNXNet, these
    ''' collections carry no serialization-ignore attributes.
    ''' </summary>
    Public Property ReadAddrs As New ObservableCollection(Of clsConfigMQTTItem)
    Public Property WriteAddrs As New ObservableCollection(Of clsConfigMQTTItem)

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function

    ''' <summary>
    ''' Same rule as the KNX net: only the first value becomes SName, and a null or empty array
    ''' changes nothing.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        SName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigMQTTBroker) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigMQTTBroker).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.MQTTBroker
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(SName)}
    End Function

    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
End Class

''' <summary>
''' Pairs a Topic with a data configuration named by DKName, the linked clsDataKonfig object and a
''' faktor. DKName, Topic and faktor carry ShallowEqualProperty; DataKonfig does not.
''' </summary>
Public Class clsConfigMQTTItem
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigMQTTItem)
    Implements ISavable

    Private _dkName As String
    <ShallowEqualProperty>
    Public Property DKName As String
        Get
            Return _dkName
        End Get
        Set(value As String)
            _dkName = value
        End Set
    End Property
    Private _Topic As String = ""
    <ShallowEqualProperty>
    Public Property Topic As String
        Get
            Return _Topic
        End Get
        Set(value As String)
            _Topic = value
        End Set
    End Property
    Private _DataKonfig As clsDataKonfig
    ''' <summary>
    ''' The only setter in this class that raises PropertyChanged. Unlike myDK in clsConfigKNXData,
    ''' it has no serialization-ignore attributes.
    ''' </summary>
    Public Property DataKonfig As clsDataKonfig
        Get
            Return _DataKonfig
        End Get
        Set(value As clsDataKonfig)
            _DataKonfig = value
            OnPropertyChanged()
        End Set
    End Property
    Private _faktor As Double
    <ShallowEqualProperty>
    Public Property faktor As Double
        Get
            Return _faktor
        End Get
        Set(value As Double)
            _faktor = value
        End Set
    End Property

    ''' <summary>
    ''' Identified by DKName, the same single property that GetIdentifierProperties lists.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return DKName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    Public Function ShallowEquals(other As clsConfigMQTTItem) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigMQTTItem).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.MQTTItem
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(DKName)}
    End Function

    ''' <summary>
    ''' Bare flag excluded from serialization; setting it raises no PropertyChanged.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <System.Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
End Class
