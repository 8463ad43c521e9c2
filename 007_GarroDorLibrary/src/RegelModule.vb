' Compiles the active rules from the host cache into one generated class and runs them whenever a
' data config they read changes. At load, Find gives each cached rule a level and deactivates
' rules caught in a dependency cycle, the names each active rule reads are collected and ensured
' as cache entries, the code is compiled, each active rule runs once, and ValueChanged handlers
' are attached. Each change then starts the matching active rules on pooled background workers,
' and their completion releases them. Unload detaches the handlers. The worker pool and the
' compiled type and instance are shared across these paths.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Linq
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json
Imports SiMon_Classes


Partial Public Class RegelModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Names of the rules on the current FindRec recursion path; a rule met again while still
    ''' listed closes a cycle.
    ''' </summary>
    Private ReadOnly LRec As New List(Of String)

    Private Sub CopiedLoad()
        Dim _xCache As clsCache

        Try
            _xCache = HostCacheInstance

            LogInfoForHostStartUpAndPush($"{SystemName} init")

            For Each ff In _xCache.CachedFormeln
                _xCache.AddToDataKCollIfNotExists(ff.sName, clsDataKonfig.DataKonfigTyp._String, "")
            Next

            ' Must run before the active filter below: FindRec sets IstAktiv to 0 on rules that
            ' close a cycle, so those rules are neither compiled nor evaluated.
            Find()

            Dim fRegeln As ObservableCollection(Of clsRegel) =
                New ObservableCollection(Of clsRegel)(_xCache.CachedRegeln.
                Where(Function(x As clsRegel)
                          Return x.IstAktiv = 1
                      End Function))


            For Each r As clsRegel In fRegeln
                ' UsedDKColl collects every name a rule reads, namely its referenced config and,
                ' for a data-config-name comparison, the compared config; RegelAuswertung matches
                ' a changed config against it.
                For Each xDetail As clsRegelDetail In r.RegelDetails
                    r.UsedDKColl.Add(xDetail.refDataKonfig)
                    If xDetail.CTyp = clsRegel.RegelCTyp.ctypDataKonfigName Then
                        r.UsedDKColl.Add(xDetail.CValue)
                    End If
                Next
            Next

            ' FC lists each name once, walking rules by ascending Stufe and taking the rule name
            ' before the names it uses; for A (Stufe 1) using X and B (Stufe 2) using A and X, FC
            ' is A, X, B. Missing names become empty string configs, and only names in FC get
            ' ValueChanged handlers.
            Dim FC As New List(Of String)
            For Each r As clsRegel In fRegeln.OrderBy(Function(x As clsRegel)
                                                          Return x.Stufe
                                                      End Function)
                If FC.Contains(r.sName) = False Then
                    FC.Add(r.sName)
                    If _xCache.NewDKCacheDictionary.ContainsKey(r.sName) = False Then
                        _xCache.AddToDataKCollIfNotExists(r.sName, clsDataKonfig.DataKonfigTyp._String, "")
                    End If
                End If
                For Each sName As String In r.UsedDKColl
                    If FC.Contains(sName) = False Then
                        FC.Add(sName)
                        If _xCache.NewDKCacheDictionary.ContainsKey(sName) = False Then
                            _xCache.AddToDataKCollIfNotExists(sName, clsDataKonfig.DataKonfigTyp._String, "")
                        End If
                    End If
                Next
            Next

            Dim _UsedCode As String = ""
            ' GetRegelCode writes the generated source for the active rules and the cached
            ' messages into _UsedCode; a false result skips compiling, evaluation and handler
            ' wiring.
            Dim xResult = _CodeCompiler.GetRegelCode(fRegeln, _xCache.CachedMeldungen, _UsedCode)
            If xResult = True Then
                Dim xError As String = ""
                ' The executing assembly is passed as a reference so the generated code can use
                ' this library's types; on failure RegelFehler holds the messages logged below.
                Dim ret As Boolean = _CodeCompiler.CompileCode(_UsedCode, "Regeln", xError, RegelAssembly, RegelClassObject, RegelFehler, _xCache, Nothing, New List(Of System.Reflection.Assembly) From {System.Reflection.Assembly.GetExecutingAssembly()}, "")

                If ret Then
                    ' Each active rule runs once synchronously before any handler is attached, so
                    ' targets get values without waiting for a change.
                    For Each R As clsRegel In fRegeln
                        RegelAuswerten(R)
                    Next

                    _xCache.AllowEventRegistrationRegel = True
                    ' A name from FC without a dictionary entry gets no handler and never triggers
                    ' a rule.
                    For Each s In FC
                        Dim DK As clsDataKonfig = Nothing
                        If _xCache.NewDKCacheDictionary.TryGetValue(s, DK) Then
                            AddHandler DK.ValueChanged, AddressOf RegelAuswertung
                        End If
                    Next

                Else
                    LogErrorForHostStartUpAndPush(New Exception("Regeln Compile nicht möglich!"))
                    For Each error1 In RegelFehler
                        LogErrorForHostStartUpAndPush(New Exception($"Regeln Compile-Fehler: {error1}"))
                    Next
                End If
            Else
                LogErrorForHostStartUpAndPush(New Exception("Regeln Compile nicht möglich!"))
            End If

            ' Starts the mailing timer whether or not compilation succeeded; a Nothing Mailing
            ' throws here, and the exception is caught and logged below.
            With Mailing
                .TimerStart()
            End With

            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    Private Sub CopiedUnLoad()

        Try
            Dim _xCache As clsCache = HostCacheInstance

            LogInfo($"{SystemName} Unloading...")

            If PortingFromFramework.IsNothing(_xCache.NewDKCacheDictionary) = False Then
                If _xCache.NewDKCacheDictionary.Count > 0 Then
                    ' Detaches from every config in the dictionary, not only those that were
                    ' wired; removing a handler that was never added has no effect.
                    For Each x In _xCache.NewDKCacheDictionary.Values
                        RemoveHandler x.ValueChanged, AddressOf RegelAuswertung
                    Next
                End If
                _xCache.AllowEventRegistrationRegel = False
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Sub RegelAuswertung(sender As Object,
                        e As PropertyChangedEventArgs)
        Try
            Dim _xCache As clsCache = HostCacheInstance

            ' While either maintenance value equals 1 no rule runs; a value CDbl cannot convert
            ' throws and is logged below.
            If CDbl(_xCache.xNetDKWartungAll.LastValue) = 1 OrElse CDbl(_xCache.xNetDKWartungRegeln.LastValue) = 1 Then
                Exit Sub
            End If

            ' The sender must be a clsDataKonfig; each active rule whose read names include its
            ' name is started once per change.
            For Each R As clsRegel In _xCache.CachedRegeln.Where(Function(x As clsRegel)
                                                                     Return x.UsedDKColl.Contains(CType(sender, clsDataKonfig).sName) And x.IstAktiv = 1
                                                                 End Function)

                Dim _OK As Boolean = False

                ' Retries until a worker has been started. Every failed
                ' attempt is logged before the loop runs again.
                While _OK = False
                    Try
                        ' maybeBusy is set when a worker is claimed and cleared only in
                        ' RegelBW_Completed, so it also marks a worker between claim and start,
                        ' and after IsBusy turns false until completion has run.
                        Dim xBWRegel As clsBWRegeln = RegelList.
                            FirstOrDefault(Function(x As clsBWRegeln)
                                               Return x.IsBusy = False And x.maybeBusy = False
                                           End Function)
                        If PortingFromFramework.IsNothing(xBWRegel) Then
                            ' With no free worker a new one is wired to both handlers, claimed and
                            ' added to the pool.
                            xBWRegel = New clsBWRegeln
                            AddHandler xBWRegel.DoWork, AddressOf RegelBW_DoWork
                            AddHandler xBWRegel.RunWorkerCompleted, AddressOf RegelBW_Completed
                            xBWRegel.maybeBusy = True
                            RegelList.Add(xBWRegel)
                        Else
                            xBWRegel.maybeBusy = True
                        End If
                        ' If RunWorkerAsync throws, _OK stays False and the loop picks a worker
                        ' again; once it returns, a failure in the count write below is only
                        ' logged and does not restart the rule.
                        xBWRegel.RunWorkerAsync(R)
                        _OK = True

                        ' Records how many workers are busy right after the start, in the
                        ' worker-count config for rules.
                        _xCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(_xCache.xNetDKBWCountRegeln, 1, Date.Now,
                            RegelList.Where(Function(x As clsBWRegeln)
                                                 Return x.IsBusy
                                             End Function).Count, 0, 0D, "", False, False, Nothing, Date.MinValue)

                    Catch ex As Exception
                        LogError(ex)
                    End Try

                End While

                Dim aktBWRegel As Integer = 0
                Dim aktBWRegelmayBeBusy As Integer = 0
                Dim aktBWRegelCount As Integer = 0

                For Each BW As clsBWRegeln In RegelList
                    aktBWRegelCount += 1
                    If BW.maybeBusy Then aktBWRegelmayBeBusy += 1
                    If BW.IsBusy Then aktBWRegel += 1
                Next
            Next


        Catch ex As Exception
            LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Runs on the worker thread; exceptions are logged here, so RunWorkerCompleted receives no
    ''' error.
    ''' </summary>
    Private Sub RegelBW_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            RegelAuswerten(CType(e.Argument, clsRegel))
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the rule's compiled member by name through the code compiler, with the type and
    ''' instance from load; used both synchronously during load and on the workers.
    ''' </summary>
    Sub RegelAuswerten(_Regel As clsRegel)
        Try
            Dim _xCache As clsCache = HostCacheInstance

            _CodeCompiler.InvokeRegel(_Regel.sName, RegelAssembly, RegelClassObject, _xCache)

            If HostSettings.DebugShowMacros Then LogInfo("Regel ausgeführt " & _Regel.sName)

        Catch ex As Exception
            ' Failures are logged with the rule name but not rethrown, so one failing rule does
            ' not stop the others at load.
            LogInfo("MacroLog: Error on auswerten: " & _Regel.sName & " EX: " & ex.Message)
            LogError(ex)
            LogError(New Exception("Regelname: " & _Regel.sName))
        End Try
    End Sub

    ''' <summary>
    ''' Runs after DoWork; writes the busy count again, then releases the worker's claim so
    ''' RegelAuswertung can reuse it.
    ''' </summary>
    Private Sub RegelBW_Completed(sender As Object, e As RunWorkerCompletedEventArgs)

        Try
            Dim _xCache As clsCache = HostCacheInstance

            _xCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(_xCache.xNetDKBWCountRegeln, 1, Date.Now,
                RegelList.Where(Function(x As clsBWRegeln)
                                    Return x.IsBusy
                                End Function).Count, 0, 0D, "", False, False, Nothing, Date.MinValue)

            CType(sender, clsBWRegeln).maybeBusy = False

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Computes Stufe for every cached rule, active or not; LRec is cleared before each root so no
    ''' name from an earlier search counts as a cycle.
    ''' </summary>
    Private Sub Find()
        Try
            Dim _xCache As clsCache = HostCacheInstance

            LRec.Clear()
            For Each ff As clsRegel In _xCache.CachedRegeln
                LRec.Clear()
                ff.Stufe = FindRec(ff)
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Target config names from the result entries of all cached rules, built once on the first
    ''' call and kept afterwards.
    ''' </summary>
    Private ReadOnly GDKs As New ObservableCollection(Of String)
    Private Function GetTargetDKs() As ObservableCollection(Of String)

        Try
            Dim _xCache As clsCache = HostCacheInstance

            If GDKs.Count <= 0 Then
                For Each xr In _xCache.CachedRegeln
                    For Each xdet In xr.RegelErg
                        GDKs.Add(xdet.TargetDataKonfig)
                    Next
                Next
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Return GDKs
    End Function

    ''' <summary>
    ''' Returns 1 for a rule that reads no other rule, otherwise 1 plus the highest level among the
    ''' rules it reads. With C reading B, B reading A and A reading nothing, A is 1, B is 2, C is 3.
    ''' For a cycle where A reads B and B reads A, starting at A the path becomes A, B, then A is
    ''' met again: A gets IstAktiv 0 and FehlerKreis 1 and yields 1, so B is 2 and A is 3.
    ''' </summary>
    Private Function FindRec(R As clsRegel) As Long

        Try
            Dim _xCache As clsCache = HostCacheInstance

            ' Re-entering a rule resets FehlerKreis to 0 but never restores IstAktiv, so a rule
            ' deactivated by an earlier search stays inactive.
            If LRec.Contains(R.sName) Then
                R.IstAktiv = 0
                R.FehlerKreis = 1
                Return 1
            Else
                R.FehlerKreis = 0
            End If

            LRec.Add(R.sName)
            Dim _xTargetDic As ObservableCollection(Of String) = GetTargetDKs()
            Dim ruleNames As IEnumerable(Of String) = _xCache.CachedRegeln.Select(Function(x As clsRegel)
                                                                               Return x.sName
                                                                           End Function)
            Dim ruleTValueNames As IEnumerable(Of String) = _xCache.CachedRegeln.
                Where(Function(x As clsRegel)
                          Return x.TTyp = clsRegel.RegelCTyp.ctypDataKonfigName
                      End Function).
                Select(Function(x As clsRegel)
                           Return x.TValue
                       End Function)

            Dim ruleFValueNames As IEnumerable(Of String) = _xCache.CachedRegeln.
                Where(Function(x As clsRegel)
                          Return x.FTyp = clsRegel.RegelCTyp.ctypDataKonfigName
                      End Function).
                Select(Function(x As clsRegel)
                           Return x.FValue
                       End Function)

            Dim val As Long = 1
            For Each Det As clsRegelDetail In R.RegelDetails
                ' The four-way filter admits targets and field values too, but only a name that is
                ' also a rule name recurses; Single throws when two rules share that name, and the
                ' exception ends this search with level 1.
                If _xTargetDic.Contains(Det.refDataKonfig) _
                    Or ruleNames.Contains(Det.refDataKonfig) _
                    Or ruleTValueNames.Contains(Det.refDataKonfig) _
                    Or ruleFValueNames.Contains(Det.refDataKonfig) Then

                    If _xCache.CachedRegeln.Select(Function(x As clsRegel)
                                                       Return x.sName
                                                   End Function).Contains(Det.refDataKonfig) = False Then
                        ' The name is a target or rule field value but belongs to no rule, so it
                        ' adds no level.
                    Else
                        Dim ff As Long = FindRec(_xCache.CachedRegeln.Single(Function(x As clsRegel)
                                                                                 Return x.sName = Det.refDataKonfig
                                                                             End Function)) + 1
                        If ff > val Then val = ff
                    End If
                End If

                ' The compared value counts as a dependency only when the detail compares against
                ' a data-config name.
                If Det.CTyp = clsRegel.RegelCTyp.ctypDataKonfigName Then
                    If _xTargetDic.Contains(Det.CValue) _
                    Or ruleNames.Contains(Det.CValue) _
                    Or ruleTValueNames.Contains(Det.CValue) _
                    Or ruleFValueNames.Contains(Det.CValue) Then

                        If _xCache.CachedRegeln.Select(Function(x As clsRegel)
                                                           Return x.sName
                                                       End Function).Contains(Det.CValue) = False Then
                        Else
                            Dim FC As Long = FindRec(_xCache.CachedRegeln.Single(Function(x As clsRegel)
                                                                                     Return x.sName = Det.CValue
                                                                                 End Function)) + 1
                            If FC > val Then val = FC
                        End If
                    End If
                End If
            Next
            ' Removing R from the path lets a sibling branch reach it again without counting a
            ' cycle, for example D reading B and C where both read A.
            LRec.Remove(R.sName)
            Return val
        Catch ex As Exception
            LogError(ex)
        End Try

        ' Reached after a logged exception.
        Return 1
    End Function

    ''' <summary>
    ''' Non-startup log wrappers used by the event, worker and unload paths.
    ''' </summary>
    Private Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub
End Class
