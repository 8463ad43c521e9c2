' Loads MQTT broker, neural network and OPC client configurations from the Firebird config
' database and writes neural network settings back to it. Each method opens its own connection
' through GetNewFBConnection, runs parameterized SQL, copies only non-null columns onto the config
' objects, and releases the connection, command and reader in Finally. Child rows (MQTT read/write
' topics, OPC read addresses) are matched to their parent by refsname = sname. Each child is
' linked to a data configuration taken from _newDataConfigCache, so that cache must be filled
' before these readers run. Errors are logged and swallowed: readers return what was collected so
' far or Nothing, and writers return -1.
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "Read dynamic config data"

    ''' <summary>
    ''' Holt sämtliche MQTT-Broker Konfigurationen aus der Datenbank
    ''' </summary>
    Public Overrides Function readConfigMQTTBroker() As ObservableCollection(Of clsConfigMQTTBroker)
        ' Returned even after an exception, so callers may get only the brokers added before the
        ' failure.
        Dim retCol As New ObservableCollection(Of clsConfigMQTTBroker)
        Dim objfbCMDMain As New FbCommand 'Statement-Objekt erzeugen und zuweisen
        ' One work command is reused per broker, first for the read topics and then for the write
        ' topics.
        Dim objfbCMDWork As New FbCommand 'Statement-Objekt erzeugen und zuweisen
        Dim objReaderWork As FbDataReader = Nothing
        Dim objReaderLoop As FbDataReader = Nothing
        Try

            objfbCMDMain.CommandText = "SELECT * FROM TConfigMQTTBroker"
            objfbCMDMain.Parameters.Clear()
            ' The broker reader stays open while the topic queries run, so those queries use their
            ' own connection on the work command.
            objfbCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            objReaderLoop = objfbCMDMain.ExecuteReader

            'Datensätze feststellen...
            Do While objReaderLoop.Read()

                Dim newConfig As New clsConfigMQTTBroker

                ' Columns that are NULL are skipped, so the matching properties keep whatever the
                ' new instance starts with.
                If Not IsDBNull(objReaderLoop("sname")) Then newConfig.SName = objReaderLoop("sname").ToString
                If Not IsDBNull(objReaderLoop("bez")) Then newConfig.Bez = objReaderLoop("bez").ToString
                If Not IsDBNull(objReaderLoop("ip")) Then newConfig.IPadresse = objReaderLoop("ip").ToString
                If Not IsDBNull(objReaderLoop("port")) Then newConfig.Port = CInt(objReaderLoop("port"))
                If Not IsDBNull(objReaderLoop("username")) Then newConfig.Username = CStr(objReaderLoop("username"))
                If Not IsDBNull(objReaderLoop("pass")) Then newConfig.Pass = CStr(objReaderLoop("pass"))
                If Not IsDBNull(objReaderLoop("tls")) Then newConfig.TLS = CInt(objReaderLoop("tls"))

                objfbCMDWork.CommandText = "SELECT * FROM TConfigMQTTRead WHERE refsname = @sname"
                objfbCMDWork.Parameters.Clear()
                objfbCMDWork.Parameters.AddWithValue("@sname", newConfig.SName)
                ' A fresh connection is opened for each broker and released again after both topic
                ' queries.
                objfbCMDWork.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
                objReaderWork = objfbCMDWork.ExecuteReader

                Do While objReaderWork.Read()
                    Dim newClient As New clsConfigMQTTItem
                    If Not IsDBNull(objReaderWork("Topic")) Then newClient.Topic = objReaderWork("Topic").ToString
                    If Not IsDBNull(objReaderWork("dk")) Then newClient.DKName = objReaderWork("dk").ToString
                    ' VB passes the property ByRef with copy-back, so DataKonfig receives the
                    ' cached entry when DKName is found. The Boolean result is ignored, so an
                    ' unknown name is not reported.
                    _newDataConfigCache.TryGetValue(newClient.DKName, newClient.DataKonfig)
                    newConfig.ReadAddrs.Add(newClient)
                Loop
                ' The reader must be closed before the same command runs the write-topic query.
                objReaderWork.Close()
                objReaderWork = Nothing

                ' No new connection is assigned here, so the write query reuses the connection
                ' opened for the read query.
                objfbCMDWork.CommandText = "SELECT * FROM TConfigMQTTWrite WHERE refsname = @sname"
                objfbCMDWork.Parameters.Clear()
                objfbCMDWork.Parameters.AddWithValue("@sname", newConfig.SName)
                objReaderWork = objfbCMDWork.ExecuteReader

                Do While objReaderWork.Read()
                    Dim newClient As New clsConfigMQTTItem
                    If Not IsDBNull(objReaderWork("Topic")) Then newClient.Topic = objReaderWork("Topic").ToString
                    If Not IsDBNull(objReaderWork("dk")) Then newClient.DKName = objReaderWork("dk").ToString
                    _newDataConfigCache.TryGetValue(newClient.DKName, newClient.DataKonfig)
                    newConfig.WriteAddrs.Add(newClient)
                Loop
                objReaderWork.Close()
                objReaderWork = Nothing
                ' Frees this broker's work connection. The next iteration assigns a new one before
                ' querying.
                ReleaseFBObject(objfbCMDWork.Connection)

                retCol.Add(newConfig)
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objfbCMDMain.Connection, objfbCMDMain, objReaderLoop)
            ' Covers the case where an exception leaves a topic reader or the work connection of
            ' the current broker open.
            ReleaseFBObjects(objfbCMDWork.Connection, objfbCMDWork, objReaderWork)
        End Try

        Return retCol
    End Function

    ''' <summary>
    ''' Liest alle Neural Net Konfigurationen aus der Datenbank
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
        Dim RetCol As New ObservableCollection(Of clsConfigNeuralNet)
        Dim objCMDMain As New FbCommand
        Dim objReaderMain As FbDataReader = Nothing

        Try

            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' Ordering by id gives the returned collection a stable sequence.
            objCMDMain.CommandText = "SELECT * FROM TNeuralNetworkBase ORDER BY id"
            objCMDMain.Parameters.Clear()
            objReaderMain = objCMDMain.ExecuteReader

            'Datensätze feststellen...
            Do While objReaderMain.Read()

                ' ID is converted without a NULL check, so a NULL ID throws. The Catch then ends
                ' loading with the networks read so far.
                Dim NN As New clsConfigNeuralNet With {.ID = Convert.ToInt32(objReaderMain("ID"))}

                If Not IsDBNull(objReaderMain("sname")) Then NN.sname = (objReaderMain("sname")).ToString
                If Not IsDBNull(objReaderMain("bez")) Then NN.bez = (objReaderMain("bez")).ToString
                If Not IsDBNull(objReaderMain("inputdk")) Then NN.InputDK = objReaderMain("inputdk").ToString
                ' The input neuron definition is kept as text, not as a count.
                If Not IsDBNull(objReaderMain("inputneurons")) Then NN.InputNeurons = objReaderMain("inputneurons").ToString
                If Not IsDBNull(objReaderMain("neurontypes")) Then NN.NeuronTypes = objReaderMain("neurontypes").ToString
                If Not IsDBNull(objReaderMain("hiddencount")) Then NN.HiddenNeuronsCount = Convert.ToInt32(objReaderMain("hiddencount"))
                If Not IsDBNull(objReaderMain("learningrate")) Then NN.LearningRate = Convert.ToDouble(objReaderMain("learningrate"))
                If Not IsDBNull(objReaderMain("momentum")) Then NN.Momentum = Convert.ToDouble(objReaderMain("momentum"))
                If Not IsDBNull(objReaderMain("epochs")) Then NN.Epochs = Convert.ToInt32(objReaderMain("epochs"))
                If Not IsDBNull(objReaderMain("weights")) Then NN.WeightsAndBiases = objReaderMain("weights").ToString
                If Not IsDBNull(objReaderMain("stdmeans")) Then NN.StandardMeans = objReaderMain("stdmeans").ToString
                If Not IsDBNull(objReaderMain("stddev")) Then NN.StandardDev = objReaderMain("stddev").ToString
                If Not IsDBNull(objReaderMain("stddistinct")) Then NN.StandardDistinctValues = objReaderMain("stddistinct").ToString
                ' Convert.ToBoolean treats any non-zero numeric value as True.
                If Not IsDBNull(objReaderMain("standardize")) Then NN.Standardize = Convert.ToBoolean(objReaderMain("standardize"))
                If Not IsDBNull(objReaderMain("isactive")) Then NN.IsActive = Convert.ToInt32(objReaderMain("isactive"))
                If Not IsDBNull(objReaderMain("trainrowpercent")) Then NN.TrainRowPercent = Convert.ToDouble(objReaderMain("trainrowpercent"))
                ' DirectCast unboxes the column value. It succeeds only when the provider returns
                ' a boxed value of the enum's underlying type; otherwise an InvalidCastException
                ' stops the loop through the Catch.
                If Not IsDBNull(objReaderMain("traininterval")) Then NN.TrainInterval = DirectCast(objReaderMain("traininterval"), PortingFromFramework.DateInterval)
                If Not IsDBNull(objReaderMain("trainintervalamount")) Then NN.TrainIntervalAmount = Convert.ToInt32(objReaderMain("trainintervalamount"))
                If Not IsDBNull(objReaderMain("trainlastdate")) Then NN.TrainLastDate = Convert.ToDateTime(objReaderMain("trainlastdate"))

                RetCol.Add(NN)
            Loop

        Catch ex As Exception
            ' The exception is logged and the partially filled collection is still returned below.
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, objReaderMain)
        End Try

        Return RetCol
    End Function

    'Schreibe Neural Network Konfiguration
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer

        Dim objCMDMain As New FbCommand

        Try
            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' An ID of zero or less marks a network that is not yet stored. It takes the INSERT
            ' branch; any other ID updates the row with that id.
            If NeuralNet.ID <= 0 Then
                ' "returning ID" makes Firebird hand back the generated key, which ExecuteScalar
                ' reads below.
                objCMDMain.CommandText = "INSERT INTO TNeuralNetworkBase (sname, bez, inputdk, inputneurons, neurontypes, hiddencount, learningrate, momentum, epochs, weights, stdmeans, stddev, stddistinct, standardize, isactive, trainrowpercent, traininterval, trainintervalamount, trainlastdate) VALUES (@sname, @bez, @inputdk, @inputneurons, @neurontypes, @hiddencount, @learningrate, @momentum, @epochs, @weights, @stdmeans, @stddev, @stddistinct, @standardize, @isactive, @trainrowpercent, @traininterval, @trainintervalamount, @trainlastdate) returning ID"
            Else
                objCMDMain.CommandText = "UPDATE TNeuralNetworkBase SET sname=@sname, bez=@bez, inputdk=@inputdk, inputneurons=@inputneurons, neurontypes=@neurontypes, hiddencount=@hiddencount, learningrate=@learningrate, momentum=@momentum, epochs=@epochs, weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct, standardize=@standardize, isactive=@isactive, trainrowpercent=@trainrowpercent, traininterval=@traininterval, trainintervalamount=@trainintervalamount, trainlastdate=@trainlastdate where id=@id"
            End If

            objCMDMain.Parameters.Clear()
            objCMDMain.Parameters.AddWithValue("@sname", NeuralNet.sname)
            objCMDMain.Parameters.AddWithValue("@bez", NeuralNet.bez)
            objCMDMain.Parameters.AddWithValue("@inputdk", NeuralNet.InputDK)
            objCMDMain.Parameters.AddWithValue("@inputneurons", NeuralNet.InputNeurons)
            objCMDMain.Parameters.AddWithValue("@neurontypes", NeuralNet.NeuronTypes)
            objCMDMain.Parameters.AddWithValue("@hiddencount", NeuralNet.HiddenNeuronsCount)
            objCMDMain.Parameters.AddWithValue("@learningrate", NeuralNet.LearningRate)
            objCMDMain.Parameters.AddWithValue("@momentum", NeuralNet.Momentum)
            objCMDMain.Parameters.AddWithValue("@epochs", NeuralNet.Epochs)
            objCMDMain.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            objCMDMain.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            objCMDMain.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            objCMDMain.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)
            objCMDMain.Parameters.AddWithValue("@standardize", NeuralNet.Standardize)
            objCMDMain.Parameters.AddWithValue("@isactive", NeuralNet.IsActive)
            objCMDMain.Parameters.AddWithValue("@trainrowpercent", NeuralNet.TrainRowPercent)
            objCMDMain.Parameters.AddWithValue("@traininterval", NeuralNet.TrainInterval)
            objCMDMain.Parameters.AddWithValue("@trainintervalamount", NeuralNet.TrainIntervalAmount)
            objCMDMain.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)
            ' Added for both branches, but only the UPDATE text refers to @id.
            objCMDMain.Parameters.AddWithValue("@id", NeuralNet.ID)

            If NeuralNet.ID <= 0 Then
                ' The new key is written back into the object, so a later save of the same object
                ' takes the UPDATE path. 1 is reported as one inserted row.
                NeuralNet.ID = Convert.ToInt32(objCMDMain.ExecuteScalar)
                Return 1
            Else
                ' Returns the number of affected rows, which is 0 when no row has this id.
                Return objCMDMain.ExecuteNonQuery
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' -1 lets callers tell a failure apart from an update that matched 0 rows.
            Return -1
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, Nothing)
        End Try

    End Function

    'Schreibe Neural Network Train Time
    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer

        Dim objCMDMain As New FbCommand

        Try

            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' The row is matched by sname, not id, so every row with that sname gets the new date.
            ' The affected-row count is returned.
            objCMDMain.CommandText = "UPDATE TNeuralNetworkBase SET trainlastdate=@trainlastdate where sname=@sname"
            objCMDMain.Parameters.Clear()
            objCMDMain.Parameters.AddWithValue("@sname", NeuralNet.sname)
            objCMDMain.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)

            Return objCMDMain.ExecuteNonQuery

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, Nothing)
        End Try

    End Function

    'Schreibe Neural Network Train Data
    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer

        Dim objCMDMain As New FbCommand

        Try

            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' Writes only the trained weights and standardization statistics, keyed by sname like
            ' the train-time update.
            objCMDMain.CommandText = "UPDATE TNeuralNetworkBase SET weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct where sname=@sname"

            objCMDMain.Parameters.Clear()
            objCMDMain.Parameters.AddWithValue("@sname", NeuralNet.sname)
            objCMDMain.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            objCMDMain.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            objCMDMain.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            objCMDMain.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)

            Return objCMDMain.ExecuteNonQuery

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Ließt den OPC Client Konfiguration aus der Datenbank aus
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
        Dim objReader As FbDataReader = Nothing
        ' Returned on success. On failure this method returns Nothing instead of a partial list.
        Dim retCol As New ObservableCollection(Of clsConfigOPCClient)
        Dim objCMDMain As New FbCommand

        Try

            objCMDMain.CommandText = "SELECT * FROM TConfigOPCClient ORDER BY id"
            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            objCMDMain.Parameters.Clear()
            ' The client reader stays open during the address lookups below, which open their own
            ' connections.
            objReader = objCMDMain.ExecuteReader()

            'Daten müssen eingelesen werden bevor neue Abfrage ausgeführt wird!!!
            While objReader.Read
                Dim tmpTagDesc As New clsConfigOPCClient

                ' Only non-null columns are copied onto the client entry.
                If _
                    Not IsDBNull(objReader("sname")) Then
                    tmpTagDesc.SName = objReader("sname").ToString
                End If
                If _
                    Not IsDBNull(objReader("bez")) Then
                    tmpTagDesc.Bez = objReader("bez").ToString
                End If
                If _
                    Not IsDBNull(objReader("endpoint")) Then
                    tmpTagDesc.EndPoint = objReader("endpoint").ToString
                End If
                If _
                    Not IsDBNull(objReader("interval")) Then
                    ' CInt rounds rather than truncates if the column holds a fractional value.
                    tmpTagDesc.Interval = CInt(objReader("interval"))
                End If
                If _
                    Not IsDBNull(objReader("active")) Then
                    tmpTagDesc.Aktiv = CInt(objReader("active"))
                End If
                ' Each client triggers separate address queries keyed by its SName. A NULL sname
                ' passes the unset SName value as the filter.
                tmpTagDesc.ReadAddrs = readConfigOPCClientReadAdd(tmpTagDesc.SName)
                tmpTagDesc.WriteAddrs = readConfigOPCClientWriteAdd(tmpTagDesc.SName)

                retCol.Add(tmpTagDesc)
            End While

            ' Returning inside Try still runs Finally, so the connection and reader are released
            ' first.
            Return retCol
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' Callers must check for Nothing, because any failure discards the clients already
            ' read.
            Return Nothing
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, objReader)
        End Try
    End Function

    ''' <summary>
    ''' Reads the OPC read addresses whose refsname matches the given client name, each linked to
    ''' its cached data configuration.
    ''' </summary>
    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) _
        As ObservableCollection(Of clsConfigOPCClientItem)
        Dim objReader As FbDataReader = Nothing
        Dim retCol As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim objCMDMain As New FbCommand

        Try

            objCMDMain.CommandText = "SELECT * FROM TConfigOPCClientReadAdd WHERE refsname = @sname"
            objCMDMain.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            objCMDMain.Parameters.Clear()
            ' The client name is bound as a parameter, so names with quotes need no escaping.
            objCMDMain.Parameters.AddWithValue("@sname", refsname)

            objReader = objCMDMain.ExecuteReader()

            'Daten müssen eingelesen werden bevor neue Abfrage ausgeführt wird!!!
            While objReader.Read
                Dim tmpRemoteAdd As New clsConfigOPCClientItem
                If _
                    Not IsDBNull(objReader("refsname")) Then
                    tmpRemoteAdd.RefSName = objReader("refsname").ToString
                End If
                If _
                    Not IsDBNull(objReader("dk")) Then
                    tmpRemoteAdd.DKName = objReader("dk").ToString
                End If
                If _
                    Not IsDBNull(objReader("nodeid")) Then
                    tmpRemoteAdd.NodeID = objReader("nodeid").ToString
                End If
                If _
                    Not IsDBNull(objReader("faktor")) Then
                    ' CInt rounds to the nearest even integer on ties: a stored 2.5 gives 2 and
                    ' 3.5 gives 4.
                    tmpRemoteAdd.Faktor = CInt(objReader("faktor"))
                End If
                ' Same copy-back ByRef lookup as the MQTT topics. An unknown DKName is silently
                ' left unlinked.
                _newDataConfigCache.TryGetValue(tmpRemoteAdd.DKName, tmpRemoteAdd.DK)

                retCol.Add(tmpRemoteAdd)
            End While

            Return retCol
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' On error the calling client gets Nothing for its ReadAddrs instead of an empty
            ' collection.
            Return Nothing
        Finally
            ReleaseFBObjects(objCMDMain.Connection, objCMDMain, objReader)
        End Try
    End Function

#End Region

End Class
