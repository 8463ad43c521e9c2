' Loads and stores SQL Server configuration for MQTT brokers, neural networks and OPC clients, as
' overrides of SIMON.SQLDBHandlingBase. Each method takes a fresh config connection from
' GetNewSqlConnection, runs parameterised SQL, maps nullable columns onto SiMon_Classes objects,
' and hands connection, command and reader to ReleaseSQLObjects in Finally. Parent rows (brokers,
' OPC clients) are read with one reader while their child address rows are queried over a second
' connection. Each address item is linked to its data configuration through _newDataConfigCache by
' DK name. Errors are logged through modLogWrapperDB, and the method then returns a partial list,
' Nothing or -1.
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework
Imports SiMon_Classes.Functions
Imports GarroDor.DB
Imports CryptoLib.Module_Functions
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "MQTT"
    ''' <summary>
    ''' Builds one clsConfigMQTTBroker per TConfigMQTTBroker row, each with the read and write
    ''' topics from TConfigMQTTRead and TConfigMQTTWrite whose refsname equals the broker's sname.
    ''' Reader0 stays open over the broker rows for the whole loop, so the child queries run through
    ''' Cmd0 on a separate connection. That connection is taken afresh for each broker and released
    ''' after its write query.
    ''' </summary>
    Public Overrides Function readConfigMQTTBroker() As ObservableCollection(Of clsConfigMQTTBroker)
        Dim ret As New ObservableCollection(Of clsConfigMQTTBroker)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Cmd0 As New SqlClient.SqlCommand
        Dim Reader0 As SqlClient.SqlDataReader = Nothing
        Dim Reader1 As SqlClient.SqlDataReader = Nothing

        Try
            Cmd.CommandText = "SELECT * FROM TConfigMQTTBroker"
            Cmd.Parameters.Clear()
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Reader0 = Cmd.ExecuteReader

            Do While Reader0.Read
                Dim Broker As New SiMon_Classes.clsConfigMQTTBroker

                'Konfiguration einlesen
                If Not IsDBNull(Reader0("sname")) Then Broker.SName = Reader0("sname").ToString
                If Not IsDBNull(Reader0("bez")) Then Broker.Bez = Reader0("bez").ToString
                If Not IsDBNull(Reader0("ip")) Then Broker.IPadresse = Reader0("ip").ToString
                ' Port and TLS go through CInt, so these columns must hold values convertible to
                ' Integer; a non-numeric value throws and ends the whole load, keeping only the
                ' brokers already finished.
                If Not IsDBNull(Reader0("port")) Then Broker.Port = CInt(Reader0("port"))
                If Not IsDBNull(Reader0("username")) Then Broker.Username = Reader0("username").ToString
                If Not IsDBNull(Reader0("pass")) Then Broker.Pass = Reader0("pass").ToString
                If Not IsDBNull(Reader0("tls")) Then Broker.TLS = CInt(Reader0("tls"))

                'Read-Adressen einlesen
                Cmd0.CommandText = "SELECT * FROM TConfigMQTTRead WHERE refsname = @sname"
                Cmd0.Parameters.Clear()
                Cmd0.Parameters.AddWithValue("@sname", Broker.SName)
                ' A second connection is needed because Reader0 still occupies Cmd.Connection, and
                ' SqlClient allows only one open reader per connection unless multiple active
                ' result sets are enabled.
                Cmd0.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

                Reader1 = Cmd0.ExecuteReader
                Do While Reader1.Read
                    Dim item As New SiMon_Classes.clsConfigMQTTItem

                    'Konfiguration einlesen
                    If Not IsDBNull(Reader1("Topic")) Then item.Topic = Reader1("Topic").ToString
                    If Not IsDBNull(Reader1("dk")) Then item.DKName = Reader1("dk").ToString
                    ' The result of TryGetValue is ignored, so the item is added whether or not
                    ' its DK name is in the cache, and consumers may see items with no matching
                    ' data configuration.
                    Me._newDataConfigCache.TryGetValue(item.DKName, item.DataKonfig)

                    Broker.ReadAddrs.Add(item)
                Loop
                ' The reader must be closed before Cmd0 is reused for the write query on the same
                ' connection, since that connection can't run another command while a reader is
                ' open on it.
                Reader1.Close()
                Reader1 = Nothing

                'Write-Adressen einlesen
                Cmd0.CommandText = "SELECT * FROM TConfigMQTTWrite WHERE refsname = @sname"
                Cmd0.Parameters.Clear()
                Cmd0.Parameters.AddWithValue("@sname", Broker.SName)

                Reader1 = Cmd0.ExecuteReader
                Do While Reader1.Read
                    Dim item As New SiMon_Classes.clsConfigMQTTItem

                    'Konfiguration einlesen
                    If Not IsDBNull(Reader1("Topic")) Then item.Topic = Reader1("Topic").ToString
                    If Not IsDBNull(Reader1("dk")) Then item.DKName = Reader1("dk").ToString
                    ' Write items are linked to the cache the same way as read items, and they are
                    ' added even when the lookup finds nothing.
                    Me._newDataConfigCache.TryGetValue(item.DKName, item.DataKonfig)

                    Broker.WriteAddrs.Add(item)
                Loop

                Reader1.Close()
                Reader1 = Nothing
                ' Releasing the child connection here, once per broker, keeps at most one child
                ' connection open at a time; the next iteration assigns a new one before its read
                ' query.
                ReleaseSQLObject(Cmd0.Connection)

                ret.Add(Broker)
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ' Both command chains are released here, after a success as after a failure partway
            ' through a broker, so that no reader stays open.
            ReleaseSQLObjects(Cmd.Connection, Cmd, Reader0)
            ReleaseSQLObjects(Cmd0.Connection, Cmd0, Reader1)
        End Try

        ' Returned even after an error. A broker is only added once both of its address lists are
        ' complete, so the caller gets every broker finished before the failure and never Nothing.
        Return ret
    End Function
#End Region

#Region "Neural Net Functions"

    ''' <summary>
    ''' Reads every TNeuralNetworkBase row in id order into a clsConfigNeuralNet, and a NULL column
    ''' leaves that property at the object's default. ID is converted without a NULL check. Any
    ''' conversion failure stops the loop and returns the networks read so far.
    ''' </summary>
    Public Overrides Function LoadNeuralNetConfig() As ObservableCollection(Of clsConfigNeuralNet)
        Dim ret As New ObservableCollection(Of clsConfigNeuralNet)
        Dim Cmd As New SqlClient.SqlCommand
        Dim RDR As SqlClient.SqlDataReader = Nothing

        Try
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "SELECT * FROM TNeuralNetworkBase ORDER BY id"
            Cmd.Parameters.Clear()
            RDR = Cmd.ExecuteReader
            Do While RDR.Read
                Dim NN As New clsConfigNeuralNet

                NN.ID = Convert.ToInt32(RDR("ID"))
                If Not IsDBNull(RDR("sname")) Then NN.sname = RDR("sname").ToString
                If Not IsDBNull(RDR("bez")) Then NN.bez = RDR("bez").ToString
                If Not IsDBNull(RDR("inputdk")) Then NN.InputDK = RDR("inputdk").ToString
                ' InputNeurons, NeuronTypes, the weights and the standardization values are passed
                ' through as text, with no parsing here.
                If Not IsDBNull(RDR("inputneurons")) Then NN.InputNeurons = RDR("inputneurons").ToString
                If Not IsDBNull(RDR("neurontypes")) Then NN.NeuronTypes = RDR("neurontypes").ToString
                If Not IsDBNull(RDR("hiddencount")) Then NN.HiddenNeuronsCount = Convert.ToInt32(RDR("hiddencount"))
                If Not IsDBNull(RDR("learningrate")) Then NN.LearningRate = Convert.ToDouble(RDR("learningrate"))
                If Not IsDBNull(RDR("momentum")) Then NN.Momentum = Convert.ToDouble(RDR("momentum"))
                If Not IsDBNull(RDR("epochs")) Then NN.Epochs = Convert.ToInt32(RDR("epochs"))
                If Not IsDBNull(RDR("weights")) Then NN.WeightsAndBiases = RDR("weights").ToString
                If Not IsDBNull(RDR("stdmeans")) Then NN.StandardMeans = RDR("stdmeans").ToString
                If Not IsDBNull(RDR("stddev")) Then NN.StandardDev = RDR("stddev").ToString
                If Not IsDBNull(RDR("stddistinct")) Then NN.StandardDistinctValues = RDR("stddistinct").ToString
                ' Convert.ToBoolean accepts a bit or any numeric value: 0 gives False and any
                ' other number gives True.
                If Not IsDBNull(RDR("standardize")) Then NN.Standardize = Convert.ToBoolean(RDR("standardize"))
                If Not IsDBNull(RDR("isactive")) Then NN.IsActive = Convert.ToInt32(RDR("isactive"))

                If Not IsDBNull(RDR("trainrowpercent")) Then NN.TrainRowPercent = Convert.ToDouble(RDR("trainrowpercent"))
                ' DirectCast only unboxes the value if it is boxed as the enum's underlying
                ' integer type. For example, an int column holding 2 becomes the DateInterval
                ' member with value 2, while any other stored type throws and ends the load.
                If Not IsDBNull(RDR("traininterval")) Then NN.TrainInterval = DirectCast(RDR("traininterval"), PortingFromFramework.DateInterval)
                If Not IsDBNull(RDR("trainintervalamount")) Then NN.TrainIntervalAmount = Convert.ToInt32(RDR("trainintervalamount"))
                If Not IsDBNull(RDR("trainlastdate")) Then NN.TrainLastDate = Convert.ToDateTime(RDR("trainlastdate"))

                ret.Add(NN)
            Loop
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, RDR)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Inserts the network when ID is zero or negative, and otherwise updates the row with that id.
    ''' An insert returns 1 and stores the new identity back into NeuralNet.ID, so saving the same
    ''' object again becomes an update. An update returns the affected row count, which is 0 if no
    ''' row has that id. Errors return -1.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetwork(ByVal NeuralNet As clsConfigNeuralNet) As Integer
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            If NeuralNet.ID <= 0 Then
                'insert
                Cmd.CommandText = "INSERT INTO TNeuralNetworkBase (sname, bez, inputdk, inputneurons, neurontypes, hiddencount, learningrate, momentum, epochs, weights, stdmeans, stddev, stddistinct, standardize, isactive, trainrowpercent, traininterval, trainintervalamount, trainlastdate) OUTPUT Inserted.ID VALUES (@sname, @bez, @inputdk, @inputneurons, @neurontypes, @hiddencount, @learningrate, @momentum, @epochs, @weights, @stdmeans, @stddev, @stddistinct, @standardize, @isactive, @trainrowpercent, @traininterval, @trainintervalamount, @trainlastdate)"
            Else
                'update
                Cmd.CommandText = "UPDATE TNeuralNetworkBase SET sname=@sname, bez=@bez, inputdk=@inputdk, inputneurons=@inputneurons, neurontypes=@neurontypes, hiddencount=@hiddencount, learningrate=@learningrate, momentum=@momentum, epochs=@epochs, weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct, standardize=@standardize, isactive=@isactive, trainrowpercent=@trainrowpercent, traininterval=@traininterval, trainintervalamount=@trainintervalamount, trainlastdate=@trainlastdate where id=@id"
            End If

            Cmd.Parameters.Clear()

            ' AddWithValue treats a Nothing value as a parameter that was not supplied, so a
            ' string property left as Nothing makes the command fail and the method return -1.
            Cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            Cmd.Parameters.AddWithValue("@bez", NeuralNet.bez)
            Cmd.Parameters.AddWithValue("@inputdk", NeuralNet.InputDK)
            Cmd.Parameters.AddWithValue("@inputneurons", NeuralNet.InputNeurons)
            Cmd.Parameters.AddWithValue("@neurontypes", NeuralNet.NeuronTypes)
            Cmd.Parameters.AddWithValue("@hiddencount", NeuralNet.HiddenNeuronsCount)
            Cmd.Parameters.AddWithValue("@learningrate", NeuralNet.LearningRate)
            Cmd.Parameters.AddWithValue("@momentum", NeuralNet.Momentum)
            Cmd.Parameters.AddWithValue("@epochs", NeuralNet.Epochs)
            Cmd.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            Cmd.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            Cmd.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            Cmd.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)
            Cmd.Parameters.AddWithValue("@standardize", NeuralNet.Standardize)
            Cmd.Parameters.AddWithValue("@isactive", NeuralNet.IsActive)
            Cmd.Parameters.AddWithValue("@trainrowpercent", NeuralNet.TrainRowPercent)
            Cmd.Parameters.AddWithValue("@traininterval", NeuralNet.TrainInterval)
            Cmd.Parameters.AddWithValue("@trainintervalamount", NeuralNet.TrainIntervalAmount)
            Cmd.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)
            ' @id is added in both branches, but only the UPDATE text references it.
            Cmd.Parameters.AddWithValue("@id", NeuralNet.ID)

            If NeuralNet.ID <= 0 Then
                'Insert
                NeuralNet.ID = Convert.ToInt32(Cmd.ExecuteScalar)
                Return 1
            Else
                'Update
                Return Cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Writes only trainlastdate and matches rows by sname rather than id, so every row sharing
    ''' that sname is updated and the return value is that row count. A return of 0 means no row
    ''' matched, and -1 means an error.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkTrainTime(ByVal NeuralNet As clsConfigNeuralNet) As Integer
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "UPDATE TNeuralNetworkBase SET trainlastdate=@trainlastdate where sname=@sname"

            Cmd.Parameters.Clear()

            Cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            Cmd.Parameters.AddWithValue("@trainlastdate", NeuralNet.TrainLastDate)

            'Update
            Return Cmd.ExecuteNonQuery()

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Writes only the trained weights and the standardization strings, again matching rows by
    ''' sname. Training parameters and trainlastdate are left untouched, and the return values
    ''' follow the same 0, count and -1 pattern as the train-time update.
    ''' </summary>
    Public Overrides Function schreibeNeuralNetworkConfigData(ByVal NeuralNet As clsConfigNeuralNet) As Integer
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Cmd.CommandText = "UPDATE TNeuralNetworkBase SET weights=@weights, stdmeans=@stdmeans, stddev=@stddev, stddistinct=@stddistinct where sname=@sname"

            Cmd.Parameters.Clear()

            Cmd.Parameters.AddWithValue("@sname", NeuralNet.sname)
            Cmd.Parameters.AddWithValue("@weights", NeuralNet.WeightsAndBiases)
            Cmd.Parameters.AddWithValue("@stdmeans", NeuralNet.StandardMeans)
            Cmd.Parameters.AddWithValue("@stddev", NeuralNet.StandardDev)
            Cmd.Parameters.AddWithValue("@stddistinct", NeuralNet.StandardDistinctValues)

            'Update
            Return Cmd.ExecuteNonQuery()

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, Nothing)
        End Try

    End Function

