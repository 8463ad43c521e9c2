/*
 * Pushes configuration held in a clsCacheBase back to a connected host as websocket save requests,
 * and maps data kinds (SavableContent values and model types) onto DevOpsSaveType values.
 * SaveSelection walks a fixed order of save types, calls the matching Save method for each
 * selected one, stops at the first failure, and can go on to the IO group through SaveIOSelection.
 * Most Save methods read one cached collection, turn it into a request string with
 * modWebsocket.SerialiseAndCompress and hand it to SendSaveRequest. SendSaveRequest finds a
 * sender, checks the host version read from the cache, and then awaits the host's answer. The
 * static mapping and filter helpers share the SupportedSaveTypes list as their whitelist.
 */
namespace SiMon_Common.Services;

using System.Collections.ObjectModel;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using Simon_MobileAppWebsocketVBHandler;

/// <summary>
/// Virtual hooks AfterSaveSelection and SaveDataKonfigs do nothing here, so a subclass can add its
/// own data-konfig saving or follow-up work without changing the save order.
/// </summary>
public class SaveHostDataService : ISaveHostDataService
{
    /// <summary>
    /// Every save method reads its data from this cache, and the version check reads the host
    /// version data konfig from it, so its contents at call time decide what is sent.
    /// </summary>
    protected readonly clsCacheBase _Cache;
    protected readonly ILogger _Logger;
    /// <summary>
    /// Set only by the first constructor; stays null when the provider constructor is used, and
    /// GetWebsocketSender then falls back to _WebsocketProvider.
    /// </summary>
    protected readonly IWebsocketSender? _WebsocketSender;
    /// <summary>
    /// Set only by the second constructor; asked for a sender on every save through
    /// GetWebsocketSender rather than once at construction.
    /// </summary>
    protected readonly IWebsocketProvider? _WebsocketProvider;
    /// <summary>
    /// Read once from the cache when the service is built; the per-request version check reads the
    /// host version from the cache's data konfig instead.
    /// </summary>
    protected readonly Version? _HostAssemblyVersion;

    protected static readonly List<clsCacheBase.WebsocketMessageType> WebsocketRequests_5_0_0_3 = [
        clsCacheBase.WebsocketMessageType.configsave_bacnetproperty,
        clsCacheBase.WebsocketMessageType.configsave_bacnetserverproperty,
        clsCacheBase.WebsocketMessageType.configsave_bacnettransport,
        clsCacheBase.WebsocketMessageType.configsave_beckhoff,
        clsCacheBase.WebsocketMessageType.configsave_knxnet,
        clsCacheBase.WebsocketMessageType.configsave_knxread,
        clsCacheBase.WebsocketMessageType.configsave_knxwrite,
        clsCacheBase.WebsocketMessageType.configsave_modbusmaster,
        clsCacheBase.WebsocketMessageType.configsave_modbusslave,
        clsCacheBase.WebsocketMessageType.configsave_neuralNet,
        clsCacheBase.WebsocketMessageType.configsave_opcclient,
        clsCacheBase.WebsocketMessageType.configsave_snmp,
        clsCacheBase.WebsocketMessageType.configsave_xnsystemHistorycomp,
        clsCacheBase.WebsocketMessageType.configsave_s7
    ];

    #region static

    /// <summary>
    /// Whitelist used by FilterSupportedSaveTypeDictionary and TransformTypeToDevOpsTypeDictionary;
    /// DevOpsSaveType.Unknown is not in it, so anything that maps to Unknown is dropped by both.
    /// Membership is tested with Contains, so an entry listed twice behaves like one listed once.
    /// </summary>
    public static List<DevOpsSaveType> SupportedSaveTypes { get; } =

        [
            DevOpsSaveType.CommonMacroCode,
            DevOpsSaveType.Formulas,
            DevOpsSaveType.Images,
            DevOpsSaveType.Macros,
            DevOpsSaveType.MacroTemplates,
            DevOpsSaveType.FilterIN,
            DevOpsSaveType.XAML,
            DevOpsSaveType.Users,
            DevOpsSaveType.Datakonfigs,
            DevOpsSaveType.HostWebSocketConnector,
            DevOpsSaveType.XNSystem,
            DevOpsSaveType.XNSystemHistory,
            DevOpsSaveType.REST_API_Classes,
            DevOpsSaveType.REST_API_Methods,
            DevOpsSaveType.BACNetProperty,
            DevOpsSaveType.BACNetTransport,
            DevOpsSaveType.BACNetServerProperty,
            DevOpsSaveType.BeckhoffNet,
            DevOpsSaveType.CMICGIData,
            DevOpsSaveType.CMICGINet,
            DevOpsSaveType.CMIUDP,
            DevOpsSaveType.KNXNet,
            DevOpsSaveType.KNXData,
            DevOpsSaveType.ModbusMaster,
            DevOpsSaveType.ModbusSlave,
            DevOpsSaveType.NeuralNet,
            DevOpsSaveType.OPCClients,
            DevOpsSaveType.SNMP,
            DevOpsSaveType.Exports,
            DevOpsSaveType.Mail,
            DevOpsSaveType.Notification,
            DevOpsSaveType.S7,
            DevOpsSaveType.Notification,
            DevOpsSaveType.BasicUDP,
            DevOpsSaveType.ApiKey
        ];

