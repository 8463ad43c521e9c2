namespace RenreNo.WPF.Enums;

/// <summary>
/// Whether Beckhoff addresses are read or written.
/// </summary>
public enum BeckhoffAddressType
{
    Read,
    Write,
}
