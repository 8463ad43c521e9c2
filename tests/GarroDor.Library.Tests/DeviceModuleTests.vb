Imports System.IO
Imports GarroDor.Instance
Imports GarroDor.Library
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports SiMon_Classes
Imports Xunit

''' <summary>
''' Device modules run against their stand-ins (stubs/): a device on 127.0.0.1 is "present".
''' Each test configures the module in the host's config DB, (re)loads it as the host does, and
''' checks a value from the device landing in a data point and a changed data point reaching the device.
''' </summary>
<Collection("Host")>
Public Class DeviceModuleTests
    ''' <summary>
    ''' The fixture is shared by every test class in the "Host" collection, and no test here deletes
    ''' its config rows, so each test uses its own SNAME and REFDK names to keep its rows apart from
    ''' the others.
    ''' </summary>
    Private ReadOnly _Fixture As HostFixture
    Private ReadOnly _Cache As clsCache

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and sets the
    ''' culture on the thread that runs it.
    ''' </summary>
    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        _Cache = CType(fixture.Host.DataCache, clsCache)
        ' The host's threads run de-DE (HostCultureService); the macro API used here expects that too.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    ''' <summary>A real (non-temporary) numeric data point, created as a macro would.</summary>
    Private Sub NewDK(name As String)
        ' Writing through MacroWert with these flags gives the data point a known start of 0, so
        ' the WaitFor conditions below can only come true through the device.
        _Cache.MacroWert(name, True, False) = 0
    End Sub

    Private Function Value(name As String) As Double
        ' CDbl converts text under the thread's culture, which is why the constructor sets de-DE
        ' before any value is read.
        Return CDbl(_Cache.MacroWert(name))
    End Function

    <Fact>
    Public Sub S7_ReadsDataBlockIntoDataPointAndWritesChangedDataPoint()
        ' The data points exist before the config rows that name them in REFDK are loaded by the
        ' reload below.
        NewDK("p12S7In") : NewDK("p12S7Out")
        _Fixture.Exec("INSERT INTO TS7BASE (SNAME, IP, RACK, SLOT, READINTERVAL, ISTAKTIV) VALUES (@p0, @p1, 0, 1, 200, 1)", "p12plc", "127.0.0.1")
        ' DB5 is read as one 4-byte block; the Int configured at MPOSITION 2 covers bytes 2 and 3
        ' of it.
        _Fixture.Exec("INSERT INTO TS7READBASE (REFSNAME, DBNUMBER, BUFFERSIZE, ISTAKTIV) VALUES (@p0, 5, 4, 1)", "p12plc")
        _Fixture.Exec("INSERT INTO TS7READCONFIGS (REFSNAME, REFDBNUMBER, MPOSITION, TYP, REFDK, ISTAKTIV) VALUES (@p0, 5, 2, @p1, @p2, 1)", "p12plc", CInt(S7Types._Int), "p12S7In")
        ' The output goes to DB6 at byte 0, which is where the check below reads it back.
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 6, 0, @p2, 1)", "p12plc", "p12S7Out", CInt(S7Types._Int))
        Dim plc As New Sharp7.S7Client
        ' Sharp7's ConnectTo returns 0 on success, so a connection that fails stops the test here
        ' rather than at a time-out.
        Assert.Equal(0, plc.ConnectTo("127.0.0.1", 0, 1))
        ' VB sizes arrays by upper bound, so buf holds 4 bytes, the BUFFERSIZE of the block.
        Dim buf(3) As Byte
        ' 1234 goes into bytes 2 and 3, matching MPOSITION 2; bytes 0 and 1 stay zero.
        Sharp7.S7.SetIntAt(buf, 2, 1234)
        plc.DBWrite(5, 0, 4, buf)

        ' The S7 configs are part of the cache, so the host reloads as a whole (HostCommandType.Reload).
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        ' The wait only ends after the reload has loaded the new rows and a poll has copied bytes
        ' 2 and 3 into the data point.
        HostFixture.WaitFor(Function() Value("p12S7In") = 1234, 20000)

        ' The test does not call the module to write: a changed data point is enough, and the test
        ' then polls DB6 with its own client.
        _Cache.MacroWert("p12S7Out") = 321
        HostFixture.WaitFor(Function()
                                ' Two bytes hold one S7 Int, read from DB6 at byte 0.
                                Dim b(1) As Byte
                                plc.DBRead(6, 0, 2, b)
                                Return Sharp7.S7.GetIntAt(b, 0) = 321
                            End Function, 20000)
    End Sub

    <Fact>
    Public Sub S7_ReadOfATypeWithNoValueLeavesTheDataPoint()
        NewDK("p12S7Timer") : NewDK("p12S7Tick")
        _Fixture.Exec("INSERT INTO TS7BASE (SNAME, IP, RACK, SLOT, READINTERVAL, ISTAKTIV) VALUES (@p0, @p1, 0, 1, 200, 1)", "p12plctimer", "127.0.0.1")
        _Fixture.Exec("INSERT INTO TS7READBASE (REFSNAME, DBNUMBER, BUFFERSIZE, ISTAKTIV) VALUES (@p0, 9, 4, 1)", "p12plctimer")
        ' The S5Time sits in bytes 0 and 1 of the same 4-byte block as the Int below, so both are
        ' handled by the same read.
        _Fixture.Exec("INSERT INTO TS7READCONFIGS (REFSNAME, REFDBNUMBER, MPOSITION, TYP, REFDK, ISTAKTIV) VALUES (@p0, 9, 0, @p1, @p2, 1)", "p12plctimer", CInt(S7Types._S5Time), "p12S7Timer")
        ' The Int acts as a marker that shows when another poll of DB9 has come in.
        _Fixture.Exec("INSERT INTO TS7READCONFIGS (REFSNAME, REFDBNUMBER, MPOSITION, TYP, REFDK, ISTAKTIV) VALUES (@p0, 9, 2, @p1, @p2, 1)", "p12plctimer", CInt(S7Types._Int), "p12S7Tick")
        Dim plc As New Sharp7.S7Client
        Assert.Equal(0, plc.ConnectTo("127.0.0.1", 0, 1))
        Dim buf(3) As Byte
        Sharp7.S7.SetIntAt(buf, 2, 77)
        plc.DBWrite(9, 0, 4, buf)

        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        ' Waiting for 77 proves the block has been read at least once before the timer's data
        ' point is set.
        HostFixture.WaitFor(Function() Value("p12S7Tick") = 77, 20000)
        ' The 5 is set only after that first poll; any later read that gave the S5Time a value,
        ' even 0 from the zero bytes, would overwrite it.
        _Cache.MacroWert("p12S7Timer") = 5
        Sharp7.S7.SetIntAt(buf, 2, 78)
        plc.DBWrite(9, 0, 4, buf)
        ' Reaching 78 proves at least one poll came after the 5 was set.
        HostFixture.WaitFor(Function() Value("p12S7Tick") = 78, 20000)
        Threading.Thread.Sleep(600) ' a few more polls
        ' Still 5 after those polls means reads of this type leave the data point as it is.
        Assert.Equal(5.0, Value("p12S7Timer"))
    End Sub

    <Fact>
    Public Sub S7_BitWriteSendsTheWholeByteWithItsNeighbourBits()
        NewDK("p12S7Bit0") : NewDK("p12S7Bit3") : NewDK("p12S7OtherDb")
        ' This PLC has no read configs, so it is only written to.
        _Fixture.Exec("INSERT INTO TS7BASE (SNAME, IP, RACK, SLOT, READINTERVAL, ISTAKTIV) VALUES (@p0, @p1, 0, 1, 0, 1)", "p12plcbits", "127.0.0.1")
        ' Both bit configs share DB7 byte 4: bit 0 here and bit 3 in the next row.
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, BITPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 7, 4, 0, @p2, 1)", "p12plcbits", "p12S7Bit0", CInt(S7Types._Bit))
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, BITPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 7, 4, 3, @p2, 1)", "p12plcbits", "p12S7Bit3", CInt(S7Types._Bit))
        ' A bit of another DB at the same byte Position is no neighbour.
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, BITPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 17, 4, 1, @p2, 1)", "p12plcbits", "p12S7OtherDb", CInt(S7Types._Bit))
        Dim plc As New Sharp7.S7Client
        plc.ConnectTo("127.0.0.1", 0, 1)
        ' Reads the single byte DB7.4 through the test's own connection.
        Dim readByte = Function()
                           Dim b(0) As Byte
                           plc.DBRead(7, 4, 1, b)
                           Return b(0)
                       End Function
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        ' All three points start in a known state; OtherDb is 1, so its bit (&H2) would show in
        ' the byte if it were wrongly merged in.
        _Cache.MacroWert("p12S7Bit3") = 0 : _Cache.MacroWert("p12S7Bit0") = 0 : _Cache.MacroWert("p12S7OtherDb") = 1

        _Cache.MacroWert("p12S7Bit3") = 1
        ' &H8 is bit 3 alone, with bit 0 still 0 and no bit 1 from DB17.
        HostFixture.WaitFor(Function() readByte() = &H8, 20000)
        ' Setting bit 0 rebuilds the byte from both data points, so bit 3 stays set.
        _Cache.MacroWert("p12S7Bit0") = 1
        ' &H9 is 8 + 1, bits 3 and 0 together.
        HostFixture.WaitFor(Function() readByte() = &H9, 20000)
    End Sub

    <Fact>
    Public Sub S7_AValueThatDoesNotConvertDoesNotHoldUpTheNextWrite()
        NewDK("p12S7Frac") : NewDK("p12S7Next")
        _Fixture.Exec("INSERT INTO TS7BASE (SNAME, IP, RACK, SLOT, READINTERVAL, ISTAKTIV) VALUES (@p0, @p1, 0, 1, 0, 1)", "p12plcfrac", "127.0.0.1")
        ' Both Ints go to DB8 on the same PLC, at bytes 0 and 2.
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 8, 0, @p2, 1)", "p12plcfrac", "p12S7Frac", CInt(S7Types._Int))
        _Fixture.Exec("INSERT INTO TS7WRITECONFIGS (REFSNAME, REFDK, DBNUMBER, MPOSITION, TYP, ISTAKTIV) VALUES (@p0, @p1, 8, 2, @p2, 1)", "p12plcfrac", "p12S7Next", CInt(S7Types._Int))
        Dim plc As New Sharp7.S7Client
        plc.ConnectTo("127.0.0.1", 0, 1)
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()

        ' 21,5 is no Int: that write is dropped, and the next write to the same PLC still goes out.
        _Cache.MacroWert("p12S7Frac") = 21.5
        ' The pause lets the module handle the value that cannot be written before the next change
        ' arrives.
        Threading.Thread.Sleep(500)
        _Cache.MacroWert("p12S7Next") = 7
        HostFixture.WaitFor(Function()
                                Dim b(1) As Byte
                                ' Only bytes 2 and 3 are read back, where the second Int is
                                ' written.
                                plc.DBRead(8, 2, 2, b)
                                Return Sharp7.S7.GetIntAt(b, 0) = 7
                            End Function, 20000)
    End Sub

    <Fact>
    Public Sub SNMP_PollsAgentIntoDataPointAndSetsChangedDataPoint()
        NewDK("p12SnmpIn") : NewDK("p12SnmpOut")
        ' An Integer-typed data point, so it can be compared with the Numeric one on the way out.
        _Cache.MacroWert("p12SnmpInt", True, False, valuetyp:=clsDataKonfig.DataKonfigTyp._Integer) = 0
        _Cache.xNetDB.updatexnsystem("SNMPManager_activ", "1")
        _Fixture.Exec("INSERT INTO TCONFIGSNMP (SNAME, IP, PORT, COMMUNITY, VERSION, ACTIVE, INTERVAL, TIMEOUT) VALUES (@p0, @p1, 16161, @p2, @p3, 1, 200, 1000)", "p12agent", "127.0.0.1", "public", "V2")
        _Fixture.Exec("INSERT INTO TCONFIGSNMPREADADDR (REFSNAME, DK, OID, CYCLESINTERVAL, TEILER, TIMEOUT, FAKTOR) VALUES (@p0, @p1, @p2, 1, 1, 0, 1)", "p12agent", "p12SnmpIn", "1.3.6.1.4.1.99.1")
        _Fixture.Exec("INSERT INTO TCONFIGSNMPWRITEADDR (REFSNAME, DK, OID, TEILER, FAKTOR) VALUES (@p0, @p1, @p2, 1, 1)", "p12agent", "p12SnmpOut", "1.3.6.1.4.1.99.2")
        _Fixture.Exec("INSERT INTO TCONFIGSNMPWRITEADDR (REFSNAME, DK, OID, TEILER, FAKTOR) VALUES (@p0, @p1, @p2, 1, 1)", "p12agent", "p12SnmpInt", "1.3.6.1.4.1.99.3")
        Dim agent As New Net.IPEndPoint(Net.IPAddress.Loopback, 16161)
        Dim community As New OctetString("public")
        ' n selects the OID under the configured prefix: 1 is read by the host, while 2 and 3 are
        ' written by it.
        Dim oid = Function(n As Integer) New ObjectIdentifier("1.3.6.1.4.1.99." & n)
        ' A V2 Get with a 1000 ms time-out, returning the data of the first variable in the
        ' answer.
        Dim agentValue = Function(n As Integer) Messenger.Get(VersionCode.V2, agent, community, {New Variable(oid(n), Nothing)}, 1000)(0).Data
        ' The agent starts with 42 at .1 and Null at .2 and .3, so an OctetString or Integer32
        ' there later can only come from the host.
        Messenger.Set(VersionCode.V2, agent, community, {New Variable(oid(1), New Integer32(42)), New Variable(oid(2), New Null), New Variable(oid(3), New Null)}, 1000)

        ' The module's switch (XNSystem SNMPManager_activ) is read on (re)load of the host.
        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        HostFixture.WaitFor(Function() Value("p12SnmpIn") = 42, 20000)

        ' A Numeric data point goes out as the bytes of its Double, an Integer one as Integer32.
        _Cache.MacroWert("p12SnmpOut") = 7.5
        ' Both the type and the value are checked: the 8 raw bytes are decoded with BitConverter
        ' in the machine's byte order.
        HostFixture.WaitFor(Function() TypeOf agentValue(2) Is OctetString AndAlso BitConverter.ToDouble(CType(agentValue(2), OctetString).GetRaw(), 0) = 7.5, 20000)
        _Cache.MacroWert("p12SnmpInt") = 9
        ' An Integer32 prints its number, so 9 reads back as "9".
        HostFixture.WaitFor(Function() TypeOf agentValue(3) Is Integer32 AndAlso agentValue(3).ToString() = "9", 20000)
    End Sub

    <Fact>
    Public Sub KNX_GroupValueLandsInDataPointAndChangedDataPointIsWrittenToGroup()
        NewDK("p12KnxIn") : NewDK("p12KnxOut")
        ' The same port, 13671, is used by the device's connection below.
        _Fixture.Exec("INSERT INTO TCONFIGKNXNET (SNAME, IP, PORT, IPTYP, INTERVAL) VALUES (@p0, @p1, 13671, 0, 1)", "p12knx", "127.0.0.1")
        ' The host listens for group 1/2/3 as DPT 9.001 and writes its value to p12KnxIn.
        _Fixture.Exec("INSERT INTO TCONFIGKNXR (REFNET, ADDRESS, KNXTYP, REFDK, DOREQUEST) VALUES (@p0, @p1, @p2, @p3, 1)", "p12knx", "1/2/3", "9.001", "p12KnxIn")
        _Fixture.Exec("INSERT INTO TCONFIGKNXW (REFNET, ADDRESS, KNXTYP, REFDK) VALUES (@p0, @p1, @p2, @p3)", "p12knx", "1/2/4", "9.001", "p12KnxOut")
        ' A second member on the stand-in's line at 127.0.0.1, as a KNX device would be.
        Dim device As New Knx.Falcon.Sdk.Bus(New Knx.Bus.Common.Configuration.KnxIpTunnelingConnectorParameters("127.0.0.1", 13671, False))
        device.Connect()
        Dim written As Object = Nothing
        ' Only telegrams to 1/2/4 are kept, and their text goes into written, which WaitFor then
        ' checks from the test thread.
        AddHandler device.GroupValueReceived, Sub(e) If e.Address = New Knx.Bus.Common.GroupAddress("1/2/4") Then written = e.Value.ToString()
        ' Main 9, sub 1 is the same DPT 9.001 as in the config rows, used to encode 21.0 below.
        Dim dpt = New Knx.Bus.Common.DatapointTypes.DptFactory().Create(9, 1)

        ' Only the KNX module is reloaded here, not the whole host as in the S7 tests.
        _Cache.ReloadIO("KNX")
        ' The telegram goes out after the reload, once the host's module has loaded the group
        ' addresses.
        device.WriteValue("1/2/3", dpt.ToGroupValue(21.0), Knx.Bus.Common.Priority.Low)
        HostFixture.WaitFor(Function() Value("p12KnxIn") = 21, 20000)

        _Cache.MacroWert("p12KnxOut") = 5
        HostFixture.WaitFor(Function() CStr(written) = "5", 20000)
        ' Disconnecting closes the tunnel so it is not left open on the shared host.
        device.Disconnect()
    End Sub

    <Fact>
    Public Sub Beckhoff_ReadBlockLandsInDataPointAndChangedDataPointIsWrittenToWriteBlock()
        NewDK("p12BkIn") : NewDK("p12BkOut")
        ' @p3 ("0") is bound to both readofs and writeofs; read group F020 and write group F030
        ' both use port 801.
        _Fixture.Exec("INSERT INTO TConfigBeckhoffInstances (sname, AMSID, interval, readcycle, readgrp, readofs, readport, writecycle, writegrp, writeofs, writeport) VALUES (@p0, @p1, 100, 1, @p2, @p3, 801, 1, @p4, @p3, 801)", "p12bk", "127.0.0.1.1.1", "F020", "0", "F030")
        ' The read block sits at offset 2 as a UINT, where plc.Write puts 4321 below.
        _Fixture.Exec("INSERT INTO TConfigBeckhoffRBlocks (refsname, offset, refDK, BType, BDevice) VALUES (@p0, @p1, @p2, @p3, @p4)", "p12bk", "2", "p12BkIn", "UINT", CInt(clsConfigBeckhoffBlock.eBeckhoffDevices.KL1501))
        _Fixture.Exec("INSERT INTO TConfigBeckhoffWBlocks (refsname, offset, refDK, BType, BDevice) VALUES (@p0, @p1, @p2, @p3, @p4)", "p12bk", "0", "p12BkOut", "INT", CInt(clsConfigBeckhoffBlock.eBeckhoffDevices.KL4001))
        Dim plc As New TwinCAT.Ads.AdsClient
        plc.Connect("127.0.0.1.1.1", 801)
        ' Two bytes of a UShort, written at index group &HF020 and offset 2.
        plc.Write(&HF020UI, 2, BitConverter.GetBytes(CUShort(4321)))

        ' Only the Beckhoff module is reloaded.
        _Cache.ReloadIO("BECKHOFF")
        HostFixture.WaitFor(Function() Value("p12BkIn") = 4321, 20000)

        ' KL4001 maps value / 10 * 32767 onto an Int16: 5 gives 16384.
        _Cache.MacroWert("p12BkOut") = 5
        HostFixture.WaitFor(Function()
                                Dim b(1) As Byte
                                plc.Read(&HF030UI, 0, b)
                                ' The raw value is 5 / 10 * 32767 = 16383.5, which becomes 16384
                                ' as an Int16.
                                Return BitConverter.ToInt16(b, 0) = 16384
                            End Function, 20000)
    End Sub

    <Fact>
    Public Sub OPC_MonitoredNodeLandsInDataPointAndChangedDataPointIsWrittenToNode()
        NewDK("p12OpcIn") : NewDK("p12OpcOut")
        Const url = "opc.tcp://127.0.0.1:14840"
        ' The switch is set before the host reload below, which reads it.
        _Cache.xNetDB.updatexnsystem("OPCClient_activ", "1")
        ' SNAME and BEZ are both bound to @p0.
        _Fixture.Exec("INSERT INTO TCONFIGOPCCLIENT (SNAME, BEZ, ENDPOINT, ACTIVE, INTERVAL) VALUES (@p0, @p0, @p1, 1, 200)", "p12opc", url)
        _Fixture.Exec("INSERT INTO TCONFIGOPCCLIENTREADADD (REFSNAME, DK, NODEID, TEILER, FAKTOR) VALUES (@p0, @p1, @p2, 1, 1)", "p12opc", "p12OpcIn", "ns=2;s=p12In")
        _Fixture.Exec("INSERT INTO TCONFIGOPCCLIENTWRITEADD (REFSNAME, DK, NODEID, TEILER, FAKTOR) VALUES (@p0, @p1, @p2, 1, 1)", "p12opc", "p12OpcOut", "ns=2;s=p12Out")
        ' A second session on the stand-in's server at 127.0.0.1 plays the device.
        Dim server = Opc.Ua.Client.Session.Create(New Opc.Ua.ApplicationConfiguration(), New Opc.Ua.ConfiguredEndpoint(Nothing, Opc.Ua.Client.CoreClientUtils.SelectEndpoint(url, False, 1000), Nothing), False, "device", 60000, Nothing, Nothing).Result
        Dim written As Object = Nothing
        Dim watch As New Opc.Ua.Client.MonitoredItem With {.StartNodeId = "ns=2;s=p12Out"}
        ' Only the last queued value of each notification is kept.
        AddHandler watch.Notification, Sub(m, e) written = m.DequeueValues().Last().Value
        Dim subscription As New Opc.Ua.Client.Subscription
        server.AddSubscription(subscription)
        subscription.AddItems({watch})
        subscription.Create()
        Dim results As Opc.Ua.StatusCodeCollection = Nothing, diagnostics As Opc.Ua.DiagnosticInfoCollection = Nothing
        ' 17.0 is in the node before the reload, so the host's first read can see it.
        server.Write(Nothing, New Opc.Ua.WriteValueCollection From {New Opc.Ua.WriteValue With {.NodeId = "ns=2;s=p12In", .AttributeId = Opc.Ua.Attributes.Value, .Value = New Opc.Ua.DataValue With {.Value = 17.0}}}, results, diagnostics)

        _Fixture.Host.SendHostCommand(HostCommandType.Reload).Wait()
        HostFixture.WaitFor(Function() Value("p12OpcIn") = 17, 20000)

        _Cache.MacroWert("p12OpcOut") = 3
        ' Equals on boxed values also compares their types, so the node must hold a Double 3.0; an
        ' integer 3 would not match.
        HostFixture.WaitFor(Function() Equals(written, 3.0), 20000)
    End Sub

    ''' <summary>A device on the BACnet stand-in's in-memory BACnet/IP network: answers Who-Is, reads and writes of AV1.</summary>
    Private Shared Function BacnetDevice(name As String, instance As UInteger, onWrite As Action(Of Object)) As System.IO.BACnet.BacnetClient
        ' Both devices use port 47808, the port of the transport row in the BACnet test.
        Dim device As New System.IO.BACnet.BacnetClient(New System.IO.BACnet.BacnetIpUdpProtocolTransport(47808))
        ' Answers every Who-Is with its own I-Am, whatever instance range is asked for.
        AddHandler device.OnWhoIs, Sub(c, adr, lo, hi) c.Iam(instance)
        AddHandler device.OnReadPropertyRequest,
            Sub(c, adr, id, obj, prop, seg)
                Dim answer As Object()
                Select Case CType(prop.propertyIdentifier, System.IO.BACnet.BacnetPropertyIds)
                    Case System.IO.BACnet.BacnetPropertyIds.PROP_OBJECT_LIST
                        ' The object list has the device itself and AV1.
                        answer = {New System.IO.BACnet.BacnetObjectId(System.IO.BACnet.BacnetObjectTypes.OBJECT_DEVICE, instance), New System.IO.BACnet.BacnetObjectId(System.IO.BACnet.BacnetObjectTypes.OBJECT_ANALOG_VALUE, 1)}
                    Case System.IO.BACnet.BacnetPropertyIds.PROP_OBJECT_NAME
                        ' The device returns its name, which the DEVICE column matches, and AV1
                        ' returns "AV1", which matches INSTANCE.
                        answer = {If(obj.Type = System.IO.BACnet.BacnetObjectTypes.OBJECT_DEVICE, name, "AV" & obj.Instance)}
                    Case System.IO.BACnet.BacnetPropertyIds.PROP_PRESENT_VALUE
                        ' Present value is always 21.0 as a Single, the value the BACnet test
                        ' waits for.
                        answer = {21.0F}
                    Case Else
                        ' Any other property gets an error response, and the Return skips the
                        ' normal answer.
                        c.ErrorResponse(adr, System.IO.BACnet.BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROPERTY, id, System.IO.BACnet.BacnetErrorClasses.ERROR_CLASS_OBJECT, System.IO.BACnet.BacnetErrorCodes.ERROR_CODE_OTHER)
                        Return
                End Select
                c.ReadPropertyResponse(adr, id, c.GetSegmentBuffer(seg), obj, prop, answer.Select(Function(v) New System.IO.BACnet.BacnetValue(v)))
            End Sub
        AddHandler device.OnWritePropertyRequest,
            Sub(c, adr, id, obj, value, seg)
                ' Only the first value of the write goes to onWrite before the write is
                ' acknowledged.
                onWrite(value.value(0).Value)
                c.SimpleAckResponse(adr, System.IO.BACnet.BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, id)
            End Sub
        device.Start()
        Return device
    End Function

    <Fact>
    Public Sub BACnet_PolledPresentValueLandsInDataPointAndChangedDataPointIsWrittenToObject()
        NewDK("p12BacIn") : NewDK("p12BacOut")
        _Fixture.Exec("INSERT INTO TCONFIGBACNETTRANSPORT (SNAME, PORT, TRANSPORTTYP, localIP, BBMD) VALUES (@p0, 47808, 0, @p1, @p2)", "p12line", "127.0.0.1", "")
        ' rw 0 with INTERVAL 1 makes this property read; the next row, with rw 1, makes it
        ' written.
        _Fixture.Exec("INSERT INTO TCONFIGBACNETPROP (DEVICE, INSTANCE, REFDK, IP, INTERVAL, rw) VALUES (@p0, @p1, @p2, @p3, 1, 0)", "p12in", "AV1", "p12BacIn", "*")
        _Fixture.Exec("INSERT INTO TCONFIGBACNETPROP (DEVICE, INSTANCE, REFDK, IP, INTERVAL, rw) VALUES (@p0, @p1, @p2, @p3, 0, 1)", "p12out", "AV1", "p12BacOut", "*")
        Dim written As Object = Nothing
        Dim reader = BacnetDevice("p12in", 4711, Nothing)
        ' Separate instance numbers (4711, 4712) let the host tell the two devices apart.
        Dim actuator = BacnetDevice("p12out", 4712, Sub(v) written = v)

        _Cache.ReloadIO("BACNET")
        HostFixture.WaitFor(Function() Value("p12BacIn") = 21, 20000)

        _Cache.MacroWert("p12BacOut") = 4
        ' BACnet carries the written value as a Single, so it is compared with 4.0F.
        HostFixture.WaitFor(Function() Equals(written, 4.0F), 20000)
        reader.Dispose() : actuator.Dispose()
    End Sub

    <Fact>
    Public Sub S7_AnS5TimeWriteIsNotReportedAsWritten()
        ' No S5Time is put into the buffer, so the write must not count as done (SendSingle would send zero bytes).
        Dim config As New clsConfigS7WriteConfig With {.Typ = S7Types._S5Time, .realDKRef = New clsDataKonfig With {.LastValue = "500"}}
        ' The upper bound is the size minus 1, so the buffer has exactly the S5Time size, and
        ' False means nothing counts as written.
        Assert.False(New IO_S7Module(_Cache).WriteSomeStuffToBuffer(New Byte(clsConfigS7Base.GetSizeByS7Type(S7Types._S5Time) - 1) {}, config))
    End Sub
End Class
