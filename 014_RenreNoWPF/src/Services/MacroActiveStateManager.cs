/*
 * Saves the active flag of every cached macro to a user-chosen JSON file and loads such a file
 * back onto the cache. Both paths start with a dialog opened at _LastDirectory and then update it,
 * so a load and a later store open in the same folder. Saving builds a MacroStateFileContent
 * snapshot sorted by name. Loading deserializes one, matches its entries to cached macros by exact
 * name and reports one ApplyStateResult per file entry. Cancellations and load failures come back
 * as error values, while I/O errors during a store propagate as exceptions.
 */
using System.IO;
using System.Text.Json;
using CommunityToolkit.Mvvm.DependencyInjection;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Services;

public class MacroActiveStateManager : IMacroActiveStateManager
{
    private readonly clsCacheBase _Cache;
    private readonly ISimonDialogService _DialogService;
    private readonly IValidItemNameService _ValidItemNameService;

    /// <summary>
    /// Starting folder for the next file or folder dialog; empty until a load or a store has picked
    /// a location.
    /// </summary>
    private string _LastDirectory = string.Empty;

    public MacroActiveStateManager(
        clsCacheBase cache,
        ISimonDialogService dialogService,
        IValidItemNameService validItemNameService
    )
    {
        _Cache = cache;
        _DialogService = dialogService;
        _ValidItemNameService = validItemNameService;
    }

    public async Task<MacroStateApplyResults> LoadAndApplyMacroState()
    {
        var filePathDialogResult = _DialogService.SendFilePathRequest("Json (*.json)|*.json", false, _LastDirectory);

        // The first OneOf case holds the chosen paths and any other case means the dialog was
        // dismissed; below, zero or several paths are treated like a cancel too.
        if (!filePathDialogResult.TryPickT0(out var selectedPaths, out _))
            return "Cancelled".AsError();

        if (selectedPaths.Count != 1)
            return "Cancelled".AsError();

        var filePath = selectedPaths[0];

        if (!File.Exists(filePath))
            return "File does not exist".AsError();

        var loadedDirectory = Path.GetDirectoryName(filePath);

        // A path without a directory part leaves the previous start folder in place.
        if (!string.IsNullOrWhiteSpace(loadedDirectory))
            _LastDirectory = loadedDirectory;

        MacroStateFileContent state;

        try
        {
            var fileContent = await File.ReadAllTextAsync(filePath);
            // Deserialize yields null when the file holds the JSON literal null, which is caught
            // below; malformed JSON throws and is reported together with the exception.
            state = JsonSerializer.Deserialize<MacroStateFileContent>(fileContent);
        }
        catch (Exception ex)
        {
            return "Failed to load file content".AsError(ex);
        }

        if (state == null)
            return "Failed to load file content".AsError();

        var results = ApplyState(state);
        return results;
    }

    public async Task<SuccessOrError> StoreCurrentMacroState()
    {
        var directoryDialogResult = _DialogService.SendDirectoryPathRequest(false, _LastDirectory);

        if (!directoryDialogResult.TryPickT0(out var selectedPaths, out _))
            return "Cancelled".AsError();

        if (selectedPaths.Count != 1)
            return "Cancelled".AsError();

        var directoryPath = selectedPaths[0];

        // A chosen folder that does not exist is created, and it is remembered even if the user
        // then cancels the name prompt.
        if (!Directory.Exists(directoryPath))
            Directory.CreateDirectory(directoryPath);

        _LastDirectory = directoryPath;

        var fileTimestamp = DateTime.Now.ToString("yyyy-MM-dd_HH-mm");
        var filenameSuggestion = $"{fileTimestamp}_macro-active-state";
        string fileName;

        // The prompt repeats, pre-filled with a suggestion built from a minute-resolution
        // timestamp, until IsValidFileName accepts the name; cancelling in any round aborts the
        // store.
        do
        {
            var fileNameDialogResult = await _DialogService.SendUserInputRequest("Please enter a file name", "Enter file name", filenameSuggestion);

            if (!fileNameDialogResult.TryPickT0(out fileName, out _))
                return "Cancelled".AsError();
        }
        while (!_ValidItemNameService.IsValidFileName(fileName));

        // ChangeExtension replaces whatever follows the last dot, so "states.v2" becomes
        // "states.json" and "states" becomes "states.json".
        var fileNameWithExtension = Path.ChangeExtension(fileName, ".json");

        var currentState = BuildCurrentState();
        var fullPath = Path.Combine(directoryPath, fileNameWithExtension);
        var fileContent = JsonSerializer.Serialize(currentState, _SerializerOptions);
        // An existing file with the same name is overwritten.
        await File.WriteAllTextAsync(fullPath, fileContent);
        return new Success();

    }

