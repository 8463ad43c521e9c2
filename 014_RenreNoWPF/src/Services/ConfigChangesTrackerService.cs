/*
 * Compares the configuration last stored as a JSON string against the in-memory DevOpsCache,
 * section by section, and gathers the differences into one ConfigurationChange. Callers store the
 * text with UpdateConfigurationData first, then run FindChangesInConfiguration or its async form.
 * Each section is read from the JSON object under a fixed key and run through an optional
 * callback. It is then checked for duplicate identifiers, optionally filtered by identifier, and
 * handed to a dictionary comparison. A section that fails the duplicate check becomes a
 * ConfigurationIssue, which is logged and skipped rather than stopping the rest.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OneOf;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;

namespace RenreNo.WPF.Services;

public partial class ConfigChangesTrackerService(DevOpsCache cache, ILogger logger) : IConfigChangesTrackerService
{
    /// <summary>
    /// Holds the raw JSON text; it starts empty, so a comparison before any update returns no
    /// changes.
    /// </summary>
    public string CurrentConfigurationData { get; private set; } = string.Empty;
    
    private readonly DevOpsCache _Cache = cache;
    private readonly ILogger _Logger = logger;

    public void UpdateConfigurationData(string data)
    {
        // Null is ignored and keeps the previous text; empty or whitespace text is stored and
        // later yields an empty result.
        if (data == null)
            return;

        CurrentConfigurationData = data;
    }

    public async Task<ConfigurationChange> FindChangesInConfigurationAsync()
    {
        // Runs the comparison on the thread pool; ConfigureAwait(true) resumes on the captured
        // context, such as the UI thread.
        var result = await Task<ConfigurationChange>.Run(FindChangesInConfiguration).ConfigureAwait(true);
        return result;
    }
        
    public ConfigurationChange FindChangesInConfiguration()
    {
        var completeResult = new ConfigurationChange();
        // The property is read once, so a concurrent update cannot swap the text partway through
        // the sections.
        var currentConfigurationData = CurrentConfigurationData;
            
        if (string.IsNullOrWhiteSpace(currentConfigurationData))
            return completeResult;

        var targetObject = JsonConvert.DeserializeObject(currentConfigurationData);

        // A JSON array, primitive or null literal is not a JObject, so it produces an empty
        // result.
        if (targetObject is not JObject data)
            return completeResult;

        // Only XnSystem entries accepted by XnSystemFilter are compared under the "ini" key, while
        // the "datenpunkte" section is compared against the cache's ConcurrentDictionary instead
        // of a collection.
        CheckAndApplyChanges(GetConfigDataChanges(_Cache.CachedXNSystem, data, "ini", identifierFilter: XnSystemFilter.Filter), ref completeResult);
        CheckAndApplyChanges(GetConfigDataChanges(_Cache.NewDKCacheDictionary, data, "datenpunkte",
            ConsumeDatenpunktCacheDataBytes), ref completeResult);
            
        // Every remaining section takes the generic collection path, and each call appends to the
        // same completeResult, so an issue in one section leaves the others unaffected.
        CheckAndApplyObjectHandling(_Cache.CachedXNSystemHistory, "systemhistory", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedSchemaXAML, "schemaxaml", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedImages, "bilder", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedRegeln, "regeln", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedMeldungen, "meldungen", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedFormeln, "formeln", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedUser, "benutzer", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedExports, "exports", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedMacros, "macros", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedMacroVorlagen, "macrovorlagen", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedMailClients, "email", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedFilterIN, "eingangsfilter", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedBasicUDP, "basicudp", data, ref completeResult);

        CheckAndApplyObjectHandling(_Cache.ConfigCGIRead_Collect_Data, "configcgidata", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigCGIRead_Collect_Net, "configcginet", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigUDPCMIRead_Collect, "configudpread", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigUDPCMIWrite_Collect, "configudpwrite", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigKNXNet_Collect, "configknxnet", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigKNXDataR_Collect, "configknxr", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigKNXDataW_Collect, "configknxw", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigBACnetTransport_Collect, "configbacnett", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigBACnetProperty_Collect, "configbacnetp", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigBACnetServerProperty_Collect, "configbacnetsp", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigNModBusMaster_Collect, "configmodbusm", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigNModBusSlave_Collect, "configmodbuss", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigMQTT_Collect, "configmqtt", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigApiClass_Collect, "configapiclasses", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigApiMethod_Collect, "configapimethods", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigBeckhoff_Collect, "configbeckhoff", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigSNMPManager_Collect, "configsnmp", data, ref completeResult);
            
        CheckAndApplyObjectHandling(_Cache.CachedHostWebsocketConnectors, "websocketconnectors", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.ConfigOPCClient_Collect, "opcclients", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedNeuralNetConfig, "neuralnets", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedS7Config, "s7", data, ref completeResult);
        CheckAndApplyObjectHandling(_Cache.CachedApiKeys, "apikeys", data, ref completeResult);

        return completeResult;
    }

    public static OneOf<NoChange, ChangedData<T>, ConfigurationIssue> GetConfigDataChanges<T>(
        ObservableCollection<T> newCollection, JObject dataitem, string identifier,
        Action<ObservableCollection<T>>? deserialisationCallBack = null,
        Func<string, bool>? identifierFilter = null) where T: IDevOpsChangeable<T>
    {
        // A missing or unreadable section becomes an empty collection, so the comparison still
        // runs.
        var newDataItems = modWebsocket.TryReadDataDecompressAndDeserialize<ObservableCollection<T>>(dataitem, identifier) ?? [];
        deserialisationCallBack?.Invoke(newDataItems);

        // The cached collection goes in the first position and the received items in the second,
        // the same order the dictionary overload uses.
        return GetConfigDataChanges(newCollection, newDataItems, identifierFilter);
    }

    public static OneOf<NoChange, ChangedData<clsDataKonfig>, ConfigurationIssue> GetConfigDataChanges(
        ConcurrentDictionary<string, clsDataKonfig> newDictionary, JObject dataitem, string identifier, Action<ObservableCollection<clsDataKonfig>> deserialisationCallBack, 
        Func<string, bool>? identifierFilter = null)
    {
        // Whether a filter was supplied is recorded before the accept-all default replaces null,
        // because only a real filter forces a filtered copy of the cache.
        var isFiltered = identifierFilter != null;
        identifierFilter ??= _ => true;
        
        var newDataItems = modWebsocket.TryReadDataDecompressAndDeserialize<ObservableCollection<clsDataKonfig>>(dataitem, identifier) ?? [];
        // The callback sees every received entry, including those the filter later drops.
        deserialisationCallBack(newDataItems);
            
        // Duplicate sName values among the accepted entries skip the comparison, since
        // ToDictionary would throw on them.
        if (HasDuplicateIdentifiers(newDataItems.Where(dk => identifierFilter(dk.sName)).Select(dk => dk.sName)))
            return new ConfigurationIssue(
                $"Received collection for section {identifier} has duplicate identifiers, skipping comparison");
        var newDataKonfigDictionary = newDataItems.Where(dk => identifierFilter(dk.sName)).ToDictionary(x => x.sName, x => x);
        // Without a filter the live ConcurrentDictionary is compared directly; with one, a new
        // dictionary keyed by sName holds only the accepted cached entries.
        IDictionary<string, clsDataKonfig> tmpDict = isFiltered 
            ? newDictionary.Values.Where(dk => identifierFilter(dk.sName)).ToDictionary(x => x.sName)
            : newDictionary;
         
        return GetConfigDataChanges(tmpDict, newDataKonfigDictionary);
    }

    public static OneOf<NoChange, ChangedData<T>, ConfigurationIssue> GetConfigDataChanges<T>(IEnumerable<T> newCollection, IEnumerable<T> oldCollection, Func<string, bool>? identifierFilter = null)
        where T : IDevOpsChangeable<T>
    {
        identifierFilter ??= _ => true;
        
        // Duplicate checks run on all identifiers before filtering, so a duplicate the filter
        // would exclude still rejects the section. Each collection is enumerated several times, so
        // it must be re-enumerable.
        var keysOfOldCollection = oldCollection.Select(x => x.GetIdentifier());
        if (HasDuplicateIdentifiers(keysOfOldCollection))
            return new ConfigurationIssue(
                $"Old collection for type {typeof(T).FullName} has duplicate identifiers, skipping comparison");

        var keysOfNewCollection = newCollection.Select(x => x.GetIdentifier());
        if (HasDuplicateIdentifiers(keysOfNewCollection))
            return new ConfigurationIssue(
                $"New collection for type {typeof(T).FullName} has duplicate identifiers, skipping comparison");

        // Filtering happens only after both duplicate checks pass, which keeps ToDictionary from
        // throwing.
        var oldCollectionDictionary = oldCollection.Where(x => identifierFilter(x.GetIdentifier())).ToDictionary(x => x.GetIdentifier(), x => x);
        var newCollectionDictionary = newCollection.Where(x => identifierFilter(x.GetIdentifier())).ToDictionary(x => x.GetIdentifier(), x => x);

        return GetConfigDataChanges(newCollectionDictionary, oldCollectionDictionary);
    }

    /// <summary>
    /// Groups by exact, case-sensitive string, so "a" and "A" differ; for ["a","b","a"] the "a"
    /// group has two members and the result is true. An empty sequence gives false.
    /// </summary>
    private static bool HasDuplicateIdentifiers(IEnumerable<string> keys)
    {
        return keys.GroupBy(x => x)
            .Any(x => x.Count() > 1);
    }
}
