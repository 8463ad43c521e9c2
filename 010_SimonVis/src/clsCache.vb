Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports SiMon_Classes
Imports PelroVan.WPF.Business
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Services
Imports SiMon_Languages

''' <summary>
''' Viewer-side cache built on clsCacheBase. It keeps host log entries, creates the viewer's own
''' data configuration entries (all with ID -999) and registers them in the shared dictionary. It
''' also forwards activity logs and data configuration values to the host through WebsocketSender,
''' and loads global XAML resources from a cached schema.
''' </summary>
Public Class clsCache
    Inherits SiMon_Classes.clsCacheBase

    ''' <summary>
    ''' Schema name that CheckForCorrectStartupSchema uses when no start-up schema was given.
    ''' </summary>
    Private Const _FallBackSchemaName As String = "Main"

    Private _StartUpSchema As String
    Private _AutoConnect As String

    ''' <summary>
    ''' While True, the StartUpSchema setter ignores new values. It starts False, so assignments
    ''' take effect until the flag is raised.
    ''' </summary>
    Private _StartupSchemaHasBeenSet As Boolean = False


    Public Overrides ReadOnly Property SiMon_UDP_Sender_Port As String = "18977"

    ''' <summary>
    ''' Thread-safe queue, so producers and consumers of XAML debug text may run on different
    ''' threads.
    ''' </summary>
    Public ReadOnly Property XamlDebugLogs As BlockingCollection(Of String) = New BlockingCollection(Of String)

    Public Property DiagramDataStorage As clsDiagramDataStorage

    Public ReadOnly Property DispatcherService As IDispatcherService
    Public Property WebsocketHandler As IViewerWebsocketHandler
    Public Property WebsocketSender As IViewerWebsocketSender
    Public Property ProfileInformationService As IProfileInformationService
    Public Property LoggedInProfile As clsUserProfile
    ''' <summary>
    ''' "None" is the sentinel that DoActivityLogDKChange checks on UserName and TempUserName to
    ''' pick the log prefix.
    ''' </summary>
    Public Property ConfigUser As Int64 = 0
    Public Property UserName As String = "None"
    Public Property TempUserName As String = "None"
    Public Property UserXAMLTag As String = "NOUSERTAG"
    Public Property DataReceivedFromHost As Boolean = False
    Public Property DataReceivedFromHostReconnect As Boolean = False
    Public Property IsDebugFlagSet As Boolean = False

    ''' <summary>
    ''' The dispatcher is stored first, then DiagramDataStorage and ProfileInformationService
    ''' receive this instance. noDiagramDataStorageTimers is passed straight to the storage, and
    ''' hostLogLimit caps HostLogs, where 0 or less means no cap.
    ''' </summary>
    Public Sub New(dispatcherService As IDispatcherService, Optional noDiagramDataStorageTimers As Boolean = False, Optional hostLogLimit As Integer = 1000)
        _DispatcherService = dispatcherService
        DiagramDataStorage = New clsDiagramDataStorage(Me, noDiagramDataStorageTimers)
        Me.HostLogLimit = hostLogLimit
        ProfileInformationService = New ProfileInformationService(Me)
    End Sub

