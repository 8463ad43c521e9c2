' Connects the host to KNXnet/IP lines over tunneling and keeps configured data objects in step
' with KNX group addresses in both directions. Loading reads the line definitions and the read and
' write object lists from the database and links each entry to its line and its data object. It
' then connects every line and starts a 60-second timer. Incoming group telegrams are decoded by
' datapoint type and stored through the cache's database writer. Value changes on write-linked
' data objects, and each timer tick, push the current values to the bus; a write that finds its
' bus disconnected triggers a reconnect of all lines.
Imports System.ComponentModel
Imports System.Text
Imports Knx.Bus.Common
Imports Knx.Bus.Common.Configuration
Imports Knx.Bus.Common.DatapointTypes
Imports Knx.Falcon.Sdk
Imports SiMon_Classes
Imports SiMon_Common.Extensions

Public Class IO_KNXModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' The timer is created here but gets its interval and handler only in CopiedLoad, and only
    ''' when at least one KNX line is configured.
    ''' </summary>
    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
        myTimerKNXrequest = New Timers.Timer
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.IO_KNX
    Public Overrides Property InitOrderNumber As Long = 22
    Public Overrides Property ShutDownOrderNumber As Long = 4
    Public Overrides Property SystemName As String = "[KNX]"
    ''' <summary>
    ''' Shared by CopiedLoad and CopiedUnLoad: the Elapsed handler is attached at load and removed
    ''' at unload.
    ''' </summary>
    Dim myTimerKNXrequest As Timers.Timer
    ''' <summary>
    ''' Serializes reconnect attempts coming from concurrent writes, for example a timer tick and a
    ''' value-change handler that both find the bus disconnected.
    ''' </summary>
    Private ReadOnly reconnectLock As New Object

