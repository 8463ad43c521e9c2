' Extends the shared cache base with a set of system configuration entries, each held as a
' clsDataKonfig reference, and with a shared enumerator that reports on the cache's collections.
' The properties are plain auto-properties that other code fills and reads; nothing here creates
' or checks them. GetCacheCollectionInformation walks a fixed list of collections on the given
' cache. It hands each one, together with the cache, to BuildCacheCollectionInfo and yields the
' results one at a time. Although the class inherits ObservableObject, the properties declared
' here raise no change notifications of their own.
Imports CommunityToolkit.Mvvm.ComponentModel
Imports SiMon_Classes.CSharp

Partial Public MustInherit Class clsCacheBase
    Inherits ObservableObject

#Region "Public Properties --------------------------------------------------------------------------"

    ''' <summary>
    ''' Every property in this region starts as Nothing and stays so until some caller assigns it,
    ''' so any reader must allow for a missing entry. Assigning one replaces the reference without
    ''' raising PropertyChanged, so a view bound to it does not see the swap through this setter.
    ''' </summary>
    Public Property xNetDKUDPListCount As clsDataKonfig

    Public Property xNetDKDBStackCount As clsDataKonfig

    Public Property xNetDKRegelFehler As clsDataKonfig

    Public Property xNetDKMacroFehler As clsDataKonfig

    Public Property xNetDKFormelFehler As clsDataKonfig

    Public Property xNetDKOnStartUp As clsDataKonfig

    Public Property xNetDKOnStartUp10 As clsDataKonfig

    Public Property xNetDKOnStartUp30 As clsDataKonfig

    Public Property xNetDKOnStartUp60 As clsDataKonfig

    Public Property xNetDKOnStartUp300 As clsDataKonfig

    Public Property xNetDKAllowIOs As clsDataKonfig

    Public Property xNetDKWetterLong As clsDataKonfig

    Public Property xNetDKWetterLat As clsDataKonfig

    Public Property xNetDKPush As clsDataKonfig

    Public Property xNetDKWartungAll As clsDataKonfig

    Public Property xNetDKWartungRegeln As clsDataKonfig

    Public Property xNetDKWartungMacros As clsDataKonfig

    Public Property xNetDKWartungFormeln As clsDataKonfig

    Public Property xNetCGIReadxNetSiMon As clsDataKonfig

    Public Property xNetDKHostStatus As clsDataKonfig

    Public Property xNetDKUserPropertyChanged As clsDataKonfig

    Public Property xNetDKUserName As clsDataKonfig

    Public Property xNetDKHostAssemblyVersion As clsDataKonfig

    Public Property xNetDKActivityLog As clsDataKonfig

    Public Property xNetDKCPUUsage As clsDataKonfig

    Public Property xNetDKLoggingViewer As clsDataKonfig

    Public Property xNetDKLoggingViewerAktiv As clsDataKonfig

    Public Property xNetDKLoggingConfig As clsDataKonfig

    Public Property xNetDKLoggingConfigAktiv As clsDataKonfig

    Public Property xNetDKDebuggerVersion As clsDataKonfig

    Public Property xNetDKDebuggerShowMacros As clsDataKonfig

    Public Property xNetDKDebuggerTA As clsDataKonfig

    Public Property xNetDKDebuggerKNX As clsDataKonfig

    Public Property xNetDKDebuggerModBus As clsDataKonfig

    Public Property xNetDKDebuggerBacNet As clsDataKonfig

    Public Property xNetDKDebuggerDBStack As clsDataKonfig

    Public Property xNetDKDebuggerBeckhoff As clsDataKonfig

    Public Property xNetDKDebuggerUDP As clsDataKonfig

    Public Property xNetDKWSConnectionInformation As clsDataKonfig

    Public Property xNetDKCompilerFlags As clsDataKonfig

    Public Property xNetDKCancelMacros As clsDataKonfig

    Public Property xNetDKCancelSingleMacro As clsDataKonfig

    Public Property xNetDKReloadMacros As clsDataKonfig

    Public Property xNetDKViewerDkNotFound As clsDataKonfig

    Public Property xNetTimerDateRun As clsDataKonfig

    Public Property xNetDKRedundanzIsMaster As clsDataKonfig

    Public Property xNetStartUpLog As clsDataKonfig

    Public Property xNetPushHostLogs As clsDataKonfig

    Public Property xSmartGrid As clsDataKonfig

    Public Property xNetMacroEditorConfig As clsDataKonfig

    Public Property xNetMacroEditorPages As clsDataKonfig

    Public Property xNetPackageManagerConfig As clsDataKonfig

    Public Property xNetDKManualMacroInvoke As clsDataKonfig

    Public Property xNetDKDBStackExecute As clsDataKonfig

    Public Property xNetDKMacroImports As clsDataKonfig

    Public Property xNetDebugLevel As clsDataKonfig

    Public Property xNetSystemInfoMessage As clsDataKonfig

    Public Property xNetSystemErrorMessage As clsDataKonfig

    Public Property xNetDKSiMonAlert As clsDataKonfig

#End Region

#Region "Public Shared Function --------------------------------------------------------------------"

    ''' <summary>
    ''' Returns a lazy sequence: no collection is read until the caller enumerates, and each step
    ''' reads exactly one collection from cache and builds its info. A caller that takes only the
    ''' first few items reads only those collections. Passing Nothing for cache does not fail at the
    ''' call; the NullReferenceException surfaces on the first MoveNext. Each property is read when
    ''' its turn comes, so a collection replaced mid-enumeration is picked up if not yet reached. A
    ''' full enumeration produces 37 items, one per Yield, unless a build call throws.
    ''' </summary>
    Public Shared Iterator Function GetCacheCollectionInformation(cache As clsCacheBase) As IEnumerable(Of CacheCollectionInfo)

        Yield BuildCacheCollectionInfo(cache, cache.CachedApiKeys)
        Yield BuildCacheCollectionInfo(cache, cache.CachedBasicUDP)
        Yield BuildCacheCollectionInfo(cache, cache.CachedExports)
        Yield BuildCacheCollectionInfo(cache, cache.CachedFilterIN)
        Yield BuildCacheCollectionInfo(cache, cache.CachedFormeln)
        Yield BuildCacheCollectionInfo(cache, cache.CachedHostWebsocketConnectors)
        Yield BuildCacheCollectionInfo(cache, cache.CachedImages)
        Yield BuildCacheCollectionInfo(cache, cache.CachedMacros)
        Yield BuildCacheCollectionInfo(cache, cache.CachedMacroVorlagen)
        Yield BuildCacheCollectionInfo(cache, cache.CachedMailClients)
        Yield BuildCacheCollectionInfo(cache, cache.CachedMeldungen)
        Yield BuildCacheCollectionInfo(cache, cache.CachedNeuralNetConfig)
        ' Unlike its neighbours, this entry passes the Values of a dictionary rather than the
        ' collection object itself. The info is therefore built from the stored values alone, and
        ' the keys play no part in it.
        Yield BuildCacheCollectionInfo(cache, cache.NewDKCacheDictionary.Values)
        Yield BuildCacheCollectionInfo(cache, cache.CachedRegeln)
        Yield BuildCacheCollectionInfo(cache, cache.CachedS7Config)
        Yield BuildCacheCollectionInfo(cache, cache.CachedSchemaXAML)
        Yield BuildCacheCollectionInfo(cache, cache.CachedUser)
        Yield BuildCacheCollectionInfo(cache, cache.CachedXNSystem)
        Yield BuildCacheCollectionInfo(cache, cache.CachedXNSystemHistory)
        ' From here on, the entries are the configuration collections with the _Collect suffix.
        ' Like the cached collections above, they follow in alphabetical order, so a new
        ' collection inserted at its alphabetical place keeps the report sorted.
        Yield BuildCacheCollectionInfo(cache, cache.ConfigApiClass_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigApiMethod_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigBACnetProperty_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigBACnetServerProperty_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigBACnetTransport_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigBeckhoff_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigCGIRead_Collect_Data)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigCGIRead_Collect_Net)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigKNXDataR_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigKNXDataW_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigKNXNet_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigMQTT_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigNModBusMaster_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigNModBusSlave_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigOPCClient_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigSNMPManager_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigUDPCMIRead_Collect)
        Yield BuildCacheCollectionInfo(cache, cache.ConfigUDPCMIWrite_Collect)

    End Function

#End Region

End Class
