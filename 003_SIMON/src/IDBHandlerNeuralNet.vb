' Declares a load of clsConfigNeuralNet entries and three schreibe members that each take a
' clsConfigNeuralNet, two of them named for train time and config data.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerNeuralNet

#Region "NeuralNet"

    Function LoadNeuralNetConfig() As ObservableCollection(Of SiMon_Classes.clsConfigNeuralNet)

    Function schreibeNeuralNetwork(NeuralNet As SiMon_Classes.clsConfigNeuralNet) As Integer
    Function schreibeNeuralNetworkTrainTime(NeuralNet As SiMon_Classes.clsConfigNeuralNet) As Integer
    Function schreibeNeuralNetworkConfigData(NeuralNet As SiMon_Classes.clsConfigNeuralNet) As Integer

#End Region


End Interface
