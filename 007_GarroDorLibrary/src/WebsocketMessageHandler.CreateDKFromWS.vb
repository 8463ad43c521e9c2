Imports Newtonsoft.Json.Linq
Imports SiMon_Classes
Imports GarroDor.DB


Partial Public MustInherit Class WebsocketMessageHandler
    Implements IWebsocketEventHandler

    Friend Delegate Sub SingleWebsocketDeletestrategy(dataContainer As WebsocketDataContainer)
    Friend Delegate Sub SingleWebsocketUpsertstrategy(dataContainer As WebsocketDataContainer)

#Region "OLD WS HANDLER"

    ''' <summary>
    ''' Create a dataKonfig from a websocket message, like we already know it from the REST API (check comments for full details)
    ''' </summary>
    ''' <param name="messageArgs"></param>
    ''' <remarks>We expect to receive a serialized Datakonfig item via String (good old v item, lets call it "incoming DK"</remarks>
    Private Async Sub CreateDKFromWS(ByVal messageArgs As WebsocketMessageArgs)

        ' in the incoming data, we receive a fully configured, but unsaved (ID = -1) DataKonfig item
        ' this should be written to the database, and it should be handled just like we already know it from the REST Api 

        ' 1. SAVING
        Dim incomingToken As JToken = Nothing
        ' Without a "v" value the handler does nothing and sends no import count.
        Try
        If messageArgs.MyData.TryGetValue("v", incomingToken) Then

                ' first deserialize into local collection
                Dim incomingDKs = modWebsocket.DecompressAndDeserialize(Of List(Of clsDataKonfig))(incomingToken.ToString)
                ' A payload of Nothing or an empty list ends here, before any database write or
                ' client push.
                If incomingDKs Is Nothing OrElse incomingDKs.Count = 0 Then GoTo finish

                Dim newDKs = New List(Of clsDataKonfig)()
                Dim changedDKs = New List(Of clsDataKonfig)()

                ' write those DKs with the help of the database system
                LogInfo($"[{NameOf(CreateDKFromWS)}] Received {incomingDKs.Count} datakonfigs, started to write them to database", False, False)
                ' The write runs on a pool thread. Because this is an Async Sub, the caller can
                ' neither await it nor catch its exceptions.
                Dim solarInfo = Await Task.Run(Function() _DB.DataKonfigs.WriteDataKonfigs(SIMON.Extensions.GetDKWriteInput(SIMON.enumDKWriteType.upsertFullBySNameReturningID), incomingDKs.ToList()))
                ' Only Results(0) is read; any further result sets are ignored.
                If solarInfo.Results.Count > 0 Then
                    For Each myDKWriteResult In solarInfo.Results(0).ReturningValues

                        ' if such a datakonfig already exists in backend (host), skip it
                        If DKs.ContainsKey(myDKWriteResult.DK.sName) Then
                            changedDKs.Add(myDKWriteResult.DK)
                            Continue For
                        End If

                        ' set the ID of the incoming datakonfig to the new ID, so it can be handled as if it was sent from the REST API
                        Dim newID As Long = -1
                        ' If the returned value does not parse as a Long, DK.ID keeps whatever it
                        ' had before.
                        If Long.TryParse(myDKWriteResult.ReturningValue.ToString, newID) Then
                            myDKWriteResult.DK.ID = newID
                        End If
                        ' additionally lets add it to the host variables, and push it to the other clients
                        DKs.TryAdd(myDKWriteResult.DK.sName, myDKWriteResult.DK)

                        ' Only DKs whose names were new to DKs are pushed to clients below.
                        newDKs.Add(myDKWriteResult.DK)
                    Next
                End If
                LogInfo($"[{NameOf(CreateDKFromWS)}] Finished writing datakonfigs to database", False, False)

                ' send information how many imports have been done
                SendIncreaseImportCountMessage(messageArgs)

                ' push a message to all connected clients about the newly added Datakonfig
                If newDKs.Count > 0 Then _WebsocketSender.PushSomeDKToClients(newDKs)

                ' clean up the incoming request object - just in case ...
                messageArgs.MyAnswer = Nothing

            End If
        Catch ex As Exception
            LogInfo($"[{NameOf(CreateDKFromWS)}] Failed to write datakonfigs to database: {ex.Message}", False, False)
        End Try
' Early exits jump here and skip the import-count message and the client push.
finish:
    End Sub
#End Region

End Class
