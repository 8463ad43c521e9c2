namespace System.IO;

/// <summary>
/// provides the needed extensions for FileInfo objects to be works.
/// </summary>
public static class FileInfoExtensions
{
    /// <summary>
    /// checks, if the file is a vaild package file extension.
    /// </summary>
    /// <param name="fileInfo">the file info to check.</param>
    /// <returns><c>true</c> if the extension is a vaild package file; otherwise <c>false</c>.</returns>
    public static bool IsSimonPackageFile(this FileInfo fileInfo)
    {
        // The comparison ignores case and culture, so ".SIMONPACKAGE" also counts; Extension
        // includes the leading dot, and a file without one yields an empty string and returns
        // false.
        return fileInfo.Extension.Equals(".simonpackage", StringComparison.InvariantCultureIgnoreCase);
    }
}
