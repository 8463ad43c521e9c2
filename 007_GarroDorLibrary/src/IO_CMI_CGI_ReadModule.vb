Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SiMon_Classes

Public Class IO_CMI_CGI_ReadModule
    Inherits SiMonModuleBase

    Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.CMI_CGI_ReadNew
    Public Overrides Property InitOrderNumber As Long = 11
    Public Overrides Property ShutDownOrderNumber As Long = 6
    ''' <summary>
    ''' Prefix used in the formatted log messages this module writes.
    ''' </summary>
    Public Overrides Property SystemName As String = "[CMI CGI-Read]"

    ''' <summary>
    ''' Set by readConfigCGIREADfromDB and read by splitCGIretval. False maps each div tag through
    ''' the configured data rows. True writes any div tag that is already a key in
    ''' NewDKCacheDictionary.
    ''' </summary>
    Dim AllowEveryInput As Boolean = False
    ''' <summary>
    ''' Created in CopiedLoad before any consumer starts, so it is Nothing until the first load. Its
    ''' token goes to every ConsumeCGI task and is cancelled in CopiedUnLoadAsync.
    ''' </summary>
    Private GlobalCTS As CancellationTokenSource
    ''' <summary>
    ''' Holds one task per started network row so unload can wait for them; entries are added here
    ''' but never removed.
    ''' </summary>
    Private currentConsumerTasks As New List(Of Task)

    ''' <summary>
    ''' Loads the configuration, then starts one polling task for each network row that passed the
    ''' interval filter. With no such rows only the log lines are written. Any exception is logged
    ''' and swallowed, so LoadModuleAsync still reports success.
    ''' </summary>
    Private Sub CopiedLoad()

        Dim hcach As clsCache

        Try

            hcach = Me.HostCacheInstance

            LogInfoForHostStartUpAndPush(String.Format("{0} init", SystemName))
            ' Must exist before the loop below reads GlobalCTS.Token.
            GlobalCTS = New CancellationTokenSource

            readConfigCGIREADfromDB()

            If hcach.ConfigCGIRead_Collect_Net.Count > 0 Then

                LogInfoForHostStartUpAndPush(String.Format("{0} Count Net: {1}", SystemName, hcach.ConfigCGIRead_Collect_Net.Count))
                LogInfoForHostStartUpAndPush(String.Format("{0} Count Datapoints: {1}", SystemName, hcach.ConfigCGIRead_Collect_Data.Count))

                For Each ConfigNet In hcach.ConfigCGIRead_Collect_Net
                    ' Each iteration captures its own ConfigNet, so every task polls its own
                    ' device. Task.Run returns at once, and the task keeps running until it is
                    ' stopped.
                    currentConsumerTasks.Add(Task.Run(Function() Me.ConsumeCGI(ConfigNet, Me.GlobalCTS.Token)))
                Next
            End If

            LogInfoForHostStartUpAndPush(String.Format("{0} init done", SystemName))
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

#Region "httpworker"

    'CMI-xnet simon-cgi: <div id="[255,40,01,01,000,01,01]">   1</div> <div id="[196,26,01,01,000,01,01]">02.Okt.16: 21:33  1</div> <div id="[201,48,01,01,000,01,01]">08.Aug.16: 07:21  0</div>
    Private Sub splitCGIretval(ByVal _myCGIretval As String)


        ' Parses one CGI response made of div elements, each with a tag inside id="..." and a
        ' value after the closing quote. Every recognised value is written with the date parsed
        ' from hcach.xNetDKDateTime.LastValue. Example from the comment above: the piece <div
        ' id="[255,40,01,01,000,01,01]">   1 yields the tag [255,40,01,01,000,01,01] and the raw
        ' value "   1", which the replacements turn into "1".
        Dim hcach As clsCache = Me.HostCacheInstance

        Try

            If String.IsNullOrEmpty(_myCGIretval) Then Exit Sub
            ' Only the closing tag is used as separator, so each piece still starts with its
            ' opening div. Text before the first div fails the prefix test below and is ignored.
            Dim sSplit As String() = _myCGIretval.Split("</div>")
            Dim currentdivAddressTag As String
            Dim currentWertValue As String
            Dim currentWertValueSafe As String   'für einige Datapoints (z.B. Betriebsart, texte Werte)
            For Each statusStr As String In sSplit
                If statusStr Is Nothing Then Continue For
                statusStr = statusStr.Trim

                ' Guards the Substring(0, 9) below; pieces of 13 characters or fewer are skipped.
                If statusStr.Length > (7 + 6) Then

                    If statusStr.Substring(0, 9) = "<div id=""" Then

                        ' Searches from index 9 for the quote that closes the id attribute. A
                        ' result of 9 or -1 means an empty or unterminated id, and the piece is
                        ' dropped.
                        Dim closeBracketPos As Integer = statusStr.IndexOf("""", 9)
                        If closeBracketPos > 9 Then

                            currentdivAddressTag = statusStr.Substring(9, closeBracketPos - 9)
                            currentWertValue = statusStr.Substring(closeBracketPos + 1).Trim

                            If currentWertValue.Substring(0, 1) = ">" Then
                                currentWertValue = currentWertValue.Substring(1)
                            End If
                            ' Keeps the text without the replacements for string and date values,
                            ' because DoReplacementsForWertValueRegex strips letters, colons and
                            ' spaces.
                            currentWertValueSafe = currentWertValue
                            currentWertValue = DoReplacementsForWertValueRegex(currentWertValue)

                            Dim DateOfStatus As Date
                            ' If the cached timestamp cannot be parsed, DateOfStatus stays
                            ' Date.MinValue and values are still written with that date.
                            Date.TryParse(hcach.xNetDKDateTime.LastValue, DateOfStatus)

                            ' In mapped mode a div tag with no configured row gives an empty
                            ' lookup and writes nothing. A tag configured on several rows is
                            ' written once per row.
                            If AllowEveryInput = False Then


                                'Informationen zum Datapoint holen
                                For Each cgiLesePoint In hcach.ConfigCGIRead_Collect_Data.ToLookup(Function(w) w.divTag)(currentdivAddressTag)
                                    ' Resolves the data configuration lazily by refSName and
                                    ' stores it on the row, so later responses reuse it. A row
                                    ' whose name is not found stays Nothing, is skipped this time
                                    ' and is looked up again on the next response.
                                    If IsNothing(cgiLesePoint.RealDKRef) Then
                                        If hcach.xNetDB._newDataConfigCache.TryGetValue(cgiLesePoint.refSName, cgiLesePoint.RealDKRef) = False Then
                                            Continue For
                                        End If
                                    End If
                                    ' The value goes into a different argument of
                                    ' SchreibeDataWert2DB_ByDataKonfig per type: integer fourth,
                                    ' bool fifth, double sixth, string seventh, date last. A
                                    ' numeric or date value that fails to parse writes nothing.
                                    Select Case cgiLesePoint.RealDKRef.valuetyp

                                        Case clsDataKonfig.DataKonfigTyp._Integer
                                            Dim wertint As Integer
                                            If Integer.TryParse(currentWertValue, wertint) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus,
                                                                                              wertint, 0, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._Bool
                                            Dim wertint As Integer
                                            If Integer.TryParse(currentWertValue, wertint) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus, 0, wertint, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                            Dim wertDouble As Double
                                            If Double.TryParse(currentWertValue, wertDouble) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus, 0, 0, wertDouble, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._String
                                            hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus, 0, 0, 0, currentWertValueSafe.Trim, False, False, Nothing, Date.MinValue)
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._String
                                            hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus, 0, 0, 0, currentWertValueSafe.Trim, False, False, Nothing, Date.MinValue)
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._DateTime
                                            Dim wertDate As Date
                                            If Date.TryParse(currentWertValueSafe.Trim, wertDate) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(cgiLesePoint.RealDKRef, 0, DateOfStatus, 0, 0, 0, "", False, False, Nothing, wertDate)
                                            End If

                                            Exit Select
                                    End Select
                                Next

                            Else

                                'Informationen zum Datapoint holen
                                Dim RealDatapoint As clsDataKonfig = Nothing
                                ' Wildcard mode: the div tag itself is the key, so only tags
                                ' already present in NewDKCacheDictionary are stored.
                                If hcach.NewDKCacheDictionary.TryGetValue(currentdivAddressTag, RealDatapoint) Then
                                    Select Case RealDatapoint.valuetyp

                                        Case clsDataKonfig.DataKonfigTyp._Bool
                                            Dim wertint As Integer
                                            If Integer.TryParse(currentWertValue, wertint) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, 0, wertint, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._Integer
                                            Dim wertint As Integer
                                            If Integer.TryParse(currentWertValue, wertint) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, wertint, 0, 0, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._Numeric
                                            Dim wertDouble As Double
                                            If Double.TryParse(currentWertValue, wertDouble) Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, 0, 0, wertDouble, "", False, False, Nothing, Date.MinValue)
                                            End If
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._String
                                            hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, 0, 0, 0, currentWertValueSafe.Trim, False, False, Nothing, Date.MinValue)
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._String
                                            hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, 0, 0, 0, currentWertValueSafe.Trim, False, False, Nothing, Date.MinValue)
                                            Exit Select
                                        Case clsDataKonfig.DataKonfigTyp._DateTime
                                            Dim wertDate As Date
                                            If Date.TryParse(currentWertValueSafe.Trim, wertDate) = True Then
                                                hcach.xNetDB.SchreibeDataWert2DB_ByDataKonfig(RealDatapoint, 0, DateOfStatus, 0, 0, 0, "", False, False, Nothing, (wertDate))
                                            End If
                                            Exit Select
                                    End Select
                                End If
                                RealDatapoint = Nothing

                            End If

                        End If
                    End If
                End If
            Next
            sSplit = Nothing
        Catch ex As Exception
            ' An exception stops the rest of this response from being processed. The raw response
            ' is logged only when a debug flag is set.
            LogError(ex)
            If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then LogInfo(String.Format("{0} error - ", Me.SystemName) & _myCGIretval)
        End Try

    End Sub
    ''' <summary>die Werte in wertValue müssen von deutsch auf C# angepasst werden</summary>
    Public Function DoReplacementsForWertValueRegex(wertValue As String) As String

        ' Turns a German display value into a plain number string. Order matters: the operating
        ' modes are replaced before the bare AUS and EIN. Otherwise "HandEIN" would become "Hand1"
        ' and end as "1" instead of "3".
        Try

            ' Runs first so the decimal point survives as a comma, the only separator the regex
            ' keeps. Example: "-12.5" becomes "-12,5", which Double.TryParse reads as -12.5 only
            ' under a culture that uses a comma as decimal separator.
            wertValue = wertValue.Replace(".", ",")
            'Bertriebsarten
            wertValue = wertValue.Replace("AutoAUS", "0")
            wertValue = wertValue.Replace("AutoEIN", "1")
            wertValue = wertValue.Replace("HandAUS", "2")
            wertValue = wertValue.Replace("HandEIN", "3")
            ' Status
            wertValue = wertValue.Replace("AUS", "0")
            wertValue = wertValue.Replace("OFF", "0")
            wertValue = wertValue.Replace("EIN", "1")
            wertValue = wertValue.Replace("ON", "1")

            'Zahlen von 0-9, das Komma und die Minus-Zeichen erlaubt
            wertValue = Regex.Replace(wertValue, "[^0123456789,-]*", "")

            ' After the regex only digits, commas and minus signs remain. So "Temp 21.3 C" gives
            ' "21,3", and text without digits gives an empty string that the TryParse calls
            ' reject.
            Return (wertValue)

        Catch ex As Exception
            LogError(ex)
            ' Returns the value as replaced so far, not the original input.
            Return (wertValue)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reloads both configuration tables from the database into the cache. Network rows with an
    ''' interval of zero or less are dropped, so they never get a consumer. A single data row whose
    ''' divTag and refSName are both "*" switches on wildcard mode.
    ''' </summary>
    Private Sub readConfigCGIREADfromDB()
        Try
            Dim hcach As clsCache = HostCacheInstance
            hcach.ConfigCGIRead_Collect_Net.Clear()
            Dim networkCfg As ObservableCollection(Of clsConfigCMICGINET) = hcach.xNetDB.readConfigCMICGINETfromDB
            networkCfg = New ObservableCollection(Of clsConfigCMICGINET)(networkCfg.Where(Function(x) x.interval > 0))
            hcach.ConfigCGIRead_Collect_Net = networkCfg
            hcach.ConfigCGIRead_Collect_Data.Clear()
            Dim configuration As ObservableCollection(Of clsConfigCMICGIDATA) = hcach.xNetDB.readConfigCMICGIDATAfromDB
            hcach.ConfigCGIRead_Collect_Data = configuration


            ' Reset on every reload, so removing the wildcard row takes effect on the next load.
            AllowEveryInput = False
            If hcach.ConfigCGIRead_Collect_Data.Count = 1 Then
                Dim current As clsConfigCMICGIDATA = hcach.ConfigCGIRead_Collect_Data(0)
                If (current.divTag = "*") And (current.refSName = "*") Then
                    AllowEveryInput = True
                End If
            End If
            If AllowEveryInput = False Then
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#Region "LogRelevant"

    ''' <summary>
    ''' log info
    ''' </summary>
    ''' <param name="info">what</param>
    Private Sub LogInfo(ByVal info As String)

        LogInfoAndPush(info, False)

    End Sub
    ''' <summary>
    ''' log error
    ''' </summary>
    ''' <param name="ex">error</param>
    Private Sub LogError(ByVal ex As Exception)

        LogErrorAndPush(ex, False)

    End Sub

#End Region

    ''' <summary>
    ''' Runs the synchronous start-up on a pool thread. ct is not passed on, and the result is
    ''' success even when loading logged an error.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await Task.Run(AddressOf Me.CopiedLoad)

        Return SiMonModuleResult.success

    End Function

    ''' <summary>
    ''' Returns once CopiedUnLoadAsync has finished waiting for the consumers, or after its
    ''' one-minute limit.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await Task.Run(AddressOf Me.CopiedUnLoadAsync)

        Return SiMonModuleResult.success

    End Function

    ''' <summary>
    ''' Stops the consumers in two ways: ShallCancel ends a loop at its next check, and cancelling
    ''' GlobalCTS also interrupts a pending delay or request. It then waits up to one minute for all
    ''' consumer tasks and returns even if some are still running.
    ''' </summary>
    Private Async Function CopiedUnLoadAsync() As Task

        Dim hcach As clsCache
        Try

            hcach = Me.HostCacheInstance

            LogInfo(String.Format("{0} Unloading...", Me.SystemName))

            For Each consumer In hcach.ConfigCGIRead_Collect_Net
                consumer.ShallCancel = True
            Next

            ' The null check covers an unload without a prior load.
            GlobalCTS?.Cancel()

            ' Task.WaitAll blocks, so it runs on a pool thread while this method awaits.
            Await Task.Run(New Action(Sub() Task.WaitAll(Me.currentConsumerTasks.ToArray(), TimeSpan.FromMinutes(1))))

        Catch ex As Exception
            LogError(ex)
        End Try

    End Function

