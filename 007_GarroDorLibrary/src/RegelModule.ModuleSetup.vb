' Holds the rule module's host wiring: the constructor keeps the module factory and the code
' compiler that the load and evaluation code use, and the properties keep the compiled rule type
' and instance, the compile errors and the background worker pool. LoadModuleAsync and
' UnloadModuleAsync run the synchronous load and unload routines on a thread-pool task and report
' success once they end, because those routines log their own failures instead of throwing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports SiMon_Classes
Imports SiMon_Compilation

''' <summary>
''' Executes the Regeln as a host-managed module. The module owns the compiled
''' objects and delegates invocation through ICodeCompiler.
''' </summary>
Partial Public Class RegelModule
    Inherits SiMonModuleBase

    Private ReadOnly _HostModules As IHostModuleFactory
    Private ReadOnly _CodeCompiler As ICodeCompiler

    Public Sub New(ByVal cacheinstance As clsCacheBase, hostModules As IHostModuleFactory, codeCompiler As ICodeCompiler)
        MyBase.New(cacheinstance)
        _HostModules = hostModules
        _CodeCompiler = codeCompiler
    End Sub

    Property RegelBWCounter As Integer = 0
    ''' <summary>
    ''' Workers are added from concurrent ValueChanged handlers, hence a thread-safe collection; the
    ''' shown code reuses entries and never removes them.
    ''' </summary>
    ReadOnly Property RegelList As New System.Collections.Concurrent.BlockingCollection(Of clsBWRegeln)
    ''' <summary>
    ''' Passed to CompileCode during load and then to every InvokeRegel call, together with
    ''' RegelClassObject.
    ''' </summary>
    Property RegelAssembly As Type

    Property RegelClassObject As Object
    Property RegelFehler As New ObservableCollection(Of String)

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.RegelnNew
    Public Overrides Property InitOrderNumber As Long = 5
    Public Overrides Property ShutDownOrderNumber As Long = 11
    Public Overrides Property SystemName As String = "[Regeln]"

    Public ReadOnly Property Mailing As MailingModule
        Get
            ' Resolved through the host factory on every access; load starts its timer.
            Return _HostModules.Modules_TryGetSingle(SiMonModuleID.Mailing)
        End Get
    End Property

    Public ReadOnly Property Macros As MacroModule
        Get
            Return _HostModules.Modules_TryGetSingle(SiMonModuleID.Macros)
        End Get
    End Property

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.Success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.Success
    End Function

End Class
