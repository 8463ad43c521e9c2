' Runs user macros: it compiles all active macros and templates into one assembly, binds each
' macro to the data configuration objects (DKs) that trigger it, and executes triggered macros on
' pooled background workers. InitAssembly collects trigger and input/output entries from template
' and macro metadata or from legacy comment headers and parameter names, compiles, and then calls
' RegisterMacroTriggersAfterCompilation. A DK value change then reaches HandleMacroDKTrigger,
' which reserves or creates a worker; MacroBW_DoWork calls MacroAuswerten, which runs the compiled
' entry point. Reloads and unloading must call UnbindAllMacros first, so that a rebuild does not
' leave handlers bound twice.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading
Imports RestSharp.Extensions
Imports SiMon_Classes
Imports SiMon_Compilation
Imports SIMON

Public Class MacroModule
    Inherits SiMonModuleBase
    Public macroBWCounter As Integer = 0
    ''' <summary>
    ''' Pool of macro workers shared by all triggers. FindAndStartBackgroundWorker only adds to it
    ''' and reuses idle entries, so it grows to the largest number of macros that ran at the same
    ''' time.
    ''' </summary>
    Public macroList As New BlockingCollection(Of clsSiMonMFRBackgroundWorker)

    ''' <summary>
    ''' Set by InitAssembly after a successful compile. Passed with MacroClassObject to every
    ''' invoke, Initialize and Dispose call on the code compiler.
    ''' </summary>
    Public MacroAssembly As Type
    Public MacroClassObject As Object
    Public MacroFehler As New ObservableCollection(Of String)

    Private ReadOnly _CodeCompiler As ICodeCompiler
    Private ReadOnly _DbHandler As IDBHandler
    Private ReadOnly _HostCultureService As IHostCultureService

    Public Sub New(cacheinstance As clsCacheBase, codeCompiler As ICodeCompiler, dbHandler As IDBHandler, hostCultureService As IHostCultureService)
        MyBase.New(cacheinstance)
        _CodeCompiler = codeCompiler
        _DbHandler = dbHandler
        _HostCultureService = hostCultureService
    End Sub

    Public Overrides Property ModuleID() As SiMonModuleID = SiMonModuleID.Macros
    Public Overrides Property InitOrderNumber() As Long = 7
    Public Overrides Property ShutDownOrderNumber() As Long = 13
    Public Overrides Property SystemName As String = "[Macros]"

    ''' <summary>
    ''' Workers that are currently running, mapped to the name of the macro they run. Its Count is
    ''' written to the worker-count DK after each start and completion. Access goes through
    ''' BWDictLock because workers complete on other threads.
    ''' </summary>
    Private BWDictionary As New Dictionary(Of clsSiMonMFRBackgroundWorker, String)
    Private BWDictLock As Object = New Object()

    ''' <summary>
    ''' Runs CopiedInit on the thread pool. It reports success whatever happens, because CopiedInit
    ''' catches and logs its own exceptions.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedInit)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Runs CopiedUnLoad on the thread pool and reports success, since failures are only logged
    ''' inside it.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' The cache handlers are subscribed before InitAssembly. A cancel, reload, manual invoke or
    ''' new DK that arrives during startup is therefore handled by this module. An exception in
    ''' InitAssembly is logged as a startup error and leaves the handlers bound.
    ''' </summary>
    Private Sub CopiedInit()
        Try
            Dim cache = MyBase.HostCacheInstance
            LogInfoForHostStartUpAndPush($"{SystemName} init")

            AddHandler cache.xNetDKCancelMacros.ValueChanged, AddressOf xNetDKCancelMacros_ValueChanged
            AddHandler cache.xNetDKCancelSingleMacro.ValueChanged, AddressOf xNetDKCancelSingleMacro_ValueChanged
            AddHandler cache.xNetDKManualMacroInvoke.ValueChanged, AddressOf xNetDKManualMacroInvoke_ValueChanged
            AddHandler cache.NewDKCacheDictionary.CollectionChanged, AddressOf xNetDKCacheDictionary_CollectionChanged
            AddHandler cache.xNetDKReloadMacros.ValueChanged, AddressOf xNetDKReloadMacros_ValueChanged

            InitAssembly()

            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogInfoForHostStartUpAndPush($"{SystemName} -> EXCEPTION ON INIT: " & ex.Message)
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Macros are unbound and cancelled before the cache handlers are removed and before Dispose
    ''' runs on the compiled macro class. Running or newly triggered macros therefore cannot use the
    ''' class object after it is disposed.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            Dim cache = MyBase.HostCacheInstance

            LogInfo($"{SystemName} Unloading...")
            UnbindAllMacros()
            RemoveHandler cache.xNetDKCancelMacros.ValueChanged, AddressOf xNetDKCancelMacros_ValueChanged
            RemoveHandler cache.xNetDKCancelSingleMacro.ValueChanged, AddressOf xNetDKCancelSingleMacro_ValueChanged
            RemoveHandler cache.xNetDKManualMacroInvoke.ValueChanged, AddressOf xNetDKManualMacroInvoke_ValueChanged
            RemoveHandler cache.NewDKCacheDictionary.CollectionChanged, AddressOf xNetDKCacheDictionary_CollectionChanged
            RemoveHandler cache.xNetDKReloadMacros.ValueChanged, AddressOf xNetDKReloadMacros_ValueChanged
            LogInfo($"{SystemName} Trying to call Dispose-Function")
            _CodeCompiler.InvokeDispose(MacroAssembly, MacroClassObject)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


#Region "MACROs"

    ''' <summary>
    ''' A trigger name that starts with "?" is a regular expression. For example, "?Tank.*" matches
    ''' every DK whose name matches "Tank.*".
    ''' </summary>
    Function TriggerIsRegex(input As String) As Boolean
        Return input.StartsWith("?"c)
    End Function

    ''' <summary>
    ''' Removes the leading "?" marker. Callers use it only after TriggerIsRegex returned True.
    ''' </summary>
    Function GetTriggerRegex(input As String) As String
        Return input.Substring(1)
    End Function

    ' Function to bind the trigger of a macro to the Valuechanged-event of a DataKonfig
    Sub RegisterTrigger(macro As clsMacro, dk As clsDataKonfig)
        ' Null macro or DK is ignored. Macro events are enabled first, then the DK's ValueChanged
        ' is bound to the macro's RaiseMacroEvent. HandleMacroDKTrigger is attached to MacroEvent
        ' by RegisterMacroForTriggers. Calling this twice for the same pair binds the handler
        ' twice.
        If IsNothing(macro) Then Exit Sub
        If IsNothing(dk) Then Exit Sub
        RegisterMacroForTriggers(macro)
        AddHandler dk.ValueChanged, AddressOf macro.RaiseMacroEvent
        Trace.TraceInformation($"Registered trigger {dk.sName} for macro: {macro.sName} (dk-guid: {dk.RuntimeGuid})")
    End Sub

    ' This function is used to stop macros from triggering any long running macros. The function should be called after every macro reload, as well as after a xNetDK stopps working the assembly macro
    Sub UnregisterTrigger(macro As clsMacro, dk As clsDataKonfig, Optional deregisterMacroTriggerIfNeeded As Boolean = True)
        ' Removes the DK binding and marks the macro's metadata entry with the same name as no
        ' longer a trigger. Macro events are switched off only when no trigger entry remains.
        ' UnbindAllMacros passes False, so macro events stay as UnregisterMacroForTriggers left
        ' them.
        If IsNothing(macro) Then Exit Sub
        If IsNothing(dk) Then Exit Sub
        RemoveHandler dk.ValueChanged, AddressOf macro.RaiseMacroEvent
        ' Compared by exact name. A regex entry such as "?A.*" is not equal to a concrete DK name,
        ' so this lookup does not find it.
        Dim outofmacroTriggerDK = macro.UsedInputAndTriggerDKs.FirstOrDefault(Function(x) x.SName = dk.sName)
        If Not IsNothing(outofmacroTriggerDK) Then
            outofmacroTriggerDK.IsTrigger = False
        End If
        If deregisterMacroTriggerIfNeeded AndAlso Not macro.UsedInputAndTriggerDKs.Any(Function(x) x.IsTrigger) Then
            UnregisterMacroForTriggers(macro)
            Trace.TraceInformation($"Unregistered trigger {dk.sName} for macro: {macro.sName}")
        End If
    End Sub

    ' Function to enable macro-events (thus allowing macros to trigger others on valuechanged)
    Private Sub RegisterMacroForTriggers(macro As clsMacro)
        ' The registeredForTrigger flag makes this idempotent. RegisterTrigger calls it once per
        ' bound DK, and without the guard HandleMacroDKTrigger would be attached once per trigger
        ' and run the macro several times per event.
        If macro.registeredForTrigger Then Exit Sub
        ' 1. bind macro event
        AddHandler macro.MacroEvent, AddressOf HandleMacroDKTrigger

        ' 2. turn on switch
        macro.registeredForTrigger = True
        Trace.TraceInformation($"Enabled macro-events for macro: {macro.sName}")
    End Sub

    ' Function to disable macro-events (thus disabling macros from triggering others on valuechanged)
    Sub UnregisterMacroForTriggers(macro As clsMacro)
        ' 1. un-bind macro event
        RemoveHandler macro.MacroEvent, AddressOf HandleMacroDKTrigger

        ' 2. turn off switch
        macro.registeredForTrigger = False
        ' The flag is cleared unconditionally, so a later RegisterMacroForTriggers binds the
        ' handler again.
        Trace.TraceInformation($"Disabled macro-events for macro: {macro.sName}")
    End Sub


    ''' <summary>
    ''' Any value change of the cancel-all DK cancels every running macro. The new value itself is
    ''' not inspected.
    ''' </summary>
    Private Sub xNetDKCancelMacros_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Dim cache = MyBase.HostCacheInstance
            cache.DBWCancelMacros()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The DK value carries a JSON reload payload. An empty value or a payload that deserializes to
    ''' Nothing is ignored. Otherwise the full unbind, optional reload and recompile runs
    ''' synchronously in this handler.
    ''' </summary>
    Private Sub xNetDKReloadMacros_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Dim b = CType(sender, clsDataKonfig)

            If String.IsNullOrEmpty(b.LastValue) Then
                Exit Sub
            End If

            Dim payload = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsMacroAssemblyInitPayload)(b.LastValue)
            If IsNothing(payload) Then Exit Sub

            ReloadFromPayload(payload)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new LastValue of the DK is passed to the cache as the identifier of the single macro to
    ''' cancel.
    ''' </summary>
    Private Sub xNetDKCancelSingleMacro_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Dim b = CType(sender, clsDataKonfig)
            Dim cache = MyBase.HostCacheInstance
            cache.DBWCancelSingleMacro(b.LastValue)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Binds triggers for DKs that appear after startup. Only Add actions are handled, and the new
    ''' items are expected to be name/DK pairs. Each new DK is tested against the trigger entries of
    ''' every active macro, first by exact name and then as a regex. Each match goes to the cache's
    ''' DBWregisterMacroTrigger.
    ''' </summary>
    Private Sub xNetDKCacheDictionary_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Try
            If Not e.Action = NotifyCollectionChangedAction.Add Then
                Exit Sub
            End If

            Dim cache = MyBase.HostCacheInstance

            Dim newDKs = e.NewItems.Cast(Of KeyValuePair(Of String, clsDataKonfig))().Select(Function(item) item.Value)
            For Each DK In newDKs
                Dim activeMacros = cache.CachedMacros.Where(Function(mac) mac.istAktiv = 1)

                Dim macrosWithMatchedTrigger = New List(Of clsMacro)
                For Each activeMacro In activeMacros
                    Dim triggerAnDKs = activeMacro.UsedInputAndTriggerDKs.Where(Function(dkmd) dkmd.IsTrigger)

                    ' case 1) plaintext-trigger
                    Dim triggerAnDKnames = From tAnD In triggerAnDKs Select tAnD.SName
                    If triggerAnDKnames.Contains(DK.sName) Then
                        macrosWithMatchedTrigger.Add(activeMacro)
                        ' An exact name match already qualifies this macro, so its regex triggers
                        ' are not evaluated.
                        Continue For
                    End If

                    ' case 2) regex-trigger
                    Dim regexTriggerDKs = triggerAnDKs.Where(Function(x) TriggerIsRegex(x.SName))
                    For Each regexTrigger In regexTriggerDKs
                        Dim pattern = GetTriggerRegex(regexTrigger.SName)
                        ' Matches comes from the imported RestSharp extensions and tests the DK
                        ' name against the pattern without the "?" marker.
                        If DK.sName.Matches(pattern) Then
                            macrosWithMatchedTrigger.Add(activeMacro)
                        Else
                            ' no match
                        End If
                    Next

                Next

                For Each macroToTrigger In macrosWithMatchedTrigger
                    cache.DBWregisterMacroTrigger(DK, macroToTrigger, False)
                Next

            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The DK value is an encrypted JSON instruction. The AES helper is created on first use from
    ''' the cache's class-level pass and salt. Every manual invoke is first written to the
    ''' activity-log DK with its info text. The requested macros are then started through
    ''' HandleMacroDKTrigger with a Nothing sender and the invoke's trigger name, so they follow the
    ''' same maintenance, activity and worker rules as DK-triggered runs.
    ''' </summary>
    Private Sub xNetDKManualMacroInvoke_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Dim b = CType(sender, clsDataKonfig)

            ' Sicherheitscheck ob cache nicht NULL ist
            Dim cache = MyBase.HostCacheInstance
            If IsNothing(cache) Then Exit Sub

            If IsNothing(cache.xNetAES) Then
                cache.xNetAES = New CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)
            End If

            Dim encryptedinvoke As String = b.LastValue
            Dim invokeJSON = cache.xNetAES.Decrypt(encryptedinvoke)
            Dim invoke = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsManualMacroInvoke)(invokeJSON)
            cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cache.xNetDKActivityLog, cache.xNetDKActivityLog.valuetyp, CDate(cache.xNetDKDateTime.LastValue), 0, 0, 0, $"CustomMacroInvoke:{invoke.GetInvokeInfo()}", False, False, Nothing, DateTime.MinValue)

            Dim macrosToInvoke As New List(Of clsMacro)
            ' For the macro type, MacroSName is one macro name. For the template type, the same
            ' field is compared with refMacroVorlage, so it holds a template name and every active
            ' macro built on that template runs.
            If invoke.InvokeType = ManualMacroInvokeType.macro Then
                Dim singleMacro = cache.CachedMacros.FirstOrDefault(Function(mac) mac.istAktiv = 1 AndAlso mac.sName = invoke.MacroSName)
                If Not IsNothing(singleMacro) Then
                    macrosToInvoke.Add(singleMacro)
                End If
            ElseIf invoke.InvokeType = ManualMacroInvokeType.macrovorlage Then
                Dim allByTemplate = cache.CachedMacros.Where(Function(mac) mac.istAktiv = 1 AndAlso mac.refMacroVorlage = invoke.MacroSName)
                macrosToInvoke.AddRange(allByTemplate)
            End If

            For Each mac In macrosToInvoke
                HandleMacroDKTrigger(Nothing, New clsMacro.MyMacroEventArgs With {.MySelf = mac, .Trigger = invoke.TriggerName})
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ' Gets the comment-triggers
    Private Sub GetCommentTriggers(ByRef macroTemplate As clsMacroVorlage)
        ' Adds the names from the template's "'TriggerDK:" header as trigger entries. Entries that
        ' Contains already reports as present are skipped, so repeated calls do not duplicate
        ' them.
        Try
            Dim _Text As String = macroTemplate.MacroText

            Dim triggers = GetCommentTriggers(_Text)

            For Each trigger In triggers
                Dim t As New clsIODKMetaData With {.SName = trigger, .IsTrigger = True}
                If macroTemplate.UsedInputAndTriggerDKs.Contains(t) = False Then
                    macroTemplate.UsedInputAndTriggerDKs.Add(t)
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ' Gets the comment-triggers
    Private Sub GetCommentTriggers(ByRef macro As clsMacro)
        ' Macro counterpart of the template overload. Here every header name is appended without a
        ' duplicate check, so callers rely on the lists having been cleared or rebuilt first.
        Try
            Dim _Text As String = macro.MacroText

            Dim triggers = GetCommentTriggers(_Text)

            Trace.TraceInformation($"Added triggers for macro {macro.sName}:")
            For Each trigger In triggers
                macro.UsedInputAndTriggerDKs.Add(New clsIODKMetaData With {.SName = trigger, .IsTrigger = True})
                Trace.TraceInformation($"- {trigger}")
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a first line of the form "'TriggerDK: A, B ,C". For "'TriggerDK: A, B ,C" followed by
    ''' CR LF, Substring(11, …) takes " A, B ,C" plus CR up to the first line feed. Removing spaces
    ''' and CR gives "A,B,C", and splitting gives A, B and C. Text without the header yields an
    ''' empty list. The header must be followed by a line feed, otherwise Substring throws, which is
    ''' logged and also yields an empty list.
    ''' </summary>
    Private Function GetCommentTriggers(_Text As String) As ObservableCollection(Of String)
        Dim RC As New ObservableCollection(Of String)

        Try
            If String.IsNullOrEmpty(_Text) Then Return RC
            If _Text.StartsWith("'TriggerDK:") = False Then Return RC
            Dim tmp As String = _Text.Substring(11, _Text.IndexOf(vbLf) - 11)
            Debug.WriteLine(tmp)
            tmp = tmp.Replace(" ", "").Replace(vbCr, "")
            Dim dks = tmp.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            For Each dk In dks
                RC.Add(dk)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

        Return RC
    End Function

    ''' <summary>
    ''' Entry point for every macro run. Both flag DKs checked here suppress all runs when their
    ''' LastValue is 1, and inactive macros are ignored. The loop repeats
    ''' FindAndStartBackgroundWorker until it reports that a worker was started. A False result only
    ''' comes from an exception inside it, so the loop retries after each such exception.
    ''' </summary>
    Public Sub HandleMacroDKTrigger(sender As Object, e As clsMacro.MyMacroEventArgs)
        Try
            Dim cache = MyBase.HostCacheInstance

            If (cache.xNetDKWartungAll.LastValue = 1) OrElse (cache.xNetDKWartungMacros.LastValue = 1) Then
                Return
            End If

            If e.MySelf.istAktiv = 0 Then Exit Sub

            With e.MySelf
                Dim __Trigger = e.Trigger

                Dim searchDone As Boolean = False
                While Not searchDone
                    searchDone = FindAndStartBackgroundWorker(cache, e.MySelf, __Trigger)
                End While

            End With
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses the first pooled worker that is neither busy nor reserved, or creates a new one bound
    ''' to MacroBW_DoWork and MacroBW_Completed. MaybeBusy is set before RunWorkerAsync so a
    ''' concurrent trigger cannot pick the same worker between selection and start.
    ''' MacroBW_Completed clears it again. The arguments are packed as {macro, trigger}, the order
    ''' MacroBW_DoWork unpacks.
    ''' </summary>
    Private Function FindAndStartBackgroundWorker(cache As clsCache, macro As clsMacro, trigger As String) As Boolean
        Try
            'is there a free worker
            Dim freeWorker = macroList.FirstOrDefault(Function(x) (Not x.BWIsBusy AndAlso Not x.MaybeBusy))

            If IsNothing(freeWorker) Then
                'there is no free worker, create new one
                freeWorker = New clsSiMonMFRBackgroundWorker(macro.sName, clsSiMonMFRBackgroundWorker.enumMFRType.Macro, macro,
                                     New clsSiMonMFRBackgroundWorker.DelBWDoWork(AddressOf MacroBW_DoWork),
                                     New clsSiMonMFRBackgroundWorker.DelBWCompleted(AddressOf MacroBW_Completed)) With {.MaybeBusy = True}


                macroList.Add(freeWorker)
            Else
                'there is a free worker
                'start with trigger
                freeWorker.MaybeBusy = True
                freeWorker.RefSName = macro.sName
                freeWorker.MFRType = clsSiMonMFRBackgroundWorker.enumMFRType.Macro
                freeWorker.WorkingItem = macro

            End If


            SyncLock BWDictLock
                ' TryAdd leaves the entry unchanged if this worker is still listed, so the running
                ' count is not inflated.
                Dim added = BWDictionary.TryAdd(freeWorker, macro.sName)
            End SyncLock

            freeWorker.RunWorkerAsync(New Object() {macro, trigger})

            ' A failure while writing the worker count is logged on its own, so the worker that
            ' already started is still reported as started.
            Try
                _DbHandler.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(cache.xNetDKBWCountMacros, 1, Date.Now, BWDictionary.Count, 0, 0.0, "", False, False, Nothing, DateTime.MinValue)
            Catch ex As Exception
                LogError(ex)
            End Try
            Return True

        Catch ex As Exception
            LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Selects the compiled entry point. A macro marked as custom, or one with neither a template
    ''' reference nor metadata, runs its own compiled method by its ID. Every other macro runs the
    ''' compiled template method found by SearchMacroTemplateId. When no template is found the
    ''' sentinel -999 is returned and the macro is skipped without a log entry.
    ''' </summary>
    Public Sub MacroAuswerten(_Macro As clsMacro, _Trigger As String, _Worker As clsSiMonMFRBackgroundWorker)
        Try
            Dim cache = MyBase.HostCacheInstance
            ' hier muss unterschieden werden ob das Makro-DK eine Vorlage hat (dann kompilierte Code nutzen)

            ' Same choice as the code builder (008): a macro without template and metadata is compiled as SubSimple<ID>.
            If (_Macro.MacroTypeBasedOnMetaData = MetaMacroType.CustomMacro) OrElse (String.IsNullOrEmpty(_Macro.refMacroVorlage) AndAlso _Macro.MetaData Is Nothing) Then
                _CodeCompiler.InvokeMacro(_Macro.ID, MacroAssembly, MacroClassObject, cache, _Macro, _Trigger, _Worker)

                If HostSettings.DebugShowMacros Then
                    LogInfo($"Makro ohne Vorlage wurde ausgeführt: {_Macro.sName}")
                End If
            Else
                Dim templateid As Integer = SearchMacroTemplateId(cache, _Macro, -999)
                If templateid = -999 Then Exit Sub

                ' Makro mit Vorlage, dann kompilierten Code nutzen...
                _CodeCompiler.InvokeMacroVorlage(templateid, MacroAssembly, MacroClassObject, cache, _Macro, _Trigger, _Worker)

                If HostSettings.DebugShowMacros Then
                    LogInfo($"Makro ausgeführt: {_Macro.sName}")
                End If

            End If
        Catch ex As Exception
            LogInfo($"MacroLog: Error on auswerten: {_Macro.sName} EX: {ex.Message}")
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves in this order: the template object cached on the macro, the template name in
    ''' refMacroVorlage, and then the template name from its metadata. The name is looked up in the
    ''' cached templates. A hit is stored in refMacroVorlageObj, so later runs skip the search. No
    ''' name or no matching template returns defaultId.
    ''' </summary>
    Private Shared Function SearchMacroTemplateId(cache As clsCache, macro As clsMacro, Optional defaultId As Integer = -999) As Integer
        If macro.refMacroVorlageObj IsNot Nothing Then
            Return macro.refMacroVorlageObj.ID
        End If

        Dim templateName As String = macro.refMacroVorlage
        If String.IsNullOrEmpty(templateName) AndAlso macro.MetaData IsNot Nothing Then
            templateName = macro.MetaData.MacroTemplate
        End If
        If String.IsNullOrEmpty(templateName) Then Return defaultId

        Dim template = cache.CachedMacroVorlagen.FirstOrDefault(Function(x) x.sName = templateName)
        If template Is Nothing Then Return defaultId

        macro.refMacroVorlageObj = template
        Return template.ID
    End Function

    ''' <summary>
    ''' Runs when a worker finishes. Removing it from BWDictionary and clearing MaybeBusy makes it
    ''' selectable again in FindAndStartBackgroundWorker. The updated running count is then written
    ''' to the worker-count DK.
    ''' </summary>
    Private Sub MacroBW_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            Dim cache = MyBase.HostCacheInstance
            SyncLock BWDictLock
                BWDictionary.Remove(CType(sender, clsSiMonMFRBackgroundWorker))
            End SyncLock
            CType(sender, clsSiMonMFRBackgroundWorker).MaybeBusy = False
            _DbHandler.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(
                    cache.xNetDKBWCountMacros,
                    1,
                    Date.Now,
                    BWDictionary.Count,
                    0, 0.0, "", False, False, Nothing, DateTime.MinValue)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It unpacks the {macro, trigger} array built by
    ''' FindAndStartBackgroundWorker, and an array with fewer than two elements does nothing. In a
    ''' debugger build, a macro with that exact name only has its trigger passed to doStuff and is
    ''' not executed.
    ''' </summary>
    Private Sub MacroBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            '#################### into backgroundworker-jobs #################################
            Dim b = CType(sender, clsSiMonMFRBackgroundWorker)

            'To hand over more than one parameter in the RunWorkerAsync-Command
            ' these have to be packed into a array of objects as you can see in FindAndStartBackgroundWorker
            ' below, we now have to unpack the parameter again in the same Order
            Dim parray = CType(e.Argument, Object())

            ' 1st parameter - the macro
            If parray.Length < 2 Then
                Exit Sub
            End If
            Dim tmp As clsMacro = CType(parray(0), clsMacro)
            ' 2nd parameter  - trigger - der String der der detektierten DK-Name ist
            Dim _Trigger As String = CStr(parray(1))

            If HostSettings.DebuggerVersion Then
                If tmp.sName = "123345123" Then
                    doStuff(_Trigger)

                    Exit Sub
                End If
            End If

            MacroAuswerten(tmp, _Trigger, b)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the trigger name to the console only when console debugging is enabled.
    ''' </summary>
    Private Sub doStuff(Trigger As String)
        Try


            If HostSettings.DebugShowConsole Then
                Console.WriteLine(Trigger)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Module logging goes through the base class with push set to False.
    ''' </summary>
    Private Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

#End Region

#Region "Macro Initialisierung"

    ''' <summary>
    ''' Switches off macro event registration in the cache and, for every cached macro whether
    ''' active or not, disables macro events. Each of the macro's trigger and input names is
    ''' normalised with ReplaceInMacro and resolved to DKs (exact or regex), and those DK bindings
    ''' are removed. The names are written back in normalised form. All running macros are cancelled
    ''' last.
    ''' </summary>
    Sub UnbindAllMacros()
        Dim cache = MyBase.HostCacheInstance

        cache.AllowEventRegistrationMacro = False

        For Each activeMacro In cache.CachedMacros

            ' 1. de-register macro events
            UnregisterMacroForTriggers(activeMacro)

            ' 2. clean up leftover macro DTs
            For Each mDT In activeMacro.UsedInputAndTriggerDKs
                mDT.SName = _CodeCompiler.ReplaceInMacro(mDT.SName, enumMacroTextType.unknown)

                Dim dks = EvaluateRegexTriggerDKs(cache, mDT.SName)
                For Each dk In dks
                    If dk IsNot Nothing Then
                        'de-register DT events
                        UnregisterTrigger(activeMacro, dk, False)
                    End If
                Next
            Next
        Next

        cache.DBWCancelMacros()
    End Sub

    ''' <summary>
    ''' Rebuilds macros from a payload. Bindings are always removed first, and Dispose runs on the
    ''' old class object only when requested. With LoadDataFromDB, fresh templates, macros and the
    ''' general macro code replace the cached ones. Otherwise the existing objects have their
    ''' collected lists cleared, because InitAssembly appends to them again. The reload DK is then
    ''' written with the cache time to record completion.
    ''' </summary>
    Sub ReloadFromPayload(payload As clsMacroAssemblyInitPayload)
        Dim cache = MyBase.HostCacheInstance

        UnbindAllMacros()

        If payload.CallDispose = True Then
            _CodeCompiler.InvokeDispose(MacroAssembly, MacroClassObject)
        End If

        If payload.LoadDataFromDB = True Then
            cache.CachedMacroVorlagen = cache.xNetDB.LoadMacroVorlagen
            cache.CachedMacros = cache.xNetDB.LoadMacros(False)
            cache.allgmacrocode = cache.xNetDB.ReadFromXNSystem("macrocode", "", CType(1, DBConnectionType))
        Else
            ResetMacroObjects()
        End If

        'Neu bei 4.7.0 mit eigener DK-Triggerung ab Version 4.6.3
        InitAssembly(payload.CallInit)

        _DbHandler.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(cache.xNetDKReloadMacros, cache.xNetDKReloadMacros.valuetyp, Date.Parse(cache.xNetDKDateTime.LastValue), 0, 0, 0.0, "", False, False, Nothing, DateTime.MinValue)
    End Sub

    ''' <summary>
    ''' Empties the trigger, input and output collections filled by the previous InitAssembly.
    ''' Without this, reusing the same objects would add every entry a second time.
    ''' </summary>
    Private Sub ResetMacroObjects()
        Dim cache = MyBase.HostCacheInstance

        For Each activeMacro In cache.CachedMacros
            activeMacro.UsedInputAndTriggerDKs.Clear()
            activeMacro.OutputDKDictionary.Clear()
            activeMacro.InputDKDictionary.Clear()
        Next

        For Each t In cache.CachedMacroVorlagen
            t.UsedInputAndTriggerDKs.Clear()
            t.UsedOutputDKs.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Builds the macro assembly. Trigger and input/output entries are collected for all templates
    ''' and active macros before GetMacroCode receives those collections. The general macro code is
    ''' decrypted with the database password. On a compile failure the error DK is set to 1 and the
    ''' method returns before the old assembly is replaced and before any trigger is bound. On
    ''' success the error DK is reset to 0, Initialize is called optionally, and triggers are bound
    ''' last, so no trigger can fire before the class object exists.
    ''' </summary>
    Private Sub InitAssembly(Optional CallInit As Boolean = True)
        Dim cache = MyBase.HostCacheInstance
        cache.AllowEventRegistrationMacro = True

        Dim MacrosActive = New ObservableCollection(Of clsMacro)(cache.CachedMacros.Where(Function(x) x.istAktiv = 1))
        Dim Templates = New ObservableCollection(Of clsMacroVorlage)(cache.CachedMacroVorlagen)

        'STEP 0: combat trigger names with name list for further usage
        HandleTriggersForActiveMacroTemplates(Templates)

        'STEP 1: register trigger
        HandleTriggersForActiveMacros(MacrosActive, Templates)

        'STEP 2: generate code for macro compilation
        Dim sCode As String = ""
        Dim allgmacrocodeDecrypted As String = BasicSiMonCrypt.DecryptWithParameters(cache.allgmacrocode, cache.xNetDB.FullInitInfo.CryptPW, Nothing)
        Dim res = _CodeCompiler.GetMacroCode(allgmacrocodeDecrypted, Templates, MacrosActive, sCode, Nothing)
        If res = False Then Exit Sub

        'STEP 3: compile
        Dim [imports] As String = cache.xNetDKMacroImports?.LastValue
        ' The executing assembly is the only extra reference, so the compiled macros can use the
        ' types of this library.
        Dim refAssemblies As List(Of System.Reflection.Assembly) = {Reflection.Assembly.GetExecutingAssembly}.ToList
        Dim ccs As New CodeCompilationSettings(sCode, "Macros", cache, cache.SiMonCompilerFlags, refAssemblies, [imports])

        Dim ccr As CodeCompilationResults = _CodeCompiler.CompileCode(ccs)
        Dim CompileSuccess As Boolean = ccr.Success
        If CompileSuccess = False Then
            Dim collError = ccr.MessageOutput
            HandleMacroCompileErrors(collError)
            Exit Sub
        End If
        Dim code As String = ccr.CodeOutput
        MacroAssembly = ccr.AssemblyOutput
        MacroClassObject = ccr.ClassObjectOutput

        cache.LastCompiledMacroCode = code
        ' Stored values are cleared after each successful compile, so the new macro class starts
        ' without values from the previous build.
        cache.ClearXNetValueStorage()

        Dim dateMacroFehler = _HostCultureService.ConvertToDate(cache.xNetDKDateTime.LastValue, DateTime.Now)
        cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cache.xNetDKMacroFehler, cache.xNetDKMacroFehler.valuetyp, dateMacroFehler, 0, 0, 0.0, "", False, False, Nothing, DateTime.MinValue)

        If CallInit Then
            LogInfo($"{SystemName} Trying to call Initialize-Function")
            _CodeCompiler.InvokeInitialize(MacroAssembly, MacroClassObject)
        End If

        RegisterMacroTriggersAfterCompilation()
    End Sub

    ''' <summary>
    ''' Sets the macro error DK to 1 at the cache time, then logs each compiler message as an error
    ''' except the no-error message. A Nothing collection only sets the flag.
    ''' </summary>
    Private Sub HandleMacroCompileErrors(errorCollection As ObservableCollection(Of String))
        Dim cache = MyBase.HostCacheInstance
        cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cache.xNetDKMacroFehler, cache.xNetDKMacroFehler.valuetyp, CDate(cache.xNetDKDateTime.LastValue), 1, 0, 0.0, "", False, False, Nothing, DateTime.MinValue)

        If errorCollection Is Nothing Then
            Exit Sub
        End If
        For Each fehler In errorCollection

            If String.Equals(fehler, "Keine Fehler!", StringComparison.CurrentCultureIgnoreCase) Then
                ' after compilation we will always receive a "keine fehler" string but we will not raise an amssage box for it
            Else
                LogError(New Exception($"{SystemName} -> " & fehler))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Goes through every cached macro. Macro events are enabled when it has at least one trigger
    ''' entry. Each non-empty trigger name is normalised, resolved to exact or regex DKs, and each
    ''' DK is bound. A regex entry such as "?Line1.*" binds every DK whose cached name currently
    ''' matches. Later DKs are handled by xNetDKCacheDictionary_CollectionChanged.
    ''' </summary>
    Private Sub RegisterMacroTriggersAfterCompilation()
        Dim cache = MyBase.HostCacheInstance
        For Each activeMacro In cache.CachedMacros

            If activeMacro.UsedInputAndTriggerDKs.Where(Function(x) x.IsTrigger).Any Then
                RegisterMacroForTriggers(activeMacro)
            End If

            For Each mDT In activeMacro.UsedInputAndTriggerDKs.Where(Function(x) x.IsTrigger AndAlso Not String.IsNullOrEmpty(x.SName))
                mDT.SName = _CodeCompiler.ReplaceInMacro(mDT.SName, enumMacroTextType.unknown)

                Dim dks = EvaluateRegexTriggerDKs(cache, mDT.SName)

                If dks Is Nothing Then
                    LogInfo($"{SystemName} TriggerDK Not found '{mDT.SName}' for Macro '{activeMacro.sName}'")
                    Continue For
                End If

                For Each dk In dks
                    If dk Is Nothing Then
                        Continue For
                    End If
                    RegisterTrigger(activeMacro, dk)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Always returns a list, empty when nothing matches. A "?" name returns every cached DK whose
    ''' key matches the pattern, and any other name returns at most the DK with exactly that key.
    ''' </summary>
    Private Function EvaluateRegexTriggerDKs(cache As clsCache, dksname As String) As List(Of clsDataKonfig)
        Dim dks As New List(Of clsDataKonfig)
        If TriggerIsRegex(dksname) Then
            Dim regexdks = cache.NewDKCacheDictionary.
                    Where(Function(x) x.Key.Matches(GetTriggerRegex(dksname))).
                    Select(Function(x) x.Value)
            dks.AddRange(regexdks)
        Else
            Dim dk As clsDataKonfig = Nothing
            If cache.NewDKCacheDictionary.TryGetValue(dksname, dk) Then
                dks.Add(dk)
            End If
        End If

        Return dks
    End Function

    ''' <summary>
    ''' A template with valid metadata gets clones of its metadata input DKs as trigger/input
    ''' entries and clones of its output DKs as outputs. The clones keep later edits, such as $NAME$
    ''' replacement, out of the shared metadata. A template without valid metadata falls back to its
    ''' comment header and paramName01 to paramName10.
    ''' </summary>
    Private Sub HandleTriggersForActiveMacroTemplates(templates As ObservableCollection(Of clsMacroVorlage))
        For Each t In templates
            Dim metaData As New clsMacroTemplateMetaDataParser(t, True)

            If Not metaData.HasValidMetaData Then
                HandleParameterInputTrigger(t)
                Continue For
            End If

            t.MetaData = metaData.GetFullMetaData()

            For Each i In t.MetaData.InputDKs
                t.UsedInputAndTriggerDKs.Add(i.Clone())
            Next

            For Each o In t.MetaData.OutputDKs
                t.UsedOutputDKs.Add(o.Clone())
            Next
        Next
    End Sub

    Private Sub HandleTriggersForActiveMacros(macros As ObservableCollection(Of clsMacro), templates As ObservableCollection(Of clsMacroVorlage))
        For Each mac In macros
            HandleTriggersForActiveMacro(mac, templates)
        Next
    End Sub

    ''' <summary>
    ''' Picks the template and the trigger source. A macro that names a template in refMacroVorlage
    ''' always uses the legacy path, even if it carries metadata. A macro without that reference is
    ''' parsed for metadata. Valid metadata selects the metadata path, with the template from the
    ''' metadata when its type is Templated. Invalid metadata uses the legacy path without a
    ''' template. refMacroVorlageObj is set even when Nothing, and SearchMacroTemplateId reuses it
    ''' later.
    ''' </summary>
    Private Sub HandleTriggersForActiveMacro(macro As clsMacro, templates As ObservableCollection(Of clsMacroVorlage))
        Dim hasMetaData = True

        Dim macrotemplate As clsMacroVorlage = Nothing
        If Not String.IsNullOrEmpty(macro.refMacroVorlage) Then
            macrotemplate = templates.FirstOrDefault(Function(x) x.sName = macro.refMacroVorlage)
            hasMetaData = False

        Else

            Dim metaData As New clsMacroMetaDataParser(macro, True)

            If Not metaData.HasValidMetaData Then
                hasMetaData = False

            Else

                macro.MetaData = metaData.GetFullMetaData()

                If macro.MetaData.MetaMacroType = MetaMacroType.Templated Then

                    macro.MacroTypeBasedOnMetaData = MetaMacroType.Templated
                    macrotemplate = templates.FirstOrDefault(Function(x) x.sName = macro.MetaData.MacroTemplate)
                End If

            End If

        End If

        macro.refMacroVorlageObj = macrotemplate

        If hasMetaData Then
            HandleMacroMetaDataTriggers(macro, macrotemplate)

        Else
            HandleTemplatedMacroLegacyTriggers(macro, macrotemplate)
            HandleParameterInputTrigger(macro)

        End If


    End Sub

    ''' <summary>
    ''' A templated macro receives its entries from the template. Otherwise each metadata trigger
    ''' name becomes a plain non-placeholder trigger. HandlePlaceholderInputs then resolves input
    ''' names to DKs in both cases.
    ''' </summary>
    Private Sub HandleMacroMetaDataTriggers(macro As clsMacro, template As clsMacroVorlage)
        If macro.MacroTypeBasedOnMetaData = MetaMacroType.Templated Then
            ' macro is templated, add dKs from template!
            AddInputTriggerAndOutputDksForTemplatedMacros(macro, template)

        Else
            ' macro without template
            For Each v In macro.MetaData.MacroTriggerDKs
                macro.UsedInputAndTriggerDKs.Add(New clsIODKMetaData With {.SName = v, .IsTrigger = True, .IsPlaceholder = False})
            Next

        End If

        HandlePlaceholderInputs(macro)

    End Sub

    ''' <summary>
    ''' Does nothing unless the template exists and its metadata validates. Input entries are cloned
    ''' into the macro. For outputs, $NAME$ becomes the macro name: for macro "Pump1", "$NAME$.Out"
    ''' becomes "Pump1.Out". The result is stored under its parameter name only when a cached DK has
    ''' exactly that name, otherwise the output is skipped.
    ''' </summary>
    Private Sub AddInputTriggerAndOutputDksForTemplatedMacros(macro As clsMacro, template As clsMacroVorlage)
        Dim cache = MyBase.HostCacheInstance

        If template Is Nothing Then
            Exit Sub
        End If

        If template.MetaData Is Nothing Then
            Exit Sub
        End If

        Dim valid = template.MetaData.IsValidMetaData().IsT0
        If valid = False Then
            Exit Sub
        End If

        For Each i In template.UsedInputAndTriggerDKs
            macro.UsedInputAndTriggerDKs.Add(i.Clone)
        Next

        For Each o In template.UsedOutputDKs
            Dim newO = CType(o.Clone(), clsIODKMetaData)
            newO.SName = newO.SName.Replace("$NAME$", macro.sName)

            Dim dk As clsDataKonfig = Nothing
            If cache.NewDKCacheDictionary.TryGetValue(newO.SName, dk) Then
                macro.OutputDKDictionary.Add(newO.PName, dk)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs macro.MetaData, which holds on the metadata path that calls this. $NAME$ is replaced
    ''' in every entry. A placeholder is looked up in MetaData.Replaces by its parameter name. A
    ''' FixValue gets a new standalone DK holding the fixed value. Otherwise the value is a DK name:
    ''' for value "Hall.Temp" the entry's SName becomes that DK's name and the DK is stored under
    ''' the parameter name. A non-placeholder entry with a parameter name is resolved by its own
    ''' SName. Unresolved names add nothing.
    ''' </summary>
    Private Sub HandlePlaceholderInputs(macro As clsMacro)
        Dim cache = MyBase.HostCacheInstance

        For Each mdtd In macro.UsedInputAndTriggerDKs
            mdtd.SName = mdtd.SName.Replace("$NAME$", macro.sName)

            If mdtd.IsPlaceholder Then
                Dim metaVal As clsMacroReplacesMetaData = Nothing
                If macro.MetaData.Replaces.TryGetValue(mdtd.PName, metaVal) Then
                    If metaVal.InputType = MetaValueInputType.FixValue Then
                        macro.InputDKDictionary.Add(mdtd.PName, New clsDataKonfig With {.valuetyp = metaVal.ValueType})
                        macro.InputDKDictionary(mdtd.PName).LastValue = metaVal.Value

                    Else
                        Dim dk As clsDataKonfig = Nothing
                        If cache.NewDKCacheDictionary.TryGetValue(metaVal.Value, dk) Then
                            mdtd.SName = dk.sName
                            macro.InputDKDictionary.Add(mdtd.PName, dk)
                        End If

                    End If
                End If

            Else
                If mdtd.IsTrigger Then
                    ' noop
                ElseIf Not mdtd.IsTrigger Then
                    ' noop
                End If

                If Not String.IsNullOrEmpty(mdtd.PName) Then
                    Dim dk As clsDataKonfig = Nothing
                    If cache.NewDKCacheDictionary.TryGetValue(mdtd.SName, dk) Then
                        macro.InputDKDictionary.Add(mdtd.PName, dk)
                    End If
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Legacy path. The macro is marked Templated when a template exists, and it inherits template
    ''' triggers only when its own MacroText is empty. A template trigger containing $NAME$ is added
    ''' with the macro name inserted, for example "$NAME$.Start" for macro "M1" becomes "M1.Start".
    ''' Names containing "Macro." and "Param" read the macro property of that name through
    ''' reflection. Any other name is copied as it stands.
    ''' </summary>
    Private Sub HandleTemplatedMacroLegacyTriggers(macro As clsMacro, template As clsMacroVorlage)
        If template Is Nothing Then
            Exit Sub
        End If
        macro.MacroTypeBasedOnMetaData = MetaMacroType.Templated


        ' dt: wird völlig für Legacy-DKs in Vorlage verwendet, wenn es das Metadata Event nicht gibt
        ' das $NAME$ wird dann nach Makroname kopiert, dadurch kann man das nicht in der DK-names... einfache namens-schema-identifikation
        '  der Input-Trigger im Macro auf die LegacyVorlagen-Trigger/Eingangsdks...
        If Not String.IsNullOrEmpty(macro.MacroText) Then
            Exit Sub
        End If
        ' alle EingangsTrigger in die Liste einfügen...
        For Each t In template.UsedInputAndTriggerDKs
            Dim sName As String = t.SName
            If sName.Contains("$NAME$") Then

                Dim tmp As String = sName.Replace("$NAME$", macro.sName)
                Dim dkt As New clsIODKMetaData With {.SName = tmp, .IsTrigger = True}
                If macro.UsedInputAndTriggerDKs.Contains(dkt) = False Then
                    macro.UsedInputAndTriggerDKs.Add(dkt)
                End If
            Else

                ' falls der Trigger schon da ist... dann Schleife verlassen... bringt nichts...
                If macro.UsedInputAndTriggerDKs.Contains(t) Then
                    ' The first template trigger already present stops the whole loop, so the
                    ' remaining template triggers are not added.
                    Exit For
                End If

                If sName.Contains("Macro.") AndAlso sName.Contains("Param") Then
                    Try
                        Dim propName As String = sName.Replace("Macro.", "")
                        ' "Macro.paramName01" reads property paramName01 of the macro and adds its
                        ' value. A missing property or a failed conversion throws, and the empty
                        ' Catch skips that trigger.
                        Dim tmp = macro.GetType.GetProperty(propName).GetValue(macro, Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing)
                        macro.UsedInputAndTriggerDKs.Add(tmp)

                    Catch ex As Exception

                    End Try

                Else
                    macro.UsedInputAndTriggerDKs.Add(t)

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Legacy trigger sources for a template: names from the comment header plus every non-empty
    ''' paramName01 to paramName10. Duplicates are skipped.
    ''' </summary>
    Private Sub HandleParameterInputTrigger(template As clsMacroVorlage)
        GetCommentTriggers(template)

        AddInputTriggerFromParameter(template.paramName01, template)
        AddInputTriggerFromParameter(template.paramName02, template)
        AddInputTriggerFromParameter(template.paramName03, template)
        AddInputTriggerFromParameter(template.paramName04, template)
        AddInputTriggerFromParameter(template.paramName05, template)
        AddInputTriggerFromParameter(template.paramName06, template)
        AddInputTriggerFromParameter(template.paramName07, template)
        AddInputTriggerFromParameter(template.paramName08, template)
        AddInputTriggerFromParameter(template.paramName09, template)
        AddInputTriggerFromParameter(template.paramName10, template)
    End Sub

    ''' <summary>
    ''' Same sources for a macro. Here the comment-header names and parameter names are appended
    ''' without duplicate checks.
    ''' </summary>
    Private Sub HandleParameterInputTrigger(macro As clsMacro)
        GetCommentTriggers(macro)

        AddInputTriggerFromParameter(macro.paramName01, macro)
        AddInputTriggerFromParameter(macro.paramName02, macro)
        AddInputTriggerFromParameter(macro.paramName03, macro)
        AddInputTriggerFromParameter(macro.paramName04, macro)
        AddInputTriggerFromParameter(macro.paramName05, macro)
        AddInputTriggerFromParameter(macro.paramName06, macro)
        AddInputTriggerFromParameter(macro.paramName07, macro)
        AddInputTriggerFromParameter(macro.paramName08, macro)
        AddInputTriggerFromParameter(macro.paramName09, macro)
        AddInputTriggerFromParameter(macro.paramName10, macro)
    End Sub

    ''' <summary>
    ''' An empty parameter name adds nothing. A non-empty one becomes a trigger entry unless
    ''' Contains reports it as already present.
    ''' </summary>
    Private Sub AddInputTriggerFromParameter(paramValue As String, ByRef vorlage As clsMacroVorlage)
        If String.IsNullOrEmpty(paramValue) Then Exit Sub

        Dim dkt As New clsIODKMetaData With {.SName = paramValue, .IsTrigger = True}
        If vorlage.UsedInputAndTriggerDKs.Contains(dkt) = False Then
            vorlage.UsedInputAndTriggerDKs.Add(dkt)
        End If
    End Sub

    ''' <summary>
    ''' Appends the parameter name as a trigger entry without a duplicate check. An empty parameter
    ''' name adds nothing.
    ''' </summary>
    Private Sub AddInputTriggerFromParameter(paramValue As String, ByRef mac As clsMacro)
        If String.IsNullOrEmpty(paramValue) Then Exit Sub
        mac.UsedInputAndTriggerDKs.Add(New clsIODKMetaData With {.SName = paramValue, .IsTrigger = True})
    End Sub

#End Region

End Class
