' Describes one Modbus item: function type, data type, start address, point count, register
' formats, slave id and factor, plus the names DKNames and RefSName. Each setter notifies bindings
' through PropertyChanged. Its identifier joins RefSName, DKNames and StartAddress, while
' GetIdentifierProperties names only RefSName, and the save type is ModbusItem. The DK reference
' is kept out of every serializer.
Imports CommunityToolkit.Mvvm.ComponentModel
Imports Newtonsoft.Json
Imports OneOf
Imports OneOf.Types

Public Class clsConfigNModbusItem
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigNModbusItem)

    ''' <summary>
    ''' Excluded from Newtonsoft.Json, System.Text.Json and XmlSerializer, so an item read back
    ''' through them has DK set to Nothing until code assigns it. Because it is an auto-property, it
    ''' raises no PropertyChanged.
    ''' </summary>
    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Property DK As clsDataKonfig

    Private _dkNames As String

    <ShallowEqualProperty>
    Public Property DKNames As String
        Get
            Return _dkNames
        End Get

        Set(value As String)

            _dkNames = value
            OnPropertyChanged(NameOf(DKNames))
        End Set
    End Property

    ''' <summary>
    ''' RefSName is the only listed identifier property, and it carries no ShallowEqualProperty
    ''' mark.
    ''' </summary>
    Private _refsname As String
    Public Property RefSName As String
        Get
            Return _refsname
        End Get
        Set(value As String)
            _refsname = value
            OnPropertyChanged(NameOf(RefSName))
        End Set
    End Property

    Private _funcType As ModbusFunctionType

    <ShallowEqualProperty>
    Public Property FuncType As ModbusFunctionType
        Get
            Return _funcType
        End Get

        Set(value As ModbusFunctionType)

            _funcType = value
            OnPropertyChanged(NameOf(FuncType))
        End Set
    End Property

    Private _dataType As ModbusDataType

    <ShallowEqualProperty>
    Public Property DataType As ModbusDataType
        Get
            Return _dataType
        End Get

        Set(value As ModbusDataType)

            _dataType = value
            OnPropertyChanged(NameOf(DataType))
        End Set
    End Property

    Private _startAddress As Integer

    <ShallowEqualProperty>
    Public Property StartAddress As Integer
        Get
            Return _startAddress
        End Get

        Set(value As Integer)

            _startAddress = value
            OnPropertyChanged(NameOf(StartAddress))
        End Set
    End Property

    Private _numberOfPoints As Integer

    <ShallowEqualProperty>
    Public Property NumberOfPoints As Integer
        Get
            Return _numberOfPoints
        End Get

        Set(value As Integer)

            _numberOfPoints = value
            OnPropertyChanged(NameOf(NumberOfPoints))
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
    ''' Starts at 1 for new instances, and a deserializer that finds no value for Faktor leaves that
    ''' 1 in place.
    ''' </summary>
    Private _Faktor As Double = 1

    <ShallowEqualProperty>
    Public Property Faktor As Double
        Get
            Return _Faktor
        End Get

        Set(value As Double)

            _Faktor = value
            OnPropertyChanged(NameOf(Faktor))
        End Set
    End Property

    ''' <summary>
    ''' Cyclesinterval, like RefSName, has no ShallowEqualProperty mark.
    ''' </summary>
    Private _cyclesinterval As Integer
    Public Property Cyclesinterval As Integer
        Get
            Return _cyclesinterval
        End Get

        Set(value As Integer)

            _cyclesinterval = value
            OnPropertyChanged(NameOf(Cyclesinterval))
        End Set
    End Property

    ''' <summary>
    ''' Joins the three parts with hyphens. For example, RefSName "M1", DKNames "T1" and
    ''' StartAddress 40 give "M1-T1-40". Nothing strings become empty text, so a fresh item gives
    ''' "--0".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{RefSName}-{DKNames}-{StartAddress}"
    End Function

    ''' <summary>
    ''' Has no body, so the identifier changes only when RefSName, DKNames or StartAddress is set.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    ''' <summary>
    ''' Delegates entirely to ShallowCompareHelper; the derived read and write types add overloads
    ''' typed to themselves.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigNModbusItem) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModbusItem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusItem
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' Names only RefSName, even though GetIdentifier also uses DKNames and StartAddress.
        Return {NameOf(RefSName)}
    End Function
End Class
