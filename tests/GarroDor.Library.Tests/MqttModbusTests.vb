Imports System.Net
Imports System.Net.Sockets
Imports GarroDor.Instance
Imports GarroDor.Library
Imports Microsoft.Data.Sqlite
Imports Modbus.Device
Imports MQTTnet
Imports MQTTnet.Server
Imports SiMon_Classes
Imports Xunit

''' <summary>
''' IO_MQTTModule and the Modbus master/slave modules in the running host, against peers on 127.0.0.1:
''' configuration is written with the host's DB handler (MQTT: into its tables), then the host reloads.
''' </summary>
<Collection("Host")>
Public Class MqttModbusTests
    ''' <summary>
    ''' Every test class in the "Host" collection shares this fixture's running host. Config rows a
    ''' test leaves behind therefore take effect at later reloads, which is why tests delete their
    ''' broker or switch their Modbus module off before ending.
    ''' </summary>
    Private ReadOnly _Fixture As HostFixture

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
    End Sub

    ''' <summary>
    ''' Casts the host's data cache to clsCache so the tests can use both its data point dictionary
    ''' and its DB handler (xNetDB).
    ''' </summary>
    Private ReadOnly Property Cache As clsCache
        Get
            Return CType(_Fixture.Host.DataCache, clsCache)
        End Get
    End Property

    ''' <summary>Runs parameterised SQL on the host's config DB (new data points, MQTT tables the handler cannot write).</summary>
    Private Sub Sql(text As String, ParamArray values() As Object)
        ' Each call opens its own connection to config.db in the fixture folder and runs one
        ' statement, with no transaction across calls.
        Using con As New SqliteConnection($"Data Source={IO.Path.Combine(_Fixture.Folder, "config.db")}")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = text
                ' Values are bound by position as @p0, @p1 and so on, so the SQL text must use
                ' these names. A name may appear more than once: NewDK uses @p0 for both SNAME and
                ' BEZ.
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue($"@p{i}", values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub NewDK(name As String, Optional typ As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Integer)
        ' Inserts a data point whose SNAME and BEZ are both the given name, with two decimals, all
        ' numeric last values 0 and text '0'. Each test reloads the host after creating its points
        ' and before it calls DK on them.
        Sql("INSERT INTO TDATAKONFIG (SNAME, BEZ, VALUETYP, DEZIMALEN, LASTVALUEINT, LASTVALUEBOOL, LASTVALUENUMERIC, LASTVALUETEXT) VALUES (@p0, @p0, @p1, 2, 0, 0, 0, '0')", name, CInt(typ))
    End Sub

    Private Function DK(name As String) As clsDataKonfig
        ' The WaitFor lambdas call this on every poll, so each poll reads the cache's current
        ' entry for the name.
        Return Cache.NewDKCacheDictionary(name)
    End Function

    Private Sub SetInt(name As String, value As Integer)
        ' Writes the integer through the host's DB handler, stamped with the current time, rather
        ' than by raw SQL. The tests then wait for the MQTT publish or Modbus register write that
        ' follows the change.
        Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK(name), clsDataKonfig.DataKonfigTyp._Integer, Date.Now, value)
    End Sub

    ''' <summary>A client connected to the host's Modbus slave on the port, once it listens.</summary>
    Private Shared Function ConnectToSlave(port As Integer) As TcpClient
        ' The connect is retried inside WaitFor for up to 10 s. A refused connection raises
        ' SocketException, which is swallowed so the attempt only counts as "not listening yet".
        Dim client As New TcpClient()
        HostFixture.WaitFor(Function()
                                Try
                                    client.Connect(IPAddress.Loopback, port)
                                Catch ex As SocketException
                                End Try
                                Return client.Connected
                            End Function, 10000)
        Return client
    End Function

    Private Sub ReloadHost()
        ' Blocks until the reload command completes, so the configuration written before it is
        ' what the host runs with afterwards.
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
    End Sub

    <Fact>
    Public Async Function MqttMessageBecomesValueAndChangedWriteDKIsPublished() As Task
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("de-DE") ' values are read as the host (de-DE) stored them
        Dim port = HostFixture.FreePort()
        Dim factory As New MqttServerFactory()
        Dim options = factory.CreateServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointBoundIPAddress(IPAddress.Loopback).WithDefaultEndpointPort(port).Build()
        Using server = factory.CreateMqttServer(options)
            Dim published As New Concurrent.ConcurrentQueue(Of String)
            ' The handler sees every message published through the broker, including the test's
            ' own injections such as "simon/in=42". The queue is concurrent because the broker
            ' raises this on its own threads while the test polls it.
            AddHandler server.InterceptingPublishAsync, Function(e)
                                                            published.Enqueue(e.ApplicationMessage.Topic & "=" & e.ApplicationMessage.ConvertPayloadToString())
                                                            Return Task.CompletedTask
                                                        End Function
            ' The broker must already run when the host reloads, so the host's MQTT module can
            ' connect to it.
            Await server.StartAsync()

            NewDK("mqttIn") : NewDK("mqttOut")
            NewDK("mqttNum", clsDataKonfig.DataKonfigTyp._Numeric) : NewDK("mqttBool", clsDataKonfig.DataKonfigTyp._Bool)
            ' tls 0 selects a plain TCP connection; the broker port is bound as @p0.
            Sql("INSERT INTO TConfigMQTTBroker (sname, bez, ip, port, tls) VALUES ('broker1', '', '127.0.0.1', @p0, 0)", port)
            Sql("INSERT INTO TConfigMQTTRead (refsname, dk, Topic) VALUES ('broker1', 'mqttIn', 'simon/in')")
            Sql("INSERT INTO TConfigMQTTRead (refsname, dk, Topic) VALUES ('broker1', 'mqttNum', 'simon/num'), ('broker1', 'mqttBool', 'simon/bool')")
            Sql("INSERT INTO TConfigMQTTWrite (refsname, dk, Topic) VALUES ('broker1', 'mqttOut', 'simon/out')")
            ReloadHost()
            ' Injected messages reach only connected clients, so nothing is injected until the
            ' host shows up as a client of the broker.
            HostFixture.WaitFor(Function() server.GetClientsAsync().Result.Count > 0, 10000)

            Await Inject(server, "simon/in", "42")
            ' Payload "42" on the read topic lands in the integer point mqttIn.
            HostFixture.WaitFor(Function() DK("mqttIn").lastvalueint = 42, 10000)

            ' Bool takes only integer payloads ("true" is dropped, "5" is stored as 1); numbers are read en-US on a de-DE host.
            Await Inject(server, "simon/bool", "true")
            Await Inject(server, "simon/num", "21.5")
            ' 21.5 is exactly representable as a Double, so the equality test is exact.
            HostFixture.WaitFor(Function() DK("mqttNum").lastvaluenumeric = 21.5, 10000)
            ' Checked only after the later numeric message has landed, which gives the earlier
            ' "true" payload time to be processed; the point must still hold its initial 0.
            Assert.False(CBool(DK("mqttBool").lastvaluebool))
            Await Inject(server, "simon/bool", "5")
            HostFixture.WaitFor(Function() CBool(DK("mqttBool").lastvaluebool), 10000)

            ' The changed write point should appear as "simon/out=7", in the topic=payload form
            ' the handler enqueues.
            SetInt("mqttOut", 7)
            HostFixture.WaitFor(Function() published.Contains("simon/out=7"), 10000)
            Sql("DELETE FROM TConfigMQTTBroker WHERE sname = 'broker1'") ' no broker for later reloads
            Await server.StopAsync()
        End Using
    End Function

    <Fact>
    Public Async Function MqttWriteDKIsPublishedOnceAfterTheHostReconnects() As Task
        ' This test leaves CurrentCulture as it is, since it only compares integer payload
        ' strings.
        Dim port = HostFixture.FreePort()
        Dim factory As New MqttServerFactory()
        Dim options = factory.CreateServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointBoundIPAddress(IPAddress.Loopback).WithDefaultEndpointPort(port).Build()
        Using server = factory.CreateMqttServer(options)
            Dim published As New Concurrent.ConcurrentQueue(Of String)
            AddHandler server.InterceptingPublishAsync, Function(e)
                                                            published.Enqueue(e.ApplicationMessage.Topic & "=" & e.ApplicationMessage.ConvertPayloadToString())
                                                            Return Task.CompletedTask
                                                        End Function
            Await server.StartAsync()
            ' NewDK stores 0, so the first value the host publishes for this point is "0".
            NewDK("mqttOnce")
            Sql("INSERT INTO TConfigMQTTBroker (sname, bez, ip, port, tls) VALUES ('broker2', '', '127.0.0.1', @p0, 0)", port)
            Sql("INSERT INTO TConfigMQTTWrite (refsname, dk, Topic) VALUES ('broker2', 'mqttOnce', 'simon/once')")
            ReloadHost()
            ' Right after connecting, the host publishes the write point's current value once,
            ' even though it never changed.
            HostFixture.WaitFor(Function() published.Contains("simon/once=0"), 10000)

            ' The broker drops the host; the host reconnects and publishes the current value again.
            Await server.DisconnectClientAsync((Await server.GetClientsAsync())(0).Id)
            ' Exactly two "=0" entries are expected: one from the first connection and one from
            ' the reconnect.
            HostFixture.WaitFor(Function() published.Where(Function(p) p = "simon/once=0").Count() = 2, 10000)
            SetInt("mqttOnce", 8)
            HostFixture.WaitFor(Function() published.Contains("simon/once=8"), 10000)
            ' The pause leaves time for any duplicate publish of 8 to arrive before counting. The
            ' assertion then requires the change to be sent once, not once per connection the host
            ' has had.
            Threading.Thread.Sleep(500)
            Assert.Equal(1, published.Where(Function(p) p = "simon/once=8").Count())
            Sql("DELETE FROM TConfigMQTTBroker WHERE sname = 'broker2'") ' no broker for later reloads
            Await server.StopAsync()
        End Using
    End Function

    ''' <summary>
    ''' The message is injected under client id "test". The broker delivers it to subscribers and
    ''' raises InterceptingPublishAsync like any other publish.
    ''' </summary>
    Private Shared Function Inject(server As MqttServer, topic As String, payload As String) As Task
        Return server.InjectApplicationMessage(New InjectedMqttApplicationMessage(New MqttApplicationMessageBuilder().WithTopic(topic).WithPayload(payload).Build()) With {.SenderClientId = "test"})
    End Function

    <Fact>
    Public Async Function ModbusMasterReadsSlaveRegisterAndWritesChangedDKBack() As Task
        Dim port = HostFixture.FreePort()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        ' The slave answers unit id 1. Its DataStore collections are 1-based, so protocol address
        ' 10 is HoldingRegisters(11).
        Dim slave = ModbusTcpSlave.CreateTcp(1, listener)
        slave.DataStore.HoldingRegisters(11) = 1234
        ' ListenAsync keeps serving until the listener is stopped; the task is awaited at the end
        ' of the test.
        Dim listening = slave.ListenAsync()

        NewDK("mbIn") : NewDK("mbOut")
        ' The master polls every 100 ms. Its word-order setting plays no part here, because UInt16
        ' values occupy a single register.
        Dim master As New clsConfigNModBusMaster With {.SName = "master1", .Bez = "", .IPadresse = "127.0.0.1", .Port = port, .Aktiv = 1, .SlaveId = 1, .Interval = 100,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian}
        master.ReadAddrs.Add(New clsConfigNModBusReadAddr With {.RefSName = "master1", .DKNames = "mbIn", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.UInt16, .StartAddress = 10, .Faktor = 1, .Cyclesinterval = 1})
        ' The write address 20 corresponds to DataStore index 21 on the test slave.
        master.WriteAddrs.Add(New clsConfigNModBusWriteAddr With {.RefSName = "master1", .DKNames = "mbOut", .FuncType = ModbusFunctionType.WriteSingleRegister, .DataType = ModbusDataType.UInt16, .StartAddress = 20, .Faktor = 1, .Cyclesinterval = 60})
        ' The master config is saved through the host's DB handler, and the module flag
        ' NModBusMaster_aktiv is set in xnsystem. Both take effect with the reload.
        Cache.xNetDB.schreibeConfigNModBusMaster(master)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "1")
        ReloadHost()

        ' Trace: StartAddress 10 is read from the slave's DataStore index 11, which holds 1234.
        HostFixture.WaitFor(Function() DK("mbIn").lastvalueint = 1234, 10000)
        SetInt("mbOut", 321)
        ' Trace: 321 written to protocol address 20 shows up at DataStore index 21.
        HostFixture.WaitFor(Function() slave.DataStore.HoldingRegisters(21) = 321, 10000)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "0") ' off from the next reload on
        ' Stopping the listener ends ListenAsync, and awaiting it lets the slave finish inside
        ' this test.
        listener.Stop()
        Await listening
    End Function

    <Fact>
    Public Async Function ModbusMasterReadsTwoFloatsFromOneBlockWithSwappedWords() As Task
        Dim port = HostFixture.FreePort()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        Dim slave = ModbusTcpSlave.CreateTcp(1, listener)
        ' 21.5 (0x41AC0000) and -3.25 (0xC0500000), each high word first.
        slave.DataStore.HoldingRegisters(31) = &H41AC : slave.DataStore.HoldingRegisters(32) = 0
        slave.DataStore.HoldingRegisters(33) = &HC050 : slave.DataStore.HoldingRegisters(34) = 0
        Dim listening = slave.ListenAsync()

        NewDK("mbF1", clsDataKonfig.DataKonfigTyp._Numeric) : NewDK("mbF2", clsDataKonfig.DataKonfigTyp._Numeric) : NewDK("mbF1Int")
        ' With both formats LittleEndian, the master must decode these high-word-first registers
        ' as 21.5 and -3.25, as the waits below require.
        Dim master As New clsConfigNModBusMaster With {.SName = "master2", .Bez = "", .IPadresse = "127.0.0.1", .Port = port, .Aktiv = 1, .SlaveId = 1, .Interval = 100,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.LittleEndian}
        ' Two names split by "|" read consecutive values from one block: mbF1 takes addresses
        ' 30–31 and mbF2 takes 32–33.
        master.ReadAddrs.Add(New clsConfigNModBusReadAddr With {.RefSName = "master2", .DKNames = "mbF1|mbF2", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.Float, .StartAddress = 30, .Faktor = 1, .Cyclesinterval = 1})
        ' An integer data point scales the float itself: 21.5 * 10 is 215, not 22 * 10.
        master.ReadAddrs.Add(New clsConfigNModBusReadAddr With {.RefSName = "master2", .DKNames = "mbF1Int", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.Float, .StartAddress = 30, .Faktor = 10, .Cyclesinterval = 1})
        Cache.xNetDB.schreibeConfigNModBusMaster(master)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "1")
        ReloadHost()

        ' The host may store numbers with a German decimal comma, so LastValue is normalised to a
        ' point before comparing.
        HostFixture.WaitFor(Function() DK("mbF2").LastValue.Replace(",", ".") = "-3.25", 10000)
        HostFixture.WaitFor(Function() DK("mbF1").LastValue.Replace(",", ".") = "21.5", 10000)
        ' This read overlaps mbF1's registers but scales them by Faktor 10.
        HostFixture.WaitFor(Function() DK("mbF1Int").lastvalueint = 215, 10000)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "0") ' off from the next reload on
        listener.Stop()
        Await listening
    End Function

    <Fact>
    Public Async Function ModbusMasterReadsAnInt32FromTwoRegisters() As Task
        Dim port = HostFixture.FreePort()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        Dim slave = ModbusTcpSlave.CreateTcp(1, listener)
        ' 100000 (0x000186A0), high word first.
        slave.DataStore.HoldingRegisters(41) = &H1 : slave.DataStore.HoldingRegisters(42) = &H86A0
        Dim listening = slave.ListenAsync()

        NewDK("mbI32")
        Dim master As New clsConfigNModBusMaster With {.SName = "master3", .Bez = "", .IPadresse = "127.0.0.1", .Port = port, .Aktiv = 1, .SlaveId = 1, .Interval = 100,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.LittleEndian}
        master.ReadAddrs.Add(New clsConfigNModBusReadAddr With {.RefSName = "master3", .DKNames = "mbI32", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.Int32, .StartAddress = 40, .Faktor = 1, .Cyclesinterval = 1})
        Cache.xNetDB.schreibeConfigNModBusMaster(master)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "1")
        ReloadHost()

        ' The Int32 spans two registers but lands in an integer point as one value.
        HostFixture.WaitFor(Function() DK("mbI32").lastvalueint = 100000, 10000)
        Cache.xNetDB.updatexnsystem("NModBusMaster_aktiv", "0") ' off from the next reload on
        listener.Stop()
        Await listening
    End Function

    <Fact>
    Public Async Function HostModbusSlaveAnswersAndTakesWrites() As Task
        Dim port = HostFixture.FreePort()
        NewDK("slvOut") : NewDK("slvIn")
        ' The host itself acts as slave on the free port and answers unit id 1.
        Dim cfg As New clsConfigNModbusSlave With {.SName = "slave1", .Bez = "", .Port = port, .Aktiv = 1, .UnitIDs = "1",
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian}
        ' StartAddress 6 is answered at protocol address 5 by the read below, one lower than the
        ' configured number.
        cfg.DKAddrs.Add(New clsConfigNModbusDKAddr With {.RefSName = "slave1", .DKName = "slvOut", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.UInt16, .UnitID = 1, .StartAddress = 6,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian})
        ' By the same offset, StartAddress 8 receives the client's write to protocol address 7.
        cfg.DKAddrs.Add(New clsConfigNModbusDKAddr With {.RefSName = "slave1", .DKName = "slvIn", .FuncType = ModbusFunctionType.WriteSingleRegister, .DataType = ModbusDataType.UInt16, .UnitID = 1, .StartAddress = 8,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian})
        Cache.xNetDB.schreibeConfigNModBusSlave(cfg)
        Cache.xNetDB.updatexnsystem("NModBusSlave_aktiv", "1")
        ReloadHost()
        ' The value is set after the reload, so the slave running then serves 555.
        SetInt("slvOut", 555)

        ' Waits until the host's slave actually listens before the Modbus client starts.
        Using client = ConnectToSlave(port)
            Using master = ModbusIpMaster.CreateIp(client)
                Assert.Equal(CUShort(555), (Await master.ReadHoldingRegistersAsync(1, 5, 1))(0))
                Assert.Equal(CUShort(0), (Await master.ReadHoldingRegistersAsync(1, 100, 1))(0)) ' no data point there: answered with 0
                ' Trace: writing 99 to address 7 reaches slvIn, configured at StartAddress 8.
                Await master.WriteSingleRegisterAsync(1, 7, 99)
            End Using
        End Using
        HostFixture.WaitFor(Function() DK("slvIn").lastvalueint = 99, 10000)
    End Function

    <Fact>
    Public Async Function HostModbusSlaveAnswersARangeStartingBeforeItsDataPoint() As Task
        Dim port = HostFixture.FreePort()
        NewDK("slvRange")
        Dim cfg As New clsConfigNModbusSlave With {.SName = "slave2", .Bez = "", .Port = port, .Aktiv = 1, .UnitIDs = "1",
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian}
        cfg.DKAddrs.Add(New clsConfigNModbusDKAddr With {.RefSName = "slave2", .DKName = "slvRange", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.UInt16, .UnitID = 1, .StartAddress = 6,
            .RegDataFormat = ModbusDataFormat.LittleEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian})
        Cache.xNetDB.schreibeConfigNModBusSlave(cfg)
        Cache.xNetDB.updatexnsystem("NModBusSlave_aktiv", "1")
        ReloadHost()
        ' Configured at StartAddress 6, this point is answered at protocol address 5.
        SetInt("slvRange", 555)

        Using client = ConnectToSlave(port)
            Using master = ModbusIpMaster.CreateIp(client)
                ' Register 4 has no data point, so the data point's value stays at register 5.
                Assert.Equal({CUShort(0), CUShort(555)}, Await master.ReadHoldingRegistersAsync(1, 4, 2))
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function HostModbusSlaveAnswersBigEndianValuesAsItsReadSideDecodesThem() As Task
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("de-DE") ' values are written as the host (de-DE) stores them
        Dim port = HostFixture.FreePort()
        NewDK("slvFloat", clsDataKonfig.DataKonfigTyp._Numeric)
        NewDK("slvText", clsDataKonfig.DataKonfigTyp._String)
        Dim cfg As New clsConfigNModbusSlave With {.SName = "slave3", .Bez = "", .Port = port, .Aktiv = 1, .UnitIDs = "1",
            .RegDataFormat = ModbusDataFormat.BigEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian}
        ' StartAddress 11 is protocol address 10; the float fills two registers, 10 and 11.
        cfg.DKAddrs.Add(New clsConfigNModbusDKAddr With {.RefSName = "slave3", .DKName = "slvFloat", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.Float, .UnitID = 1, .StartAddress = 11,
            .RegDataFormat = ModbusDataFormat.BigEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian})
        ' A text of odd length: its last character is padded into the last register.
        cfg.DKAddrs.Add(New clsConfigNModbusDKAddr With {.RefSName = "slave3", .DKName = "slvText", .FuncType = ModbusFunctionType.HoldingRegister, .DataType = ModbusDataType.ASCII, .UnitID = 1, .StartAddress = 21,
            .RegDataFormat = ModbusDataFormat.BigEndian, .CrossRegDataFormat = ModbusDataFormat.BigEndian})
        Cache.xNetDB.schreibeConfigNModBusSlave(cfg)
        Cache.xNetDB.updatexnsystem("NModBusSlave_aktiv", "1")
        ReloadHost()
        ' The value is passed in the numeric slot; the zeros before it fill the slots used for
        ' other types.
        Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK("slvFloat"), clsDataKonfig.DataKonfigTyp._Numeric, Date.Now, 0, 0, 21.5)
        ' Three ASCII characters need two registers, which gives four bytes.
        Cache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK("slvText"), clsDataKonfig.DataKonfigTyp._String, Date.Now, 0, 0, 0, "abc")

        Using client = ConnectToSlave(port)
            Using master = ModbusIpMaster.CreateIp(client)
                ' The raw registers are decoded with the host's own converter, so the slave's
                ' encoding is checked against the host's decoding rather than against a hand-built
                ' layout.
                Dim converter As New IO_NModbus_ConverterModule(Cache)
                Assert.Equal(21.5F, CSng(converter.BytesToValue(Await master.ReadHoldingRegistersAsync(1, 10, 2), ModbusDataFormat.BigEndian, ModbusDataFormat.BigEndian, ModbusDataType.Float, 2)))
                ' Trace: StartAddress 21 is protocol address 20. The four bytes give "abc" plus a
                ' 0 pad character.
                Assert.Equal("abc" & ChrW(0), CStr(converter.BytesToValue(Await master.ReadHoldingRegistersAsync(1, 20, 2), ModbusDataFormat.BigEndian, ModbusDataFormat.BigEndian, ModbusDataType.ASCII, 2)))
            End Using
        End Using
    End Function
End Class
