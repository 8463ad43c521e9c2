' Holds one neural network's settings as plain properties: input data configurations and neurons,
' neuron types, hidden-layer size, learning rate, momentum, epochs, the trained weights and
' biases, and the standardization values. All of these are stored as strings or numbers, alongside
' a training schedule. The DevOps members identify a network by sname, and ShallowEquals hands the
' comparison to AreShallowEqual. Of all the properties, only IsActive raises PropertyChanged.
Imports System.ComponentModel

Public Class clsConfigNeuralNet
    Implements INotifyPropertyChanged
    Implements IInputOutput
    Implements IDevOpsChangeable(Of clsConfigNeuralNet)

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sname
    End Function

    ''' <summary>
    ''' Takes only the first value as the new sname. A null or empty array leaves sname unchanged,
    ''' and any further values are ignored.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sname = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.NeuralNet
    End Function

    ''' <summary>
    ''' Returns either OneOf True or an UnequalPropertyValueInfo, whichever AreShallowEqual produces
    ''' for the two network configurations.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigNeuralNet) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigNeuralNet).ShallowEquals
        Return Me.AreShallowEqual(other)
    End Function
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sname)}
    End Function


    Property ID As Integer

    Property sname As String

    Property bez As String

    Property InputDK As String

    Property InputNeurons As String

    Property NeuronTypes As String
    Property HiddenNeuronsCount As Integer

    Property LearningRate As Double

    Property Momentum As Double

    Property Epochs As Integer

    ' BIASES DES NETZES WERDEN MIT IN DEN WEIGHTS GESPEICHERT!!!!
    Property WeightsAndBiases As String

    Property StandardMeans As String

    Property StandardDev As String

    Property StandardDistinctValues As String

    Property Standardize As Boolean

    Private _isActive As Int64
    Property IsActive As Int64
        Get
            Return _isActive
        End Get
        Set(value As Int64)
            _isActive = value
            ' Called with no name, so the event carries a null property name, which data bindings
            ' treat as all properties having changed.
            NotifyPropertyChanged()
        End Set
    End Property
    Property TrainRowPercent As Double
    Property TrainInterval As PortingFromFramework.DateInterval
    Property TrainIntervalAmount As Integer
    Property TrainLastDate As Date
End Class
