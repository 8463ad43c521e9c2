' Describes one OPC item: a node id tied to the names DKName and RefSName, an integer factor, a
' cycle countdown and an in-memory DK reference, with each setter raising PropertyChanged. Its
' identifier is RefSName and DKName joined by a hyphen, and both names are listed as identifier
' properties. The save type is OPCItem, and comparison is a single helper call.
Imports CommunityToolkit.Mvvm.ComponentModel
Imports Newtonsoft.Json
Imports OneOf
Imports OneOf.Types

Public Class clsConfigOPCClientItem
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigOPCClientItem)

    Private _dkName As String

    <ShallowEqualProperty>
    Public Property DKName As String
        Get
            Return _dkName
        End Get

        Set(value As String)

            _dkName = value
            OnPropertyChanged(NameOf(DKName))
        End Set
    End Property

    Private _refsname As String

    ''' <summary>
    ''' RefSName carries no ShallowEqualProperty mark, although it is part of the identifier.
    ''' </summary>
    Public Property RefSName As String
        Get
            Return _refsname
        End Get
        Set(value As String)
            _refsname = value
            OnPropertyChanged(NameOf(RefSName))
        End Set
    End Property


    Private _nodeID As String
    <ShallowEqualProperty>
    Public Property NodeID As String
        Get
            Return _nodeID
        End Get

        Set(value As String)

            _nodeID = value
            OnPropertyChanged(NameOf(NodeID))
        End Set
    End Property

    ''' <summary>
    ''' This factor is an Integer, unlike the Double used by the Modbus item, and it starts at 1.
    ''' </summary>
    Private _Faktor As Integer = 1

    <ShallowEqualProperty>
    Public Property Faktor As Integer
        Get
            Return _Faktor
        End Get

        Set(value As Integer)

            _Faktor = value
            OnPropertyChanged(NameOf(Faktor))
        End Set
    End Property

    Private _cycleCountDown As Integer

    <ShallowEqualProperty>
    Public Property CycleCountDown As Integer
        Get
            Return _cycleCountDown
        End Get

        Set(value As Integer)

            _cycleCountDown = value
            OnPropertyChanged(NameOf(CycleCountDown))
        End Set
    End Property

    Private _dk As clsDataKonfig

    ''' <summary>
    ''' Excluded from all three serializers, so DK is Nothing after loading until something assigns
    ''' it; its setter still raises PropertyChanged.
    ''' </summary>
    <JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Property DK As clsDataKonfig
        Get
            Return _dk
        End Get
        Set(value As clsDataKonfig)

            _dk = value
            OnPropertyChanged(NameOf(DK))
        End Set
    End Property

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(RefSName), NameOf(DKName)}
    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        ' For example, RefSName "C1" and DKName "Temp" give "C1-Temp". Nothing values become empty
        ' text, so a fresh item gives "-".
        Return $"{RefSName}-{DKName}"
    End Function

    ''' <summary>
    ''' Has no body, so the identifier follows only RefSName and DKName.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.OPCItem
    End Function

    Public Function ShallowEquals(other As clsConfigOPCClientItem) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigOPCClientItem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
