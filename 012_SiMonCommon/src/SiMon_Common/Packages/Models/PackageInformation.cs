/*
 * Names a package and its content directory, with a fresh package description, and derives its
 * file name from the name and the description's version.
 */
namespace SiMon_Common.Packages.Models;

using SiMon_Classes;

public class PackageInformation
{
    public PackageInformation(string name, DirectoryInfo packageLocation)
    {
        Name = name;
        ContentDirectory = packageLocation;
        Description = new();
    }

    public string Name { get; }
    public DirectoryInfo ContentDirectory { get; }
    public clsPaketBeschreibung Description { get; }


    /// <summary>
    /// A name of "core" with version "1.2" gives "core_1.2.simonpackage"; a null or whitespace name
    /// becomes "unknown-name".
    /// </summary>
    public string GetFileName()
    {
        string title = "unknown-name";
        string version = "nn";
        if (!string.IsNullOrWhiteSpace(Name))
            title = Name;
        if (Description is not null)
            version = Description.Version;


        return $"{title}_{version}.simonpackage";
    }
}