#Region "Arguments that control start up behaviour of the viewer"

    Public Property StartUpSchema As String
        Get
            Return _StartUpSchema
        End Get
        Set(value As String)

            ' Once the flag is set, later assignments are dropped silently and the first accepted
            ' value stays.
            If _StartupSchemaHasBeenSet = True Then
                Exit Property
            End If

            _StartUpSchema = value
        End Set
    End Property

    Public Property AutoConnect As String
        Get
            Return _AutoConnect
        End Get
        Set(value As String)
            _AutoConnect = value
            ' Raises change notification so bindings see the new value. StartUpSchema raises none.
            OnPropertyChanged("AutoConnect")
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Sends the message only when the logging-viewer entry exists and the active flag's last value
    ''' is exactly the string "1". Failures are logged and never reach the caller.
    ''' </summary>
    Public Overrides Sub TryDKLog(LogMessage As String)
        Try
            If xNetDKLoggingViewer IsNot Nothing Then
                If xNetDKLoggingViewerAktiv.LastValue = "1" Then
                    WebsocketSender.PostDKToWebsocket(xNetDKLoggingViewer, LogMessage, "")
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The entry is built on the calling thread. The list is changed only inside a dispatcher call
    ''' and under _HostLogLock, so additions and ClearHostLogMessages cannot interleave.
    ''' </summary>
    Public Overrides Sub AddHostLogMessage(logMessage As String, Optional timestamp As Date? = Nothing)
        Dim newHostLogEntry = New clsHostLogMessage(logMessage, timestamp, "")

        DispatcherService.Invoke(
            Sub()
                SyncLock _HostLogLock
                    Dim currentHostLogsCount = HostLogs.Count

                    ' The size check is taken before the add. A limit of 0 or below disables
                    ' trimming, and the removal count computed next is then ignored.
                    Dim hostLogLimitIsReached = HostLogLimit > 0 AndAlso currentHostLogsCount >= HostLogLimit

                    ' Example: limit 1000 with 1000 entries gives 1000 + 1 - 1000 = 1, so one
                    ' oldest entry goes and the count stays at 1000. If the limit was lowered to
                    ' 1000 while 1005 entries exist, 6 are removed.
                    Dim amountOfItemsToRemoveFromLog = currentHostLogsCount + 1 - HostLogLimit

                    'add new entry
                    HostLogs.Add(newHostLogEntry)

                    'remove oldest entries
                    If hostLogLimitIsReached Then
                        ' Index 0 holds the oldest entry because new entries are always appended
                        ' at the end.
                        For i = 0 To amountOfItemsToRemoveFromLog - 1
                            HostLogs.RemoveAt(0)
                        Next
                    End If
                End SyncLock
            End Sub)
    End Sub

    Public Overrides Sub ClearHostLogMessages()
        ' Uses the same dispatcher and lock as AddHostLogMessage, so clearing cannot overlap an
        ' add or a trim.
        DispatcherService.Invoke(
            Sub()
                SyncLock _HostLogLock
                    HostLogs.Clear()
                End SyncLock
            End Sub)
    End Sub

    Public Sub CheckForGlobalResources()
        Try
            ' The schema name is matched case-insensitively. Without such a schema the method
            ' returns with nothing changed.
            Dim globalResourcesSchema = CachedSchemaXAML.FirstOrDefault(Function(s) String.Equals(s.sName, "_GlobalResources", StringComparison.InvariantCultureIgnoreCase))
            If globalResourcesSchema Is Nothing Then
                Exit Sub
            End If

            If AppSettings._DebuggerVersion Then Logging.LogInfo(Resources.found_schema_for_global_resources)

            ' The schema stores only the inner resource elements. Wrapping them in a
            ' ResourceDictionary root that declares the WPF, XAML and SimonVis namespaces lets the
            ' fragment be parsed on its own.
            Dim stringFormat = "<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {0}
                </ResourceDictionary>"

            Dim fullxaml = String.Format(stringFormat, globalResourcesSchema.bXAML)
            Dim stream As Stream = New MemoryStream(Encoding.UTF8.GetBytes(fullxaml))

            Dim myResourceDictionary As ResourceDictionary = Nothing

            Try
                ' A parse error is logged here and leaves the dictionary Nothing, which leads to
                ' the "not parsed" branch below rather than aborting the method.
                Dim Obj = System.Windows.Markup.XamlReader.Load(stream)
                myResourceDictionary = TryCast(Obj, ResourceDictionary)
            Catch ex As Exception
                Logging.LogError(ex)
            End Try

            If myResourceDictionary IsNot Nothing Then

                If AppSettings._DebuggerVersion Then Logging.LogInfo(Resources.dictionary_successfully_parsed)

                ' An existing key is removed before adding, because Add would throw on a
                ' duplicate. Schema resources therefore override application resources with the
                ' same key.
                For Each key In myResourceDictionary.Keys
                    If Application.Current.Resources.Contains(key) Then
                        Application.Current.Resources.Remove(key)
                    End If

                    Application.Current.Resources.Add(key, myResourceDictionary(key))
                Next

                ' Diagnostic logging in this method happens only in the debugger version.
                If AppSettings._DebuggerVersion Then Logging.LogInfo(myResourceDictionary.Keys.Count & Resources.resources_added_successfully)
            Else
                If AppSettings._DebuggerVersion Then Logging.LogInfo(Resources.dictionary_not_successfully_parsed)
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Function DKInputChannels(DkName As String) As String
        Dim InputChannels As String = ""

        Try

            ' An empty result is replaced by the localized "no entry channels" text. Any exception
            ' yields the localized error text instead, so the caller always gets a displayable
            ' string.
            If String.IsNullOrEmpty(InputChannels) Then
                InputChannels = Resources.no_entry_channels
            End If

        Catch ex As Exception
            Logging.LogError(ex)
            InputChannels = Resources.error_determining_entry_channels
        End Try

        Return InputChannels
    End Function

    ''' <summary>
    ''' Starts image synchronisation without waiting for it. The continuation runs only if the task
    ''' faults and logs its exception, so failures do not go unobserved.
    ''' </summary>
    Public Overrides Sub CheckImageCreation()
        Try
            If CachedImages Is Nothing Then
                Exit Sub
            End If

            Dim imageDir = ImagePath
            Dim bildnameXNSystemPath = CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "tdb")?.WERTTEXT

            ' CreateDirectory does nothing if the folder exists, so the target is guaranteed
            ' before synchronising.
            Directory.CreateDirectory(imageDir)

            LocalImageHandler.SynchronizeCachedImages(imageDir, Me, WebsocketSender, New CancellationTokenSource().Token).ContinueWith(Sub(t) Logging.LogError(t.Exception), TaskContinuationOptions.OnlyOnFaulted)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached entry for sName and marks it with ToRefresh = 1. A null or empty name
    ''' returns Nothing. If an exception occurs, the result is whatever aDK held at that point.
    ''' </summary>
    Public Function AddToDataKCollIfNotExists(sName As String) As clsDataKonfig
        Dim aDK As clsDataKonfig = Nothing

        Try
            If String.IsNullOrEmpty(sName) Then
                Return Nothing
            End If

            If Not NewDKCacheDictionary.TryGetValue(sName, aDK) Then
                aDK = New clsDataKonfig
                ' A new entry with a positive ID is cached and flagged for refresh like an
                ' existing one. Otherwise a temporary numeric entry with value "0" is created and
                ' returned early, so it keeps ToRefresh = 0.
                If aDK.ID > 0 Then
                    DKCacheAdd(aDK, False)
                Else
                    aDK = AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)

                    Return aDK
                End If
            End If

            aDK.ToRefresh = 1

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        Return aDK
    End Function

    ''' <summary>
    ''' Builds a viewer-local entry with ID -999, no refresh and no history, and adds it to the
    ''' cache. If any step throws, the error is logged and Nothing is returned.
    ''' </summary>
    Public Overloads Function AddTempDataKonfig(Bez As String, sName As String, Value As String, Optional valtyp As clsDataKonfig.DataKonfigTyp = 0) As clsDataKonfig
        Dim tempaDK As New clsDataKonfig

        Try
            tempaDK.bez = Bez
            tempaDK.ID = -999
            tempaDK.sName = sName
            tempaDK.ToRefresh = 0
            tempaDK.history = 0

            ' The value goes into the store that matches the requested type. For a type not
            ' listed, no value is written and valuetyp keeps its default.
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    tempaDK.lastvaluebool(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    tempaDK.lastvalueint(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._String
                    tempaDK.lastvaluetext(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    tempaDK.lastvaluenumeric(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._String
                    tempaDK.lastvaluetext(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._String
                    tempaDK.lastvaluetext(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    tempaDK.lastvaluedatetime(True, 1) = Value
                    tempaDK.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
                Case Else
            End Select

            DKCacheAdd(tempaDK, False)
        Catch ex As Exception
            Logging.LogError(ex)
            tempaDK = Nothing
        End Try

        Return tempaDK
    End Function

    Public Overrides Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)

        Try
            ' Blocks on a modal prompt for the decryption password before importing. The password,
            ' the cache and its AES settings go to CacheImporter, which reads from DirPath.
            Dim decryptString = InputBox(Resources.please_enter_decrypt_password, Resources.decrypt_password)

            Dim Importer As New CacheImporter(Me, xNetAES, AES_Salt)
            Importer.StartImportFromFile(DirPath, DontEncrypt, decryptString, Nothing, "", Nothing)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expects WebsocketHandler to be set beforehand. If it is Nothing, the exception is logged and
    ''' every later step is skipped, including the event subscription.
    ''' </summary>
    Public Overrides Sub StartupFunction()
        Try

            ' Each required entry is looked up first and created only if missing, so host-provided
            ' entries take precedence. The created entries use ID -999, like AddTempDataKonfig.
            If Not NewDKCacheDictionary.TryGetValue("@HostStatus", xNetDKHostStatus) Then
                xNetDKHostStatus = New clsDataKonfig
                xNetDKHostStatus.ID = -999
                xNetDKHostStatus.ToRefresh = 0
                xNetDKHostStatus.history = 0
                xNetDKHostStatus.bez = "HostStatus"
                xNetDKHostStatus.sName = "@HostStatus"
                xNetDKHostStatus.lastvaluebool(True, 1) = Date.Now.Year
                xNetDKHostStatus.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                DKCacheAdd(xNetDKHostStatus, False)
            End If

            ' Host status is set to 1 whether the entry was found or just created.
            xNetDKHostStatus.LastValue = 1

            If Not NewDKCacheDictionary.TryGetValue("@USERNAME", xNetDKUserName) Then
                xNetDKUserName = New clsDataKonfig
                xNetDKUserName.ID = -999
                xNetDKUserName.ToRefresh = 0
                xNetDKUserName.history = 0
                xNetDKUserName.bez = "USERNAME"
                xNetDKUserName.sName = "@USERNAME"
                xNetDKUserName.lastvaluetext(True, 1) = UserName
                xNetDKUserName.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKUserName, False)
            End If

            If Not NewDKCacheDictionary.TryGetValue("@WSConnectionInformation", xNetDKWSConnectionInformation) Then
                xNetDKWSConnectionInformation = New clsDataKonfig
                xNetDKWSConnectionInformation.ID = -999
                xNetDKWSConnectionInformation.ToRefresh = 0
                xNetDKWSConnectionInformation.history = 0
                xNetDKWSConnectionInformation.bez = "WSConnectionInformation"
                xNetDKWSConnectionInformation.sName = "@WSConnectionInformation"
                xNetDKWSConnectionInformation.lastvaluetext(True, 1) = WebsocketHandler.GetConnectionInformation
                xNetDKWSConnectionInformation.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKWSConnectionInformation, False)
            End If

            ' These optional entries are only looked up. A missing name leaves the field without
            ' an entry, which callers such as TryDKLog check for.
            NewDKCacheDictionary.TryGetValue("@OnStartUp", xNetDKOnStartUp)
            NewDKCacheDictionary.TryGetValue("@LoggingViewerAktiv", xNetDKLoggingViewerAktiv)
            NewDKCacheDictionary.TryGetValue("@LoggingViewer", xNetDKLoggingViewer)

            NewDKCacheDictionary.TryGetValue("Push", xNetDKPush)
            NewDKCacheDictionary.TryGetValue("@xNetManualMacroInvoke", xNetDKManualMacroInvoke)

            NewDKCacheDictionary.TryGetValue("wetter_latitude", xNetDKWetterLat)
            NewDKCacheDictionary.TryGetValue("wetter_longitude", xNetDKWetterLong)

            NewDKCacheDictionary.TryGetValue("xNetDKSiMonAlert", xNetDKSiMonAlert)

            If xNetDKSiMonAlert Is Nothing Then
                xNetDKSiMonAlert = New clsDataKonfig
                xNetDKSiMonAlert.ID = -999
                xNetDKSiMonAlert.ToRefresh = 0
                xNetDKSiMonAlert.history = 0
                xNetDKSiMonAlert.bez = "viewer created variable"
                xNetDKSiMonAlert.sName = "xNetDKSiMonAlert"
                xNetDKSiMonAlert.lastvaluetext(True, 1) = ""
                xNetDKSiMonAlert.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKSiMonAlert, False)
            End If

            ' Each call adds another subscription, so calling this method twice makes every
            ' connection change run the handler twice.
            AddHandler WebsocketHandler.WebsocketConnectionChanged, AddressOf WebsocketHandler_ConnectionChanged

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps connected = True to host status 1 and False to 0, then refreshes the connection text.
    ''' It depends on StartupFunction having filled both entries.
    ''' </summary>
    Private Sub WebsocketHandler_ConnectionChanged(sender As Object, e As Boolean)
        Try
            If e = True Then
                xNetDKHostStatus.LastValue = 1
            Else
                xNetDKHostStatus.LastValue = 0
            End If

            xNetDKWSConnectionInformation.LastValue = WebsocketHandler.GetConnectionInformation
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Overrides Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
        Dim result As clsDataKonfig = Nothing

        ' With no dictionary the null-conditional gives Nothing, the comparison is not True, and
        ' the method returns Nothing like a missing key.
        If NewDKCacheDictionary?.TryGetValue(_sname, result) = True Then
            Return result
        End If

        Return Nothing
    End Function

    Public Overrides Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
        ' Every activity log goes to the host under the fixed name "@ActivityLog". The custom date
        ' is passed through unchanged.
        WebsocketSender.PostDKToWebsocket("@ActivityLog", _Wert, _CustomDate)
    End Sub

    Public Overrides Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
        ' A temporary user takes precedence over the logged-in user, and with neither set the
        ' change is attributed to Autostart. Example: both "None", entry Pump changing 0 to 1
        ' gives "U: Autostart Dp: Pump 0 -> 1".
        If TempUserName = "None" Then

            If UserName = "None" Then
                DoActivityLog("U: Autostart " & "Dp: " & _DKName & " " & _fromValue & " -> " & _toValue)
            Else
                DoActivityLog("U: " & UserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue)
            End If
        Else
            DoActivityLog("TempU: " & TempUserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue)
        End If
    End Sub

    ''' <summary>
    ''' Writes the backing field directly, so the fallback applies even when the setter's guard
    ''' would block it. A null, empty or whitespace schema becomes "Main".
    ''' </summary>
    Friend Sub CheckForCorrectStartupSchema()
        If Not String.IsNullOrWhiteSpace(_StartUpSchema) Then
            Return
        End If

        _StartUpSchema = _FallBackSchemaName
    End Sub

    Public Sub EnableDiagramStorageTimer()
        DiagramDataStorage.StartTimers()
    End Sub

    Public Sub DisableDiagramStorageTimer()
        DiagramDataStorage.StopTimers()
    End Sub

    ''' <summary>
    ''' Awaitable form of CheckImageCreation that honours the caller's token. Exceptions, including
    ''' those from awaiting the synchronisation, are logged here, so awaiting callers do not see
    ''' them.
    ''' </summary>
    Public Async Function SynchronizeCachedImages(token As CancellationToken) As Task
        Try
            If CachedImages Is Nothing Then
                Exit Function
            End If

            Dim imageDir = ImagePath
            Dim bildnameXNSystemPath = CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "tdb")?.WERTTEXT

            Directory.CreateDirectory(imageDir)

            Await LocalImageHandler.SynchronizeCachedImages(imageDir, Me, WebsocketSender, token)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

End Class
