''' <summary>
''' A DevOps-changeable item that can be compared with another item of its type.
''' </summary>
Public Interface IDevOpsChangeable(Of T)
    Inherits IDevOpsChangeable, IShallowComparable(Of T)
End Interface

''' <summary>
''' Items compared property by property through ShallowCompareHelper.
''' </summary>
Public Interface IShallowComparable(Of T)
    Inherits IShallowEquatable(Of T)
End Interface

''' <summary>
''' Marker for the configuration classes of field-bus inputs and outputs.
''' </summary>
Public Interface IInputOutput
End Interface