    #endregion static

    #region Constructors

    /// <summary>
    /// Uses a fixed sender; GetWebsocketSender returns it directly for every request. The host
    /// assembly version is read from the cache here, so the cache must be usable at construction
    /// time.
    /// </summary>
    public SaveHostDataService(
        clsCacheBase cache,
        IWebsocketSender websocketSender,
        ILogger logger
    )
    {
        _Cache = cache;
        _WebsocketSender = websocketSender;
        _Logger = logger;
        _HostAssemblyVersion = cache.GetHostAssemblyVersion();
    }

    /// <summary>
    /// Uses a provider instead of a fixed sender, so the sender is looked up through GetSender each
    /// time a request is sent and may differ between requests.
    /// </summary>
    public SaveHostDataService(
        clsCacheBase cache,
        IWebsocketProvider websocketProvider,
        ILogger logger
    )
    {
        _Cache = cache;
        _WebsocketProvider = websocketProvider;
        _Logger = logger;
        _HostAssemblyVersion = cache.GetHostAssemblyVersion();
    }

    #endregion Constructors

    #region Methods

    /// <summary>
    /// Returns the shared static list itself, not a copy, so adding or removing entries through the
    /// result changes what the filter and transform helpers accept for every instance.
    /// </summary>
    public List<DevOpsSaveType> GetSupportedSaveTypes() => SupportedSaveTypes;

    /// <summary>
    /// Instance entry point for the interface; delegates to the static mapping so both give the
    /// same result.
    /// </summary>
    public List<DevOpsSaveType> GetSaveTypesForSavableContent(SavableContent content) =>
        GetSaveTypesForSavableContentEnum(content);

    /// <summary>
    /// Instance wrapper around FilterSupportedSaveTypeDictionary; unsupported keys are dropped and
    /// counts are kept.
    /// </summary>
    public Dictionary<DevOpsSaveType, int> FilterSupportedSaveTypes(Dictionary<DevOpsSaveType, int> inputDictionary) =>
        FilterSupportedSaveTypeDictionary(inputDictionary);

    /// <summary>
    /// Instance wrapper around the static type match; returns DevOpsSaveType.Unknown for any type
    /// without an exact match.
    /// </summary>
    public DevOpsSaveType MatchDevOpsTypesToSaveEnum(Type type) => MatchDevOpsTypesToSaveTypeEnum(type);

    /// <summary>
    /// Instance wrapper that turns changed model types into save types with their counts, dropping
    /// types that map to nothing supported.
    /// </summary>
    public Dictionary<DevOpsSaveType, int> TransformTypeToDevOpsType(Dictionary<Type, int> inputDictionary) =>
        TransformTypeToDevOpsTypeDictionary(inputDictionary);

    #endregion Methods

    #region protected

    /// <summary>
    /// The fixed sender wins when both could exist; with a provider, whatever GetSender returns is
    /// used, and null here makes SendSaveRequest report "No websocket sender configured" and fail
    /// the save.
    /// </summary>
    protected IWebsocketSender? GetWebsocketSender()
    {
        if (_WebsocketSender != null)
            return _WebsocketSender;
        if (_WebsocketProvider != null)
            return _WebsocketProvider.GetSender();
        return null;
    }

    /// <summary>
    /// Each case returns a new list, so callers may change it freely. Two content kinds expand to
    /// two save types: MacroEditorConfiguration gives [Datakonfigs, Macros] and IO_KNX gives
    /// [KNXNet, KNXData]. Any content value not listed, for example a newly added one, gives an
    /// empty list rather than an error.
    /// </summary>
    public static List<DevOpsSaveType> GetSaveTypesForSavableContentEnum(SavableContent content) =>

