''' <summary>
''' Data types a host-module interaction argument can have, explicitly numbered from zero.
''' </summary>
Public Enum HostModuleInteractionArgumentType
    [Boolean] = 0
    [Integer] = 1
    [Double] = 2
    [String] = 3
    [Date] = 4

End Enum
