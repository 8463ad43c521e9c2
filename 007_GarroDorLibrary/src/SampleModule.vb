' Minimal module built on SiMonModuleBase: the constructor hands the cache to the base, and load
' and unload each run an empty private routine on the thread pool through Task.Run, then report
' success once it finishes.
Imports System.Threading
Imports System.Threading.Tasks
Imports SiMon_Classes
Partial Public Class SampleModule
    Inherits SiMonModuleBase
    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)

    End Sub


    ''' <summary>
    ''' Placeholder identity values required by the base class.
    ''' </summary>
    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.unknown
    Public Overrides Property SystemName As String = "XXX"

    Private Sub CopiedLoad()

    End Sub

    Private Sub CopiedUnLoad()

    End Sub

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Threading.Tasks.Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

End Class
