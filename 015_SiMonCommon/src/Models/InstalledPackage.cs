/*
 * Models an installed package with custom equality. Two packages are equal when version, name and
 * install date match and their install descriptions serialize to the same JSON. It acts as its own
 * equality comparer, and its hash uses only name and version, so equal packages always hash alike.
 */
namespace SiMon_Common.Models
{
    using CommunityToolkit.Mvvm.ComponentModel;
    using Newtonsoft.Json;
    using SiMon_Classes;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;

    public sealed partial class InstalledPackage : ObservableObject, IEquatable<InstalledPackage>, IEqualityComparer<InstalledPackage>
    {
        public bool Equals(InstalledPackage? other)
        {
            // Check for null
            if (other is null) return false;
            
            // QUICK CHECK 1: Version
            var thisVer = Version;
            var otherVer = other.Version;
            // A missing version on either side makes the packages unequal, even when both are
            // missing.
            if (thisVer is null || otherVer is null) return false;
            if (thisVer != otherVer) return false;

            // QUICK CHECK 2: Strings (Reference checks first)
            if (!string.Equals(this.PackageName, other.PackageName)) return false;

            // QUICK CHECK 3: DateTime
            if (this.InstallDate != other.InstallDate) return false;
            
            // COMPLEX CHECK: Nested Objects
            // Only runs if all above pass
            
            var thisInfo = InstallInfo;
            var otherInfo = other.InstallInfo;
        
            // If either is null, they are not equal
            if (thisInfo is null || otherInfo is null) return false; 
        
            // FINAL CHECK: Deep Structural Compare
            var json1 = JsonConvert.SerializeObject(thisInfo);
            var json2 = JsonConvert.SerializeObject(otherInfo);

            if (!string.Equals(json1, json2)) return false;

            return true;
        }

        public override bool Equals(object? obj)
        {
            if (obj is not InstalledPackage other) return false;
            return this.Equals(other);
        }

        public bool Equals(InstalledPackage? x, InstalledPackage? y)
        {
            // A null x gives false even when y is also null.
            return x?.Equals(y) ?? false;
        }

        public override int GetHashCode()
        {
            // The date and install info are left out of the hash. Packages that differ only in
            // those fields share a hash but still compare unequal.
            return HashCode.Combine(PackageName, Version);
        }

        public int GetHashCode([DisallowNull] InstalledPackage obj)
        {
            return obj.GetHashCode();
        }

        [ObservableProperty] 
        [NotifyPropertyChangedFor(nameof(HasVersionHistory))]
        private clsPaketBeschreibung? _InstallInfo;

        /// <summary>
        /// The comparison yields false when InstallInfo is null, because the lifted null count does
        /// not compare as greater than zero.
        /// </summary>
        public bool HasVersionHistory => InstallInfo?.VersionHistory.Count > 0;

        public Version Version { get; set; }
        public string PackageName { get; set; }
        public DateTime InstallDate { get; set; }
    }
}
