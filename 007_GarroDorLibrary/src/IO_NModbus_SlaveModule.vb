Imports NModbus
Imports SiMon_Classes

''' <summary>
''' Creates one NModbus_Slave for each stored slave configuration entry whose Aktiv is not 0.
''' </summary>
Public Class IO_NModbus_SlaveModule
    Inherits SiMonModuleBase

    Private ReadOnly _HostModules As IHostModuleFactory

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_NModbus_Slave
    Public Overrides Property InitOrderNumber As Long = 14
    Public Overrides Property ShutDownOrderNumber As Long = 15
    Public Overrides Property SystemName As String = "[Modbus slave]"

#Region "nmodbus Slave"
    ''' <summary>
    ''' collection for all modnbus slave
    ''' </summary>
    Private IO_NModBusSlave_Collection As New ObjectModel.ObservableCollection(Of NModbus_Slave)

    Sub New(cacheinstance As clsCacheBase,
            hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        _HostModules = hostModules
    End Sub

    ''' <summary>
    ''' read configuration table , loop for all config and start operation
    ''' </summary>
    Private Sub CopiedLoad()
        ' write logs okay 
        Try
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init")

            ' adding collection for Modnbus
            Me.IO_NModBusSlave_Collection.Clear()

            ' get hosted instances
            Dim LocalCache As clsCache = Me.HostCacheInstance
            Dim LocalHostModules As IHostModuleFactory = Me._HostModules

            If LocalCache.ConfigNModBusSlave_aktiv = 1 Then
                ' reading configuration table 
                Me.readConfig()


                ' loop over all modbus devices
                For Each loConfig As clsConfigNModbusSlave In LocalCache.ConfigNModBusSlave_Collect
                    ' Only Aktiv = 0 skips an entry; any other value creates a slave.
                    If loConfig.Aktiv = 0 Then
                        Continue For
                    End If
                    Dim loNModbus_Slave As New NModbus_Slave(LocalCache, LocalHostModules, loConfig, Me.SystemName)
                    Me.IO_NModBusSlave_Collection.Add(loNModbus_Slave)
                Next
            End If

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init done")

        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' this stops everything and disposes the objects
    ''' </summary>
    Private Sub CopiedUnLoad()

        Try
            '=== stop all module here
            LogInfo($"{Me.SystemName} Unloading...")

            For Each loNModbus_Slave As NModbus_Slave In Me.IO_NModBusSlave_Collection
                ' Slaves stop one at a time with no time limit. An exception from one ends the
                ' loop, so the remaining slaves get no stop call, and it is only logged.
                loNModbus_Slave.stopWork()
            Next

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub readConfig()
        Try
            Dim LocalCache As clsCache = Me.HostCacheInstance
            ' The old list is not cleared first, so a failed read leaves the previous
            ' configuration in the cache and the load runs on it.
            LocalCache.ConfigNModBusSlave_Collect = LocalCache.xNetDB.readConfigModBusSlave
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

        ' CopiedLoad runs on a thread-pool thread; it logs and rethrows init errors, so a
        ' failed init is reported as fail.
        Try
            Await Task.Run(AddressOf Me.CopiedLoad)
            retVal = SiMonModuleResult.success
        Catch
            retVal = SiMonModuleResult.fail
        End Try

        Return retVal
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Dim retVal As SiMonModuleResult

        ' Errors are caught inside CopiedUnLoad, so unload always reports
        ' success.
        Await Task.Run(AddressOf Me.CopiedUnLoad)
        retVal = SiMonModuleResult.success

        Return retVal
    End Function

#End Region

End Class
