' Creates, loads, reloads, unloads and looks up host modules selected by a SiMonModuleID. Because
' that is a flags value, one call can name several modules at once. The load calls run
' asynchronously and take an optional CancellationToken; Nothing gives the default token, which
' never cancels.
Imports System.Threading
Public Interface IHostModuleFactory
    Sub Modules_PrepVars()
    Function CreateNewModules(ByVal idInput As SiMonModuleID) As IEnumerable(Of SiMonModuleBase)
    Function Modules_CallLoad(input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task
    Function Modules_CallReLoad(input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task
    Function Modules_CallUnLoad(input As SiMonModuleID, Optional ct As CancellationToken = Nothing) As Task
    Function Modules_TryGetList(input As SiMonModuleID, Optional createMissingModules As Boolean = True) As IEnumerable(Of SiMonModuleBase)
    Function Modules_TryGetSingle(input As SiMonModuleID) As SiMonModuleBase
End Interface
