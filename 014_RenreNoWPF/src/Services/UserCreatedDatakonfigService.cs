/*
 * Keeps a registry of user-created data configurations, persisted as a JSON list of names in the
 * value of one storage data configuration named by _StorageDKName. Initialise creates that storage
 * entry through the save service if the cache lacks it, then rebuilds the observable collection
 * and the name lookup from the stored names, resolving each through the cache. Additions arrive by
 * AddNewDataKonfig or by messenger message; both wait for initialisation and ignore names already
 * known. Additions reach storage only when UpdateStorageDatakonfig serialises the current names
 * and pushes them.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;
using System.Collections.ObjectModel;
using System.Threading;
using System.Threading.Tasks;
using System.Diagnostics;
using System.Collections.Concurrent;
using RenreNo.WPF.Interfaces.Services;

namespace RenreNo.WPF.Services;

public class UserCreatedDatakonfigService : ObservableRecipient, IUserCreatedDatakonfigService, IRecipient<AddNewUserCreatedDataKonfigMessage>
{
    /// <summary>
    /// Kept in step with _UserCreatedDataKonfigNames: every add and clear touches both, so the
    /// collection never holds two entries with one sName.
    /// </summary>
    public ObservableCollection<clsDataKonfig> UserCreatedDataKonfigs { get; } = [];

    /// <summary>
    /// Also the cache key looked up, so an existing storage entry is found by this name.
    /// </summary>
    public const string _StorageDKName = "xUserCreatedDataKonfigs";

    private readonly clsCacheBase _Cache;
    private readonly DevOpsSaveDataService _SaveDataService;
    private readonly IDataKonfigPushService _PushService;

    /// <summary>
    /// Null until Initialise has run; ReadStoredDatakonfigValue and UpdateStorageDatakonfig do
    /// nothing while it is null.
    /// </summary>
    private clsDataKonfig? _StorageDatakonfig = null;
    private readonly Dictionary<string, clsDataKonfig> _UserCreatedDataKonfigNames = [];
    /// <summary>
    /// A count of one lets only one load run at a time.
    /// </summary>
    private readonly SemaphoreSlim _InitialisationSemaphore = new(1, 1);

    private bool _IsInitialised = false;
    public UserCreatedDatakonfigService(clsCacheBase cache, DevOpsSaveDataService saveDataService, IDataKonfigPushService pushService, IMessenger messenger) : base(messenger)
    {
        // Setting IsActive makes the recipient register with the messenger, so Receive gets
        // messages from construction on.
        IsActive = true;
        _Cache = cache;
        _SaveDataService = saveDataService;
        _PushService = pushService;
    }

    public async Task Initialise(bool forceInitialise = false)
    {
        // The check runs before taking the semaphore, so two first callers can both pass it; the
        // second then waits for the first and finds the load done in the check below.
        if (_IsInitialised && !forceInitialise)
            return;

        // The return at the second check still passes through finally, which releases the
        // semaphore taken just above.
        try
        {
            await _InitialisationSemaphore.WaitAsync();

            if (_IsInitialised && !forceInitialise)
                return;

            // Both stores are cleared so a forced reload starts fresh rather than adding to old
            // entries.
            UserCreatedDataKonfigs.Clear();
            _UserCreatedDataKonfigNames.Clear();

            var storageDatakonfig = await CreateStorageDatakonfigIfNecessary();
            _StorageDatakonfig = storageDatakonfig;

            var storedDataKonfigs = ReadStoredDatakonfigValue();

            foreach (var storedDatakonfig in storedDataKonfigs)
            {
                UserCreatedDataKonfigs.Add(storedDatakonfig);
                // Dictionary.Add throws if the stored list names the same item twice; the load
                // then ends with _IsInitialised still false and the exception passed to the
                // caller.
                _UserCreatedDataKonfigNames.Add(storedDatakonfig.sName, storedDatakonfig);
            }

            // Set only after a complete load, so a failed load is retried by the next call.
            _IsInitialised = true;
        }
        finally
        {
            _InitialisationSemaphore.Release();
        }
    }

    /// <summary>
    /// An async void handler cannot pass exceptions to the sender, so they are logged here instead.
    /// </summary>
    public async void Receive(AddNewUserCreatedDataKonfigMessage message)
    {
        try
        {
            await Initialise();

            var dk = message.DataKonfig;
            if (_UserCreatedDataKonfigNames.ContainsKey(dk.sName))
                return;

            UserCreatedDataKonfigs.Add(dk);
            _UserCreatedDataKonfigNames.Add(dk.sName, dk);

            Trace.TraceInformation("User created datakonfig-storage has been updated");
        }
        catch (Exception e)
        {
            Trace.TraceError(e.ToString());
        }
    }

    public bool IsUserCreatedDatakonfig(clsDataKonfig dk) => IsUserCreatedDatakonfig(dk.sName);

    /// <summary>
    /// Answers false for every name until a load has completed.
    /// </summary>
    public bool IsUserCreatedDatakonfig(string sName)
    {
        if (!_IsInitialised)
            return false;

        return _UserCreatedDataKonfigNames.ContainsKey(sName);
    }

    public async Task AddNewDataKonfig(clsDataKonfig dk)
    {
        await Initialise();

        if (_UserCreatedDataKonfigNames.ContainsKey(dk.sName))
            return;

        UserCreatedDataKonfigs.Add(dk);
        _UserCreatedDataKonfigNames.Add(dk.sName, dk);
    }

    public async Task UpdateStorageDatakonfig()
    {
        await Initialise();

        var storageDataKonfig = _StorageDatakonfig;
        if (storageDataKonfig is null)
            return;

        // Produces a JSON array of the known names, e.g. ["A","B"].
        var currentDataKonfigsValue = CreateStoredDatakonfigValue();

        _PushService.PushDataKonfigValue(storageDataKonfig, currentDataKonfigsValue);
    }

    private string CreateStoredDatakonfigValue()
    {
        try
        {
            var dkNames = _UserCreatedDataKonfigNames.Keys.ToList();
            var dksValue = JsonConvert.SerializeObject(dkNames);

            return dksValue;
        }
        catch(Exception e)
        {
            Trace.TraceError(e.ToString());
            // An empty string pushed as the value reads back later as no names.
            return "";
        }
    }

    /// <summary>
    /// Turns the stored JSON back into configurations; unreadable JSON logs and yields no names,
    /// and names missing from the cache are skipped, so a value ["A","B"] with only A cached
    /// returns just A.
    /// </summary>
    private List<clsDataKonfig> ReadStoredDatakonfigValue()
    {
        var currentDK = _StorageDatakonfig;
        if (currentDK is null)
            return [];

        var value = currentDK.get_lastvaluetext();
        if (string.IsNullOrWhiteSpace(value))
            return [];

        List<string> dkNames = [];
        try
        {
            var stringValue = JsonConvert.DeserializeObject<List<string>>(value);
            if (stringValue is not null)
                dkNames.AddRange(stringValue);
        }
        catch(Exception e)
        {
            Trace.TraceError(e.ToString());
        }

        List<clsDataKonfig> dks = [];
        foreach(var name in dkNames)
        {
            if (!_Cache.NewDKCacheDictionary.TryGetValue(name, out var dk))
                continue;

            dks.Add(dk);
        }

        return dks;
    }

    private async Task<clsDataKonfig> CreateStorageDatakonfigIfNecessary()
    {
        // A cached storage entry is reused without any save.
        if(_Cache.NewDKCacheDictionary.TryGetValue(_StorageDKName, out var existingStorageDK))
            return existingStorageDK;

        using CancellationTokenSource cancellationTokenSource = new();
        // The source is never cancelled here, so the save ends on completion or on its own
        // timeout.
        var token = cancellationTokenSource.Token;

        var progress = new Progress<string>((string x) => Trace.TraceInformation(x));
        var waitingIntervalSaveRequests = AppSettings.TimeoutTransferringData;
        var storageDK = CreateStorageDK();
        var dksToCreate = new List<clsDataKonfig> { storageDK };

        var saveOptions = new SaveHostDataArguments(token, waitingIntervalSaveRequests, progress);
        
        // The save runs on a pool thread; the method resumes when it finishes.
        await Task.Run(async () => await _SaveDataService.SaveSpecificListOfDataKonfigs(dksToCreate, saveOptions));

        // Returns the locally built object, not a copy read back from the cache.
        return storageDK;
    }

    private static clsDataKonfig CreateStorageDK()
    {
        const clsDataKonfig.DataKonfigTyp typ = clsDataKonfig.DataKonfigTyp._String;
        var value = JsonConvert.SerializeObject(new List<string>());

        var dk = new clsDataKonfig()
        {
            sName = _StorageDKName,
            bez = "Storage datakonfig for user created devops datakonfigs",
            valuetyp = typ,
        };

        // The new entry starts with the serialised empty list, so the first read finds no names.
        dk.set_lastvaluetext(false, 1, value);

        return dk;
    }
}

public record AddNewUserCreatedDataKonfigMessage(clsDataKonfig DataKonfig);
