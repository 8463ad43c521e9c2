Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports SiMon_Classes
Imports SIMON
Imports Simon_MobileAppWebsocketVBHandler

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

    ''' <summary>
    ''' Deserializing happens before any table is cleared, so a payload that fails to decompress or
    ''' parse throws while the stored S7 configs are still in place. All four S7 tables are then
    ''' cleared together, and the loop writes the new set.
    ''' </summary>
    Private Sub SaveS7(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsConfigS7Base) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigS7Base))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TS7BASE")
        _DB.Queries.DeleteAllFromTable("TS7READBASE")
        _DB.Queries.DeleteAllFromTable("TS7READCONFIGS")
        _DB.Queries.DeleteAllFromTable("TS7WRITECONFIGS")
        'Neue speichern!
        For Each myS7 As clsConfigS7Base In compS7
            _DB.S7.schreibeS7BySName(myS7)
        Next
        ' This is reached only when every write before it has returned. An exception earlier skips
        ' the import-count message.
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' This is the compressed variant, so the "value" payload is passed through DecompressString
    ''' before it is deserialized. SaveUser reads the same payload uncompressed and otherwise does
    ''' the same steps, so a change here usually belongs in both.
    ''' </summary>
    Private Sub SaveUserComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compUser As ObservableCollection(Of clsUser) = modSerialization.Deserialize(Of ObservableCollection(Of clsUser))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Für das Löschen merken wir uns die Usernamen der Benutzer, die wir speichern.
        Dim sListU As String = ""
        'Neue speichern!
        For Each myUser As clsUser In compUser
            'Alle IDs auf 0 setzen!
            myUser.ID = 0
            ' Only a non-empty Passwort goes through SetPassword. An empty or Nothing Passwort
            ' reaches schreibeUserByUsername unchanged.
            If Not String.IsNullOrEmpty(myUser.Passwort) Then
                'Wenn das Passwort verändert wurde, wird es geändert.
                myUser.SetPassword(myUser.Passwort)
            End If
            _DB.Users.schreibeUserByUsername(myUser)

            'Dem String hinzufügen!
            If String.IsNullOrEmpty(sListU) Then
                ' A Nothing Benutzername is added as ''. Single quotes inside a name are doubled
                ' so that each name stays one quoted SQL string in the IN list.
                sListU &= "'" & If(myUser.Benutzername, "").Replace("'", "''") & "'"
            Else
                sListU &= ",'" & If(myUser.Benutzername, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListU) Then
            ' This runs only after every user in the set has been written, so the NOT IN list
            ' holds exactly the incoming usernames and nothing written here is removed. For
            ' example, the names a'b and ops give the list 'a''b','ops'.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TUSER WHERE benutzername NOT IN (" & sListU & ")")
        Else
            ' An empty incoming set leaves sListU empty, and then every row of TUSER is deleted.
            _DB.Queries.DeleteAllFromTable("TUSER")
        End If
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveUser(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compUser As ObservableCollection(Of clsUser) = modSerialization.Deserialize(Of ObservableCollection(Of clsUser))(messageArgs.MyData.GetValue("value").ToString)
        'Für das Löschen merken wir uns die Usernamen der Benutzer, die wir speichern.
        Dim sListU As String = ""
        'Neue speichern!
        For Each myUser As clsUser In compUser
            'Alle IDs auf 0 setzen!
            myUser.ID = 0
            If Not String.IsNullOrEmpty(myUser.Passwort) Then
                'Wenn das Passwort verändert wurde, wird es geändert.
                myUser.SetPassword(myUser.Passwort)
            End If
            _DB.Users.schreibeUserByUsername(myUser)
            If String.IsNullOrEmpty(sListU) Then
                sListU &= "'" & If(myUser.Benutzername, "").Replace("'", "''") & "'"
            Else
                sListU &= ",'" & If(myUser.Benutzername, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListU) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TUSER WHERE benutzername NOT IN (" & sListU & ")")
        Else
            _DB.Queries.DeleteAllFromTable("TUSER")
        End If
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' TBILDER is cleared completely before the loop, and every image is written with ID 0. An
    ''' empty set leaves the table empty.
    ''' </summary>
    Private Sub SaveBilderComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compBild As ObservableCollection(Of clsBilder) = modSerialization.Deserialize(Of ObservableCollection(Of clsBilder))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TBILDER")
        'Neue speichern!
        For Each myBild In compBild
            'Alle IDs auf 0 setzen!
            myBild.ID = 0
            _DB.Bilder.schreibeBild(myBild)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' This does the same as SaveBilderComp, but the payload is deserialized without
    ''' DecompressString.
    ''' </summary>
    Private Sub SaveBilder(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compBild As ObservableCollection(Of clsBilder) = modSerialization.Deserialize(Of ObservableCollection(Of clsBilder))(messageArgs.MyData.GetValue("value").ToString)
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TBILDER")
        'Neue speichern!
        For Each myBild In compBild
            'Alle IDs auf 0 setzen!
            myBild.ID = 0
            'Dann neue speichern
            _DB.Bilder.schreibeBild(myBild)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveBasicUDPComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compBild As ObservableCollection(Of clsBasicUDP) = modSerialization.Deserialize(Of ObservableCollection(Of clsBasicUDP))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Für das Löschen merken wir uns die Namen
        Dim sListID As String = ""
        'Neue speichern!
        For Each myitem In compBild
            'Alle IDs auf 0 setzen!
            myitem.ID = 0
            _DB.BasicUDP.schreibeBasicUDP(myitem)
            'Dem String hinzufügen!
            If String.IsNullOrEmpty(sListID) Then
                ' Single quotes inside sName are doubled so that each name stays one quoted SQL
                ' string.
                sListID &= "'" & If(myitem.sName, "").Replace("'", "''") & "'"
            Else
                sListID &= ",'" & If(myitem.sName, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListID) Then
            ' Rows are matched by SNAME, and the list is built after all writes. A Nothing sName
            ' is added as '', and an empty set clears all of TUDPReceive.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TUDPReceive WHERE SNAME NOT IN (" & sListID & ")")
        Else
            _DB.Queries.DeleteAllFromTable("TUDPReceive")
        End If
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveBasicUDP(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compBild As ObservableCollection(Of clsBasicUDP) = modSerialization.Deserialize(Of ObservableCollection(Of clsBasicUDP))(messageArgs.MyData.GetValue("value").ToString)
        'Für das Löschen merken wir uns die Namen
        Dim sListID As String = ""
        'Neue speichern!
        For Each myitem In compBild
            'Alle IDs auf 0 setzen!
            myitem.ID = 0
            _DB.BasicUDP.schreibeBasicUDP(myitem)
            'Dem String hinzufügen!
            If String.IsNullOrEmpty(sListID) Then
                sListID &= "'" & If(myitem.sName, "").Replace("'", "''") & "'"
            Else
                sListID &= ",'" & If(myitem.sName, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListID) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TUDPReceive WHERE SNAME NOT IN (" & sListID & ")")
        Else
            _DB.Queries.DeleteAllFromTable("TUDPReceive")
        End If
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveHTMLComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsWWWSchema) = modSerialization.Deserialize(Of ObservableCollection(Of clsWWWSchema))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Für das Löschen merken wir uns die Namen
        Dim sListID As String = ""
        'Neue speichern!
        For Each myS7 As clsWWWSchema In compS7
            'Alle IDs auf 0 setzen!
            myS7.ID = 0
            _DB.WWWSchemas.schreibeWWWSchema(myS7)
            'Dem String hinzufügen!
            If String.IsNullOrEmpty(sListID) Then
                sListID &= "'" & If(myS7.sName, "").Replace("'", "''") & "'"
            Else
                sListID &= ",'" & If(myS7.sName, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListID) Then
            ' This keeps only the schemas whose SNAME came in this set. An empty set clears
            ' TWWWSCHEMA.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TWWWSCHEMA WHERE SNAME NOT IN (" & sListID & ")")
        Else
            _DB.Queries.DeleteAllFromTable("TWWWSCHEMA")
        End If
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveHTML(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsWWWSchema) = modSerialization.Deserialize(Of ObservableCollection(Of clsWWWSchema))(messageArgs.MyData.GetValue("value").ToString)
        'Für das Löschen merken wir uns die Namen
        Dim sListID As String = ""
        'Neue speichern!
        For Each myS7 As clsWWWSchema In compS7
            'Alle IDs auf 0 setzen!
            myS7.ID = 0
            _DB.WWWSchemas.schreibeWWWSchema(myS7)
            'Dem String hinzufügen!
            If String.IsNullOrEmpty(sListID) Then
                sListID &= "'" & If(myS7.sName, "").Replace("'", "''") & "'"
            Else
                sListID &= ",'" & If(myS7.sName, "").Replace("'", "''") & "'"
            End If
        Next
        'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
        If Not String.IsNullOrEmpty(sListID) Then
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TWWWSCHEMA WHERE SNAME NOT IN (" & sListID & ")")
        Else
            _DB.Queries.DeleteAllFromTable("TWWWSCHEMA")
        End If
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Each KNX handler clears only its own table. The net, read and write sets are replaced
    ''' independently of one another.
    ''' </summary>
    Private Sub SaveKNXNet(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim knx As ObservableCollection(Of clsConfigKNXNet) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigKNXNet))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Zuerst einmal alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXNET")
        'Neue speichern!
        For Each config As clsConfigKNXNet In knx
            _DB.KNX.writeConfigKNXNETtoDB(config)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' Only TCONFIGKNXR is cleared here; TCONFIGKNXNET and TCONFIGKNXW are left unchanged.
    ''' </summary>
    Private Sub SaveKNXRead(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim knx As ObservableCollection(Of clsConfigKNXData) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigKNXData))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Zuerst einmal alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXR")
        'Neue speichern!
        For Each config As clsConfigKNXData In knx
            _DB.KNX.writeConfigKNXReadtoDB(config)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' Only TCONFIGKNXW is cleared here, even though the payload has the same type as the read set.
    ''' </summary>
    Private Sub SaveKNXNetWrite(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim knx As ObservableCollection(Of clsConfigKNXData) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigKNXData))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Zuerst einmal alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGKNXW")
        'Neue speichern!
        For Each config As clsConfigKNXData In knx
            _DB.KNX.writeConfigKNXWritetoDB(config)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveXAMLsComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compXAML As ObservableCollection(Of clsSchemaXAML) = modSerialization.Deserialize(Of ObservableCollection(Of clsSchemaXAML))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        ' This hands the decompressed items to the shared overload. The only difference from
        ' SaveXAMLs is the DecompressString step.
        SaveXAMLs(compXAML)
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveXAMLs(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compXAML As ObservableCollection(Of clsSchemaXAML) = modSerialization.Deserialize(Of ObservableCollection(Of clsSchemaXAML))(messageArgs.MyData.GetValue("value").ToString)
        SaveXAMLs(compXAML)
        'Alarm senden zur Infos, dass upgedaten wurden!
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    ''' <summary>
    ''' If deleteRemaining is set, all TSCHEMA entries whose SNAME is not in the incoming values will be deleted at the end of this method. !!
    ''' </summary>
    Private Sub SaveXAMLs(items As IList(Of clsSchemaXAML), Optional deleteRemaining As Boolean = True, Optional push As Boolean = True)
        ' The overload is called with deleteRemaining and push both left at True. Every received
        ' set therefore prunes TSCHEMA and is broadcast to all clients.
        Dim sListName As New Text.StringBuilder

        ' One connection is shared by all writes in the loop and is released once, after the last
        ' write.
        Dim ioTdbcon As IDbConnection = _DB.Connections.GetNewConnection(DBConnectionType.Config)
        For Each myXAML As clsSchemaXAML In items
            _DB.XAMLSchemas.schreibeSchemaXAML(myXAML, DirectCast(ioTdbcon, DbConnection))
            QueryExtensions.AppendSNameForQuery(sListName, myXAML.sName)
        Next
        _DB.Connections.ReleaseDBObject(ioTdbcon)

        If deleteRemaining Then
            Dim sqlCommandText As String = sListName.ToString
            'Und jetzt alle anderen Löschen, sofern noch was übrig ist. Ansonsten alle Löschen.
            If Not String.IsNullOrEmpty(sqlCommandText) Then
                ' The name list comes from AppendSNameForQuery over all items. With no items the
                ' builder stays empty, and the Else branch clears all of TSCHEMA.
                _DB.Queries.DoExecuteNonQuery("DELETE FROM TSCHEMA WHERE SNAME NOT IN (" & sqlCommandText & ")")
            Else
                _DB.Queries.DeleteAllFromTable("TSCHEMA")
            End If
        End If
        ' This broadcasts the incoming items, serialized and compressed, under "pushxamlscomp" to
        ' all clients. It sends the set as received, not as read back from the database.
        If push Then
            Dim compressedData As String = modWebsocket.SerialiseAndCompress(items.ToList)
            _WebsocketSender.SendMessageToAllClients("pushxamlscomp", compressedData, "value", "")
        End If
    End Sub

    Private Sub DeleteXAMLs(itemIdentifiers As List(Of String))
        Dim sListName As String = QueryExtensions.AppendSNamesForQuery(itemIdentifiers)
        ' A blank name list returns here, so no DELETE with an empty IN list is sent and no rows
        ' are removed.
        If String.IsNullOrWhiteSpace(sListName) Then Return
        ' This removes only the named schemas. TSCHEMA entries not in itemIdentifiers stay as they
        ' are.
        _DB.Queries.DoExecuteNonQuery($"DELETE FROM TSCHEMA WHERE SNAME IN ({sListName})")
    End Sub

    ''' <summary>
    ''' All three connector tables are cleared before the loop. After it they hold only what
    ''' schreibeWebsocketConnector writes for this set, and no rows from the previous set remain.
    ''' </summary>
    Private Sub SaveWebsocketConnectorsComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compXAML As ObservableCollection(Of clsHostWebsocketConnector) = modSerialization.Deserialize(Of ObservableCollection(Of clsHostWebsocketConnector))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TWEBSOCKETCONNECTOR")
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TWEBSOCKETCONNECTORREAD")
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TWEBSOCKETCONNECTORWRITE")
        'Neue speichern!
        For Each myXAML As clsHostWebsocketConnector In compXAML
            _DB.WebsocketConnectors.schreibeWebsocketConnector(myXAML)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' API methods and API classes are replaced by separate handlers, and each clears only its own
    ''' table.
    ''' </summary>
    Private Sub SaveAPIMethodsComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compAPI As ObservableCollection(Of clsConfigApiMethod) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigApiMethod))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGAPIMETHOD")
        'Neue speichern!
        For Each myAPI As clsConfigApiMethod In compAPI
            _DB.API.schreibeConfigApiMethod(myAPI)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveAPIClassesComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compAPI As ObservableCollection(Of clsConfigApiClass) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigApiClass))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGAPICLASS")
        'Neue speichern!
        For Each myAPI As clsConfigApiClass In compAPI
            _DB.API.schreibeConfigApiClass(myAPI)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Each BACnet handler replaces only its own table: properties, transports and server
    ''' properties arrive as separate sets.
    ''' </summary>
    Private Sub SaveBACnetPropertyComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsBACnetProperty) = modSerialization.Deserialize(Of ObservableCollection(Of clsBACnetProperty))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETPROP")
        'Neue speichern!
        For Each myBACnet As clsBACnetProperty In compS7
            _DB.BACNet.writeConfigBACnetProptoDB(myBACnet)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveBACnetTransportComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsBACnetTransport) = modSerialization.Deserialize(Of ObservableCollection(Of clsBACnetTransport))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETTRANSPORT")
        'Neue speichern!
        For Each myBACnet As clsBACnetTransport In compS7
            _DB.BACNet.writeConfigBACnetTransporttoDB(myBACnet)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveBACnetServerPropertyComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim compS7 As ObservableCollection(Of clsBACnetServerProperty) = modSerialization.Deserialize(Of ObservableCollection(Of clsBACnetServerProperty))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle verwendeten Configs löschen!
        _DB.Queries.DeleteAllFromTable("TCONFIGBACNETSERVERPROP")
        'Neue speichern!
        For Each myBACnet As clsBACnetServerProperty In compS7
            _DB.BACNet.writeConfigBACnetServerProptoDB(myBACnet)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' The instance, read-block and write-block tables are cleared together, so they end up holding
    ''' only what WriteConfigBeckhoffToDB writes for this set.
    ''' </summary>
    Private Sub SaveBeckhoff(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim BeckhoffConfig As ObservableCollection(Of clsConfigBeckhoffNet) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigBeckhoffNet))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFINSTANCES")
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFRBLOCKS")
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGBECKHOFFWBLOCKS")
        'Neue speichern!
        For Each myConfig As clsConfigBeckhoffNet In BeckhoffConfig
            _DB.Beckhoff.WriteConfigBeckhoffToDB(myConfig)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' The Comp and plain CMI handlers differ only in DecompressString, and both replace the whole
    ''' table.
    ''' </summary>
    Private Sub SaveCMICGINetComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim Config As ObservableCollection(Of clsConfigCMICGINET) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigCMICGINET))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGINET")
        'Neue speichern!
        For Each myConfig As clsConfigCMICGINET In Config
            ' ID is reset to 0 for every entry after the table has been cleared, so no ID sent by
            ' the client is passed on to the write.
            myConfig.ID = 0
            _DB.CMI.schreibeConfigCMICGINET(myConfig)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveCMICGINet(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim Config As ObservableCollection(Of clsConfigCMICGINET) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigCMICGINET))(messageArgs.MyData.GetValue("value").ToString)
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGINET")
        'Neue speichern!
        For Each myConfig As clsConfigCMICGINET In Config
            myConfig.ID = 0
            _DB.CMI.schreibeConfigCMICGINET(myConfig)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveCMICGIDataComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim Config As ObservableCollection(Of clsConfigCMICGIDATA) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigCMICGIDATA))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGIDATA")
        'Neue speichern!
        For Each myConfig As clsConfigCMICGIDATA In Config
            myConfig.ID = 0
            _DB.CMI.schreibeConfigCMICGIDATA(myConfig)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
    Private Sub SaveCMICGIData(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim Config As ObservableCollection(Of clsConfigCMICGIDATA) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigCMICGIDATA))(messageArgs.MyData.GetValue("value").ToString)
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGCMICGIDATA")
        'Neue speichern!
        For Each myConfig As clsConfigCMICGIDATA In Config
            myConfig.ID = 0
            _DB.CMI.schreibeConfigCMICGIDATA(myConfig)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    Private Sub SaveCMIUDPWriteComp(messageArgs As WebsocketMessageArgs)
        'Das haben wir bekommen:
        Dim Config As ObservableCollection(Of clsConfigUDPCMI) = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigUDPCMI))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        'Alle löschen
        _DB.Queries.DeleteAllFromTable("TCONFIGUDPCMIWRITE")
        ' Only TCONFIGUDPCMIWRITE is cleared, and every entry is written with CMIReadWrite.Write.
        ' This handler does not clear or write any read-direction table.
        For Each myConfig As clsConfigUDPCMI In Config
            _DB.CMI.schreibeUDPCMI(myConfig, clsConfigUDPCMI.CMIReadWrite.Write)
        Next
        SendIncreaseImportCountMessage(messageArgs)
    End Sub
End Class
