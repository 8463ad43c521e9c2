' Builds one neural network for each active configuration in the host cache and retrains each one
' on a schedule. On load, the module creates the networks and wires each network's
' BackgroundWorker to shared training handlers. It then starts an hourly timer that also fires
' once right away. Each tick checks whether a network's configured interval has passed, records
' and saves the new train date, and starts the worker if it is idle. The worker builds a
' date-aligned matrix from stored values and trains; on completion, the weights and
' standardization data are copied back into the config and saved. Networks and configs are matched
' by name.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Timers

Imports SiMon_NeuralNetwork
Imports SiMon_Classes

Public Class NeuralNetModule
    Inherits SiMonModuleBase

    Private ReadOnly _TrainTimer As New System.Timers.Timer
    ''' <summary>
    ''' Filled only by CopiedLoad. It is read from the timer thread and from worker threads, where
    ''' each handler finds its network by worker identity.
    ''' </summary>
    Private ReadOnly _CachedNeuralNetworks As New ObservableCollection(Of xNet_ANN)


    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)

        Me.ModuleID = SiMonModuleID.NeuralNet
        Me.InitOrderNumber = 19
        Me.SystemName = "[NeuralNet]"

    End Sub

    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property InitOrderNumber As Long
    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()
        Try
            Dim cache As clsCache = HostCacheInstance
            LogInfoForHostStartUpAndPush($"{SystemName} init")

            Me._CachedNeuralNetworks.Clear()
            ' Only configs with IsActive equal to 1 get a network. Inactive ones are never
            ' scheduled.
            For Each TrainConfig In cache.CachedNeuralNetConfig.Where(Function(x) x.IsActive = 1)
                Dim NewNeuralNet = CreateNeuralNetwork(TrainConfig)
                ' All networks share the same two handlers. These handlers tell networks apart by
                ' comparing the sender with each network's TrainingBW.
                AddHandler NewNeuralNet.TrainingBW.DoWork, AddressOf TrainingDoWork
                AddHandler NewNeuralNet.TrainingBW.RunWorkerCompleted, AddressOf TrainingDone
                Me._CachedNeuralNetworks.Add(NewNeuralNet)
            Next

            ' This sets how often the schedule is checked, not the training interval. A network
            ' configured for every 30 minutes still trains at most once per hourly tick.
            Me._TrainTimer.Interval = 3600000  '1 h
            AddHandler Me._TrainTimer.Elapsed, AddressOf OnTrainTimerEvent
            Me._TrainTimer.AutoReset = True
            Me._TrainTimer.Enabled = True
            ' This direct call makes networks that are already due start training at load time
            ' instead of an hour later. The handler ignores both arguments.
            OnTrainTimerEvent(Me._TrainTimer, Nothing)

            LogInfoForHostStartUpAndPush($"{SystemName} done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub OnTrainTimerEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim cache As clsCache = HostCacheInstance

        For Each Net As xNet_ANN In Me._CachedNeuralNetworks
            ' The config is looked up again on every tick, so changes to the interval or last date
            ' in the cache are picked up.
            Dim NetConfig = cache.CachedNeuralNetConfig.FirstOrDefault(Function(x) x.sname = Net.Name)
            If NetConfig Is Nothing Then Continue For
            Dim _LastTrainTime As Date = NetConfig.TrainLastDate
            Dim _interval As Integer = NetConfig.TrainIntervalAmount
            Dim _intervalType As DateInterval = NetConfig.TrainInterval
            ' For example, with an interval of Day and an amount of 7, a last train 8 days ago
            ' gives a next time one day in the past, so training runs. A last train 3 days ago
            ' gives a next time 4 days ahead, so the network is skipped.
            Dim NextTrainTime As Date = DateAdd(_intervalType, _interval, _LastTrainTime)
            If NextTrainTime > Date.Now Then Continue For

            ' The date is stamped and saved before the IsBusy check. A network whose worker is
            ' still busy therefore has its due time pushed forward without a new run.
            NetConfig.TrainLastDate = Date.Now
            cache.xNetDB.schreibeNeuralNetworkTrainTime(NetConfig)

            Dim bw As BackgroundWorker = Net.TrainingBW
            If bw.IsBusy Then Continue For
            bw.RunWorkerAsync()
        Next
    End Sub

    Private Function CreateNeuralNetwork(NeuralNetConfig As clsConfigNeuralNet) As xNet_ANN
        ' The stored weights and standardization values are copied in, so a network resumes from
        ' its last saved training state.
        Dim xNet _
            = New xNet_ANN With {.ID = NeuralNetConfig.ID,
                                 .Name = NeuralNetConfig.sname,
                                 .InputNeuronNames = NeuralNetConfig.InputNeurons,
                                 .InputNeuronTypes = NeuralNetConfig.NeuronTypes,
                                 .HiddenNeuronsCount = NeuralNetConfig.HiddenNeuronsCount,
                                 .Epochs = NeuralNetConfig.Epochs,
                                 .LearningRate = NeuralNetConfig.LearningRate,
                                 .Momentum = NeuralNetConfig.Momentum,
                                 .TrainPercent = NeuralNetConfig.TrainRowPercent,
                                 .WeightsAndBiases = NeuralNetConfig.WeightsAndBiases,
                                 .StandardMeans = NeuralNetConfig.StandardMeans,
                                 .StandardDev = NeuralNetConfig.StandardDev,
                                 .StandardDistinctValues = NeuralNetConfig.StandardDistinctValues,
                                 .DoStandardize = NeuralNetConfig.Standardize}

        Return xNet
    End Function

    ''' <summary>
    ''' InputDK holds config names separated by pipes. The first name is the master: its dates
    ''' define the rows and its values become the target. The function returns False for an empty
    ''' string, an unknown master, missing master values, or when no complete row remains.
    ''' </summary>
    Private Function FetchTrainData(NeuralNet As xNet_ANN, InputDK As String) As Boolean
        Dim cache As clsCache = HostCacheInstance

        If InputDK = "" Then
            Return False
        End If

        Dim TrainDataList As New Collection(Of String())

        Dim InputDKList = InputDK.Split("|")
        Try
            'Zeile 0 der InputMatrix
            Dim MasterDK = InputDKList(0)
            Dim MasterDKObj As clsDataKonfig = Nothing
            If Not cache.NewDKCacheDictionary.TryGetValue(MasterDK, MasterDKObj) Then
                Return False
            End If
            Dim werte As ObservableCollection(Of clsValueDate) = cache.xNetDB.LoadAllWerteByDataKonfig(MasterDKObj.ID)
            If IsNothing(werte) Then
                Return False
            End If
            For Each wert In werte
                ' The array's upper bound is Length, so it has Length+1 slots. For "A|B|C", slot 0
                ' holds the date text, slots 1 and 2 hold B and C, and slot 3 holds A's value as
                ' the target.
                Dim inputmatrixzeile(InputDKList.Length) As String
                inputmatrixzeile(0) = wert.Datum.ToString
                inputmatrixzeile(InputDKList.Length) = wert.WertAsString
                TrainDataList.Add(inputmatrixzeile)
            Next
            'den rest der Matrix aufbauen
            For index = 1 To InputDKList.Length - 1
                Dim inputDKName As String = InputDKList(index)
                Dim inputDKObj As clsDataKonfig = Nothing

                ' An unknown name leaves its column unfilled in every row. The cleanup below then
                ' removes every row.
                If Not cache.NewDKCacheDictionary.TryGetValue(inputDKName, inputDKObj) Then
                    Continue For
                End If

                'Werte der verbleibende Spalten zu den Elementen hinzufügen.
                werte = cache.xNetDB.LoadAllWerteByDataKonfig(inputDKObj.ID)
                For Each Wert As clsValueDate In werte
                    Dim InputMatrixZeile As String() = Nothing
                    Try
                        ' Rows are matched on the exact date text. Values whose date has no master
                        ' row are ignored.
                        InputMatrixZeile = TrainDataList.FirstOrDefault(Function(x) x(0) = Wert.Datum.ToString)
                    Catch ex As Exception

                    End Try
                    If IsNothing(InputMatrixZeile) Then Continue For
                    InputMatrixZeile(index) = Wert.WertAsString
                Next

            Next

        Catch ex As Exception
            LogError(ex)
        End Try

        'Zeilen mit leeren Werten entfernen, da sonst die Matrix ungültig wird
        For index As Integer = TrainDataList.Count - 1 To 0 Step -1
            Dim row = TrainDataList(index)
            Dim hasempty As Boolean = False
            For index2 As Integer = 1 To row.Length - 1
                hasempty = (row(index2) = "")
                If hasempty Then Exit For
            Next
            If hasempty Then TrainDataList.Remove(row)
        Next

        If TrainDataList.Count = 0 Then
            Return False
        Else

            ' Inputs are the first Length columns, including the date text. Each output is a
            ' one-element array from CDbl of the target text, which throws if that text is not
            ' numeric.
            ReDim NeuralNet.dkInputValues(TrainDataList.Count - 1)
            ReDim NeuralNet.outputData(TrainDataList.Count - 1)
            For index = 0 To TrainDataList.Count - 1
                ReDim NeuralNet.dkInputValues(index)(InputDKList.Length - 1)
                For i = 0 To InputDKList.Length - 1
                    NeuralNet.dkInputValues(index)(i) = TrainDataList(index)(i)
                Next
                NeuralNet.outputData(index) = {CDbl(TrainDataList(index)(InputDKList.Length))}
            Next

            Return True
        End If
    End Function

    ''' <summary>
    ''' This runs on the worker's thread. Errors, including a missing network or config, are logged,
    ''' and the completion handler still runs.
    ''' </summary>
    Private Sub TrainingDoWork(sender As Object, e As DoWorkEventArgs)
        Try
            Dim cache As clsCache = HostCacheInstance

            Dim Worker As ComponentModel.BackgroundWorker = sender
            Dim Net = Me._CachedNeuralNetworks.FirstOrDefault(Function(x) x.TrainingBW.Equals(Worker))
            Dim TrainConfig = cache.CachedNeuralNetConfig.FirstOrDefault(Function(x) x.sname = Net.Name)
            Dim GotTrainData As Boolean = FetchTrainData(Net, TrainConfig.InputDK)

            If GotTrainData Then Net.Train()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' This runs after every worker finish, whether or not training happened. If FetchTrainData
    ''' returned False, the network's unchanged values are written back.
    ''' </summary>
    Private Sub TrainingDone(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs)
        Dim cache As clsCache = HostCacheInstance

        Dim Worker As ComponentModel.BackgroundWorker = sender
        Dim Net = Me._CachedNeuralNetworks.FirstOrDefault(Function(x) x.TrainingBW.Equals(Worker))
        If Net Is Nothing Then Exit Sub
        Dim TrainConfig = cache.CachedNeuralNetConfig.FirstOrDefault(Function(x) x.sname = Net.Name)
        If TrainConfig Is Nothing Then Exit Sub

        TrainConfig.WeightsAndBiases = Net.WeightsAndBiases
        TrainConfig.StandardMeans = Net.StandardMeans
        TrainConfig.StandardDev = Net.StandardDev
        TrainConfig.StandardDistinctValues = Net.StandardDistinctValues
        cache.xNetDB.schreibeNeuralNetworkConfigData(TrainConfig)
    End Sub

    Private Sub LogInfo(info As String)
        LogInfoAndPush(info)
    End Sub

    Private Sub LogError(ex As Exception)
        LogErrorAndPush(ex)
    End Sub

#Region "module loading & unloading"

    ''' <summary>
    ''' CopiedLoad runs on the thread pool. The result is always success because CopiedLoad logs its
    ''' own exceptions, and the token is not consulted.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)

        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)

        Return SiMonModuleResult.success
    End Function

#End Region

End Class
