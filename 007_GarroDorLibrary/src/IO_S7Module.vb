' Bridges S7 PLCs, reached through the Sharp7 client, and the host's cached data points in both
' directions. Loading wraps each active PLC config in an enhancedS7Config kept in
' enhancedCollection. It links write configs to their data points, so that a value change is
' pushed to the PLC, and starts a per-PLC timer whose ReadCallback reads whole DBs and copies the
' decoded fields into data points. Reads and writes for one PLC share its client:
' InfiniteS7Connect guards connecting with one per-PLC lock, and writes are serialized by another.
' AllowWorking must be set before any timer starts and cleared on unload, because the connect and
' retry loops stop only on success or on that flag.
Imports System.Threading
Imports SiMon_Classes

Public Class IO_S7Module
    Inherits SiMonModuleBase

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.S7
    Public Overrides Property InitOrderNumber As Long = 8
    Public Overrides Property ShutDownOrderNumber As Long = 5
    Public Overrides Property SystemName As String = "[S7]"

    ' Enhanced collection for threading.
    Private enhancedCollection As New Concurrent.BlockingCollection(Of enhancedS7Config)

    ''' <summary>
    ''' Read by the timer threads and the write tasks. Once it is False, each connect or retry loop
    ''' gives up at its next check and returns without a connection.
    ''' </summary>
    Private AllowWorking As Boolean = False

    Public Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub


    ''' <summary>
    ''' Runs on a pool thread, started by LoadModuleAsync. An exception ends the whole loop and is
    ''' only logged, so configs handled before it stay registered and running while later ones are
    ''' never set up.
    ''' </summary>
    Private Sub CopiedLoad()
        Dim SC As clsCache = HostCacheInstance
        Try


            LogInfoForHostStartUpAndPush(String.Format("{0} init", Me.SystemName))

            ' Set before any timer starts. Every retry loop below checks this flag, and clearing
            ' it in unload is the only way those loops end while the PLC cannot be reached.
            AllowWorking = True

            ' Sammle einmal alle relevanten Configs und erstelle enhancedConfigs.
            For Each MyConfig In From x As clsConfigS7Base In SC.CachedS7Config Where x.ShouldBeAktiv()

                ' Added for every active PLC config, even one with no reads or writes. This lets
                ' SendDKToS7 find it by GUID and lets unload stop it.
                Dim MyEnhanced As New enhancedS7Config With {.BaseConfig = MyConfig}
                enhancedCollection.Add(MyEnhanced)

                ' DK 
                For Each MyWriteConfig In From x As clsConfigS7WriteConfig In MyConfig.WriteConfigs Where x.istAktiv = 1
                    Dim TestDK As clsDataKonfig = Nothing
                    ' A write config whose data point name is not in the cache gets no handlers,
                    ' so it never sends anything.
                    If SC.NewDKCacheDictionary.TryGetValue(MyWriteConfig.refDKsName, TestDK) Then
                        MyWriteConfig.realDKRef = TestDK
                        AddHandler MyWriteConfig.realDKRef.ValueChanged, AddressOf MyWriteConfig.RaiseDKChanged
                        ' A data point change reaches SendDKToS7 through RaiseDKChanged and
                        ' DoSome, on a pool thread, so the changing caller is not held up.
                        AddHandler MyWriteConfig.DoSome, AddressOf SendDKToS7Async
                    End If
                Next

                ' Lese-Timer für zyklische Leseoperationen.
                If MyConfig.ReadInterval > 0 AndAlso MyConfig.ReadConfigs.Where(Function(x) x.ShouldBeAktiv() And x.istAktiv = 1).Count > 0 Then

                    For Each readConfigItem In MyConfig.ReadConfigs.Where(Function(x) x.ShouldBeAktiv() And x.istAktiv = 1)
                        For Each subConfigItem In readConfigItem.ReadSubConfigs.Where(Function(x) x.istAktiv = 1)
                            ' A sub config whose data point cannot be found is switched off
                            ' through istAktiv = 0. ReadCallback then skips it on every tick
                            ' instead of writing to a missing data point.
                            subConfigItem.refDK = Nothing
                            If Not SC.NewDKCacheDictionary.TryGetValue(subConfigItem.refDKsName, subConfigItem.refDK) Then
                                subConfigItem.istAktiv = 0
                            End If
                        Next
                    Next
                    ' The timer starts only with a positive ReadInterval and at least one active
                    ' read config. Otherwise the PLC can still be written to but is never polled.
                    If MyConfig.ReadConfigs.Where(Function(x) x.ShouldBeAktiv() And x.istAktiv = 1).Count > 0 Then
                        MyEnhanced.Interval = MyConfig.ReadInterval
                        AddHandler MyEnhanced.Elapsed, AddressOf ReadCallback
                        MyEnhanced.Start()
                    End If

                End If
            Next


            LogInfoForHostStartUpAndPush(String.Format("{0} init done", Me.SystemName))

        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    ''' <summary>
    ''' AllowWorking is cleared first so that threads stuck in InfiniteS7Connect or a retry loop can
    ''' leave. Each timer is then stopped and its client disconnected and dropped. Setting
    ''' enhancedS7 to Nothing only clears the loop variable; the Take loop is what empties the
    ''' collection. After that, SendDKToS7 finds no PLC, and First's exception is logged.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            AllowWorking = False
            For Each enhancedS7 In enhancedCollection
                enhancedS7.Stop()
                If enhancedS7.MyS7Client IsNot Nothing Then
                    enhancedS7.MyS7Client.Disconnect()
                End If
                enhancedS7.MyS7Client = Nothing
                enhancedS7 = Nothing
            Next
            While enhancedCollection.Count > 0
                enhancedCollection.Take()
            End While

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The sender is the enhancedS7Config whose timer fired. Stopping it first keeps ticks from
    ''' overlapping while a read waits on a reconnect. Finally restarts it whatever happened, so the
    ''' next read comes one full interval after this one ends.
    ''' </summary>
    Public Sub ReadCallback(sender As Object, e As Timers.ElapsedEventArgs)

        ' Handeln wir den Readvorgang?
        Dim MyEnhancedObject As enhancedS7Config = sender
        MyEnhancedObject.Stop()
        Try
            For Each ReadConfigItem In MyEnhancedObject.BaseConfig.ReadConfigs.Where(Function(x) x.istAktiv = 1)



                ' DB nummer 
                Dim MyResult As Integer = -1
                ' Retries the same DB, reconnecting first, while the client is not connected. A read
                ' that fails while connected (e.g. a missing DB) is left to the next tick, so later
                ' read configs are still read and Finally restarts the timer.
                While MyResult <> 0
                    If Not AllowWorking Then
                        Exit While
                    End If
                    InfiniteS7Connect(MyEnhancedObject)


                    ' Each read fetches BufferSize bytes from byte 0 of the DB, so every sub
                    ' config Position is an offset from the DB start and must fit in the buffer.
                    ' Example: with BufferSize 10, a DInt at Position 8 needs bytes 8 to 11. It
                    ' throws inside ReadSingleAndWriteDoDK, which logs the error and skips only
                    ' that field.
                    Dim readBuffer As Byte() = New Byte(ReadConfigItem.BufferSize - 1) {}
                    ' Sharp7 returns 0 on success and an error code otherwise; only 0 lets the sub
                    ' configs be decoded.
                    MyResult = MyEnhancedObject.MyS7Client.DBRead(ReadConfigItem.DBNumber, 0, ReadConfigItem.BufferSize, readBuffer)
                    LogInfo($"ReadResult: {MyResult} DB: {ReadConfigItem.DBNumber}")
                    If MyResult = 0 Then
                        ' Worker Sub methode starten, die buffer übergeben kriegt und iterative die daten schaufelt.
                        For Each readSubConfigItem In ReadConfigItem.ReadSubConfigs.Where(Function(x) x.istAktiv = 1)
                            ReadSingleAndWriteDoDK(readBuffer, readSubConfigItem)
                        Next

                    ElseIf MyEnhancedObject.MyS7Client.Connected Then
                        Exit While
                    End If
                End While
            Next
        Catch ex As Exception
            LogError(ex)
        Finally
            MyEnhancedObject.Start()
        End Try

    End Sub


    ''' <summary>
    ''' Decodes one field at Position (plus BitPosition for bits) according to the sub config's S7
    ''' type and stores it in the linked data point. MyProcessedValue is untyped, so the stored
    ''' value keeps the type returned by the Sharp7 getter, except that a bit becomes 1 or 0. A
    ''' failed decode is logged and leaves only this data point unchanged.
    ''' </summary>
    Public Sub ReadSingleAndWriteDoDK(ByVal readBuffer As Byte(), ByVal MyInfo As clsConfigS7ReadSubConfig)

        Try
            Dim SC As clsCache = HostCacheInstance
            Dim MyProcessedValue
            Select Case MyInfo.Typ
                Case S7Types._Bit
                    Dim MyBit As Boolean = Sharp7.S7.GetBitAt(readBuffer, MyInfo.Position, MyInfo.BitPosition)
                    If MyBit Then
                        MyProcessedValue = 1
                    Else
                        MyProcessedValue = 0
                    End If
                Case S7Types._Byte
                    MyProcessedValue = Sharp7.S7.GetByteAt(readBuffer, MyInfo.Position)
                Case S7Types._Char, S7Types._S5Time
                    ' No value is read for these, so the data point stays untouched.
                    Exit Sub
                Case S7Types._DInt
                    MyProcessedValue = Sharp7.S7.GetDIntAt(readBuffer, MyInfo.Position)

                Case S7Types._DWord
                    MyProcessedValue = Sharp7.S7.GetDWordAt(readBuffer, MyInfo.Position)

                Case S7Types._Int
                    MyProcessedValue = Sharp7.S7.GetIntAt(readBuffer, MyInfo.Position)

                Case S7Types._Real
                    MyProcessedValue = Sharp7.S7.GetRealAt(readBuffer, MyInfo.Position)
                Case S7Types._Time
                    MyProcessedValue = Sharp7.S7.GetS7TimespanAt(readBuffer, MyInfo.Position)
                Case S7Types._Word
                    MyProcessedValue = Sharp7.S7.GetWordAt(readBuffer, MyInfo.Position)
                Case Else
                    Exit Sub
            End Select
            ' refDK was resolved at load. Sub configs whose lookup failed were switched off there
            ' and never reach this point.
            SC.SchreibeFunctionFrMacroDK(MyInfo.refDK, MyProcessedValue)


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' It returns at once and the write runs on a pool thread. The Try covers only the queuing of
    ''' the task, since nothing awaits it and SendDKToS7 catches and logs its own errors.
    ''' </summary>
    Public Sub SendDKToS7Async(ByVal MyConfig As clsConfigS7WriteConfig)
        Try
            Task.Run(Sub()
                         SendDKToS7(MyConfig)
                     End Sub)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The PLC is found by matching the write config's parent GUID against the loaded configs.
    ''' First throws when none matches, for example after unload emptied the collection, and the
    ''' Catch logs it. Several changes to one PLC can queue tasks at once; the write lock makes them
    ''' run one at a time.
    ''' </summary>
    Public Sub SendDKToS7(ByVal MyConfig As clsConfigS7WriteConfig)
        Try
            ' Welcher S7Client
            Dim MyEnhancedObj As enhancedS7Config = enhancedCollection.First(Function(x)
                                                                                 Return x.BaseConfig.MyGuid = MyConfig.Parent.MyGuid
                                                                             End Function)


            ' Nun zugriff serialisieren.
            SyncLock MyEnhancedObj._LockObjectWrite
                ' Sind wir Byte alignend?
                If MyConfig.Typ = S7Types._Bit Then
                    ' Bits are sent as a whole byte. Every active bit config at the same DB and byte
                    ' Position is rebuilt from its data point, so sending one bit also resends its
                    ' neighbours. Example: bits 0 and 3 at Position 4 with values "1" and "0" give
                    ' byte 0x01, written to DB byte 4.
                    SendByteBlock(MyConfig.Parent.WriteConfigs.Where(Function(x)
                                                                         Return x.Position = MyConfig.Position AndAlso x.DBNumber = MyConfig.DBNumber AndAlso x.Typ = S7Types._Bit AndAlso x.istAktiv = 1
                                                                     End Function), MyEnhancedObj)
                Else
                    SendSingle(MyConfig, MyEnhancedObj)
                End If

            End SyncLock
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one byte from the given bit configs, each setting its BitPosition in a buffer that
    ''' starts at zero, and writes it to the DB and Position of the first config. Any bit with no
    ''' active config in that byte is therefore written as 0, overwriting what the PLC held.
    ''' Example: if only bit 2 is active with "1", the byte written is 0x04 and bits 0, 1 and 3 to 7
    ''' are cleared.
    ''' </summary>
    Public Sub SendByteBlock(ByVal MyList As IEnumerable(Of clsConfigS7WriteConfig), ByVal myEnhancedObj As enhancedS7Config)
        Try

            Dim readBuffer As Byte() = New Byte(0) {}
            Dim HasToSend As Boolean = False
            For Each MyConfigItem In MyList
                ' daten in buffer schreiben.
                If WriteSomeStuffToBuffer(readBuffer, MyConfigItem) Then
                    HasToSend = True
                End If
            Next


            ' Nothing is sent when no config could be put into the buffer.
            If HasToSend Then
                Dim MyResult As Integer = -1
                While MyResult <> 0
                    If Not AllowWorking Then
                        Exit While
                    End If
                    InfiniteS7Connect(myEnhancedObj)
                    MyResult = myEnhancedObj.MyS7Client.DBWrite(MyList(0).DBNumber, MyList(0).Position, readBuffer.Length, readBuffer)
                    LogInfo($"writeresult:{MyResult}")
                    ' A failure while still connected ends the attempt. A lost connection loops
                    ' back to reconnect and write again.
                    If MyResult <> 0 AndAlso myEnhancedObj.MyS7Client.Connected Then Exit While
                End While

            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one non-bit value of GetSizeByS7Type bytes at the config's DB and Position. The
    ''' buffer is rebuilt from the data point's current LastValue on every attempt, so a write
    ''' retried after a reconnect sends the newest value rather than the one that triggered it. A
    ''' value that cannot be converted ends the loop without writing.
    ''' </summary>
    Public Sub SendSingle(ByVal MyConfig As clsConfigS7WriteConfig, ByVal myEnhancedObj As enhancedS7Config)
        Try

            Dim MyResult As Integer = -1

            ' Welche DB 

            While MyResult <> 0

                If Not AllowWorking Then
                    Exit While
                End If

                InfiniteS7Connect(myEnhancedObj)
                Dim MySize As Integer = clsConfigS7Base.GetSizeByS7Type(MyConfig.Typ)

                Dim readBuffer As Byte() = New Byte(MySize - 1) {}
                ' daten in buffer schreiben.

                If Not WriteSomeStuffToBuffer(readBuffer, MyConfig) Then
                    Exit While
                Else
                    MyResult = myEnhancedObj.MyS7Client.DBWrite(MyConfig.DBNumber, MyConfig.Position, readBuffer.Length, readBuffer)
                    LogInfo($"writeresult:{MyResult}")
                    If MyResult <> 0 AndAlso myEnhancedObj.MyS7Client.Connected Then Exit While

                End If
            End While

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Converts the linked data point's LastValue text to the config's S7 type and puts it at
    ''' offset 0 of the buffer; the DB address is passed to DBWrite separately. Returns False for
    ''' unsupported types or failed conversions, which are logged. For example, "300" as Byte or
    ''' "40000" as Int overflows. Numbers are parsed with the current culture.
    ''' </summary>
    Public Function WriteSomeStuffToBuffer(ByRef db1Buffer As Byte(), ByVal MyConfig As clsConfigS7WriteConfig) As Boolean
        Dim MyReturn As Boolean = True
        Try
            Select Case MyConfig.Typ
                Case S7Types._Bit
                    Dim MyBit As Boolean = False
                    ' Only the exact text "1" sets the bit; any other text, such as "true", clears
                    ' it.
                    If MyConfig.realDKRef.LastValue = "1" Then
                        MyBit = True
                    End If
                    Sharp7.S7.SetBitAt(db1Buffer, 0, MyConfig.BitPosition, MyBit)
                Case S7Types._Byte
                    Dim MyByte As Byte = Convert.ToByte(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetByteAt(db1Buffer, 0, MyByte)
                Case S7Types._Char
                    Dim MyChar As String = MyConfig.realDKRef.LastValue
                    Sharp7.S7.SetCharsAt(db1Buffer, 0, MyChar)
                Case S7Types._S5Time
                    Dim MyS5Time As Integer = Convert.ToInt32(MyConfig.realDKRef.LastValue)
                    ' No S5Time is put into the buffer (the read side reads none either), so the
                    ' write is reported as failed and not sent.
                    MyReturn = False
                Case S7Types._DInt
                    Dim MyDINT As Integer = Convert.ToInt32(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetDIntAt(db1Buffer, 0, MyDINT)
                Case S7Types._DWord
                    Dim MyDWord As UInteger = Convert.ToUInt32(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetDWordAt(db1Buffer, 0, MyDWord)
                Case S7Types._Int
                    Dim MyInt16 As Short = Convert.ToInt16(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetIntAt(db1Buffer, 0, MyInt16)
                Case S7Types._Real
                    Dim MyReal As Single = Convert.ToSingle(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetRealAt(db1Buffer, 0, MyReal)
                Case S7Types._Time
                    ' TimeSpan.Parse expects text such as "00:01:30"; other formats throw and are
                    ' logged.
                    Dim MyTimeSpan As TimeSpan = TimeSpan.Parse(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetS7TimespanAt(db1Buffer, 0, MyTimeSpan)
                Case S7Types._Word
                    Dim MyUInt16 As UShort = Convert.ToUInt16(MyConfig.realDKRef.LastValue)
                    Sharp7.S7.SetWordAt(db1Buffer, 0, MyUInt16)
                Case Else
                    MyReturn = False
            End Select
        Catch ex As Exception
            LogError(ex)
            MyReturn = False
        End Try


        Return MyReturn

    End Function

    ''' <summary>
    ''' Makes sure the PLC's client exists and is connected, creating it on first use. Because of
    ''' the per-PLC connect lock, a read and a write that both find the link down run only one
    ''' connect loop; the second waits and then sees Connected. ConnectTo is retried without delay
    ''' until it returns 0, or until AllowWorking is cleared, in which case this returns
    ''' unconnected. Callers must therefore check their own DB call's result.
    ''' </summary>
    Private Sub InfiniteS7Connect(ByRef MyConnectionClass As enhancedS7Config)
        Try

            SyncLock MyConnectionClass._LockObjectConnect

                If MyConnectionClass.MyS7Client Is Nothing Then
                    ' We need a connection.
                    ' This is the first connection loop.
                    ' And we are not connected.
                    MyConnectionClass.MyS7Client = New Sharp7.S7Client
                    ' Endless loop until we are connected.

                    Dim MyResult As Integer = 666

                    While MyResult <> 0
                        If Not AllowWorking Then
                            Exit While
                        End If

                        MyResult = MyConnectionClass.MyS7Client.ConnectTo(MyConnectionClass.BaseConfig.IP, MyConnectionClass.BaseConfig.Rack, MyConnectionClass.BaseConfig.Slot)
                        ' Debug output only; without it, failed connect attempts leave no trace.
                        If HostSettings.DebugShowConsole Then
                            Console.WriteLine($"ConnectResult: {MyResult}")
                            Console.WriteLine($"ConnectResult: {MyConnectionClass.MyS7Client.LastError}")
                            Console.WriteLine($"ConnectResult: {MyConnectionClass.MyS7Client.ErrorText(MyResult)}")
                        End If
                    End While
                Else
                    ' Sind wir verbunden?
                    If Not MyConnectionClass.MyS7Client.Connected Then

                        Dim MyResult As Integer = 666

                        While MyResult <> 0
                            If Not AllowWorking Then
                                Exit While
                            End If

                            MyResult = MyConnectionClass.MyS7Client.ConnectTo(MyConnectionClass.BaseConfig.IP, MyConnectionClass.BaseConfig.Rack, MyConnectionClass.BaseConfig.Slot)
                            If HostSettings.DebugShowConsole Then
                                Console.WriteLine($"ConnectResult: {MyResult}")
                                Console.WriteLine($"ConnectResult: {MyConnectionClass.MyS7Client.LastError}")
                                Console.WriteLine($"ConnectResult: {MyConnectionClass.MyS7Client.ErrorText(MyResult)}")
                            End If
                        End While


                    End If
                End If

            End SyncLock

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runtime messages go through these two helpers, while load uses the start-up logging
    ''' variants.
    ''' </summary>
    Private Sub LogInfo(ByVal info As String)
        LogInfoAndPush(info, False)
    End Sub
    Private Sub LogError(ByVal ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ' New Async methods

    Public Overrides Async Function LoadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' CopiedLoad catches its own errors, so success is returned even when loading failed. ct
        ' is not observed.
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ByVal ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' Unload likewise always reports success and does not pass ct on.
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function


End Class