#Region "consumer"

    ''' <summary>
    ''' Polling loop for one device. Basic authentication is set once on the row's HttpClient. Each
    ''' round then either reads the index xnet_simon.cgi and the numbered files it lists, or reads
    ''' the single file named in cgi, and afterwards waits interval seconds. Cancellation during the
    ''' delay arrives as TaskCanceledException and is logged as info.
    ''' </summary>
    Private Async Function ConsumeCGI(DummyConfigNet As clsConfigCMICGINET, ByVal ct As CancellationToken) As Task

        Dim hcach As clsCache

        Try

            hcach = Me.HostCacheInstance

            ' The header value is the Base64 of the ASCII bytes of "username:pass".
            Dim auth() As Byte = System.Text.Encoding.ASCII.GetBytes(
                    String.Format("{0}:{1}", DummyConfigNet.username, DummyConfigNet.pass))
            Dim header As AuthenticationHeaderValue = New AuthenticationHeaderValue(
                    "Basic", Convert.ToBase64String(auth))
            DummyConfigNet.myHTTPclient.DefaultRequestHeaders.Authorization = header
            Dim uristring As String = String.Format("http://{0}/schematic_files/xNet/xnet_simon.cgi", DummyConfigNet.ip)

            ' Both stop conditions are checked only at the start of a round. A round in progress
            ' runs to its end unless the token interrupts one of its awaits.
            Do Until ct.IsCancellationRequested OrElse DummyConfigNet.ShallCancel


                If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then
                    LogInfo(String.Format("{0} start request <{1}>", Me.SystemName, DummyConfigNet.bez))
                End If

                If DummyConfigNet.doXNETcgi = 1 Then

                    Dim myCGIretval As String = ""
                    myCGIretval = Await leseCGIfromURI(uristring, DummyConfigNet, ct)


                    ' leseCGIfromURI returns "" on any failure, so a failed index read skips this
                    ' round's file reads.
                    If myCGIretval <> "" Then

                        'CMI-xnet simon-cgi: <div id="[255,40,01,01,000,01,01]">   1</div> <div id="[196,26,01,01,000,01,01]">02.Okt.16: 21:33  1</div> <div id="[201,48,01,01,000,01,01]">08.Aug.16: 07:21  0</div>

                        If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then
                            LogInfo(String.Format("{0} preRead <{1}> {2}", Me.SystemName, DummyConfigNet.bez, myCGIretval))
                        End If
                        ' Stores "ip;response" as the last text value, for example the device ip
                        ' followed by ";3;7".
                        hcach.xNetCGIReadxNetSiMon.lastvaluetext(True, 1) = String.Concat(DummyConfigNet.ip, ";", myCGIretval)
                        ' Example: an index response "3;7;120;x" reads 3.cgi and 7.cgi. 120 is not
                        ' below 100 and x is not an integer, so both are skipped.
                        Dim myCGINrListe As String() = myCGIretval.Split(";")

                        'CGI.2.CGI
                        For Each CGI_NR As String In myCGINrListe

                            Dim intCMINR As Integer
                            If Integer.TryParse(CGI_NR, intCMINR) Then
                                'Da gibt es Modmasterbeschränkungen
                                If intCMINR < 100 Then
                                    If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then
                                        LogInfo(String.Format("{0} reading {1} / {2}.cgi", Me.SystemName, DummyConfigNet.ip, CGI_NR))
                                    End If

                                    Dim myCGIretvals As String = ""
                                    myCGIretvals = Await leseCGIfromURI(String.Concat(String.Format("http://{0}/schematic_files/xNet/", DummyConfigNet.ip), CGI_NR, ".cgi"), DummyConfigNet, ct)

                                    If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then
                                        LogInfo(String.Format("{0} {1}", Me.SystemName, myCGIretvals))
                                    End If
                                    ' Each numbered file is parsed before the next one is
                                    ' requested.
                                    splitCGIretval(myCGIretvals)
                                End If
                            End If
                        Next
                        myCGINrListe = Nothing

                    Else
                        If HostSettings.DebugTA OrElse HostSettings.DebugTACGIREAD Then
                            LogInfo(String.Format("{0} has read xnet_simon.cgi {1} without value", Me.SystemName, DummyConfigNet.bez))
                        End If
                    End If

                Else

                    Dim myCGIretval As String = ""
                    ' An empty result from a failed read makes splitCGIretval return at once.
                    myCGIretval = Await leseCGIfromURI(String.Format("http://{0}/schematic_files/xNet/{1}", DummyConfigNet.ip, DummyConfigNet.cgi), DummyConfigNet, ct)

                    splitCGIretval(myCGIretval)

                End If

                'warten bis zum nächsten Datensatz
                Await Task.Delay(TimeSpan.FromSeconds(DummyConfigNet.interval), ct)

            Loop

        Catch tce As TaskCanceledException
            'Nicht wirklich als Fehler betrachten
            LogInfoAndPush(String.Format("{0} Cancelled consumption of {1}{2}", Me.SystemName, DummyConfigNet.ip, DummyConfigNet.cgi), False)
        Catch ex As Exception
            LogError(ex)
        End Try


    End Function

