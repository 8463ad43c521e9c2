/*
 * Starts the configuration tool. OnStartup reads the switches through the bootstrapper, then sets
 * up the debug trace, the stored settings, the culture and the themes. It shows the main window
 * before any host connection exists. ConnectToHost then gets a profile string, signs in, may check
 * for a newer version, and builds a second provider for the main view around the signed-in socket
 * and profile. It fetches the host's configuration and shows the main view. At each failing step
 * ConnectToHost writes a status line to the window and returns, leaving the window open with no
 * main view.
 */
using System.Diagnostics;
using System.Globalization;
using System.Windows;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.ViewModels;
using RenreNo.WPF.Views;

namespace RenreNo.WPF;

/// <summary>
/// Start of the configuration tool: reads the switches (debug, profile, reset-settings, fullscreen,
/// skip-version-check, router-ip, router-port), loads or resets the stored settings, shows the main
/// window, signs in with a profile (the profile switch, else asked for), loads the host's
/// configuration and shows the main view of that host connection.
/// </summary>
public class App : Application
{
    /// <summary>
    /// One bootstrapper per application holds the registrations from which both OnStartup and
    /// ConnectToHost build their providers.
    /// </summary>
    private readonly DevOpsBootstrapper _Bootstrapper = new();

    [STAThread]
    public static void Main(string[] args)
    {
        new App().Run();
    }

    protected override async void OnStartup(StartupEventArgs e)
    {
        base.OnStartup(e);
        var configuration = _Bootstrapper.AddConfiguration(e.Args);
        if (configuration.DebugVersion)
        {
            // a window program has no console: with --debug the trace goes to RenreNo.debug.log
            Trace.Listeners.Add(new TextWriterTraceListener(Path.Combine(AppContext.BaseDirectory, "RenreNo.debug.log")));
            Trace.AutoFlush = true;
            configuration.PrintParameter();
        }

        _Bootstrapper.AddBasicServices();
        // A reset rewrites both the app and the dialog settings to defaults; otherwise only the
        // app settings are initialized and the dialog settings are left as stored.
        if (configuration.ResetSettingsOnStartup)
        {
            await _Bootstrapper.SetAppSettingsToDefault();
            await _Bootstrapper.SetDialogSettingsToDefault();
        }
        else
        {
            await _Bootstrapper.InitAppSettings();
        }

        var culture = await _Bootstrapper.GetStoredCulture();
        // With no stored culture the system culture stays; otherwise it becomes the default
        // culture and UI culture for the app's threads.
        if (culture != null)
        {
            CultureInfo.DefaultThreadCurrentCulture = culture;
            CultureInfo.DefaultThreadCurrentUICulture = culture;
        }

        _Bootstrapper.AddThemes();

        var window = new MainWindow();
        if (configuration.UseFullscreen)
        {
            // Fullscreen removes the title bar and border and maximizes the window.
            window.WindowStyle = WindowStyle.None;
            window.WindowState = WindowState.Maximized;
        }

        MainWindow = window;
        // The message services receive the window after MainWindow is assigned and before
        // ConnectToHost can raise any dialog request.
        _Bootstrapper.AddMessageServices(window);
        window.Show();

        // Awaited after Show, so the window is already visible and its status line reports each
        // step of the sign-in.
        await ConnectToHost(window, configuration);
    }

