Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Markup
Imports SiMon_Classes
Imports System.Reflection
Imports System.Windows.Controls
Imports CommunityToolkit.Mvvm.Messaging
Imports CommunityToolkit.Mvvm.Messaging.Messages
Imports Newtonsoft.Json
Imports SimonVis
Imports PelroVan.WPF.Services
Imports SiMon_Common
Imports SiMon_Common.Extensions
Imports SiMon_Common.Interfaces
Imports SiMon_Logging

Partial Public Class DefaultXamlParserService
    Implements IXamlParserService

    Private ReadOnly _Messenger As IMessenger
    Private ReadOnly _Logger As ILogger

    'Format string to wrap a XAML string in a <ResourceDictionary> with suitable XML namespaces
    Private Const _ResourceDictionaryFormat As String = "<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {0}
                </ResourceDictionary>"

    'Format string to wrap a XAML string in a <Grid> with suitable XML namespaces
    Private Const _GridWithNamespacesFormat As String = "<Grid xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {0}
                </Grid>"

    ''' <summary>
    ''' Shared by all instances and filled once by InitParserContext under _ParserContextLock.
    ''' </summary>
    Private Shared ReadOnly _ParserContext As New ParserContext     'Parser context object for the XamlReader, which will be initialised with the required XML namespace URIs
    Private Shared _ParserContextInitialised As Boolean = False     'Flag to indicate if the parser context has been initialised
    Private Shared ReadOnly _ParserContextLock As New Object       'Lock object for the parser context initialisation


    Public Sub New(messenger As IMessenger, logger As ILogger)
        _Messenger = messenger
        _Logger = logger
    End Sub

    ''' <summary>
    ''' The input is a format argument, not the format itself, so braces in markup such as {Binding}
    ''' are copied as they are.
    ''' </summary>
    Public Function AddParentContainerWithNamespaces(xamlString As String) As String Implements IXamlParserService.AddParentContainerWithNamespaces
        Return String.Format(_GridWithNamespacesFormat, xamlString)
    End Function

    ''' <summary>
    ''' xamlString ends up inside the wrapper, so it must be resource elements, not a complete
    ''' document with its own root or XML declaration.
    ''' </summary>
    Public Function ParseXamlStringAsResourceDictionary(xamlString As String) As ResourceDictionary Implements IXamlParserService.ParseXamlStringAsResourceDictionary
        'Wrap the string in a <ResourceDictionary> tag with suitable XML namespaces to ensure it can be parsed by the XamlReader
        Dim wrappedXaml As String = String.Format(_ResourceDictionaryFormat, xamlString)

        'Attempt to parse the XAML string 
        Try
            Using stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(wrappedXaml))
                ' The wrapper makes the root a ResourceDictionary, so the cast holds whenever
                ' loading succeeds. Only XamlParseException is wrapped with the markup; any other
                ' exception passes through unchanged.
                Return CType(XamlReader.Load(stream), ResourceDictionary)
            End Using
        Catch ex As XamlParseException
            'Pack the parse exception with the XAML code into a new exception and throw it
            Throw New XamlParseWithCodeException(ex, wrappedXaml)
        End Try
    End Function
    
    ''' <summary>
    ''' Parses a XAML fragment with the shared parser context, so the markup needs no xmlns
    ''' declarations of its own (default, x, SimonVis and CommonControls prefixes are known).
    ''' </summary>
    Public Function ParseXamlString(xamlString As String) As Object Implements IXamlParserService.ParseXamlString
        InitParserContext()
        Try
            Return XamlReader.Parse(xamlString, _ParserContext)
        Catch ex As XamlParseException
            Throw New XamlParseWithCodeException(ex, xamlString)
        End Try
    End Function

    Public Function ParseXamlSchema(cache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional viewerVersion As Version = Nothing) As Object Implements IXamlParserService.ParseXamlSchema
        'We need to create a *copy* of the main cache for the parsing logic
        Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew
        ' Parsing works on this copy: datakonfigs, schemas and XNSystem entries are new objects,
        ' so ViewerVariable and isStatic changes made while copying leave the source cache
        ' unchanged.
        Dim resultCache As clsCache = CreateLibraryCache(cache, socket, allowWebsocketPush, loadGlobalResources)
        sw.TraceTime("Copying the cache for non-lazy init", False, "ParseXamlSchema")

        ' Every datakonfig and schema is copied before the display is built, so the cost grows
        ' with the size of the source cache; the lazy variant copies only a few entries.
        Return New XamlDisplay(resultCache, schemaname, Nothing, Nothing,
                               Nothing, Nothing, showExceptionContent, Nothing,
                               Nothing, targetSchemaIsXamlString, Nothing, Nothing,
                               Nothing, viewerVersion, False)
    End Function

    Public Function ParseXamlSchemaLazy(cache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional hasNavigation As Boolean = True, Optional viewerVersion As Version = Nothing) As Object Implements IXamlParserService.ParseXamlSchemaLazy
        ' Passing Nothing for libCache makes every call build a fresh lazy library cache.
        Return ParseXamlSchemaLazy(cache, Nothing, schemaname, logger, showExceptionContent, targetSchemaIsXamlString, socket, allowWebsocketPush, loadGlobalResources, hasNavigation, viewerVersion)
    End Function

    ' Lazy init for the new *single/root* cache (cache) and potentially existing library cache (libCache)
    Public Function ParseXamlSchemaLazy(cache As clsCacheBase, libCache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional hasNavigation As Boolean = True, Optional viewerVersion As Version = Nothing) As Object Implements IXamlParserService.ParseXamlSchemaLazy
        'We need to create a *copy* of the main cache for the parsing logic
        'There are two scenarios: a) A libCache is supplied, which will be the case when the parent window receives callbacks, so the existing children
        '                         are not recreated each time but the XAML reloaded. The UserXAMLTag must be extracted.
        '                      b) Not supplied, so the library cache is created from scratch each time
        If libCache Is Nothing Then libCache = CreateLazyLibraryCache(cache, socket, allowWebsocketPush, loadGlobalResources, Not hasNavigation)

        'Get the custom user XAMLTag - only needed for db calls for new singular schemas - root, children etc.
        '   - this is only on libCache case - for target update on opt update.
        '   As this is a string it's passed via ByVal so doesn't flap about - no need to clone for this
        Dim userTag As String = ""
        ' userTag stays empty when libCache is a clsCacheBase that is not a clsCache.
        If TypeOf libCache Is clsCache Then userTag = DirectCast(libCache, clsCache).UserXAMLTag

        'Find any defined DatakonfigProvider in the lib or root caches here for use in the replacer obj (as resolve dkFrom var replacement on opt update
        '   on target class in lib.
        Dim datakonfigProvider As New DatakonfigProvider(libCache, Function(name As String) FindInCacheOrCopyDatakonfig(libCache, cache, name, allowWebsocketPush))
        ' CopyXAMLSchema only returns the copy; unlike FindInCacheOrCopyDatakonfig it does not
        ' store it in libCache itself.
        Dim xamlSchemaProvider As New XamlSchemaProvider(libCache, Function(name As String) CopyXAMLSchema(cache, name))
        Dim xamlReplacer = New RegexXamlReplacer(libCache, userTag, datakonfigProvider, xamlSchemaProvider, Nothing)

        'Now create a service manager and pass in the necessary services.
        Dim serviceManager As New XamlDisplayServiceManager With {.DatakonfigProvider = datakonfigProvider, .XamlSchemaProvider = xamlSchemaProvider, .XamlReplacer = xamlReplacer}
        Dim displayOptions As New XamlDisplayOptions With {.IsPreview = False, .ShowExceptionContent = showExceptionContent, .StartLoggingThread = False, .HasNavigation = hasNavigation, .ViewerVersion = viewerVersion}
        ' A supplied libCache is used as is, so its existing entries are reused rather than copied
        ' again.
        Return New XamlDisplay(libCache, schemaname, targetSchemaIsXamlString, Nothing, serviceManager, displayOptions, True)
    End Function

    Public Function GetFullXamlSchemaString(cache As clsCacheBase, schema As clsSchemaXAML, usertag As String, logger As ILogger) As String Implements IXamlParserService.GetFullXamlSchemaString
        ' Only the name is used: the bXAML of the object passed in is ignored and the cached
        ' schema of that name is expanded.
        Return GetFullXamlSchemaString(cache, schema.sName, usertag, logger)
    End Function

    ' Generates the full XAML string for the given schema by expanding all replacement vars
    Public Function GetFullXamlSchemaString(cache As clsCacheBase, schemaname As String, usertag As String, logger As ILogger) As String Implements IXamlParserService.GetFullXamlSchemaString
        'Create a replacer to resolve the replacement vars [pulls in User xaml tag etc]
        Dim replacer As IXamlReplacer = New RegexXamlReplacer(cache, usertag, Nothing, Nothing, Nothing)

        Dim schemas As Collections.ObjectModel.ObservableCollection(Of clsSchemaXAML) = cache.CachedSchemaXAML
        ' No schemas, an empty list and an unknown name all give an empty string rather than an
        ' exception.
        If schemas Is Nothing OrElse schemas.Count = 0 Then Return ""
        ' Case-insensitive, so "Main" and "MAIN" find the same schema; when several match, the
        ' first in collection order wins.
        Dim schema As clsSchemaXAML = schemas.FirstOrDefault(Function(x) x.sName.Equals(schemaname, StringComparison.OrdinalIgnoreCase))
        If schema Is Nothing Then Return ""
        Dim schemastring As String = schema.bXAML
        ' This replacer gets no DatakonfigProvider or XamlSchemaProvider, unlike the one built in
        ' ParseXamlSchemaLazy.
        Dim xamlresult As ReplaceResult = replacer.ReplaceAll(schemastring, 0, Nothing)
        Return xamlresult.Replacement
    End Function

    Private Function CreateLibraryCache(cacheBase As clsCacheBase, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True) As clsCache
        'Need a cache object to hold all the data that's used for parsing the XAML
        Dim winDisp As New WindowsDispatcherService
        ' Passes False where CreateLazyLibraryCache passes disableDiagramTimers.
        Dim resultCache As New clsCache(winDisp, False, 1000)

        CopyDataKonfigs(cacheBase, resultCache, allowWebsocketPush)
        CopyXAMLSchemas(cacheBase, resultCache)
        CopyImages(cacheBase, resultCache)
        CopyXNSystem(cacheBase, resultCache)

        'If the user wants to make websocket requests (only the X_NETVIEWER app uses this so far) then for the
        'generic tool library parser we don't want this type of functionality. Just want the code to echo the 
        'websocket calls for testing purposes.
        If socket Is Nothing Then
            InitialiseTracingWebsocketSender(resultCache)
        Else
            resultCache.WebsocketSender = New clsWebsocketSender(resultCache, socket, Nothing, Nothing)
            ' Same wiring as the lazy path except the last argument, which is True there.
            resultCache.WebsocketHandler = New clsWebsocketHandler(resultCache, socket, _Messenger, _Logger, False, False, False)

        End If

        ' Kept after the copy steps so resultCache already holds the copied schemas when it runs.
        If loadGlobalResources Then resultCache.CheckForGlobalResources()

        Return resultCache
    End Function

    ' Creates a new lib cache that sets up the structure and copies globals for a new schema parse.
    Public Function CreateLazyLibraryCache(cacheBase As clsCacheBase, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional disableDiagramTimers As Boolean = True) As clsCacheBase Implements IXamlParserService.CreateLazyLibraryCache
        'Need a cache object to hold all the data that's used for parsing the XAML
        Dim winDisp As New WindowsDispatcherService
        ' Copies only the "@xNetViewerDkNotFound" datakonfig and the "_GlobalResources" schema up
        ' front; the other datakonfigs and schemas are copied on demand by the providers in
        ' ParseXamlSchemaLazy. Images and XNSystem entries are still taken in full. From
        ' ParseXamlSchemaLazy, disableDiagramTimers is True only when hasNavigation is False.
        Dim resultCache As New clsCache(winDisp, disableDiagramTimers, 1000)

        CopyDataKonfigsLazy(cacheBase, resultCache, allowWebsocketPush)
        CopyXAMLSchemasLazy(cacheBase, resultCache)
        CopyImages(cacheBase, resultCache)
        CopyXNSystem(cacheBase, resultCache)

        'If the user wants to make websocket requests (only the X_NETVIEWER app uses this so far) then for the
        'generic tool library parser we don't want this type of functionality. Just want the code to echo the 
        'websocket calls for testing purposes.
        If socket Is Nothing Then
            InitialiseTracingWebsocketSender(resultCache)
        Else
            resultCache.WebsocketSender = New clsWebsocketSender(resultCache, socket, Nothing, Nothing)
            resultCache.WebsocketHandler = New clsWebsocketHandler(resultCache, socket, _Messenger, _Logger, False, False, True)

        End If

        If loadGlobalResources Then resultCache.CheckForGlobalResources()

        Return resultCache
    End Function

    Private Sub CopyDataKonfigs(cacheBase As clsCacheBase, resultCache As clsCache, Optional allowWebsocketPush As Boolean = False)
        'Copy datakonfigs - need to call constructor so need to do (de)serialization from JSON
        Dim datakonfigdeserial As String = JsonConvert.SerializeObject(cacheBase.NewDKCacheDictionary.Values)
        Dim dataKonfigsCopy As List(Of clsDataKonfig) = JsonConvert.DeserializeObject(Of List(Of clsDataKonfig))(datakonfigdeserial)

        'We also need to simulate initialising a viewer variable that's connected to a real viewer - otherwise we would
        'keep making websocket requests to the server to see if the datakonfig has been updated which is totally unnecessary
        'as we are the library window, not a real window.
        For Each datakonfig In dataKonfigsCopy
            If Not allowWebsocketPush Then datakonfig.ViewerVariable = True
            ' TryAdd keeps the first datakonfig for a given sName and silently drops any later one
            ' with the same name.
            resultCache.NewDKCacheDictionary.TryAdd(datakonfig.sName, datakonfig)
        Next
    End Sub

    Private Function FindInCacheOrCopyDatakonfig(cacheToCheck As clsCacheBase, cacheToCopyFrom As clsCacheBase, sName As String, Optional allowWebsocketPush As Boolean = False) As clsDataKonfig
        Dim datakonfig As clsDataKonfig = Nothing
        'Try and find the existing object in the first cache - if there simply return that
        If cacheToCheck.NewDKCacheDictionary.TryGetValue(sName, datakonfig) Then Return datakonfig
        'Otherwise - copy from source, store in first cache and return
        Dim copiedDatakonfig As clsDataKonfig = CopyDataKonfig(cacheToCopyFrom, sName, allowWebsocketPush)
        ' A name missing from the source is stored here as Nothing, so later lookups for that name
        ' return Nothing without checking the source again.
        cacheToCheck.NewDKCacheDictionary.TryAdd(sName, copiedDatakonfig)
        Return copiedDatakonfig
    End Function

    Private Function CopyDataKonfig(cacheBase As clsCacheBase, sName As String, Optional allowWebsocketPush As Boolean = False) As clsDataKonfig
        Dim sourceDatakonfig As clsDataKonfig = Nothing
        ' Returns Nothing when the name is absent; no copy is made.
        If Not cacheBase.NewDKCacheDictionary.TryGetValue(sName, sourceDatakonfig) Then Return Nothing
        Dim datakonfigdeserial As String = JsonConvert.SerializeObject(sourceDatakonfig)
        Dim datakonfigCopy As clsDataKonfig = JsonConvert.DeserializeObject(Of clsDataKonfig)(datakonfigdeserial)

        If Not allowWebsocketPush Then datakonfigCopy.ViewerVariable = True

        Return datakonfigCopy
    End Function

    Private Sub CopyDataKonfigsLazy(cacheBase As clsCacheBase, resultCache As clsCache, Optional allowWebsocketPush As Boolean = False)
        'Copy datakonfigs - need to call constructor so need to do (de)serialization from JSON
        Dim dkIds2Load As New List(Of String) From {"@xNetViewerDkNotFound"}
        Dim initDkList As New List(Of clsDataKonfig)

        For Each dkid89 As String In dkIds2Load
            Dim initDk89 As clsDataKonfig = Nothing
            If cacheBase.NewDKCacheDictionary.TryGetValue(dkid89, initDk89) Then
                initDkList.Add(initDk89)
            End If
        Next

        Dim datakonfigdeserial As String = JsonConvert.SerializeObject(initDkList)
        Dim dataKonfigsCopy As List(Of clsDataKonfig) = JsonConvert.DeserializeObject(Of List(Of clsDataKonfig))(datakonfigdeserial)

        'We also need to simulate initialising a viewer variable that's connected to a real viewer - otherwise we would
        'keep making websocket requests to the server to see if the datakonfig has been updated which is totally unnecessary
        'as we are the library window, not a real window.
        For Each datakonfig In dataKonfigsCopy
            If Not allowWebsocketPush Then datakonfig.ViewerVariable = True
            resultCache.NewDKCacheDictionary.TryAdd(datakonfig.sName, datakonfig)
        Next
    End Sub

    Private Sub CopyXAMLSchemas(cacheBase As clsCacheBase, resultCache As clsCache)
        Dim xamldeserial As String = JsonConvert.SerializeObject(cacheBase.CachedSchemaXAML)
        Dim xamlschemas As List(Of clsSchemaXAML) = JsonConvert.DeserializeObject(Of List(Of clsSchemaXAML))(xamldeserial)

        For Each xamlschema As clsSchemaXAML In xamlschemas
            ' Null entries from the source list are skipped rather than added.
            If xamlschema Is Nothing Then Continue For
            'We need to assume that there is no valid tag - so set the static value to 0
            'in case we have just copied the root XAML cache
            xamlschema.isStatic = 0
            resultCache.CachedSchemaXAML.Add(xamlschema)
        Next
    End Sub

    Private Function CopyXAMLSchema(cacheBase As clsCacheBase, schemaName As String) As clsSchemaXAML
        ' String = follows the project's Option Compare setting, unlike the OrdinalIgnoreCase
        ' lookup in GetFullXamlSchemaString, so a name can match there and not here.
        Dim sourceXamlSchema As clsSchemaXAML = cacheBase.CachedSchemaXAML.FirstOrDefault(Function(x) x.sName = schemaName)
        If sourceXamlSchema Is Nothing Then Return Nothing
        Dim xamldeserial As String = JsonConvert.SerializeObject(sourceXamlSchema)
        Dim xamlCopy As clsSchemaXAML = JsonConvert.DeserializeObject(Of clsSchemaXAML)(xamldeserial)

        'We need to assume that there is no valid tag - so set the static value to 0
        'in case we have just copied the root XAML cache
        If xamlCopy IsNot Nothing Then xamlCopy.isStatic = 0

        Return xamlCopy
    End Function

    ' Note only copy over the windows global resource schema here. The rest are resolved in the parse path.
    Private Sub CopyXAMLSchemasLazy(cacheBase As clsCacheBase, resultCache As clsCache)
        ' If the source has no "_GlobalResources" schema nothing is copied and the cache starts
        ' with no schemas.
        Dim lazyInits As New List(Of String) From {"_GlobalResources"}
        Dim initXamls As New List(Of clsSchemaXAML)

        For Each xLazy As String In lazyInits
            Dim initXaml As clsSchemaXAML = cacheBase.CachedSchemaXAML.FirstOrDefault(Function(x) x.sName = xLazy)
            If initXaml IsNot Nothing Then initXamls.Add(initXaml)
        Next

        Dim xamldeserial As String = JsonConvert.SerializeObject(initXamls)
        Dim xamlschemas As List(Of clsSchemaXAML) = JsonConvert.DeserializeObject(Of List(Of clsSchemaXAML))(xamldeserial)

        For Each xamlschema As clsSchemaXAML In xamlschemas
            If xamlschema Is Nothing Then Continue For
            'We need to assume that there is no valid tag - so set the static value to 0
            'in case we have just copied the root XAML cache
            xamlschema.isStatic = 0
            resultCache.CachedSchemaXAML.Add(xamlschema)
        Next
    End Sub

    Private Sub CopyImages(cacheBase As clsCacheBase, resultCache As clsCache)
        'We actually don't need to create a copy here - just use the existing cached image objects
        For Each Bild As clsBilder In cacheBase.CachedImages
            ' The same clsBilder instances are shared with the source cache, so a change to an
            ' image object shows in both caches.
            resultCache.CachedImages.Add(Bild)
        Next
    End Sub

    Private Sub CopyXNSystem(cacheBase As clsCacheBase, resultCache As clsCache)
        Dim xnSystemDeserial As String = JsonConvert.SerializeObject(cacheBase.CachedXNSystem)
        Dim xnSystemCopy As List(Of clsXNSystem) = JsonConvert.DeserializeObject(Of List(Of clsXNSystem))(xnSystemDeserial)
        For Each xnSys As clsXNSystem In xnSystemCopy
            If xnSys IsNot Nothing Then resultCache.CachedXNSystem.Add(xnSys)
        Next
    End Sub

    Private Sub InitialiseTracingWebsocketSender(resultCache As clsCache)
        Const useTracingWebsocketSender As Boolean = True

        'Now initialise a dummy class so that as the XAML gets parsed, the user can click on controls with the right
        'mouse button and we just get the resulting websocket command traced to the debug window - this is useful for
        'debugging and seeing what happens without having to run a network socket server.
        Dim tws As New TracingWebsocketSender(useTracingWebsocketSender)
        ' Only the sender is set; WebsocketHandler is not assigned on this path.
        resultCache.WebsocketSender = tws

    End Sub

    ''' <summary>
    ''' The check is repeated inside the lock, so the four prefixes are added at most once even when
    ''' several threads enter together; the flag is set only after all of them are added.
    ''' </summary>
    Private Shared Sub InitParserContext()
        'If the parser context has already been initialised then return
        If _ParserContextInitialised Then Return

        'Lock the parser context initialisation to prevent multiple threads from initialising it at the same time
        SyncLock _ParserContextLock
            'Check again if the parser context has been initialised, as it may have been initialised by another thread while we were waiting for the lock
            If _ParserContextInitialised Then Return

            'Add the required XML namespace URIs to the parser context
            _ParserContext.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
            _ParserContext.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
            _ParserContext.XmlnsDictionary.Add("SimonVis", "clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary")
            _ParserContext.XmlnsDictionary.Add("CommonControls", "clr-namespace:PelroVan.WPF.Controls;assembly=PelroVan.WPF")

            'Set the flag to indicate that the parser context has been initialised
            _ParserContextInitialised = True
        End SyncLock
    End Sub

End Class
