/*
 * Keeps the editor's shared runtime state: an activity log, host and background log collections
 * that are capped and changed on the WPF UI thread under locks, a locked websocket import counter,
 * and the data configurations held in NewDKCacheDictionary. SetSystemDKs copies well-known entries
 * from that dictionary into dedicated fields and then calls UpdateViews, which points every
 * protocol configuration at its matching entry, so it sees only what the dictionary holds at that
 * moment. GetHostAssemblyVersion reads the host-version entry set there. AddNewDataKonfig adds an
 * entry to the cache and also queues it in DataKonfigsToCreate by name.
 */
using HandyControl.Tools.Extension;
using Microsoft.CodeAnalysis;
using SiMon_Classes;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Miscellaneous;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Reflection.Metadata;
using System.Security.Cryptography;
using System.Windows;
using OneOf;
using HandyControl.Data;
using HandyControl.Controls;
using RenreNo.WPF.Commands;

namespace RenreNo.WPF.Models;

public class DevOpsCache : PelroVan.WPF.MacroEditorV2.Models.DummyCache
{
    #region Private fields

    internal static readonly Version _DefaultVersion = new(1, 0, 0, 0);

    /// <summary>
    /// Most recent item passed to AddToActivityLog; each call overwrites it.
    /// </summary>
    private clsDateString _LatestLogItem;

    private readonly ILogger _Logger;

    /// <summary>
    /// Static, so every DevOpsCache instance takes this same lock; it guards each single read or
    /// write of WebsocketImportCount.
    /// </summary>
    private static readonly object _WebsocketImportCountLock = new();
    private int _WebsocketImportCount;

    #endregion

    #region Public methods