    private MacroStateFileContent BuildCurrentState()
    {
        // Blank TDB or _InstName values are written as "Unknown", so these header fields are never
        // empty.
        var host = !string.IsNullOrWhiteSpace(_Cache.TDB) ? _Cache.TDB : "Unknown";
        var instanceName = !string.IsNullOrWhiteSpace(_Cache._InstName) ? _Cache._InstName : "Unknown";

        var result = new MacroStateFileContent
        {
            Created = DateTime.Now,
            Host = host,
            InstanceName = instanceName,
        };

        // Sorting by sName keeps the entry order the same between saves; any non-zero istAktiv
        // counts as active.
        foreach (var macro in _Cache.CachedMacros.OrderBy(x => x.sName))
        {
            var entry = new MacroStateInformation
            {
                Active = macro.istAktiv != 0,
                Name = macro.sName,
            };

            result.MacroStates.Add(entry);
        }

        return result;
    }

    private List<ApplyStateResult> ApplyState(MacroStateFileContent fullState)
    {
        // Lookup uses the default string comparer, so names must match exactly and
        // case-sensitively; ToDictionary throws if two cached macros share a name.
        var dict = _Cache.CachedMacros.ToDictionary(x => x.sName);

        var results = new List<ApplyStateResult>();

        // Cached macros missing from the file keep their flag; if the file lists a name twice, the
        // later entry wins and both produce a result line.
        foreach (var macroState in fullState.MacroStates)
        {
            var name = macroState.Name;
            var active = macroState.Active;

            if (dict.TryGetValue(name, out var macro))
            {
                // Writes back only 1 or 0, so a cached value of 2 becomes 1 after an active entry
                // is applied.
                macro.istAktiv = active ? 1 : 0;

                results.Add(new ApplyStateResult
                {
                    Name = name,
                    Result = $"Is now active: {active}",
                    Success = true
                });
            }
            else
            {
                results.Add(new ApplyStateResult
                {
                    Name = name,
                    Result = $"Found no macro with item name",
                    Success = false
                });
            }
        }

        return results;
    }

    /// <summary>
    /// Shared by all instances; indented output puts each property on its own line.
    /// </summary>
    private static readonly JsonSerializerOptions _SerializerOptions = new()
    {
        WriteIndented = true,
    };
}

[GenerateOneOf]
public partial class MacroStateApplyResults : OneOfBase<List<ApplyStateResult>, Error<ErrorData>> { }

/// <summary>
/// Shape of the saved JSON; keys match the property names exactly because the options here set no
/// naming policy.
/// </summary>
public class MacroStateFileContent
{
    public DateTime Created { get; set; }
    public string Host { get; set; } = string.Empty;
    public string InstanceName { get; set; } = string.Empty;
    public List<MacroStateInformation> MacroStates { get; set; } = [];
}

public class MacroStateInformation
{
    public string Name { get; set; } = string.Empty;
    public bool Active { get; set; } = false;
}

/// <summary>
/// One line of the apply report: Success is false only when no cached macro had the entry's name.
/// </summary>
public class ApplyStateResult
{
    public bool Success { get; set; }
    public string Name { get; set; } = string.Empty;
    public string Result { get; set; } = string.Empty;
}
