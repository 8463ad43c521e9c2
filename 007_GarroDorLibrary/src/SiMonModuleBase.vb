' Abstract base for host modules. Subclasses supply async load and unload plus an ID and system
' name. The base gives each instance a new Guid, keeps the cache it is given and, when that cache
' is a clsCache, adds the instance to its CreatedModules list. Ordering and dependency settings
' default to 1 and dependent and may be overridden.
Imports SiMon_Classes
''' <summary>
''' <see cref="SiMon_Classes.clsCacheBase"/>
''' </summary>
Public MustInherit Class SiMonModuleBase

    Public MustOverride Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)

    Public MustOverride Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)

    Public MustOverride Property ModuleID As SiMonModuleID
    Public MustOverride Property SystemName As String

    Public Property MyGUID As Guid = GuidGen()
    Public Property CacheInstance As clsCacheBase
    Public Property HostCacheInstance As clsCache
    Public Overridable Property InitOrderNumber As Long = 1
    Public Overridable Property InitDependency As SiMonModuleDependencyMode = SiMonModuleDependencyMode.dependent
    Public Overridable Property ShutDownOrderNumber As Long = 1
    Public Overridable Property ShutDownDependency As SiMonModuleDependencyMode = SiMonModuleDependencyMode.dependent
    ''' <summary>
    ''' Being private, this cannot be chained to by derived classes, so each must pass a cache.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new instance and configures the Guid for all of the modules. Also adds it to the CreatedInstances in the cache
    ''' </summary>
    ''' <param name="cacheinstance"></param>
    Public Sub New(cacheinstance As clsCacheBase)
        Me.CacheInstance = cacheinstance
        LogInfo($"Creating New Moduleinstance for: {Me.GetType.Name}", False, False)
        ' A Nothing or any other clsCacheBase fails this test, leaving HostCacheInstance Nothing
        ' and the module unregistered.
        If TypeOf cacheinstance Is clsCache Then
            Me.HostCacheInstance = DirectCast(cacheinstance, clsCache)
            Me.HostCacheInstance.CreatedModules.Add(Me)
        End If
    End Sub

    Private Shared GuidLock As New Object
    Private Shared Function GuidGen() As Guid
        SyncLock GuidLock
            Return Guid.NewGuid()
        End SyncLock
    End Function
End Class