    /// <summary>
    /// Wraps the text and priority in a clsDateString and forwards it to the overload below, which
    /// appends it and records it as the latest item.
    /// </summary>
    public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true)
    {
        AddToActivityLog(new clsDateString(activityMessage, priority: priority), refreshView);
    }

    public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
    {
        // Appended with no size limit and no lock, unlike the background and host logs below.
        _ActivityLogItems.Add(activityItem);
        _LatestLogItem = activityItem;
    }

    #endregion

    #region Protected fields

    public string Identifier { get; }

    protected readonly List<clsDateString> _ActivityLogItems = [];

    #endregion

    #region Internal properties

    /// <summary>
    /// Internal List of to-be newly generated Datakonfigs
    /// </summary>
    internal Dictionary<string, clsDataKonfig> DataKonfigsToCreate { get; } = [];

    #endregion
    #region Constructor

    public DevOpsCache(string identifier, ILogger logger)
    {
        Identifier = identifier;
        _Logger = logger;
        // Define xNetAES with the defined password and salt
        xNetAES = new CryptWithSalt(AES_Pass, AES_Salt);
    }

    #endregion

    #region Implementations

    public override string SiMon_UDP_Sender_Port { get => "18977"; }

    #region Logs

    /// <summary>
    /// Appends the message, then trims from the front so that at most BackgroundLogLimit entries
    /// remain; a limit of zero or less means nothing is ever trimmed.
    /// </summary>
    public override void AddBackgroundLogMessage(clsDateString message)
    {
        var dispatcher = Application.Current.Dispatcher;
        // The log collection is changed only on the UI thread, and the lock is taken inside the
        // dispatcher delegate so adds and clears stay in order.
        dispatcher.Invoke(() =>
        {
            lock (_BackgroundLogsLock)
            {
                var currentCount = BackgroundLogs.Count;
                var isLogCountExceeded = BackgroundLogLimit > 0 && currentCount >= BackgroundLogLimit;
                // Example: with a limit of 100 and 100 entries, (100 + 1) - 100 = 1, so one oldest
                // entry is removed after the add and the count returns to 100; below the limit
                // nothing is removed.
                var itemsToRemove = isLogCountExceeded ? (currentCount + 1) - BackgroundLogLimit : 0;

                // Adding before removing means the newest message is never the one dropped, even
                // with a limit of 1 or after the limit has been lowered below the current count.
                BackgroundLogs.Add(message);
                for (var i = 0; i < itemsToRemove; i++)
                    BackgroundLogs.RemoveAt(0);
            }
        });
    }

    public override void ClearBackgroundLogMessage()
    {
        var dispatcher = Application.Current.Dispatcher;
        dispatcher.Invoke(() =>
        {
            lock (_BackgroundLogsLock)
            {
                BackgroundLogs.Clear();
            }
        });
    }

    /// <summary>
    /// Wraps the text in a clsHostLogMessage with an empty third argument, then applies the same
    /// add-then-trim rule as the background log, using HostLogLimit.
    /// </summary>
    public override void AddHostLogMessage(string message, DateTime? timestamp = null)
    {
        clsHostLogMessage messageItem = new clsHostLogMessage(message, timestamp, "");

        var dispatcher = Application.Current.Dispatcher;
        dispatcher.Invoke(() =>
        {
            lock (_HostLogLock)
            {
                var currentCount = HostLogs.Count;
                var isLogCountExceeded = HostLogLimit > 0 && currentCount >= HostLogLimit;
                var itemsToRemove = isLogCountExceeded ? (currentCount + 1) - HostLogLimit : 0;

                HostLogs.Add(messageItem);
                for (var i = 0; i < itemsToRemove; i++)
                    HostLogs.RemoveAt(0);
            }
        });
    }

    public override void ClearHostLogMessages()
    {
        var dispatcher = Application.Current.Dispatcher;
        dispatcher.Invoke(() =>
        {
            lock (_HostLogLock)
            {
                HostLogs.Clear();
            }
        });
    }

    #endregion

    #region Others

    /// <summary>
    /// Reads and writes go through the shared lock, so threads other than the writer see the last
    /// assigned value.
    /// </summary>
    public int WebsocketImportCount
    {
        get
        {
            lock (_WebsocketImportCountLock)
            {
                return _WebsocketImportCount;
            }
        }
        set
        {
            lock (_WebsocketImportCountLock)
            {
                _WebsocketImportCount = value;
            }
        }
    }

    /// <summary>
    /// Each well-known entry is copied into its field only when its key exists; a missing key
    /// leaves that field's earlier value in place.
    /// </summary>
    internal void SetSystemDKs()
    {
        if (NewDKCacheDictionary.TryGetValue("@HostStatus", out var hostStatus))
            xNetDKHostStatus = hostStatus;

        if (NewDKCacheDictionary.TryGetValue("Push", out var push))
            xNetDKPush = push;

        if (NewDKCacheDictionary.TryGetValue("wetter_latitude", out var wetterLat))
            xNetDKWetterLat = wetterLat;

        if (NewDKCacheDictionary.TryGetValue("wetter_longitude", out var wetterLong))
            xNetDKWetterLong = wetterLong;

        if (NewDKCacheDictionary.TryGetValue("@OnStartUp", out var onStartup))
            xNetDKOnStartUp = onStartup;

        if (NewDKCacheDictionary.TryGetValue("@LoggingConfigAktiv", out var loggingConfigAktiv))
            xNetDKLoggingConfigAktiv = loggingConfigAktiv;

        if (NewDKCacheDictionary.TryGetValue("@LoggingConfig", out var loggingConfig))
            xNetDKLoggingConfig = loggingConfig;

        if (NewDKCacheDictionary.TryGetValue("@HostAssemblyVersion", out var hostAssemblyVersion))
            xNetDKHostAssemblyVersion = hostAssemblyVersion;

        if (NewDKCacheDictionary.TryGetValue("@xNetCompilerFlags", out var compilerFlags))
            xNetDKCompilerFlags = compilerFlags;

        if (NewDKCacheDictionary.TryGetValue("xNetMacroImports", out var macroImportsDK))
            xNetDKMacroImports = macroImportsDK;

        if (NewDKCacheDictionary.TryGetValue("xNetMacroEditorConfig", out var macroEditorConfigDK))
            xNetMacroEditorConfig = macroEditorConfigDK;

        if (NewDKCacheDictionary.TryGetValue("xNetMacroEditorPages", out var macroEditorPagesDK))
            xNetMacroEditorPages = macroEditorPagesDK;

        if (NewDKCacheDictionary.TryGetValue("xNetStartUpLog", out var xNetStartUpLogDK))
            xNetStartUpLog = xNetStartUpLogDK;

        // Marks the host status as "1"; this is skipped only when the field is still null because
        // no entry has ever been found.
        if (xNetDKHostStatus != null)
            xNetDKHostStatus.LastValue = 1.ToString();

        // Rebinding runs last, so the configurations see the same dictionary state that the
        // lookups above used.
        UpdateViews();
    }

    /// <summary>
    /// Resolves each protocol configuration's stored name against NewDKCacheDictionary and writes
    /// the result back; a name with no match yields the out default, so the old reference is
    /// replaced rather than kept.
    /// </summary>
    private void UpdateViews()
    {
        foreach (var cfg in ConfigUDPCMIWrite_Collect)
        {
            NewDKCacheDictionary.TryGetValue(cfg.refSName, out var dk);
            cfg.DataKonfig = dk;
        }

        foreach (var cfg in ConfigBACnetServerProperty_Collect)
        {
            NewDKCacheDictionary.TryGetValue(cfg.refDK, out var dk);
            cfg.myDK = dk;
        }

        foreach (var cfg in ConfigBACnetProperty_Collect)
        {
            NewDKCacheDictionary.TryGetValue(cfg.refDK, out var dk);
            cfg.myDK = dk;
        }

        foreach (var cfg in ConfigBeckhoff_Collect)
        {
            // Beckhoff, Modbus master and OPC client configurations hold lists of read and write
            // entries, and each entry is resolved on its own.
            cfg.ReadBlock.ForEach(readBlock =>
            {
                NewDKCacheDictionary.TryGetValue(readBlock.RefDK, out var dk);
                readBlock.realDKRef = dk;
            });

            cfg.WriteBlock.ForEach(writeBlock =>
            {
                NewDKCacheDictionary.TryGetValue(writeBlock.RefDK, out var dk);
                writeBlock.realDKRef = dk;
            });
        }

        foreach (var cfg in ConfigNModBusMaster_Collect)
        {
            cfg.ReadAddrs.ForEach(readAddrs =>
            {
                NewDKCacheDictionary.TryGetValue(readAddrs.DKNames, out var dk);
                readAddrs.DK = dk;
            });

            cfg.WriteAddrs.ForEach(writeAddrs =>
            {
                NewDKCacheDictionary.TryGetValue(writeAddrs.DKNames, out var dk);
                writeAddrs.DK = dk;
            });
        }

        foreach (var cfg in ConfigKNXDataR_Collect)
        {
            NewDKCacheDictionary.TryGetValue(cfg.refDK, out var dk);
            cfg.myDK = dk;
        }

        foreach (var cfg in ConfigKNXDataW_Collect)
        {
            NewDKCacheDictionary.TryGetValue(cfg.refDK, out var dk);
            cfg.myDK = dk;
        }

        foreach (clsConfigOPCClient cfg in ConfigOPCClient_Collect)
        {
            cfg.ReadAddrs.ForEach(readAddrs =>
            {
                NewDKCacheDictionary.TryGetValue(readAddrs.DKName, out var dk);
                readAddrs.DK = dk;
            });

            cfg.WriteAddrs.ForEach(writeAddrs =>
            {
                NewDKCacheDictionary.TryGetValue(writeAddrs.DKName, out var dk);
                writeAddrs.DK = dk;
            });
        }
    }

    /// <summary>
    /// Example: a LastValue of "2.3.1" returns 2.3.1, while a null entry, whitespace or "abc"
    /// returns 1.0.0.0.
    /// </summary>
    internal Version GetHostAssemblyVersion()
    {
        var hostAssemblyVersion = xNetDKHostAssemblyVersion;

        if (hostAssemblyVersion == null)
            return _DefaultVersion;

        var hostAssemblyVersionString = hostAssemblyVersion.LastValue;

        if (string.IsNullOrWhiteSpace(hostAssemblyVersionString))
            return _DefaultVersion;

        if (Version.TryParse(hostAssemblyVersionString, out var hostVersion) && hostVersion != null)
            return hostVersion;

        return _DefaultVersion;
    }

    public void AddNewDataKonfig(clsDataKonfig dk)
    {
        // DKCacheAdd takes the entry by ref, so the instance queued next is whatever dk holds
        // after that call.
        DKCacheAdd(ref dk, true);
        AddDataKonfigToCreate(dk);
    }

    private void AddDataKonfigToCreate(clsDataKonfig dk)
    {
        // The indexer is keyed by sName, so a second entry with the same name replaces the first
        // instead of throwing.
        DataKonfigsToCreate[dk.sName] = dk;
    }

    /// <summary>
    /// Json string representing the macro editor configuration
    /// </summary>
    public string MacroEditorConfigurationData { get; set; }

    /// <summary>
    /// Sets the meta data for each existing macro template 
    /// </summary>
    public void SetMacroTemplateMetaData()
    {
        // Works on a list copy of CachedMacroVorlagen, so the loop does not enumerate the cached
        // collection itself.
        var macroTemplates = CachedMacroVorlagen.ToList();

        if (macroTemplates == null)
            return;

        foreach (var macroTemplate in macroTemplates)
        {
            var metaDataParser = new clsMacroTemplateMetaDataParser(macroTemplate, true);

            // Templates whose metadata is not valid keep their current MetaData unchanged.
            if (metaDataParser.HasValidMetaData())
            {
                macroTemplate.MetaData = metaDataParser.GetFullMetaData();
            }
        }
    }

    #endregion
    #endregion
}
