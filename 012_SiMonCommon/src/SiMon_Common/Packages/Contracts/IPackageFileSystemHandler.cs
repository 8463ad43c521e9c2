/*
 * Checks the configured path setting, and checks whether a directory exists for a described
 * purpose.
 */
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageFileSystemHandler
    {
        bool CheckSettingsPathParameter();
        /// <summary>
        /// NotNullWhen(true) tells the compiler that directory is non-null whenever this returns
        /// true.
        /// </summary>
        bool Exists([NotNullWhen(true)] DirectoryInfo? directory, string description);
    }
}
