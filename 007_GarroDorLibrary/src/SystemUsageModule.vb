' Samples this process's CPU usage on a timer and writes each sample to a database through the
' host cache. LoadModuleAsync runs CopiedLoad on a pool thread, which starts a repeating timer
' only when the cached interval is positive. Each tick awaits a half-second measurement in
' GetCpuUsageForProcess and stores the resulting percentage. UnloadModuleAsync runs CopiedUnLoad,
' which detaches and disposes that timer. Both entry points return success even when an exception
' was caught and logged.
Imports SiMon_Classes

Public Class SystemUsageModule
    Inherits SiMonModuleBase


    ''' <summary>
    ''' Stays Nothing when the interval is missing, zero or negative, so CopiedUnLoad then skips its
    ''' cleanup; it is reset to Nothing after unloading.
    ''' </summary>
    Private _CPUUsageTimer As System.Timers.Timer

    Public Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.SystemUsage
        Me.InitOrderNumber = 28
        Me.ShutDownOrderNumber = 23
        Me.SystemName = "[SYSTEM-USAGE]"
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID

    Public Overrides Property InitOrderNumber As Long

    Public Overrides Property ShutDownOrderNumber As Long

    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()
        Try
            Dim myHostCache As clsCache

            myHostCache = HostCacheInstance
            LogInfoForHostStartUpAndPush(String.Format("{0} init", Me.SystemName))

            If Not IsNothing(myHostCache.SystemUsageCPUUsageInterval) Then
                If myHostCache.SystemUsageCPUUsageInterval > 0 Then
                    ' The interval is in milliseconds, and the timer keeps firing Elapsed on a
                    ' pool thread each time it passes until stopped.
                    _CPUUsageTimer = New Timers.Timer(myHostCache.SystemUsageCPUUsageInterval)
                    AddHandler _CPUUsageTimer.Elapsed, AddressOf CPUUsageTimer_Elapsed
                    _CPUUsageTimer.Start()
                End If
            End If
            LogInfoForHostStartUpAndPush(String.Format("{0} init done", Me.SystemName))

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub
    Private Sub CopiedUnLoad()
        Try
            If Not IsNothing(_CPUUsageTimer) Then
                _CPUUsageTimer.Stop()
                ' The handler is detached before the timer is closed and disposed, and clearing
                ' the field lets a repeated unload skip this block.
                RemoveHandler _CPUUsageTimer.Elapsed, AddressOf CPUUsageTimer_Elapsed
                _CPUUsageTimer.Close()
                _CPUUsageTimer.Dispose()
                _CPUUsageTimer = Nothing
            End If
        Catch ex As Exception
            LogErrorAndPush(ex, False)
        End Try
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' As an Async Sub it is not awaited by the timer, so the Try must catch errors from both
    ''' measuring and writing; they are logged here instead of escaping the pool thread.
    ''' </summary>
    Private Async Sub CPUUsageTimer_Elapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim myhostcache As clsCache
        Dim lcpu As Double
        Try
            myhostcache = Me.HostCacheInstance

            lcpu = Await GetCpuUsageForProcess()

            ' The sample goes under the CPU-usage data key with that key's value type, timestamped
            ' by converting the date-time key's last value with CDate.
            Dim myret1 As Integer = myhostcache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(myhostcache.xNetDKCPUUsage,
                                                                       myhostcache.xNetDKCPUUsage.valuetyp,
                                                                       CDate(myhostcache.xNetDKDateTime.LastValue),
                                                                        0,
                                                                        0,
                                                                        lcpu,
                                                                        "",
                                                                        False,
                                                                        False,
                                                                        Nothing,
                                                                        DateTime.MinValue)
        Catch ex As Exception
            LogErrorAndPush(ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Measures the process's share of all processors over about 500 ms. For example, with 4
    ''' processors, 500 ms passed and 200 ms of CPU time used, 200 / (4 * 500) = 0.1, returned as
    ''' 10.
    ''' </summary>
    Private Async Function GetCpuUsageForProcess() As Task(Of Double)

        Dim startTime = DateTime.UtcNow
        Dim startCpuUsage = System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime
        Await Task.Delay(500)

        Dim endTime = DateTime.UtcNow
        Dim endCpuUsage = System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime
        Dim cpuUsedMs = (endCpuUsage - startCpuUsage).TotalMilliseconds
        Dim totalMsPassed = (endTime - startTime).TotalMilliseconds
        ' Dividing by the processor count makes full use of every core read as 100, not 100 per
        ' core.
        Dim cpuUsageTotal = cpuUsedMs / (Environment.ProcessorCount * totalMsPassed)
        Return cpuUsageTotal * 100

    End Function

End Class
