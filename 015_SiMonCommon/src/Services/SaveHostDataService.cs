namespace SiMon_Common.Services;

using System.Collections.ObjectModel;
using SiMon.Module.Common.Contracts;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using Simon_MobileAppWebsocketVBHandler;

public class SaveHostDataService : ISaveHostDataService
{
    protected readonly clsCacheBase _Cache;
    protected readonly ILogger _Logger;
    protected readonly IWebsocketSender? _WebsocketSender;
    protected readonly IWebsocketProvider? _WebsocketProvider;
    protected readonly Version? _HostAssemblyVersion;

    protected static readonly List<clsCacheBase.WebsocketMessageType> WebsocketRequests_5_0_0_3 = [
        clsCacheBase.WebsocketMessageType.BacNetProperty,
        clsCacheBase.WebsocketMessageType.BacNetServerProperty,
        clsCacheBase.WebsocketMessageType.BacNetTransport,
        clsCacheBase.WebsocketMessageType.Beckhoff,
        clsCacheBase.WebsocketMessageType.KNXnetIP,
        clsCacheBase.WebsocketMessageType.KNXDataRead,
        clsCacheBase.WebsocketMessageType.KNXDataWrite,
        clsCacheBase.WebsocketMessageType.ModBusMaster,
        clsCacheBase.WebsocketMessageType.ModBusSlave,
        clsCacheBase.WebsocketMessageType.NeuralNet,
        clsCacheBase.WebsocketMessageType.OPCClients,
        clsCacheBase.WebsocketMessageType.SNMP,
        clsCacheBase.WebsocketMessageType.XNSystemHistory,
        clsCacheBase.WebsocketMessageType.S7
    ];

    #region static

    /// <summary>
    /// This one static list is shared by every instance and every caller, and GetSupportedSaveTypes
    /// returns that same instance. Any change to it alters the filtering everywhere. Membership
    /// checks use Contains, so a repeated entry has no effect.
    /// </summary>
    public static List<DevOpsSaveType> SupportedSaveTypes { get; } =

        [
            DevOpsSaveType.MacrosCommonPre,
            DevOpsSaveType.formeln,
            DevOpsSaveType.Bilder,
            DevOpsSaveType.Macros,
            DevOpsSaveType.MacroTemplates,
            DevOpsSaveType.ConfigFilterIn,
            DevOpsSaveType.xaml,
            DevOpsSaveType.users,
            DevOpsSaveType.datakonfigs,
            DevOpsSaveType.HostWebsocketConnectors,
            DevOpsSaveType.System,
            DevOpsSaveType.xNSystemHistory,
            DevOpsSaveType.ConfigApiClass,
            DevOpsSaveType.ConfigApiMethod,
            DevOpsSaveType.ConfigBacNetProperty,
            DevOpsSaveType.ConfigBacNetTransport,
            DevOpsSaveType.ConfigBacNetServerProperty,
            DevOpsSaveType.ConfigBeckhoff,
            DevOpsSaveType.ConfigCMICGIDATA,
            DevOpsSaveType.ConfigCMICGINET,
            DevOpsSaveType.ConfigUDPCMI,
            DevOpsSaveType.ConfigKNXNet,
            DevOpsSaveType.ConfigKNXData,
            DevOpsSaveType.ConfigNModBusMaster,
            DevOpsSaveType.ConfigNModBusSlave,
            DevOpsSaveType.ConfigNeuralNet,
            DevOpsSaveType.ConfigOPCClient,
            DevOpsSaveType.ConfigSNMPManager,
            DevOpsSaveType.Exports,
            DevOpsSaveType.Mails,
            DevOpsSaveType.Meldungen,
            DevOpsSaveType.ConfigS7,
            DevOpsSaveType.Meldungen,
            DevOpsSaveType.ConfigBasicUDP,
            DevOpsSaveType.ApiKey
        ];

    #endregion static

    #region Constructors

