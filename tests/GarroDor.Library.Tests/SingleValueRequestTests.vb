Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports Xunit

''' <summary>
''' insertorupdatesinglevalue / deletesinglevalue for one record as a client sends it (WebsocketDataContainer, Label =
''' record type): inserted, updated in place when sent again with its ID, removed with its child rows; an unknown label
''' changes nothing.
''' </summary>
<Collection("Host")>
Public Class SingleValueRequestTests
    Implements IDisposable

    Private ReadOnly _Fixture As HostFixture
    ''' <summary>
    ''' xUnit creates a new class instance for each theory row, so every row gets its own websocket
    ''' connection, closed again in Dispose.
    ''' </summary>
    Private ReadOnly _Client As clsWSClient

    Public Sub New(fixture As HostFixture)
        _Fixture = fixture
        _Client = HostFixture.Connect(fixture.WebPort, "SingleValueRequestTests")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Client.ManuallyClose()
    End Sub

    ''' <summary>Sends one single-item request; the host handles one connection's frames in order, so its answer to the version request that follows shows this one was handled.</summary>
    Private Sub Send(method As String, key As String, label As String, item As JObject)
        ' The item's JSON is wrapped in a container labelled with the record type, then serialized
        ' and compressed under the given key. The timeout 0 means no reply to this request is
        ' awaited.
        HostFixture.Request(_Client, method, New Dictionary(Of String, String) From {{key, modWebsocket.CompressString(modSerialization.Serialize(New WebsocketDataContainer(label, item.ToString())))}}, 0)
        Assert.NotNull(HostFixture.Request(_Client, "requesthostversion", Nothing, 10000, "hostversion"))
    End Sub

    ''' <summary>Per label: the item, its table, the column and value that find its row, the field the second send changes (property, column, new value) and its child tables with their reference column.</summary>
    Private Shared Function Sample(label As String) As (Item As Object, Table As String, KeyColumn As String, Key As Object, Field As String, Column As String, Value As Object, Children As (Table As String, RefColumn As String)())
        ' Case Else serves "websocketconnector" and any other label.
        Select Case label
            Case "udpcmiread", "udpcmiwrite"
                ' Both UDP CMI labels share one item and no child tables; the label alone picks
                ' the read or the write table. The row is found by KNOTEN 7, and Faktor becomes 2
                ' on the second send.
                Return (New clsConfigUDPCMI With {.ipadresse = "127.0.0.1", .knoten = 7, .pdo = 3, .refSName = "SvCmi"}, If(label = "udpcmiread", "TCONFIGUDPCMIREAD", "TCONFIGUDPCMIWRITE"), "KNOTEN", 7, "Faktor", "FAKTOR", 2, {})
            Case "export"
                Dim export As New clsExport With {.sName = "SvExport", .filename = "a.csv", .pfad = "", .von = "", .bis = "", .DateiTyp = "", .Vorlage = ""}
                export.TargetDataKonfigs.Add(New clsExportDataKonfigs With {.sName = "SvDk", .refExport = "SvExport"})
                Return (export, "TEXPORT", "SNAME", "SvExport", "filename", "FILENAME", "b.csv", {("TEXPORTDATAKONFIGS", "REFEXPORT")})
            Case "filter"
                Return (New clsFilterIN With {.zielSName = "SvZiel", .sourceSimon = "peer", .sourceSName = "a"}, "TFILTERIN", "ZIELSNAME", "SvZiel", "sourceSName", "SOURCESNAME", "b", {})
            Case "formel"
                Return (New clsFormel With {.sName = "SvFormel", .bez = "a", .formel = "1+1"}, "TFORMEL", "SNAME", "SvFormel", "bez", "BEZ", "b", {})
            Case "lastgang"
                Return (New clsLastgang With {.SName = "SvLastgang", .Bez = "a", .RefSName = "", .Calculations = ""}, "TLASTGANG", "SNAME", "SvLastgang", "Bez", "BEZ", "b", {})
            Case "mailing"
                Return (New clsMail With {.sName = "SvMail", .Server = "a", .Username = "", .Passwort = "pw"}, "TMAILING", "SNAME", "SvMail", "Server", "SERVER", "b", {})
            Case "meldung"
                Return (New clsMeldung With {.sName = "SvMeldung", .Text1 = "a"}, "TMELDUNG", "SNAME", "SvMeldung", "Text1", "TEXT1", "b", {})
            Case "neuralnetwork"
                Return (New clsConfigNeuralNet With {.sname = "SvNet", .bez = "a"}, "TNEURALNETWORKBASE", "SNAME", "SvNet", "bez", "BEZ", "b", {})
            Case "regel"
                Dim regel As New clsRegel With {.sName = "SvRegel", .BOperator = "AND", .TTargetDataKonfig = "SvOut", .TValue = "a", .FTargetDataKonfig = "", .FValue = ""}
                regel.RegelDetails.Add(New clsRegelDetail With {.refsName = "SvRegel", .refDataKonfig = "SvIn", .COperator = "=", .CValue = "1"})
                regel.RegelErg.Add(New clsRegelErg With {.refsName = "SvRegel", .TargetDataKonfig = "SvOut", .ErgValue = "1"})
                Return (regel, "TREGEL", "SNAME", "SvRegel", "TValue", "TVALUE", "b", {("TREGELDETAIL", "REFSNAME"), ("TREGELERG", "REFSNAME")})
            Case "s7"
                Dim s7 As New clsConfigS7Base With {.sName = "SvS7", .IP = "a"}
                s7.WriteConfigs.Add(New clsConfigS7WriteConfig With {.refsName = "SvS7", .refDKsName = "SvW"})
                Dim block As New clsConfigS7ReadMainConfig With {.refsName = "SvS7", .DBNumber = 1}
                block.ReadSubConfigs.Add(New clsConfigS7ReadSubConfig With {.refsName = "SvS7", .refDBNumber = 1, .refDKsName = "SvR"})
                s7.ReadConfigs.Add(block)
                ' The S7 item has a write config, a read block and a read sub config nested in
                ' that block. All three child tables are counted by REFSNAME 'SvS7'.
                Return (s7, "TS7BASE", "SNAME", "SvS7", "IP", "IP", "b", {("TS7WRITECONFIGS", "REFSNAME"), ("TS7READBASE", "REFSNAME"), ("TS7READCONFIGS", "REFSNAME")})
            Case "user"
                Return (New clsUser With {.Benutzername = "svuser", .Passwort = "pw", .startupSchema = "a"}, "TUSER", "BENUTZERNAME", "svuser", "startupSchema", "STARTUPSCHEMA", "b", {})
            Case Else
                Dim connector As New clsHostWebsocketConnector With {.sName = "SvConnector", .Target = "a", .Channel = "", .Network = ""}
                connector.Reads.Add(New clsHostWebsocketRead With {.refHost = "SvConnector", .refDKSName = "SvR", .DKNewName = ""})
                connector.Writes.Add(New clsHostWebsocketWrite With {.refHost = "SvConnector", .refDKSName = "SvW", .DKNewName = ""})
                Return (connector, "TWEBSOCKETCONNECTOR", "SNAME", "SvConnector", "Target", "TARGET", "b", {("TWEBSOCKETCONNECTORREAD", "REFHOST"), ("TWEBSOCKETCONNECTORWRITE", "REFHOST")})
        End Select
    End Function

    <Theory>
    <InlineData("udpcmiread")>
    <InlineData("udpcmiwrite")>
    <InlineData("export")>
    <InlineData("filter")>
    <InlineData("formel")>
    <InlineData("lastgang")>
    <InlineData("mailing")>
    <InlineData("meldung")>
    <InlineData("neuralnetwork")>
    <InlineData("regel")>
    <InlineData("s7")>
    <InlineData("user")>
    <InlineData("websocketconnector")>
    Public Sub SingleItemIsInsertedUpdatedAndDeletedWithItsChildRows(label As String)
        Dim s = Sample(label)
        Dim item = JObject.FromObject(s.Item)
        ' Table and column names come from Sample and go into the SQL text; only the key value is
        ' bound as a parameter.
        Dim rows = Function() CLng(_Fixture.Scalar($"SELECT COUNT(*) FROM {s.Table} WHERE {s.KeyColumn}=@p0", s.Key))
        ' Gives one count per child table, each matched on the parent's key value.
        Dim childRows = Function() s.Children.Select(Function(c) CLng(_Fixture.Scalar($"SELECT COUNT(*) FROM {c.Table} WHERE {c.RefColumn}=@p0", s.Key))).ToArray()

        ' An unknown label (the label with "x" appended) must not create a row.
        Send("insertorupdatesinglevalue", "singleupdate", label & "x", item)
        Assert.Equal(0, rows())
        Send("insertorupdatesinglevalue", "singleupdate", label, item)
        Assert.Equal(1, rows())
        ' Sample adds exactly one child per child table, so each count must be 1.
        Assert.All(childRows(), Sub(n) Assert.Equal(1, n))
        ' Only a plain Passwort was sent, yet the stored user row must hold a PASSWORTHASH.
        If label = "user" Then Assert.NotNull(_Fixture.Scalar("SELECT PASSWORTHASH FROM TUSER WHERE BENUTZERNAME='svuser'"))

        ' sent again as a client holds it after loading: with its row's ID, one field changed
        item("ID") = JToken.FromObject(_Fixture.Scalar($"SELECT ID FROM {s.Table} WHERE {s.KeyColumn}=@p0", s.Key))
        ' The field is set by its property name; for "formel", for example, bez changes from "a"
        ' to "b".
        item(s.Field) = JToken.FromObject(s.Value)
        Send("insertorupdatesinglevalue", "singleupdate", label, item)
        ' Still one row, which shows the record was updated in place rather than inserted again.
        Assert.Equal(1, rows())
        ' Both sides go through CStr, so an integer value such as 2 compares equal to however the
        ' column returns it.
        Assert.Equal(CStr(s.Value), CStr(_Fixture.Scalar($"SELECT {s.Column} FROM {s.Table} WHERE {s.KeyColumn}=@p0", s.Key)))
        ' The update must not duplicate the child rows either.
        Assert.All(childRows(), Sub(n) Assert.Equal(1, n))

        ' A delete with an unknown label must leave the row in place.
        Send("deletesinglevalue", "singleDelete", label & "x", item)
        Assert.Equal(1, rows())
        Send("deletesinglevalue", "singleDelete", label, item)
        Assert.Equal(0, rows())
        ' Deleting the parent also removes its rows in every child table.
        Assert.All(childRows(), Sub(n) Assert.Equal(0, n))
    End Sub
End Class
