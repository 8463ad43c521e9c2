Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Xml.XPath
Imports System.Security
Imports SiMon_Classes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common
Imports WebSockets.Common.Punchthrough
Imports System.Collections.Frozen

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

    ''' <summary>
    ''' Handles websocket requests that replace stored configuration sets (UDP CMI read and write
    ''' entries, exports, macros, macro templates) and answers host-level requests such as
    ''' redundancy status, pings, web schemes, images, push tokens and cache modifications. Import
    ''' handlers read the "value" payload, decompressing it first in the Comp variants, deserialize
    ''' it, rewrite the matching config tables and then call SendIncreaseImportCountMessage. Request
    ''' handlers put their result into messageArgs.MyAnswer, usually echoing the method under "m"
    ''' and returning data under "d" or "value"; several handlers set MyAnswer to Nothing instead.
    ''' Macro and template saves share list helpers that write over one connection and then prune
    ''' rows whose names were not sent. ModifyCacheItems reuses those helpers with pruning turned
    ''' off.
    ''' </summary>
    Private Sub SaveCMIUDPWrite(messageArgs As WebsocketMessageArgs)
        ' The payload is a JSON list held as text under "value"; if the key is absent,
        ' JObject.GetValue returns Nothing and the ToString call throws.
        Dim data As ObservableCollection(Of clsConfigUDPCMI) = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(messageArgs.MyData.GetValue("value").ToString)

        ' The write table is emptied before any row is written, so the payload fully replaces it;
        ' an empty list leaves the table empty.
        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIWRITE", DBConnectionType.Config)

        For Each Item As clsConfigUDPCMI In data
            ' Every entry goes through the same writer the read handlers use, marked with the
            ' write direction.
            _DB.CMI.schreibeUDPCMI(Item, clsConfigUDPCMI.CMIReadWrite.write)
        Next

        ' Reports one finished import step back to the sender.
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveCMIUDPReadComp(messageArgs As WebsocketMessageArgs)
        ' Same steps as SaveCMIUDPRead, except the payload is compressed text that
        ' DecompressString turns back into JSON first.
        Dim data As ObservableCollection(Of clsConfigUDPCMI) = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        ' Clearing the read table first makes the payload the complete read set.
        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIREAD", DBConnectionType.Config)

        For Each Item As clsConfigUDPCMI In data
            _DB.CMI.schreibeUDPCMI(Item, clsConfigUDPCMI.CMIReadWrite.read)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveCMIUDPRead(messageArgs As WebsocketMessageArgs)
        ' Uncompressed variant of SaveCMIUDPReadComp.
        Dim data As ObservableCollection(Of clsConfigUDPCMI) = Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(messageArgs.MyData.GetValue("value").ToString)

        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIREAD", DBConnectionType.Config)

        For Each Item As clsConfigUDPCMI In data
            _DB.CMI.schreibeUDPCMI(Item, clsConfigUDPCMI.CMIReadWrite.read)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveExportsComp(messageArgs As WebsocketMessageArgs)
        ' Compressed variant of SaveExports; after decompression the steps are identical.
        Dim data As ObservableCollection(Of clsExport) = Deserialize(Of ObservableCollection(Of clsExport))(DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim ExportsToKeep = ""

        For Each Item As clsExport In data
            ' The incoming ID is dropped, so the sender's ID is never written back as-is.
            Item.ID = 0

            ' A null name becomes empty and each single quote is doubled so the name can sit
            ' inside a SQL literal: a'b becomes a''b and is later quoted as 'a''b'.
            Dim escapedName As String = If(Item.sName, "").Replace("'", "''")

            ' This export's existing data-config rows are removed before it is rewritten, so only
            ' the configs carried in the payload remain for it.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT = '" & escapedName & "'", DBConnectionType.Config, Nothing)
            _DB.Exports.schreibeExport(Item)

            ' Builds the keep list for the pruning queries: names A and B give 'A','B'. A null
            ' name still adds '' and makes the list non-empty.
            If String.IsNullOrEmpty(ExportsToKeep) Then
                ExportsToKeep = "'" & escapedName & "'"
            Else
                ExportsToKeep = ExportsToKeep & ",'" & escapedName & "'"
            End If
        Next

        ' Rows whose names are not in the list are pruned from both tables. With no items there is
        ' nothing to keep, and NOT IN () would not be valid SQL, so both tables are cleared
        ' instead.
        If Not String.IsNullOrEmpty(ExportsToKeep) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORT WHERE SNAME NOT IN (" & ExportsToKeep & ")", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT NOT IN (" & ExportsToKeep & ")", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TEXPORT", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TEXPORTDATAKONFIGS", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveExports(messageArgs As WebsocketMessageArgs)
        ' Uncompressed variant; the steps below match SaveExportsComp.
        Dim data As ObservableCollection(Of clsExport) = Deserialize(Of ObservableCollection(Of clsExport))(messageArgs.MyData.GetValue("value").ToString)
        Dim ExportsToKeep = ""

        For Each Item As clsExport In data
            Item.ID = 0

            Dim escapedName As String = If(Item.sName, "").Replace("'", "''")

            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT = '" & escapedName & "'", DBConnectionType.Config, Nothing)
            _DB.Exports.schreibeExport(Item)

            If String.IsNullOrEmpty(ExportsToKeep) Then
                ExportsToKeep = "'" & escapedName & "'"
            Else
                ExportsToKeep = ExportsToKeep & ",'" & escapedName & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(ExportsToKeep) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORT WHERE SNAME NOT IN (" & ExportsToKeep & ")", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TEXPORTDATAKONFIGS WHERE REFEXPORT NOT IN (" & ExportsToKeep & ")", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TEXPORT", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TEXPORTDATAKONFIGS", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveMacrosComp(messageArgs As WebsocketMessageArgs)
        ' Decompresses, deserializes and hands the list to the shared overload with pruning on, so
        ' macros absent from the payload are deleted.
        Dim data As ObservableCollection(Of clsMacro) = Deserialize(Of ObservableCollection(Of clsMacro))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        SaveMacros(data)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveMacros(messageArgs As WebsocketMessageArgs)
        ' Uncompressed variant of SaveMacrosComp.
        Dim data As ObservableCollection(Of clsMacro) = Deserialize(Of ObservableCollection(Of clsMacro))(messageArgs.MyData.GetValue("value").ToString)

        SaveMacros(data)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Writes each macro with its ID reset over a single config connection and collects the names
    ''' for pruning. ModifyCacheItems passes deleteRemaining False, so existing macros that are not
    ''' in items are kept.
    ''' </summary>
    Private Sub SaveMacros(items As IList(Of clsMacro), Optional deleteRemaining As Boolean = True)
        Dim sbString As New StringBuilder()

        ' One connection serves the whole loop; DirectCast throws InvalidCastException if the
        ' returned object is not a DbConnection.
        Dim conn As IDbConnection = _DB.Connections.GetNewConnection(DBConnectionType.Config, True, "")

        For Each Item As clsMacro In items
            Item.ID = 0

            _DB.Macros.schreibeMacroForImport(Item, DirectCast(conn, DbConnection))

            ' The accumulated text becomes the body of the NOT IN (...) clause below, so it must
            ' stay a comma-separated list of quoted names.
            sbString.AppendSNameForQuery(Item.sName)
        Next

        ' Released before pruning, which runs through DoExecuteNonQuery rather than through this
        ' connection.
        _DB.Connections.ReleaseDBObject(conn)

        If Not deleteRemaining Then Exit Sub

        Dim uniqueNameListWithQuotes As String = sbString.ToString()

        ' An empty name list means nothing was sent to keep, so the whole table is cleared.
        If Not String.IsNullOrEmpty(uniqueNameListWithQuotes) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TMACROS WHERE SNAME NOT IN (" & uniqueNameListWithQuotes & ")", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TMACROS", DBConnectionType.Config)
        End If
    End Sub

    Private Sub SchreibeMacroComp(messageArgs As WebsocketMessageArgs)
        Dim data As String = messageArgs.MyData.GetValue("value").ToString
        ' A single compressed macro is written with schreibeMacro rather than the import writer.
        ' No pruning follows and no import count message is sent.
        Dim macro As clsMacro = DecompressAndDeserialize(Of clsMacro)(data)

        _DB.Macros.schreibeMacro(macro)
    End Sub

    Private Sub SchreibeMacro(messageArgs As WebsocketMessageArgs)
        Dim data As String = messageArgs.MyData.GetValue("value").ToString
        ' Uncompressed single-macro variant.
        Dim macro As clsMacro = Deserialize(Of clsMacro)(data)

        _DB.Macros.schreibeMacro(macro)
    End Sub

    Private Sub SaveMacroVorlagenComp(messageArgs As WebsocketMessageArgs)
        ' Template counterpart of SaveMacrosComp, pruning enabled.
        Dim data As ObservableCollection(Of clsMacroVorlage) = Deserialize(Of ObservableCollection(Of clsMacroVorlage))(DecompressString(messageArgs.MyData.GetValue("value").ToString))

        SaveMacroVorlagen(data)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveMacroVorlagen(messageArgs As WebsocketMessageArgs)
        ' Uncompressed template import with pruning.
        Dim data As ObservableCollection(Of clsMacroVorlage) = Deserialize(Of ObservableCollection(Of clsMacroVorlage))(messageArgs.MyData.GetValue("value").ToString)

        SaveMacroVorlagen(data)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Mirrors the macro list helper for templates: one connection, ID reset, names collected, and
    ''' optional pruning of TMACROVORLAGEN.
    ''' </summary>
    Private Sub SaveMacroVorlagen(items As IList(Of clsMacroVorlage), Optional deleteRemaining As Boolean = True)
        Dim sbString As StringBuilder = New StringBuilder()

        Dim conn As IDbConnection = _DB.Connections.GetNewConnection(DBConnectionType.Config, True, "")

        For Each Item As clsMacroVorlage In items
            Item.ID = 0

            _DB.Macros.schreibeMacroVorlageForImport(Item, DirectCast(conn, DbConnection))

            sbString.AppendSNameForQuery(Item.sName)
        Next

        _DB.Connections.ReleaseDBObject(conn)

        If Not deleteRemaining Then Exit Sub

        Dim uniqueNameListWithQuotes As String = sbString.ToString()

        If Not String.IsNullOrEmpty(uniqueNameListWithQuotes) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TMACROVORLAGEN WHERE SNAME NOT IN (" & uniqueNameListWithQuotes & ")", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TMACROVORLAGEN", DBConnectionType.Config)
        End If
    End Sub

    Private Sub DeleteMacroVorlagen(itemIdentifiers As List(Of String))
        ' Turns the identifiers into a quoted name list. A blank result means there is nothing to
        ' delete, so the method returns before an empty IN () query is built.
        Dim uniqueNameListWithQuotes As String = itemIdentifiers.AppendSNamesForQuery

        If String.IsNullOrWhiteSpace(uniqueNameListWithQuotes) Then Return

        ' Unlike pruning, this removes only the listed names.
        _DB.Queries.DoExecuteNonQuery("DELETE FROM TMACROVORLAGEN WHERE SNAME IN (" & uniqueNameListWithQuotes & ")", DBConnectionType.Config, Nothing)
    End Sub

    Private Sub RedundanzRequest(messageArgs As WebsocketMessageArgs)
        Dim DBCode As Integer
        Dim DBRedundanzzeit As DateTime
        Dim RetVal As String
        Dim RedundancyInfo = _WebsocketCache.RedundancyInfo

        ' Convert.ToInt32 maps the master flag to a number: True gives 1, False gives 0.
        DBCode = Convert.ToInt32(RedundancyInfo.IsRedundancyMasterDK.lastvaluebool)
        DBRedundanzzeit = _WebsocketCache.StartUpTime

        ' The answer has the form "1|<start time>". The interpolation formats the start time with
        ' the current culture.
        RetVal = $"{DBCode}|{DBRedundanzzeit}"

        messageArgs.MyAnswer.Add("value", RetVal)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub DoRestart(messageArgs As WebsocketMessageArgs)
        ' The message content is ignored; only the restart request is triggered.
        RequestRestartHost(Nothing)
    End Sub

    Private Sub ReloadHost(messageArgs As WebsocketMessageArgs)
        ' The message content is ignored here as well.
        RequestReloadHost(Nothing)
    End Sub

    Private Sub RequestXAMLsComp(messageArgs As WebsocketMessageArgs)
        ' Every schema is loaded, serialized, compressed and pushed to all clients as
        ' "pushxamlscomp"; the caller gets no data in MyAnswer.
        Dim schemata = _DB.XAMLSchemas.LoadSchemataXAML(False, False)

        Dim v As String = CompressString(Serialize(schemata))

        _WebsocketSender.SendMessageToAllClients("pushxamlscomp", v, "value", "", False)
    End Sub

    Private Sub RequestLastgangDiagramm(messageArgs As WebsocketMessageArgs)
        Dim data As String = messageArgs.MyData.GetValue("value").ToString
        ' Expects "name<separator>count". RemoveEmptyEntries drops blanks, and with fewer than two
        ' parts the answer value stays "".
        Dim werte As String() = data.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
        Dim retval As String = ""

        If werte.Length > 1 Then
            Dim Lastgang As clsLastgang = _Cache.LastgangCollection.FirstOrDefault(Function(item) item.sName = werte(0))
            ' CType throws if the count text is not a valid integer.
            Dim iValueCount As Integer = CType(werte(1), Integer)

            ' An unknown name also returns "".
            If Lastgang IsNot Nothing Then
                Dim Values As ObservableCollection(Of clsValueDate) = Lastgang.LastgangToValueTimeCollection(iValueCount)

                retval = Serialize(Values)
            End If
        End If

        messageArgs.MyAnswer.Add("value", retval)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub


    Private Sub RequestImageBinaries(messageArgs As WebsocketMessageArgs)
        ' All images are loaded and then filtered to the requested IDs.
        Dim Bilder As ObservableCollection(Of clsBilder) = _DB.Bilder.LoadBilder(False, True)

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)

        Dim values As String() = messageArgs.MyData.GetValue("value").ToString.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
        ' The requested values are matched against each ID's text. Requesting "3" and "7" returns
        ' those two images; unknown IDs are ignored, and repeats in the request do not duplicate
        ' results because the filter walks the images.
        Dim DBBildernachNamen As List(Of clsBilder) = Bilder.Where(Function(item) values.Any(Function(value) value = item.ID.ToString)).ToList

        ' The selected images go back as compressed JSON under "bilder".
        messageArgs.MyAnswer.Add("bilder", CompressString(Serialize(DBBildernachNamen)))
    End Sub

    Private Sub RequestSchemes(messageArgs As WebsocketMessageArgs)
        ' Builds one text containing every web schema, with image placeholders replaced by inline
        ' base64 data.
        Dim data As ObservableCollection(Of clsWWWSchema) = _DB.WWWSchemas.LoadWWWSchemata(False)
        Dim RetVal As New StringBuilder
        Dim Bilder As ObservableCollection(Of clsBilder) = _DB.Bilder.LoadBilder(False, True)

        For Each Item As clsWWWSchema In data
            If Not String.IsNullOrEmpty(Item.bHTML) Then
                ' Each pass handles the first "<SimonImg:NAME/>" placeholder. Replacing its text
                ' removes every identical occurrence, and base64 output never contains '<', so the
                ' inserted data cannot recreate a placeholder.
                While Item.bHTML.Contains("<SimonImg:")
                    Dim idx1 As Integer = Item.bHTML.IndexOf("<SimonImg:")
                    Dim idx2 As Integer = Item.bHTML.IndexOf("/>", idx1)
                    ' The length covers the two characters of "/>": idx1 10 and idx2 30 give 22
                    ' characters, positions 10 through 31.
                    Dim zwErsetzung As String = Item.bHTML.Substring(idx1, idx2 - idx1 + 2)
                    Dim NeueErsetzung As String
                    Dim BildName As String = zwErsetzung _
                        .Replace("<SimonImg:", "") _
                        .Replace("/>", "")
                    Dim binary As String = ""

                    If Not String.IsNullOrEmpty(BildName) Then
                        ' An image matches on either its Bez or its Orgname.
                        Dim TMP As clsBilder = Bilder.FirstOrDefault(Function(p) p.Bez = BildName OrElse p.Orgname = BildName)

                        If Not IsNothing(TMP) Then
                            ' A conversion error is logged and the placeholder is still replaced,
                            ' with an empty string, so the loop moves on.
                            Try
                                binary =
                                    Convert.ToBase64String(TMP.Binary)
                            Catch ex As Exception
                                LogError(ex, False, False)
                            End Try
                        End If
                    End If

                    NeueErsetzung = binary

                    Item.bHTML = Item.bHTML.Replace(zwErsetzung, NeueErsetzung)
                End While
            End If

            ' Add Schema to resulting data
            RetVal.Append(Environment.NewLine)
            ' Each schema starts with a newline, a "<new-file>" marker and two newlines, then its
            ' HTML inside a div that carries the schema name in data-MySchemeName.
            RetVal.Append("<new-file>")
            RetVal.Append(Environment.NewLine)
            RetVal.Append(Environment.NewLine)
            RetVal.Append("<div data-MySchemeName=""")
            RetVal.Append(Item.sName)
            RetVal.Append(""">")
            RetVal.Append(Item.bHTML)
            RetVal.Append("</div>")
        Next

        ' All schemas are returned together as one string under "d".
        messageArgs.MyAnswer.Add("d", RetVal.ToString)
    End Sub

    Private Sub LoadChartDataTest(messageArgs As WebsocketMessageArgs)
        Throw New NotImplementedException("This was just a debug function -> removed")
    End Sub

    Private Sub ReceiveDK(messageArgs As WebsocketMessageArgs)
        ' The answer lists the names returned by WWWReceiveDK(False).
        Dim retVallist As List(Of String) = WWWReceiveDK(False)
        Dim dklisttext As String = ""

        Dim retvaltext As String = ""
        For Each DK1 In retVallist

            If String.IsNullOrEmpty(retvaltext) Then
                retvaltext = Chr(34) & DK1 & Chr(34)
            Else
                retvaltext = retvaltext & "," & Chr(34) & DK1 & Chr(34)
            End If
        Next
        dklisttext = dklisttext & retvaltext

        Dim retvalJSONold As String = Newtonsoft.Json.JsonConvert.SerializeObject(New With {
                                                                                             .dk = retVallist})

        ' Serialized as a plain JSON array, for example ["a","b"], and sent under "d".
        Dim retvalJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(retVallist)

        messageArgs.MyAnswer.Add("d", retvalJSON)
    End Sub


    Private Sub ChangeView(messageArgs As WebsocketMessageArgs)
        ' The TargetView value picks the schema by name, and its XAML text is returned under "d".
        Dim value As JToken = messageArgs.MyData.GetValue("TargetView")
        Dim type As String = ""

        Dim retVal As String = _DB.XAMLSchemas.LoadSchemaXAMLBySName(value.ToString, type)

        messageArgs.MyAnswer.Add("d", retVal)
    End Sub

    Private Sub HostRouterPingAnswer(messageArgs As WebsocketMessageArgs)
        ' Stores the local time as total seconds since DateTime.MinValue. ViewerPingRequest stores
        ' minutes instead, so the two values are not comparable.
        messageArgs.RouterClient.lastreceivedPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalSeconds
        ' The router's ping answer gets no reply.
        messageArgs.MyAnswer = Nothing
    End Sub

    Private Shared Sub HostRouterPingRequest(messageArgs As WebsocketMessageArgs)
        ' The answer carries only the method name "routerhostpingansw".
        messageArgs.MyAnswer.Add("m", "routerhostpingansw")
    End Sub

    Private Shared Sub RequestHostVersion(messageArgs As WebsocketMessageArgs)
        ' Always answers with the fixed version text shown below.
        messageArgs.MyAnswer.Add("m", "hostversion")
        messageArgs.MyAnswer.Add("d", "1.0.0")
    End Sub

    Private Sub ViewerPingRequest(messageArgs As WebsocketMessageArgs)
        Dim Router = _WebsocketCache

        ' Only pings relayed by a router, with the websocket cache present, are recorded and
        ' answered; all others get no answer.
        If Not messageArgs.WasRouter OrElse Router Is Nothing Then
            messageArgs.MyAnswer = Nothing

            Exit Sub
        End If

        Dim RouterItem = Router.RouterInfo

        ' Records the viewer ping time in total minutes since DateTime.MinValue.
        RouterItem.LastReceivedViewerPing = TimeSpan.FromTicks(DateTime.Now.Ticks).TotalMinutes
        messageArgs.MyAnswer.Add("m", "hostpingansw")
    End Sub

    Private Sub RegisterPushToken(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("value").ToString
        Dim DK As clsDataKonfig = Nothing

        ' Skips tokens that are already stored. Contains matches any substring of the stored text,
        ' so a token contained in another one also counts as present.
        If DKs.TryGetValue("@PushTokens", DK) AndAlso
           Not String.IsNullOrEmpty(DK.lastvaluetext) AndAlso
           DK.lastvaluetext.Contains(value) Then Exit Sub

        ' A missing entry is created as the cache creates it at start; the push module reads it.
        If DK Is Nothing Then
            _Cache.addRealDataKonfig("@PushTokens", "PushTokens", 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
            ' The entry is fetched again, so DK and xNetDKPushIds point at the same object before
            ' the write below.
            DKs.TryGetValue("@PushTokens", DK)
            _Cache.xNetDKPushIds = DK
        End If

        ' Tokens are kept as one semicolon-terminated text: appending t3 to "t1;t2;" stores
        ' "t1;t2;t3;".
        _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Date.Now, , , , DK.lastvaluetext & value & ";")

        messageArgs.MyAnswer = Nothing
    End Sub

    Private Sub UnregisterPushToken(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("value").ToString
        Dim DK As clsDataKonfig = Nothing

        If DKs.TryGetValue("@PushTokens", DK) AndAlso
           Not String.IsNullOrEmpty(DK.lastvaluetext) AndAlso
           DK.lastvaluetext.Contains(value) Then
            ' Removing t1 from "t1;t2;" stores "t2;". Nothing is written when the token is not
            ' found.
            _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Date.Now, , , , DK.lastvaluetext.Replace(value & ";", ""))
        End If

        messageArgs.MyAnswer = Nothing
    End Sub

    Private Shared Sub SizeTest(messageArgs As WebsocketMessageArgs)
        ' Counts the characters of "v" and only writes the count to the debug output.
        Dim size As Integer = messageArgs.MyData.GetValue("v").ToString.Count()

        Debug.WriteLine("Size Received: " & size)
    End Sub

    Private Shared Sub RequestDebugTest(messageArgs As WebsocketMessageArgs)
        ' Prepare answer to Client
        messageArgs.MyAnswer.Remove("clientID")
        ' The answer echoes the method and adds a fresh GUID, after clientID has been taken out of
        ' the answer.
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("d", Guid.NewGuid.ToString)
    End Sub

    Private Sub RequestTcppunch(messageArgs As WebsocketMessageArgs)
        Dim v As JToken = Nothing

        ' Cleared before either exit, so this request never leaves an answer object.
        messageArgs.MyAnswer = Nothing

        If Not messageArgs.MyData.TryGetValue("v", v) Then
            Exit Sub
        End If

        ' The punch-through settings in "v" are deserialized and handed to HostService.
        Dim helper As clsPunchThroughHelper = Deserialize(Of clsPunchThroughHelper)(v.ToString)

        HostService.InitialisePunchThroughMessageHandler(helper)
    End Sub

    Private Sub RequestNoDKPush(messageArgs As WebsocketMessageArgs)
        ' Only direct, non-router clients can change whether their socket receives DK pushes. Text
        ' that does not parse as a Boolean leaves the setting unchanged.
        If Not messageArgs.WasRouter Then
            Dim v As JToken = Nothing

            If messageArgs.MyData.TryGetValue("v", v) Then
                Dim value As Boolean = False

                If Boolean.TryParse(v.ToString, value) Then
                    messageArgs.MySocket.ReceiveDKs = value
                End If
            End If
        End If

        messageArgs.MyAnswer = Nothing
    End Sub

    Private Sub ModifyCacheItems(messageArgs As WebsocketMessageArgs)
        Dim modificationdata As JToken = Nothing

        ' A missing, blank or non-deserializable payload exits early, and then no import count
        ' message is sent.
        If Not messageArgs.MyData.TryGetValue("modificationdata", modificationdata) Then Exit Sub

        Dim ItemsToModifyString As String = modificationdata.ToString

        If String.IsNullOrWhiteSpace(ItemsToModifyString) Then Exit Sub

        Dim itemsToModify As clsModifyCacheItemsArgs = DecompressAndDeserialize(Of clsModifyCacheItemsArgs)(ItemsToModifyString)

        If itemsToModify Is Nothing Then Exit Sub

        Dim sum As Integer = 0
        Dim remove As Integer = 0

        ' For each item, removals run first and additions or updates follow without pruning, so an
        ' item that is both removed and re-added ends up present.
        For Each item In itemsToModify.Items
            Select Case item.ItemType
                Case DevOpsSaveType.Macros
                    DeleteMacros(item.RemoveIdentifier)

                    If Not String.IsNullOrWhiteSpace(item.AddOrUpdate) Then
                        Dim AddOrUpdateData = DecompressAndDeserialize(Of List(Of clsMacro))(item.AddOrUpdate)

                        SaveMacros(AddOrUpdateData, False)
                        ' Counts only the entries that were added or updated.
                        sum += AddOrUpdateData.Count
                    End If

                Case DevOpsSaveType.MacroTemplates
                    DeleteMacroVorlagen(item.RemoveIdentifier)

                    If Not String.IsNullOrWhiteSpace(item.AddOrUpdate) Then
                        Dim AddOrUpdateData = DecompressAndDeserialize(Of List(Of clsMacroVorlage))(item.AddOrUpdate)

                        SaveMacroVorlagen(AddOrUpdateData, False)
                        sum += AddOrUpdateData.Count
                    End If

                Case DevOpsSaveType.XAML
                    DeleteXAMLs(item.RemoveIdentifier)

                    If Not String.IsNullOrWhiteSpace(item.AddOrUpdate) Then
                        Dim AddOrUpdateData = DecompressAndDeserialize(Of List(Of clsSchemaXAML))(item.AddOrUpdate)

                        SaveXAMLs(AddOrUpdateData, False, True)
                        sum += AddOrUpdateData.Count
                    End If

                Case Else
                    ' nothing to do here
            End Select

            ' Identifiers are counted for every item type, including ones the Select ignores.
            ' Three saved items and two removals log "3 items added/updated, 2 removed".
            remove += item.RemoveIdentifier.Count
        Next

        SendIncreaseImportCountMessage(messageArgs)
        LogInfo($"{sum} items added/updated, {remove} removed", False, False)
    End Sub

    Private Sub SetEnvironmentVariable(messageArgs As WebsocketMessageArgs)
        Dim service As JToken = Nothing

        ' The variables arrive compressed under "value"; a missing or blank value, or one that
        ' deserializes to Nothing, ends the request without changes.
        If Not messageArgs.MyData.TryGetValue("value", service) Then Exit Sub

        Dim serviceString As String = service.ToString

        If String.IsNullOrWhiteSpace(serviceString) Then Exit Sub

        Dim serviceCollections As clsEnvironmentVariableArgs = DecompressAndDeserialize(Of clsEnvironmentVariableArgs)(serviceString)

        If serviceCollections Is Nothing Then Exit Sub

        RequestSetEnvironmentVariable(serviceCollections)
    End Sub

    Private Sub InsertOrUpdateSingleValue(messageArgs As WebsocketMessageArgs)
        ' The "singleupdate" payload is decompressed, deserialized into a data container and
        ' passed to the upsert.
        Dim value As WebsocketDataContainer = Deserialize(Of WebsocketDataContainer)(DecompressString(messageArgs.MyData.GetValue("singleupdate").ToString))

        ExecuteSingleWebsocketUpsert(value)
    End Sub

End Class
