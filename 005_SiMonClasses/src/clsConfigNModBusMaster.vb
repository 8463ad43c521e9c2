' Holds the settings of one Modbus master (IP address, port, active flag, slave id, interval and
' register formats) together with its lists of read and write items. Each setter that calls
' OnPropertyChanged keeps bound views in step with edits. Through IDevOpsChangeable the master is
' named by SName and reports the ModbusMaster save type. It compares with another master first on
' its own marked properties and then on ReadAddrs and WriteAddrs, in that order. HasUnsavedChanges
' is kept out of every serializer, so it exists only in memory.
Imports System.Collections.ObjectModel
Imports CommunityToolkit.Mvvm.ComponentModel
Imports Newtonsoft.Json
Imports OneOf
Imports OneOf.Types

Partial Public Class clsConfigNModBusMaster
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigNModBusMaster)
    Implements IInputOutput
    Implements ISavable

    ''' <summary>
    ''' Backs IPadresse; the setter stores any string exactly as given, with no parsing or
    ''' validation, and then raises PropertyChanged.
    ''' </summary>
    Private _ipadresse As String

    <ShallowEqualProperty>
    <FormattedProperty(FormatPropertyType.IP)>
    Public Property IPadresse As String
        Get
            Return _ipadresse
        End Get
        Set(value As String)
            _ipadresse = value
            OnPropertyChanged(NameOf(IPadresse))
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
            OnPropertyChanged(NameOf(Port))
        End Set
    End Property

    Private _aktiv As Integer

    <ShallowEqualProperty>
    Public Property Aktiv As Integer
        Get
            Return _aktiv
        End Get
        Set(value As Integer)
            _aktiv = value
            OnPropertyChanged(NameOf(Aktiv))
        End Set
    End Property

    ''' <summary>
    ''' Backs SName, which serves as the identifier; its setter raises no PropertyChanged, and the
    ''' property carries no ShallowEqualProperty mark.
    ''' </summary>
    Private _sname As String

    Public Overloads Property SName As String
        Get
            Return _sname
        End Get

        Set(value As String)
            _sname = value
        End Set
    End Property


    Private _bez As String
    <ShallowEqualProperty>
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

    <ShallowEqualProperty>
    Public Overloads Property Interval As Integer
        Get
            Return _interval
        End Get
        Set(value As Integer)
            _interval = value
            OnPropertyChanged(NameOf(Interval))
        End Set
    End Property

    Private _regdataformat As ModbusDataFormat

    <ShallowEqualProperty>
    Public Property RegDataFormat As ModbusDataFormat
        Get
            Return _regdataformat
        End Get

        Set(value As ModbusDataFormat)

            _regdataformat = value
            OnPropertyChanged(NameOf(RegDataFormat))

        End Set
    End Property

    Private _crossregdataformat As ModbusDataFormat

    <ShallowEqualProperty>
    Public Property CrossRegDataFormat As ModbusDataFormat
        Get
            Return _crossregdataformat
        End Get

        Set(value As ModbusDataFormat)

            _crossregdataformat = value
            OnPropertyChanged(NameOf(CrossRegDataFormat))

        End Set
    End Property

    Private _slaveID As Integer

    <ShallowEqualProperty>
    Public Property SlaveId As Integer
        Get
            Return _slaveID
        End Get

        Set(value As Integer)

            _slaveID = value
            OnPropertyChanged(NameOf(SlaveId))

        End Set
    End Property

    ''' <summary>
    ''' Both lists are created with the object, so they are not Nothing after construction;
    ''' replacing one through its setter raises no PropertyChanged.
    ''' </summary>
    Property ReadAddrs As New ObservableCollection(Of clsConfigNModBusReadAddr)
    Property WriteAddrs As New ObservableCollection(Of clsConfigNModBusWriteAddr)

    ''' <summary>
    ''' Excluded from Newtonsoft.Json, System.Text.Json and XmlSerializer, so a master loaded
    ''' through any of them starts with False.
    ''' </summary>
    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function


    ''' <summary>
    ''' A null or empty argument list leaves SName unchanged; otherwise only the first value is
    ''' used, so SetIdentifier("M2", "x") sets SName to "M2".
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
        SName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigNModBusMaster) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModBusMaster).ShallowEquals
        Dim result As [True] = Nothing
        Dim info As UnequalPropertyValueInfo = Nothing
        ' TryPickT0 is false when the helper returned UnequalPropertyValueInfo; that info is
        ' handed back at once, so neither list is compared.
        If Not ShallowCompareHelper.AreShallowEqual(Me, other).TryPickT0(result, info) Then Return info

        ' The lists are compared in a fixed order, ReadAddrs before WriteAddrs, so when both
        ' differ the reported difference comes from ReadAddrs.
        If Not ShallowCompareHelper.AreShallowEqual(Of ObservableCollection(Of clsConfigNModBusReadAddr), clsConfigNModBusReadAddr)(Me.ReadAddrs, other.ReadAddrs).TryPickT0(result, info) Then Return info
        If Not ShallowCompareHelper.AreShallowEqual(Of ObservableCollection(Of clsConfigNModBusWriteAddr), clsConfigNModBusWriteAddr)(Me.WriteAddrs, other.WriteAddrs).TryPickT0(result, info) Then Return info

        ' Reached only when all three comparisons yielded True.
        Return New [True]
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusMaster
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' Lists only SName, matching what GetIdentifier returns.
        Return {NameOf(SName)}
    End Function

End Class
