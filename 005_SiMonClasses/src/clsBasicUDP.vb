' Holds the configuration of one UDP channel: its address, port, name, reference names, crypt and
' active settings. Next to these sit runtime objects such as reader threads, a string buffer, a
' timer and UDP clients, all excluded from XML. The configuration setters raise PropertyChanged
' with the property's name, and setting refsName also rebuilds RefstringList. The name is the
' identifier and can be set through SetIdentifier, while comparison goes through
' ShallowCompareHelper.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class clsBasicUDP
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsBasicUDP)
    Implements IInputOutput
    Implements ISavable

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Without a name the event carries Nothing, which by the INotifyPropertyChanged convention
    ''' signals that all properties may have changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' These runtime members are XmlIgnore, so XML deserialization leaves them at their initial
    ''' empty or unset state.
    ''' </summary>
    <XmlIgnore> Public MyReadThreads As ObservableCollection(Of Thread) = New ObservableCollection(Of Thread)
    <XmlIgnore> Public Puffer As BlockingCollection(Of String) = New BlockingCollection(Of String)
    <XmlIgnore> Public PufferTimer As System.Timers.Timer
    <XmlIgnore> Public MyClients As ObservableCollection(Of UdpClient) = New ObservableCollection(Of UdpClient)
    <XmlIgnore> Public MainDK As clsDataKonfig

    ''' <summary>
    ''' Starts True and raises no change notification when set.
    ''' </summary>
    Private m_Running As Boolean = True
    <MemoryColumn>
    Public Property Running As Boolean
        Get
            Return m_Running
        End Get
        Set(value As Boolean)
            m_Running = value
        End Set
    End Property


    Private m_IP As String = "255.255.255.255"
    <ShallowEqualProperty(True, False)>
    Public Property IP As String
        Get
            Return m_IP
        End Get
        Set(value As String)
            m_IP = value
            NotifyPropertyChanged("IP")
        End Set
    End Property

    ''' <summary>
    ''' The string literal is converted to a Long by implicit conversion when the object is created.
    ''' </summary>
    Private m_Port As Long = "18980"
    <ShallowEqualProperty(True, False)>
    Public Property Port As Long
        Get
            Return m_Port
        End Get
        Set(value As Long)
            m_Port = value
            NotifyPropertyChanged("Port")
        End Set
    End Property


    Private m_ID As Long
    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged("ID")
        End Set
    End Property


    Private m_sName As String
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged("sName")
        End Set
    End Property

    ''' <summary>
    ''' Splits on "|" with empty entries removed, so "A|B||C" gives A, B and C, and "A|" gives only
    ''' A. A value without "|" becomes the only entry, so an empty string yields a list holding one
    ''' empty string. The split branch assigns a new list, while the other branch clears and refills
    ''' the existing one.
    ''' </summary>
    Private m_refsName As String
    <ShallowEqualProperty(True, False)>
    Public Property refsName As String
        Get
            Return m_refsName
        End Get
        Set(value As String)
            m_refsName = value
            If m_refsName.Contains("|") Then
                RefstringList = (m_refsName.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)).ToList
            Else
                RefstringList.Clear()
                RefstringList.Add(m_refsName)
            End If
            NotifyPropertyChanged("refsName")
        End Set
    End Property

    ''' <summary>
    ''' Excluded from XML, so its contents come only from the refsName setter.
    ''' </summary>
    <XmlIgnore> Public RefstringList As List(Of String) = New List(Of String)
    <XmlIgnore> Public RefList As List(Of clsDataKonfig) = New List(Of clsDataKonfig)

    Private m_Crypt As Integer
    <ShallowEqualProperty(True, False)>
    Public Property Crypt As Integer
        Get
            Return m_Crypt
        End Get
        Set(value As Integer)
            m_Crypt = value
            NotifyPropertyChanged("Crypt")
        End Set
    End Property


    Private m_Aktiv As Integer = 1
    <ShallowEqualProperty(True, False)>
    Public Property Aktiv As Integer
        Get
            Return m_Aktiv
        End Get
        Set(value As Integer)
            m_Aktiv = value
            NotifyPropertyChanged("Aktiv")
        End Set
    End Property


    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.sName
    End Function

    ''' <summary>
    ''' A null or empty array is ignored. Otherwise only the first value is used, and it is assigned
    ''' through sName so PropertyChanged fires.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
        Me.sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsBasicUDP) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IShallowComparable(Of clsBasicUDP).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BasicUDP
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function
End Class
