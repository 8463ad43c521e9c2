Imports NModbus
Imports SiMon_Classes

''' <summary>
''' Creates one NModbus_Master for every stored master configuration entry, with no filter on an
''' active flag. The master objects live until the module is unloaded.
''' </summary>
Public Class IO_NModBus_MasterModule
    Inherits SiMonModuleBase

    Private ReadOnly _HostModules As IHostModuleFactory

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_NModBus_Master
    ''' <summary>
    ''' The slave module uses 14 and 15, one below these values, so the two modules keep the
    ''' same relative order at startup and at shutdown.
    ''' </summary>
    Public Overrides Property InitOrderNumber As Long = 15
    Public Overrides Property ShutDownOrderNumber As Long = 16
    Public Overrides Property SystemName As String = "[Modbus master]"
    ''' <summary>
    ''' handles all task stopped in this class
    ''' </summary>
    Private MyCTS As Threading.CancellationTokenSource = Nothing
    ''' <summary>
    ''' collection for all modnbus master 
    ''' </summary>
    Private IO_NModBusMaster_Collection As New ObjectModel.ObservableCollection(Of NModbus_Master)

    Sub New(cacheinstance As clsCacheBase, hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        _HostModules = hostModules
    End Sub

    Private Sub readConfig()
        Try
            Dim LocalCache As clsCache = Me.HostCacheInstance
            ' If the database read below throws, this list stays cleared and no master is
            ' created; the error is only logged.
            LocalCache.ConfigNModBusMaster_Collect.Clear()
            LocalCache.ConfigNModBusMaster_Collect = LocalCache.xNetDB.readConfigModBusMaster(True)
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub

    Private Shared Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Shared Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Dim retVal As SiMonModuleResult

        Try
            Dim LocalCache As clsCache = Me.HostCacheInstance

            ' Its token is handed to every master created in this load and is cancelled on
            ' unload.
            Me.MyCTS = New Threading.CancellationTokenSource

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init")

            ' Clear all collections and lists
            Me.IO_NModBusMaster_Collection.Clear()

            If LocalCache.ConfigNModBusMaster_aktiv = 1 Then
                Me.readConfig()

                ' loop over all modbus devices
                For Each loConfig As clsConfigNModBusMaster In LocalCache.ConfigNModBusMaster_Collect
                    ' Masters are created one after another, each initialized before the next.
                    ' An exception ends the loop: earlier masters stay in the collection,
                    ' later entries get none.
                    Dim loNModbus_Master As NModbus_Master = Await CreateNModbus_Master(loConfig, Me.SystemName, Me.MyCTS.Token)

                    Me.IO_NModBusMaster_Collection.Add(loNModbus_Master)
                Next
            End If

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try

        ' Reported as success even when init threw; failures show only in the startup log.
        retVal = SiMonModuleResult.success

        Return retVal
    End Function

#Region "NModbus master"
    ''' <summary>
    ''' this stops everything and disposes the objects
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Dim retVal As SiMonModuleResult

        LogInfo($"{Me.SystemName} Unloading...")

        ' Null-conditional because unload can run without a prior load. Cancelling first
        ' signals every master's token before its stop is requested.
        Me.MyCTS?.Cancel()

        ' perform list
        Dim performShutDown As New List(Of Task)

        ' stop all timer operations
        For Each loNModbus_Master As NModbus_Master In Me.IO_NModBusMaster_Collection
            performShutDown.Add(loNModbus_Master.stopWorkAsync)
        Next

        ' wait for task be done with a timeout
        Await Task.WhenAny(
                    Task.WhenAll(performShutDown),
                    Task.Delay(60000))

        ' Reached when all stops finish or after 60000 ms, whichever comes first. Stops still
        ' running then are no longer awaited, and the result is success either way.
        retVal = SiMonModuleResult.success

        Return retVal
    End Function

    ''' <summary>
    ''' creatin of Objekt NModBus for operation master
    ''' </summary>
    ''' <param name="config">configuration of the NModbus master</param>
    ''' <param name="sysname">system name, used for logging</param>
    ''' <param name="ctoken">cancellation, used to stop task</param>
    Public Async Function CreateNModbus_Master(config As clsConfigNModBusMaster, sysname As String, ctoken As Threading.CancellationToken) As Task(Of NModbus_Master)
        Dim localcache As clsCache = Me.HostCacheInstance
        Dim hostingInstances As IHostModuleFactory = Me._HostModules
        Dim localNModbus_Master As New NModbus_Master(localcache, hostingInstances, config, sysname, ctoken)

        ' necessary because the object is initialized
        Await localNModbus_Master.InitializeObject()

        Return localNModbus_Master
    End Function
#End Region

End Class
