' Connects the host to Beckhoff controllers over TwinCAT ADS. On load, it reads the Beckhoff
' configuration from the database and builds one ClsBeckhoffRuntime per entry with a positive
' interval. It then copies each entry's interval onto that runtime's timer and starts it. On
' unload, it calls Quit on each runtime. Both steps run on the thread pool and catch their own
' exceptions, so the host is always told they succeeded.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports SiMon_Classes

Public Class IO_BeckhoffModule
    Inherits SiMonModuleBase

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_Beckhoff
    Public Overrides Property InitOrderNumber As Int64 = 13
    Public Overrides Property ShutDownOrderNumber As Int64 = 14
    Public Overrides Property SystemName As String = "[Beckhoff]"

    Private Structure BeckhoffModule
        Dim port As Integer
        Dim adsclient As TwinCAT.Ads.AdsClient
    End Structure

    Private myBeckhoffModulesR As New ObservableCollection(Of BeckhoffModule)
    Private myBeckhoffModulesW As New ObservableCollection(Of BeckhoffModule)
    Private myTimerReadFromBeckhoff As New System.Timers.Timer
    Private myBeckhoffInstances As New ObservableCollection(Of ClsBeckhoffRuntime)
    Private Const myTimerIntervalMS = 100

    Public Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    ''' <summary>
    ''' ReadConfig must run before the loop, because it rebuilds the list that the loop starts. If
    ''' one Start throws, the remaining instances are never started, and the error is only logged.
    ''' </summary>
    Private Sub CopiedLoad()

        Try
            LogInfoForHostStartupAndPush($"{Me.SystemName} init")

            ReadConfig()

            For Each m In myBeckhoffInstances
                m.MyTimer.Interval = m.interval
                m.Start()
            Next

            LogInfoForHostStartupAndPush($"{Me.SystemName} init done")

        Catch ex As Exception
            LogErrorForHostStartupAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' If one Quit throws, the instances after it in the list are not quit.
    ''' </summary>
    Private Sub CopiedUnLoad()

        Try

            'Quit Instances
            For Each m In myBeckhoffInstances
                m.Quit()
            Next
            'End Quit Instances

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub ReadConfig()

        Try

            Dim cache As clsCache = HostCacheInstance
            ' Clearing first stops a repeated load from adding a second set of runtimes next to
            ' the old ones.
            myBeckhoffInstances.Clear()
            Dim ct = cache.xNetDB.ReadConfigBeckhoffFromDB

            ' With no configuration, the list stays empty, so the load starts nothing and still
            ' ends normally.
            If ct Is Nothing Then
                LogError("Could not read beckhoff config from database")
                Exit Sub
            End If

            For Each bc In cache.xNetDB.ReadConfigBeckhoffFromDB

                ' An entry with an interval of 0 or less gets no runtime, so it is never polled.
                If bc.interval > 0 Then

                    'Create Instance
                    myBeckhoffInstances.Add(New ClsBeckhoffRuntime(cache, Me.SystemName) With {.BeckhoffNetId = bc.BeckhoffNetId,
                        .interval = bc.interval,
                        .sName = bc.sName,
                        .ReadCycle = bc.ReadCycle, .ReadGrp = bc.ReadGrp, .ReadOfs = bc.ReadOfs, .ReadPort = bc.ReadPort, .ReadBlock = bc.ReadBlock,
                        .WriteCycle = bc.WriteCycle, .WriteGrp = bc.WriteGrp, .WriteOfs = bc.WriteOfs, .WritePort = bc.WritePort, .WriteBlock = bc.WriteBlock})

                    LogInfo($"{Me.SystemName} Instance: {bc.BeckhoffNetId}")
                    LogInfo($"{Me.SystemName} Count Write: {bc.WriteBlock.Count}")
                    LogInfo($"{Me.SystemName} Count Read: {bc.ReadBlock.Count}")

                End If

            Next

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Shared Sub LogInfo(ByVal info As String)
        LogInfoAndPush(info, False)
    End Sub

    ''' <summary>
    ''' The message is wrapped in an Exception so that text errors go through the same
    ''' LogErrorAndPush path as real exceptions.
    ''' </summary>
    Private Shared Sub LogError(ByVal info As String)
        LogErrorAndPush(New Exception(info), False)
    End Sub

    Private Shared Sub LogError(ByVal ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' This always returns success, because CopiedLoad catches and logs every exception itself.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await Task.Run(AddressOf CopiedLoad)

        Return SiMonModuleResult.success

    End Function


    ''' <summary>
    ''' As with loading, failures inside CopiedUnLoad are only logged and never reach the caller.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await Task.Run(AddressOf CopiedUnLoad)

        Return SiMonModuleResult.success

    End Function


End Class
