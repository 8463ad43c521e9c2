using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using System.Collections.ObjectModel;
using System.Text.RegularExpressions;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    /// <summary>
    /// Implementation compatible with ISName requirements:
    /// Only [A-Za-z0-9_@] are allowed.
    /// Attempts to mitigate name collisions further.
    /// 
    /// xEDT_[abc]_[12345] - Editor Macros
    /// xTRG_S[source_DK]_T[target_DK] - Event Macros
    /// </summary>
    public class EditorMacroSNameGenerator : IEditorMacroSNameGenerator
    {
        /// <summary>
        /// Id is zero-padded to five digits, e.g. template "abc" with id 7 gives "xEDT_abc_00007";
        /// ids above 99999 print more digits and no longer match the regex below.
        /// </summary>
        private const string _EditorMacroFormat = "xEDT_{0}_{1:00000}";
        private const string _EditorTriggerMacroFormat = "xTRG_S{0}_T{1}";

        #region Regex Edit Macro Format

        /// <summary>
        /// Only exactly five digits count as an editor id, so a name generated with an id of 100000
        /// or more is not recognised when scanning the cache.
        /// </summary>
        private const string _EditorMacroFormatRegexPattern = @"^xEDT_[A-Za-z0-9_@]+_(?<id>[0-9]{5})$";
        private const string _EditorMacroRegexIDGroupName = "id";

        private static readonly Regex _EditorFormatRegex = new(_EditorMacroFormatRegexPattern);

        #endregion

        #region Regex Trigger Macro Format

        /// <summary>
        /// Unlike the editor pattern, source and target may also contain dots.
        /// </summary>
        private const string _TriggerMacroFormatRegexPattern = @"^xTRG_S(?<source>[A-Za-z0-9_\.@]+)_T(?<target>[A-Za-z0-9_\.@]+)$";
        private const string _TriggerMacroRegexSourceGroupName = "source";
        private const string _TriggerMacroRegexTargetGroupName = "target";

        private static readonly Regex _TriggerMacroRegex = new(_TriggerMacroFormatRegexPattern);

        #endregion

        private readonly clsCacheBase _Cache;
        /// <summary>
        /// Per template name, the last id handed out; filled on the first request for a template so
        /// the cache is scanned only once per template.
        /// </summary>
        private readonly Dictionary<string, int> _LastMacroID = new();

        public EditorMacroSNameGenerator(clsCacheBase cache)
        {
            _Cache = cache;
        }

        /// <summary>
        /// Generates an ID based on config loaded on PLC.
        /// This process happens only once per template. It will iterate only on first call.
        /// </summary>
        /// <param name="template">The chosen template.</param>
        /// <returns></returns>
        public string GenerateEditorMacroSName(clsMacroVorlage template)
        {
            var templateSName = template.sName;

            // This is just for preventing iterating over cache multiple times.
            // Cache is not updated because the sname is being used.
            if (_LastMacroID.TryGetValue(templateSName, out var cachedLastID))
            {
                //Increment to new last ID
                var id = cachedLastID + 1;
                // Ids taken from here are never written back to the cache, so this dictionary
                // alone keeps later calls from repeating an id.
                _LastMacroID[templateSName] = id;

                return string.Format(_EditorMacroFormat, templateSName, id);
            }

            if (TryFindLastMacroID(_Cache, templateSName, out var lastMacroID))
            {
                // TryFindLastMacroID only returns true with an id of 0 or more, so this check
                // always passes when reached.
                if (lastMacroID >= 0)
                {
                    var id = lastMacroID + 1;

                    _LastMacroID.Add(templateSName, id);
                    return string.Format(_EditorMacroFormat, templateSName, id);
                }
            }

            // No cached macro of this template carried a parsable editor name, so numbering starts
            // at 0, e.g. "xEDT_abc_00000".
            _LastMacroID.Add(templateSName, 0);
            return string.Format(_EditorMacroFormat, templateSName, 0);
        }

        /// <summary>
        /// Table "EventMacros" is generated on every launch. It adds config of by sql table linking an event to a macro.
        /// This will send one macro per each line in the table, so config can contain multiple templates for the same event combination.
        /// Main goal of this ID generator is to create unique sname names while all this is being sent.
        /// </summary>
        /// <param name="sourceDK">The event source.</param>
        /// <param name="targetDK">The event target.</param>
        /// <returns></returns>
        public string GenerateTriggerMacroSName(string sourceDK, string targetDK)
        {
            // Same source and target always give the same name; no counter is added here.
            return string.Format(_EditorTriggerMacroFormat, sourceDK, targetDK);
        }

        /// <summary>
        /// Quick format check for this generator. Does not guarantee the editor created the macro.
        /// </summary>
        /// <param name="sname"></param>
        /// <returns></returns>
        public bool IsEditorMacroSName(string sname)
        {
            if (IsEditorRegularMacroSName(sname))
                return true;

            if (IsEditorTriggerMacroSName(sname))
                return true;

            return false;
        }

        public bool IsEditorRegularMacroSName(string sname)
        {
            if (_EditorFormatRegex.IsMatch(sname))
                return true;
            return false;
        }

        public bool IsEditorTriggerMacroSName(string sname)
        {
            if (_TriggerMacroRegex.IsMatch(sname))
                return true;

            return false;
        }

        internal static bool TryFindLastMacroID(clsCacheBase cache, string templateSName, out int foundID)
        {
            ObservableCollection<clsMacro> macros = cache.CachedMacros;
            List<clsMacro> otherMacrosWithTemplate = new();

            foreach (var macro in macros)
            {
                // Macros whose metadata cannot be parsed are skipped rather than failing the scan.
                if (!TryGetMetaData(macro, out var metaData) || metaData == null)
                    continue;

                var template = metaData.MacroTemplate;

                if (string.IsNullOrWhiteSpace(template))
                    continue;

                // Ordinal, case-sensitive comparison: templates differing only in case are counted
                // separately.
                if (!string.Equals(template, templateSName))
                    continue;

                otherMacrosWithTemplate.Add(macro);
            }

            // No macro uses this template, so there is nothing to continue numbering from.
            if (otherMacrosWithTemplate.Count == 0)
            {
                foundID = -1;
                return false;
            }

            foundID = -1;
            foreach (var otherMacro in otherMacrosWithTemplate)
            {
                var otherSName = otherMacro.sName;

                if (TryMatchEditorSName(otherSName, out var id))
                {
                    // Keeps the highest id, e.g. names ending 00003 and 00011 give 11; macros of
                    // the template with other name formats are ignored.
                    foundID = Math.Max(id, foundID);
                }
            }

            // Still -1 when macros use the template but none has an editor-format name, which the
            // caller treats like no macros at all.
            return foundID != -1;
        }

        private static bool TryGetMetaData(clsMacro macro, out clsMacroMetaData? metaData)
        {
            metaData = null;
            // A new parser is built for every macro, so a scan costs one parse per cached macro.
            clsMacroMetaDataParser parser = new(macro, true);
            return parser.TryGetFullMetaData(ref metaData);
        }

        internal static bool TryMatchEditorSName(string sname, out int parsedID)
        {
            parsedID = -1;

            if (string.IsNullOrWhiteSpace(sname))
                return false;

            var match = _EditorFormatRegex.Match(sname);
            if (match.Success)
            {
                //ID group SHALL NOT be null if Regex match is successful.
                if (!match.Groups.TryGetValue(_EditorMacroRegexIDGroupName, out var group) || group == null)
                    return false;

                var id = group.Value;
                // Five digits always fit in an int, so this only fails if the match itself is
                // unexpected.
                var success = int.TryParse(id, out var result);
                if (success == false)
                    return false;

                parsedID = result;
                return true;
            }

            return false;
        }
    }
}