#End Region

#Region "httpcalls"

    ''' <summary>
    ''' Fetches one URL with the row's HttpClient and returns the body. On any failure it logs and
    ''' returns "", so these exceptions never reach the caller.
    ''' </summary>
    Private Async Function leseCGIfromURI(_uri As String, _ConfigNet As clsConfigCMICGINET, ct As CancellationToken) As Task(Of String)

        Try

            Return Await _ConfigNet.myHTTPclient.GetStringAsync(_uri, ct)


        Catch hr As HttpRequestException

            Dim shallLogAsNotReachable As Boolean

            ' Without a status code the request got no response and is logged as not reachable.
            ' With a status code only 404 counts as not reachable; any other code is also logged
            ' through LogError.
            If hr.StatusCode.HasValue Then

                Dim lstatusCode As HttpStatusCode? = hr.StatusCode

                ' The nullable enum converts to a nullable Integer so it can be compared with 404.
                Dim HasError404 As Integer? = lstatusCode

                shallLogAsNotReachable = HasError404 = 404

            Else
                shallLogAsNotReachable = True
            End If

            If shallLogAsNotReachable Then
                LogInfoAndPush(String.Format("{0} CMI Not reachable {1}{2}:{3}", Me.SystemName, _ConfigNet.ip, _ConfigNet.cgi, _uri), False)
            Else
                LogInfoAndPush(String.Format("{0} Error reading {1}{2}:{3}", Me.SystemName, _ConfigNet.ip, _ConfigNet.cgi, _uri), False)
                LogError(hr)
            End If

        Catch tce As TaskCanceledException
            'Nicht wirklich als Fehler betrachten
            LogInfoAndPush(String.Format("{0} Cancelled reading {1}{2}:{3}", Me.SystemName, _ConfigNet.ip, _ConfigNet.cgi, _uri), False)
        Catch ex As Exception
            ' Exceptions with this HResult are logged as a timeout without the exception details;
            ' all others also go through LogError.
            If ex.HResult = -2147467259 Then
                LogInfoAndPush(String.Format("{0} timeout reading {1}{2}:{3}", Me.SystemName, _ConfigNet.ip, _ConfigNet.cgi, _uri), False)
            Else
                LogInfoAndPush(String.Format("{0} Error reading {1}{2}:{3}", Me.SystemName, _ConfigNet.ip, _ConfigNet.cgi, _uri), False)
                LogError(ex)
            End If
        End Try

        ' Reached only after a catch, because the Try returns directly on success.
        Return ""

    End Function

#End Region

End Class
