' Holds the settings of one OPC client (endpoint, active flag, name, description and interval)
' plus its read and write item lists. Each of its five explicit setters raises PropertyChanged.
' Through IDevOpsChangeable the client is named by SName and saved as OPCClients. ShallowEquals
' compares the client's own marked properties, then ReadAddrs, then WriteAddrs, and returns the
' first difference it finds. SetIdentifier does nothing, so renaming goes through SName directly.
Imports System.Collections.ObjectModel
Imports CommunityToolkit.Mvvm.ComponentModel
Imports Newtonsoft.Json
Imports OneOf
Imports OneOf.Types

Partial Public Class clsConfigOPCClient
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigOPCClient)
    Implements IInputOutput
    Implements ISavable

    Private _endPoint As String

    ''' <summary>
    ''' All five settings carry ShallowEqualProperty(True), unlike the plain mark used on the Modbus
    ''' classes.
    ''' </summary>
    <ShallowEqualProperty(True)>
    Public Property EndPoint As String
        Get
            Return _endPoint
        End Get
        Set(value As String)
            _endPoint = value
            OnPropertyChanged(NameOf(EndPoint))
        End Set
    End Property

    Private _aktiv As Integer

    <ShallowEqualProperty(True)>
    Public Property Aktiv As Integer
        Get
            Return _aktiv
        End Get
        Set(value As Integer)
            _aktiv = value
            OnPropertyChanged(NameOf(Aktiv))
        End Set
    End Property

    Private _sname As String

    <ShallowEqualProperty(True)>
    Public Overloads Property SName As String
        Get
            Return _sname
        End Get

        Set(value As String)
            _sname = value
            OnPropertyChanged(NameOf(SName))
        End Set
    End Property

    Private _bez As String

    <ShallowEqualProperty(True)>
    Public Overloads Property Bez As String
        Get
            Return _bez
        End Get
        Set(value As String)
            _bez = value
            OnPropertyChanged(NameOf(Bez))
        End Set
    End Property

    Private _interval As Integer

    <ShallowEqualProperty(True)>
    Public Overloads Property Interval As Integer
        Get
            Return _interval
        End Get
        Set(value As Integer)
            _interval = value
            OnPropertyChanged(NameOf(Interval))
        End Set
    End Property

    ''' <summary>
    ''' Both lists hold clsConfigOPCClientItem and are created with the client, so the only thing
    ''' separating a read item from a write item is which list it sits in.
    ''' </summary>
    Property ReadAddrs As New ObservableCollection(Of clsConfigOPCClientItem)
    Property WriteAddrs As New ObservableCollection(Of clsConfigOPCClientItem)

    ''' <summary>
    ''' Excluded from all three serializers, so a loaded client starts with False.
    ''' </summary>
    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function


    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsConfigOPCClient) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigOPCClient).ShallowEquals
        Dim result As [True] = Nothing
        Dim info As UnequalPropertyValueInfo = Nothing
        ' A helper result other than True is returned immediately, and neither list is compared.
        If Not ShallowCompareHelper.AreShallowEqual(Me, other).TryPickT0(result, info) Then Return info

        ' ReadAddrs is compared before WriteAddrs, so its difference is the one reported when both
        ' lists differ.
        If Not ShallowCompareHelper.AreShallowEqual(Of ObservableCollection(Of clsConfigOPCClientItem), clsConfigOPCClientItem)(Me.ReadAddrs, other.ReadAddrs).TryPickT0(result, info) Then Return info
        If Not ShallowCompareHelper.AreShallowEqual(Of ObservableCollection(Of clsConfigOPCClientItem), clsConfigOPCClientItem)(Me.WriteAddrs, other.WriteAddrs).TryPickT0(result, info) Then Return info

        Return New [True]
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.OPCClients
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' Lists only SName, matching GetIdentifier.
        Return {NameOf(SName)}
    End Function


End Class
