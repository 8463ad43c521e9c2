' Runs SNMP polling and writing for configured devices as a host module. Loading rereads the SNMP
' configuration from the database, keeps the entries whose Aktiv is 1, and builds one SNMPManager
' per entry; unloading stops each manager and empties the list. Each SNMPManager polls its read
' items on a timer through a background worker and hands each result, with the item's Faktor as
' divisor, to the NModbus converter module for storage. It also sends an SNMP Set to the device
' whenever a watched write data point raises ValueChanged.
Imports System.Net
Imports System.Threading.Tasks
Imports System.Collections.ObjectModel
Imports SiMon.Backend
Imports SiMon.Backend.Modules
Imports SiMon_Classes
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports System.ComponentModel
Imports System.Timers

Public Class IO_SNMPManagerModule
    Inherits SiMonModuleBase
    Private ReadOnly _HostModules As IHostModuleFactory
    ''' <summary>
    ''' Filled by CopiedLoad and emptied by CopiedUnLoad, so it holds the managers that are
    ''' currently polling.
    ''' </summary>
    Private ReadOnly _SNMPManagerCollection As New ObservableCollection(Of SNMPManager)

    Public Sub New(cacheinstance As clsCacheBase, hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        ModuleID = SiMonModuleID.IO_SNMPManager
        InitOrderNumber = 16
        ShutDownOrderNumber = 17
        SystemName = "[SNMP]"
        _HostModules = hostModules
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property InitOrderNumber As Long
    Public Overrides Property ShutDownOrderNumber As Long
    Public Overrides Property SystemName As String


    Private Sub CopiedLoad()
        Try
            Dim cache = HostCacheInstance
            Dim hostModules = _HostModules
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init")

            ' The collection is cleared before the active flag is checked, so while SNMP is
            ' switched off the cache holds no SNMP config entries.
            cache.ConfigSNMPManager_Collect.Clear()

            ' Only the value 1 enables SNMP; any other value skips manager creation but still logs
            ' the closing init message.
            If cache.ConfigSNMPManager_active = 1 Then
                modLogWrapperHost.LogDebugInfoFunctionName()

                'read Config from DB
                readConfig()

                For Each csnmpmanagerconfig As clsConfigSNMPManager In cache.ConfigSNMPManager_Collect
                    ' Each manager starts polling in its constructor. If one constructor throws,
                    ' such as on an unparsable address, the error is logged and later entries
                    ' still get a manager.
                    Try
                        Dim csnmpmanager = New SNMPManager(cache:=cache, hostModules:=hostModules, config:=csnmpmanagerconfig)
                        _SNMPManagerCollection.Add(csnmpmanager)
                    Catch ex As Exception
                        modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
                    End Try
                Next
            End If

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try
            LogInfo($"{SystemName} Unloading...")

            ' Each manager is stopped before the list is cleared, so no timer keeps polling for a
            ' manager that is no longer listed.
            For Each jobManager As SNMPManager In _SNMPManagerCollection
                jobManager.stopWork()
            Next
            _SNMPManagerCollection.Clear()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub readConfig()
        Try
            Dim cache = HostCacheInstance

            cache.ConfigSNMPManager_Collect.Clear()
            ' If this read throws, the catch below logs it and the collection stays cleared, so
            ' the load creates no managers.
            Dim coll As ObservableCollection(Of clsConfigSNMPManager) = cache.xNetDB.readConfigSNMP()
            ' The cache property gets a new collection instance holding only entries with Aktiv =
            ' 1.
            cache.ConfigSNMPManager_Collect = New ObservableCollection(Of clsConfigSNMPManager)(From loc As clsConfigSNMPManager
                                               In coll _
                                               Where loc.Aktiv = 1)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Shared Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Shared Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        ' The synchronous load runs on the thread pool; the token is not checked, and Success is
        ' returned because CopiedLoad logs its errors itself.
        Await Task.Run(Sub() CopiedLoad())
        Return SiMonModuleResult.Success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(Sub() CopiedUnLoad())
        Return SiMonModuleResult.Success
    End Function

End Class

''' <summary>
''' Polls and writes one SNMP device, using the endpoint, community and version taken from its
''' config entry.
''' </summary>
Public Class SNMPManager
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _HostModules As IHostModuleFactory
    Dim managerConfig As clsConfigSNMPManager
    Dim IPAddress As IPEndPoint
    Dim community As OctetString

    Dim readAllBGW As BackgroundWorker
    Dim readTimer As Timer


    Sub New(cache As clsCache, hostModules As IHostModuleFactory, config As clsConfigSNMPManager)
        _Cache = cache
        _HostModules = hostModules

        managerConfig = config
        ' IPAddress.Parse accepts only a literal IP address, not a host name.
        IPAddress = New IPEndPoint(System.Net.IPAddress.Parse(config.IPadresse), config.Port)
        community = New OctetString(config.Community)

        readAllBGW = New BackgroundWorker
        AddHandler readAllBGW.DoWork, AddressOf readAllDoWork

        readTimer = New Timer
        ' System.Timers.Timer takes the interval in milliseconds and throws for a value of zero or
        ' less, which makes the whole constructor fail.
        readTimer.Interval = config.Interval
        AddHandler readTimer.Elapsed, AddressOf readTimer_Elapsed
        readTimer.Start()
        ' Starts a first read pass at once instead of waiting a full interval.
        readTimer_Elapsed(readTimer, Nothing)

        ' Add watching for value changed events
        For Each item In managerConfig.WriteAddrs
            If item.DK IsNot Nothing Then
                AddHandler item.DK.ValueChanged, AddressOf WriteValue2IO
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unrecognised or empty Version string falls back to V1.
    ''' </summary>
    Private Function GetVersionCode() As VersionCode
        Select Case managerConfig.Version
            Case "V1"
                Return VersionCode.V1
            Case "V2"
                Return VersionCode.V2
            Case "V2U"
                Return VersionCode.V2U
            Case "V3"
                Return VersionCode.V3
            Case Else
                Return VersionCode.V1
        End Select
    End Function

    Public Sub WriteValue2IO(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try

            ' A sender that is not a clsDataKonfig throws here, and the error is logged by the
            ' catch below.
            Dim dk = CType(sender, clsDataKonfig)

            Dim matchingWriteAddrs = From loc In managerConfig.WriteAddrs _
                      Where loc.DKName = dk.sName

            ' Write items are matched by data point name, and only the first match is used when
            ' several share a name.
            If matchingWriteAddrs.Count = 0 Then Return

            Dim writeAddr = matchingWriteAddrs(0)

            Dim varColl As New List(Of Variable)
            Dim src As ISnmpData = Nothing

            ' The type is taken from the write item's data point, but the value is read from the
            ' sender.
            Select Case writeAddr.DK.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Integer
                    ' Integer is sent as an integer scaled by Faktor. The other types are sent as raw
                    ' bytes in machine byte order, or as text.
                    src = New Integer32(dk.lastvalueint(True, 1) * writeAddr.Faktor)
                Case clsDataKonfig.DataKonfigTyp._Bool
                    src = New OctetString(BitConverter.GetBytes(dk.lastvaluebool(True, 1)))
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    src = New OctetString(BitConverter.GetBytes(dk.lastvaluenumeric(True, 1) * writeAddr.Faktor))
                Case clsDataKonfig.DataKonfigTyp._String
                    src = New OctetString(dk.lastvaluetext(True, 1))
                Case Else
                    ' Every branch assigns a new object, so the check below always passes.
                    src = New [Null]
            End Select

            If src IsNot Nothing Then
                Dim s = New Variable(New ObjectIdentifier(writeAddr.Oid), src)
                varColl.Add(s)

                ' Uses the write item's own Timeout. An item Timeout of 0 means the manager's
                ' Timeout is used.
                Messenger.Set(GetVersionCode(), IPAddress, community, varColl, If(writeAddr.Timeout = 0, managerConfig.Timeout, writeAddr.Timeout))
            End If
        Catch ex As Exception
            ' Write errors, such as a timeout, are logged and not passed back to the code that
            ' raised ValueChanged.
            modLogWrapperHost.LogError(ex, False, False)
        End Try
    End Sub

    Public Sub WriteValues2DB(value As Variable, dk As clsDataKonfig, teiler As Integer)
        modLogWrapperHost.LogInfo($"SNMP has read {dk.sName}, value: {value}", False, False)

        Dim converterModule = CType(_HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule)
        ' The variable's data is passed as text, and teiler is passed through unchanged.
        converterModule.WriteValue2DB(dk, value.Data.ToString, teiler)
    End Sub

    Private Sub readAllDoWork()
        Try
            For Each ReadAddrs As clsConfigSNMPManagerItem In managerConfig.ReadAddrs

                If ReadAddrs.DK Is Nothing Then
                    Continue For
                End If

                ' The countdown spaces reads over timer ticks. With Cyclesinterval 3, a countdown
                ' of 3 becomes 2 and then 1 on two skipped ticks, and on the third tick it is
                ' reset to 3 and the item is read. An interval of 0 or 1 reads on every tick.
                If ReadAddrs.CycleCountDown > 1 Then
                    ReadAddrs.CycleCountDown -= 1
                    Continue For
                Else
                    ReadAddrs.CycleCountDown = ReadAddrs.Cyclesinterval
                End If

                Try
                    modLogWrapperHost.LogInfo($"SNMP try to read: {ReadAddrs.DKName}", False, False)
                    Dim results As IList(Of Variable)
                    Dim varColl As New List(Of Variable)
                    ' The request carries only the OID, so the device supplies the value.
                    varColl.Add(New Variable(New ObjectIdentifier(ReadAddrs.Oid), Nothing))

                    ' A per-item Timeout of 0 falls back to the manager's Timeout. An unanswered
                    ' request throws, and the catch below logs it and moves on to the next item.
                    results = Messenger.Get(GetVersionCode, IPAddress, community, varColl, If(ReadAddrs.Timeout = 0, managerConfig.Timeout, ReadAddrs.Timeout))

                    ' The first variable of the response is stored, with the item's Faktor as
                    ' divisor.
                    WriteValues2DB(results(0), ReadAddrs.DK, ReadAddrs.Faktor)
                Catch ex As Exception
                    modLogWrapperHost.LogError(ex, False, False)
                    modLogWrapperHost.LogInfo($"SNMP can not read: {ReadAddrs.Oid}. Check address configuration.", False, False)
                End Try
            Next
        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
        End Try
    End Sub

    Private Sub readTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' A tick that arrives while a pass is still running is dropped. Passes therefore never
        ' overlap, and the countdowns advance only on ticks that actually run a pass.
        If readAllBGW.IsBusy Then
            Return
        Else
            readAllBGW.RunWorkerAsync()
        End If
    End Sub

    Public Sub stopWork()
        ' Stops polling and detaches the write handlers, so changes to data points no longer reach
        ' this manager. A pass already running in the background worker goes on until its loop
        ' ends.
        readTimer.Stop()
        RemoveHandler readTimer.Elapsed, AddressOf readTimer_Elapsed
        readTimer.Dispose()
        For Each item In managerConfig.WriteAddrs
            If item.DK IsNot Nothing Then
                RemoveHandler item.DK.ValueChanged, AddressOf WriteValue2IO
            End If
        Next
    End Sub

End Class