    /// <summary>
    /// This constructor leaves _WebsocketProvider null, so a sender is always resolved from the
    /// instance passed here.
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
    /// This constructor leaves _WebsocketSender null, so the sender is fetched from the provider
    /// each time a request is made.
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

    public List<DevOpsSaveType> GetSupportedSaveTypes() => SupportedSaveTypes;

    public List<DevOpsSaveType> GetSaveTypesForSavableContent(SavableContent content) =>
        GetSaveTypesForSavableContentEnum(content);

    public Dictionary<DevOpsSaveType, int> FilterSupportedSaveTypes(Dictionary<DevOpsSaveType, int> inputDictionary) =>
        FilterSupportedSaveTypeDictionary(inputDictionary);

    public DevOpsSaveType MatchDevOpsTypesToSaveEnum(Type type) => MatchDevOpsTypesToSaveTypeEnum(type);

    public Dictionary<DevOpsSaveType, int> TransformTypeToDevOpsType(Dictionary<Type, int> inputDictionary) =>
        TransformTypeToDevOpsTypeDictionary(inputDictionary);

    #endregion Methods

    #region protected

    /// <summary>
    /// A sender given directly takes precedence. Otherwise the provider is asked again on every
    /// call, so a sender it replaces is picked up. With neither one present, null is returned and
    /// every save reports failure.
    /// </summary>
    protected IWebsocketSender? GetWebsocketSender()
    {
        if (_WebsocketSender != null)
            return _WebsocketSender;
        if (_WebsocketProvider != null)
            return _WebsocketProvider.GetSender();
        return null;
    }

    public static List<DevOpsSaveType> GetSaveTypesForSavableContentEnum(SavableContent content) =>

        content switch
        {
            SavableContent.DataKonfigs => [DevOpsSaveType.datakonfigs],
            SavableContent.CommonMacroCode => [DevOpsSaveType.MacrosCommonPre],
            SavableContent.Macros => [DevOpsSaveType.datakonfigs, DevOpsSaveType.Macros],
            SavableContent.MacroTemplates => [DevOpsSaveType.MacroTemplates],
            SavableContent.MacroCode => [DevOpsSaveType.Macros],
            SavableContent.Images => [DevOpsSaveType.Bilder],
            SavableContent.Users => [DevOpsSaveType.users],
            SavableContent.XAMLSchemas => [DevOpsSaveType.xaml],
            SavableContent.Formulas => [DevOpsSaveType.formeln],
            SavableContent.HostWebsocketConnectors => [DevOpsSaveType.HostWebsocketConnectors],
            SavableContent.Beckhoff => [DevOpsSaveType.ConfigBeckhoff],
            SavableContent.XNSystem => [DevOpsSaveType.System],
            SavableContent.XNSystemHistory => [DevOpsSaveType.xNSystemHistory],
            SavableContent.ApiKeys => [DevOpsSaveType.ApiKey],
            SavableContent.APIClasses => [DevOpsSaveType.ConfigApiClass],
            SavableContent.APIMethods => [DevOpsSaveType.ConfigApiMethod],
            SavableContent.KNXNet => [DevOpsSaveType.ConfigKNXNet, DevOpsSaveType.ConfigKNXData],
            SavableContent.ModBusMaster => [DevOpsSaveType.ConfigNModBusMaster],
            SavableContent.ModbusSlave => [DevOpsSaveType.ConfigNModBusSlave],
            SavableContent.BacNetProperty => [DevOpsSaveType.ConfigBacNetProperty],
            SavableContent.BacNetTransport => [DevOpsSaveType.ConfigBacNetTransport],
            SavableContent.BacNetServer => [DevOpsSaveType.ConfigBacNetServerProperty],
            SavableContent.CMICGIData => [DevOpsSaveType.ConfigCMICGIDATA],
            SavableContent.CMICGINet => [DevOpsSaveType.ConfigCMICGINET],
            SavableContent.OPCClients => [DevOpsSaveType.ConfigOPCClient],
            SavableContent.SNMP => [DevOpsSaveType.ConfigSNMPManager],
            SavableContent.UDPCMI => [DevOpsSaveType.ConfigUDPCMI],
            SavableContent.Exports => [DevOpsSaveType.Exports],
            SavableContent.MailClients => [DevOpsSaveType.Mails],
            SavableContent.Notification => [DevOpsSaveType.Meldungen],
            SavableContent.NeuralNet => [DevOpsSaveType.ConfigNeuralNet],
            SavableContent.FilterIn => [DevOpsSaveType.ConfigFilterIn],
            SavableContent.S7 => [DevOpsSaveType.ConfigS7],
            SavableContent.BasicUDP => [DevOpsSaveType.ConfigBasicUDP],
            _ => []
        };