    private async Task ConnectToHost(MainWindow window, DevOpsConfiguration configuration)
    {
        // This provider holds only the basic and message services; the main view gets a separate
        // provider, built later from the login's socket.
        var provider = _Bootstrapper.BuildProvider();
        var dialogService = provider.GetRequiredService<ISimonDialogService>();
        var profileLoginService = provider.GetRequiredService<IProfileLoginService>();

        var profileString = configuration.StartupProfile;
        if (string.IsNullOrWhiteSpace(profileString))
        {
            var input = await dialogService.SendUserInputRequest("Profile name, or login@host:port/0 (0 = local, 1 = online)", "Sign in");
            // Only the first case of the dialog result counts as an entered profile string; any
            // other case stops with a hint about the profile switch.
            if (!input.TryPickT0(out profileString, out _)) 
            {
                window.SetStatus("No profile given; start again with --profile <name>.");
                return;
            }
        }

        window.SetStatus($"Signing in with profile {profileString} ...");
        var result = await LoginProfile(provider, profileLoginService, profileString);
        var login = result.HostLoginResult;
        // A missing profile or a failed host login both stop here, and the host login's
        // UnsuccessfulReason is shown in either case.
        if (result.Profile == null || !login.WasSuccessful)
        {
            window.SetStatus($"Sign-in failed ({login.UnsuccessfulReason}).");
            return;
        }

        var profile = result.Profile;
        // The version check looks up updates under the profile's host identifier; the
        // skip-version-check switch leaves it out entirely.
        if (!configuration.SkipVersionCheck)
            await CheckForNewVersion(provider, dialogService, profile.HostIdentifier);

        var services = _Bootstrapper.CreateMainViewServiceCollection(login.ResultingSocket, profile, profile.HostIdentifier);
        // Registered as a singleton in the main-view services: a full instance type plus the
        // profile's quick-save choice.
        services.AddSingleton(new InstanceSettings { DevOpsType = DevOpsType.Full, UseQuickSave = profile.UseQuickSave });
        var mainViewProvider = _Bootstrapper.BuildMainViewServiceProvider(services);

        // the editors start on the host's configuration: fetched once here, after the sign-in
        window.SetStatus("Loading the host's configuration ...");
        var websocketSender = mainViewProvider.GetRequiredService<IDevOpsWebsocketSender>();
        // The blocking send-and-wait runs on a thread-pool thread so the UI thread stays free; the
        // received data item is discarded. False means no answer within the timeout, which the
        // status text reports in seconds.
        if (!await Task.Run(() => websocketSender.SendInitRequestToUpdateConfigAndWaitForAnswer(CancellationToken.None, out _, AppSettings.TimeoutFetchingInitialData)))
        {
            window.SetStatus($"Loading the host's configuration failed (no answer within {AppSettings.TimeoutFetchingInitialData} s).");
            return;
        }

        var mainViewModel = mainViewProvider.GetRequiredService<MainViewModel>();
        // closing the host connection (e.g. signing off after the host data was deleted) ends the program
        _Bootstrapper.AddMessageHandler<CloseControlRequestMessage>(window, (_, message) =>
        {
            // Only a close request for this profile's host identifier ends the program; requests
            // for other controls are ignored.
            if (message.ControlIdentifier == profile.HostIdentifier) Shutdown();
        });
        window.ShowMainView(mainViewModel);
        // After the main view is shown, it starts on the current-changes view with no navigation
        // parameter.
        await mainViewModel.SwitchTo(typeof(CurrentChangesViewModel), null);
    }

    /// <summary>
    /// A login@host string names a profile that need not be stored; anything else is the name of
    /// a stored profile.
    /// </summary>
    private static async Task<ProfileLoginResults> LoginProfile(IServiceProvider provider, IProfileLoginService profileLoginService, string profileString)
    {
        var profileStringService = provider.GetRequiredService<IProfileStringService>();
        // IsExtendedMatch gates the parse: a string it rejects is taken as the name of a stored
        // profile.
        var match = profileStringService.IsExtendedMatch(profileString) ? profileStringService.GetExtendedMatch(profileString) : null;
        if (match == null)
            return await profileLoginService.LoginProfileByProfileName(profileString);

        // The profile is built from the parsed login name, host identifier and port, and it counts
        // as online only when the parsed type is Online. The entered string itself and the group
        // "No group" are passed as well.
        var profile = clsUserProfile.CreateUser(match.LoginName, match.HostIdentifier, match.ProfileType == UserProfileType.Online, profileString, "No group", true, match.Port, false);
        return await profileLoginService.LoginProfile(profile);
    }

    private static async Task CheckForNewVersion(IServiceProvider provider, ISimonDialogService dialogService, string networkName)
    {
        var versionService = provider.GetRequiredService<IVersionNumberService>();
        var update = await versionService.CheckDevOpsUpdateAvailable(networkName);
        // A null answer or a version not greater than the running one shows nothing.
        if (update != null && update.UpdatedVersion > update.CurrentVersion)
            await dialogService.SendNotification("New version", $"Version {update.UpdatedVersion} is available (running {update.CurrentVersion}).");
    }
}