        content switch
        {
            SavableContent.DK => [DevOpsSaveType.Datakonfigs],
            SavableContent.CommonMacroCode => [DevOpsSaveType.CommonMacroCode],
            SavableContent.MacroEditorConfiguration => [DevOpsSaveType.Datakonfigs, DevOpsSaveType.Macros],
            SavableContent.MacroTemplate => [DevOpsSaveType.MacroTemplates],
            SavableContent.Macro => [DevOpsSaveType.Macros],
            SavableContent.Image => [DevOpsSaveType.Images],
            SavableContent.User => [DevOpsSaveType.Users],
            SavableContent.XamlSchema => [DevOpsSaveType.XAML],
            SavableContent.Formula => [DevOpsSaveType.Formulas],
            SavableContent.IO_HostWebsocketConnector => [DevOpsSaveType.HostWebSocketConnector],
            SavableContent.Beckhoff => [DevOpsSaveType.BeckhoffNet],
            SavableContent.XNSystemConfig => [DevOpsSaveType.XNSystem],
            SavableContent.XNSystemHistory => [DevOpsSaveType.XNSystemHistory],
            SavableContent.ApiKeys => [DevOpsSaveType.ApiKey],
            SavableContent.IO_APIClasses => [DevOpsSaveType.REST_API_Classes],
            SavableContent.IO_APIMethods => [DevOpsSaveType.REST_API_Methods],
            SavableContent.IO_KNX => [DevOpsSaveType.KNXNet, DevOpsSaveType.KNXData],
            SavableContent.IO_ModBusMaster => [DevOpsSaveType.ModbusMaster],
            SavableContent.IO_ModBusSlave => [DevOpsSaveType.ModbusSlave],
            SavableContent.IO_BacNetProp => [DevOpsSaveType.BACNetProperty],
            SavableContent.IO_BacNetTransport => [DevOpsSaveType.BACNetTransport],
            SavableContent.IO_BacNetServerProp => [DevOpsSaveType.BACNetServerProperty],
            SavableContent.CMICGIDATA => [DevOpsSaveType.CMICGIData],
            SavableContent.CMICGINET => [DevOpsSaveType.CMICGINet],
            SavableContent.OPCClients => [DevOpsSaveType.OPCClients],
            SavableContent.SNMP => [DevOpsSaveType.SNMP],
            SavableContent.CMIUDP => [DevOpsSaveType.CMIUDP],
            SavableContent.export => [DevOpsSaveType.Exports],
            SavableContent.mail => [DevOpsSaveType.Mail],
            SavableContent.Notification => [DevOpsSaveType.Notification],
            SavableContent.NeuralNet => [DevOpsSaveType.NeuralNet],
            SavableContent.FilterIN => [DevOpsSaveType.FilterIN],
            SavableContent.S7 => [DevOpsSaveType.S7],
            SavableContent.BasicUDP => [DevOpsSaveType.BasicUDP],
            _ => []
        };

    /// <summary>
    /// Compares with ==, so only the exact type matches: a subclass of clsConfigS7Base, for
    /// example, gets Unknown, not S7. A null type matches no case and also gets Unknown. The KNX
    /// read and write collections both hold clsConfigKNXData and so both map to KNXData.
    /// </summary>
    public static DevOpsSaveType MatchDevOpsTypesToSaveTypeEnum(Type type) =>
        type switch
        {
            _ when type == typeof(clsFormel) => DevOpsSaveType.Formulas,
            _ when type == typeof(clsBilder) => DevOpsSaveType.Images,
            _ when type == typeof(clsMacro) => DevOpsSaveType.Macros,
            _ when type == typeof(clsMacroVorlage) => DevOpsSaveType.MacroTemplates,
            _ when type == typeof(clsCommonMacroCode) => DevOpsSaveType.CommonMacroCode,
            _ when type == typeof(clsSchemaXAML) => DevOpsSaveType.XAML,
            _ when type == typeof(clsUser) => DevOpsSaveType.Users,
            _ when type == typeof(clsDataKonfig) => DevOpsSaveType.Datakonfigs,
            _ when type == typeof(clsConfigApiClass) => DevOpsSaveType.REST_API_Classes,
            _ when type == typeof(clsConfigApiMethod) => DevOpsSaveType.REST_API_Methods,
            _ when type == typeof(clsConfigBeckhoffNet) => DevOpsSaveType.BeckhoffNet,
            _ when type == typeof(clsConfigCMICGIDATA) => DevOpsSaveType.CMICGIData,
            _ when type == typeof(clsConfigCMICGINET) => DevOpsSaveType.CMICGINet,
            _ when type == typeof(clsConfigUDPCMI) => DevOpsSaveType.CMIUDP,
            _ when type == typeof(clsConfigKNXNet) => DevOpsSaveType.KNXNet,
            _ when type == typeof(clsConfigKNXData) => DevOpsSaveType.KNXData,
            _ when type == typeof(clsConfigNModBusMaster) => DevOpsSaveType.ModbusMaster,
            _ when type == typeof(clsConfigNModbusSlave) => DevOpsSaveType.ModbusSlave,
            _ when type == typeof(clsConfigOPCClient) => DevOpsSaveType.OPCClients,
            _ when type == typeof(clsConfigSNMPManager) => DevOpsSaveType.SNMP,
            _ when type == typeof(clsExport) => DevOpsSaveType.Exports,
            _ when type == typeof(clsMail) => DevOpsSaveType.Mail,
            _ when type == typeof(clsMeldung) => DevOpsSaveType.Notification,
            _ when type == typeof(clsConfigNeuralNet) => DevOpsSaveType.NeuralNet,
            _ when type == typeof(clsFilterIN) => DevOpsSaveType.FilterIN,
            _ when type == typeof(clsBasicUDP) => DevOpsSaveType.BasicUDP,
            _ when type == typeof(clsXNSystem) => DevOpsSaveType.XNSystem,
            _ when type == typeof(clsXNSystemHistory) => DevOpsSaveType.XNSystemHistory,
            _ when type == typeof(clsConfigS7Base) => DevOpsSaveType.S7,
            _ when type == typeof(clsApiKey) => DevOpsSaveType.ApiKey,
            _ => DevOpsSaveType.Unknown
        };

