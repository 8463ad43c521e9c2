' Connects a Beckhoff I/O station over ADS with the cached clsDataKonfig objects, in both
' directions. Start sizes a read image and a write image from the configured blocks, links each
' block to its cached object through RefDK, opens two ADS clients and starts a timer. On each
' tick, counted against ReadCycle and WriteCycle, the whole read image is fetched and each read
' block is decoded into a value for the cache's database writer, and the whole write image is
' sent. Between ticks, ValueChanged handlers on the referenced objects patch _WBytes, so that
' array is shared between those handlers and the timer. Quit stops the timer and closes both
' clients.
Imports SiMon_Classes
Imports System.Timers
Imports System.Text
Imports System.Runtime.CompilerServices
Imports TwinCAT.Ads
Imports System.BitConverter


Public Class ClsBeckhoffRuntime
    Inherits clsConfigBeckhoffNet

    ''' <summary>
    ''' Prefix for every log line; the constructor replaces it when it is given a non-empty name.
    ''' </summary>
    Private SystemName As String = "[ClsBeckhoffRuntime]"
    ''' <summary>
    ''' Used both to resolve each block's RefDK name to its object and to reach xNetDB when decoded
    ''' values are stored.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    ''' <summary>
    ''' Read process image. It is sized by InitBytes and refilled in place by every ADS read, and
    ''' each read block decodes its value starting at its OffsetByte.
    ''' </summary>
    Private _RBytes As Byte()
    ''' <summary>
    ''' Write process image. It stays Nothing until InitBytes sizes it, and Write2Beckhoff skips
    ''' sending while it is Nothing. Handlers change single bits or words in it, and each write
    ''' cycle sends the whole array.
    ''' </summary>
    Private _WBytes As Byte()

    ''' <summary>
    ''' No interval is set here, so the System.Timers.Timer default of 100 ms applies. Elapsed runs
    ''' on a thread-pool thread.
    ''' </summary>
    Public MyTimer As New Timer()
    ''' <summary>
    ''' Reads and writes use separate clients so each can connect to its own port and reconnect on
    ''' its own.
    ''' </summary>
    Public MyWriteADSClient As New AdsClient()
    Public MyReadADSClient As New AdsClient()

    Public Sub New(ByVal cache As clsCache, ByVal _systemname As String)
        MyBase.New()
        _Cache = cache
        If Not String.IsNullOrEmpty(_systemname) Then
            SystemName = _systemname
        End If
    End Sub

    ''' <summary>
    ''' The order matters. InitBytes must run first because InitDKChangeHandler calls
    ''' BeckhoffWrite2IO at once, and that writes into _WBytes. The timer starts last, after both
    ''' connection attempts. An exception in any step is logged and skips every step after it.
    ''' </summary>
    Public Sub Start()
        Try
            'Init byte arrays and DK change handler
            'InitBytes wants the read and write blocks to be calculated
            InitBytes()
            InitDKChangeHandler()


            AddHandler MyTimer.Elapsed, AddressOf Me.DoPerTimer

            ConnectReadADS()
            ConnectWriteADS()
            MyTimer.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts right by bitNr masked to 0..15 and keeps the lowest bit, so the result is 0 or 1. For
    ''' example, value 0x0005 with bitNr 2 gives 5 &gt;&gt; 2 = 1, and 1 And 1 = 1.
    ''' </summary>
    Private Function GetBit(ByRef myByte As Int16, ByVal bitNr As Integer) As Integer
        Try
            GetBit = (myByte >> (bitNr And 15)) And 1
        Catch ex As Exception
            GetBit = 0
        End Try
    End Function

    ''' <summary>
    ''' ORs a one-bit mask into the byte. For bitNr above 7 the mask does not fit in CByte, the
    ''' exception is swallowed, and the byte keeps its old value.
    ''' </summary>
    Private Sub SetBit(ByRef myByte As Byte, ByVal bitNr As Integer)
        Try
            myByte = CByte(CUInt(myByte) Or CUInt(CByte(1 << bitNr)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ANDs with the inverted mask. For example, 0x0F with bit 1 gives mask 0x02, inverted to 0xFD,
    ''' so the result is 0x0D.
    ''' </summary>
    Private Sub UnSetBit(ByRef myByte As Byte, ByVal bitNr As Integer)
        Try
            myByte = CByte(CUInt(myByte) And CUInt(Not CByte(1 << bitNr)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets or clears one bit depending on newValue. It has the same swallowed-overflow behaviour
    ''' as SetBit for bit numbers above 7.
    ''' </summary>
    Private Sub SetBit2Value(ByRef myByte As Byte, ByVal bitNr As Integer, ByVal newValue As Boolean)
        Try
            If (newValue) Then
                myByte = CByte(CUInt(myByte) Or CUInt(CByte(1 << bitNr)))
            Else
                myByte = CByte(CUInt(myByte) And CUInt(Not CByte(1 << bitNr)))
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ValueChanged handler, also called once directly from InitDKChangeHandler with e set to
    ''' Nothing. It scans every write block and updates each one whose RefDK matches the sender's
    ''' sName, so one object can drive several outputs. Digital devices set a single bit. Analog
    ''' devices copy the two low-order bytes of the scaled Integer to OffsetByte. The change only
    ''' reaches the terminal at the next write cycle.
    ''' </summary>
    Private Sub BeckhoffWrite2IO(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Dim DK As clsDataKonfig = sender

            If IsNothing(DK) Then
                Exit Sub
            End If

            For Each ConfigBlock As clsConfigBeckhoffWriteBlock In WriteBlock
                If ConfigBlock.RefDK = DK.sName Then
                    Select Case ConfigBlock.BeckhoffDevice

                        Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL2012         'Write coil - Bool
                            BeckhoffWrite2IOHelperSetBit(ConfigBlock, DK)

                        Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL2408         'Write digial input
                            BeckhoffWrite2IOHelperSetBit(ConfigBlock, DK)

                        Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL2114          'Write digital output - always bool
                            BeckhoffWrite2IOHelperSetBit(ConfigBlock, DK)

                        Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL4001           'Value/10*32767   Int16  | Mapping: 0 = 0 | 100.0 = 327.670       Must start at byte number, has no bit settings |  Wert / 10*32767
                            Select Case DK.valuetyp
                                Case clsDataKonfig.DataKonfigTyp._Bool
                                    Array.Copy(BitConverter.GetBytes(DK.lastvaluebool * 10 * 32767), 0, _WBytes, ConfigBlock.OffsetByte, 2)

                                Case clsDataKonfig.DataKonfigTyp._Integer
                                    ' For example, lastvalueint 5 gives 5 / 10 * 32767 = 16383.5.
                                    ' CInt rounds half to even, giving 16384, so bytes 0x00 and
                                    ' 0x40 are written on a little-endian machine.
                                    Array.Copy(BitConverter.GetBytes(CInt(DK.lastvalueint / 10 * 32767)), 0, _WBytes, ConfigBlock.OffsetByte, 2)

                                Case clsDataKonfig.DataKonfigTyp._Numeric
                                    Array.Copy(BitConverter.GetBytes(CInt(DK.lastvaluenumeric / 10 * 32767)), 0, _WBytes, ConfigBlock.OffsetByte, 2)
                            End Select

                        ' Uses the same scaling and byte layout as KL4001.
                        Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL4408
                            Select Case DK.valuetyp
                                Case clsDataKonfig.DataKonfigTyp._Bool
                                    Array.Copy(BitConverter.GetBytes(DK.lastvaluebool * 10 * 32767), 0, _WBytes, ConfigBlock.OffsetByte, 2)

                                Case clsDataKonfig.DataKonfigTyp._Integer
                                    Array.Copy(BitConverter.GetBytes(CInt(DK.lastvalueint / 10 * 32767)), 0, _WBytes, ConfigBlock.OffsetByte, 2)

                                Case clsDataKonfig.DataKonfigTyp._Numeric
                                    Array.Copy(BitConverter.GetBytes(CInt(DK.lastvaluenumeric / 10 * 32767)), 0, _WBytes, ConfigBlock.OffsetByte, 2)
                            End Select
                    End Select
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the last value that matches valuetyp and passes it as the bit state. Integer and
    ''' Numeric values convert implicitly to Boolean, so any nonzero value, such as 0.3, sets the
    ''' bit and only 0 clears it.
    ''' </summary>
    Private Sub BeckhoffWrite2IOHelperSetBit(ByVal _CN As clsConfigBeckhoffBlock, ByVal _dk As clsDataKonfig)
        Select Case _dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                SetBit2Value(_WBytes(_CN.OffsetByte), _CN.OffsetBit, _dk.lastvaluebool)

            Case clsDataKonfig.DataKonfigTyp._Integer
                SetBit2Value(_WBytes(_CN.OffsetByte), _CN.OffsetBit, _dk.lastvalueint)

            Case clsDataKonfig.DataKonfigTyp._Numeric
                SetBit2Value(_WBytes(_CN.OffsetByte), _CN.OffsetBit, _dk.lastvaluenumeric)
        End Select
    End Sub

    ''' <summary>
    ''' Resolves each block's RefDK name once, at start. A name not found in the cache leaves
    ''' realDKRef as Nothing. Such a write block gets no handler, and such a read block is later
    ''' rejected by BeckhoffReadFromIOHelperWrite2DB.
    ''' </summary>
    Private Sub InitDKChangeHandler()
        Try
            Dim cache = _Cache

            For Each ConfigBlock As clsConfigBeckhoffWriteBlock In WriteBlock
                ConfigBlock.realDKRef = cache.GetDKFromCacheBySname(ConfigBlock.RefDK)

                If (ConfigBlock.realDKRef IsNot Nothing) Then
                    ' When two write blocks name the same object, the handler is attached twice.
                    ' Each change then rewrites the same bytes twice, with the same result.
                    AddHandler ConfigBlock.realDKRef.ValueChanged, AddressOf BeckhoffWrite2IO
                    'After initially adding the listener, write to io once manually, just in case we miss the first change
                    BeckhoffWrite2IO(ConfigBlock.realDKRef, Nothing)
                End If
            Next

            For Each CN As clsConfigBeckhoffReadBlock In ReadBlock
                CN.realDKRef = cache.GetDKFromCacheBySname(CN.RefDK)
            Next

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both arrays are always resized, even when the first resize fails. success is False if either
    ''' resize failed, but it is only logged.
    ''' </summary>
    Private Sub InitBytes()
        If HostSettings.DebugBeckhoff Then
            LogInfoAndPush($"{SystemName} Resizing byte array")
        End If
        Dim success As Boolean = RedimByteArray(_RBytes, ReadBlock, "Read")
        success = If(RedimByteArray(_WBytes, WriteBlock, "Write") = False, False, success)
        If HostSettings.DebugBeckhoff Then
            LogInfoAndPush($"{SystemName} Resizing byte array was successful: {success}")
        End If
    End Sub

    ''' <summary>
    ''' Sizes the array to end just after the block with the highest OffsetByte; on ties the first
    ''' such block is kept. BIT and BYTE blocks need 1 byte and INT and UINT blocks need 2. For
    ''' example, with blocks at offsets 0 and 4, where the one at 4 is INT, the size is 6. An empty
    ''' list returns True and leaves the array untouched. An unrecognised BType leaves NewSize at 0,
    ''' which gives a zero-length array. ReDim discards any old contents.
    ''' </summary>
    Private Function RedimByteArray(ByRef byteArray As Byte(), beckhoffBlocks As IEnumerable(Of clsConfigBeckhoffBlock), debugString As String) As Boolean
        Try
            If beckhoffBlocks.Any = False Then
                Return True
            End If
            Dim Max As clsConfigBeckhoffBlock = beckhoffBlocks(0)
            For Each Config In beckhoffBlocks
                If Config.OffsetByte > Max.OffsetByte Then
                    Max = Config
                End If
            Next
            Dim NewSize As Integer
            Select Case Max.BType.ToUpper
                Case "BIT"
                    NewSize = Max.OffsetByte + 1
                Case "BYTE"
                    NewSize = Max.OffsetByte + 1
                Case "INT"
                    NewSize = Max.OffsetByte + 2
                Case "UINT"
                    NewSize = Max.OffsetByte + 2
            End Select

            ReDim byteArray(NewSize - 1)

            If HostSettings.DebugBeckhoff Then
                LogInfoAndPush($"{SystemName} {debugString} Bytearray length is now: {byteArray.Length}")
            End If

            Return True
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function

    'Try connecting write.
    'NOTE: For whatever reason, local writing does not work with the connect method, needs to be so - 'MyWriteADSClient.Connect(AmsNetId.Local, WritePort)' instead of 'MyAdsClient.Connect(BeckhoffNetId, WritePort)'
    Private Sub ConnectWriteADS()
        Try
            ' The comparison with LOCAL ignores case and selects the local AMS NetId. Any other
            ' text is passed on as the NetId. This runs at start and again before each write while
            ' the client reports that it is not connected.
            If BeckhoffNetId.ToUpper = "LOCAL" Then
                MyWriteADSClient.Connect(AmsNetId.Local, WritePort)
                If HostSettings.DebugBeckhoff Then
                    LogInfoAndPush($"{SystemName} try connect write {sName}:LOCAL:{WritePort}")
                End If
            Else
                MyWriteADSClient.Connect(BeckhoffNetId, WritePort)
                If HostSettings.DebugBeckhoff Then
                    LogInfoAndPush($"{SystemName} try connect write {sName}:{BeckhoffNetId}:{WritePort}")
                End If
            End If

            If HostSettings.DebuggerVersion OrElse HostSettings.DebugBeckhoff Then
                LogInfoAndPush($"{SystemName} try connect write {sName}:{WriteGrp}/{WriteOfs} isconnected:{MyWriteADSClient.IsConnected}")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    'Try connecting read.
    'NOTE: For whatever reason, local reading does not work with the connect method, needs to be so - 'MyReadADSClient.Connect(AmsNetId.Local, ReadPort)' instead of 'MyReadADSClient.Connect(BeckhoffNetId, ReadPort)'
    Private Sub ConnectReadADS()
        Try
            ' Mirrors ConnectWriteADS with the read client and ReadPort.
            If BeckhoffNetId.ToUpper = "LOCAL" Then
                MyReadADSClient.Connect(AmsNetId.Local, ReadPort)
                If HostSettings.DebugBeckhoff Then
                    LogInfoAndPush($"{SystemName} try connect read {sName}:LOCAL:{ReadPort}")
                End If
            Else
                MyReadADSClient.Connect(BeckhoffNetId, ReadPort)
                If HostSettings.DebugBeckhoff Then
                    LogInfoAndPush($"{SystemName} try connect read {sName}:{BeckhoffNetId}:{ReadPort}")
                End If
            End If

            If HostSettings.DebuggerVersion OrElse HostSettings.DebugBeckhoff Then
                LogInfoAndPush($"{SystemName} try connect read {sName}:{ReadGrp}/{ReadOfs} isconnected:{MyReadADSClient.IsConnected}")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped before its handler is removed, so no new tick starts while the clients
    ''' are being closed. Handler removal has its own Try, so a failure there still lets both
    ''' clients close.
    ''' </summary>
    Public Sub Quit()
        Try
            MyTimer.Stop()
            Try
                RemoveHandler MyTimer.Elapsed, AddressOf Me.DoPerTimer
            Catch ex As Exception
                LogError(ex)
            End Try
            MyWriteADSClient.Close()
            MyReadADSClient.Close()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Static counters keep their values between ticks. For example, with ReadCycle 3, reads happen
    ''' on ticks 3, 6 and 9, and a cycle of 0 or 1 acts on every tick. RWorder must be exactly
    ''' lowercase "rw" for read-first order; any other value writes first.
    ''' </summary>
    Private Sub DoPerTimer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            Static ElapsedTimerWriteCount As Integer = 0   'Allows for writing every WriteCycle times the elapsed event
            Static ElapsedTimerReadCount As Integer = 0    'Allows for reading every ReadCycle times the elapsed event

            ElapsedTimerReadCount += 1
            ElapsedTimerWriteCount += 1

            If (RWorder = "rw") Then
                'Order read->write
                If ElapsedTimerReadCount >= ReadCycle Then
                    ElapsedTimerReadCount = 0
                    BeckhoffReadFromIO()
                End If
                If ElapsedTimerWriteCount >= WriteCycle Then
                    ElapsedTimerWriteCount = 0
                    Write2Beckhoff()
                End If
            Else
                'Order write->read
                If ElapsedTimerWriteCount >= WriteCycle Then
                    ElapsedTimerWriteCount = 0
                    Write2Beckhoff()
                End If
                If ElapsedTimerReadCount >= ReadCycle Then
                    ElapsedTimerReadCount = 0
                    BeckhoffReadFromIO()
                End If
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub Write2Beckhoff()
        Try
            ' If the reconnect attempt fails, the Write below throws, and the error is handled in
            ' the Catch; the next write cycle tries again.
            If (MyWriteADSClient.IsConnected = False) Then ConnectWriteADS()

            'Only write if data is available
            If _WBytes IsNot Nothing Then
                ' The whole image goes out in one request to the configured index group and
                ' offset.
                MyWriteADSClient.Write(WriteGrpUInt32, WriteOfsUInt32, _WBytes)
            End If
        Catch ex As Exception
            If ex.HResult = -2146233088 Then
                'Timeout exception
                LogInfoAndPush($"{SystemName} timeout while writing to {MyWriteADSClient.Address.NetId}")
            Else
                LogError(ex)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' One ADS read refills _RBytes; then each read block is decoded from its own offset. newValue
    ''' starts as NaN, so a block whose value is never set is not stored. Unsupported devices are
    ''' skipped with Continue For.
    ''' </summary>
    Private Sub BeckhoffReadFromIO()
        Try
            'Check if still connected, otherwise try to reconnect
            If (MyReadADSClient.IsConnected = False) Then
                ConnectReadADS()
            End If

            'Read data from beckhoff
            If HostSettings.DebugBeckhoff Then
                LogInfoAndPush($"{SystemName} Trying to read {_RBytes.Length} bytes from group: {ReadGrp}, index: {ReadOfs}")
            End If
            ' The client fills the existing buffer, so the number of bytes requested equals the
            ' size InitBytes computed.
            MyReadADSClient.Read(ReadGrpUInt32, ReadOfsUInt32, _RBytes)
            If HostSettings.DebugBeckhoff Then
                LogInfoAndPush($"{SystemName} Finished reading from io")
            End If

            'Distribute data to respective datakonfig change events
            For Each CN As clsConfigBeckhoffReadBlock In ReadBlock
                Dim newValue As Double = Double.NaN
                Dim DeviceName = CN.BeckhoffDevice.ToString()

                Select Case CN.BeckhoffDevice
                    ' One byte is copied into a two-byte buffer so ToInt16 can read it, and bits 8
                    ' to 15 therefore always read 0. For example, byte 0x24 with OffsetBit 2 gives
                    ' 0x24 >> 2 = 9, and 9 And 1 = 1.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL1408          '(1003)    - Byte       01 ->0000 0001  | Mapping: 0 = 0 | 1 = 1                                               |  Base 2
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 1)
                        If Not (CN.OffsetByte <> 82 AndAlso CN.OffsetByte <> 81) OrElse CN.OffsetByte = 83 Then
                            LogInfoAndPush($"{SystemName} {CN.OffsetByte} check in {BitConverter.ToInt16(tmpByte)} for Bit number {CN.OffsetBit} {GetBit(BitConverter.ToInt16(tmpByte), CN.OffsetBit)}")
                        End If
                        newValue = GetBit(BitConverter.ToInt16(tmpByte), CN.OffsetBit)
                    ' Maps a signed raw value from 0..32767 onto 4..20. For example, raw 16384
                    ' gives 16384 / 32767 * 16 + 4 ≈ 12.0005, which is rounded to 12.0.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL3022          '(1005)    - Int16 (short)    00 00  ->0000 0000 0000 0000 | Mapping: 00.00 V = 4 mA 7FFF = 10V |                            |                                                         |  Wert / 32767*16 + 4
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 2)
                        newValue = Math.Round((BitConverter.ToInt16(tmpByte) / 32767) * 16 + 4, 2)
                    ' Divides the raw value by 100 and rounds to one decimal. For example, raw
                    ' 2357 gives 23.57, which becomes 23.6.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL3208           '(1002)    - Int16 (short)    00 00  ->0000 0000 0000 0000 | Mapping: 0 = 0 | 0FFF = 4095 | 7FFF = fehler | 8000 = -4095 Muss mit nullbit beginnen | Not Usable !!!!
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 2)
                        newValue = Math.Round(BitConverter.ToInt16(tmpByte) / 100, 1)
                    ' The same division as KL3208 without rounding, so raw 2357 stays 23.57.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL3208notrounded           '(1008)    - Int16 (short)    00 00  ->0000 0000 0000 0000 | Mapping: 0 = 0 | 0FFF = 4095 | 7FFF = fehler | 8000 = -4095 Muss mit nullbit beginnen | Real 3314 ME !!!!
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 2)
                        newValue = BitConverter.ToInt16(tmpByte) / 100
                    ' Maps 0..32767 onto 0..10 with one decimal. For example, raw 16384 gives
                    ' 5.0002, which becomes 5.0.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL3468           '(1004)    - Int16 (short)    00 00  ->0000 0000 0000 0000 | Mapping: 0 = 0 | 100.0 = 327.670 | Must start at byte number, has no bit settings |  Wert / 32767*10
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 2)
                        Dim test = BitConverter.ToInt16(tmpByte)
                        newValue = Math.Round(test / 32767 * 10, 1)
                        If HostSettings.DebugBeckhoff Then
                            LogInfo($"{SystemName} Parsing '{DeviceName}': raw value: {test}, final value: {newValue}")
                        End If
                    ' Reads the two bytes as an unsigned count with no scaling, so 0xFFFF becomes
                    ' 65535.
                    Case clsConfigBeckhoffBlock.eBeckhoffDevices.KL1501         '(1007)    - UInt16 (ushort)  00 00  ->0000 0000 0000 0000 | Mapping: 0 = 0 | 100.0 = 327.670 | Must start at byte number, has no bit settings |  Wert / 32767*10
                        Dim tmpByte(1) As Byte
                        Array.Copy(_RBytes, CN.OffsetByte, tmpByte, 0, 2)
                        newValue = BitConverter.ToUInt16(tmpByte)
                    Case Else
                        If HostSettings.DebugBeckhoff Then
                            LogInfoAndPush($"{SystemName} Unsupported beckhoff type: {CN.BeckhoffDevice}")
                        End If
                        Continue For
                End Select

                ' Every supported device reaches this point, and the helper decides whether the
                ' value is stored.
                BeckhoffReadFromIOHelperWrite2DB(newValue, CN.realDKRef)
            Next
        Catch ex As Exception
            If ex.HResult = -2146233088 Then
                'Timeout exception
                LogErrorAndPush($"{SystemName} timeout while reading from {MyWriteADSClient.Address.NetId}")
            Else
                LogErrorAndPush(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a missing object reference and NaN. It stores the value only when it differs from
    ''' the object's last value for its valuetyp, which keeps repeated reads of an unchanged input
    ''' from reaching the database. The timestamp is taken at decode time. A valuetyp other than the
    ''' three listed stores nothing.
    ''' </summary>
    Private Sub BeckhoffReadFromIOHelperWrite2DB(ByVal newValue As Double, ByVal DK As clsDataKonfig)
        Dim cache = _Cache

        If DK Is Nothing OrElse DK.sName Is Nothing Then
            'Invalid datakonfig setting
            If HostSettings.DebugBeckhoff Then
                LogInfoAndPush("Invalid datakonfig setting while trying to read")
            End If
            Exit Sub
        End If

        'double.nan is currently used as a kind of null in sql, not as an actual value, so do not try to write it
        If Double.IsNaN(newValue) Then
            If HostSettings.DebugBeckhoff Then
                LogInfoAndPush("Invalid write-value (Is NaN)")
            End If
            Exit Sub
        End If

        If HostSettings.DebugBeckhoff Then
            Dim sName = DK.sName
            LogInfo($"{SystemName} Writing dk: {sName}: {newValue}")
        End If

        Select Case DK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Numeric
                ' This is an exact Double comparison, so a change in the last decimal counts as a
                ' new value.
                If DK.lastvaluenumeric = newValue Then Exit Sub
                cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(
                DK,                     'Ref zur Meinung
                CInt(DK.valuetyp),      'Istwert Typ
                DateTime.Now,           'exacttimecodeforDB
                0,                      'Wert als Int
                0,                      'Wert als Bool
                newValue,               'Wert als Num/ Double
                "")                     'Wert als String

            Case clsDataKonfig.DataKonfigTyp._Integer
                ' The implicit conversion rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                Dim newValueAsInt As Integer = newValue
                If DK.lastvalueint = newValueAsInt Then Exit Sub
                cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(
                DK,                     'Ref zur Meinung
                CInt(DK.valuetyp),      'Istwert Typ
                DateTime.Now,           'exacttimecodeforDB
                newValueAsInt,          'Wert als Int
                0,                      'Wert als Bool
                0,                      'Wert als Num/ Double
                "")                     'Wert als String

            Case clsDataKonfig.DataKonfigTyp._Bool
                ' The value is first rounded to an integer, then any nonzero result becomes 1. For
                ' example, 0.4 gives 0 and 0.6 gives 1.
                Dim newValueAsBool As Integer = newValue
                If newValueAsBool <> 0 Then newValueAsBool = 1
                If DK.lastvaluebool = newValueAsBool Then Exit Sub
                cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(
                DK,                     'Ref zur Meinung
                CInt(DK.valuetyp),      'Istwert Typ
                DateTime.Now,           'exacttimecodeforDB
                0,                      'Wert als Int
                newValueAsBool,         'Wert als Bool
                0,                      'Wert als Num/ Double
                "")                     'Wert als String
        End Select
    End Sub

End Class
