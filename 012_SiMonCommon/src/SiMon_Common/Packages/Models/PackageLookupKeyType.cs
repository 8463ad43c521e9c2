/*
 * Two members with implicit values: PackageName is 0 and PackagePath is 1.
 */
namespace SiMon_Common.Packages.Models;

public enum PackageLookupKeyType
{
    PackageName,
    PackagePath
}
