/*
 * Path helpers: checks whether a directory directly holds .sln or .slnx files, and builds a
 * relative path from one location to another, returning the target unchanged when the two share no
 * root.
 */
namespace SiMon_Common.Extensions;

public static class IOFileSystemExtensions
{
    private enum CommonRootDirection
    {
        None,
        Forward,
        Backward
    }

    public static bool HasSolutionFiles(this DirectoryInfo directory) =>
        directory.GetFiles("*.sln", SearchOption.TopDirectoryOnly).Any() ||
        directory.GetFiles("*.slnx", SearchOption.TopDirectoryOnly).Any();

    public static string GetRelativePath(this DirectoryInfo source, DirectoryInfo target) =>
        GetRelativePath(source.FullName, target.FullName);
    
    public static string GetRelativePath(this string sourcePath, string targetPath)
    {
        // Paths that are equal, ignoring case, give "." without calling FindCommonRoot.
        if (string.Equals(sourcePath, targetPath, StringComparison.InvariantCultureIgnoreCase)) return ".";

        var commonDirection = FindCommonRoot(sourcePath, targetPath);

        return commonDirection switch
        {
            CommonRootDirection.Forward  => Path.GetRelativePath(sourcePath, targetPath),
            CommonRootDirection.Backward => Path.GetRelativePath(sourcePath, targetPath),
            _                            => targetPath
        };
    }
    
    /// <summary>
    /// Path.GetRelativePath returns the full form of its second argument when the roots differ,
    /// such as different drives, so a result that differs from path2, or in reverse from path1, is
    /// taken as a shared root.
    /// </summary>
    private static CommonRootDirection FindCommonRoot(string path1, string path2)
    {
        var relativePath = Path.GetRelativePath(path1, path2);
        if (!string.Equals(relativePath, path2))
            return CommonRootDirection.Forward;

        // Check if the second path is relative to the first
        var reverseRelativePath = Path.GetRelativePath(path2, path1);
        if (!string.Equals(reverseRelativePath, path1))
            return CommonRootDirection.Backward;

        return CommonRootDirection.None;
    }
}
