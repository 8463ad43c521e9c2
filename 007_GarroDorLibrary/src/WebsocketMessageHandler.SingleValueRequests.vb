' Handles websocket requests that create, update or delete single configuration records, and keeps
' a name-keyed cache of data-konfig objects. Each incoming container carries a Label and a JSON
' Data payload. ExecuteSingleWebsocketUpsert and ExecuteSingleWebsocketDelete look the Label up in
' strategy dictionaries and invoke the matching handler. That handler deserializes the payload
' into its config type and passes it to the matching _DB repository. DeleteSingleValue unpacks
' compressed delete messages before that dispatch, AddTempDataKonfig feeds new objects into the
' cache through DKCacheAdd, and WWWReceiveDK formats stored data-konfigs as separator-joined
' strings.
Imports System.Data.Common
Imports System.Reflection
Imports Newtonsoft.Json
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports SIMON

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler


#Region "private memberfields"
#End Region


#Region "constructor"

#End Region

#Region "DK methods"
    ''' <summary>
    ''' Adds a data-konfig to the DKs cache keyed by sName, or refreshes an entry already there. A
    ''' new name is simply inserted. An existing name is overwritten only when the cached object's
    ''' ID is -1337; every other existing entry is left exactly as it was, and the passed object is
    ''' dropped.
    ''' </summary>
    Protected Sub DKCacheAdd(DK As clsDataKonfig)
        Try
            ' A Nothing argument is ignored silently, so callers get no signal that nothing was
            ' cached.
            If DK Is Nothing Then Return
            Dim existingDK As clsDataKonfig = Nothing
            ' TryGetValue fills existingDK only on a hit, so the lookup and the insert of a new
            ' name happen in one branch; on a miss the method ends right after the add.
            If Not DKs.TryGetValue(DK.sName, existingDK) Then
                DKs.TryAdd(DK.sName, DK)
                Return
            End If
            ' Any cached entry whose ID differs from -1337 wins over the incoming object, so later
            ' calls with the same sName do not replace it.
            If Not existingDK.ID = -1337 Then Return
            ' Copies property values onto the cached instance instead of swapping the dictionary
            ' entry, so code already holding a reference to existingDK sees the new values through
            ' that same object.
            Dim props() As PropertyInfo = existingDK.GetType().GetProperties()
            For Each prop As PropertyInfo In props
                Try
                    ' Indexed properties (indexers) need arguments for GetValue and SetValue, so
                    ' they are skipped; only plain properties are copied.
                    Dim indexParams() As ParameterInfo = prop.GetIndexParameters()
                    If indexParams.Length > 0 Then
                        Continue For
                    End If
                    ' Read-only properties or failing getters and setters throw here; the inner
                    ' Catch swallows that so one bad property does not stop the rest from being
                    ' copied.
                    prop.SetValue(existingDK, prop.GetValue(DK))
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            ' Errors outside the per-property loop, such as failures in the lookup or the
            ' reflection call, are logged and the method returns without rethrowing.
            LogError(ex, False, False)
        End Try
    End Sub

    'Gibt Each DK als String zurück: sName, lastvalue, updatedatum
    Public Function WWWReceiveDK(Optional useDT As Boolean = True) As List(Of String)
        'Liste erstellen aller DKs mit updatedatum > aktuelle Zeit
        'Dann sind das die DKs, die zu senden sind
        Dim Ret As New List(Of String)
        ' The reference time is captured once before loading, so every entry is compared against
        ' the same instant rather than a moving clock.
        Dim aktZeit As DateTime = DateTime.Now
        Try
            ' Data-konfigs are reloaded from the DB on every call rather than taken from the DKs
            ' cache, so the result reflects stored values and not in-memory ones.
            Dim _dks As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig) = _DB.DataKonfigs.LoadDataKonfig(Nothing)
            ' With useDT True only entries whose last update lies after the call's start time are
            ' returned, meaning timestamps in the future relative to aktZeit; with False every
            ' loaded entry is returned.
            If useDT = True Then
                For Each DK In _dks.Values
                    If DK.lastvalueupdate() > aktZeit Then
                        ' Each row is sName, LastValue and the update time joined by the first
                        ' element of _ValueSeparator; with a separator S, a konfig named T1
                        ' holding 21.5 becomes "T1S21.5S" followed by the time's default ToString
                        ' text.
                        Ret.Add(DK.sName & _ValueSeparator(0) & DK.LastValue & _ValueSeparator(0) & DK.lastvalueupdate.ToString)
                    End If
                Next
            Else
                For Each DK In _dks.Values
                    ' Same row format as the filtered branch, applied to every loaded data-konfig
                    ' without a time check.
                    Ret.Add(DK.sName & _ValueSeparator(0) & DK.LastValue & _ValueSeparator(0) & DK.lastvalueupdate.ToString)
                Next
            End If
        Catch ex As Exception
            ' On failure the error is logged and whatever rows were already added are still
            ' returned, so the caller may receive a partial or empty list.
            LogError(ex, False, False)
        End Try
        ' The list is never Nothing; an empty list means no matching entries or an early failure.
        Return Ret
    End Function
