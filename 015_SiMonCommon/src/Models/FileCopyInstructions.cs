namespace SiMon_Common.Models
{
    /// <summary>
    /// Information on a single file/directory to copy
    /// </summary>
    /// <param name="Source">Source File or Directory</param>
    /// <param name="Target">Target File or Directory</param>
    /// <param name="Overwrite">True if overwriting of existing files is allowed, false otherwise</param>
    /// <param name="TargetIsFolder">True if the target is a folder, when dealing with single files that should be renamed</param>
    public record FileCopyInstructions(string Source, string Target, bool Overwrite = true, bool TargetIsFolder = false) { }
}
