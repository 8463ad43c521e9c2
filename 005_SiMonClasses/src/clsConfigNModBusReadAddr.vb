' Modbus item type for a master's ReadAddrs list; it inherits every setting and identifier member
' and adds only a ShallowEquals typed to itself.
Imports OneOf
Imports OneOf.Types

Public Class clsConfigNModBusReadAddr
    Inherits clsConfigNModbusItem
    Implements IDevOpsChangeable(Of clsConfigNModBusReadAddr)

    Public Overloads Function ShallowEquals(other As clsConfigNModBusReadAddr) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNModBusReadAddr).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
