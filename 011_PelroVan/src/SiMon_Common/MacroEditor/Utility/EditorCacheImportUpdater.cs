/*
 * Re-keys an imported editor item cache so that its datakonfigs, macros, their inputs and outputs,
 * and its connections all get freshly generated guids, then gives each macro a new sname generated
 * from its template. UpdateCacheForImport runs the steps in a fixed order. The datakonfig and
 * macro passes each re-key their inputs and outputs in IOData and record every old-to-new IO id in
 * a shared map. The connection pass then reads that map to repoint its input and output ids. The
 * item cache passed in is edited in place and is exposed again through ItemCache.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.MacroEditor.Utility
{
    /// <remarks>
    /// Edits the custom import cache to match new guids and shortnames.
    /// </remarks>
    public class EditorCacheImportUpdater
    {
        private readonly clsCacheBase _SimonCache;
        private readonly EditorItemCache _ItemCache;
        private readonly ILogger _Logger;
        private readonly IEditorMacroSNameGenerator _EditorMacroSNameGenerator;
        /// <summary>
        /// Maps each old IO key to its new key. It is filled while inputs and outputs are re-keyed,
        /// read when connections are repointed, and never cleared for the life of this instance.
        /// </summary>
        private readonly Dictionary<string, string> _OldAndNewIOGuids = [];

        #region Constructors

        /// <summary>
        /// Stores references only, so UpdateCacheForImport mutates the same EditorItemCache the
        /// caller passed in.
        /// </summary>
        public EditorCacheImportUpdater(
            clsCacheBase simonCache, 
            EditorItemCache itemCache, 
            ILogger logger, 
            IEditorMacroSNameGenerator sNameGenerator
        )
        {
            _SimonCache = simonCache;
            _ItemCache = itemCache;
            _Logger = logger;
            _EditorMacroSNameGenerator = sNameGenerator;
        }

        #endregion

        #region Public API

        /// <summary>
        /// Datakonfigproject and all macros that have been imported
        /// </summary>
        public EditorItemCache ItemCache => _ItemCache;

        /// <summary>
        /// Generates updated guids for the ids of key elements of page exports (datakonfigs and macros). 
        /// </summary>
        public void UpdateCacheForImport()
        {
            // The connection pass reads the IO map that the datakonfig and macro passes fill, so
            // it must run after both. For example, input i1 re-keyed to g2 lets a connection whose
            // InputID is i1 become g2.
            UpdateDKGuids();
            UpdateMacroGuids();
            UpdateConnectionGuids();
            // Renaming only changes property values, so it can run over the already re-keyed
            // MacroData.
            UpdateMacroSNames(_EditorMacroSNameGenerator);
        }

        #endregion

        #region Private Helpers
        /// <summary>
        /// Produces the 36-character hyphenated guid form used for every new key and ID in this
        /// class.
        /// </summary>
        private static string GetNewGuid() => Guid.NewGuid().ToString();
        /// <summary>
        /// Updates all data configurations within the cache with new unique identifiers.
        /// </summary>
        private void UpdateDKGuids()
        {
            // A snapshot is iterated because the loop removes and adds keys in DataKonfigData,
            // which would break enumeration of the live dictionary.
            var dataConfigurations = _ItemCache.DataKonfigData.ToDictionary(x => x.Key, x => x.Value);
            
            foreach (var kvp in dataConfigurations)
            {
                var dataConfigurationOldKey = kvp.Key;
                var dataConfigurationNewKey = GetNewGuid();
                var dataConfiguration = kvp.Value;

                // The item's ID and its dictionary key are kept equal by giving both the same new
                // guid.
                dataConfiguration.ID = dataConfigurationNewKey;

                _ItemCache.DataKonfigData.Remove(dataConfigurationOldKey);
                _ItemCache.DataKonfigData.Add(dataConfigurationNewKey, dataConfiguration);

                // Inputs and outputs of this datakonfig get its new key as their ParentID.
                UpdateIOGuids(dataConfiguration, dataConfigurationNewKey);
            }
        }

        /// <summary>
        /// Updates all macro guids within the provided data model.
        /// </summary>
        private void UpdateMacroGuids()
        {
            // First, copy the dictionary to avoid modifying it while iterating
            var macroData = _ItemCache.MacroData.ToDictionary(x => x.Key, x => x.Value);

            foreach (var kvp in macroData)
            {
                var macroOldKey = kvp.Key;
                var newGuid = GetNewGuid();
                var macro = kvp.Value;

                macro.ID = newGuid;

                _ItemCache.MacroData.Remove(macroOldKey);
                _ItemCache.MacroData.Add(newGuid, macro);

                UpdateIOGuids(macro, newGuid);
            }
        }

        private void UpdateConnectionGuids()
        {
            // First, copy the dictionary to avoid modifying it while iterating
            var connectionData = _ItemCache.ConnectionData.ToDictionary(x => x.Key, x => x.Value);

            foreach (var kvp in connectionData)
            {
                var connectionOldKey = kvp.Key;
                var connectionNewKey = GetNewGuid();
                var connectionNewInputID = "";
                var connectionNewOutputID = "";

                var connection = kvp.Value;
                connection.ID = connectionNewKey;

                var connectionInputID = connection.InputID;
                // A blank input id skips the rest of the loop body, so the output id is not
                // examined and the entry stays under its old key.
                if (string.IsNullOrWhiteSpace(connectionInputID))
                {
                    System.Diagnostics.Trace.TraceInformation($"Connection with id {connectionOldKey} is missing its input id");
                    continue;
                }
                else
                {
                    // When the old id has no mapping, TryGetValue sets the out value to null, so
                    // InputID becomes null rather than keeping the old id.
                    _OldAndNewIOGuids.TryGetValue(connectionInputID, out connectionNewInputID);
                    connection.InputID = connectionNewInputID;
                }

                // Process Output
                var connectionOutputID = connection.OutputID;
                if (string.IsNullOrWhiteSpace(connectionOutputID))
                {
                    System.Diagnostics.Trace.TraceInformation($"Connection with id {connectionOldKey} is missing its output id");
                    continue;
                }
                else
                {
                    _OldAndNewIOGuids.TryGetValue(connectionOutputID, out connectionNewOutputID);
                    connection.OutputID = connectionNewOutputID;
                }

                // The entry is re-keyed only when both the input and output ids were present.
                _ItemCache.ConnectionData.Remove(connectionOldKey);
                _ItemCache.ConnectionData.Add(connectionNewKey, connection);
            }
        }

        /// <summary>
        /// Updates the macro S-Names for all macros
        /// </summary>
        private void UpdateMacroSNames(IEditorMacroSNameGenerator generator)
        {
            // Changing macro properties while enumerating Values is allowed, because no keys are
            // added or removed.
            foreach(var macro in _ItemCache.MacroData.Values)
            {
                var templateSName = macro.MacroTemplateSName;

                // Get the template
                var template = _SimonCache.CachedMacroVorlagen.FirstOrDefault(x => string.Equals(x.sName, templateSName));
                // The template match compares sName exactly and case-sensitively. A macro without
                // a matching template keeps its current sname.
                if (template == null)
                {
                    _Logger.LogDebug($"Could not update sname for macro {macro.MacroSName}, because its template {macro.MacroTemplateSName} does not exist.");
                    continue;
                }

                // Generate a new sname
                var newSName = generator.GenerateEditorMacroSName(template);

                // Assigns the new sname to the macro
                macro.MacroSName = newSName;
            }
        }

        /// <summary>
        /// Replaces the datakonfig's Inputs and Outputs with re-keyed copies whose values are
        /// unchanged. A null item is left untouched.
        /// </summary>
        private void UpdateIOGuids(DataKonfigItemData? itemData, string newParentID)
        {
            if (itemData == null) return ;

            var inputs = itemData.Inputs;
            var outputs = itemData.Outputs;

            var newInputs = UpdateIOGuids(inputs, newParentID);
            var newOutputs = UpdateIOGuids(outputs, newParentID);

            itemData.Inputs = newInputs;
            itemData.Outputs = newOutputs;
        }

        /// <summary>
        /// Works the same as the datakonfig overload, for a macro's Inputs and Outputs.
        /// </summary>
        private void UpdateIOGuids(MacroItemData? itemData, string newParentID)
        {
            if (itemData == null) return;

            var inputs = itemData.Inputs;
            var outputs = itemData.Outputs;

            var newInputs = UpdateIOGuids(inputs, newParentID);
            var newOutputs = UpdateIOGuids(outputs, newParentID);

            itemData.Inputs = newInputs;
            itemData.Outputs = newOutputs;
        }

        /// <summary>
        /// Builds a new dictionary with one fresh guid key per entry and the original values. For
        /// each entry it also re-keys the matching IOData entry, sets its ID and ParentID, and
        /// records the old-to-new pair in the shared map.
        /// </summary>
        private Dictionary<string, string> UpdateIOGuids(Dictionary<string, string> ios, string newParentID)
        {
            var newIOs = new Dictionary<string, string>();

            foreach (var kvp in ios)
            {
                var oldKey = kvp.Key;
                var newKey = GetNewGuid();
                var value = kvp.Value;
                newIOs.Add(newKey, value);

                // Update parentid
                var io = _ItemCache.IOData[oldKey];
                // The IOData indexer above throws KeyNotFoundException for an absent key, so every
                // input and output key must already have an IOData entry.
                io.ID = newKey;
                io.ParentID = newParentID;

                // Update iodata
                _ItemCache.IOData.Remove(oldKey);
                _ItemCache.IOData.Add(newKey, io);

                // Dictionary.Add throws ArgumentException if the same old key is recorded twice,
                // for example when two items list the same IO key.
                _OldAndNewIOGuids.Add(oldKey, newKey);
            }

            return newIOs;
        }
        #endregion
    }
}
