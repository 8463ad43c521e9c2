' Modbus item type for a master's WriteAddrs list; it inherits every setting and identifier member
' and adds only a ShallowEquals typed to itself.
Imports OneOf
Imports OneOf.Types

Public Class clsConfigNModBusWriteAddr
    Inherits clsConfigNModbusItem
    Implements IDevOpsChangeable(Of clsConfigNModBusWriteAddr)

    Public Overloads Function ShallowEquals(other As clsConfigNModBusWriteAddr) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModBusWriteAddr).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
