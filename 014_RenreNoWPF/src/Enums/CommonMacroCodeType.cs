namespace RenreNo.WPF.Enums;

/// <summary>
/// The full common macro code or the code of one package.
/// </summary>
public enum CommonMacroCodeType
{
    AllCode,
    PackageCode,
}
