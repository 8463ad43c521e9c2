/*
 * Turns the editor's item graph from ItemCache (macro items, datakonfig items, their IOs and the
 * connections between them) into a flat list of instructions, then builds macros, custom trigger
 * macros, datakonfigs and configuration issues from that list. AnalyseCurrentConfig does the
 * collecting and builds a per-template parser cache. The Create methods and GetIssues run it on
 * demand while the collected flag is unset; CreateCustomTriggerMacros does so through
 * CreateCustomTriggerMacroData. CreateMacro instructions become macros whose text comes from the
 * template parser, with input replacements applied when ReplaceMacroMetaDataInputDK instructions
 * target that macro. IO names containing $NAME$ are expanded with the owning macro's sname before
 * they are used as datakonfig snames.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.MacroEditor.Models.Instructions;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Business;

public class EditorResultEvaluator : IEditorResultEvaluator
{
    /// <summary>
    /// Keyed by macro template sname, each entry pairs the template with a parser built for it. It
    /// is null until AnalyseCurrentConfig has run, and it only holds templates that were found in
    /// PrinoMexCache.
    /// </summary>
    internal Dictionary<string, (clsMacroVorlage MacroTemplate, clsMacroTemplateMetaDataParser MetaDataParser)>? _CachedTemplatesAndParser;

    /// <summary>
    /// All instructions from the last analysis, in this order: create instructions, macro
    /// connection instructions, then datakonfig connection instructions.
    /// </summary>
    internal List<Instruction> _CollectedInstructions = [];
    /// <summary>
    /// Reset at the start of each analysis and filled while instructions are collected, from
    /// duplicate macro snames and from required inputs that have no connection.
    /// </summary>
    internal List<ConfigurationIssue> _CollectedIssues = [];
    /// <summary>
    /// Once set, the Create methods reuse the collected instructions and cache until
    /// AnalyseCurrentConfig is called again explicitly.
    /// </summary>
    internal bool _DataHasBeenCollected;
    /// <summary>
    /// Token inside IO names that ParseIOName replaces with the owning macro's sname.
    /// </summary>
    private const string _MacroNameReplace = "$NAME$";
    private readonly IEditorMacroSNameGenerator _SNamegenerator;

    /// <summary>
    /// Source of the existing datakonfigs, whose last values are copied for duplicated macros, and
    /// of the cached macro templates.
    /// </summary>
    public clsCacheBase PrinoMexCache { get; }
    public EditorItemCache ItemCache { get; }

    public EditorResultEvaluator(
        clsCacheBase cache,
        EditorItemCache itemCache,
        IEditorMacroSNameGenerator sNameGenerator)
    {
        PrinoMexCache = cache;
        ItemCache = itemCache;
        _SNamegenerator = sNameGenerator;
    }

    /// <summary>
    /// The parser cache is built from the instructions just collected, so both steps must run in
    /// this order before the flag is set.
    /// </summary>
    public void AnalyseCurrentConfig()
    {
        // Cleared before collecting, because CollectCreateInstructions and
        // CheckMacroRequiredInputIssues append to this list during CollectInstructions.
        _CollectedIssues = [];

        // build an instruction object for each element that has a dedicated instruction object
        // for example, for a macro item, we want to create a macro, as well as data konfigs
        // based on the macro inputs and outputs
        var stopwatch = Stopwatch.StartNew();
        _CollectedInstructions = CollectInstructions();
        stopwatch.TraceTime("Collected instructions", true, nameof(AnalyseCurrentConfig));

        // cache the template and parser pairs
        _CachedTemplatesAndParser = CreateMacroTemplateParserCache(_CollectedInstructions);
        stopwatch.TraceTime("Created template parser cache", false, nameof(AnalyseCurrentConfig));

        _DataHasBeenCollected = true;
    }

    /// <summary>
    /// Regular macros come first in the result, followed by the custom trigger macros.
    /// </summary>
    public List<clsMacro> CreateAllMacros()
    {
        if (!_DataHasBeenCollected) AnalyseCurrentConfig();

        var allMacros = new List<clsMacro>();

        var stopwatch = Stopwatch.StartNew();

        var regularMacros = CreateRegularMacroInstances();
        stopwatch.TraceTime("Created regular macro instances", true, nameof(CreateAllMacros));

        var customMacros = CreateCustomTriggerMacros();
        stopwatch.TraceTime("Created custom macro instances", false, nameof(CreateAllMacros));

        allMacros.AddRange(regularMacros);
        allMacros.AddRange(customMacros);

        return allMacros;
    }

    /// <summary>
    /// Builds one active macro per CreateMacro instruction. A macro is left out when its template
    /// has no parser in the cache and no replacement text exists for it.
    /// </summary>
    public List<clsMacro> CreateRegularMacroInstances()
    {
        if (!_DataHasBeenCollected) AnalyseCurrentConfig();

        var createdMacros = new List<clsMacro>();

        var instructions = _CollectedInstructions;
        var cache = _CachedTemplatesAndParser;
        // Guards against an analysis that has not produced results yet; both values are set by
        // AnalyseCurrentConfig.
        if (instructions == null || cache == null) return [];

        // we need to create a macro for each macro item, because each item might be using
        // a different template
        var macroDataInstructionPairs = instructions
            .OfType<CreateMacro>()
            .ToDictionary(x => x.DataItem, x => x);

        // in order to correctly parse the macro meta data string, we need to
        // overwrite the maro data for all macros that make use of the meta data input
        // datakonfigs
        var macrosWithReplacement = ApplyMacroMetaDataInputDKReplacement(instructions, cache);

        // Each entry pairs a macro item with its create instruction; the item supplies the ID for
        // the meta data and the instruction supplies the sname.
        foreach (var (macroData, createInstruction) in macroDataInstructionPairs)
        {
            var macroMetaDataSuccess = TryGetMacroMetaData(macroData, createInstruction, macrosWithReplacement, cache, out var macroMetaData);
            if (!macroMetaDataSuccess)
            {
                Trace.TraceInformation($"Could not get meta data for macro item {macroData.DisplayName}");
                continue;
            }

            var macroSName = createInstruction.MacroSName;
            var macro = new clsMacro
            {
                sName = macroSName,
                MacroText = macroMetaData,
                istAktiv = 1
            };

            createdMacros.Add(macro);
        }

        return createdMacros;
    }

    /// <summary>
    /// For each trigger description, a generator gets the connection ID plus the source and target
    /// datakonfig snames, then produces the macro code. If generation fails the macro is still
    /// added, but without MacroText.
    /// </summary>
    public List<clsMacro> CreateCustomTriggerMacros()
    {
        var data = CreateCustomTriggerMacroData();

        var customMacros = new List<clsMacro>();

        foreach (var macroDetails in data)
        {
            var sourceDkSName = macroDetails.SourceDKName;
            var targetDkSName = macroDetails.TargetDKName;
            var macroSName = macroDetails.MacroName;
            var configID = macroDetails.ConnectionID;

            var generator = new clsCustomTriggerMacroMetaDataGenerator();
            generator.UpdateMacroConfigID(configID);
            generator.SetValueSourceDataKonfig(sourceDkSName, true);
            generator.SetValueTargetDataKonfig(targetDkSName);

            var macro = new clsMacro { sName = macroSName, istAktiv = 1 };

            var metaDataSTring = "";
            var metaDataSuccess = generator.TryGenerateFullMacroCode(ref metaDataSTring);
            if (metaDataSuccess)
            {
                macro.MacroText = metaDataSTring;
            }

            customMacros.Add(macro);
        }

        return customMacros;
    }

    /// <summary>
    /// Turns each CreateCustomTriggerMacro instruction into a named trigger description, keeping
    /// the instruction order.
    /// </summary>
    public List<DataKonfigTriggerMacro> CreateCustomTriggerMacroData()
    {
        if (!_DataHasBeenCollected) AnalyseCurrentConfig();

        var customMacros = new List<DataKonfigTriggerMacro>();
        var triggerNameCounts = new Dictionary<string, int>();

        var instructions = _CollectedInstructions;
        var customMacroInstructions = instructions.OfType<CreateCustomTriggerMacro>();

        foreach (var instruction in customMacroInstructions)
        {
            var sourceDkSName = instruction.ValueSourceDKName;
            var targetDkSName = instruction.ValueTargetDKName;
            var connectionID = instruction.ConnectionID;
            // The trigger macro sName is derived from the source and target datakonfig names;
            // repeats of one pair in this run get "_1", "_2", ... so that every name is unique.
            var sName = _SNamegenerator.GenerateTriggerMacroSName(sourceDkSName, targetDkSName);
            // The first time a name is seen, TryGetValue leaves count at 0, so the first
            // occurrence keeps the plain name.
            triggerNameCounts.TryGetValue(sName, out var count);
            triggerNameCounts[sName] = count + 1;
            if (count > 0) sName = $"{sName}_{count}";

            var customMacro = new DataKonfigTriggerMacro(sourceDkSName, targetDkSName, connectionID, sName);

            customMacros.Add(customMacro);
        }

        return customMacros;
    }

    /// <summary>
    /// Each CreateDataKonfig instruction yields one datakonfig. Duplicated snames are not merged
    /// here: two instructions with the same sname give two entries.
    /// </summary>
    public List<clsDataKonfig> CreateDataKonfigs()
    {
        if (!_DataHasBeenCollected) AnalyseCurrentConfig();

        var dataKonfigs = new List<clsDataKonfig>();

        var instructions = _CollectedInstructions;
        var dataKonfigCreationInstructions = instructions.OfType<CreateDataKonfig>();

        foreach (var instruction in dataKonfigCreationInstructions)
        {
            var dkSName = instruction.DKSName;
            var dkType = instruction.DataKonfigType;
            var dataKonfig = new clsDataKonfig
            {
                sName = dkSName,
                valuetyp = dkType,
                ID = -334867, // some dummy value
            };

            // A null LastValue leaves the datakonfig's last value unset. This holds for every
            // instruction except copied macro outputs whose source datakonfig was found.
            if (instruction.LastValue != null)
            {
                // Only numeric datakonfigs are rewritten. For example "12.5" becomes "12,5", while
                // text values pass through unchanged.
                if (dkType == clsDataKonfig.DataKonfigTyp._Numeric)
                {
                    // when saving, the double value should always use a comma
                    dataKonfig.LastValue = instruction.LastValue.Replace(".", ",");
                }
                else
                {
                    dataKonfig.LastValue = instruction.LastValue;
                }
            }

            dataKonfigs.Add(dataKonfig);
        }

        return dataKonfigs;
    }

    public void UpdateForCompatibility()
    {
    }

    /// <summary>
    /// Returns the live list, so a later AnalyseCurrentConfig replaces it with a new list instead
    /// of changing the returned one.
    /// </summary>
    public List<ConfigurationIssue> GetIssues()
    {
        if (!_DataHasBeenCollected) AnalyseCurrentConfig();

        return _CollectedIssues;
    }

    /// <summary>
    /// Produces the meta data string for one macro item. Precomputed text with input replacements
    /// wins; otherwise the template's parser generates plain meta data for the item's ID. It
    /// returns false only when neither exists.
    /// </summary>
    private static bool TryGetMacroMetaData(
        MacroItemData macroData,
        CreateMacro instruction,
        Dictionary<MacroItemData, string> macrosWithReplacement,
        Dictionary<string, (clsMacroVorlage MacroTemplate, clsMacroTemplateMetaDataParser MetaDataParser)> parserCache,
        out string macroMetaData)
    {
        var macroTemplateSName = instruction.MacroTemplateSName;

        // if a macro data key exists -> there's a replacement happening when
        // parsing this macro item, and so we need to aband this attempt of
        // parsing it. instead, get the updated version from the dictionary
        var hasReplacement = macrosWithReplacement.ContainsKey(macroData);
        if (hasReplacement)
        {
            macroMetaData = macrosWithReplacement[macroData];
            return true;
        }

        // Missing entries happen when FindMacroTemplate returned null while the cache was built,
        // so such a macro yields no meta data.
        var getParserSuccess = parserCache.TryGetValue(macroTemplateSName, out var parserPair);
        if (!getParserSuccess)
        {
            Trace.TraceInformation($"Could not find a parser for template sname {macroTemplateSName}");
            macroMetaData = "";
            return false;
        }

        var (_, parser) = parserPair;
        // A fresh generator per macro keeps config IDs and replacements from leaking between
        // macros that share one parser.
        var metaDataGenerator = new clsMacroMetaDataGenerator(parser, null);
        metaDataGenerator.UpdateMacroConfigID(macroData.ID);

        macroMetaData = metaDataGenerator.GenerateMacroMetaDataString();
        return true;
    }

    /// <summary>
    /// Builds instructions only from macro items and their connections. Datakonfig items enter
    /// through connection analysis, which yields trigger macro instructions, not datakonfig
    /// creation.
    /// </summary>
    private List<Instruction> CollectInstructions()
    {
        var stopwatch = Stopwatch.StartNew();

        // prepare the import lists
        // when importing macro meta data, the validator needs a list of macro items
        // for several steps it will be faster to get this list once and pass it to the methods
        var allMacros = ItemCache.MacroData.Select(x => x.Value).ToList();

        // Restarted so the first trace measures only the create-instruction step, not the time
        // spent building the macro list.
        stopwatch.Restart();

        var createInstructions = CollectCreateInstructions(allMacros);
        stopwatch.TraceTime("Collect create instructions", true, nameof(CollectInstructions));

        // collect io connection data
        var connectionData = CollectIOConnectionData();
        stopwatch.TraceTime("Collect io connection data", true, nameof(CollectInstructions));

        // analyse macro connections, using the outputs
        // we could use the inputs as well, but we need the outputs,
        // in order to have a datakonfig which we can assign to a custom trigger macro
        var macroConnectionInstructions = AnalyseMacroConnections(connectionData.MacroConnections);
        stopwatch.TraceTime("Analyse macro connections", true, nameof(CollectInstructions));

        // analyse datakonfig connections, using only the outputs
        // since we cannot change the inputs for macro meta data input datakonfigs
        var dkConnectionInstructions = AnalyseDatakonfigConnections(connectionData.DataKonfigConnections);
        stopwatch.TraceTime("Analyse dk connections", true, nameof(CollectInstructions));

        var allInstructions = new List<Instruction>();
        allInstructions.AddRange(createInstructions);
        allInstructions.AddRange(macroConnectionInstructions);
        allInstructions.AddRange(dkConnectionInstructions);
        stopwatch.TraceTime("Combining instructions", false, nameof(CollectInstructions));

        return allInstructions;
    }

    /// <summary>
    /// Groups CreateMacro instructions by template sname, so each template gets one lookup and one
    /// parser no matter how many macros use it.
    /// </summary>
    private Dictionary<string, (clsMacroVorlage MacroTemplate, clsMacroTemplateMetaDataParser MetaDataParser)> CreateMacroTemplateParserCache(List<Instruction> allInstructions)
    {
        var macroInstructions = allInstructions.OfType<CreateMacro>();
        var dict = macroInstructions.ToLookup(x => x.MacroTemplateSName);

        var templateParserPairs = new Dictionary<string, (clsMacroVorlage MacroTemplate, clsMacroTemplateMetaDataParser MetaDataParser)>();

        foreach (var key in dict.Select(x => x.Key))
        {
            var macroTemplate = FindMacroTemplate(key);
            if (macroTemplate == null)
            {
                Trace.TraceInformation($"Could not find macro template with sname {key}");
                continue;
            }

            // Keys from the lookup are distinct, so this guard only matters if one key were seen
            // twice.
            var getSuccess = templateParserPairs.TryGetValue(key, out _);
            if (getSuccess) continue;

            var parser = new clsMacroTemplateMetaDataParser(macroTemplate, true);
            templateParserPairs.Add(key, (macroTemplate, parser));
        }

        return templateParserPairs;
    }

    /// <summary>
    /// Collects every replacement for a macro item into one generator run, giving one final meta
    /// data string per macro. For example, two connected inputs on one macro produce a single
    /// string with both replacements applied.
    /// </summary>
    private Dictionary<MacroItemData, string> ApplyMacroMetaDataInputDKReplacement(
        List<Instruction> allInstructions,
        Dictionary<string, (clsMacroVorlage MacroTemplate, clsMacroTemplateMetaDataParser MetaDataParser)> parserCache)
    {
        var replaceInstructions = allInstructions.OfType<ReplaceMacroMetaDataInputDK>();
        var macroGroups = replaceInstructions.ToLookup(x => x.MacroItem);

        var dict = new Dictionary<MacroItemData, string>();

        foreach (var macroInstructionGroup in macroGroups)
        {
            var macroItem = macroInstructionGroup.Key;
            var macroInstructions = macroInstructionGroup.ToList();

            var getSuccess = parserCache.TryGetValue(macroItem.MacroTemplateSName, out var parserPair);
            // Macros whose template has no parser get no replacement entry and are later dropped
            // by TryGetMacroMetaData as well.
            if (!getSuccess) continue;
            var parser = parserPair.MetaDataParser;

            // This resolves to the private overload below, because the argument types are the
            // item, a parser and a list.
            var resultMacroMetaDataString = ApplyMacroMetaDataInputDKReplacement(macroItem, parser, macroInstructions);
            dict.Add(macroItem, resultMacroMetaDataString);
        }

        return dict;
    }

    /// <summary>
    /// Starts from the template parser, sets the macro's config ID, and registers each input's
    /// replacement value under that input's IO name, type and input mode before generating the
    /// string.
    /// </summary>
    private string ApplyMacroMetaDataInputDKReplacement(
        MacroItemData dataItem,
        clsMacroTemplateMetaDataParser parser,
        List<ReplaceMacroMetaDataInputDK> instructions)
    {
        var metaDataGenerator = new clsMacroMetaDataGenerator(parser, null);
        metaDataGenerator.UpdateMacroConfigID(dataItem.ID);

        foreach (var instruction in instructions)
        {
            var io = instruction.InputIO;
            var replaceValue = instruction.ReplaceValue;

            var ioName = io.IOName;
            var ioDkType = io.IODKType;
            var ioInputType = io.MetaValueInputType;

            metaDataGenerator.AddOrUpdateInputReplacement(ioName, replaceValue, ioDkType, ioInputType);
        }

        var stringWithReplacement = metaDataGenerator.GenerateMacroMetaDataString();
        return stringWithReplacement;
    }

    /// <summary>
    /// Emits one CreateDataKonfig per datakonfig item that has an sname, with no last value. Items
    /// with a null sname are skipped with a warning.
    /// </summary>
    internal List<Instruction> CollectCreateInstructions(List<DataKonfigItemData> dataItems)
    {
        var instructions = new List<Instruction>();

        foreach (var dataItem in dataItems)
        {
            var dkData = dataItem.DataKonfig;
            var sName = dataItem.DataKonfigSName;
            // A missing DataKonfig object does not skip the item; only a null sname does.
            var valueType = clsDataKonfig.DataKonfigTyp._Numeric; // default, used when no datakonfig is set
            if (dkData != null) valueType = dkData.valuetyp;

            if (sName == null)
            {
                Trace.TraceWarning("Failed to add datakonfig, because sname was null");
                continue;
            }

            instructions.Add(new CreateDataKonfig(sName, valueType, null));
        }

        return instructions;
    }

    /// <summary>
    /// For each macro item it emits, in order, the CreateMacro instruction, the input-side
    /// instructions and the output datakonfig instructions. It also records an issue for each
    /// repeated macro sname.
    /// </summary>
    internal List<Instruction> CollectCreateInstructions(List<MacroItemData> dataItems)
    {
        var instructions = new List<Instruction>();
        var importedMacros = new HashSet<string>();

        foreach (var dataItem in dataItems)
        {
            // macros should be imported/created first (same order as in original editor)
            // because macro sname is unique, it doesn't seem to matter, but let's do
            // everything in the correct order
            instructions.Add(new CreateMacro(dataItem));

            // macro meta data inputs
            var macroDataInputInstructions = CollectMacroInputDKCreateInstructions(dataItem);

            // macro meta data outputs
            var macroDataOutputInstructions = CollectMacroOutputDKCreateInstructions(dataItem);

            instructions.AddRange(macroDataInputInstructions);
            instructions.AddRange(macroDataOutputInstructions);

            var macroSName = dataItem.MacroSName;
            // The first sname is remembered. Each later item with that sname adds an issue but
            // still gets its instructions, so two items with sname M give two CreateMacro
            // instructions and one issue.
            var multipleMacrosFound = importedMacros.Contains(macroSName);
            if (multipleMacrosFound)
            {
                var issue = new ConfigurationIssue(ConfigurationIssueType.SameMacroInstanceOnSamePage, "Found multiple instance of macro " + macroSName);
                _CollectedIssues.Add(issue);
            }
            else
            {
                importedMacros.Add(macroSName);
            }
        }

        return instructions;
    }


    /// <summary>
    /// Emits one CreateDataKonfig per named output IO. The name gets $NAME$ expanded, so an output
    /// "$NAME$_Out" on macro M1 becomes "M1_Out".
    /// </summary>
    internal List<Instruction> CollectMacroOutputDKCreateInstructions(MacroItemData macroData)
    {
        var instructions = new List<Instruction>();

        var outputs = ItemCache.GetOutputIOs(macroData);
        foreach (var outputItem in outputs)
        {
            var dkSName = outputItem.IOName;
            if (string.IsNullOrWhiteSpace(dkSName)) continue;
            var macroParsedDkSName = ParseIOName(macroData, dkSName);

            var ioDataKonfigType = outputItem.IODKType;

            string? lastValue = null;
            // For a copied macro, the same IO name is expanded with the original macro's sname,
            // for example "M0_Out". That datakonfig's last value in PrinoMexCache becomes the
            // initial value of the new one.
            if (macroData.CopiedFrom is MacroItemData originalMacroData)
            {
                var originDkSName = ParseIOName(originalMacroData, dkSName);

                // when we have a copied macro generate the macro output datakonfigs
                // then try to find the last value
                var getDkSuccess = PrinoMexCache.NewDKCacheDictionary.TryGetValue(originDkSName, out var dk);
                if (getDkSuccess)
                    lastValue = dk?.LastValue;
            }

            instructions.Add(new CreateDataKonfig(macroParsedDkSName, ioDataKonfigType, lastValue));
        }

        return instructions;
    }

    /// <summary>
    /// Non-placeholder inputs get their own datakonfig under the expanded IO name. Placeholder
    /// inputs are handled separately and never create a datakonfig.
    /// </summary>
    internal List<Instruction> CollectMacroInputDKCreateInstructions(MacroItemData macroData)
    {
        var instructions = new List<Instruction>();

        var inputs = ItemCache.GetInputIOs(macroData);
        foreach (var inputItem in inputs)
        {
            var dkSName = inputItem.IOName;
            if (string.IsNullOrWhiteSpace(dkSName)) continue;

            // Placeholder inputs never create a datakonfig. Only FixValue inputs
            // become a replacement with their fixed value, and a null FixValue becomes an empty
            // string.
            if (inputItem.IsPlaceholder)
            {
                if (inputItem.MetaValueInputType == MetaValueInputType.FixValue)
                {
                    var fixedValue = inputItem.FixValue;
                    var replaceSingleInstruction = new ReplaceMacroMetaDataInputDK(macroData, inputItem, fixedValue ?? "");
                    instructions.Add(replaceSingleInstruction);
                }
                // ignore meta value inputs that are using ReplaceWithTriggeringNextValueStore, because this has no
                // counterpart in the om
                continue;
            }

            var macroParsedDkSName = ParseIOName(macroData, dkSName);
            var dkType = inputItem.IODKType;
            instructions.Add(new CreateDataKonfig(macroParsedDkSName, dkType, null));
        }

        return instructions;
    }

    /// <summary>
    /// Builds two lookups over all connections, one keyed by OutputID and one by InputID. It passes
    /// the InputID-keyed lookup as the input parameter and the OutputID-keyed lookup as the output
    /// parameter, so each item's input IDs are matched against connection InputIDs.
    /// </summary>
    private IOConnectionData CollectIOConnectionData()
    {
        var inputIDToConnections = GetConnectionsByOutputID();
        var outputIDToConnections = GetConnectionsByInputID();
        var macros = ItemCache.MacroData;
        var dks = ItemCache.DataKonfigData;

        // Both item kinds share the same lookups, and each produces only the items that have at
        // least one connection.
        var macroItemConnections = GetItemConnections<MacroItemData, MacroConnections>(macros, outputIDToConnections, inputIDToConnections);
        var dkItemConnections = GetItemConnections<DataKonfigItemData, DataKonfigConnections>(dks, outputIDToConnections, inputIDToConnections);

        return new IOConnectionData(macroItemConnections, dkItemConnections);
    }

    /// <summary>
    /// For each item, gathers the connections touching its input IDs and its output IDs, then wraps
    /// them in a TConnection built through its (item, inputs, outputs) constructor.
    /// </summary>
    private List<TConnection> GetItemConnections<TItem, TConnection>(Dictionary<string, TItem> itemCollection, ILookup<string, ConnectionItemData> connectionsByInput, ILookup<string, ConnectionItemData> connectionsByOutput)
        where TItem : DataItemBase
        where TConnection : ItemConnections
    {
        var macroConnections = new List<TConnection>();

        foreach (var (_, item) in itemCollection)
        {
            var inputIDs = item.GetInputIDs();
            var inputIOConnections = FindConnections(inputIDs, connectionsByInput);
            var inputIOConnectionCount = inputIOConnections.Count;

            var outputIDs = item.GetOutputIDs();
            var outputIOConnections = FindConnections(outputIDs, connectionsByOutput);
            var outputIOConnectionCount = outputIOConnections.Count;

            if (item is MacroItemData asMacroItemData)
            {
                // Maps each input ID to the first connection ending at it, or to null when none
                // does; ToDictionary throws if an item lists the same input ID twice.
                var inputToConnections = inputIDs.ToDictionary(x => x, x => inputIOConnections.Find(y => y.InputID?.Equals(x) ?? false));
                // Runs before the no-connection skip, so a macro without any connections still
                // reports its required inputs.
                CheckMacroRequiredInputIssues(asMacroItemData, inputToConnections);
            }

            // skip items that don't have input and output connections
            var noConnections = inputIOConnectionCount == 0 && outputIOConnectionCount == 0;
            if (noConnections) continue;

            // TConnection must have a constructor taking these three arguments in this order;
            // otherwise Activator throws.
            var instance = Activator.CreateInstance(typeof(TConnection), item, inputIOConnections, outputIOConnections);
            if (instance == null)
                continue;

            var instruction = (TConnection)instance;

            macroConnections.Add(instruction);
        }

        return macroConnections;
    }

    /// <summary>
    /// Adds an issue for each input that has no connection, exists in IOData, is marked required
    /// and is not a FixValue input.
    /// </summary>
    private void CheckMacroRequiredInputIssues(MacroItemData macroItemData, Dictionary<string, ConnectionItemData?> inputConnections)
    {
        foreach (var (id, connection) in inputConnections)
        {
            // only interested in inputs without connections
            if (connection != null) continue;

            var getSuccess = ItemCache.IOData.TryGetValue(id, out var io);
            if (!getSuccess || io == null)
            {
                Trace.TraceWarning($"Could not find input with id {id}");
                continue;
            }

            if (!io.IsRequired) continue;
            // FixValue inputs take their value from FixValue, so they need no
            // connection even when required.
            if (io.MetaValueInputType == MetaValueInputType.FixValue) continue;

            var ioName = io.IOName;
            var macroName = macroItemData.ItemDescription;
            var description = $"Input '{ioName}' for macro '{macroName}' is set to be required, but has no connection";
            _CollectedIssues.Add(new ConfigurationIssue(ConfigurationIssueType.RequiredInputMissingConnection, description));
        }
    }

    /// <summary>
    /// The ILookup indexer returns an empty sequence for a missing key, so IDs without connections
    /// add nothing and raise no exception.
    /// </summary>
    private List<ConnectionItemData> FindConnections(List<string> IOIDs, ILookup<string, ConnectionItemData> connectionItems)
    {
        var resultList = new List<ConnectionItemData>();

        foreach (var IOID in IOIDs)
        {
            var items = connectionItems[IOID];
            resultList.AddRange(items);
        }

        return resultList;
    }

    /// <summary>
    /// Connections without an OutputID are left out, which is why the key can be taken with the
    /// null-forgiving operator.
    /// </summary>
    private ILookup<string, ConnectionItemData> GetConnectionsByOutputID()
    {
        var connections = ItemCache.ConnectionData.Values;
        var dictionary = connections
            .Where(x => x.OutputID != null)
            .ToLookup(x => x.OutputID!, x => x);

        return dictionary;
    }

    private ILookup<string, ConnectionItemData> GetConnectionsByInputID()
    {
        var connections = ItemCache.ConnectionData.Values;
        var dictionary = connections
            .Where(x => x.InputID != null)
            .ToLookup(x => x.InputID!, x => x);

        return dictionary;
    }

    /// <summary>
    /// Combines, in item order, the replacement instructions from each macro's inputs with the
    /// trigger instructions from its outputs.
    /// </summary>
    private List<Instruction> AnalyseMacroConnections(List<MacroConnections> connections)
    {
        var instructions = new List<Instruction>();

        foreach (var connectionData in connections)
        {
            var macroItem = connectionData.MacroItem;
            var inputsWithConnections = connectionData.ConnectionsUsingItemInputs;
            var outputsWithConnections = connectionData.ConnectionsUsingItemOutputs;

            var inputInstructions = AnalyseMacroInputConnections(macroItem, inputsWithConnections);
            var outputInstructions = AnalyseMacroOutputConnections(macroItem, outputsWithConnections);

            instructions.AddRange(inputInstructions);
            instructions.AddRange(outputInstructions);
        }

        return instructions;
    }

    /// <summary>
    /// For each connection ending at one of this macro's inputs, it resolves both IOs and the item
    /// that owns the output end. The partner analysis then decides which datakonfig sname the input
    /// should read.
    /// </summary>
    private List<Instruction> AnalyseMacroInputConnections(MacroItemData macroItem, List<ConnectionItemData> inputsWithConnections)
    {
        var replaceInstructions = new List<Instruction>();

        foreach (var connection in inputsWithConnections)
        {
            var macroIOID = connection.InputID;
            // Connections whose IOs cannot be resolved are skipped silently; only a missing
            // partner item is traced.
            if (!ItemCache.TryGetIOForIOID(macroIOID, out var macroIO) || macroIO == null) continue;
            var connectionPartnerIOID = connection.OutputID;
            if (!ItemCache.TryGetIOForIOID(connectionPartnerIOID, out var connectionPartnerIO) || connectionPartnerIO == null)
                continue;

            var connectionPartnerItemFound = ItemCache.TryGetParentForIO(connectionPartnerIO, out var connectionPartnerItem);
            if (!connectionPartnerItemFound || connectionPartnerItem == null)
            {
                Trace.TraceWarning("Could not find connection partner for io id " + (connectionPartnerIOID ?? "? (was null)"));
                continue;
            }

            var instruction = AnalyseMacroInputConnectionPartner(macroItem, macroIO, connectionPartnerItem, connectionPartnerIO);
            if (instruction != null)
                replaceInstructions.Add(instruction);
        }

        return replaceInstructions;
    }

    /// <summary>
    /// The input is replaced by the partner's datakonfig sname. For a macro partner, this is the
    /// partner's output IO name with $NAME$ expanded by that partner macro's sname; for a
    /// datakonfig partner, it is the datakonfig's own sname.
    /// </summary>
    private Instruction? AnalyseMacroInputConnectionPartner(
        MacroItemData macroItem,
        IOItemData macroIO,
        DataItemBase partnerItem,
        IOItemData partnerIO)
    {
        if (partnerItem is MacroItemData partnerMacroData)
        {
            var partnerDkSName = partnerIO.IOName;
            if (string.IsNullOrWhiteSpace(partnerDkSName))
            {
                Trace.TraceInformation("Partner IO sname was invalid");
                return null;
            }

            var parsedDkSName = ParseIOName(partnerMacroData, partnerDkSName);
            return new ReplaceMacroMetaDataInputDK(macroItem, macroIO, parsedDkSName);
        }

        if (partnerItem is DataKonfigItemData partnerDataKonfigData)
        {
            var dkSName = partnerDataKonfigData.DataKonfigSName;
            if (dkSName == null) return null;
            return new ReplaceMacroMetaDataInputDK(macroItem, macroIO, dkSName);
        }

        Trace.TraceWarning("Found unexpected type when analysing partner io");
        return null;
    }

    /// <summary>
    /// Mirrors the input analysis, but here the macro owns the output end and the partner owns the
    /// input end of each connection.
    /// </summary>
    private List<Instruction> AnalyseMacroOutputConnections(MacroItemData macroItem, List<ConnectionItemData> outputsWithConnections)
    {
        var replaceInstructions = new List<Instruction>();

        foreach (var connection in outputsWithConnections)
        {
            if (connection == null) continue;

            var macroIOID = connection.OutputID;
            if (!ItemCache.TryGetIOForIOID(macroIOID, out var macroIO) || macroIO == null) continue;
            var connectionPartnerIOID = connection.InputID;
            if (!ItemCache.TryGetIOForIOID(connectionPartnerIOID, out var connectionPartnerIO) || connectionPartnerIO == null)
                continue;

            var connectionPartnerItemFound = ItemCache.TryGetParentForIO(connectionPartnerIO, out var connectionPartnerItem);
            if (!connectionPartnerItemFound || connectionPartnerItem == null)
            {
                Trace.TraceWarning("Could not find connection partner for io id " + (connectionPartnerIOID ?? "? (was null)"));
                continue;
            }

            var instruction = AnalyseMacroOutputConnectionPartner(connection, macroItem, macroIO, connectionPartnerItem, connectionPartnerIO);
            if (instruction != null)
                replaceInstructions.Add(instruction);
        }

        return replaceInstructions;
    }

    /// <summary>
    /// A macro output wired to a datakonfig yields a trigger macro that copies from the macro's
    /// expanded output datakonfig to the partner datakonfig, tagged with the connection ID. Any
    /// other case yields no instruction.
    /// </summary>
    private Instruction? AnalyseMacroOutputConnectionPartner(
        ConnectionItemData connectionItem,
        MacroItemData macroItem,
        IOItemData macroIO,
        DataItemBase partnerItem,
        IOItemData partnerIO)
    {
        if (partnerItem is MacroItemData)
        {
            // for custom macro outputs, do not use a custom trigger macro instruction,
            // because it is only supported if the value comes from a datakonfig
            return null;
        }

        if (partnerItem is DataKonfigItemData partnerDataKonfigData)
        {
            var connectionID = connectionItem.ID;
            if (string.IsNullOrWhiteSpace(connectionID))
            {
                Trace.TraceWarning("Connection ID was invalid");
                return null;
            }

            var dkSName = macroIO.IOName;
            if (string.IsNullOrWhiteSpace(dkSName))
            {
                Trace.TraceWarning("Macro IO sname was invalid");
                return null;
            }

            var parsedDkSName = ParseIOName(macroItem, dkSName);
            var partnerDkSName = partnerDataKonfigData.DataKonfigSName;
            if (partnerDkSName == null) return null;

            return new CreateCustomTriggerMacro(parsedDkSName, partnerDkSName, connectionID);
        }

        Trace.TraceInformation("Unexpected type");
        return null;
    }

    /// <summary>
    /// Only outputs are analysed, since a datakonfig feeding a macro input is already covered by
    /// the macro input analysis.
    /// </summary>
    private List<Instruction> AnalyseDatakonfigConnections(List<DataKonfigConnections> connections)
    {
        var dkInstructions = new List<Instruction>();

        foreach (var connectionData in connections)
        {
            var dkItem = connectionData.DataKonfigItem;
            var outputsWithConnections = connectionData.ConnectionsUsingItemOutputs;

            var outputInstructions = AnalyseDatakonfigOutputConnections(dkItem, outputsWithConnections);

            dkInstructions.AddRange(outputInstructions);
        }

        return dkInstructions;
    }

    /// <summary>
    /// For each connection leaving this datakonfig, it resolves both IOs and the item owning the
    /// input end before asking for a trigger instruction.
    /// </summary>
    private List<Instruction> AnalyseDatakonfigOutputConnections(DataKonfigItemData dkItem, List<ConnectionItemData> outputsWithConnections)
    {
        var replaceInstructions = new List<Instruction>();

        foreach (var connection in outputsWithConnections)
        {
            var dkIOID = connection.OutputID;
            if (!ItemCache.TryGetIOForIOID(dkIOID, out var dkIO) || dkIO == null) continue;
            var connectionPartnerIOID = connection.InputID;
            if (!ItemCache.TryGetIOForIOID(connectionPartnerIOID, out var connectionPartnerIO) || connectionPartnerIO == null)
                continue;

            var connectionPartnerItemFound = ItemCache.TryGetParentForIO(connectionPartnerIO, out var connectionPartnerItem);
            if (!connectionPartnerItemFound || connectionPartnerItem == null)
            {
                Trace.TraceInformation("Could not find connection partner for io id " + (connectionPartnerIOID ?? "? (was null)"));
                continue;
            }

            var instruction = AnalyseDatakonfigOutputConnectionPartner(connection, dkItem, dkIO, connectionPartnerItem, connectionPartnerIO);
            if (instruction != null)
                replaceInstructions.Add(instruction);
        }

        return replaceInstructions;
    }

    /// <summary>
    /// A datakonfig-to-datakonfig connection yields a trigger macro from this datakonfig's sname to
    /// the partner's sname. Macro partners and null snames or IDs yield nothing.
    /// </summary>
    private Instruction? AnalyseDatakonfigOutputConnectionPartner(
        ConnectionItemData connectionItem,
        DataKonfigItemData dkItem,
        IOItemData dkIO,
        DataItemBase partnerItem,
        IOItemData partnerIO)
    {
        if (partnerItem is MacroItemData)
        {
            // for custom macro outputs, do not use a custom trigger macro instruction,
            // because it is only supported if the value comes from a datakonfig
            return null;
        }

        if (partnerItem is DataKonfigItemData partnerDataKonfigData)
        {
            var connectionID = connectionItem.ID;
            // Unlike the macro output case, only null is rejected here, so an empty connection ID
            // still passes.
            if (connectionID == null) return null;

            var dkSName = dkItem.DataKonfigSName;
            if (dkSName == null) return null;

            var partnerDkSName = partnerDataKonfigData.DataKonfigSName;
            if (partnerDkSName == null) return null;

            return new CreateCustomTriggerMacro(dkSName, partnerDkSName, connectionID);
        }

        Trace.TraceInformation("Unexpected type");
        return null;
    }

    /// <summary>
    /// Replaces every occurrence of $NAME$ with the macro's MacroSName, so "$NAME$_In" on macro M1
    /// becomes "M1_In". Blank names and names without the token are returned unchanged.
    /// </summary>
    private static string ParseIOName(MacroItemData macro, string ioName)
    {
        if (string.IsNullOrWhiteSpace(ioName)) return ioName;

        if (ioName.Contains(_MacroNameReplace, StringComparison.CurrentCulture))
        {
            ioName = ioName.Replace(_MacroNameReplace, macro.MacroSName);
        }

        return ioName;
    }

    /// <summary>
    /// Same expansion as the overload above, but it uses the item's GeneratedSName in place of
    /// MacroSName.
    /// </summary>
    private static string ParseIOName(MacroItemBase macro, string ioName)
    {
        if (string.IsNullOrWhiteSpace(ioName)) return ioName;

        if (ioName.Contains(_MacroNameReplace, StringComparison.CurrentCulture))
        {
            ioName = ioName.Replace(_MacroNameReplace, macro.GeneratedSName);
        }

        return ioName;
    }

    private clsMacroVorlage? FindMacroTemplate(MacroItemData macroItem)
    {
        var macroTemplateSName = macroItem.MacroTemplateSName;
        // Matches template snames with case-sensitive ordinal comparison and returns the first
        // match, or null when none matches.
        return PrinoMexCache.CachedMacroVorlagen.FirstOrDefault(x => string.Equals(x.sName, macroTemplateSName));
    }

    /// <summary>
    /// Used when building the parser cache; a null result leaves that template out of the cache.
    /// </summary>
    private clsMacroVorlage? FindMacroTemplate(string macroTemplateSName)
    {
        return PrinoMexCache.CachedMacroVorlagen.FirstOrDefault(x => string.Equals(x.sName, macroTemplateSName));
    }
}
