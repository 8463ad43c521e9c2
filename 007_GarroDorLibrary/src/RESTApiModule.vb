' Loads the REST API configuration as a host module: on load, it reads the API class and method
' settings from the database into the shared host cache, and on unload it only logs. Both run on
' the thread pool and report a module result to the host. The private helpers look up a Windows
' service by exact name to check whether it is installed and running, start it and wait for it, or
' stop it. On other platforms they treat the service as not installed.
Imports System.ServiceProcess
Public Class RESTApiModule
    Inherits SiMonModuleBase

    Private ReadOnly ApiServiceName As String

    Public Sub New(ByVal cacheinstance As SiMon_Classes.clsCacheBase)
        MyBase.New(cacheinstance)

        ' SystemName prefixes every log line and exception message this module writes.
        ModuleID = SiMonModuleID.RESTApi
        InitOrderNumber = 29
        ShutDownOrderNumber = 20
        SystemName = "[RESTAPI]"
        ' Compared with each service's ServiceName through String.Equals, which is an exact,
        ' case-sensitive match.
        ApiServiceName = "SiMon_REST_API"
    End Sub
    Public Overrides Property ModuleID As SiMonModuleID

    Public Overrides Property InitOrderNumber As Long

    Public Overrides Property ShutDownOrderNumber As Long

    Public Overrides Property SystemName As String


    <System.Diagnostics.CodeAnalysis.SuppressMessage("Usage", "VSTHRD110:Observe result of async calls", Justification:="<Pending>")>
    Private Sub CopiedLoad()
        Try

            LogInfoForHostStartUpAndPush($"{SystemName} init")

            ReadApiConfigFromDB()

            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
            ' A database failure is logged twice, once in ReadApiConfigFromDB and once here,
            ' before it reaches LoadModuleAsync.
            Throw
        End Try
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Usage", "VSTHRD110:Observe result of async calls", Justification:="<Pending>")>
    Private Sub CopiedUnLoad()
        Try
            LogInfo($"{SystemName} unloading...")

        Catch ex As Exception
            ' Errors are swallowed after logging, so unloading cannot fail.
            LogError(ex)
        End Try
    End Sub

    Private Sub ReadApiConfigFromDB()
        Try
            With HostCacheInstance
                ' Clear empties the old collection object before the reference is replaced, so any
                ' other holder of that object sees it empty. If the method read throws, the class
                ' collection is already replaced and the method collection is left cleared.
                .ConfigApiClass_Collect.Clear()
                .ConfigApiClass_Collect = .xNetDB.readConfigApiClassFromDB

                .ConfigApiMethod_Collect.Clear()
                .ConfigApiMethod_Collect = .xNetDB.readConfigApiMethodFromDB
            End With

        Catch ex As Exception
            ' The error is logged and rethrown, so CopiedLoad does not log "init done" after a failed
            ' DB read.
            LogErrorForHostStartUpAndPush(ex)
            Throw
        End Try
    End Sub

    Private Sub StartAPIService()
        ' Off Windows this check returns False, so the start path below only ever runs on Windows.
        If Not IsAPIServiceInstalled() Then
            LogInfo($"{SystemName} API Service not installed")
            Throw New Exception($"{SystemName} API Service not installed")
        End If

        If Not IsAPIServiceRunning() Then

            If Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then

                ' Each GetAPIService call enumerates the services again and returns a new
                ' controller.
                GetAPIService.Start()
                ' If the status is not reached within 10 seconds, WaitForStatus throws a timeout
                ' exception instead of falling through to the check below.
                GetAPIService.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 10))

            End If

            If Not IsAPIServiceRunning() Then
                LogInfo($"{SystemName} cannot start API Service")
                Throw New Exception($"{SystemName} cannont start API Service")
            End If
        End If
    End Sub

    Private Sub StopAPIService()
        If Not IsAPIServiceInstalled() Then
            LogInfo($"{SystemName} API Service not installed")
            Throw New Exception($"{SystemName} API Service not installed")
        End If

        If Not Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then Return

        If IsAPIServiceRunning() Then
            If GetAPIService.CanStop Then
                ' Unlike the start path, this does not wait for the service to reach Stopped.
                GetAPIService.Stop()
            End If
        End If
    End Sub

    Private Function IsAPIServiceInstalled() As Boolean

        If Not Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then Return False

        Return ServiceController.GetServices.Any(Function(x) x.ServiceName.Equals(ApiServiceName))
    End Function

    Private Function IsAPIServiceRunning() As Boolean

        If Not Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then Return False

        ' Callers check IsAPIServiceInstalled first, so the lookup is expected to find the
        ' service.
        Dim xAPIService = ServiceController.GetServices.FirstOrDefault(Function(x) x.ServiceName.Equals(ApiServiceName))

        Return xAPIService.Status = ServiceProcess.ServiceControllerStatus.Running
    End Function

    Private Function GetAPIService() As ServiceController

        ' Returns Nothing when no service has that name.
        Return ServiceController.GetServices.FirstOrDefault(Function(x) x.ServiceName.Equals(ApiServiceName))

    End Function

    Private Sub LogInfo(ByVal info As String)

        modLogWrapperHost.LogInfoAndPush(info, False)

    End Sub

    Private Sub LogError(ByVal ex As Exception)

        modLogWrapperHost.LogErrorAndPush(ex, False)

    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        ' CopiedLoad logs and rethrows its exceptions, so a failed load is reported as fail,
        ' which HostService logs, and the modules after it still load.
        Try
            ' The synchronous database read runs off the caller's thread. The cancellation token
            ' is not passed on.
            Await Task.Run(Sub() CopiedLoad())
        Catch
            Return SiMonModuleResult.fail
        End Try

        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(Sub() CopiedUnLoad())

        ' Reports success unconditionally, since CopiedUnLoad never throws.
        Return SiMonModuleResult.success
    End Function

End Class
