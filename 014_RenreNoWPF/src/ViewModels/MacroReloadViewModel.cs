using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Newtonsoft.Json;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.Diagnostics.CodeAnalysis;

namespace RenreNo.WPF.ViewModels;

public partial class MacroReloadViewModel : DevOpsViewModelBase
{
    #region Fields...

    DevOpsCache _cache;

    #endregion

    #region Properties...

    [ObservableProperty]
    clsMacroAssemblyInitPayload _CurrentReloadObject = new();

    #endregion

    public MacroReloadViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(messageService, logger)
    {
        _cache = cache;
    }

    #region Commands...

    [RelayCommand]
    private async Task SendReload()
    {
        string dkname = "@xNetReloadMacros";

        if(_cache.NewDKCacheDictionary.TryGetValue(dkname, out var dkref) == false)
        {
            await MessageService.SendToastMessage(SiMon_Languages.Resources.reload_macros_dkrefnull);
            return;
        }

        // A non-empty LastValue means a reload is still being processed, so a second request is
        // refused until it is cleared.
        if (dkref.LastValue != "")
        {
            await _MessageService.SendToastMessage(SiMon_Languages.Resources.reload_macros_running_tryagain);
            return;
        }

        // One token covers both waits below, so 10000 ms is the total for start plus finish, not a
        // limit per phase.
        int waitTimeoutMS = 10000;
        var localCTS = new CancellationTokenSource(waitTimeoutMS);

        // The busy message is shown before sending and cleared only after both waits, covering the
        // whole reload.
        MessageService.SendBusyMessage(true, SiMon_Languages.Resources.reload_macros, true, "");

        // warte kurz auf eine Änderung des LastValue, das soll anzeigen dass es die MacroWorker gestartet haben
        // mit Cancellation Token nach waitTimeoutMS
        var waitingForDKIsSomething = Task.Run(async () =>
        {
            // warten, so lange bis eine LastValue gesetzt ist
            while (dkref.LastValue == "" && !localCTS.Token.IsCancellationRequested)
            {
                // Polls every millisecond until the macro workers set a value or the time runs
                // out.
                await Task.Delay(1);
            }

        }, localCTS.Token);

        // senden der nachricht, so dass die Macros auf der Syncserver-Seite gestartet werden
        await MessageService.SendPushDataKonfigValueMessage([dkref], JsonConvert.SerializeObject(CurrentReloadObject), true);

        await waitingForDKIsSomething;

        // warte nun auf das Ende des Ladens und Initialisierens der Macros
        var waitingForDKIsEmpty = Task.Run(async () =>
        {
            // warten, so lange bis LastValue wieder leer ist
            while (dkref.LastValue != "" && !localCTS.Token.IsCancellationRequested)
            {
                // This loop has no token passed to Task.Run, but it still ends when the shared
                // token is cancelled.
                await Task.Delay(1);
            }

        });

        await waitingForDKIsEmpty;

        // The busy message is cleared before the timeout check, so it is always cleared, whether
        // or not the reload finished.
        _MessageService.SendBusyMessage(false, "", false, "");

        // wenn dkref.LastValue != "", dann wurde das CancellationToken getriggert, hat nicht so geklappt wie erwartet
        if (dkref.LastValue != "" || localCTS.Token.IsCancellationRequested)
        {
            // The waitTimeoutMS value in milliseconds fills the placeholder in the text.
            await _MessageService.SendToastMessage(string.Format(SiMon_Languages.Resources.reload_macros_stillrunning, waitTimeoutMS));
        }

        await Task.CompletedTask;
    }

    #endregion

}