#Region "load and unload"

    ''' <summary>
    ''' Order matters: the configuration must be loaded before connecting, because KNXreconnect
    ''' walks ConfigKNXNet_Collect and the handler setup walks ConfigKNXDataW_Collect. Any exception
    ''' is logged, and the method returns normally.
    ''' </summary>
    Private Sub CopiedLoad()
        'added to load externally

        Try
            Dim myCache = HostCacheInstance

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init")

            'connects all defined KNXnet lines and starts a timer to request data
            ReadConfigKNXfromDB()

            ' With no lines defined, nothing connects, no ValueChanged handlers are attached and
            ' the timer is never started.
            If myCache.ConfigKNXNet_Collect.Count > 0 Then
                KNXreconnect()

                ' 60 seconds gives 60000 ms.
                myTimerKNXrequest.Interval = New TimeSpan(0, 0, 60).TotalMilliseconds
                AddHandler myTimerKNXrequest.Elapsed, AddressOf myKNXtimer_tick

                'create handler for writing data from DK to IO, the datakonfig is not bound to the KNX-Objects, such that they can only be found then by the deciding module
                'add handler that after update of the datakonfig the new value is copied to the output

                For Each adddconfig In myCache.ConfigKNXDataW_Collect
                    ' Each write entry attaches KNXWrite2IO to its data object, so two entries
                    ' with the same refDK attach it twice. Each call of KNXWrite2IO already writes
                    ' every entry matching that object.
                    Dim foundDK As clsDataKonfig = Nothing
                    Try
                        If myCache.NewDKCacheDictionary.TryGetValue(adddconfig.refDK, foundDK) Then
                            AddHandler foundDK.ValueChanged, AddressOf KNXWrite2IO
                        Else
                            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} Datakonfig not found: " & adddconfig.refDK)
                        End If
                    Catch ex As Exception
                        modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} Datakonfig not found: " & adddconfig.refDK)
                    End Try
                Next
                myTimerKNXrequest.Start()
            End If

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the synchronous load on a pool thread. Because CopiedLoad catches and logs its own
    ''' errors, the result is success even when loading failed.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Stops the timer before disconnecting, so that a tick cannot start a write or reconnect on a
    ''' connection being torn down.
    ''' </summary>
    Private Sub CopiedUnLoad()
        'added

        Try
            Dim myCache = HostCacheInstance
            LogInfo($"{SystemName} Unloading")

            myTimerKNXrequest.Stop()
            RemoveHandler myTimerKNXrequest.Elapsed, AddressOf myKNXtimer_tick

            'disconnect all defined KNXnet lines 
            For Each item In myCache.ConfigKNXNet_Collect
                ' Only lines with ipTyp 0 hold a Bus. A failed disconnect is swallowed per line,
                ' so the remaining lines are still disconnected.
                If item.ipTyp = 0 Then
                    Try
                        CType(item.myKNXconnection, Bus).Disconnect()
                    Catch ex As Exception
                    End Try
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadModuleAsync: errors are logged inside CopiedUnLoad and success is
    ''' returned regardless.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

#End Region

#Region "KNX"

    ''' <summary>
    ''' Runs on the thread that raised ValueChanged on the data object. It matches write entries by
    ''' comparing refDK with the sender's sName and writes the sender's current value to every
    ''' matching entry on an ipTyp 0 line.
    ''' </summary>
    Private Sub KNXWrite2IO(sender As Object, e As PropertyChangedEventArgs)
        'this handler is called when the value of a DK is written
        '---------------------------------------------------
        Dim myDK As clsDataKonfig = Nothing
        Dim myCache = HostCacheInstance
        Try
            'has to be done once to have the item
            Try
                ' Implicit conversion from Object; if the sender is not a clsDataKonfig, the
                ' conversion throws, the inner Catch leaves myDK as Nothing and the method exits.
                myDK = sender
            Catch
            End Try
            If myDK Is Nothing Then Exit Sub

            For Each item In myCache.ConfigKNXDataW_Collect
                If item.refDK = myDK.sName Then
                    'check if write is enabled
                    If item.myKNXNet.ipTyp = 0 Then
                        If HostSettings.DebugKNX Then LogInfo($"{SystemName} write2IO: write {item.myDK.sName}")
                        write2KNX(item, myDK)
                    End If
                End If
            Next

            myDK = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread every 60 s. It first asks the bus for the current values of read
    ''' entries flagged doRequest = 1; the answers come back through KNXreceived. It then rewrites
    ''' every write entry with its object's current value, so the bus is refreshed even when no
    ''' change event fired.
    ''' </summary>
    Private Sub myKNXtimer_tick(sender As Object, e As EventArgs)
        '---------------------------------------------------
        Dim myCache As clsCache
        'is not updating the DK, it is asumed, that there is always a copied event in this software triggering, but not available filling
        Try
            myCache = HostCacheInstance
            If HostSettings.DebugKNX Then LogInfo($"{SystemName} Timer: start")
            'request the data for all connections where its requred
            For Each item In myCache.ConfigKNXDataR_Collect
                If item.doRequest = 1 Then
                    If item.myKNXNet.ipTyp = 0 Then
                        If HostSettings.DebugKNX Then LogInfo($"{SystemName} Timer: request {item.myDK.sName}")
                        Try
                            ' A failing request is swallowed per entry, so one bad address does
                            ' not stop the requests for the entries after it.
                            If item.myKNXNet.myKNXconnection IsNot Nothing Then CType(item.myKNXNet.myKNXconnection, Bus).SendReadValueRequest(Address:=item.address)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

            For Each item In myCache.ConfigKNXDataW_Collect
                'check if write is enabled
                If item.myKNXNet.ipTyp = 0 Then
                    If HostSettings.DebugKNX Then LogInfo($"{SystemName} Timer: write {item.myDK.sName}")
                    ' Passes the entry's own linked object, whereas KNXWrite2IO passes the object
                    ' that raised the change.
                    write2KNX(_ConfigKNXData:=item, _DataKonfig:=item.myDK)
                End If
            Next


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the datapoint type from KNXTyp_main and KNXTyp_sub, converts the object's last value
    ''' of its own value type and sends it at low priority. If the bus is not connected, it triggers
    ''' a reconnect instead of writing, so that value is not sent until the next change or timer
    ''' tick. All exceptions are swallowed.
    ''' </summary>
    Private Sub write2KNX(_ConfigKNXData As clsConfigKNXData, _DataKonfig As clsDataKonfig)
        '---------------------------------------------------
        Try
            If _ConfigKNXData.myKNXNet.myKNXconnection IsNot Nothing Then
                Dim myKNXconnection As Bus = TryCast(_ConfigKNXData.myKNXNet.myKNXconnection, Bus)
                If myKNXconnection.State = BusConnectionStatus.Connected Then
                    Dim myknxdp As DptFactory = New DptFactory
                    ' The DPT object turns a .NET value into the group value format;
                    ' TryParseValue2KNX supplies a value of the kind that DPT expects.
                    Dim myDPT As DptBase = myknxdp.Create(_ConfigKNXData.KNXTyp_main, _ConfigKNXData.KNXTyp_sub)

                    Dim writevalue As Object = Nothing
                    Select Case _DataKonfig.valuetyp
                        Case clsDataKonfig.DataKonfigTyp._Numeric
                            ' If the stored value cannot be converted for this DPT, nothing is
                            ' sent for this call.
                            If TryParseValue2KNX(_DataKonfig.lastvaluenumeric, _ConfigKNXData.KNXTyp_main, _ConfigKNXData.KNXTyp_sub, writevalue) Then
                                myKNXconnection.WriteValue(Address:=New GroupAddress(_ConfigKNXData.address), value:=myDPT.ToGroupValue(writevalue), Priority:=Priority.Low)
                                If HostSettings.DebugKNX Then LogInfo($"{SystemName} Write2IO: write numeric {_ConfigKNXData.address} - {_DataKonfig.lastvaluenumeric}")
                            Else
                                writevalue = Nothing
                                Exit Sub
                            End If
                        Case clsDataKonfig.DataKonfigTyp._Integer
                            If TryParseValue2KNX(_DataKonfig.lastvalueint, _ConfigKNXData.KNXTyp_main, _ConfigKNXData.KNXTyp_sub, writevalue) Then
                                myKNXconnection.WriteValue(Address:=New GroupAddress(_ConfigKNXData.address), value:=myDPT.ToGroupValue(writevalue), Priority:=Priority.Low)
                                If HostSettings.DebugKNX Then LogInfo($"{SystemName} Write2IO: write int {_ConfigKNXData.address} - {_DataKonfig.lastvalueint}")
                            Else
                                writevalue = Nothing
                                Exit Sub
                            End If
                        Case clsDataKonfig.DataKonfigTyp._Bool
                            ' Boolean values skip TryParseValue2KNX and go straight into the DPT
                            ' conversion.
                            myKNXconnection.WriteValue(Address:=New GroupAddress(_ConfigKNXData.address), value:=myDPT.ToGroupValue(_DataKonfig.lastvaluebool), Priority:=Priority.Low)
                            If HostSettings.DebugKNX Then LogInfo($"{SystemName} Write2IO: write bool {_ConfigKNXData.address} - {_DataKonfig.lastvaluebool}")
                    End Select
                    writevalue = Nothing
                    myDPT = Nothing
                Else
                    If HostSettings.DebugKNX Then LogInfo($"{SystemName} Write2IO: KNX not connected ({myKNXconnection.State.ToString()})")
                    ' Within the lock, the reconnect runs only if the entry still holds the same
                    ' Bus seen above. A thread that waited while another thread reconnected sees a
                    ' new Bus and skips, so one stale connection leads to one reconnect.
                    SyncLock reconnectLock
                        If _ConfigKNXData.myKNXNet.myKNXconnection Is myKNXconnection Then KNXreconnect()
                    End SyncLock
                End If
                myKNXconnection = Nothing
            End If
        Catch ex As Exception 'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' For each line, it picks a local IPv4 address, drops any existing Bus with its handlers, and
    ''' creates and connects a new tunneling Bus. All lines are rebuilt, not only the failed one. A
    ''' single Try wraps the loop, so an exception on one line stops the handling of the lines after
    ''' it.
    ''' </summary>
    Private Sub KNXreconnect()
        'reconnects all defined IP for KNXnet
        '---------------------------------------------------
        Dim myCache As clsCache
        Try
            myCache = HostCacheInstance
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} connect")
            For Each item In myCache.ConfigKNXNet_Collect
                'need to pick local IP with fitting subnet
                For Each ip In modNetwork.GetLocalIPv4Addresses(myCache.BindingIPs)
                    ' Addresses containing a colon are IPv6 and are skipped.
                    If ip.ToString().Contains(":") Then
                        Continue For
                    End If 'is IP6
                    If String.Compare(ip.ToString(), 0, item.ip.Substring(0, 3), 0, 3) <> -1 Then
                        'IP found
                        item.localIP = ip.ToString
                        Exit For
                    Else
                        'no IP for connection found
                    End If
                Next
                ' This skips only this line; lines that come after this one in the
                ' collection are still connected.
                If item.localIP = "" Then
                    ' localIP is kept from earlier calls, so a line that found an address once is
                    ' not skipped on later reconnects.
                    modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} no local IP found for KNX-Net " & item.sname)
                    Continue For
                End If

                'disconnect if already connected (can be also called from KNXStateChanged())
                If item.ipTyp = 0 Then
                    ' The old handlers are removed before the Bus is replaced so that the
                    ' discarded connection can no longer feed telegrams or state changes into this
                    ' module.
                    If CType(item.myKNXconnection, Bus) IsNot Nothing Then
                        CType(item.myKNXconnection, Bus).Disconnect()

                        'disconnect handler
                        Try
                            RemoveHandler CType(item.myKNXconnection, Bus).GroupValueReceived, AddressOf KNXreceived
                        Catch ex As Exception
                        End Try
                        Try
                            RemoveHandler CType(item.myKNXconnection, Bus).StateChanged, AddressOf KNXStateChanged
                        Catch ex As Exception
                        End Try
                        item.myKNXconnection = Nothing
                    End If
                    'connection:
                    Dim myConnectorParams As KnxIpConnectorParameters = New KnxIpTunnelingConnectorParameters(item.ip, item.port, False) 'local port is random tunnelport...
                    ' Handlers are attached before Connect so that no telegram or state change
                    ' raised after connecting is missed.
                    item.myKNXconnection = New Bus(myConnectorParams)
                    'handler for getting Response on Read updates
                    AddHandler CType(item.myKNXconnection, Bus).GroupValueReceived, AddressOf KNXreceived
                    AddHandler CType(item.myKNXconnection, Bus).StateChanged, AddressOf KNXStateChanged
                    CType(item.myKNXconnection, Bus).Connect()
                End If
            Next
        Catch ex As Exception ' do nothing
            If HostSettings.DebugKNX Then modLogWrapperHost.LogInfoForHostStartUpAndPush($"{SystemName} connect error {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Only logs the new state when KNX debugging is on; no state triggers any action here.
    ''' </summary>
    Private Sub KNXStateChanged(s As BusConnectionStatus)
        Try
            If HostSettings.DebugKNX Then LogInfo($"{SystemName} state changed: {s.ToString()}")
            Select Case s
                Case 0
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each received telegram is compared against every read entry. Entries with the same group
    ''' address on an ipTyp 0 line decode the value with their own DPT and store it through the
    ''' cache's database writer, with the value placed in the argument slot for its type and zero in
    ''' the others. Values that do not parse as the object's type are dropped silently.
    ''' </summary>
    Private Sub KNXreceived(e As GroupValueEventArgs)
        '---------------------------------------------------
        Dim myCache = HostCacheInstance
        Try
            If e Is Nothing Then Exit Sub
            For Each item In myCache.ConfigKNXDataR_Collect
                'filter all objects with received adress
                If New GroupAddress(item.address) = e.Address Then
                    If item.myKNXNet.ipTyp = 0 Then
                        Dim myknxdp As DptFactory = New DptFactory
                        Dim myDPT As DptBase = myknxdp.Create(item.KNXTyp_main, item.KNXTyp_sub)

                        Select Case item.myDK.valuetyp
                            Case clsDataKonfig.DataKonfigTyp._Bool
                                Dim newValueBool As Integer
                                Dim receivedBool As Boolean
                                Dim receivedText As String = myDPT.ToValue(e.Value).ToString()
                                ' The DPT may give "True"/"False" or a number as text. Both end up
                                ' as 0 or 1, for example True gives 1 and a raw 2 gives 1 through
                                ' the check below.
                                If Boolean.TryParse(receivedText, receivedBool) Then receivedText = If(receivedBool, "1", "0")
                                If Integer.TryParse(receivedText, newValueBool) Then
                                    If newValueBool <> 0 Then newValueBool = 1
                                    myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.myDK, item.myDK.valuetyp, DateTime.Now, 0, newValueBool, 0.0, "", False)
                                    If HostSettings.DebugKNX Then LogInfo($"{SystemName} received: bool {item.myDK.sName} {newValueBool}")
                                End If
                            Case clsDataKonfig.DataKonfigTyp._Integer
                                Dim newValueINT As Integer
                                If Integer.TryParse(myDPT.ToValue(e.Value).ToString(), newValueINT) Then
                                    myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.myDK, item.myDK.valuetyp, DateTime.Now, newValueINT, 0, 0.0, "", False)
                                    If HostSettings.DebugKNX Then LogInfo($"{SystemName} received: int {item.myDK.sName} {newValueINT}")
                                End If
                            Case clsDataKonfig.DataKonfigTyp._Numeric
                                Dim newValueDouble As Double
                                If Double.TryParse(myDPT.ToValue(e.Value).ToString(), newValueDouble) Then
                                    myCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(item.myDK, item.myDK.valuetyp, DateTime.Now, 0, 0, newValueDouble, "", False)
                                    If HostSettings.DebugKNX Then LogInfo($"{SystemName} received: numeric {item.myDK.sName} {newValueDouble}")
                                End If
                        End Select


                        myDPT = Nothing
                    End If
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region "KNX net config"

    ''' <summary>
    ''' Loads the lines first, because the read and write loaders link each entry to a line by name.
    ''' The collections are cleared before loading, so calling it again replaces rather than
    ''' appends.
    ''' </summary>
    Private Sub readConfigKNXfromDB()
        'will only load the KNXnet config, will not connect
        '---------------------------------------------------
        Dim myCache = HostCacheInstance
        Try
            myCache.ConfigKNXNet_Collect.Clear()
            'read KNX Net definition befor the config
            Dim datafound = myCache.xNetDB.readConfigKNXNETfromDB(True)
            If datafound IsNot Nothing Then myCache.ConfigKNXNet_Collect.AddRange(datafound)

            'read all KNX R objects definitions
            ReadConfigKNXDataRFromDB(myCache)

            'read all KNX W objects definitions
            ReadConfigKNXDataWFromDB(myCache)


        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each entry is linked to the first line whose sname equals its refNet, and to its data object
    ''' by refDK. Entries missing either link are left out of ConfigKNXDataR_Collect, so later code
    ''' can dereference myKNXNet and myDK without checks.
    ''' </summary>
    Private Shared Sub ReadConfigKNXDataRFromDB(cache As clsCache)
        '------------------------------------
        cache.ConfigKNXDataR_Collect.Clear()
        Dim datafound = cache.xNetDB.readConfigKNXrfromDB()
        If datafound Is Nothing Then
            If HostSettings.DebugKNX Then modLogWrapperHost.LogInfoForHostStartUpAndPush("readConfigKNX: R 0")
            Exit Sub
        End If
        For Each item In datafound
            'find the KNX object
            For Each itemKNX In cache.ConfigKNXNet_Collect
                If itemKNX.sname = item.refNet Then
                    item.myKNXNet = itemKNX
                    Exit For
                End If
            Next

            'Find the DK object and make sure both are existing
            If cache.NewDKCacheDictionary.TryGetValue(item.refDK, item.myDK) AndAlso item.myKNXNet IsNot Nothing Then
                cache.ConfigKNXDataR_Collect.Add(item)
            End If
        Next

        If HostSettings.DebugKNX Then modLogWrapperHost.LogInfoForHostStartUpAndPush($"readConfigKNX: R {cache.ConfigKNXDataR_Collect.Count}")

    End Sub

    ''' <summary>
    ''' Same linking rules as the read loader, applied to write entries: the first line whose sname
    ''' matches refNet is used, and entries without a line or a data object are dropped.
    ''' </summary>
    Private Shared Sub ReadConfigKNXDataWFromDB(cache As clsCache)
        '------------------------------------
        cache.ConfigKNXDataW_Collect.Clear()
        Dim datafound = cache.xNetDB.readConfigKNXwfromDB()
        If datafound Is Nothing Then
            If HostSettings.DebugKNX Then modLogWrapperHost.LogInfoForHostStartUpAndPush("readConfigKNX: W 0")
            Exit Sub
        End If
        For Each item In datafound
            'find the KNX object
            For Each itemKNX In cache.ConfigKNXNet_Collect
                If itemKNX.sname = item.refNet Then
                    item.myKNXNet = itemKNX
                    Exit For
                End If
            Next
            'Find the DK object and make sure both are existing
            If cache.NewDKCacheDictionary.TryGetValue(item.refDK, item.myDK) AndAlso item.myKNXNet IsNot Nothing Then
                cache.ConfigKNXDataW_Collect.Add(item)
            End If
        Next
        If HostSettings.DebugKNX Then modLogWrapperHost.LogInfoForHostStartUpAndPush($"readConfigKNX: W {cache.ConfigKNXDataW_Collect.Count}")
    End Sub

    ''' <summary>
    ''' Maps a stored value to the .NET type the DPT factory expects, chosen by main number and for
    ''' some types by sub number. The first matching Case wins: main 5 with sub 1 or 10 is caught by
    ''' the pass-through Case before the general main 5 Case. Main 16 with a sub other than 0 or 1,
    ''' main numbers not listed, and exceptions all set result to Nothing and return False. For
    ''' example, main 1 with "0" or "false" gives False, and with 3.5 gives True.
    ''' </summary>
    Private Function TryParseValue2KNX(_value As Object, mainNumber As Integer, subNumber As Integer, ByRef result As Object) As Boolean
        'https://gitea.knx.org/calimero/calimero-core/-/blob/main/core/src/main/java/io/calimero/dptxlator/DPTXlator16BitSet.java

        Try
            Select Case True
                Case mainNumber = 1 'Boolean
                    If _value IsNot Nothing AndAlso _value.ToString <> "0" AndAlso _value.ToString.ToUpper <> "FALSE" Then
                        result = True
                    Else
                        result = False
                    End If
                    Return True
                Case mainNumber = 2 '2-bit Value (Control/Value) 2.xxx
                    If _value Is Nothing OrElse _value.ToString().Equals("null", StringComparison.InvariantCultureIgnoreCase) Then
                        result = False
                        Return True
                    End If
                    If (Not String.IsNullOrEmpty(_value) AndAlso _value <> "0") AndAlso _value.ToString.ToUpper <> "FALSE" Then
                        result = True
                    Else
                        result = False
                    End If
                    Return True
                ' These types take the value unchanged; the DPT conversion in write2KNX has to
                ' accept it as is.
                Case mainNumber = 3, mainNumber = 17, mainNumber = 20, mainNumber = 21, (mainNumber = 5 AndAlso (subNumber = 1 OrElse subNumber = 10))
                    result = _value
                    Return True
                Case mainNumber = 4 'char -- not defined in DPT 89 but needed 
                    Return TryParseValue(Of Char)(CStr(_value), result)
                Case mainNumber = 5, mainNumber = 9, mainNumber = 14 '8-Bit-Unsigned-Value8.xxx
                    result = _value
                    Return True
                Case mainNumber = 6 'sBYTE
                    Return TryParseValue(Of SByte)(CStr(_value), result)
                Case mainNumber = 7 'TimeSpan - 2 byte unsigned
                    ' Sub numbers 2 to 7 are parsed as TimeSpan; all others are passed through
                    ' unchanged.
                    If subNumber < 2 OrElse subNumber > 7 Then
                        result = _value
                        Return True
                    Else
                        Return TryParseValue(Of TimeSpan)(CStr(_value), result)
                    End If
                Case mainNumber = 8 'sTimeSpan - 2 byte unsigned
                    If subNumber < 2 OrElse subNumber > 7 Then
                        result = _value
                        Return True
                    Else
                        Return TryParseValue(Of TimeSpan)(CStr(_value), result)
                    End If
                Case mainNumber = 10 'KnxTime
                    Return TryParseValue(Of KnxTime)(CStr(_value), result)
                Case mainNumber = 11 'KnxDate
                    Return TryParseValue(Of Date)(CStr(_value), result)
                Case mainNumber = 12 '4Byte DateTime
                    Return TryParseValue(Of Date)(CStr(_value), result)
                Case mainNumber = 13
                    Return TryParseValue(Of UInteger)(CStr(_value), result)
                Case mainNumber = 16
                    Select Case subNumber
                        Case 0
                            Dim ascii = New ASCIIEncoding
                            ' The ASCII round trip replaces characters outside ASCII with '?', for
                            ' example "Grüße" becomes "Gr??e".
                            result = ascii.GetString(ascii.GetBytes(CStr(_value)))
                            Return True
                        Case 1
                            Dim Encoding_8859_1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
                            ' Same round trip with Latin-1: characters outside ISO-8859-1 become
                            ' '?'.
                            result = Encoding_8859_1.GetString(Encoding_8859_1.GetBytes(CStr(_value)))
                            Return True
                    End Select
                Case mainNumber = 18
                    Return TryParseValue(Of KnxSceneControl)(CStr(_value), result)
                Case mainNumber = 19
                    Return TryParseValue(Of KnxDateTime)(CStr(_value), result)
                Case mainNumber = 26
                    Return TryParseValue(Of KnxSceneInfo)(CStr(_value), result)
                Case mainNumber = 29
                    Return TryParseValue(Of Long)(CStr(_value), result)
                Case mainNumber = 232
                    Return TryParseValue(Of System.Drawing.Color)(CStr(_value), result)
            End Select
        Catch
        End Try
        '"Code is serialized as 3 octets with value between 0 - 16777215 whereas B1 holds color code byte 2, B2 holds byte 1 and B3 holds byte 0.
        '
        result = Nothing
        Return False

    End Function

    ''' <summary>
    ''' Uses the type's TypeConverter with the invariant culture, so "1.5" parses with a dot
    ''' whatever the host culture is. Any conversion failure, such as "200" for SByte, sets result
    ''' to Nothing and returns False instead of throwing.
    ''' </summary>
    Public Function TryParseValue(Of T)(valueText As String, ByRef result As Object) As Boolean

        Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(T))

        Try
            result = CType(converter.ConvertFromString(Nothing, Globalization.CultureInfo.InvariantCulture, valueText), T)
            Return True
        Catch
            result = Nothing
            Return False
        End Try

    End Function

#End Region

#Region "log and error handling"

    ''' <summary>
    ''' Module-level logging goes through the host wrapper with the push flag False; start-up paths
    ''' call modLogWrapperHost directly instead.
    ''' </summary>
    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub


#End Region

End Class