#End Region

#Region "Create/Update and Delete Configs and clsDataKonfig"
    ''' <summary>
    ''' Entry point for compressed delete requests: the "singleDelete" field of the message data is
    ''' decompressed to JSON, turned into a WebsocketDataContainer and routed by its Label. There is
    ''' no Try block, so decompression or JSON errors reach the caller.
    ''' </summary>
    Private Sub DeleteSingleValue(messageArgs As WebsocketMessageArgs)
        ' GetValue on the message data is assumed to return a value for "singleDelete"; ToString
        ' is called on it directly.
        Dim dataContainerJson As String = modWebsocket.DecompressString(messageArgs.MyData.GetValue("singleDelete").ToString())
        Dim dataContainer As WebsocketDataContainer = Deserialize(Of WebsocketDataContainer)(dataContainerJson)
        ' Dispatch goes through the same label lookup as every other delete, so an unknown Label
        ' ends here without any action.
        ExecuteSingleWebsocketDelete(dataContainer)
    End Sub

    ''' <summary>
    ''' Replies only to the socket the request came from, not to other connected clients, with the
    ''' fixed arguments "0", "d" and "0".
    ''' </summary>
    Private Sub SendIncreaseImportCountMessage(messageArgs As WebsocketMessageArgs)
        _WebsocketSender.SendMessageToSingleClient(messageArgs.MySocket, "increaseimportcount", "0", "d", "0")
    End Sub

    ''' <summary>
    ''' Looks up the upsert handler registered for dataContainer.Label and runs it. Labels without a
    ''' registered strategy are ignored with no log and no reply.
    ''' </summary>
    Public Sub ExecuteSingleWebsocketUpsert(dataContainer As WebsocketDataContainer)
        Dim myStrategy As SingleWebsocketUpsertstrategy = Nothing
        If Not _SingleWebsocketUpsertDelegates.TryGetValue(dataContainer.Label, myStrategy) Then Return
        myStrategy.Invoke(dataContainer)
    End Sub

#Region "Upsert single elements to the DB"
    ''' <summary>
    ''' Each Upsert handler follows one pattern: deserialize dataContainer.Data into the concrete
    ''' config type with Json.NET and pass it to that type's DB writer. None catch exceptions, so
    ''' malformed JSON or DB errors propagate to whoever invoked the strategy.
    ''' </summary>
    Private Sub UpsertApiClass(dataContainer As WebsocketDataContainer)
        Dim configApiClass As clsConfigApiClass = JsonConvert.DeserializeObject(Of clsConfigApiClass)(dataContainer.Data)
        _DB.API.schreibeConfigApiClass(configApiClass)
    End Sub

    Private Sub UpsertApiMethod(dataContainer As WebsocketDataContainer)
        Dim configApiMethod As clsConfigApiMethod = JsonConvert.DeserializeObject(Of clsConfigApiMethod)(dataContainer.Data)
        _DB.API.schreibeConfigApiMethod(configApiMethod)
    End Sub

    Private Sub UpsertBACnetProp(dataContainer As WebsocketDataContainer)
        Dim configBACnetProp As clsBACnetProperty = JsonConvert.DeserializeObject(Of clsBACnetProperty)(dataContainer.Data)
        _DB.BACNet.writeConfigBACnetProptoDB(configBACnetProp)
    End Sub

    Private Sub UpsertBACnetServerProp(dataContainer As WebsocketDataContainer)
        Dim configBACnetServerProp As clsBACnetServerProperty = JsonConvert.DeserializeObject(Of clsBACnetServerProperty)(dataContainer.Data)
        _DB.BACNet.writeConfigBACnetServerProptoDB(configBACnetServerProp)
    End Sub

    Private Sub UpsertBACnetTransport(dataContainer As WebsocketDataContainer)
        Dim configBACnetTransport As clsBACnetTransport = JsonConvert.DeserializeObject(Of clsBACnetTransport)(dataContainer.Data)
        _DB.BACNet.writeConfigBACnetTransporttoDB(configBACnetTransport)
    End Sub

    Private Sub UpsertBeckhoff(dataContainer As WebsocketDataContainer)
        Dim configBeckhoffNet As clsConfigBeckhoffNet = JsonConvert.DeserializeObject(Of clsConfigBeckhoffNet)(dataContainer.Data)
        _DB.Beckhoff.WriteConfigBeckhoffToDB(configBeckhoffNet)
    End Sub

    Private Sub UpsertCmiCgiData(dataContainer As WebsocketDataContainer)
        Dim configCmiCgiData As clsConfigCMICGIDATA = JsonConvert.DeserializeObject(Of clsConfigCMICGIDATA)(dataContainer.Data)
        _DB.CMI.schreibeConfigCMICGIDATA(configCmiCgiData)
    End Sub

    Private Sub UpsertCmiCgiNet(dataContainer As WebsocketDataContainer)
        Dim configCmiCgiNet As clsConfigCMICGINET = JsonConvert.DeserializeObject(Of clsConfigCMICGINET)(dataContainer.Data)
        _DB.CMI.schreibeConfigCMICGINET(configCmiCgiNet)
    End Sub

    Private Sub UpsertModbusMaster(dataContainer As WebsocketDataContainer)
        Dim configModBusMaster As clsConfigNModBusMaster = JsonConvert.DeserializeObject(Of clsConfigNModBusMaster)(dataContainer.Data)
        _DB.ModBus.schreibeConfigNModBusMaster(configModBusMaster)
    End Sub

    Private Sub UpsertModbusSlave(dataContainer As WebsocketDataContainer)
        Dim configNModbusSlave As clsConfigNModbusSlave = JsonConvert.DeserializeObject(Of clsConfigNModbusSlave)(dataContainer.Data)
        _DB.ModBus.schreibeConfigNModBusSlave(configNModbusSlave)
    End Sub

    Private Sub UpsertKnxNet(dataContainer As WebsocketDataContainer)
        Dim configKnxNet As clsConfigKNXNet = JsonConvert.DeserializeObject(Of clsConfigKNXNet)(dataContainer.Data)
        _DB.KNX.writeConfigKNXNETtoDB(configKnxNet)
    End Sub

    Private Sub UpsertKnxR(dataContainer As WebsocketDataContainer)
        Dim configKnx As clsConfigKNXData = JsonConvert.DeserializeObject(Of clsConfigKNXData)(dataContainer.Data)
        _DB.KNX.writeConfigKNXReadtoDB(configKnx)
    End Sub

    Private Sub UpsertKnxW(dataContainer As WebsocketDataContainer)
        Dim configKnx As clsConfigKNXData = JsonConvert.DeserializeObject(Of clsConfigKNXData)(dataContainer.Data)
        _DB.KNX.writeConfigKNXWritetoDB(configKnx)
    End Sub

    Private Sub UpsertOpc(dataContainer As WebsocketDataContainer)
        Dim configOpcClient As clsConfigOPCClient = JsonConvert.DeserializeObject(Of clsConfigOPCClient)(dataContainer.Data)
        _DB.OPC.writeConfigOPCClient(configOpcClient)
    End Sub

    Private Sub UpsertSmnp(dataContainer As WebsocketDataContainer)
        Dim configSnmpManager As clsConfigSNMPManager = JsonConvert.DeserializeObject(Of clsConfigSNMPManager)(dataContainer.Data)
        _DB.SNMP.writeConfigSNMP(configSnmpManager)
    End Sub

    ''' <summary>
    ''' Replace semantics: the stored UDP CMI read entry is deleted first and then written again
    ''' from the payload. Reversing the two calls would remove the record just written.
    ''' </summary>
    Private Sub UpsertUdpCmiRead(dataContainer As WebsocketDataContainer)
        Dim udpCmi As clsConfigUDPCMI = JsonConvert.DeserializeObject(Of clsConfigUDPCMI)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigUDPCMIReadFromDB(udpCmi)
        _DB.CMI.schreibeUDPCMIREAD(udpCmi)
    End Sub

    ''' <summary>
    ''' Same delete-then-write sequence as the read variant, applied to the UDP CMI write table.
    ''' </summary>
    Private Sub UpsertUdpCmiWrite(dataContainer As WebsocketDataContainer)
        Dim udpCmi As clsConfigUDPCMI = JsonConvert.DeserializeObject(Of clsConfigUDPCMI)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigUDPCMIWriteFromDB(udpCmi)
        _DB.CMI.schreibeUDPCMIWRITE(udpCmi)
    End Sub

    ''' <summary>
    ''' Data-konfigs are written through the generic WriteDataKonfigs API instead of a dedicated
    ''' writer: a one-item list plus a write input describing what to match, which fields to write
    ''' and which operations to run.
    ''' </summary>
    Private Sub UpsertDataKonfig(dataContainer As WebsocketDataContainer)
        Dim DK As clsDataKonfig = JsonConvert.DeserializeObject(Of clsDataKonfig)(dataContainer.Data)
        Dim lstDKs As New List(Of clsDataKonfig) From {DK}
        Dim upsertInput As New clsDKWriteInput
        Dim identInfo As New clsDBIdentifierInformation
        ' The row is matched on the "sname" column, so the payload's sName must identify an
        ' existing or new data-konfig; other identifying fields in the payload are not used for
        ' matching.
        identInfo.Identifiers.Add(("sname", DK.sName))
        'Data soll upserted werden
        upsertInput.DataInformationUpsert = DBDKWriteDataInformation.onlyLastValueAndDate
        'auf identinformation schreiben für upsert
        upsertInput.IdentifierInformationUpsert = identInfo
        'Dann wird upsert ausgeführt
        upsertInput.OrderOfOperations.Add(DBOperationsWriting.upsert)
        ' With only the upsert operation queued and the onlyLastValueAndDate mode, this call
        ' writes the last value and its date for the matched name, not the full configuration of
        ' the payload.
        _DB.DataKonfigs.WriteDataKonfigs(upsertInput, lstDKs)
    End Sub

    ''' <summary>
    ''' Removes the export's stored data-konfig links by sName before writing the export again, so
    ''' the links end up as exactly those in the payload rather than a merge with older ones.
    ''' </summary>
    Private Sub UpsertExport(dataContainer As WebsocketDataContainer)
        Dim export As clsExport = JsonConvert.DeserializeObject(Of clsExport)(dataContainer.Data)
        _DB.Exports.LoescheExportDataKonfigs(export.sName)
        _DB.Exports.schreibeExport(export)
    End Sub

    ''' <summary>
    ''' Filters are written by ID, unlike most other handlers here, which key on sName.
    ''' </summary>
    Private Sub UpsertFilter(dataContainer As WebsocketDataContainer)
        Dim filter As clsFilterIN = JsonConvert.DeserializeObject(Of clsFilterIN)(dataContainer.Data)
        _DB.FilterIN.schreibeFilterINByID(filter)
    End Sub

    Private Sub UpsertFormel(dataContainer As WebsocketDataContainer)
        Dim formel As clsFormel = JsonConvert.DeserializeObject(Of clsFormel)(dataContainer.Data)
        _DB.Formeln.schreibeFormelBySName(formel)
    End Sub

    Private Sub UpsertLastgang(dataContainer As WebsocketDataContainer)
        Dim lastgang As clsLastgang = JsonConvert.DeserializeObject(Of clsLastgang)(dataContainer.Data)
        _DB.Lastgang.schreibeLastgang(lastgang)
    End Sub

    Private Sub UpsertMacro(dataContainer As WebsocketDataContainer)
        Dim macro As clsMacro = JsonConvert.DeserializeObject(Of clsMacro)(dataContainer.Data)
        _DB.Macros.schreibeMacro(macro)
    End Sub

    Private Sub UpsertMacroVorlage(dataContainer As WebsocketDataContainer)
        Dim macroVorlage As clsMacroVorlage = JsonConvert.DeserializeObject(Of clsMacroVorlage)(dataContainer.Data)
        _DB.Macros.schreibeMacroVorlage(macroVorlage)
    End Sub

    Private Sub UpsertMailing(dataContainer As WebsocketDataContainer)
        Dim mail As clsMail = JsonConvert.DeserializeObject(Of clsMail)(dataContainer.Data)
        ' A password arriving in plain text is encrypted with the configured CryptPW before
        ' storage; a payload already flagged as encrypted is stored unchanged, so the flag must
        ' match the actual state of the password.
        If Not mail.PwIsCrypted Then mail.Passwort = BasicSiMonCrypt.EncryptWithParameters(mail.Passwort, _InitInfo.CryptPW, Nothing)
        _DB.Mailings.schreibeMail(mail)
    End Sub

    Private Sub UpsertMeldung(dataContainer As WebsocketDataContainer)
        Dim meldung As clsMeldung = JsonConvert.DeserializeObject(Of clsMeldung)(dataContainer.Data)
        _DB.Meldungen.schreibeMeldung(meldung)
    End Sub

    Private Sub UpsertNeuralNetwork(dataContainer As WebsocketDataContainer)
        Dim neuralNet As clsConfigNeuralNet = JsonConvert.DeserializeObject(Of clsConfigNeuralNet)(dataContainer.Data)
        _DB.NeuralNet.schreibeNeuralNetwork(neuralNet)
    End Sub

    ''' <summary>
    ''' A rule's detail and result rows are deleted by sName before the rule is written, so the
    ''' stored details and results are replaced by those in the payload.
    ''' </summary>
    Private Sub UpsertRegel(dataContainer As WebsocketDataContainer)
        Dim regel As clsRegel = JsonConvert.DeserializeObject(Of clsRegel)(dataContainer.Data)
        _DB.Regeln.LoescheRegelDetail(regel.sName)
        _DB.Regeln.LoescheRegelErg(regel.sName)
        _DB.Regeln.schreibeRegelBySName(regel)
    End Sub

    Private Sub UpsertS7(dataContainer As WebsocketDataContainer)
        Dim s7 As clsConfigS7Base = JsonConvert.DeserializeObject(Of clsConfigS7Base)(dataContainer.Data)
        _DB.S7.schreibeS7BySName(s7)
    End Sub

    Private Sub UpsertSchema(dataContainer As WebsocketDataContainer)
        Dim s As clsSchemaXAML = JsonConvert.DeserializeObject(Of clsSchemaXAML)(dataContainer.Data)
        ' The schema is written with Nothing as the second argument; only the deserialized
        ' clsSchemaXAML object is supplied.
        _DB.XAMLSchemas.schreibeSchemaXAML(s, Nothing)
    End Sub

    Private Sub UpsertUser(dataContainer As WebsocketDataContainer)
        Dim user As clsUser = JsonConvert.DeserializeObject(Of clsUser)(dataContainer.Data)
        ' A non-empty password is passed through SetPassword before saving. A null or empty
        ' password skips this step and the user object is saved as deserialized.
        If Not String.IsNullOrEmpty(user.Passwort) Then user.SetPassword(user.Passwort)
        _DB.Users.schreibeUserByUsername(user)
    End Sub

    Private Sub UpsertWebsocketConnector(dataContainer As WebsocketDataContainer)
        Dim connector As clsHostWebsocketConnector = JsonConvert.DeserializeObject(Of clsHostWebsocketConnector)(dataContainer.Data)
        _DB.WebsocketConnectors.schreibeWebsocketConnector(connector)
    End Sub

#End Region


#Region "Delete single elements from the DB"
    ''' <summary>
    ''' Counterpart of ExecuteSingleWebsocketUpsert for deletions: looks up the strategy by Label,
    ''' silently ignores unknown labels and runs the handler otherwise.
    ''' </summary>
    Public Sub ExecuteSingleWebsocketDelete(dataContainer As WebsocketDataContainer)
        Dim myStrategy As SingleWebsocketDeletestrategy = Nothing
        If Not _SingleWebsocketDeleteDelegates.TryGetValue(dataContainer.Label, myStrategy) Then Return
        myStrategy.Invoke(dataContainer)
    End Sub

    ''' <summary>
    ''' Delete handlers deserialize the same payload type as their upsert counterparts. Some hand
    ''' the whole object to the repository, while others read a single key from it: sName for most,
    ''' ID for filters and users.
    ''' </summary>
    Private Sub DeleteApiClass(dataContainer As WebsocketDataContainer)
        Dim configApiClass As clsConfigApiClass = JsonConvert.DeserializeObject(Of clsConfigApiClass)(dataContainer.Data)
        _DB.API.DeleteSingleApiClassFromDB(configApiClass)
    End Sub

    Private Sub DeleteApiMethod(dataContainer As WebsocketDataContainer)
        Dim configApiMethod As clsConfigApiMethod = JsonConvert.DeserializeObject(Of clsConfigApiMethod)(dataContainer.Data)
        _DB.API.DeleteSingleApiMethodFromDB(configApiMethod)
    End Sub

    Private Sub DeleteBacnetProp(dataContainer As WebsocketDataContainer)
        Dim configBACnetProp As clsBACnetProperty = JsonConvert.DeserializeObject(Of clsBACnetProperty)(dataContainer.Data)
        _DB.BACNet.DeleteSingleBACnetPropFromDB(configBACnetProp)
    End Sub

    Private Sub DeleteBACnetServerProp(dataContainer As WebsocketDataContainer)
        Dim configBACnetServerProp As clsBACnetServerProperty = JsonConvert.DeserializeObject(Of clsBACnetServerProperty)(dataContainer.Data)
        _DB.BACNet.DeleteSingleBACnetServerPropFromDB(configBACnetServerProp)
    End Sub

    Private Sub DeleteBACnetTransport(dataContainer As WebsocketDataContainer)
        Dim configBACnetTransport As clsBACnetTransport = JsonConvert.DeserializeObject(Of clsBACnetTransport)(dataContainer.Data)
        _DB.BACNet.DeleteSingleBACnetTransportFromDB(configBACnetTransport)
    End Sub

    Private Sub DeleteBeckhoff(dataContainer As WebsocketDataContainer)
        Dim configBeckhoffNet As clsConfigBeckhoffNet = JsonConvert.DeserializeObject(Of clsConfigBeckhoffNet)(dataContainer.Data)
        _DB.Beckhoff.DeleteSingleConfigBeckhoffFromDB(configBeckhoffNet)
    End Sub

    Private Sub DeleteCmiCgiData(dataContainer As WebsocketDataContainer)
        Dim configCmiCgiData As clsConfigCMICGIDATA = JsonConvert.DeserializeObject(Of clsConfigCMICGIDATA)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigCMICGIDataFromDB(configCmiCgiData)
    End Sub

    Private Sub DeleteCmiCgiNet(dataContainer As WebsocketDataContainer)
        Dim configCmiCgiNet As clsConfigCMICGINET = JsonConvert.DeserializeObject(Of clsConfigCMICGINET)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigCMICGINETfromDB(configCmiCgiNet)
    End Sub

    Private Sub DeleteModbusMaster(dataContainer As WebsocketDataContainer)
        Dim configNModBusMaster As clsConfigNModBusMaster = JsonConvert.DeserializeObject(Of clsConfigNModBusMaster)(dataContainer.Data)
        _DB.ModBus.DeleteSingleConfigModBusMasterFromDB(configNModBusMaster)
    End Sub

    Private Sub DeleteModbusSlave(dataContainer As WebsocketDataContainer)
        Dim configNModbusSlave As clsConfigNModbusSlave = JsonConvert.DeserializeObject(Of clsConfigNModbusSlave)(dataContainer.Data)
        _DB.ModBus.DeleteSingleConfigModbusSlaveFromDB(configNModbusSlave)
    End Sub

    Private Sub DeleteKnxNet(dataContainer As WebsocketDataContainer)
        Dim configKnxNet As clsConfigKNXNet = JsonConvert.DeserializeObject(Of clsConfigKNXNet)(dataContainer.Data)
        _DB.KNX.DeleteSingleConfigKNXNetFromDB(configKnxNet)
    End Sub

    Private Sub DeleteKnxR(dataContainer As WebsocketDataContainer)
        Dim configkNXData As clsConfigKNXData = JsonConvert.DeserializeObject(Of clsConfigKNXData)(dataContainer.Data)
        _DB.KNX.DeleteSingleConfigKNXReadFromDB(configkNXData)
    End Sub

    Private Sub DeleteKnxW(dataContainer As WebsocketDataContainer)
        Dim configkNXData As clsConfigKNXData = JsonConvert.DeserializeObject(Of clsConfigKNXData)(dataContainer.Data)
        _DB.KNX.DeleteSingleConfigKNXWriteFromDB(configkNXData)
    End Sub

    Private Sub DeleteOpc(dataContainer As WebsocketDataContainer)
        Dim configOpcClient As clsConfigOPCClient = JsonConvert.DeserializeObject(Of clsConfigOPCClient)(dataContainer.Data)
        _DB.OPC.DeleteSingleConfigOPCCLient(configOpcClient)
    End Sub

    Private Sub DeleteSmnp(dataContainer As WebsocketDataContainer)
        Dim configSnmpManager As clsConfigSNMPManager = JsonConvert.DeserializeObject(Of clsConfigSNMPManager)(dataContainer.Data)
        _DB.SNMP.DeleteSingleConfigSNMP(configSnmpManager)
    End Sub

    ''' <summary>
    ''' Removes only the UDP CMI read entry; the write entry is handled by DeleteUdpCmiWrite.
    ''' </summary>
    Private Sub DeleteIUdpCmiRead(dataContainer As WebsocketDataContainer)
        Dim udpCmi As clsConfigUDPCMI = JsonConvert.DeserializeObject(Of clsConfigUDPCMI)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigUDPCMIReadFromDB(udpCmi)
    End Sub

    Private Sub DeleteUdpCmiWrite(dataContainer As WebsocketDataContainer)
        Dim udpCmi As clsConfigUDPCMI = JsonConvert.DeserializeObject(Of clsConfigUDPCMI)(dataContainer.Data)
        _DB.CMI.DeleteSingleConfigUDPCMIWriteFromDB(udpCmi)
    End Sub


    ''' <summary>
    ''' Uses the same WriteDataKonfigs API as UpsertDataKonfig but queues only a delete. No
    ''' data-information mode is set, so only the "sname" identifier decides which row goes.
    ''' </summary>
    Private Sub DeleteDataKonfig(dataContainer As WebsocketDataContainer)
        Dim DK As clsDataKonfig = JsonConvert.DeserializeObject(Of clsDataKonfig)(dataContainer.Data)
        Dim lstDKs As New List(Of clsDataKonfig) From {DK}
        Dim upsertInput As New clsDKWriteInput
        Dim identInfo As New clsDBIdentifierInformation
        identInfo.Identifiers.Add(("sname", DK.sName))
        'Kein Data - nur identifiereno
        'Und alles soll gelöscht sein
        upsertInput.IdentifierInformationDelete = identInfo
        'Dann wird delete ausgeführt
        upsertInput.OrderOfOperations.Add(DBOperationsWriting.delete)
        ' The one-item list is still passed even though only the delete identifier is used for
        ' this operation.
        _DB.DataKonfigs.WriteDataKonfigs(upsertInput, lstDKs)
    End Sub

    Private Sub DeleteExport(dataContainer As WebsocketDataContainer)
        Dim export As clsExport = JsonConvert.DeserializeObject(Of clsExport)(dataContainer.Data)
        _DB.Exports.LoescheExport(export.sName)
    End Sub

    Private Sub DeleteFilter(dataContainer As WebsocketDataContainer)
        Dim filter As clsFilterIN = JsonConvert.DeserializeObject(Of clsFilterIN)(dataContainer.Data)
        ' Filters are deleted by ID, so the payload must carry the stored ID; a payload with only
        ' a name does not identify the row.
        _DB.FilterIN.LoescheFilterIN(filter.ID)
    End Sub

    Private Sub DeleteFormel(dataContainer As WebsocketDataContainer)
        Dim formel As clsFormel = JsonConvert.DeserializeObject(Of clsFormel)(dataContainer.Data)
        _DB.Formeln.LoescheFormel(formel.sName)
    End Sub

    Private Sub DeleteLastgang(dataContainer As WebsocketDataContainer)
        Dim lastgang As clsLastgang = JsonConvert.DeserializeObject(Of clsLastgang)(dataContainer.Data)
        ' Deletes directly with parameterized SQL on the Config connection; the name travels as
        ' the @sname parameter, never concatenated into the statement.
        _DB.Queries.DoExecuteNonQuery("DELETE FROM TLASTGANG WHERE SNAME=@sname", DBConnectionType.Config, New List(Of DbParameter) From {_DB.Queries.GetDBParameter("@sname", lastgang.SName)})
    End Sub

    Private Sub DeleteMacro(dataContainer As WebsocketDataContainer)
        Dim macro As clsMacro = JsonConvert.DeserializeObject(Of clsMacro)(dataContainer.Data)
        _DB.Macros.LoescheMacro(macro.sName)
    End Sub

    Private Sub DeleteMacroVorlage(dataContainer As WebsocketDataContainer)
        Dim macroVorlage As clsMacroVorlage = JsonConvert.DeserializeObject(Of clsMacroVorlage)(dataContainer.Data)
        _DB.Macros.LoescheMacroVorlage(macroVorlage.sName)
    End Sub

    Private Sub DeleteMailing(dataContainer As WebsocketDataContainer)
        Dim mail As clsMail = JsonConvert.DeserializeObject(Of clsMail)(dataContainer.Data)
        _DB.Mailings.LoescheMail(mail.sName)
    End Sub

    Private Sub DeleteMeldung(dataContainer As WebsocketDataContainer)
        Dim meldung As clsMeldung = JsonConvert.DeserializeObject(Of clsMeldung)(dataContainer.Data)
        _DB.Meldungen.LoescheMeldung(meldung.sName)
    End Sub

    Private Sub DeleteNeuralNetwork(dataContainer As WebsocketDataContainer)
        Dim neuralNet As clsConfigNeuralNet = JsonConvert.DeserializeObject(Of clsConfigNeuralNet)(dataContainer.Data)
        ' Same direct parameterized delete as for Lastgang, applied to the neural-network base
        ' table and keyed on the payload's sname.
        _DB.Queries.DoExecuteNonQuery("DELETE FROM TNEURALNETWORKBASE WHERE SNAME=@sname", DBConnectionType.Config, New List(Of DbParameter) From {_DB.Queries.GetDBParameter("@sname", neuralNet.sname)})
    End Sub

    Private Sub DeleteRegel(dataContainer As WebsocketDataContainer)
        Dim regel As clsRegel = JsonConvert.DeserializeObject(Of clsRegel)(dataContainer.Data)
        _DB.Regeln.LoescheRegel(regel.sName)
    End Sub

    Private Sub DeleteS7(dataContainer As WebsocketDataContainer)
        Dim s7 As clsConfigS7Base = JsonConvert.DeserializeObject(Of clsConfigS7Base)(dataContainer.Data)
        ' Removes the S7 base row first, then the rows in each child table that refer to it
        ' through REFSNAME, so no orphaned read or write configs remain for that name.
        _DB.Queries.DoExecuteNonQuery("DELETE FROM TS7BASE WHERE SNAME=@sname", DBConnectionType.Config, New List(Of DbParameter) From {_DB.Queries.GetDBParameter("@sname", s7.sName)})
        For Each childTable In {"TS7READBASE", "TS7READCONFIGS", "TS7WRITECONFIGS"}
            ' Only the fixed table names from the array are concatenated into the SQL; the S7 name
            ' is always bound as the @sname parameter.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM " & childTable & " WHERE REFSNAME=@sname", DBConnectionType.Config, New List(Of DbParameter) From {_DB.Queries.GetDBParameter("@sname", s7.sName)})
        Next
    End Sub

    Private Sub DeleteSchema(dataContainer As WebsocketDataContainer)
        Dim s As clsSchema = JsonConvert.DeserializeObject(Of clsSchema)(dataContainer.Data)
        ' Deserializes the payload as clsSchema and deletes by its sName alone, so any other
        ' payload fields are ignored.
        _DB.XAMLSchemas.DeleteSchemaBySName(s.sName)
    End Sub

    Private Sub DeleteUser(dataContainer As WebsocketDataContainer)
        Dim user As clsUser = JsonConvert.DeserializeObject(Of clsUser)(dataContainer.Data)
        ' Users are deleted by ID, unlike the upsert, which writes by username.
        _DB.Users.DeleteUserByID(user.ID)
    End Sub

    Private Sub DeleteWebsocketConnector(dataContainer As WebsocketDataContainer)
        Dim connector As clsHostWebsocketConnector = JsonConvert.DeserializeObject(Of clsHostWebsocketConnector)(dataContainer.Data)
        _DB.WebsocketConnectors.DeleteWebsocketConnector(connector)
    End Sub
#End Region

#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Builds an in-memory data-konfig with ID -1, no refresh and no history, stores the initial
    ''' value in the field that matches valtyp and registers it through DKCacheAdd. It returns the
    ''' built object even when the cache keeps an earlier entry with the same name, and Nothing if
    ''' any step throws.
    ''' </summary>
    Public Function AddTempDataKonfig(Bez As String, sName As String, Value As String, maxValue As Long, minValue As Long, valueChangeRange As Long, valueChangeTimeRange As Long, Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._nix, Optional einheit As String = "") As clsDataKonfig
        Dim Ret As New clsDataKonfig
        Try
            Ret.bez = Bez
            Ret.ID = -1
            Ret.sName = sName
            Ret.ToRefresh = 0
            Ret.history = 0
            ' FilterOUT 1 marks the value for messaging to all, as the inline note says.
            Ret.FilterOUT = 1              'Message an alle
            Ret.maxValue = maxValue
            Ret.minValue = minValue
            Ret.valueChangeRange = valueChangeRange
            Ret.valueChangeTimeRange = valueChangeTimeRange
            Ret.Einheit = einheit
            ' Picks which lastvalue field receives Value. Types with no Case here leave both the
            ' value fields and valuetyp at their defaults.
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' An empty value becomes "0" so Convert.ToInt32 does not throw; a non-numeric
                    ' value such as "on" still throws FormatException, which is caught below and
                    ' makes the function return Nothing.
                    If Value = "" Then Value = "0"
                    Ret.lastvaluebool = Convert.ToInt32(Value)
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    If Value = "" Then Value = "0"
                    Ret.lastvalueint = Convert.ToInt32(Value)
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                ' The untyped default stores the text as a String konfig, with empty input
                ' replaced by "0"; for example, sName "T1" with Value "" ends up with
                ' lastvaluetext "0" and valuetyp _String.
                Case clsDataKonfig.DataKonfigTyp._nix
                    If Value = "" Then Value = "0"
                    Ret.lastvaluetext = Value
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    If Value = "" Then Value = "0"
                    Ret.lastvaluenumeric = Convert.ToDouble(Value)
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                ' Explicit String type keeps an empty value as an empty string, unlike the untyped
                ' default, which turns it into "0".
                Case clsDataKonfig.DataKonfigTyp._String
                    Ret.lastvaluetext = Value
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._String
                    Ret.lastvaluetext = Value
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    Ret.lastvaluedatetime = Value
                    Ret.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
            End Select
            'DK adden
            DKCacheAdd(Ret)
        Catch ex As Exception
            LogError(ex, False, False)
            ' Any failure, whether in conversion or in caching, is logged and turned into a
            ' Nothing return, so callers must check the result before use.
            Ret = Nothing
        End Try
        Return Ret
    End Function

#End Region


End Class
