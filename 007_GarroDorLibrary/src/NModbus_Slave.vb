Imports Modbus
Imports System.Net.Sockets
Imports System.Net
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports GarroDor.Library.clsCache
Imports System.Threading
Imports Modbus.Device
Imports System.Reflection
Imports System.Collections

''' <summary>
''' Exposes configured data points as a Modbus TCP slave, serving reads from cached values and
''' passing writes back into the DB through the converter module. The constructor builds one
''' listener, creates a slave per configured unit ID on it, hooks both handlers and starts each
''' slave listening in the background. A read request first clears the requested range in that
''' slave's data store, then fills each configured address from the cache. A completed single write
''' is matched against the same data point list and written through the converter. stopWork is the
''' counterpart to the constructor: it stops the listener and detaches and disposes every slave it
''' created.
''' </summary>
Public Class NModbus_Slave

    ''' <summary>
    ''' Default log prefix, replaced in the constructor only when a non-empty sysname is given.
    ''' </summary>
    Private SystemName As String = "[NModbus_Slave]"

    Private tcpListener As TcpListener
    Private slaves As New ObservableCollection(Of ModbusTcpSlave)
    ''' <summary>
    ''' Configured data points, each matched by function type, unit ID and StartAddress, which is
    ''' compared with the protocol address plus one.
    ''' </summary>
    Private DKAddrs As ObservableCollection(Of clsConfigNModbusDKAddr)

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _HostModules As IHostModuleFactory
    ''' <summary>
    ''' Resolved from the host module factory on every access rather than stored.
    ''' </summary>
    Public ReadOnly Property NModBusConverter As IO_NModbus_ConverterModule
        Get
            Return DirectCast(_HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule)
        End Get
    End Property

    ''' <summary>
    ''' Failures are logged, not thrown. UnitIDs is parsed before the loop, so a non-numeric entry
    ''' such as "1|x" means no slave is created at all.
    ''' </summary>
    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, config As clsConfigNModbusSlave, sysname As String)

        Try

            If Not String.IsNullOrEmpty(sysname) Then SystemName = sysname

            ' Create a new socket listener.
            Dim ipAddress As IPAddress = IPAddress.Any
            ' IPAddress.Any accepts connections on every local interface.
            tcpListener = New TcpListener(ipAddress, config.Port)

            slaves.Clear()
            ' Copies the configured items into a new collection, so later changes to the
            ' configuration's list are not seen here.
            DKAddrs = New ObservableCollection(Of clsConfigNModbusDKAddr)(config.DKAddrs)

            ' Get a list of slave unit IDs
            Dim UnitIDList = config.UnitIDs.Split("|").ToList().ConvertAll(Function(str) Integer.Parse(str))

            ' Create a slave for each slave ID
            For Each ID As Integer In UnitIDList
                ' Every unit ID shares this one listener. For example, "1|2" gives two slaves on
                ' the same port.
                Dim slave As ModbusTcpSlave = ModbusTcpSlave.CreateTcp(ID, tcpListener)
                AddHandler slave.ModbusSlaveRequestReceived, AddressOf OnModbusSlaveRequestReceived
                AddHandler slave.WriteComplete, AddressOf OnModbusSlaveWriteComplete
                ' Start up as a seperate thread
                Task.Run(Function() slave.ListenAsync())
                If HostSettings.DebuggerVersion OrElse HostSettings.DebugModBus Then
                    LogInfoForHostStartUpAndPush($"{SystemName} started Server {config.SName} on Port {config.Port} UnitID {ID} with {config.DKAddrs.Count} datapoints")
                End If
                slaves.Add(slave)
            Next 'ID

        Catch ex As Exception
            LogError(ex, False, False)
        End Try

        _Cache = cache
        _HostModules = hostModules

    End Sub

    ''' <summary>
    ''' Builds the response data just before the read is answered. Each requested address is found
    ''' in DKAddrs, and its cached value is converted and written into the sender's data store.
    ''' </summary>
    Private Sub OnModbusSlaveRequestReceived(sender As Object, e As ModbusSlaveRequestEventArgs)

        Try

            Dim ModbusFunctionCode As ModbusFunctionType = Nothing
            Dim ModbusStartAddress As Integer

            ' Only read codes 1 to 4 are handled. Any other code returns without touching the data
            ' store.
            Select Case e.Message.FunctionCode
                Case 1
                    ModbusFunctionCode = ModbusFunctionType.Coil
                Case 2
                    ModbusFunctionCode = ModbusFunctionType.DiscreteInput
                Case 3
                    ModbusFunctionCode = ModbusFunctionType.HoldingRegister
                Case 4
                    ModbusFunctionCode = ModbusFunctionType.InputRegister
                Case Else
                    ' return Null in read requests for unsupported function codes
                    Exit Sub
            End Select

            Dim device As ModbusTcpSlave = CType(sender, ModbusTcpSlave)

            ' The start address is big-endian in frame bytes 2 and 3. For example, bytes 0x01 0x02
            ' give 1*256 + 2 = 258.
            ModbusStartAddress = e.Message.MessageFrame(3) + e.Message.MessageFrame(2) * 256

            Dim ModbusDataLength As Integer = e.Message.MessageFrame(5) + e.Message.MessageFrame(4) * 256

            ' Clear modbus slave values
            For Counter As Integer = ModbusStartAddress + 1 To ModbusStartAddress + ModbusDataLength
                Select Case ModbusFunctionCode
                    Case SiMon_Classes.ModbusFunctionType.Coil
                        device.DataStore.CoilDiscretes(Counter) = False
                    Case SiMon_Classes.ModbusFunctionType.DiscreteInput
                        device.DataStore.InputDiscretes(Counter) = False
                    Case SiMon_Classes.ModbusFunctionType.HoldingRegister
                        device.DataStore.HoldingRegisters(Counter) = Nothing
                    Case SiMon_Classes.ModbusFunctionType.InputRegister
                        device.DataStore.InputRegisters(Counter) = Nothing
                End Select
            Next

            ' Are coils or inputs requested?
            Dim ModbusAddressCount As Integer
            ' Write cursor into the data store. It restarts at start+n on each outer pass.
            ModbusAddressCount = ModbusStartAddress + 1
            For n As Long = 1 To ModbusDataLength
                ModbusAddressCount = CInt(ModbusStartAddress + n)

                'search DKAddrs of this device
                Dim resDevice = DKAddrs.Where(Function(item) item.FuncType = ModbusFunctionCode And item.UnitID = e.Message.SlaveAddress And item.StartAddress = ModbusStartAddress + n)

                'get Siemens DB value for this function output
                If resDevice.Count >= 1 Then

                    Dim DKAddr As clsConfigNModbusDKAddr
                    DKAddr = resDevice.ElementAtOrDefault(0)

                    Dim clsDataKonfServer As clsDataKonfig = Nothing
                    ' A data point missing from the cache still goes to the converter, as a
                    ' placeholder with valuetyp _nix.
                    If Not _Cache.NewDKCacheDictionary.TryGetValue(DKAddr.DKName, clsDataKonfServer) Then
                        clsDataKonfServer = New clsDataKonfig With {.valuetyp = clsDataKonfig.DataKonfigTyp._nix}
                    End If

                    ' ... read access to Siemens DB and to convert modbus value
                    Dim ModbusValues() As UInt16
                    ModbusValues = NModBusConverter.DKValueToBytes(
                        clsDataKonfServer, DKAddr.RegDataFormat, DKAddr.CrossRegDataFormat, DKAddr.DataType, DKAddr.Faktor, False)

                    ' ... set Modbus value to modbus slave/master
                    For k As Long = 0 To ModbusValues.Count - 1
                        Select Case e.Message.FunctionCode
                            Case 1
                                ' Assigning a UInt16 to a Boolean turns any non-zero word into
                                ' True.
                                device.DataStore.CoilDiscretes(ModbusAddressCount) = ModbusValues(k)
                            Case 2
                                device.DataStore.InputDiscretes(ModbusAddressCount) = ModbusValues(k)
                            Case 3
                                device.DataStore.HoldingRegisters(ModbusAddressCount) = ModbusValues(k)
                            Case 4
                                device.DataStore.InputRegisters(ModbusAddressCount) = ModbusValues(k)
                        End Select
                        ModbusAddressCount += 1
                    Next 'k

                Else

                    ' device not found!
                    If HostSettings.DebugModBus Then
                        LogInfo($"{SystemName} request received: configuration item not found! Check address configuration ({ModbusFunctionCode}/{e.Message.SlaveAddress}/{ModbusStartAddress + n}).", False, False)
                    End If

                End If

            Next 'n

        Catch ex As Exception
            LogError(ex, False, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after the slave has applied a write. It sends the written value to the DB entry
    ''' configured for that address.
    ''' </summary>
    Private Sub OnModbusSlaveWriteComplete(sender As Object, e As ModbusSlaveRequestEventArgs)

        Try

            Dim ModbusFunctionCode As ModbusFunctionType
            Dim ModbusStartAddress As Integer

            Dim device As ModbusTcpSlave = CType(sender, ModbusTcpSlave)

            ModbusFunctionCode = ModbusFunctionType.WriteSingleCoil
            ' Same big-endian address decoding as the read handler.
            ModbusStartAddress = e.Message.MessageFrame(3) + e.Message.MessageFrame(2) * 256

            'get values of F15/16-Request
            Dim type_ As Type = e.Message.[GetType]()
            Dim PropInfo As PropertyInfo = type_.GetProperty("Data")
            Dim propertyValue As [Object] = PropInfo.GetValue(e.Message, BindingFlags.GetProperty, Nothing, Nothing, Nothing)
            Dim Values() As UShort = {}
            Dim nValues As Integer = 0
            If TypeOf propertyValue Is ICollection Then
                nValues = TryCast(propertyValue, ICollection).Count
                ReDim Values(0 To nValues - 1)
                Dim lIEnumerator As IEnumerator = TryCast(propertyValue, ICollection).GetEnumerator()
                lIEnumerator.Reset()
                Dim idx As Integer = 0
                While lIEnumerator.MoveNext()
                    Values(idx) = lIEnumerator.Current
                    idx += 1
                End While
            End If

            ' Only codes 5 and 6 go on. Any other code returns after the values have been read.
            Select Case e.Message.FunctionCode
                Case 5
                    ModbusFunctionCode = ModbusFunctionType.WriteSingleCoil
                Case 6
                    ModbusFunctionCode = ModbusFunctionType.WriteSingleRegister
                Case Else
                    ' return Null in read requests for unsupported function codes
                    Exit Sub
            End Select

            ' Unlike the read path, this requires exactly one matching item. Zero or duplicate
            ' matches only log.
            Dim res = DKAddrs.Where(Function(item) item.FuncType = ModbusFunctionCode And item.UnitID = e.Message.SlaveAddress And item.StartAddress = ModbusStartAddress + 1)

            'get Siemens DB value for this function output
            If res.Count = 1 Then

                Dim DKAddr As clsConfigNModbusDKAddr
                DKAddr = res.ElementAtOrDefault(0)

                ' ... write into siemens DB 
                Dim sValue As Object

                Dim clsDataKonfServer As clsDataKonfig = Nothing
                ' If the data point is not in the cache, nothing is written and nothing is logged.
                If _Cache.NewDKCacheDictionary.TryGetValue(DKAddr.DKName, clsDataKonfServer) Then

                    ' ... convert modbus value to offset float value
                    sValue = CType(_HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).BytesToValue(Values, DKAddr.RegDataFormat, DKAddr.CrossRegDataFormat, DKAddr.DataType, nValues, 0)

                    If HostSettings.DebuggerVersion OrElse HostSettings.DebugModBus Then
                        LogInfo($"{SystemName} writing to DB {clsDataKonfServer.sName}, value: {(sValue * DKAddr.Faktor).ToString}", False, False)
                    End If

                    ' The raw converted value and Faktor are passed together. The log line above
                    ' only shows their product.
                    CType(_HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).WriteValue2DB(clsDataKonfServer, sValue, DKAddr.Faktor)

                End If

            Else

                ' Logged whatever the debug settings are.
                LogInfo($"{SystemName} write complete: configuration item not found! Check address configuration {ModbusFunctionCode}/{device}/{ModbusStartAddress}", False, False)

            End If

        Catch ex As Exception
            LogError(ex, False, False)
        End Try

    End Sub

    ''' <summary>
    ''' The listener is stopped first, then handlers are detached so no further events reach this
    ''' object before each slave is disposed. An exception partway through is logged, and any slaves
    ''' not yet handled stay in the list.
    ''' </summary>
    Public Sub stopWork()
        Try
            tcpListener.Stop()
            For Each slave As ModbusTcpSlave In slaves
                RemoveHandler slave.ModbusSlaveRequestReceived, AddressOf OnModbusSlaveRequestReceived
                RemoveHandler slave.WriteComplete, AddressOf OnModbusSlaveWriteComplete
                slave.Dispose()
            Next
            slaves.Clear()
        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

End Class
