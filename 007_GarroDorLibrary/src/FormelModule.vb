' Compiles the active formulas into an assembly when the module loads and re-evaluates them
' whenever a datapoint they read changes value. Loading builds and compiles the formula code,
' stores on each active formula the datapoint names it uses, and attaches FormelAuswertung to each
' of those datapoints. FormelAuswertung finds the formulas that use the changed datapoint and
' hands each one to a pooled background worker. The worker calls FormelAuswerten2, which runs the
' compiled formula and writes any new result to the datapoint named after the formula. Unloading
' detaches the handler again, and a formula error datapoint is set to 1 or 0 depending on whether
' compiling succeeded.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Compilation
Imports System.ComponentModel

Public Class FormelModule
    Inherits SiMonModuleBase

    Public FormelAssembly As Type '                                         für zugriff auf die Funktionen aus dem Formeln.dll
    Public FormelClassObject As Object '                                                               zum übergeben an die Funktion, innerhalb der dll
    ''' <summary>
    ''' Passed to CompileCode while loading; the loader's local list of the same name is a separate
    ''' object.
    ''' </summary>
    Public FormelFehler As New ObservableCollection(Of String)
    Public FormelBWCounter As Integer = 0

    ''' <summary>
    ''' Pool of reusable workers; FormelAuswertung adds workers and reuses idle ones, and none are
    ''' removed in this class.
    ''' </summary>
    Public formelList As New BlockingCollection(Of clsBWFormeln)
    Private ReadOnly _CodeCompiler As ICodeCompiler
    Private ReadOnly _HostCultureService As IHostCultureService

    Public Sub New(cacheinstance As clsCacheBase,
               codeCompiler As ICodeCompiler,
               hostCultureService As IHostCultureService)
        MyBase.New(cacheinstance)
        _CodeCompiler = codeCompiler
        _HostCultureService = hostCultureService
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.Formel
    Public Overrides Property InitOrderNumber As Long = 6
    Public Overrides Property ShutDownOrderNumber As Long = 10
    Public Overrides Property SystemName As String = "[Formeln]"

    Private Sub CopiedLoad()
        Try
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init")

            Dim hcache = HostCacheInstance

            hcache.AllowEventRegistrationFormel = True

            '    ***   Compile Formeln    ***
            Dim FormelCache = New ObservableCollection(Of clsFormel)(hcache.CachedFormeln.Where(Function(x) x.IstAktiv = 1))
            ' This local hides the field and only records datapoint names that already have a
            ' handler, so each name gets FormelAuswertung attached once per load even when several
            ' formulas read it.
            Dim FormelFehler As New ObservableCollection(Of String)
            Dim FormelCode = ""

            Dim isCompiled = False
            ' If no code can be built from the active formulas, isCompiled stays False and the
            ' error datapoint is set to 1.
            If _CodeCompiler.GetFormelCode(FormelCache, FormelCode) Then
                Dim CompilerFehler As String = ""
                ' FormelAssembly and FormelClassObject are handed in here and are the same fields
                ' FormelAuswerten2 later passes to InvokeFormel.
                isCompiled = _CodeCompiler.CompileCode(FormelCode, "Formeln", CompilerFehler, FormelAssembly, FormelClassObject, Me.FormelFehler, hcache, Nothing, New List(Of System.Reflection.Assembly)({System.Reflection.Assembly.GetExecutingAssembly()}), "")
            End If

            If isCompiled Then
                ResetFormelIssues()
                For Each formel In hcache.CachedFormeln.Where(Function(x) x.IstAktiv = 1)
                    ' Stores the datapoint names found in the formula text; FormelAuswertung later
                    ' matches a changed datapoint against this collection.
                    formel.UsedDKColl = hcache.xNetDB.FindDKForFormel(formel.formel)

                    For Each dk In formel.UsedDKColl
                        If Not FormelFehler.Contains(dk) Then
                            FormelFehler.Add(dk)

                            ' Returns the datapoint for the name, adding it with type _nix when
                            ' absent, so a handler can be attached either way.
                            Dim foundDK As clsDataKonfig = hcache.AddToDataKCollIfNotExists(dk, clsDataKonfig.DataKonfigTyp._nix, "")
                            AddHandler foundDK.ValueChanged, AddressOf FormelAuswertung
                        End If
                    Next
                Next
            Else
                SetFormelIssues()
            End If

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init done")


        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try
            Dim hcache = HostCacheInstance
            LogInfo($"{SystemName} Unloading...")

            ' Detaches from every cached datapoint, not only those attached during load; in VB,
            ' removing a handler that was never added has no effect.
            If hcache.NewDKCacheDictionary.Count > 0 Then

                For Each entry In hcache.NewDKCacheDictionary.Values
                    RemoveHandler entry.ValueChanged, AddressOf FormelAuswertung
                Next
            End If

            hcache.AllowEventRegistrationFormel = False
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub FormelAuswertung(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            'since 4.0.6.61 - not using Formeln, when Formelwartungs datapoints are enabled
            Dim hcache As clsCache = HostCacheInstance
            ' A value of 1 on either maintenance datapoint stops all formula evaluation for this
            ' change.
            If hcache.xNetDKWartungAll.LastValue = 1 Or hcache.xNetDKWartungFormeln.LastValue = 1 Then Exit Sub

            Dim foundFormeln = hcache.CachedFormeln.Where(Function(x) x.UsedDKColl.Contains(CType(sender, clsDataKonfig).sName) And
                                                                     x.IstAktiv = 1)

            For Each formel In foundFormeln
                ' The result is written to the datapoint with the formula's own name, so skipping
                ' that datapoint (ignoring case) keeps a formula from triggering itself with its
                ' own output.
                If CType(sender, clsDataKonfig).sName.ToLower <> formel.sName.ToLower Then

                    Dim found = False

                    ' Repeats until a worker has been started for this formula; when picking or
                    ' starting a worker throws, the error is logged and another worker is tried.
                    While Not found

                        Try

                            ' maybeBusy is set before RunWorkerAsync and cleared in
                            ' FormelBW_Completed, so a worker chosen by one call is not also
                            ' chosen by another before IsBusy turns true.
                            Dim PossibleBW = formelList.FirstOrDefault(Function(x) Not x.IsBusy And Not x.maybeBusy)

                            If PortingFromFramework.IsNothing(PossibleBW) Then
                                PossibleBW = New clsBWFormeln

                                AddHandler PossibleBW.DoWork, AddressOf FormelBW_DoWork
                                AddHandler PossibleBW.RunWorkerCompleted, AddressOf FormelBW_Completed
                                PossibleBW.maybeBusy = True
                                formelList.Add(PossibleBW)
                            Else
                                PossibleBW.maybeBusy = True
                            End If

                            PossibleBW.RunWorkerAsync(formel)

                            'allways debug
                            With hcache
                                ' Records how many workers are busy right now, timestamped with
                                ' the current clock.
                                .xNetDB.SchreibeDataWert2DB_ByDataKonfig(.xNetDKBWCountFormeln, 1, Date.Now, formelList.Where(Function(x) x.IsBusy).Count, 0, 0, "", False, False, Nothing, Date.MinValue)
                            End With
                            found = True

                        Catch ex As Exception
                            LogError(ex)
                            LogError(New Exception($"Formel {formel.sName}"))
                        End Try
                    End While
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub FormelAuswerten2(Formel As clsFormel)
        Try
            Dim hcache = HostCacheInstance
            ' Runs the compiled formula by name and returns its result as an untyped object.
            Dim ValueObj = _CodeCompiler.InvokeFormel(Formel.sName, FormelAssembly, FormelClassObject, hcache)

            Dim foundDK As clsDataKonfig = Nothing
            If hcache.NewDKCacheDictionary.TryGetValue(Formel.sName, foundDK) Then
                ' Writes only when the result differs from the last value, which avoids repeated
                ' writes and repeated ValueChanged events for an unchanged result.
                If foundDK.LastValue <> ValueObj Then
                    ' The value type decides which argument slot carries the result and which
                    ' carry zeros. For example, a _Numeric datapoint with result 3.5 is written as
                    ' (0, 0, 3.5, ""). Types that are not listed are not written at all. The
                    ' timestamp is taken from the xNetDKDateTime datapoint, not the clock.
                    Select Case foundDK.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), 0, ValueObj, 0, "", False, False, Nothing, Date.MinValue)
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), ValueObj, 0, 0, "", False, False, Nothing, Date.MinValue)
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), 0, 0, ValueObj, "", False, False, Nothing, Date.MinValue)
                        Case clsDataKonfig.DataKonfigTyp._String
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), 0, 0, 0, ValueObj, False, False, Nothing, Date.MinValue)
                        Case clsDataKonfig.DataKonfigTyp._String
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), 0, 0, 0, ValueObj, False, False, Nothing, Date.MinValue)
                        Case clsDataKonfig.DataKonfigTyp._DateTime
                            hcache.xNetDB.schreibeDataWert2DB(foundDK.sName, foundDK.valuetyp, Convert.ToDateTime(hcache.xNetDKDateTime.LastValue), 0, 0, 0, "", False, False, Nothing, CDate(ValueObj))
                    End Select
                End If
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the busy-worker count first, then clears maybeBusy so that FormelAuswertung can reuse
    ''' this worker.
    ''' </summary>
    Private Sub FormelBW_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            Dim hcache = HostCacheInstance
            hcache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(hcache.xNetDKBWCountFormeln, 1, Date.Now, formelList.Where(Function(x) x.IsBusy).Count, 0, 0, "", False, False, Nothing, Date.MinValue)
            DirectCast(sender, clsBWFormeln).maybeBusy = False
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; the argument is the formula passed to RunWorkerAsync.
    ''' </summary>
    Private Sub FormelBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            FormelAuswerten2(CType(e.Argument, clsFormel))
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub SetFormelIssues()
        SetIssueDK(True)
    End Sub

    Private Sub ResetFormelIssues()
        SetIssueDK(False)
    End Sub

    ''' <summary>
    ''' Writes 1 to the formula error datapoint when hasIssues is True and 0 otherwise. The
    ''' timestamp comes from converting xNetDKDateTime's last value with the culture service, with
    ''' Date.Now passed as the second argument.
    ''' </summary>
    Private Sub SetIssueDK(Optional hasIssues As Boolean = True)
        Dim hcache = HostCacheInstance
        Dim lastcheck As DateTime = _HostCultureService.ConvertToDate(hcache.xNetDKDateTime.LastValue, Date.Now)

        hcache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(hcache.xNetDKFormelFehler, hcache.xNetDKFormelFehler.valuetyp, lastcheck, If(hasIssues, 1, 0), 0, 0, "", False, False, Nothing, Date.MinValue)
    End Sub

    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' CopiedLoad catches its own exceptions, so this returns success even when compiling fails;
    ''' the cancellation token is not used.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Threading.Tasks.Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Like loading, this reports success regardless of errors logged inside CopiedUnLoad.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Threading.Tasks.Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

End Class
