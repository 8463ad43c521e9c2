namespace RenreNo.WPF.Enums;

/// <summary>
/// Whether Modbus master addresses are read or written.
/// </summary>
public enum ModbusAddressType
{
    Read,
    Write,
}
