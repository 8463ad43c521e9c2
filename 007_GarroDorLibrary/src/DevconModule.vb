' Holds a settings record of delays and flags for database stack execution, and a SiMon module
' registered under the Devcon ID. The module's load and unload run empty routines on the thread
' pool and return success. Its working member, DevConReconnect, launches a fixed batch script
' elevated through the shell, blocks until the script exits, and logs both the request and any
' exception through the host log wrapper.
Imports System.Threading
Imports SiMon_Classes

Public Class strctDBStackExecutionInfo
    Public WaitingForCancelDelayMS As Integer = 1000
    Public ConsumeLoopDelayMS As Integer = 10
    Public GroupData As Boolean = False
    Public GroupDelayMS As Integer = 10000
    Public UseExecuteBlocks As Boolean = False
End Class

Public Class DevconModule
    Inherits SiMonModuleBase

    Public Sub New(cacheinstance As clsCacheBase)
        ' The base constructor receives the cache first; only then are the module ID and system
        ' name assigned.
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.Devcon
        Me.SystemName = "[DEVCON]"
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID

    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()

    End Sub

    Private Sub CopiedUnLoad()

    End Sub

    Public Sub DevConReconnect(HWID As String)
        Try
            LogInfo("devcon -> " & HWID)
            Dim devconprocess As Process = Nothing
            Dim devconBatstartinfo As New ProcessStartInfo()
            With devconBatstartinfo
                ' If the script is missing, or the user declines the elevation prompt,
                ' Process.Start throws, and the outer Catch logs the exception.
                .FileName = "C:\ProgramData\SIMON\restart.bat"
                .Verb = "runas"
                .Arguments = ""
                .WindowStyle = ProcessWindowStyle.Normal
                ' The "runas" verb elevates only through the shell, and the shell path cannot
                ' redirect streams, so the script's output is not captured.
                .UseShellExecute = True
                .RedirectStandardOutput = False
            End With
            devconprocess = Process.Start(devconBatstartinfo)
            Try
                ' Waits for the whole restart.
                devconprocess.WaitForExit()
            Finally
                ' Finally releases the process handle even when waiting throws.
                devconprocess.Dispose()
            End Try
            devconprocess = Nothing
        Catch ex As System.Exception
            ' The exception is logged and not rethrown, so callers cannot tell whether the restart
            ' ran.
            LogError(ex)
        End Try

    End Sub

    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub
    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

#Region "Managment"

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await System.Threading.Tasks.Task.Run(Sub() CopiedUnLoad())
        Return SiMonModuleResult.success

    End Function

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await System.Threading.Tasks.Task.Run(Sub() CopiedLoad())
        Return SiMonModuleResult.success

    End Function

#End Region
End Class
