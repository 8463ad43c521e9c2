' Holds a Modbus slave's settings and its DKAddrs list. Each entry holds a function type, data
' type, address range, register formats, unit id and factor. Both classes are plain auto-property
' objects with no change notification. The slave is named by SName, which SetIdentifier can set,
' while each entry's identifier is RefSName alone and its SetIdentifier does nothing. Comparing
' slaves is a single helper call, and DKAddrs is not passed to it separately the way the master
' passes its lists.
Imports System.Collections.ObjectModel
Imports OneOf
Imports OneOf.Types

Public Class clsConfigNModbusSlave
    Implements IDevOpsChangeable(Of clsConfigNModbusSlave)
    Implements IInputOutput

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function


    ''' <summary>
    ''' Null or empty input is ignored; otherwise only the first value becomes SName.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
        SName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsConfigNModbusSlave) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModbusSlave).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusSlave
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(SName)}
    End Function

    ''' <summary>
    ''' Created with the slave, so it is not Nothing after construction.
    ''' </summary>
    Property DKAddrs As New ObservableCollection(Of clsConfigNModbusDKAddr)

    Public Property SName As String
    <ShallowEqualProperty>
    Property Bez As String

    <ShallowEqualProperty>
    Property Port As Integer
    <ShallowEqualProperty>
    Property RegDataFormat As ModbusDataFormat
    <ShallowEqualProperty>
    Property CrossRegDataFormat As ModbusDataFormat

    ''' <summary>
    ''' UnitIDs is kept here as one string, while each DKAddrs entry holds a single integer UnitID.
    ''' </summary>
    <ShallowEqualProperty>
    Property UnitIDs As String
    <ShallowEqualProperty>
    Property Aktiv As Integer
End Class


Partial Public Class clsConfigNModbusDKAddr
    Implements IDevOpsChangeable(Of clsConfigNModbusDKAddr)

    ''' <summary>
    ''' None of the DKAddr properties carries a ShallowEqualProperty mark.
    ''' </summary>
    Property DKName As String
    Property RefSName As String

    Property FuncType As ModbusFunctionType
    Property DataType As ModbusDataType
    Property StartAddress As Integer
    Property NumberOfPoints As Integer
    Property RegDataFormat As ModbusDataFormat
    Property CrossRegDataFormat As ModbusDataFormat
    Property UnitID As Integer
    ''' <summary>
    ''' Defaults to 1 for new entries, and also for deserialized entries that have no value for it.
    ''' </summary>
    Property Faktor As Double = 1


    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return RefSName
    End Function


    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function ShallowEquals(other As clsConfigNModbusDKAddr) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModbusDKAddr).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ModbusDkAddress
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(RefSName)}
    End Function
End Class