    public static DevOpsSaveType MatchDevOpsTypesToSaveTypeEnum(Type type) =>
        type switch
        {
            _ when type == typeof(clsFormel) => DevOpsSaveType.formeln,
            _ when type == typeof(clsBilder) => DevOpsSaveType.Bilder,
            _ when type == typeof(clsMacro) => DevOpsSaveType.Macros,
            _ when type == typeof(clsMacroVorlage) => DevOpsSaveType.MacroTemplates,
            _ when type == typeof(clsXNSystem) => DevOpsSaveType.MacrosCommonPre,
            _ when type == typeof(clsSchemaXAML) => DevOpsSaveType.xaml,
            _ when type == typeof(clsUser) => DevOpsSaveType.users,
            _ when type == typeof(clsDataKonfig) => DevOpsSaveType.datakonfigs,
            _ when type == typeof(clsConfigApiClass) => DevOpsSaveType.ConfigApiClass,
            _ when type == typeof(clsConfigApiMethod) => DevOpsSaveType.ConfigApiMethod,
            _ when type == typeof(clsConfigBeckhoffNet) => DevOpsSaveType.ConfigBeckhoff,
            _ when type == typeof(clsConfigCMICGIDATA) => DevOpsSaveType.ConfigCMICGIDATA,
            _ when type == typeof(clsConfigCMICGINET) => DevOpsSaveType.ConfigCMICGINET,
            _ when type == typeof(clsConfigUDPCMI) => DevOpsSaveType.ConfigUDPCMI,
            _ when type == typeof(clsConfigKNXNet) => DevOpsSaveType.ConfigKNXNet,
            _ when type == typeof(clsConfigKNXData) => DevOpsSaveType.ConfigKNXData,
            _ when type == typeof(clsConfigNModBusMaster) => DevOpsSaveType.ConfigNModBusMaster,
            _ when type == typeof(clsConfigNModbusSlave) => DevOpsSaveType.ConfigNModBusSlave,
            _ when type == typeof(clsConfigOPCClient) => DevOpsSaveType.ConfigOPCClient,
            _ when type == typeof(clsConfigSNMPManager) => DevOpsSaveType.ConfigSNMPManager,
            _ when type == typeof(clsExport) => DevOpsSaveType.Exports,
            _ when type == typeof(clsMail) => DevOpsSaveType.Mails,
            _ when type == typeof(clsMeldung) => DevOpsSaveType.Meldungen,
            _ when type == typeof(clsConfigNeuralNet) => DevOpsSaveType.ConfigNeuralNet,
            _ when type == typeof(clsFilterIN) => DevOpsSaveType.ConfigFilterIn,
            _ when type == typeof(clsBasicUDP) => DevOpsSaveType.ConfigBasicUDP,
            _ when type == typeof(clsXNSystem) => DevOpsSaveType.System,
            _ when type == typeof(clsXNSystemHistory) => DevOpsSaveType.xNSystemHistory,
            _ when type == typeof(clsConfigS7Base) => DevOpsSaveType.ConfigS7,
            _ when type == typeof(clsApiKey) => DevOpsSaveType.ApiKey,
            _ => DevOpsSaveType.Unknown
        };

