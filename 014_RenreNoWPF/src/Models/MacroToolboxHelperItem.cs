/*
 * Holds a macro toolbox snippet whose editor text may carry a cache placeholder, and gives two
 * versions of that text with the placeholder swapped for different cache names. A static helper
 * trims leading whitespace from code in place and reports whether the trimmed code starts with an
 * apostrophe.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Models
{
    public class MacroToolboxHelperItem
    {
        private static readonly string _DefaultCacheIdentifier = "SI";
        private static readonly string _CommonMacroCodeCacheIdentifier = "Cache";

        public const string CacheReplaceIdentifier = "__CACHE__";

        public string Title { get; }
        public string Description { get; }
        public MacroToolboxHelperType ItemType { get; }

        public string EditorContent { get; }

        /// <summary>
        /// The same stored text yields both variants on each read, so nothing is cached and
        /// EditorContent itself is never changed.
        /// </summary>
        public string CommonMacroEditorContent => ReplaceCacheIdentifier(EditorContent, _CommonMacroCodeCacheIdentifier);

        public string MacroEditorContent => ReplaceCacheIdentifier(EditorContent, _DefaultCacheIdentifier);

        public MacroToolboxHelperItem(MacroToolboxHelperType itemType, string description, string editorContent)
        {
            Title = itemType.GetEnumDescription();
            Description = description;
            ItemType = itemType;
            EditorContent = editorContent;
        }

        /// <summary>
        /// ItemType is not set here, so it keeps the enum's default value.
        /// </summary>
        public MacroToolboxHelperItem(string title, string description, string editorContent)
        {
            Title = title;
            Description = description;
            EditorContent = editorContent;
        }

        /// <summary>
        /// The text is returned as-is when it has no placeholder or the replacement is null;
        /// otherwise every occurrence is replaced.
        /// </summary>
        private static string ReplaceCacheIdentifier(string valueToReplace, string valueToReplaceWith)
        {
            if (valueToReplace.Contains(CacheReplaceIdentifier) &&
                valueToReplaceWith is not null)
            {
                return valueToReplace.Replace(CacheReplaceIdentifier, valueToReplaceWith);
            }
            return valueToReplace;
        }

        /// <summary>
        /// Trims the code and checks if the first character is a ' (common programming comment character in basic and macros)
        /// </summary>
        public static bool CheckForStartingCommentAndTrim(ref string code)
        {
            // Null, empty or whitespace-only input returns false and leaves the caller's string
            // untouched.
            if(string.IsNullOrWhiteSpace(code))
            {
                return false;
            }

            var value = code.TrimStart();
            // The caller's string is replaced by the trimmed text even when the result is false,
            // e.g. "  'x" becomes "'x" and returns true.
            code = value;

            if(value.StartsWith(@"'"))
            {
                return true;
            }
            return false;
        }
    }
}
