namespace RenreNo.WPF.Enums;

/// <summary>
/// Where the compiler flags of a macro build were taken from.
/// </summary>
public enum CompilerFlagsSource
{
    DevOps,
}
