namespace RenreNo.WPF.Enums;

/// <summary>
/// Whether OPC client addresses are read or written.
/// </summary>
public enum OPCAddressType
{
    Read,
    Write,
}