    public static Dictionary<DevOpsSaveType, int> FilterSupportedSaveTypeDictionary(
        Dictionary<DevOpsSaveType, int> inputDictionary
    )
    {
        // Works on the shared static list, so the result follows any change made to
        // SupportedSaveTypes.
        List<DevOpsSaveType> supportedItems = SupportedSaveTypes;
        Dictionary<DevOpsSaveType, int> outputDictionary = [];

        foreach (KeyValuePair<DevOpsSaveType, int> item in inputDictionary)
        {
            DevOpsSaveType key = item.Key;
            int value = item.Value;

            // Unsupported keys are traced and left out of the result; the remaining counts are
            // copied over.
            if (!supportedItems.Contains(key))
            {
                System.Diagnostics.Trace.TraceInformation($"Type {key} is not a supported save type");
                continue;
            }

            // The input keys are already unique, so each supported key is added once with its own
            // count.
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
        List<DevOpsSaveType> supportedItems = SupportedSaveTypes;
        Dictionary<DevOpsSaveType, int> outputDictionary = [];

        foreach (KeyValuePair<Type, int> item in inputDictionary)
        {
            Type changedType = item.Key;
            int value = item.Value;
            // The mapping uses exact type equality, so subclasses and unlisted types become
            // Unknown. Unknown is not in SupportedSaveTypes, so those entries are traced and
            // dropped.
            DevOpsSaveType key = MatchDevOpsTypesToSaveTypeEnum(changedType);

            if (!supportedItems.Contains(key))
            {
                System.Diagnostics.Trace.TraceInformation(
                    $"Transformed changed type {changedType} to {key}, which is not supported"
                );
                continue;
            }

            // Several input types can map to the same save type, and their counts are added
            // together. For example, {clsFormel: 2, clsMacro: 3} gives {formeln: 2, Macros: 3}.
            if (outputDictionary.ContainsKey(key))
                outputDictionary[key] += value;
            else
                outputDictionary.Add(key, value);
        }
        return outputDictionary;
    }

    #region Save selections

    /// <summary>
    /// Saves the selected types in a fixed order: formulas, images, macros, templates, common macro
    /// code, users, XAML, datakonfigs, connectors, exports, mails, notifications, neural net,
    /// filter-in, S7, basic UDP, system, system history and API keys. A null selection saves
    /// nothing, yet still runs AfterSaveSelection and returns true. IO types are saved only when
    /// saveIOs is set.
    /// </summary>
    public async Task<bool> SaveSelection(
        List<DevOpsSaveType> saveSelection,
        SaveHostDataArguments args,
        bool saveIOs = false
    )
    {
        bool Saved;
        // Despite its name, Saved ends up true only when the type was selected and its save
        // failed. The first failure returns false at once, so no later type in the order is
        // attempted and AfterSaveSelection does not run. A type that is not selected leaves Saved
        // false.
        if ((Saved = saveSelection?.Contains(DevOpsSaveType.formeln) ?? false))
            Saved = !await SaveFormulas(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.Bilder) ?? false))
            Saved = !await SaveImages(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.Macros) ?? false))
            Saved = !await SaveMacros(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.MacroTemplates) ?? false))
            Saved = !await SaveMacroTemplates(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.MacrosCommonPre) ?? false))
            Saved = !await SaveCommonMacroCode(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.users) ?? false))
            Saved = !await SaveUsers(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.xaml) ?? false))
            Saved = !await SaveXAMLSchemas(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.datakonfigs) ?? false))
            Saved = !await SaveDataKonfigs(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.HostWebsocketConnectors) ?? false))
            Saved = !await SaveHostWebsocketConnectors(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.Exports) ?? false))
            Saved = !await SaveExports(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.Mails) ?? false))
            Saved = !await SaveMails(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.Meldungen) ?? false))
            Saved = !await SaveNotification(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigNeuralNet) ?? false))
            Saved = !await SaveNeuralNet(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigFilterIn) ?? false))
            Saved = !await SaveFilterIn(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigS7) ?? false))
            Saved = !await SaveS7(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigBasicUDP) ?? false))
            Saved = !await SaveBasicUDP(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.System) ?? false))
            Saved = !await SaveXNSystem(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.xNSystemHistory) ?? false))
            Saved = !await SaveXNSystemHistory(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ApiKey) ?? false))
            Saved = !await SaveApiKey(args);
        if (Saved)
            return false;

        // The result of the IO saves is discarded. A failing IO save never changes this method's
        // return value and never prevents AfterSaveSelection.
        if (saveIOs)
            _ = await SaveIOSelection(saveSelection!, args);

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
        bool Saved;
        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigApiClass) ?? false))
            Saved = !await SaveAPIClasses(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigApiMethod) ?? false))
            Saved = !await SaveAPIMethods(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigBacNetProperty) ?? false))
            Saved = !await SaveBacNetProperty(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigBacNetTransport) ?? false))
            Saved = !await SaveBacNetTransport(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigBacNetServerProperty) ?? false))
            Saved = !await SaveBacNetServerProperty(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigBeckhoff) ?? false))
            Saved = !await SaveBeckhoff(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigCMICGIDATA) ?? false))
            Saved = !await SaveCMICGIData(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigCMICGINET) ?? false))
            Saved = !await SaveCMICGINet(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigKNXNet) ?? false))
            Saved = !await SaveKNXNet(args);
        if (Saved)
            return false;

        // The read and write sets are both sent even when the first one fails. Only then does
        // either failure stop the sequence.
        if (saveSelection?.Contains(DevOpsSaveType.ConfigKNXData) ?? false)
        {
            bool readResult = await SaveKNXread(args);
            bool writeResult = await SaveKNXwrite(args);
            if (!readResult || !writeResult)
                return false;
        }

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigNModBusMaster) ?? false))
            Saved = !await SaveModbusMaster(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigNModBusSlave) ?? false))
            Saved = !await SaveModbusSlave(args);
        if (Saved)
            return false;

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigSNMPManager) ?? false))
            Saved = !await SaveSNMP(args);
        if (Saved)
            return false;

        // Same as KNX: the read and write sets are always both attempted before the combined
        // result is checked.
        if (saveSelection?.Contains(DevOpsSaveType.ConfigUDPCMI) ?? false)
        {
            bool readResult = await SaveUDPCMIRead(args);
            bool writeResult = await SaveUDPCMIWrite(args);
            if (!readResult || !writeResult)
                return false;
        }

        if ((Saved = saveSelection?.Contains(DevOpsSaveType.ConfigOPCClient) ?? false))
            Saved = !await SaveOPCClients(args);
        if (Saved)
            return false;

        return true;
    }

    #endregion

    /// <summary>
    /// Hook that runs only after every non-IO selected type has saved without failure. The base
    /// implementation does nothing.
    /// </summary>
    protected virtual async Task AfterSaveSelection(SaveHostDataArguments args)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// The base implementation saves nothing and reports success. When datakonfigs are selected,
    /// SaveSelection therefore never stops here unless this is overridden.
    /// </summary>
    protected virtual async Task<bool> SaveDataKonfigs(SaveHostDataArguments args)
    {
        await Task.CompletedTask;
        return true;
    }

    protected async Task<bool> SaveFormulas(SaveHostDataArguments args)
    {
        ObservableCollection<clsFormel>? data = _Cache.CachedFormeln;
        // Each save serialises the cache collection as it is at this moment. Changes made while
        // the request is in flight are not included.
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.formeln,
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
            clsCacheBase.WebsocketMessageType.Picture,
            requestData,
            args,
            identifier: "images"
        );
    }

    protected async Task<bool> SaveCommonMacroCode(SaveHostDataArguments args)
    {
        // Only the system entries whose BEZ is exactly "macrocode" (case-sensitive) are sent. They
        // travel under the same XNSystem message type as the full system save.
        IEnumerable<clsXNSystem> dataItems =
            _Cache.CachedXNSystem.Where(x => x.BEZ.Equals("macrocode"));
        ObservableCollection<clsXNSystem> data = [.. dataItems];
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.XNSystem,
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
            clsCacheBase.WebsocketMessageType.Macros,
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
            clsCacheBase.WebsocketMessageType.MacroVorlagen,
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
            clsCacheBase.WebsocketMessageType.Mail,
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
            clsCacheBase.WebsocketMessageType.Meldung,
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
            clsCacheBase.WebsocketMessageType.NeuralNet,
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
            clsCacheBase.WebsocketMessageType.HostWebsocketConnectors,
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
            clsCacheBase.WebsocketMessageType.Export,
            requestData,
            args,
            identifier: "Exports"
        );
    }

    protected async Task<bool> SaveXNSystem(SaveHostDataArguments args)
    {
        ObservableCollection<clsXNSystem>? data = _Cache.CachedXNSystem;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.XNSystem,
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
            clsCacheBase.WebsocketMessageType.XNSystemHistory,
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
            clsCacheBase.WebsocketMessageType.ApiKeys,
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
            clsCacheBase.WebsocketMessageType.FilterIN,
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
            clsCacheBase.WebsocketMessageType.S7,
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
            clsCacheBase.WebsocketMessageType.BasicUDP,
            requestData,
            args,
            identifier: "BasicUDP"
        );
    }

    protected async Task<bool> SaveAPI(SaveHostDataArguments args)
    {
        // Both the class save and the method save run, whatever the first result was. Success
        // requires both.
        bool SavedClasses = await SaveAPIClasses(args);
        bool SavedMethods = await SaveAPIMethods(args);
        return SavedClasses && SavedMethods;
    }

    protected async Task<bool> SaveAPIClasses(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigApiClass>? data = _Cache.ConfigApiClass_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.APIClass,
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
            clsCacheBase.WebsocketMessageType.APIMethods,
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
            clsCacheBase.WebsocketMessageType.BacNetProperty,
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
            clsCacheBase.WebsocketMessageType.BacNetTransport,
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
            clsCacheBase.WebsocketMessageType.BacNetServerProperty,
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
            clsCacheBase.WebsocketMessageType.Beckhoff,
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
            clsCacheBase.WebsocketMessageType.CMICGIData,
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
            clsCacheBase.WebsocketMessageType.CMICGINet,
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
            clsCacheBase.WebsocketMessageType.KNXnetIP,
            requestData,
            args,
            identifier: "knxnet"
        );
    }

    protected async Task<bool> SaveKNXread(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigKNXData>? data = _Cache.ConfigKNXDataR_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.KNXDataRead,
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
            clsCacheBase.WebsocketMessageType.KNXDataWrite,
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
            clsCacheBase.WebsocketMessageType.ModBusMaster,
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
            clsCacheBase.WebsocketMessageType.ModBusSlave,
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
            clsCacheBase.WebsocketMessageType.OPCClients,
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
            clsCacheBase.WebsocketMessageType.SNMP,
            requestData,
            args,
            identifier: "snmp"
        );
    }

    protected async Task<bool> SaveUDPCMIRead(SaveHostDataArguments args)
    {
        ObservableCollection<clsConfigUDPCMI>? data = _Cache.ConfigUDPCMIRead_Collect;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        return await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.UDPCMIRead,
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
            clsCacheBase.WebsocketMessageType.UDPCMIWrite,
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
            clsCacheBase.WebsocketMessageType.SchemaXAML,
            requestData,
            args,
            identifier: "XAML schemas"
        );
    }

    protected async Task<bool> SaveUsers(SaveHostDataArguments args)
    {
        ObservableCollection<clsUser>? data = _Cache.CachedUser;
        string? requestData = modWebsocket.SerialiseAndCompress(data);
        bool saveResult = await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.Login,
            requestData,
            args,
            identifier: "users"
        );
        // Passwords in the cached users are blanked after the send, whether the send succeeded or
        // failed. They therefore do not stay in memory, and a second save sends empty passwords.
        foreach (clsUser user in data)
            user.Passwort = "";
        return saveResult;
    }

    public async Task<bool> SaveSpecificListOfDataKonfigs(List<clsDataKonfig> dksToSaveList, SaveHostDataArguments args)
    {
        // A null list reports failure. An empty list reports success without any request being
        // sent.
        if (dksToSaveList == null)
            return false;

        List<clsDataKonfig> datakonfigsToCreate = dksToSaveList;
        if (datakonfigsToCreate.Count == 0)
            return true;

        string? requestData = modWebsocket.SerialiseAndCompress(datakonfigsToCreate);

        bool success = await SendSaveRequest(
            clsCacheBase.WebsocketMessageType.DataKonfig,
            requestData,
            args,
            identifier: "datakonfigs",
            valueIdentifier: "v"
        );

        if (!success)
            return false;

        // Only after a successful send is the caller's own list cleared, so a failed save leaves
        // the items there for a retry.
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
        IProgress<string>? progress = args.Progress;
        IWebsocketSender? sender = GetWebsocketSender();
        // Without a sender, the save fails. In SaveSelection this stops the whole sequence at the
        // first selected type.
        if (sender == null)
        {
            progress?.Report("No websocket sender configured");
            return false;
        }

        // SkipVersionCheck sends the request even to a host that may not know the message type.
        if (args.SkipVersionCheck || DoesTheConnectedHostKnowTheWebsocketRequest(messageType))
        {
            // Without a caller token, a token from a fresh source is used, and that token never
            // cancels. Task.Run is given the same token, so an already cancelled caller token
            // makes the await throw before the send starts.
            CancellationToken token = args.Token ?? new CancellationTokenSource().Token;
            int waitingInterval = args.WaitingIntervalForSaveRequests;
            progress?.Report($"Saving {identifier}");
            // Runs on the thread pool, so a blocking send-and-wait does not hold up the calling
            // (possibly UI) thread.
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

        // A request the host does not know is skipped and still reported as success. A host that
        // is too old therefore never makes SaveSelection stop.
        return true;
    }

    /// <summary>
    /// Answers whether the connected host's version, read from the cached version record, supports
    /// this message type.
    /// </summary>
    protected bool DoesTheConnectedHostKnowTheWebsocketRequest(clsCacheBase.WebsocketMessageType messageType)
    {
        // With no version record, or with empty version text, the check answers false. Every
        // message type is then skipped, and SendSaveRequest reports that skip as success.
        clsDataKonfig? hostAssemblyVersion = _Cache.xNetDKHostAssemblyVersion;
        if (hostAssemblyVersion == null)
        {
            // The failure is logged as an error but not thrown, so saving continues with the
            // request skipped.
            _Logger.LogError(new Exception("Cannot perform host version check, because version dk has not been set"));
            return false;
        }

        string hostVersionText = hostAssemblyVersion.LastValue;
        if (string.IsNullOrWhiteSpace(hostVersionText))
        {
            _Logger.LogError(new Exception("Cannot perform version check, because version text is empty"));
            return false;
        }

        // System.Version throws on text it cannot parse, so malformed version text surfaces as an
        // exception rather than as false.
        Version hostVersion = new(hostVersionText);
        if (WebsocketRequests_5_0_0_3.Contains(messageType) && hostVersion < new Version("5.0.0.2"))
            return false;

        return true;
    }

    #endregion
}
