' Loads and saves the configuration of MQTT brokers, neural networks and OPC clients in the SQLite
' config database. Each method opens its own connection with
' GetNewSqliteConnection(DBConnectionType.Config, ...) and hands connection, command and reader to
' ReleaseSqliteObjects in its Finally block. Readers skip DBNull columns, so those properties keep
' their defaults. Child rows are tied to their parent because their refsname equals the parent's
' sname, and their data configuration is looked up in _newDataConfigCache by dk name. Failures go
' to LogError and show up as -1 from writers, or as a partial list or Nothing from readers.
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework
Imports Microsoft.Data.Sqlite


Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Builds one broker per row of MQTTTables.Broker and fills its ReadAddrs and WriteAddrs from
    ''' MQTTTables.Read and MQTTTables.Write. Each item is matched to its broker by sname. If an
    ''' exception occurs, it is logged and the list is still returned, holding only the brokers
    ''' completed before the failure.
    ''' </summary>
    Public Overrides Function readConfigMQTTBroker() As Collections.ObjectModel.ObservableCollection(Of clsConfigMQTTBroker)

        Dim retList As New ObjectModel.ObservableCollection(Of clsConfigMQTTBroker)
        ' cmd and cmditem are declared outside the Try so that Finally can release both
        ' connections even when the loop fails part way.
        Dim cmd As New SqliteCommand
        Dim cmditem As New SqliteCommand
        Dim r As SqliteDataReader = Nothing
        Dim ri As SqliteDataReader = Nothing
        Dim item As clsConfigMQTTItem
        Dim config As clsConfigMQTTBroker

        Try
            cmd.CommandText = $"SELECT * FROM {MQTTTables.Broker}"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            r = cmd.ExecuteReader()

            While r.Read()
                config = New clsConfigMQTTBroker

                If Not (IsDBNull(r.Item("sname"))) Then config.SName = r.Item("sname").ToString()
                If Not (IsDBNull(r.Item("bez"))) Then config.Bez = r.Item("bez").ToString()
                If Not (IsDBNull(r.Item("ip"))) Then config.IPadresse = r.Item("ip").ToString()
                ' Port and TLS are stored as integers, and CInt converts the values SQLite
                ' returns.
                If Not (IsDBNull(r.Item("port"))) Then config.Port = CInt(r.Item("port"))
                If Not (IsDBNull(r.Item("username"))) Then config.Username = r.Item("username").ToString()
                If Not (IsDBNull(r.Item("pass"))) Then config.Pass = r.Item("pass").ToString()
                If Not (IsDBNull(r.Item("tls"))) Then config.TLS = CInt(r.Item("tls"))

                ' Each broker opens a new item connection here and releases it at the end of the
                ' iteration. The connection is not shared across brokers, and the outer reader on
                ' cmd stays open during the item queries.
                cmditem.CommandText = $"SELECT * FROM {MQTTTables.Read} WHERE refsname = @sname"
                cmditem.Parameters.Clear()
                ' The parameter is cleared and re-added for each broker, so the same command
                ' object can be reused without piling up parameters.
                cmditem.Parameters.AddWithValue("@sname", config.SName)
                cmditem.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
                ri = cmditem.ExecuteReader()
                While ri.Read()
                    item = New clsConfigMQTTItem

                    If Not (IsDBNull(ri.Item("Topic"))) Then item.Topic = ri.Item("Topic").ToString()
                    If Not (IsDBNull(ri.Item("dk"))) Then item.DKName = ri.Item("dk").ToString()
                    ' The cached data configuration is found by the dk name read just above. If dk
                    ' was DBNull, the lookup key is whatever DKName defaults to.
                    _newDataConfigCache.TryGetValue(item.DKName, item.DataKonfig)

                    config.ReadAddrs.Add(item)
                End While
                ' The read-item reader is closed before cmditem is executed again for the write
                ' items on the same connection.
                ri.Close()
                ri = Nothing

                ' The write query reuses the connection opened for the read items of this broker
                ' and only swaps the command text and parameter.
                cmditem.CommandText = $"SELECT * FROM {MQTTTables.Write} WHERE refsname = @sname"
                cmditem.Parameters.Clear()
                cmditem.Parameters.AddWithValue("@sname", config.SName)
                ri = cmditem.ExecuteReader()
                While ri.Read()
                    item = New clsConfigMQTTItem

                    If Not (IsDBNull(ri.Item("Topic"))) Then item.Topic = ri.Item("Topic").ToString()
                    If Not (IsDBNull(ri.Item("dk"))) Then item.DKName = ri.Item("dk").ToString()
                    _newDataConfigCache.TryGetValue(item.DKName, item.DataKonfig)

                    config.WriteAddrs.Add(item)
                End While
                ri.Close()
                ri = Nothing
                ' Releases this broker's item connection. Finally releases cmditem.Connection
                ' again, which covers the case where an exception skips this line.
                ReleaseSqliteObject(cmditem.Connection)
                retList.Add(config)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Both command groups are released here whatever happened in the Try, including an
            ' empty broker table or a failure inside the item loops.
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
            ReleaseSqliteObjects(cmditem.Connection, cmditem, ri)
        End Try

        Return retList
    End Function

