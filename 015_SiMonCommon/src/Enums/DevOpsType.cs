namespace SiMon_Common.Enums;

/// <summary>
/// The edition of the DevOps tool an instance runs as; Basic and BasicUltra are the basic ones.
/// </summary>
public enum DevOpsType
{
    Local,
    Basic,
    BasicUltra,
    Full
}
