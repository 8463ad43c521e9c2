Imports System.Collections.ObjectModel
Imports Newtonsoft.Json.Linq
Imports SIMON
Imports SiMon_Classes
Imports WebSockets.Server

Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler


#Region "Requests"

    ''' <summary>
    ''' Sends only the API class and method sections. They use the same keys and the same per-key
    ''' compression as RequestInitConfigComp_V1, so a client can read them with the same code. "m"
    ''' stays uncompressed.
    ''' </summary>
    Private Sub RequestAPIInitComp(messageArgs As WebsocketMessageArgs)
        Dim configApiClasses = _DB.API.readConfigApiClassFromDB
        Dim configApiMethods = _DB.API.readConfigApiMethodFromDB

        messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
        messageArgs.MyAnswer.Add("configapiclasses", modWebsocket.CompressString(modSerialization.Serialize(configApiClasses)))
        messageArgs.MyAnswer.Add("configapimethods", modWebsocket.CompressString(modSerialization.Serialize(configApiMethods)))
    End Sub

#End Region


#Region "Received"

    ''' <summary>
    ''' Compressed entry point for mailings. The "value" property is decompressed, then
    ''' deserialized, then handed to the collection overload of SaveMail. The import count message
    ''' is sent even when that overload returns early because there is no init info.
    ''' </summary>
    Private Sub SaveMailComp(messageArgs As WebsocketMessageArgs)
        Dim mailings = ExtractGenericObservableCollection(Of clsMail)(messageArgs, True)
        SaveMail(mailings)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveMailComp. It differs only in the isCompressed flag passed to
    ''' ExtractGenericObservableCollection. VB picks this overload or the collection one by argument
    ''' type.
    ''' </summary>
    Private Sub SaveMail(messageArgs As WebsocketMessageArgs)
        Dim mailings = ExtractGenericObservableCollection(Of clsMail)(messageArgs, False)
        SaveMail(mailings)
        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Replaces the mailing table with the given items. Each item is written with ID 0, and then
    ''' every row whose SNAME is not among the items is deleted. Without init info it returns before
    ''' writing or deleting anything, so the table stays unchanged.
    ''' </summary>
    Private Sub SaveMail(mailItems As ObservableCollection(Of clsMail))
        ' Read once into a local, so the null check and the CryptPW use below see the same object.
        Dim _InitInfoX = _InitInfo
        If _InitInfoX Is Nothing Then Return

        ' build sNames
        Dim quotedNames = New Text.StringBuilder()

        For Each MyItem In mailItems
            'Einschreiben
            MyItem.ID = 0
            ' Only plain-text passwords are encrypted with the host's CryptPW. Items already
            ' flagged PwIsCrypted keep their stored value, so a password is not encrypted twice.
            If Not MyItem.PwIsCrypted Then MyItem.Passwort = BasicSiMonCrypt.EncryptWithParameters(MyItem.Passwort, _InitInfoX.CryptPW, Nothing)
            _DB.Mailings.schreibeMailForImport(MyItem)

            ' Builds a SQL IN list. Names "A" and "O'Neil" give 'A','O''Neil', because each single
            ' quote is doubled so the name stays inside its literal.
            If quotedNames.Length <> 0 Then quotedNames.Append(","c)
            quotedNames.Append("'"c).Append(Replace(MyItem.sName, "'", "''")).Append("'"c)
        Next

        'Löschen
        Dim names As String = quotedNames.ToString
        ' Runs after all writes, so the rows just written match the list and survive. Only names
        ' absent from the import are removed.
        If Not String.IsNullOrEmpty(names) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TMAILING WHERE SNAME NOT IN ({names})", DBConnectionType.Config, Nothing)
        Else
            ' An empty import yields no names, and NOT IN () would not be valid SQL. So the whole
            ' table is cleared instead.
            _DB.Queries.DeleteAllFromTable("TMAILING", DBConnectionType.Config)
        End If
    End Sub

    ''' <summary>
    ''' Reads the string under valuePropertyName, which defaults to "value". It is decompressed and
    ''' deserialized when isCompressed is set, and only deserialized otherwise. The property must be
    ''' present, because its value is converted with ToString.
    ''' </summary>
    Private Function ExtractGenericObservableCollection(Of T)(messageArgs As WebsocketMessageArgs, isCompressed As Boolean, Optional valuePropertyName As String = "value") As ObservableCollection(Of T)
        Dim rawValue As String = messageArgs.MyData.GetValue(valuePropertyName).ToString

        ' Exactly one of the two branches below assigns col, since they test opposite conditions.
        Dim col As ObservableCollection(Of T)
        If isCompressed Then col = modWebsocket.DecompressAndDeserialize(Of ObservableCollection(Of T))(rawValue)
        If Not isCompressed Then col = modSerialization.Deserialize(Of ObservableCollection(Of T))(rawValue)

        Return col
    End Function

    ''' <summary>
    ''' Imports data configs from a compressed "value". Each kept item is upserted by sName.
    ''' Afterwards every TDATAKONFIG row whose SNAME was not written is deleted.
    ''' </summary>
    Private Sub SaveDatakonfigsComp(messageArgs As WebsocketMessageArgs)
        Dim datakonfigs = modSerialization.Deserialize(Of ObservableCollection(Of clsDataKonfig))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim quotedNames As String = ""

        For Each ITEM In datakonfigs
            ' Items with a negative ID or a name starting with "@" are skipped, and their names
            ' stay out of the keep list. An existing row named "@x" is therefore deleted below. Or
            ' does not short-circuit, so sName(0) is evaluated for every item, and every name must
            ' have at least one character.
            If ITEM.ID < 0 Or ITEM.sName(0) = "@" Then Continue For
            ' The write type upsertFullBySName matches rows by name, not by the ID sent by the
            ' client.
            _DB.DataKonfigs.WriteDataKonfigs(SIMON.Extensions.GetDKWriteInput(enumDKWriteType.upsertFullBySName), ITEM.ToList)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(ITEM.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(ITEM.sName, "'", "''") & "'"
            End If
        Next

        ' If every item was skipped or the list was empty, no names were collected, and the whole
        ' TDATAKONFIG table is cleared.
        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TDATAKONFIG WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TDATAKONFIG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveDatakonfigsComp, with the same skip rules and the same delete of
    ''' unlisted names.
    ''' </summary>
    Private Sub SaveDatakonfigs(messageArgs As WebsocketMessageArgs)
        Dim datakonfigs = modSerialization.Deserialize(Of ObservableCollection(Of clsDataKonfig))(messageArgs.MyData.GetValue("value").ToString)
        Dim quotedNames As String = ""

        For Each ITEM In datakonfigs
            If ITEM.ID < 0 Or ITEM.sName(0) = "@" Then Continue For
            _DB.DataKonfigs.WriteDataKonfigs(SIMON.Extensions.GetDKWriteInput(enumDKWriteType.upsertFullBySName), ITEM.ToList)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(ITEM.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(ITEM.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TDATAKONFIG WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TDATAKONFIG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Imports systems from a compressed "value". Without init info it returns before
    ''' deserializing, and no import count message is sent. Rows not in the import are left in
    ''' place, because nothing here deletes.
    ''' </summary>
    Private Sub SaveXNSystemComp(messageArgs As WebsocketMessageArgs)
        Dim _InitInfoX = _InitInfo
        If _InitInfoX Is Nothing Then Return

        Dim xnSysteme = modSerialization.Deserialize(Of ObservableCollection(Of clsXNSystem))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        ' Encrypts the listed system values with the init info before they are stored. This
        ' mirrors the ToDecryptedClientList step applied before "ini" is sent to clients.
        Call modHostCrypt.CryptSpecifiedXNSystemValues(xnSysteme, _InitInfoX)

        For Each MyItem In xnSysteme
            'Einschreiben
            _DB.XNSystem.schreibeXNSystem(MyItem, DBConnectionType.Config)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Imports system history through the History connection type, the same source from which
    ''' LoadXNSystemHistory reads "systemhistory". It also needs init info to proceed. Nothing is
    ''' deleted, so entries accumulate.
    ''' </summary>
    Private Sub SaveXNSystemHistoryComp(messageArgs As WebsocketMessageArgs)
        Dim _InitInfoX = _InitInfo
        If _InitInfoX Is Nothing Then Return

        Dim xnSystemHistory = modSerialization.Deserialize(Of ObservableCollection(Of clsXNSystemHistory))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))

        For Each MyItem In xnSystemHistory
            'Einschreiben
            _DB.XNSystem.schreibeXNSystemHistory(MyItem, DBConnectionType.History)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveXNSystemComp, with the same encryption before writing.
    ''' </summary>
    Private Sub SaveXNSystem(messageArgs As WebsocketMessageArgs)
        Dim _InitInfoX = _InitInfo
        If _InitInfoX Is Nothing Then Return

        Dim xnSysteme = modSerialization.Deserialize(Of ObservableCollection(Of clsXNSystem))(messageArgs.MyData.GetValue("value").ToString)
        Call modHostCrypt.CryptSpecifiedXNSystemValues(xnSysteme, _InitInfoX)

        For Each MyItem In xnSysteme
            'Einschreiben
            _DB.XNSystem.schreibeXNSystem(MyItem, DBConnectionType.Config)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Expects compressed input although its name has no Comp suffix. Deserialization comes before
    ''' the table is cleared, so bad input throws before anything is deleted.
    ''' </summary>
    Private Sub SaveFilterIN(messageArgs As WebsocketMessageArgs)
        Dim Filters = modSerialization.Deserialize(Of ObservableCollection(Of clsFilterIN))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TFILTERIN", DBConnectionType.Config)

        For Each MyItem In Filters
            'Einschreiben mit neuer ID
            MyItem.ID = 0
            _DB.FilterIN.schreibeFilterINByID(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Formulas are written by sName with ID 0. Afterwards TFORMEL rows whose names were not
    ''' imported are deleted, and an empty import clears the table.
    ''' </summary>
    Private Sub SaveFormelnComp(messageArgs As WebsocketMessageArgs)
        Dim Formeln = modSerialization.Deserialize(Of ObservableCollection(Of clsFormel))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim quotedNames As String = ""

        For Each MyItem In Formeln
            MyItem.ID = 0
            _DB.Formeln.schreibeFormelBySName(MyItem)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TFORMEL WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TFORMEL", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveFormelnComp.
    ''' </summary>
    Private Sub SaveFormeln(messageArgs As WebsocketMessageArgs)
        Dim Formeln = modSerialization.Deserialize(Of ObservableCollection(Of clsFormel))(messageArgs.MyData.GetValue("value").ToString)
        Dim quotedNames As String = ""

        For Each MyItem In Formeln
            MyItem.ID = 0
            _DB.Formeln.schreibeFormelBySName(MyItem)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TFORMEL WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TFORMEL", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Messages follow the same pattern: each item is written with ID 0, then TMELDUNG rows whose
    ''' names are not in the import are removed.
    ''' </summary>
    Private Sub SaveMeldungComp(messageArgs As WebsocketMessageArgs)
        Dim Meldungen = modSerialization.Deserialize(Of ObservableCollection(Of clsMeldung))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim quotedNames As String = ""

        For Each MyItem In Meldungen
            MyItem.ID = 0
            _DB.Meldungen.schreibeMeldung(MyItem)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TMELDUNG WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TMELDUNG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Clears the master table and both of its address tables before writing, so address rows of
    ''' removed masters do not remain. The input is compressed.
    ''' </summary>
    Private Sub SaveModbusMaster(messageArgs As WebsocketMessageArgs)
        Dim modBusMasters = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigNModBusMaster))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTER", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTERREADADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSMASTERWRITEADDR", DBConnectionType.Config)

        For Each MyItem In modBusMasters
            _DB.ModBus.schreibeConfigNModBusMaster(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Clears the slave table and its data point address table, then writes each slave from the
    ''' compressed input.
    ''' </summary>
    Private Sub SaveModbusSlave(messageArgs As WebsocketMessageArgs)
        Dim modBusSlaves = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigNModbusSlave))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSSLAVE", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGNMODBUSSLAVEDKADDR", DBConnectionType.Config)

        For Each MyItem In modBusSlaves
            _DB.ModBus.schreibeConfigNModBusSlave(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Clears the neural network table and stores each net with ID 0, so the store assigns new IDs.
    ''' </summary>
    Private Sub SaveNeuralNet(messageArgs As WebsocketMessageArgs)
        Dim NeuralNet = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigNeuralNet))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TNEURALNETWORKBASE", DBConnectionType.Config)

        For Each MyItem In NeuralNet
            MyItem.ID = 0
            _DB.NeuralNet.schreibeNeuralNetwork(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Full replace of the OPC client table. Items are written with whatever IDs they carry.
    ''' </summary>
    Private Sub SaveOPCClient(messageArgs As WebsocketMessageArgs)
        Dim OPCClients = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigOPCClient))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TCONFIGOPCCLIENT", DBConnectionType.Config)

        For Each MyItem In OPCClients
            _DB.OPC.writeConfigOPCClient(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Clears the SNMP table and its read and write address tables before writing each manager.
    ''' </summary>
    Private Sub SaveSNMP(messageArgs As WebsocketMessageArgs)
        Dim snmpConfig = modSerialization.Deserialize(Of ObservableCollection(Of clsConfigSNMPManager))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMP", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMPREADADDR", DBConnectionType.Config)
        _DB.Queries.DeleteAllFromTable("TCONFIGSNMPWRITEADDR", DBConnectionType.Config)

        For Each MyItem In snmpConfig
            _DB.SNMP.writeConfigSNMP(MyItem)
        Next

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveMeldungComp.
    ''' </summary>
    Private Sub SaveMeldung(messageArgs As WebsocketMessageArgs)
        Dim Meldungen = modSerialization.Deserialize(Of ObservableCollection(Of clsMeldung))(messageArgs.MyData.GetValue("value").ToString)
        Dim quotedNames As String = ""

        For Each MyItem In Meldungen
            MyItem.ID = 0
            _DB.Meldungen.schreibeMeldung(MyItem)
            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TMELDUNG WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TMELDUNG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Imports rules with their details and results. IDs at all three levels are reset. Each rule's
    ''' rows in TREGEL, TREGELDETAIL and TREGELERG are deleted by name before it is rewritten, which
    ''' keeps stale child rows of that rule from surviving.
    ''' </summary>
    Private Sub SaveRegelnComp(messageArgs As WebsocketMessageArgs)
        Dim Regeln = modSerialization.Deserialize(Of ObservableCollection(Of clsRegel))(modWebsocket.DecompressString(messageArgs.MyData.GetValue("value").ToString))
        Dim quotedNames As String = ""

        For Each MyItem In Regeln
            MyItem.ID = 0
            For Each MyDetail In MyItem.RegelDetails
                MyDetail.ID = 0
            Next

            For Each MyItemX In MyItem.RegelErg
                MyItemX.ID = 0
            Next

            ' Runs per item. When the input holds two rules with the same name, the second rule's
            ' delete removes what the first one wrote, so the last rule with that name wins.
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Regeln.schreibeRegel(MyItem)

            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        ' Rows for names not in the import are removed from all three tables. Child tables are
        ' matched on REFSNAME, not on the rule ID.
        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGEL WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGELDETAIL WHERE REFSNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGELERG WHERE REFSNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TREGEL", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TREGELDETAIL", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TREGELERG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

    ''' <summary>
    ''' Uncompressed twin of SaveRegelnComp, with the same per-rule delete and rewrite and the same
    ''' final cleanup.
    ''' </summary>
    Private Sub SaveRegeln(messageArgs As WebsocketMessageArgs)
        Dim Regeln = modSerialization.Deserialize(Of ObservableCollection(Of clsRegel))(messageArgs.MyData.GetValue("value").ToString)
        Dim quotedNames As String = ""

        For Each MyItem In Regeln
            MyItem.ID = 0
            For Each MyDetail In MyItem.RegelDetails
                MyDetail.ID = 0
            Next

            For Each MyItemX In MyItem.RegelErg
                MyItemX.ID = 0
            Next

            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGEL WHERE SNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGELDETAIL WHERE REFSNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery("DELETE FROM TREGELERG WHERE REFSNAME = '" & Replace(MyItem.sName, "'", "''") & "'", DBConnectionType.Config, Nothing)
            _DB.Regeln.schreibeRegel(MyItem)

            If String.IsNullOrEmpty(quotedNames) Then
                quotedNames = "'" & Replace(MyItem.sName, "'", "''") & "'"
            Else
                quotedNames &= ",'" & Replace(MyItem.sName, "'", "''") & "'"
            End If
        Next

        If Not String.IsNullOrEmpty(quotedNames) Then
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGEL WHERE SNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGELDETAIL WHERE REFSNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
            _DB.Queries.DoExecuteNonQuery($"DELETE FROM TREGELERG WHERE REFSNAME NOT IN ({quotedNames})", DBConnectionType.Config, Nothing)
        Else
            _DB.Queries.DeleteAllFromTable("TREGEL", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TREGELDETAIL", DBConnectionType.Config)
            _DB.Queries.DeleteAllFromTable("TREGELERG", DBConnectionType.Config)
        End If

        SendIncreaseImportCountMessage(messageArgs)
    End Sub

#End Region

End Class
