/*
 * Describes one change to the installed collection. CurrentPackages is the full collection
 * afterwards; the other three lists hold the differences by package name. All four start empty and
 * are filled by whoever raises the event, such as MemoryPackageStorageProvider.
 */
using System;
using System.Collections.Generic;

using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;
using SiMon_Classes;

using SiMon_Common.Extensions;

using OneOf.Types;

namespace SiMon_Common.Packages.PackageStorage;

public class PackagesChangedEventArgs : EventArgs
{
    public List<InstalledPackage> CurrentPackages { get; } = new List<InstalledPackage>();
    public List<InstalledPackage> AddedPackages { get; } = new List<InstalledPackage>();
    public List<InstalledPackage> RemovedPackages { get; } = new List<InstalledPackage>();
    public List<InstalledPackage> UpdatedPackages { get; } = new List<InstalledPackage>();
}
