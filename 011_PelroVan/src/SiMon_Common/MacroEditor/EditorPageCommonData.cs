/*
 * Shared file names used when storing an editor page, plus the file extension for exported pages.
 */
namespace SiMon_Common.MacroEditor
{
    public static class EditorPageCommonData
    {
        public const string InfoFileName = "info.json";
        public const string DataFileName = "data.json";
        public const string MacroTemplateFileName = "macrotemplates.json";
        public const string DKsFileName = "datakonfigs.json";
        /// <summary>
        /// The extension includes its leading dot, so it can be appended directly to a base name.
        /// </summary>
        public const string ExportExtension = ".pageexport";
    }
}
