/*
 * Builds a batch of macro names from a template and a naming format, shows them as a preview, and
 * on acceptance turns them into new macro objects announced through an internal messenger. Both
 * commands call CreatePreviewList, which reads the bound properties once, puts the template name
 * in place of $NAME$, requires a {0} placeholder and formats one name per index. Preview only
 * refills the collection behind the view, while accept first rejects any name already in the
 * cache. Invalid input ends as a toast in both paths.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using OneOf;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace RenreNo.WPF.ViewModels;

public class CreateMultipleMacroInstancesViewModel : WindowViewModelBase
{
    /// <summary>
    /// Matches {0}, {0:} or a zero-padding form such as {0:000}. It only proves the placeholder is
    /// present; other braces are checked later by string.Format.
    /// </summary>
    private static readonly Regex s_FormatRegex = new(@"\{0:?0*\}");

    private readonly IMessenger _InternalMessenger;

    private clsMacroVorlage _MacroTemplate;
    private int _StartingIndex;
    private ObservableCollection<string> _PreviewMacroNames = [];
    private ICollectionView _PreviewItemView;

    private int _NumberOfInstances = 1;
    /// <summary>
    /// With template "Pump" and starting index 0, the default yields "Pump_0", "Pump_1" and so on.
    /// </summary>
    private string _NamingFormat = "$NAME$_{0}";

    private bool _SetAllMacrosActive;
    public CreateMultipleMacroInstancesViewModel(clsMacroVorlage template,
                                                 DevOpsCache cache,
                                                 IMessageService messageService,
                                                 ILogger logger,
                                                 IMessenger internalMessenger) : base(cache, messageService, logger)
    {
        _InternalMessenger = internalMessenger;

        _MacroTemplate = template;

        // The view wraps _PreviewMacroNames, so ReplacePreviewItems updates it by changing that
        // same collection rather than assigning a new one.
        PreviewItemView = this.CreateViewSource(_PreviewMacroNames, null, ListSortDirection.Ascending);
    }

    public IAsyncRelayCommand AcceptSettingsCommand
    {
        // A new command is built on every read, and it can always execute.
        get => new AsyncRelayCommand(AcceptSettings, () => true);
    }

    public IAsyncRelayCommand CreatePreviewCommand
    {
        get => new AsyncRelayCommand(CreatePreview, () => true);
    }

    public clsMacroVorlage MacroTemplate
    {
        get => _MacroTemplate;
    }

    public ICollectionView PreviewItemView
    {
        get => _PreviewItemView;
        set => SetProperty(ref _PreviewItemView, value);
    }

    public int NumberOfInstances
    {
        get => _NumberOfInstances;
        set => SetProperty(ref _NumberOfInstances, value);
    }

    public int StartingIndex
    {
        get => _StartingIndex;
        set => SetProperty(ref _StartingIndex, value);
    }

    public string NamingFormat
    {
        get => _NamingFormat;
        set => SetProperty(ref _NamingFormat, value);
    }

    public bool SetAllMacrosActive
    {
        get => _SetAllMacrosActive;
        set => SetProperty(ref _SetAllMacrosActive, value);
    }

    private async Task AcceptSettings()
    {
        OneOf<PreviewParams, Invalid> result = await CreatePreviewList();

        // Match picks which task runs: the name check on success, or a toast with the rejection
        // reason.
        Task task = result.Match(
            previewParams => CheckIfMacroNamesAreValid(previewParams),
            x => ShowToastAsync(x.Reason)
        );

        await task;
    }

    private async Task CheckIfMacroNamesAreValid(PreviewParams previewParams)
    {
        List<string> listOfMacroNames = previewParams.GeneratedNames;

        bool foundMacroWithConfictingName = false;
        string conflictingMacroName = "";

        foreach (string macroSName in listOfMacroNames)
        {
            // The comparison is exact and case-sensitive. The loop stops at the first clash, so
            // only one conflicting name is reported.
            clsMacro? cachedMacro = _Cache.CachedMacros.FirstOrDefault(x => x.sName.Equals(macroSName));

            if (cachedMacro is null)
            {
            }
            else
            {
                foundMacroWithConfictingName = true;
                conflictingMacroName = macroSName;

                break;
            }
        }

        if (foundMacroWithConfictingName == true)
        {
            await _MessageService.SendNotification("Could not create macros", $"A macro with the sName {conflictingMacroName} already exists");

            return;
        }

        // Each instance points back to the template by its sName. The bool flag becomes 1 or 0 for
        // istAktiv.
        List<clsMacro> macroInstances = listOfMacroNames.ConvertAll(sname => new clsMacro() { sName = sname, refMacroVorlage = _MacroTemplate.sName, istAktiv = previewParams.SetAllMacrosActive ? 1 : 0 });

        var result = new CreateMultipleMacroInstancesMessageResult(_MacroTemplate, previewParams, macroInstances);

        var message = new CreateMultipleMacroInstancesResultReadyMessage(result);

        // Nothing is stored here; the receiver gets the template, the parameters and the unsaved
        // instances in one message.
        _InternalMessenger.Send(message);
    }

    private async Task CreatePreview()
    {
        OneOf<PreviewParams, Invalid> result = await CreatePreviewList();

        result.Switch(
            previewParams => ReplacePreviewItems(previewParams.GeneratedNames),
            x => ShowToast(x.Reason)
        );
    }

    private async Task<OneOf<PreviewParams, Invalid>> CreatePreviewList()
    {
        string templateSName = _MacroTemplate.sName;
        string formatString = NamingFormat;

        // Clamps the inputs: a negative start becomes 0, and a count below 1 becomes 1, so at
        // least one name is always produced.
        int startingIndex = Math.Max(0, StartingIndex);
        int numberOfInstances = Math.Max(1, NumberOfInstances);
        bool setAllMacrosActive = SetAllMacrosActive;

        // Every $NAME$ is replaced before the placeholder check, so the template name itself never
        // has to contain {0}.
        if (formatString.Contains("$NAME$")is true)
        {
            formatString = formatString.Replace("$NAME$", templateSName);
        }

        if (!HasValidFormatIdentifier(formatString))
        {
            return new Invalid($"Cannot create items, because format string does not contain {{0}}");
        }

        await Task.CompletedTask;

        List<string> items;
        try
        {
            // For example, "Pump_{0:00}" with start 8 and count 3 gives "Pump_08", "Pump_09",
            // "Pump_10".
            items = Enumerable.Range(startingIndex, numberOfInstances)
                .Select(x => string.Format(formatString, x))
                .ToList();
        }
        catch (FormatException)
        {
            // Happens when the regex matched but the string still has, for example, a {1} or
            // unbalanced braces.
            return new Invalid("Cannot create items, because format string is not valid");
        }

        return new PreviewParams(items, formatString, startingIndex, numberOfInstances, setAllMacrosActive);
    }

    private bool HasValidFormatIdentifier(string formatString)
    {
        return s_FormatRegex.IsMatch(formatString);
    }

    private void ReplacePreviewItems(List<string> previewItems)
    {
        // Clearing first means the preview shows only the result of the latest run.
        _PreviewMacroNames.Clear();

        foreach (string m in previewItems)
        {
            _PreviewMacroNames.Add(m);
        }
    }

}