    /// <summary>
    /// Builds a new dictionary and leaves the input untouched. Example: {Formulas: 2, Unknown: 1}
    /// gives {Formulas: 2}, with a trace line for Unknown. An empty input gives an empty output.
    /// </summary>
    public static Dictionary<DevOpsSaveType, int> FilterSupportedSaveTypeDictionary(
        Dictionary<DevOpsSaveType, int> inputDictionary
    )
    {
        List<DevOpsSaveType> supportedItems = SupportedSaveTypes;
        Dictionary<DevOpsSaveType, int> outputDictionary = [];

        foreach (KeyValuePair<DevOpsSaveType, int> item in inputDictionary)
        {
            DevOpsSaveType key = item.Key;
            int value = item.Value;

            // Unsupported keys are only traced, not logged through _Logger, and the loop goes on
            // with the next entry.
            if (!supportedItems.Contains(key))
            {
                System.Diagnostics.Trace.TraceInformation($"Type {key} is not a supported save type");
                continue;
            }

            if (outputDictionary.ContainsKey(key))
                outputDictionary[key] += value;
            else
                outputDictionary.Add(key, value);
        }
        return outputDictionary;
    }

    public static Dictionary<DevOpsSaveType, int> TransformTypeToDevOpsTypeDictionary(
        Dictionary<Type, int> inputDictionary
    )
    {
        // Same whitelist as the filter; the type is first mapped with
        // MatchDevOpsTypesToSaveTypeEnum and the resulting save type is then checked.
        List<DevOpsSaveType> supportedItems = SupportedSaveTypes;
        Dictionary<DevOpsSaveType, int> outputDictionary = [];

        foreach (KeyValuePair<Type, int> item in inputDictionary)
        {
            Type changedType = item.Key;
            int value = item.Value;
            DevOpsSaveType key = MatchDevOpsTypesToSaveTypeEnum(changedType);

            // A type with no exact match becomes Unknown, which is not in the whitelist, so it is
            // skipped here with a trace line naming both the input type and the result.
            if (!supportedItems.Contains(key))
            {
                System.Diagnostics.Trace.TraceInformation(
                    $"Transformed changed type {changedType} to {key}, which is not supported"
                );
                continue;
            }

            // Several input types can map to the same save type, and their counts are added
            // together. For example, {clsFormel: 2, clsMacro: 3} gives {Formulas: 2, Macros: 3}.
            if (outputDictionary.ContainsKey(key))
                outputDictionary[key] += value;
            else
                outputDictionary.Add(key, value);
        }
        return outputDictionary;
    }

    #region Save selections