#Region "TNEURALNETWORKBASE"
    ''' <summary>
    ''' Reads every row of NeuralNetworkTables.Config in id order into clsConfigNeuralNet objects.
    ''' If an exception occurs, it is logged and the rows read so far are returned.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObjectModel.ObservableCollection(Of clsConfigNeuralNet)

        Dim r As SqliteDataReader = Nothing
        Dim retList As New ObjectModel.ObservableCollection(Of clsConfigNeuralNet)
        Dim cmd As New SqliteCommand

        Try
            '***************************************************************************************
            'TNEURALNETWORKBASE
            '***************************************************************************************
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            cmd.CommandText = $"SELECT * FROM {NeuralNetworkTables.Config} ORDER BY id"
            cmd.Parameters.Clear()
            r = cmd.ExecuteReader()

            While r.Read()
                ' ID is converted without a DBNull check, unlike the other columns.
                Dim NeuralNetConfig As New clsConfigNeuralNet With {
                    .ID = Convert.ToInt32(r.Item("ID"))
                            }
                If Not (IsDBNull(r.Item("sname"))) Then NeuralNetConfig.sname = r.Item("sname").ToString
                If Not (IsDBNull(r.Item("bez"))) Then NeuralNetConfig.bez = r.Item("bez").ToString
                If Not (IsDBNull(r.Item("inputdk"))) Then NeuralNetConfig.InputDK = r.Item("inputdk").ToString
                ' inputneurons and neurontypes are kept as their text form. Any parsing into
                ' neuron counts or types is left to the consumer.
                If Not (IsDBNull(r.Item("inputneurons"))) Then NeuralNetConfig.InputNeurons = r.Item("inputneurons").ToString
                If Not (IsDBNull(r.Item("neurontypes"))) Then NeuralNetConfig.NeuronTypes = r.Item("neurontypes").ToString
                If Not (IsDBNull(r.Item("hiddencount"))) Then NeuralNetConfig.HiddenNeuronsCount = Convert.ToInt32(r.Item("hiddencount"))
                If Not (IsDBNull(r.Item("learningrate"))) Then NeuralNetConfig.LearningRate = Convert.ToDouble(r.Item("learningrate"))
                If Not (IsDBNull(r.Item("momentum"))) Then NeuralNetConfig.Momentum = Convert.ToDouble(r.Item("momentum"))
                If Not (IsDBNull(r.Item("epochs"))) Then NeuralNetConfig.Epochs = Convert.ToInt32(r.Item("epochs"))
                ' Weights and standardization statistics come back as stored strings and are
                ' written back in the same form by schreibeNeuralNetworkConfigData.
                If Not (IsDBNull(r.Item("weights"))) Then NeuralNetConfig.WeightsAndBiases = r.Item("weights").ToString
                If Not (IsDBNull(r.Item("stdmeans"))) Then NeuralNetConfig.StandardMeans = r.Item("stdmeans").ToString
                If Not (IsDBNull(r.Item("stddev"))) Then NeuralNetConfig.StandardDev = r.Item("stddev").ToString
                If Not (IsDBNull(r.Item("stddistinct"))) Then NeuralNetConfig.StandardDistinctValues = r.Item("stddistinct").ToString
                ' Convert.ToBoolean turns a stored integer into False for 0 and True for any other
                ' value.
                If Not (IsDBNull(r.Item("standardize"))) Then NeuralNetConfig.Standardize = Convert.ToBoolean(r.Item("standardize"))
                If Not (IsDBNull(r.Item("isactive"))) Then NeuralNetConfig.IsActive = Convert.ToInt32(r.Item("isactive"))
                If Not (IsDBNull(r.Item("trainrowpercent"))) Then NeuralNetConfig.TrainRowPercent = Convert.ToDouble(r.Item("trainrowpercent"))
                ' The stored number is cast straight to the DateInterval enum, so it must be a
                ' value of that enum.
                If Not (IsDBNull(r.Item("traininterval"))) Then NeuralNetConfig.TrainInterval = CType(r.Item("traininterval"), DateInterval)
                If Not (IsDBNull(r.Item("trainintervalamount"))) Then NeuralNetConfig.TrainIntervalAmount = Convert.ToInt32(r.Item("trainintervalamount"))
                If Not (IsDBNull(r.Item("trainlastdate"))) Then NeuralNetConfig.TrainLastDate = Convert.ToDateTime(r.Item("trainlastdate"))

                retList.Add(NeuralNetConfig)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Saves a complete network row. ID &lt;= 0 means new, so it inserts and writes the generated
    ''' ID back into NeuralNet and returns 1. Otherwise it updates by id and returns the affected
    ''' row count. Example: ID 0 becomes, say, 7 after the insert and the method returns 1. A later
    ''' call with ID 7 updates that row and returns 1, or 0 if no row has id 7. Any exception gives
    ''' -1.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetwork(NeuralNet As clsConfigNeuralNet) As Integer

        Dim theQuery As New SqliteCommand

        Try
            theQuery.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            If NeuralNet.ID <= 0 Then
                ' RETURNING ID makes the insert produce the new key as a single scalar, which
                ' ExecuteScalar reads below.
                theQuery.CommandText = $"INSERT INTO {NeuralNetworkTables.Config} (sname, bez, inputdk, inputneurons, neurontypes, hiddencount, learningrate, momentum, epochs, weights, stdmeans, stddev, stddistinct, standardize, isactive, trainrowpercent, traininterval, trainintervalamount, trainlastdate) VALUES (@sname, @bez, @inputdk, @inputneurons, @neurontypes, @hiddencount, @learningrate, @momentum, @epochs, @weights, @stdmeans, @stddev, @stddistinct, @standardize, @isactive, @trainrowpercent, @traininterval, @trainintervalamount, @trainlastdate) returning ID"
            Else
                theQuery.CommandText = $"UPDATE {NeuralNetworkTables.Config} SET sname=@sname, bez=@bez, inputdk=@inputdk, inputneurons=@inputneurons, neurontypes=@neurontypes, hiddencount=@hiddencount, learningrate=@learningrate, momentum=@momentum, epochs=@epochs, weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct, standardize=@standardize, isactive=@isactive, trainrowpercent=@trainrowpercent, traininterval=@traininterval, trainintervalamount=@trainintervalamount, trainlastdate=@trainlastdate where id=@id"
            End If

            theQuery.Parameters.Clear()
            theQuery.Parameters.AddWithValue("@sname", NeuralNet.sname)
            theQuery.Parameters.AddWithValue("@bez", NeuralNet.bez)
            theQuery.Parameters.AddWithValue("@inputdk", NeuralNet.InputDK)
            theQuery.Parameters.AddWithValue("@inputneurons", NeuralNet.InputNeurons)
            theQuery.Parameters.AddWithValue("@neurontypes", NeuralNet.NeuronTypes)
            theQuery.Parameters.AddWithValue("@hiddencount", NeuralNet.HiddenNeuronsCount)
            theQuery.Parameters.AddWithValue("@learningrate", NeuralNet.LearningRate)
            theQuery.Parameters.AddWithValue("@momentum", NeuralNet.Momentum)
            theQuery.Parameters.AddWithValue("@epochs", NeuralNet.Epochs)
            theQuery.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            theQuery.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            theQuery.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            theQuery.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)
            theQuery.Parameters.AddWithValue("@standardize", NeuralNet.Standardize)
            theQuery.Parameters.AddWithValue("@isactive", NeuralNet.IsActive)
            theQuery.Parameters.AddWithValue("@trainrowpercent", NeuralNet.TrainRowPercent)
            theQuery.Parameters.AddWithValue("@traininterval", NeuralNet.TrainInterval)
            theQuery.Parameters.AddWithValue("@trainintervalamount", NeuralNet.TrainIntervalAmount)
            theQuery.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)
            ' @id is added on both paths but only the UPDATE text refers to it.
            theQuery.Parameters.AddWithValue("@id", NeuralNet.ID)
            If NeuralNet.ID <= 0 Then
                ' The new key is stored on the passed object, so a second save of the same object
                ' takes the UPDATE branch instead of inserting again.
                NeuralNet.ID = Convert.ToInt32(theQuery.NullsAsDBNull.ExecuteScalar())
                Return 1
            Else
                Return theQuery.NullsAsDBNull.ExecuteNonQuery()
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(theQuery.Connection, theQuery, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Updates only trainlastdate, keyed by sname rather than id. Every row with that sname is
    ''' changed, and the return value is how many there were, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkTrainTime(NeuralNet As clsConfigNeuralNet) As Integer

        Dim theQuery As New SqliteCommand

        Try
            theQuery.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            theQuery.CommandText = $"UPDATE {NeuralNetworkTables.Config} SET trainlastdate=@trainlastdate where sname=@sname"
            theQuery.Parameters.Clear()
            ' Unlike schreibeNeuralNetwork, these values are bound without NullsAsDBNull.
            theQuery.Parameters.AddWithValue("@sname", NeuralNet.sname)
            theQuery.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)

            Return theQuery.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(theQuery.Connection, theQuery, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Writes only the learned state (weights and the standardization means, deviations and
    ''' distinct values) for the rows matching sname. Hyperparameters and schedule columns stay as
    ''' stored.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkConfigData(NeuralNet As clsConfigNeuralNet) As Integer

        Dim theQuery As New SqliteCommand
        Dim newRecord As Integer

        Try
            theQuery.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            theQuery.CommandText = $"UPDATE {NeuralNetworkTables.Config} SET weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct where sname=@sname"
            theQuery.Parameters.Clear()
            theQuery.Parameters.AddWithValue("@sname", NeuralNet.sname)
            theQuery.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            theQuery.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            theQuery.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            theQuery.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)
            ' The affected row count is returned: 0 means no network with that sname exists, and
            ' -1 comes from the Catch.
            newRecord = theQuery.ExecuteNonQuery()

            Return newRecord
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(theQuery.Connection, theQuery, Nothing)
        End Try
    End Function
#End Region

#Region "TConfigOPCClient"
    ''' <summary>
    ''' Reads every OPC client row in id order and attaches read and write addresses through
    ''' readConfigOPCClientReadAdd and readConfigOPCClientWriteAdd. On an exception this method
    ''' returns Nothing, not a partial list.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObjectModel.ObservableCollection(Of clsConfigOPCClient)
        Dim retRead As SqliteDataReader = Nothing
        Dim retReadAddr As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Dim retWriteAddr As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Dim retList As New ObjectModel.ObservableCollection(Of clsConfigOPCClient)
        Dim objDBCommand As New SqliteCommand

        Try
            ' Table names here are literal strings, unlike the MQTT and neural network queries,
            ' which use table-name members.
            objDBCommand.CommandText = "SELECT * FROM TCONFIGOPCCLIENT ORDER BY id"
            objDBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            objDBCommand.Parameters.Clear()
            retRead = objDBCommand.ExecuteReader()

            While retRead.Read()
                Dim config As New clsConfigOPCClient

                If Not (IsDBNull(retRead.Item("sname"))) Then config.SName = retRead.Item("sname").ToString()
                If Not (IsDBNull(retRead.Item("bez"))) Then config.Bez = retRead.Item("bez").ToString()
                If Not (IsDBNull(retRead.Item("endpoint"))) Then config.EndPoint = retRead.Item("endpoint").ToString()
                If Not (IsDBNull(retRead.Item("interval"))) Then config.Interval = CInt(retRead.Item("interval"))
                If Not (IsDBNull(retRead.Item("active"))) Then config.Aktiv = CInt(retRead.Item("active"))
                ' Each helper opens and releases its own connection while retRead is still open on
                ' this one. That makes two extra queries per client row.
                retReadAddr = readConfigOPCClientReadAdd(config.SName)
                retWriteAddr = readConfigOPCClientWriteAdd(config.SName)
                ' The helper results are assigned as they are. Since readConfigOPCClientReadAdd
                ' returns Nothing on error, ReadAddrs can end up Nothing while the client itself
                ' is still returned.
                config.ReadAddrs = retReadAddr
                config.WriteAddrs = retWriteAddr

                retList.Add(config)
            End While
            Return retList
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(objDBCommand.Connection, objDBCommand, retRead)
        End Try

    End Function

    ''' <summary>
    ''' Returns the read addresses whose refsname equals the given client sname, each with node id,
    ''' factor and cached data configuration. It returns an empty list when there are no matches and
    ''' Nothing on an exception.
    ''' </summary>
    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Dim r As SqliteDataReader = Nothing
        Dim retList As New ObjectModel.ObservableCollection(Of clsConfigOPCClientItem)
        Dim objDBCommand As New SqliteCommand

        Try
            objDBCommand.CommandText = "SELECT * FROM TCONFIGOPCCLIENTREADADD WHERE refsname = @sname"
            objDBCommand.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            objDBCommand.Parameters.Clear()
            objDBCommand.Parameters.AddWithValue("@sname", refsname)
            r = objDBCommand.ExecuteReader()


            While r.Read()
                Dim config As New clsConfigOPCClientItem
                If Not (IsDBNull(r.Item("refsname"))) Then config.RefSName = r.Item("refsname").ToString()
                If Not (IsDBNull(r.Item("dk"))) Then config.DKName = r.Item("dk").ToString()
                If Not (IsDBNull(r.Item("nodeid"))) Then config.NodeID = r.Item("nodeid").ToString()
                ' faktor is read as an integer through CInt.
                If Not (IsDBNull(r.Item("faktor"))) Then config.Faktor = CInt(r.Item("faktor"))
                ' The item's DK is resolved from _newDataConfigCache using the dk name from this
                ' row, the same lookup the MQTT items use.
                _newDataConfigCache.TryGetValue(config.DKName, config.DK)

                retList.Add(config)
            End While
            Return retList
        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' Releases this helper's own connection, command and reader. The caller's connection
            ' and reader are not touched.
            ReleaseSqliteObjects(objDBCommand.Connection, objDBCommand, r)
        End Try
    End Function

#End Region

End Class