#End Region

#Region "OPC Client"

    ''' <summary>
    ''' Builds one clsConfigOPCClient per TConfigOPCClient row in id order and fills its read and
    ''' write address lists from two helper queries keyed by the client's sname, which run while
    ''' this method's reader is still open. On any exception it returns Nothing rather than a
    ''' partial list, so callers must handle Nothing.
    ''' </summary>
    Public Overrides Function readConfigOPCClient() As ObservableCollection(Of clsConfigOPCClient)
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim ret As New ObservableCollection(Of SiMon_Classes.clsConfigOPCClient)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cmd.CommandText = "SELECT * FROM TConfigOPCClient ORDER BY id"
            Cmd.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
            Cmd.Parameters.Clear()
            Reader = Cmd.ExecuteReader

            Do While Reader.Read

                Dim con As New clsConfigOPCClient

                If Not IsDBNull(Reader("sname")) Then con.SName = Reader("sname").ToString
                If Not IsDBNull(Reader("bez")) Then con.Bez = Reader("bez").ToString
                If Not IsDBNull(Reader("endpoint")) Then con.EndPoint = Reader("endpoint").ToString
                If Not IsDBNull(Reader("interval")) Then con.Interval = CInt(Reader("interval"))
                If Not IsDBNull(Reader("active")) Then con.Aktiv = CInt(Reader("active"))

                ' readConfigOPCClientReadAdd opens its own connection, which lets it query while
                ' Reader keeps this connection busy. If it fails it returns Nothing, and ReadAddrs
                ' is set to Nothing for that client without stopping the loop.
                con.ReadAddrs = readConfigOPCClientReadAdd(con.SName)
                con.WriteAddrs = readConfigOPCClientWriteAdd(con.SName)

                ret.Add(con)

            Loop

            ' A Return inside Try still runs the Finally block first, so the connection and reader
            ' are released before the caller receives the list.
            Return ret

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, Reader)
        End Try

    End Function

    ''' <summary>
    ''' Returns the read addresses of one OPC client, meaning the rows of TConfigOPCClientReadAdd
    ''' whose refsname equals the given name, each linked to its data configuration from
    ''' _newDataConfigCache. An empty list means no rows matched, and Nothing means the query or a
    ''' conversion failed.
    ''' </summary>
    Public Overrides Function readConfigOPCClientReadAdd(refsname As String) As ObservableCollection(Of clsConfigOPCClientItem)
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim ret As New ObservableCollection(Of clsConfigOPCClientItem)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Cmd.CommandText = "SELECT * FROM TConfigOPCClientReadAdd WHERE refsname = @sname"
            Cmd.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@sname", refsname)
            Reader = Cmd.ExecuteReader

            Do While Reader.Read

                Dim con As New clsConfigOPCClientItem

                If Not IsDBNull(Reader("refsname")) Then con.RefSName = Reader("refsname").ToString
                If Not IsDBNull(Reader("dk")) Then con.DKName = Reader("dk").ToString
                If Not IsDBNull(Reader("nodeid")) Then con.NodeID = Reader("nodeid").ToString
                ' If the faktor column holds a fraction, CInt rounds it to the nearest integer
                ' with halves going to the even number, so 2.5 becomes 2 and 3.5 becomes 4.
                If Not IsDBNull(Reader("faktor")) Then con.Faktor = CInt(Reader("faktor"))

                ' As with the MQTT items, the result of TryGetValue is ignored, so an item is
                ' added even when its DK name has no cached configuration.
                Me._newDataConfigCache.TryGetValue(con.DKName, con.DK)

                ret.Add(con)

            Loop

            Return ret

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(Cmd.Connection, Cmd, Reader)
        End Try

    End Function

#End Region


End Class
