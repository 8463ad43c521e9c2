Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Opc.Ua
Imports Opc.Ua.Client
Imports SiMon_Classes
Imports SiMon_Common
Imports GarroDor.DB
Imports GarroDor.Instance
Imports SiMon_Logging
Imports SiMon_Compilation

''' <summary>
''' Loads the OPC client configuration from the database when OPC client use is switched on in the
''' cache. It keeps only the active entries in the cache and builds one OPCClient per entry, then
''' stops each of those clients on unload. Both steps run on a thread-pool task and catch and log
''' their own exceptions, so the host always receives success.
''' </summary>
Public Class IO_OPC_ClientModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Filled by CopiedLoad with one client per active config entry; CopiedUnLoad walks this same
    ''' collection to stop them.
    ''' </summary>
    ReadOnly _OPCClientCollection As New ObservableCollection(Of OPCClient)

    ReadOnly _HostModules As IHostModuleFactory

    Public Sub New(cacheinstance As clsCacheBase, hostModules As IHostModuleFactory)
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.IO_OPC_Client
        Me.InitOrderNumber = 17
        Me.ShutDownOrderNumber = 18
        Me.SystemName = "[OPC]"
        _HostModules = hostModules
    End Sub
    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property InitOrderNumber As Long
    Public Overrides Property ShutDownOrderNumber As Long
    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()
        Try
            Dim LokalerCache As clsCache = Me.HostCacheInstance
            Dim hostModules = _HostModules
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init")

            LokalerCache.ConfigOPCClient_Collect.Clear()
            ' Only a flag value of exactly 1 enables clients; any other value leaves the config
            ' collection empty and creates no clients.
            If LokalerCache.ConfigOPCClient_Active = 1 Then
                Call readConfig()
                For Each OPCClientEntry As clsConfigOPCClient In LokalerCache.ConfigOPCClient_Collect
                    ' The OPCClient constructor runs CreateSessionAsync up to its first Await,
                    ' including endpoint selection, so a slow endpoint delays this loop; a later
                    ' session failure is only logged by the client.
                    _OPCClientCollection.Add(New OPCClient(LokalerCache, hostModules, OPCClientEntry))
                Next
            End If
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try
            Call LogInfo($"{SystemName} Unloading...")

            'Nach und nach alle Clients beenden
            For Each _OPCClient As OPCClient In _OPCClientCollection
                ' Any exception from a client leaves the loop and goes to the catch below, where
                ' it is logged.
                _OPCClient.stopWork()
            Next
        Catch ex As Exception
            Call LogError(ex)
        End Try
    End Sub

    Private Sub readConfig()
        Try
            Dim _LocalCache As clsCache = Me.HostCacheInstance

            _LocalCache.ConfigOPCClient_Collect.Clear()
            Dim templist As ObservableCollection(Of clsConfigOPCClient) = _LocalCache.xNetDB.readConfigOPCClient()
            ' The cache collection is replaced by a new one holding only rows whose Aktiv is 1;
            ' for example, three rows with Aktiv 1, 0, 1 give two clients.
            _LocalCache.ConfigOPCClient_Collect = New ObservableCollection(Of clsConfigOPCClient)(templist.Where(Function(x) x.Aktiv = 1))
        Catch ex As Exception
            Call LogError(ex)
        End Try
    End Sub
    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub
#Region "IModule"
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        ' Any error inside CopiedLoad is logged there, so this always returns success.
        Await Task.Run(AddressOf CopiedLoad)

        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)

        Return SiMonModuleResult.success
    End Function
#End Region
End Class
