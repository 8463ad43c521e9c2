using LorlaTec.Models;
using LorlaTec.Packages.Enums;

namespace LorlaTec.Packages.PackageStorage;

/// <summary>
/// Pairs the identifier that was searched for with the package it matched and the content type the
/// match was found under.
/// </summary>
public class FoundPackageResult(string searchedIdentifier, InstalledPackage foundPackage, PackageContentType foundContentType)
{
    public string SearchedIdentifier { get; } = searchedIdentifier;
    public InstalledPackage FoundPackage { get; } = foundPackage;
    public PackageContentType FoundContentType { get; } = foundContentType;
}
