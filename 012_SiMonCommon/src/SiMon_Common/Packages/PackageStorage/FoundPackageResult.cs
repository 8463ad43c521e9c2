/*
 * Immutable result that pairs a searched identifier with the installed package it matched and the
 * content type under which it was found.
 */
using SiMon_Common.Models;
using SiMon_Common.Packages.Enums;

namespace SiMon_Common.Packages.PackageStorage;

public class FoundPackageResult(string searchedIdentifier, InstalledPackage foundPackage, PackageContentType foundContentType)
{
    public string SearchedIdentifier { get; } = searchedIdentifier;
    public InstalledPackage FoundPackage { get; } = foundPackage;
    public PackageContentType FoundContentType { get; } = foundContentType;
}
