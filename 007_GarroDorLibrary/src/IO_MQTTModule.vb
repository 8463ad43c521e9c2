' Builds and runs the MQTT broker connections for the host. LoadModuleAsync reloads the broker
' configurations from the database into the shared cache and creates one IO_MQTTBroker per entry.
' Every broker gets the token of a cancellation source owned by this module. UnloadModuleAsync
' cancels that source and then waits for all brokers to stop.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Threading.Tasks
Imports SiMon_Common.Extensions

Public Class IO_MQTTModule
    Inherits SiMonModuleBase

    Private ReadOnly _HostModules As IHostModuleFactory

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_MQTT
    Public Overrides Property InitOrderNumber As Int64 = 15
    Public Overrides Property ShutDownOrderNumber As Int64 = 16
    Public Overrides Property SystemName As String = "[MQTT]"

    Private MyCTS As CancellationTokenSource = Nothing
    Private IO_MQTTBroker_Collection As New ObservableCollection(Of IO_MQTTBroker)

    Public Sub New(cacheInstance As SiMon_Classes.clsCacheBase, hostModules As IHostModuleFactory)
        MyBase.New(cacheInstance)
        _HostModules = hostModules
    End Sub

    Private Sub readConfig()
        Try
            Dim cache As clsCache = HostCacheInstance

            ' Clearing first makes a repeated load replace the cached list instead of appending
            ' duplicates, and a Nothing result from the database leaves it empty.
            cache.ConfigMQTT_Collect.Clear()
            Dim rtn = cache.xNetDB.readConfigMQTTBroker
            If rtn IsNot Nothing Then
                cache.ConfigMQTT_Collect.AddRange(rtn)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Try
            Dim cache As clsCache = HostCacheInstance
            MyCTS = New Threading.CancellationTokenSource
            modLogWrapperHost.LogInfoForHostStartUpAndPush(String.Format("{0} init", SystemName))

            ' Emptied for the same reason, so brokers from an earlier load are not kept alongside
            ' new ones.
            IO_MQTTBroker_Collection.Clear()
            readConfig()

            For Each actBrokerconfig As SiMon_Classes.clsConfigMQTTBroker In cache.ConfigMQTT_Collect
                ' Brokers are created one at a time. An exception in any creation skips the rest,
                ' while brokers already added stay in the collection.
                Dim actResult = Await CreateMQTTBroker(actBrokerconfig, SystemName, MyCTS.Token)
                IO_MQTTBroker_Collection.Add(actResult)
            Next

            modLogWrapperHost.LogInfoForHostStartUpAndPush(String.Format("{0} init done", SystemName))
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
        ' Success is returned even when start-up failed, because the catch only logs.
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        LogInfo(String.Format("{0} Unloading...", SystemName))

        ' The ?. skips cancelling when no load has run yet. Cancelling before stopWorkAsync tells
        ' every broker to wind down at once.
        MyCTS?.Cancel()
        Dim allTasks As New List(Of Task)
        For Each actBroker In IO_MQTTBroker_Collection
            allTasks.Add(actBroker.stopWorkAsync())
        Next
        ' Racing against a 60000 ms delay caps the wait at 60 seconds. Brokers still stopping
        ' after that are no longer awaited, and ct is not used.
        Await Task.WhenAny(
            Task.WhenAll(allTasks),
            Task.Delay(60000)
        )
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' IO_MQTTBrokerの作成処理
    ''' </summary>
    Public Async Function CreateMQTTBroker(config As SiMon_Classes.clsConfigMQTTBroker, sysname As String, ctoken As CancellationToken) As Task(Of IO_MQTTBroker)
        Dim bCache As clsCache = HostCacheInstance
        Dim hModules = _HostModules
        Dim bNewBroker As IO_MQTTBroker = New IO_MQTTBroker(bCache, hModules, config, sysname, ctoken)
        ' Awaited here so callers only ever receive a broker whose InitializeObject has finished.
        Await bNewBroker.InitializeObject
        Return bNewBroker
    End Function

End Class
