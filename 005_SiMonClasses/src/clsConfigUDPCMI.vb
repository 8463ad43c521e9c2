' Holds the settings of one CMI UDP entry: ipadresse, knoten, pdo, analog or digital type, raw
' values, Faktor and whether the entry is read or written, linked to a clsDataKonfig. The compared
' values are plain auto-properties, and only DataKonfig raises PropertyChanged. Identity for
' IDevOpsChangeable comes from GetIdentifier and GetIdentifierProperties.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.ComponentModel
Imports OneOf
Imports OneOf.Types
Public Class clsConfigUDPCMI
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigUDPCMI)
    Implements IInputOutput
    Implements ISavable

    ''' <summary>
    ''' Each member has a fixed numeric value, 0 or 1, and a Description attribute that carries its
    ''' display text.
    ''' </summary>
    Public Enum CMIvalueType
        <Description("Analog")>
        analog = 0
        <Description("Digital")>
        digital = 1
    End Enum

    Public Enum CMIReadWrite
        <Description("Read")>
        read = 0
        <Description("Write")>
        write = 1
    End Enum

    Private _DataKonfig As clsDataKonfig

    ''' <summary>
    ''' These auto-properties carry ShallowEqualProperty markers; unlike DataKonfig, setting them
    ''' raises no PropertyChanged.
    ''' </summary>
    <ShallowEqualProperty(True, False), MemoryColumn>
    Property ReadOrWrite As CMIReadWrite
    <ShallowEqualProperty(True, False)>
    Property ipadresse As String
    <ShallowEqualProperty(True, False)>
    Property knoten As Byte
    <ShallowEqualProperty(True, False)>
    Property pdo As Byte
    <ShallowEqualProperty(True, False)>
    Property analogdigital As CMIvalueType
    <ShallowEqualProperty(True, False)>
    Property raw As Integer
    <ShallowEqualProperty(True, False)>
    Property raw_value As Double
    <ShallowEqualProperty(True, False)>
    Property aktiv As Integer
    <ShallowEqualProperty(True, False)>
    Property refSName As String
    Property DataKonfig As clsDataKonfig
        Get
            Return _DataKonfig
        End Get
        Set(value As clsDataKonfig)
            _DataKonfig = value
            OnPropertyChanged()
        End Set
    End Property
    Property Faktor As Double = 1


    ''' <summary>
    ''' Excluded from JSON and XML serialization, so the unsaved-changes flag exists only in memory.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore, System.Text.Json.Serialization.JsonIgnore, XmlIgnore>
    Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' Joins seven fields with the separator #~#~#. For example, refSName A, ipadresse host, knoten
    ''' 3, pdo 1, analog, raw 0 and aktiv 1 give A#~#~#host#~#~#3#~#~#1#~#~#analog#~#~#0#~#~#1, with
    ''' the enum written by its member name.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refSName}#~#~#{ipadresse}#~#~#{knoten}#~#~#{pdo}#~#~#{analogdigital}#~#~#{raw}#~#~#{aktiv}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsConfigUDPCMI) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigUDPCMI).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.CMIUDP
    End Function

    ''' <summary>
    ''' Indicates for the implementing type what properties identify the object
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' Only knoten and pdo are reported as identifying properties, a smaller set than the
        ' fields joined in GetIdentifier.
        Return New String() {NameOf(knoten), NameOf(pdo)}
    End Function
End Class
