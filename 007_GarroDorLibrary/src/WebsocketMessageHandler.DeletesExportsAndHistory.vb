' Handles websocket requests that wipe the configuration tables, delete macros and images, and
' answer history, export and value-list queries. Most handlers read the "value" string from
' messageArgs.MyData and split it on _ValueSeparator (or "|"). They then resolve a data
' configuration by name, either through the in-memory DKs dictionary or by loading it from
' _DB.DataKonfigs, query _DB.History or _DB.DataVis, and put the result into messageArgs.MyAnswer
' with "m" echoing the method name. The "Comp" variants differ from their plain twins only in
' passing text through modWebsocket.CompressString. RequestHistoryValues_Comp_Async instead hands
' the query to a BackgroundWorker and sends its own packet when the work finishes; its two worker
' handlers share a HistoryValueRequestArgs instance.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Linq
Imports FirebirdSql.Data.FirebirdClient
Imports Newtonsoft.Json.Linq
Imports SIMON
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports SiMon_Logging
Imports SiMon_Common
Imports SiMon_Classes.CSharp
Imports WebSockets.Common

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

#Region "Properties"

#End Region

    ''' <summary>
    ''' Empties each listed table on the config connection, one call per table, then writes the
    ''' "macrocode" system entry and notifies the caller. No handler here catches exceptions, so a
    ''' failing delete stops the sequence and leaves the later tables and the system entry
    ''' untouched.
    ''' </summary>
    Private Sub DeleteAllData(ByVal messageArgs As WebsocketMessageArgs)
        _DB.Queries.DeleteAllFromTable("TBILDER", DBConnectionType.Config)

        _DB.Queries.DeleteAllFromTable("TCONFIGAPICLASS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGAPIMETHOD", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETPROP", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETSERVERPROP", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETTRANSPORT", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFINSTANCES", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFRBLOCKS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFWBLOCKS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGIDATA", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGINET", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXNET", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXW", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTER", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTERREADADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTERWRITEADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSSLAVE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSSLAVEDKADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGOPCCLIENT", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGOPCCLIENTREADADD", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGOPCCLIENTWRITEADD", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMP", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMPREADADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMPWRITEADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIREAD", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIWRITE", DBConnectionType.Config)

        _DB.Queries.DeleteAllFromTable("TDATAKONFIG", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TDATAKONFIGBLOB", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TEXPORT", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TEXPORTDATAKONFIGS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TFILTERIN", DBConnectionType.Config)

        _DB.Queries.DeleteAllFromTable("TFORMEL", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TLASTGANG", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TMACROS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TMACROVORLAGEN", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TMAILING", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TMELDUNG", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TNEURALNETWORKBASE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TREGEL", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TREGELDETAIL", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TREGELERG", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TS7BASE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TS7READBASE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TS7READCONFIGS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TS7WRITECONFIGS", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TSCHEMA", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TUDPRECEIVE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TUSER", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TWWWSCHEMA", DBConnectionType.Config)

        ' Runs only after every table delete has returned. It writes the "macrocode" entry with
        ' number 0 and empty text.
        Dim xns As New clsXNSystem

        xns.BEZ = "macrocode"
        xns.WERTNR = 0
        xns.WERTTEXT = ""

        _DB.XNSystem.schreibeXNSystem(xns, DBConnectionType.Config)

        ' The acknowledgement goes straight to the requesting socket rather than through
        ' messageArgs.MyAnswer, which this method never touches.
        _WebsocketSender.SendMessageToSingleClient(messageArgs.MySocket, "increaseimportcount", "0", "d", "0")
    End Sub

    ''' <summary>
    ''' Deletes every TMACROS row whose SNAME matches one of the given names, using a single
    ''' parameterized IN statement. A null list, or a list holding only Nothing entries, issues no
    ''' statement at all, because an empty IN () would not be valid SQL.
    ''' </summary>
    Private Sub DeleteMacros(ByVal itemIdentifiers As List(Of String))
        If itemIdentifiers Is Nothing Then
            Return
        End If

        ' Nothing entries are dropped so that no parameter is bound to a null name. Duplicate
        ' names are kept; they just match the same rows twice.
        Dim names As List(Of String) = itemIdentifiers.Where(Function(n) n IsNot Nothing).ToList()
        If names.Count = 0 Then
            Return
        End If

        Dim parameters As New List(Of DbParameter)
        Dim placeholders As New List(Of String)

        ' The index suffix keeps placeholder names unique. For names {"A","B"} this builds
        ' "@sname0, @sname1", and the statement becomes "DELETE FROM TMACROS WHERE SNAME IN
        ' (@sname0, @sname1)" with the parameters bound in that order.
        For i As Integer = 0 To names.Count - 1
            Dim parameterName As String = "@sname" & i.ToString()
            placeholders.Add(parameterName)
            parameters.Add(_DB.Queries.GetDBParameter(parameterName, names(i)))
        Next

        _DB.Queries.DoExecuteNonQuery("DELETE FROM TMACROS WHERE SNAME IN (" & String.Join(", ", placeholders) & ")", DBConnectionType.Config, parameters)
    End Sub

    ''' <summary>
    ''' Deletes the TBILDER rows whose orgname equals the received value. The value is bound as a
    ''' parameter instead of being concatenated into the SQL.
    ''' </summary>
    Private Sub DeleteImage(messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString

        Dim parameters As New List(Of DbParameter) From {_DB.Queries.GetDBParameter("@orgname", receivedValue)}
        _DB.Queries.DoExecuteNonQuery("DELETE FROM TBILDER Where orgname=@orgname", DBConnectionType.Config, parameters)

        ' Clearing MyAnswer means this handler leaves no answer object behind for the request.
        messageArgs.MyAnswer = Nothing
    End Sub

    ''' <summary>
    ''' Extracts the name and hands it, with the socket and callback ID, to the overload that takes
    ''' those three values.
    ''' </summary>
    Private Sub RequestExportByName(ByVal messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
        RequestExportByName(receivedValue, messageArgs.MySocket, messageArgs.CallBackID.ToString)
    End Sub

    ''' <summary>
    ''' The value arrives compressed, so it is decompressed before being deserialized into
    ''' clsExport. From there it follows the same path as RequestExport.
    ''' </summary>
    Private Sub RequestExportComp(ByVal messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
        receivedValue = DecompressString(receivedValue)

        Dim exportValue As clsExport = Deserialize(Of clsExport)(receivedValue)
        RequestExport(exportValue, messageArgs.MySocket, messageArgs.CallBackID.ToString)
    End Sub

    Private Sub RequestExport(ByVal messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString

        Dim exportValue As clsExport = Deserialize(Of clsExport)(receivedValue)
        RequestExport(exportValue, messageArgs.MySocket, messageArgs.CallBackID.ToString)
    End Sub

    ''' <summary>
    ''' The value is {names}{sep}{from}{sep}{to}, where {names} holds one or more data configuration
    ''' names joined by "%". For example, "A%B" yields two names and takes the multi-ID branch,
    ''' while "A" takes the single-ID branch. The date parts are read from indexes 1 and 2.
    ''' </summary>
    Private Sub ExportRequestComp(ByVal messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
        Dim valueComponents As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
        Dim dkComponents As String() = valueComponents(0).Split({"%"c}, StringSplitOptions.RemoveEmptyEntries)

        ' "-" is what gets returned when a single requested name is not found in DKs.
        Dim answer As String = "-"

        If dkComponents.Count = 1 Then
            Dim dk As clsDataKonfig = Nothing

            ' A single name is looked up by key in DKs. If the lookup fails, the query is skipped
            ' entirely and answer stays "-".
            If DKs.TryGetValue(dkComponents(0), dk) Then
                answer = _DB.History.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dk.ID, DateTime.Parse(valueComponents(1)), DateTime.Parse(valueComponents(2)))
            End If
        Else
            ' With several names, any name missing from DKs is skipped silently. If none match, an
            ' empty ID array is still passed to the history query.
            Dim dkIDs As New List(Of Long)

            For Each singleDKName As String In dkComponents
                Dim dk As clsDataKonfig = Nothing

                If DKs.TryGetValue(singleDKName, dk) Then
                    dkIDs.Add(dk.ID)
                End If
            Next

            answer = _DB.History.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dkIDs.ToArray, DateTime.Parse(valueComponents(1)), DateTime.Parse(valueComponents(2)))
        End If

        ' The answer is compressed even when it is only the "-" placeholder.
        messageArgs.MyAnswer.Add("value", modWebsocket.CompressString(answer))

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' Same parsing and lookup as ExportRequestComp; the only difference is that the answer is sent
    ''' uncompressed.
    ''' </summary>
    Private Sub ExportRequest(ByVal messageArgs As WebsocketMessageArgs)
        Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
        Dim valueComponents As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
        Dim dkComponents As String() = valueComponents(0).Split({"%"c}, StringSplitOptions.RemoveEmptyEntries)

        Dim answer As String = "-"

        If dkComponents.Count = 1 Then
            Dim dk As clsDataKonfig = Nothing

            If DKs.TryGetValue(dkComponents(0), dk) Then
                answer = _DB.History.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dk.ID, DateTime.Parse(valueComponents(1)), DateTime.Parse(valueComponents(2)))
            End If
        Else
            Dim dkIDs As New List(Of Long)

            For Each singleDKName As String In dkComponents
                Dim dk As clsDataKonfig = Nothing

                If DKs.TryGetValue(singleDKName, dk) Then
                    dkIDs.Add(dk.ID)
                End If
            Next

            answer = _DB.History.LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(dkIDs.ToArray, DateTime.Parse(valueComponents(1)), DateTime.Parse(valueComponents(2)))
        End If

        messageArgs.MyAnswer.Add("value", answer)

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' Shares RequestDiagramm(JObject) with the plain variant and compresses the serialized
    ''' collection.
    ''' </summary>
    Private Sub RequestDiagrammComp(ByVal messageArgs As WebsocketMessageArgs)
        Dim values As ObservableCollection(Of clsValueDate) = RequestDiagramm(messageArgs.MyData)

        messageArgs.MyAnswer.Add("value", modWebsocket.CompressString(Serialize(values)))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestDiagramm(ByVal messageArgs As WebsocketMessageArgs)
        Dim values As ObservableCollection(Of clsValueDate) = RequestDiagramm(messageArgs.MyData)

        messageArgs.MyAnswer.Add("value", Serialize(values))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' The value is {dk}{sep}{from}{sep}{to}. Fewer than three parts, a blank name, or a name
    ''' missing from DKs all give an empty collection rather than an error.
    ''' </summary>
    Private Function RequestDiagramm(ByVal data As JObject) As ObservableCollection(Of clsValueDate)
        Dim receivedValue As String = data.GetValue("value").ToString
        Dim valueComponents As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)

        Dim result As New ObservableCollection(Of clsValueDate)
        Dim dk As clsDataKonfig = Nothing

        If valueComponents.Length < 3 Then
            Return result
        End If

        Dim dkName As String = valueComponents(0)
        ' Both dates are parsed before the name checks below. An unparsable date therefore throws
        ' even when the name would have been rejected.
        Dim vonDatum As DateTime = DateTime.Parse(valueComponents(1))
        Dim bisDatum As DateTime = DateTime.Parse(valueComponents(2))

        If String.IsNullOrWhiteSpace(dkName) Then
            Return result
        End If

        If Not DKs.TryGetValue(dkName, dk) Then
            Return result
        End If

        Dim collectedData As List(Of clsValueDate) = _DB.History.LoadAllWerteByDataKonfigAndREALTime(dk.ID, vonDatum, bisDatum)

        Return New ObservableCollection(Of clsValueDate)(collectedData)
    End Function

    Private Sub RequestValueListComp(ByVal messageArgs As WebsocketMessageArgs)
        Dim values As ObservableCollection(Of clsWertMig) = RequestValueList(messageArgs.MyData)
        messageArgs.MyAnswer.Add("value", modWebsocket.CompressString(Serialize(values)))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    Private Sub RequestValueList(ByVal messageArgs As WebsocketMessageArgs)
        Dim values As ObservableCollection(Of clsWertMig) = RequestValueList(messageArgs.MyData)
        messageArgs.MyAnswer.Add("value", Serialize(values))
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub

    ''' <summary>
    ''' The value is {dk}{sep}{count}. A name missing from DKs gives an empty collection. Otherwise
    ''' the second part becomes the Int64 limit passed to LoadWerteByDataKonfigAndTop, so
    ''' "Pump1"{sep}"50" requests with a limit of 50.
    ''' </summary>
    Private Function RequestValueList(ByVal data As JObject) As ObservableCollection(Of clsWertMig)
        Dim receivedValue As String = data.GetValue("value").ToString
        Dim valueComponents As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
        Dim dk As clsDataKonfig = Nothing

        Dim result As New ObservableCollection(Of clsWertMig)

        If Not DKs.TryGetValue(valueComponents(0), dk) Then
            Return result
        End If

        Dim value As Long = Convert.ToInt64(valueComponents(1))
        result = _DB.History.LoadWerteByDataKonfigAndTop(dk.ID, value)

        Return result
    End Function

    ''' <summary>
    ''' Loading history can take long, so this handler returns at once and the BackgroundWorker
    ''' later sends the result as its own packet. The c_id token lets the client match that packet
    ''' to its request.
    ''' </summary>
    Private Sub RequestHistoryValues_Comp_Async(ByVal messageArgs As WebsocketMessageArgs)
        Try
            LogInfo("Bearbeite Request: RequestHistoryValues_Comp_Async", False, False)

            ' A direct request without a socket has no receiver for the later packet, so it ends
            ' here. Routed requests reply through the router client instead.
            If Not messageArgs.WasRouter AndAlso messageArgs.MySocket Is Nothing Then
                LogInfo("Beim Aufruf von ""RequestHistoryValues_Comp_Async"" wurde kein Antwort-Objekt uebergeben", False, False)
                Return
            End If

            Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString

            'Wichtig: Holen der History-Daten kann sehr lange dauern, daher werden die Daten als Packet zurückgesendet
            'sobald sie fertig sind (Wert c_id identifiziert dabei das Packet)

            'Value = {dk}|{from}|{to} (zb. "Neural_Info_Training|2024-01-01 00:00:00|2024-02-01 00:00:00")
            Dim ps As String() = receivedValue.Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
            Dim dkName As String = ""
            Dim fromDate As DateTime = Nothing
            Dim toDate As DateTime = DateTime.MaxValue

            ' A parse failure is logged and the request ends without starting a worker. The parts are parsed in
            ' order, so if the from date fails, the to date also keeps its default of
            ' DateTime.MaxValue.
            Try
                If ps.Length > 0 Then dkName = ps(0)
                If ps.Length > 1 Then fromDate = DateTime.Parse(ps(1))
                If ps.Length > 2 Then toDate = DateTime.Parse(ps(2))

            Catch ex As Exception
                LogError(ex, False, False)
                Return

            End Try

            ' The configuration is loaded from the database by name, not taken from DKs. If
            ' nothing is loaded, First throws, and the outer Catch logs the error without starting
            ' a worker.
            Dim dk As clsDataKonfig = _DB.DataKonfigs.LoadDataKonfig(SIMON.Extensions.GetDKLoadInput(enumDKLoadType.LoadBySName, dkName)).Values.First

            ' The reply packet is assembled now, while MyData is at hand, so the completion
            ' handler only has to add the compressed data under "d". c_id is copied as a string,
            ' clientID as the original token.
            Dim answerPacket As New JObject
            Dim c_id As JToken = messageArgs.MyData.GetValue("c_id")
            Dim m As JToken = messageArgs.MyData.GetValue("m")
            Dim clientID As JToken = messageArgs.MyData.GetValue("clientID")

            If c_id IsNot Nothing Then answerPacket.Add("c_id", c_id.ToString)
            If clientID IsNot Nothing Then answerPacket.Add("clientID", clientID)
            answerPacket.Add("m", m)
            answerPacket.Add("value", receivedValue)

            ' DoWork performs the query off the request path, and RunWorkerCompleted sends the
            ' result. The HistoryValueRequestArgs passed below travels through both handlers.
            Dim worker As New BackgroundWorker
            AddHandler worker.DoWork, AddressOf RequestHistoryValuesWorker_DoWork
            AddHandler worker.RunWorkerCompleted, AddressOf RequestHistoryValuesWorker_RunWorkerCompleted

            Dim args As HistoryValueRequestArgs
            ' The receiver stored here decides the send path later: the completion handler
            ' branches on WasRouter to use the router, and otherwise casts the receiver to
            ' WebSocketBase.
            If messageArgs.WasRouter Then
                args = New HistoryValueRequestArgs(dk, fromDate, toDate, answerPacket, _WebsocketCache.RouterInfo.Client)
            Else
                args = New HistoryValueRequestArgs(dk, fromDate, toDate, answerPacket, messageArgs.MySocket)
            End If

            worker.RunWorkerAsync(args)

            ' Suppresses the immediate answer; the data arrives later in the worker's packet.
            messageArgs.MyAnswer = Nothing

        Catch ex As Exception
            LogError(ex, False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It loads the values for the stored DK and date range, serializes
    ''' and compresses them into arguments.Values, and returns the same arguments object as
    ''' e.Result.
    ''' </summary>
    Private Sub RequestHistoryValuesWorker_DoWork(obj As Object, e As DoWorkEventArgs)
        Try
            If e Is Nothing OrElse e.Argument Is Nothing Then
                LogInfo("RequestHistoryValuesWorker wurden keine Argumente uebergeben", False, False)
                Throw New ArgumentException("RequestHistoryValuesWorker wurden keine Argumente uebergeben")
            End If

            Dim arguments As HistoryValueRequestArgs = TryCast(e.Argument, HistoryValueRequestArgs)

            Dim values As List(Of clsValueDate) = _DB.History.LoadAllWerteByDataKonfigAndREALTime(arguments.DK.ID, arguments.VonDatum, arguments.BisDatum)
            arguments.Values = modWebsocket.CompressString(Serialize(values))

            e.Result = arguments

        Catch ex As Exception
            LogError(ex, False, False)
            ' Rethrowing makes the exception reach RunWorkerCompleted as e.Error, where it is
            ' logged and the send is skipped.
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Error is checked first, then Cancelled, because reading RunWorkerCompletedEventArgs.Result
    ''' in either of those cases throws instead of returning a value. Any exception in this handler
    ''' is logged and not rethrown.
    ''' </summary>
    Private Sub RequestHistoryValuesWorker_RunWorkerCompleted(obj As Object, e As RunWorkerCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then
                LogError(New Exception("Es gab Probleme beim Abarbeiten von RequestHistoryValues:"), False, False)
                LogError(e.Error, False, False)
                Return
            End If

            If e.Cancelled Then
                Return
            End If

            If e Is Nothing OrElse e.Result Is Nothing Then
                LogInfo("RequestHistoryValuesWorker hat keine Antwort geliefert", False, False)
                Throw New Exception("RequestHistoryValuesWorker hat keine Antwort geliefert")
            End If

            Dim result As HistoryValueRequestArgs = TryCast(e.Result, HistoryValueRequestArgs)
            Dim values As String = result.Values

            Dim answerPacket As JObject = result.AnswerPacket
            ' The packet was built fresh for this request and has no "d" key yet, so Add succeeds.
            ' Adding an existing key to a JObject would throw.
            answerPacket.Add("d", values)

            ' Routed requests go through the router. Direct ones are encrypted and sent on the
            ' socket captured at request time.
            If result.WasRouter Then
                _WebsocketSender.SendMessageToRouter(answerPacket, False)
            Else
                Dim answerSocket As WebSocketBase = TryCast(result.AnswerReceiverObject, WebSocketBase)
                answerSocket.SendJObjectAfterEncryption(answerPacket)
            End If

        Catch ex As Exception
            LogError(ex, False, False)

        End Try
    End Sub

    ''' <summary>
    ''' The whole value is the configuration name. The reply carries the total count of history
    ''' values under "datenpunkte" and echoes the name under "value". An unknown name throws at
    ''' First and is only logged, so no answer entries are added.
    ''' </summary>
    Private Sub DataVis_RequestHistoryCount(ByVal messageArgs As WebsocketMessageArgs)
        Try
            Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString

            Dim dk As clsDataKonfig = _DB.DataKonfigs.LoadDataKonfig(SIMON.Extensions.GetDKLoadInput(enumDKLoadType.LoadBySName, receivedValue)).Values.First
            Dim value As Integer = _DB.DataVis.GetHistoryValueCount(dk)

            messageArgs.MyAnswer.Add("datenpunkte", value)
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", receivedValue)

        Catch ex As Exception
            LogError(ex, False, False)

        End Try
    End Sub

    ''' <summary>
    ''' The value is {dk}{sep}{from}{sep}{to}, and trailing parts may be omitted. With just "Pump1",
    ''' the count covers DateTime.MinValue up to DateTime.MaxValue, which is the whole history.
    ''' </summary>
    Private Sub DataVis_RequestHistoryCount_TimeFrame(ByVal messageArgs As WebsocketMessageArgs)
        Try
            Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
            Dim ps As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
            Dim dkName As String = ""
            ' Nothing assigned to a DateTime gives DateTime.MinValue, so a missing from date
            ' leaves the range open at the start.
            Dim fromDate As DateTime = Nothing
            Dim toDate As DateTime = DateTime.MaxValue

            Try
                If ps.Length > 0 Then dkName = ps(0)
                If ps.Length > 1 Then fromDate = DateTime.Parse(ps(1))
                If ps.Length > 2 Then toDate = DateTime.Parse(ps(2))

            Catch ex As Exception
                LogError(ex, False, False)
                Return

            End Try

            Dim dk As clsDataKonfig = _DB.DataKonfigs.LoadDataKonfig(SIMON.Extensions.GetDKLoadInput(enumDKLoadType.LoadBySName, dkName)).Values.First
            Dim value As Integer = _DB.DataVis.GetHistoryValueCount(dk, fromDate, toDate)

            messageArgs.MyAnswer.Add("datenpunkte", value)
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", receivedValue)

        Catch ex As Exception
            LogError(ex, False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the serialized history list, compressed, under "datenpunkte". An empty value skips
    ''' the query, and an empty string is compressed instead.
    ''' </summary>
    Private Sub DataVis_RequestHistoryValues_Compressed_List(ByVal messageArgs As WebsocketMessageArgs)
        Try
            Dim receivedValue As String = messageArgs.MyData.GetValue("value").ToString
            Dim ps As String() = receivedValue.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
            Dim fromDate As DateTime = Nothing
            Dim toDate As DateTime = DateTime.MaxValue

            Dim result As String = ""

            If ps.Length > 0 Then
                ' The configuration is loaded before the dates are parsed, so an unknown name
                ' throws here and is logged by the outer Catch before the dates are examined.
                Dim dk As clsDataKonfig = _DB.DataKonfigs.LoadDataKonfig(SIMON.Extensions.GetDKLoadInput(enumDKLoadType.LoadBySName, ps(0))).Values.First

                Try
                    If ps.Length > 1 Then fromDate = DateTime.Parse(ps(1))
                    If ps.Length > 2 Then toDate = DateTime.Parse(ps(2))

                Catch ex As Exception
                    LogError(ex, False, False)
                    ' A bad date ends the handler after logging, with no answer entries added.
                    Return

                End Try

                Dim values As List(Of clsValueDate) = _DB.History.LoadAllWerteByDataKonfigAndREALTime(dk.ID, fromDate, toDate)

                result = Serialize(values)
            End If

            messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(result))
            messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
            messageArgs.MyAnswer.Add("value", receivedValue)

        Catch ex As Exception
            LogError(ex, False, False)

        End Try
    End Sub

    ''' <summary>
    ''' Sends every data configuration currently in DKs as one compressed, serialized collection
    ''' under "datenpunkte". Unlike the other handlers, it sets no "value" entry.
    ''' </summary>
    Private Sub RequestAppIni(ByVal messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(Serialize(New ObservableCollection(Of clsDataKonfig)(DKs.Values))))
    End Sub

End Class