    /// <summary>
    /// Types are saved in the fixed order of the checks below, not in the order of the list.
    /// Example: a selection [Users, Formulas] saves Formulas first, then Users; if the Formulas
    /// save fails, Users is never sent. A null selection saves nothing but still reaches the IO
    /// step and AfterSaveSelection and returns true.
    /// </summary>
    public async Task<bool> SaveSelection(
        List<DevOpsSaveType> saveSelection,
        SaveHostDataArguments args,
        bool saveIOs = false
    )
    {
        bool failed;
        // failed ends up true only when the type was selected and its save failed. The first
        // failure returns false at once, so no later type in the order is attempted and
        // AfterSaveSelection does not run. A type that is not selected leaves failed false.
        if ((failed = saveSelection?.Contains(DevOpsSaveType.Formulas) ?? false))
            failed = !await SaveFormulas(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Images) ?? false))
            failed = !await SaveImages(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Macros) ?? false))
            failed = !await SaveMacros(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.MacroTemplates) ?? false))
            failed = !await SaveMacroTemplates(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.CommonMacroCode) ?? false))
            failed = !await SaveCommonMacroCode(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Users) ?? false))
            failed = !await SaveUsers(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.XAML) ?? false))
            failed = !await SaveXAMLSchemas(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Datakonfigs) ?? false))
            failed = !await SaveDataKonfigs(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.HostWebSocketConnector) ?? false))
            failed = !await SaveHostWebsocketConnectors(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Exports) ?? false))
            failed = !await SaveExports(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Mail) ?? false))
            failed = !await SaveMails(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.Notification) ?? false))
            failed = !await SaveNotification(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.NeuralNet) ?? false))
            failed = !await SaveNeuralNet(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.FilterIN) ?? false))
            failed = !await SaveFilterIn(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.S7) ?? false))
            failed = !await SaveS7(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.BasicUDP) ?? false))
            failed = !await SaveBasicUDP(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.XNSystem) ?? false))
            failed = !await SaveXNSystem(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.XNSystemHistory) ?? false))
            failed = !await SaveXNSystemHistory(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.ApiKey) ?? false))
            failed = !await SaveApiKey(args);
        if (failed)
            return false;

        // The result of SaveIOSelection is discarded, so an IO save failure neither changes the
        // true result nor stops AfterSaveSelection. IO types such as KNXNet or OPCClients are only
        // saved when saveIOs is true, even if they are in the selection.
        if (saveIOs)
            _ = await SaveIOSelection(saveSelection!, args);

        // Runs only when no selected non-IO type failed; the base version does nothing.
        await AfterSaveSelection(args);
        return true;
    }

    /// <summary>
    /// Save selection of ios
    /// </summary>
    /// <param name="saveSelection"></param>
    /// <param name="args"></param>
    /// <returns></returns>
    protected async Task<bool> SaveIOSelection(List<DevOpsSaveType> saveSelection, SaveHostDataArguments args)
    {
        // Same pattern as SaveSelection: fixed order, first failure returns false, unselected
        // types are skipped. A null selection saves nothing and returns true.
        bool failed;
        if ((failed = saveSelection?.Contains(DevOpsSaveType.REST_API_Classes) ?? false))
            failed = !await SaveAPIClasses(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.REST_API_Methods) ?? false))
            failed = !await SaveAPIMethods(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.BACNetProperty) ?? false))
            failed = !await SaveBacNetProperty(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.BACNetTransport) ?? false))
            failed = !await SaveBacNetTransport(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.BACNetServerProperty) ?? false))
            failed = !await SaveBacNetServerProperty(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.BeckhoffNet) ?? false))
            failed = !await SaveBeckhoff(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.CMICGIData) ?? false))
            failed = !await SaveCMICGIData(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.CMICGINet) ?? false))
            failed = !await SaveCMICGINet(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.KNXNet) ?? false))
            failed = !await SaveKNXNet(args);
        if (failed)
            return false;

        // KNXData covers two requests, read and write; both are always sent before the results are
        // checked, so a failed read still lets the write go out, and either failure ends the IO
        // save with false.
        if (saveSelection?.Contains(DevOpsSaveType.KNXData) ?? false)
        {
            bool readResult = await SaveKNXread(args);
            bool writeResult = await SaveKNXwrite(args);
            if (!readResult || !writeResult)
                return false;
        }

        if ((failed = saveSelection?.Contains(DevOpsSaveType.ModbusMaster) ?? false))
            failed = !await SaveModbusMaster(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.ModbusSlave) ?? false))
            failed = !await SaveModbusSlave(args);
        if (failed)
            return false;

        if ((failed = saveSelection?.Contains(DevOpsSaveType.SNMP) ?? false))
            failed = !await SaveSNMP(args);
        if (failed)
            return false;

        // CMIUDP is handled like KNXData: the read and write requests are both sent, and the IO
        // save stops with false if either one failed.
        if (saveSelection?.Contains(DevOpsSaveType.CMIUDP) ?? false)
        {
            bool readResult = await SaveUDPCMIRead(args);
            bool writeResult = await SaveUDPCMIWrite(args);
            if (!readResult || !writeResult)
                return false;
        }

        if ((failed = saveSelection?.Contains(DevOpsSaveType.OPCClients) ?? false))
            failed = !await SaveOPCClients(args);
        if (failed)
            return false;

        return true;
    }

    #endregion

    /// <summary>
    /// Called once at the end of a fully successful SaveSelection; override to add work that must
    /// follow the saves.
    /// </summary>
    protected virtual async Task AfterSaveSelection(SaveHostDataArguments args)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// The base class sends nothing for data konfigs and reports success, so selecting Datakonfigs
    /// never fails here unless a subclass overrides this.
    /// </summary>
    protected virtual async Task<bool> SaveDataKonfigs(SaveHostDataArguments args)
    {
        await Task.CompletedTask;
        return true;
    }

    /// <summary>
    /// Template for most save methods below: take one cached collection, turn it into the request
    /// string and send it with its own message type; the identifier only appears in progress
    /// messages.
    /// </summary>
    protected async Task<bool> SaveFormulas(SaveHostDataArguments args)
    {
        ObservableCollection<clsFormel>? data = _Cache.CachedFormeln;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_formelncomp,
            requestData,
            args,
            identifier: "formulas"
        );
    }

    protected async Task<bool> SaveImages(SaveHostDataArguments args)
    {
        ObservableCollection<clsBilder>? data = _Cache.CachedImages;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_bildercomp,
            requestData,
            args,
            identifier: "images"
        );
    }

    /// <summary>
    /// Sends only the XNSystem entries whose BEZ equals "macrocode" (case-sensitive ordinal
    /// comparison), using the same message type as SaveXNSystem, which sends the whole collection.
    /// </summary>
    protected async Task<bool> SaveCommonMacroCode(SaveHostDataArguments args)
    {
        IEnumerable<clsXNSystem> dataItems =
            _Cache.CachedXNSystem.Where(x => x.BEZ.Equals("macrocode"));
        // Copies the matches into a new ObservableCollection, so the payload has the same
        // collection type as the full XNSystem save.
        ObservableCollection<clsXNSystem> data = [.. dataItems];
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_xnsystemcomp,
            requestData,
            args,
            identifier: "common macro code"
        );
    }

    protected async Task<bool> SaveMacros(SaveHostDataArguments args)
    {
        ObservableCollection<clsMacro>? data = _Cache.CachedMacros;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_macroscomp,
            requestData,
            args,
            identifier: "macros"
        );
    }

    protected async Task<bool> SaveMacroTemplates(SaveHostDataArguments args)
    {
        ObservableCollection<clsMacroVorlage>? data = _Cache.CachedMacroVorlagen;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_macrovorlagencomp,
            requestData,
            args,
            identifier: "macro templates"
        );
    }

    protected async Task<bool> SaveMails(SaveHostDataArguments args)
    {
        ObservableCollection<clsMail>? data = _Cache.CachedMailClients;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_mailcomp,
            requestData,
            args,
            identifier: "MailClients"
        );
    }

    protected async Task<bool> SaveNotification(SaveHostDataArguments args)
    {
        ObservableCollection<clsMeldung>? data = _Cache.CachedMeldungen;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_notificationcomp,
            requestData,
            args,
            identifier: "Meldungen"
        );
    }

    protected async Task<bool> SaveNeuralNet(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigNeuralNet>? data = _Cache.CachedNeuralNetConfig;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_neuralNet,
            requestData,
            args,
            identifier: "neuralNet"
        );
    }

    protected async Task<bool> SaveHostWebsocketConnectors(SaveHostDataArguments args)
    {
        ObservableCollection<clsHostWebsocketConnector>? data = _Cache.CachedHostWebsocketConnectors;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_hostwebsocketconnectorscomp,
            requestData,
            args,
            identifier: "HostWebsocketConnectors"
        );
    }

    protected async Task<bool> SaveExports(SaveHostDataArguments args)
    {
        ObservableCollection<clsExport>? data = _Cache.CachedExports;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_exportscomp,
            requestData,
            args,
            identifier: "Exports"
        );
    }

    /// <summary>
    /// Sends the whole XNSystem collection, which includes the entries SaveCommonMacroCode sends on
    /// their own.
    /// </summary>
    protected async Task<bool> SaveXNSystem(SaveHostDataArguments args)
    {
        ObservableCollection<clsXNSystem>? data = _Cache.CachedXNSystem;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_xnsystemcomp,
            requestData,
            args,
            identifier: "system"
        );
    }

    protected async Task<bool> SaveXNSystemHistory(SaveHostDataArguments args)
    {
        ObservableCollection<clsXNSystemHistory>? data = _Cache.CachedXNSystemHistory;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_xnsystemHistorycomp,
            requestData,
            args,
            identifier: "systemhistory"
        );
    }

    protected async Task<bool> SaveApiKey(SaveHostDataArguments args)
    {
        ObservableCollection<clsApiKey>? data = _Cache.CachedApiKeys;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_apikeyscomp,
            requestData,
            args,
            identifier: "apikeys"
        );
    }

    protected async Task<bool> SaveFilterIn(SaveHostDataArguments args)
    {
        ObservableCollection<clsFilterIN>? data = _Cache.CachedFilterIN;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_filterin,
            requestData,
            args,
            identifier: "filterIn"
        );
    }

    protected async Task<bool> SaveS7(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigS7Base>? data = _Cache.CachedS7Config;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_s7,
            requestData,
            args,
            identifier: "s7"
        );
    }

    protected async Task<bool> SaveBasicUDP(SaveHostDataArguments args)
    {
        ObservableCollection<clsBasicUDP>? data = _Cache.CachedBasicUDP;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_basicupdcomp,
            requestData,
            args,
            identifier: "BasicUDP"
        );
    }

    /// <summary>
    /// Both requests are always sent, even when the first fails; the result is true only if both
    /// succeeded.
    /// </summary>
    protected async Task<bool> SaveAPI(SaveHostDataArguments args)
    {
        bool SavedClasses = await SaveAPIClasses(args);
        bool SavedMethods = await SaveAPIMethods(args);
        return SavedClasses && SavedMethods;
    }

    protected async Task<bool> SaveAPIClasses(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigApiClass>? data = _Cache.ConfigApiClass_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_apiclassescomp,
            requestData,
            args,
            identifier: "APIClasses"
        );
    }

    protected async Task<bool> SaveAPIMethods(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigApiMethod>? data = _Cache.ConfigApiMethod_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_apimethodscomp,
            requestData,
            args,
            identifier: "APIMethods"
        );
    }

    protected async Task<bool> SaveBacNetProperty(SaveHostDataArguments args)
    {
        ObservableCollection<clsBACnetProperty>? data = _Cache.ConfigBACnetProperty_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_bacnetproperty,
            requestData,
            args,
            identifier: "BacNetProperty"
        );
    }

    protected async Task<bool> SaveBacNetTransport(SaveHostDataArguments args)
    {
        ObservableCollection<clsBACnetTransport>? data = _Cache.ConfigBACnetTransport_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_bacnettransport,
            requestData,
            args,
            identifier: "BacNetTransport"
        );
    }

    protected async Task<bool> SaveBacNetServerProperty(SaveHostDataArguments args)
    {
        ObservableCollection<clsBACnetServerProperty>? data = _Cache.ConfigBACnetServerProperty_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_bacnetserverproperty,
            requestData,
            args,
            identifier: "BacNetServerProperty"
        );
    }

    protected async Task<bool> SaveBeckhoff(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigBeckhoffNet>? data = _Cache.ConfigBeckhoff_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_beckhoff,
            requestData,
            args,
            identifier: "beckhoff"
        );
    }

    protected async Task<bool> SaveCMICGIData(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigCMICGIDATA>? data = _Cache.ConfigCGIRead_Collect_Data;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_cmicgidatacomp,
            requestData,
            args,
            identifier: "cmicgiData"
        );
    }

    protected async Task<bool> SaveCMICGINet(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigCMICGINET>? data = _Cache.ConfigCGIRead_Collect_Net;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_cmicginetcomp,
            requestData,
            args,
            identifier: "cmicginet"
        );
    }

    protected async Task<bool> SaveKNXNet(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigKNXNet>? data = _Cache.ConfigKNXNet_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_knxnet,
            requestData,
            args,
            identifier: "knxnet"
        );
    }

    /// <summary>
    /// Read and write KNX data live in separate cache collections of the same type and go out as
    /// separate message types; SaveIOSelection sends both for KNXData.
    /// </summary>
    protected async Task<bool> SaveKNXread(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigKNXData>? data = _Cache.ConfigKNXDataR_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_knxread,
            requestData,
            args,
            identifier: "knxread"
        );
    }

    protected async Task<bool> SaveKNXwrite(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigKNXData>? data = _Cache.ConfigKNXDataW_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_knxwrite,
            requestData,
            args,
            identifier: "knxwrite"
        );
    }

    protected async Task<bool> SaveModbusMaster(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigNModBusMaster>? data = _Cache.ConfigNModBusMaster_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_modbusmaster,
            requestData,
            args,
            identifier: "modbusmaster"
        );
    }

    protected async Task<bool> SaveModbusSlave(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigNModbusSlave>? data = _Cache.ConfigNModBusSlave_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_modbusslave,
            requestData,
            args,
            identifier: "modbusslave"
        );
    }

    protected async Task<bool> SaveOPCClients(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigOPCClient>? data = _Cache.ConfigOPCClient_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_opcclient,
            requestData,
            args,
            identifier: "opcclients"
        );
    }

    protected async Task<bool> SaveSNMP(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigSNMPManager>? data = _Cache.ConfigSNMPManager_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_snmp,
            requestData,
            args,
            identifier: "snmp"
        );
    }

    /// <summary>
    /// The CMI UDP read and write collections share one type but use separate caches and message
    /// types, as with KNX.
    /// </summary>
    protected async Task<bool> SaveUDPCMIRead(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigUDPCMI>? data = _Cache.ConfigUDPCMIRead_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_cmiudpreadcomp,
            requestData,
            args,
            identifier: "udpcmiread"
        );
    }

    protected async Task<bool> SaveUDPCMIWrite(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigUDPCMI>? data = _Cache.ConfigUDPCMIWrite_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_cmiudpwritecomp,
            requestData,
            args,
            identifier: "udpcmiwrite"
        );
    }

    protected async Task<bool> SaveXAMLSchemas(SaveHostDataArguments args)
    {
        ObservableCollection<clsSchemaXAML>? data = _Cache.CachedSchemaXAML;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_xamlscomp,
            requestData,
            args,
            identifier: "XAML schemas"
        );
    }

    /// <summary>
    /// Sends the cached users, then blanks every user's Passwort in the cache, whether or not the
    /// host accepted the save.
    /// </summary>
    protected async Task<bool> SaveUsers(SaveHostDataArguments args)
    {
        ObservableCollection<clsUser>? data = _Cache.CachedUser;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        bool saveResult = await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_usercomp,
            requestData,
            args,
            identifier: "users"
        );
        // Runs after the request string was built, so the values sent are the ones read before the
        // passwords are blanked.
        foreach (clsUser user in data)
            user.Passwort = "";
        return saveResult;
    }

    /// <summary>
    /// Returns false for a null list and true for an empty one without sending anything. Otherwise
    /// it sends the given data konfigs with valueIdentifier "v" rather than the default "value".
    /// </summary>
    public async Task<bool> SaveSpecificListOfDataKonfigs(List<clsDataKonfig> dksToSaveList, SaveHostDataArguments args)
    {
        if (dksToSaveList == null)
            return false;

        // Same list instance as the argument, not a copy, so clearing it later empties the
        // caller's list.
        List<clsDataKonfig> datakonfigsToCreate = dksToSaveList;
        if (datakonfigsToCreate.Count == 0)
            return true;

        string? requestData = modWebsocket.SerialiseAndCompress(datakonfigsToCreate);

        bool success = await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.configsave_createdkscomp,
            requestData,
            args,
            identifier: "datakonfigs",
            valueIdentifier: "v"
        );

        if (!success)
            return false;

        // Only a successful save empties the caller's list; on failure the list is left intact and
        // false is returned.
        dksToSaveList.Clear();
        return true;
    }

    /// <summary>
    /// Helper method that wraps the common pattern of:
    /// - checking sender existence,
    /// - verification of the requested message type with its corresponding version requirement, and
    /// - performing the send-and-wait operation.
    /// </summary>
    /// <param name="messageType">Identifier for the type of websocket request</param>
    /// <param name="requestData">Serialized request payload</param>
    /// <param name="args">Common arguments</param>
    /// <param name="identifier">Identifier for the request type (e.g., "formulas", "images")</param>
    /// <param name="valueIdentifier">Specific identifier for the request type (e.g., "formulas", "images") for more context</param>
    protected async Task<bool> SendSaveRequest(
        clsCacheBase.WebsocketMessageType messageType,
        string requestData,
        SaveHostDataArguments args,
        string identifier = "",
        string valueIdentifier = "value"
    )
    {
        // Progress may be null; every report below uses ?. so a missing progress sink only
        // silences messages.
        IProgress<string>? progress = args.Progress;
        IWebsocketSender? sender = GetWebsocketSender();
        // Without a sender the save fails at once, and SaveSelection then stops at this type.
        if (sender == null)
        {
            progress?.Report("No websocket sender configured");
            return false;
        }

        // SkipVersionCheck bypasses the host version test entirely; otherwise the message type
        // must pass DoesTheConnectedHostKnowTheWebsocketRequest before anything is sent.
        if (args.SkipVersionCheck || DoesTheConnectedHostKnowTheWebsocketRequest(messageType))
        {
            // Without a caller token, a token from a new CancellationTokenSource is used, which
            // nothing in this method cancels, so the wait then ends only by answer or by the
            // sender's own waiting interval handling.
            CancellationToken token = args.Token ?? new CancellationTokenSource().Token;
            int waitingInterval = args.WaitingIntervalForSaveRequests;
            progress?.Report($"Saving {identifier}");
            // Task.Run with the token means an already cancelled token makes the await throw a
            // TaskCanceledException instead of returning false.
            bool result = await Task.Run(
                () =>
                    sender.SendSaveRequestAndWaitForAnswer(
                        messageType,
                        requestData,
                        token,
                        waitingInterval,
                        progress,
                        valueIdentifier
                    ),
                token
            ); // do it in a task to not block the thread
            progress?.Report($"Saving {identifier} finished");

            return result;
        }

        // A request the host version check rejects is not sent, yet the method returns true, so
        // SaveSelection goes on as if that type had been saved.
        return true;
    }

    /// <summary>
    /// Returns false, so the request is skipped, when the version data konfig is missing or its
    /// text is empty; both cases are logged as errors. Text that System.Version cannot parse makes
    /// the Version constructor throw, which reaches the caller.
    /// </summary>
    protected bool DoesTheConnectedHostKnowTheWebsocketRequest(clsCacheBase.WebsocketMessageType messageType)
    {
        clsDataKonfig? hostAssemblyVersion = _Cache.xNetDKHostAssemblyVersion;
        if (hostAssemblyVersion == null)
        {
            _Logger.LogError(new Exception("Cannot perform host version check, because version dk has not been set"));
            return false;
        }

        string hostVersionText = hostAssemblyVersion.LastValue;
        if (string.IsNullOrWhiteSpace(hostVersionText))
        {
            _Logger.LogError(new Exception("Cannot perform version check, because version text is empty"));
            return false;
        }

        Version hostVersion = new(hostVersionText);
        if (WebsocketRequests_5_0_0_3.Contains(messageType) && hostVersion < new Version("5.0.0.2"))
            return false;

        return true;
    }

    #endregion
}
