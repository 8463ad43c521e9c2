Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports GarroDor.DB
Imports GarroDor.Instance
Imports Simon_MobileAppWebsocketVBHandler
Imports System.Collections.ObjectModel
Imports WebSockets.Common

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

    ''' <summary>
    ''' Looks up the handler by the lowercased method name in _DelegateDictionary and returns
    ''' Nothing when there is no entry. Otherwise it runs the handler and returns
    ''' messageArgs.MyAnswer as the handler left it. Handlers that set MyAnswer to Nothing
    ''' (ChangeDKFromWS, PostDK, PostDKBase64) therefore return Nothing here, just as an unknown
    ''' method does.
    ''' </summary>
    Private Function ExecuteHandlerMethod(websocketMethod As String, messageArgs As WebsocketMessageArgs) As JObject
        Dim benchmark As Boolean = Not _DebuggingRequestsToIgnore.Contains(websocketMethod)
        If benchmark Then
            benchmark = False
        End If

        Dim delegateRef As MessageHandlerMethodDelegate = Nothing

        ' Delegate holen
        If Not _DelegateDictionary.TryGetValue(websocketMethod.ToString.ToLower, delegateRef) Then
            ' Kein Handler gefunden
            Return Nothing
        End If

        ' Optionales Benchmarking
        If websocketMethod.ToString.ToLower.Contains("save") Then
            ' Any method whose lowercased name contains "save" anywhere, such as "Save_Regel" or
            ' "autosave", runs inside a SimpleBenchmark that logs a start line and the elapsed
            ' milliseconds. The Using block disposes the benchmark when the handler returns or
            ' throws.
            Using New SiMon_Classes.SimpleBenchmark(websocketMethod.ToString,
                                       Sub(input) LogInfo($"[WS-DEBUG]: {input} started", False, False),
                                       Sub(input, ms) LogInfo($"[WS-DEBUG]: {input} finished: {ms}ms", False, False), False)
                delegateRef.Invoke(messageArgs)
            End Using
        Else
            ' Delegate ausführen (schreibt die Antwort in messageArgs.MyAnswer)
            delegateRef.Invoke(messageArgs)
        End If

        ' Antwort zurückgeben
        Return messageArgs.MyAnswer
    End Function

    'Encapsuliert die handler code
    Private Sub SendRequestToRedundancyHost(socket As WebSocketBase, websocketMethod As String, data As JObject)
        'Nur wenn ich kein Client bin.
        If socket Is Nothing Then Exit Sub
        ' Forwarding happens only when a socket is given and its type is not SimonClient; a
        ' client's own requests are never passed on.
        If socket.SimonClientType = enumSimonTyp.SimonClient Then Exit Sub
        Try
            'Änderungen interner Eigenschaften werden immer an sämtliche Simon Hosts versendet.
            Dim method As String = websocketMethod.ToLower
            ' The test here is stricter than the "save" check in ExecuteHandlerMethod. "Save_DK"
            ' becomes "save_dk" and is forwarded, while "dosave_x" is not, because only a "save_"
            ' prefix or "reload" anywhere in the name counts.
            If method.StartsWith("save_") OrElse method.Contains("reload") Then _WebsocketSender.SendToRedundanzHosts(data)
        Catch ex As Exception
            ' Send errors are logged and swallowed, so a failing redundancy host never reaches the
            ' caller.
            LogError(New Exception("Error in SendToRedundancyHost", ex), False, False)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing answer or client token is skipped silently. JObject.Add throws if "clientID"
    ''' already exists, so each answer must get it at most once.
    ''' </summary>
    Private Sub AddClientIDToAnswer(answer As JObject, sourceClient As JToken)
        If answer Is Nothing Then Exit Sub
        If sourceClient Is Nothing Then Exit Sub
        answer.Add("clientID", sourceClient)
    End Sub

    ''' <summary>
    ''' The callback ID is stored as a string, so a numeric token 5 arrives as "5". As with
    ''' clientID, adding "c_id" twice to the same answer throws.
    ''' </summary>
    Private Sub AddCallbackIDToAnswer(answer As JObject, callbackID As JToken)
        If answer Is Nothing Then Exit Sub
        If callbackID Is Nothing Then Exit Sub
        answer.Add("c_id", callbackID.ToString)
    End Sub

    ''' <summary>
    ''' If(e, EventArgs.Empty) ensures subscribers never receive Nothing as the event args when the
    ''' caller omits them.
    ''' </summary>
    Protected Overridable Sub RequestRestartHost(Optional e As EventArgs = Nothing)
        RaiseEvent RestartHostRequested(Me, If(e, EventArgs.Empty))
    End Sub
    Protected Overridable Sub RequestReloadHost(Optional e As EventArgs = Nothing)
        RaiseEvent ReloadHostRequested(Me, If(e, EventArgs.Empty))
    End Sub
    ''' <summary>
    ''' The args are passed through unchanged, so unlike the two requests above, a Nothing argument
    ''' reaches subscribers as Nothing.
    ''' </summary>
    Protected Overridable Sub RequestSetEnvironmentVariable(e As clsEnvironmentVariableArgs)
        RaiseEvent SetEnvironmentVariableRequested(Me, e)
    End Sub
    ''' <summary>
    ''' The export event carries the export object, the socket to answer on and the callback ID
    ''' instead of a sender, so the subscriber can reply to the requesting connection.
    ''' </summary>
    Protected Overridable Sub RequestExport(e As clsExport, ByRef AnswerSocket As WebSocketBase, CallbackID As String)
        RaiseEvent ExportRequested(e, AnswerSocket, CallbackID)
    End Sub
    ''' <summary>
    ''' Works like RequestExport but identifies the export only by its name string.
    ''' </summary>
    Protected Overridable Sub RequestExportByName(e As String, ByRef AnswerSocket As WebSocketBase, CallbackID As String)
        RaiseEvent ExportByNameRequested(e, AnswerSocket, CallbackID)
    End Sub

    ''' <summary>
    ''' GetValue returns Nothing for a missing key, so a request without "username" or "passwort"
    ''' fails with an exception before authorization runs.
    ''' </summary>
    Private Sub UserLogin(messageArgs As WebsocketMessageArgs)
        Dim username As String = messageArgs.MyData.GetValue("username").ToString
        Dim passwort As String = messageArgs.MyData.GetValue("passwort").ToString
        Dim user As clsUser = Nothing
        Dim erg As Boolean = _UserAuthorization.Authorize(username, passwort, user)

        ' Authorize returning True with no user object is handled like a failed login: it answers
        ' "False", logs the failure and writes @UserLogonFailed.
        If erg = True Then
            If user IsNot Nothing Then
                ' The reply packs three fields into one pipe-separated string, for example user 7
                ' with schema Main and tag Admin gives "7|Main|Admin". Each outcome also writes
                ' the username with Date.Now under @UserLogonSuccess or @UserLogonFailed.
                Dim answer As String = CStr(user.ID) & "|" & user.startupSchema & "|" & user.UserXamlTag
                messageArgs.MyAnswer.Add("d", answer)
                LogInfo("Userlogin erfolgreich für: " & username, False, False)
                'Statusänderung loggen
                _DB.DataKonfigs.schreibeDataWert2DB("@UserLogonSuccess", clsDataKonfig.DataKonfigTyp._String, Date.Now, 0, 0, 0.0, username, False, False, Nothing, Date.MinValue)
            Else
                messageArgs.MyAnswer.Add("d", "False")
                LogInfo("Userlogin nicht erfolgreich für: " & username, False, False)
                'Statusänderung loggen
                _DB.DataKonfigs.schreibeDataWert2DB("@UserLogonFailed", clsDataKonfig.DataKonfigTyp._String, Date.Now, 0, 0, 0.0, username, False, False, Nothing, Date.MinValue)
            End If

        Else
            'Fehler bei der Benutzeranmeldung senden
            messageArgs.MyAnswer.Add("d", "False")
            LogInfo("Userlogin nicht erfolgreich für: " & username, False, False)
            'Statusänderung loggen
            _DB.DataKonfigs.schreibeDataWert2DB("@UserLogonFailed", clsDataKonfig.DataKonfigTyp._String, Date.Now, 0, 0, 0.0, username, False, False, Nothing, Date.MinValue)
        End If

        ' "m" echoes the method name in every outcome, so the client can match the reply whether
        ' or not the login succeeded.
        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub
    ''' <summary>
    ''' The value is split on "|simonsplit|", for example "anna|simonsplit|neu" gives
    ''' ["anna","neu"]. RemoveEmptyEntries drops an empty part, so an empty password leaves no
    ''' second element, and indexing it throws.
    ''' </summary>
    Private Sub PWChange(messageArgs As WebsocketMessageArgs)
        Dim userArray As String() = messageArgs.MyData.GetValue("value").ToString.Split(New String() {"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim user As ObservableCollection(Of clsUser) = _DB.Users.LoadUser(False)
        ' The name comparison is exact and case-sensitive. An unknown user changes nothing, and
        ' this handler adds no answer keys in any case.
        Dim gefundenerUser As clsUser = user.FirstOrDefault(Function(m) m.Benutzername = userArray(0))

        If IsNothing(gefundenerUser) = False Then
            gefundenerUser.SetPassword(userArray(1))
            _DB.Users.schreibeUserByUsername(gefundenerUser)
        End If
    End Sub
    ''' <summary>
    ''' This uses the same "|simonsplit|" format as PWChange, but only checks the credentials
    ''' against the database and writes nothing.
    ''' </summary>
    Private Sub PWChangeLogin(messageArgs As WebsocketMessageArgs)
        Dim userArray As String() = messageArgs.MyData.GetValue("value").ToString.Split(New String() {"|simonsplit|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim username As String = userArray(0)
        Dim passwort As String = userArray(1)
        Dim user As clsUser = _DB.Users.UserLoginWithUserReturningWithDB(username, passwort)

        If user IsNot Nothing Then
            ' The reply is numeric (1 or 0), unlike UserLogin, which answers the string "False" on
            ' failure.
            messageArgs.MyAnswer.Add("d", 1)
        Else
            messageArgs.MyAnswer.Add("d", 0)
        End If

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
    End Sub
    ''' <summary>
    ''' The value holds the old and new names joined by _ValueSeparator. Fewer than two non-empty
    ''' parts makes the indexing throw.
    ''' </summary>
    Private Sub ChangeDKName(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("value").ToString
        Dim valueArr As String() = value.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)

        Dim oldName As String = valueArr(0)
        Dim newName As String = valueArr(1)
        ' Single quotes are doubled so a name such as O'Brien becomes O''Brien inside the SQL
        ' literal. Only the TDATAKONFIG rows are renamed; this method itself does not touch DKs.
        _DB.Queries.DoExecuteNonQuery("UPDATE TDATAKONFIG SET SNAME='" & newName.Replace("'", "''") & "' where SNAME='" & oldName.Replace("'", "''") & "'", DBConnectionType.Config, Nothing)

    End Sub
    ''' <summary>
    ''' The keys "dksname", "properties" and "dk" are all required. A missing key, an unknown name,
    ''' an empty or null property list or an unreadable "dk" object ends the handler silently.
    ''' </summary>
    Private Sub ChangeDKFromWS(messageArgs As WebsocketMessageArgs)
        ' Clearing MyAnswer first means ExecuteHandlerMethod returns Nothing on every path,
        ' including success.
        messageArgs.MyAnswer = Nothing

        Dim dataKonfName As JToken = Nothing
        Dim properties As JToken = Nothing
        Dim dkvalue As JToken = Nothing
        Dim dkSource As clsDataKonfig = Nothing

        With messageArgs.MyData
            If .TryGetValue("dksname", dataKonfName) = False Then Exit Sub
            If .TryGetValue("properties", properties) = False Then Exit Sub
            If .TryGetValue("dk", dkvalue) = False Then Exit Sub
        End With

        'Datakonfig holen, die bearbeitet werden soll.
        If DKs.TryGetValue(dataKonfName.ToString, dkSource) = False Then Exit Sub

        'Properties holen, die übertragen werden sollen.
        Dim dkPropList As List(Of clsDataKonfig.enumDKProperties) = DeserializeJson(Of List(Of clsDataKonfig.enumDKProperties))(properties.ToString)


        If dkPropList Is Nothing Then Exit Sub
        If dkPropList.Count = 0 Then Exit Sub
        'Werte der Properties holen der DK
        Dim dkSourceFromWS As clsDataKonfig = DeserializeJson(Of clsDataKonfig)(dkvalue.ToString)
        If dkSourceFromWS Is Nothing Then Exit Sub
        Dim thisPropValues As New Dictionary(Of clsDataKonfig.enumDKProperties, Object)
        ' Only the listed properties are copied from the received object, each read through its
        ' reflected property info. Any other fields in "dk" are ignored. Listing the same property
        ' twice makes Dictionary.Add throw.
        For Each thisPropName As clsDataKonfig.enumDKProperties In dkPropList
            thisPropValues.Add(thisPropName, clsDataKonfig.GetAttDKPropTypeInfo(thisPropName).GetValue(dkSourceFromWS))
        Next

        'Propertys an DB senden
        _DB.DataKonfigs.DKSetProperty(dkSource, thisPropValues)

    End Sub
    ''' <summary>
    ''' "m" is added before filtering, so it is present even when the resulting list is empty.
    ''' </summary>
    Private Sub RequestDKsComp(messageArgs As WebsocketMessageArgs)

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        'Ladet die DKs
        Dim DKList As New List(Of clsDataKonfig)(DKs.Values)

        'Geht glaube ich nicht, alle Filterparameter sind Strings.
        Dim filterparam As JToken = Nothing
        ' If "v" is absent or is "*", all DKs are sent. Otherwise the value is split on
        ' _ValueSeparator, and a DK is kept when its SNAME contains any tag as a case-sensitive
        ' substring.
        If messageArgs.MyData.TryGetValue("v", filterparam) = True Then
            Select Case filterparam.ToString
                'Tag, in dem Alle DKs vorhanden sind.
                Case "*"
                'DKs immer nach Tags filtern.
                Case Else
                    Dim _FilterTagArr As String() = filterparam.ToString.Split(_ValueSeparator, StringSplitOptions.RemoveEmptyEntries)
                    If _FilterTagArr.Length > 0 Then 'Nur wenn folder ausgewählt wurde
                        ' For example, tags ["Hall","Pump"] keep "Hall1.Temp" and "Pump2" but drop
                        ' "hall3".
                        DKList = (From m In DKList
                                  Where _FilterTagArr.Any(Function(tag) m.SNAME.Contains(tag))).ToList()
                    Else
                        ' A filter made only of separators splits into nothing, so an empty
                        ' collection is sent instead of all DKs.
                        DKList.Clear()
                    End If
            End Select
        End If

        ' Wrapping the list in an ObservableCollection gives the same shape as the "datenpunkte"
        ' entry of the full config answer, serialized and compressed the same way.
        Dim json_string As String = Serialize(New ObservableCollection(Of clsDataKonfig)(DKList))
        messageArgs.MyAnswer.Add("datenpunkte", CompressString(json_string))
    End Sub
    Private Sub RealtimeDK(messageArgs As WebsocketMessageArgs)
        If DKs Is Nothing Then Exit Sub
        If DKs.Count = 0 Then Exit Sub
        ' The first "|" field is taken as the DK name, and at least two fields are required. An
        ' unknown name gets a temporary numeric DK, so its value must parse as a Double.
        Dim value As String = messageArgs.MyData.GetValue("d").ToString
        Dim valueArr As String() = value.Split(New String() {"|"}, StringSplitOptions.None)

        If valueArr.Count < 2 Then Exit Sub
        Dim DK As clsDataKonfig = Nothing

        If DKs.TryGetValue(valueArr(0), DK) = False Then
            'Platzhalter DK für den Empfang bereitstellen
            DK = AddTempDataKonfig(valueArr(0), valueArr(0), "0", 0, 0, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "")
        End If

        Dim DKToWrite As clsDataKonfig = Nothing
        Dim DKValue As String = Nothing
        Dim valueDate As DateTime
        Dim Tags As String() = Nothing

        ' The parser reads the whole string for the value, timestamp and tags. The type switch and
        ' the write below use DK, the entry found or created from the first field.
        If WebsocketDKParser.ParseRealTimeDK(value, DKs, DKToWrite, DKValue, valueDate, Tags) = True Then
            ' Bool values are parsed as Integer into the fifth argument and Integer values into
            ' the fourth. Numeric values use Double.Parse with the current culture, String and
            ' XAML pass the raw text, and DateTime parses into the last argument while valueDate
            ' stays the timestamp. A value that does not parse throws.
            Select Case DK.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' The eighth argument is True in both realtime handlers and False in both
                    ' PostDK handlers. This handler does not check ReadOnly.
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, Integer.Parse(DKValue), 0.0, "", True, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, Integer.Parse(DKValue), 0, 0.0, "", True, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, Double.Parse(DKValue), "", True, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._String
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, DKValue, True, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, DKValue, True, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, "", True, False, Nothing, DateTime.Parse(DKValue))
            End Select
        End If
    End Sub
    Private Sub RealtimeDKBase64(messageArgs As WebsocketMessageArgs)
        If DKs Is Nothing Then Exit Sub
        If DKs.Count = 0 Then Exit Sub
        Dim messageData = messageArgs.MyData

        Dim valueString As String = messageData.GetValue("d").ToString()
        ' "d" is Base64-decoded before the "dk" check, so a message without "d" throws instead of
        ' returning.
        valueString = SiMonWebSocketJObjectHelpers.FromBase64(valueString)

        'Datenkonfig
        If messageData.ContainsKey("dk") = False Then Exit Sub
        Dim dkName As String = messageData("dk").ToString

        Dim DK As clsDataKonfig = Nothing
        ' As in RealtimeDK, an unknown name gets a temporary numeric DK, so for example dk "X"
        ' with value "21.5" is stored as a Double.
        If DKs.TryGetValue(dkName, DK) = False Then
            DK = AddTempDataKonfig(dkName, dkName, "0", 0, 0, 0, 0, clsDataKonfig.DataKonfigTyp._Numeric, "")
        End If

        'Datetime
        Dim valueDate As DateTime = DateTime.Now
        ' The timestamp falls back to DateTime.Now when "dt" is absent or cannot be parsed.
        If messageData.ContainsKey("dt") Then
            If DateTime.TryParse(messageData("dt").ToString, valueDate) = False Then valueDate = DateTime.Now
        End If

        Select Case DK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, Integer.Parse(valueString), 0.0, "", True, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Integer
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, Integer.Parse(valueString), 0, 0.0, "", True, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, Double.Parse(valueString), "", True, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._String
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, valueString, True, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._XAML
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, valueString, True, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._DateTime 'Keine Veränderung der Zeit
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, valueDate, 0, 0, 0.0, "", True, False, Nothing, DateTime.Parse(valueString))
        End Select
    End Sub

    ''' <summary>
    ''' Unlike RealtimeDK, no temporary DK is created. If the parser cannot resolve the string to a
    ''' DK, nothing is written.
    ''' </summary>
    Private Sub PostDK(messageArgs As WebsocketMessageArgs)
        Dim value As String = messageArgs.MyData.GetValue("d").ToString
        Dim filteredDK As clsDataKonfig = Nothing
        Dim DKValue As String = Nothing
        Dim valueDate As DateTime
        Dim Tags As String() = Nothing
        ' No reply is sent for a post, so ExecuteHandlerMethod returns Nothing.
        messageArgs.MyAnswer = Nothing

        If WebsocketDKParser.ParseRealTimeDK(value, DKs, filteredDK, DKValue, valueDate, Tags) = False Then
            Exit Sub
        End If

        ' Posts to read-only DKs are dropped silently, with no error back to the client.
        If filteredDK.ReadOnly = True Then Exit Sub
        'Abspeichern
        Select Case filteredDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, Integer.Parse(DKValue), 0.0, "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Integer
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, Integer.Parse(DKValue), 0, 0.0, "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, Double.Parse(DKValue), "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._String
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, DKValue, False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._XAML
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, DKValue, False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._DateTime
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, "", False, False, Nothing, DateTime.Parse(DKValue))
        End Select
    End Sub

    ''' <summary>
    ''' This is the Base64 form of PostDK. The DK comes from "dk" and the time from "dt", falling
    ''' back to DateTime.Now.
    ''' </summary>
    Private Sub PostDKBase64(messageArgs As WebsocketMessageArgs)
        messageArgs.MyAnswer = Nothing

        Dim value As String
        Dim messageData As JObject = messageArgs.MyData

        value = messageData.GetValue("d").ToString()
        value = SiMonWebSocketJObjectHelpers.FromBase64(value)

        Dim filteredDK As clsDataKonfig = Nothing
        Dim valueDate As DateTime = DateTime.Now
        If messageData.ContainsKey("dk") = False Then Exit Sub
        Dim FilteredDKForSave As String = messageData("dk").ToString

        ' An unknown DK name ends the handler, whereas RealtimeDKBase64 would create a temporary
        ' DK.
        If DKs.TryGetValue(FilteredDKForSave, filteredDK) = False Then
            Exit Sub
        End If

        If messageData.ContainsKey("dt") Then
            If DateTime.TryParse(messageData("dt").ToString, valueDate) = False Then valueDate = DateTime.Now
        End If

        ' As in PostDK, read-only DKs are skipped silently and the value goes through the same
        ' type switch with False as the eighth argument.
        If filteredDK.ReadOnly = True Then Exit Sub
        'Abspeichern
        Select Case filteredDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, Integer.Parse(value), 0.0, "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Integer
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, Integer.Parse(value), 0, 0.0, "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, Double.Parse(value), "", False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._String
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, value, False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._XAML
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, value, False, False, Nothing, Date.MinValue)
            Case clsDataKonfig.DataKonfigTyp._DateTime
                _DB.DataKonfigs.SchreibeDataWert2DB_ByDataKonfig(filteredDK, filteredDK.valuetyp, valueDate, 0, 0, 0.0, "", False, False, Nothing, DateTime.Parse(value))
        End Select
    End Sub


End Class
