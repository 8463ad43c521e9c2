using SiMon_Classes;

namespace RenreNo.WPF.Models;

/// <summary>
/// What a package item's name is not valid as.
/// </summary>
public enum InvalidNameType
{
    Classname,
}

/// <summary>
/// A package item whose identifier cannot be used as a class or file name.
/// </summary>
public class InvalidNameItem(IDevOpsChangeable item, DevOpsSaveType saveType, InvalidNameType invalidNameType)
{
    public IDevOpsChangeable Item { get; } = item;
    public DevOpsSaveType SaveType { get; } = saveType;
    public InvalidNameType InvalidNameType { get; } = invalidNameType;
    public string Identifier => Item.GetIdentifier();
}
