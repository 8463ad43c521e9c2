''' <summary>
''' Generic clone contract that adds a typed DeepClone to the non-generic System.ICloneable.
''' </summary>
Public Interface ICloneable(Of T)
    Inherits System.ICloneable
    Function DeepClone() As T
End Interface
