' Keeps a named set of hourly values: the raw Calculations text, a parsed and a calculated Double
' matrix that are kept only in memory, and the calculation interval, mode and
' automatic-calculation setting. Only some setters raise PropertyChanged, each with a null
' property name. The conversion methods read one row of CalculatedValues at a time and turn its
' columns into clsValueDate items stamped hour by hour from 1 January 2000, as either a
' ConcurrentQueue or an ObservableCollection. LastgangToValueTimeQueueComplete repeats this for
' every row. For IDevOpsChangeable, SName alone identifies the record, and the record reports the
' Lastgang save type.
Imports System.Collections.Concurrent
Imports System.ComponentModel

Public Class clsLastgang
    Implements IDevOpsChangeable(Of clsLastgang), INotifyPropertyChanged

    Public Enum CalculationMode
        SevenDays24HoursPerWeek = 0
        ThreeDays24HoursPerWeek = 1
        OneDay24HoursPerWeek = 2
    End Enum

    Public Enum AutoCalcType
        Manual = 0
        Weekly = 1
        Monthly = 2
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every caller omits the argument, so PropertyName is Nothing, which INotifyPropertyChanged
    ''' listeners conventionally read as "all properties changed". Only Calculations,
    ''' LastValueUpdate, CalcIntervalBegin, CalcIntervalEnd and AutoCalc call this; the setters of
    ''' ID, SName, RefSName, Bez, CalcMode and the matrices raise no event.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
        End Set
    End Property

    Private _sName As String
    Public Property SName() As String
        Get
            Return _sName
        End Get
        Set(ByVal value As String)
            _sName = value
        End Set
    End Property

    Private _refsName As String
    ''' <summary>
    ''' Das Feld muss mit dem SName eines anderen Elements übereinstimmen. 
    ''' Wenn das Element, auf welches verwiesen wird, aber selbst wieder auf ein anderes Element veweist, so wird der Verweis durch geschleift.
    ''' </summary>
    ''' <returns></returns>
    Public Property RefSName() As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
        End Set
    End Property

    Private _bez As String
    Public Property Bez() As String
        Get
            Return _bez
        End Get
        Set(ByVal value As String)
            _bez = value
        End Set
    End Property

    Private _calculations As String
    <FormattedProperty(FormatPropertyType.DoubleSemicolonSeparatedValues)>
    Public Property Calculations() As String
        Get
            Return _calculations
        End Get
        Set(value As String)
            _calculations = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Excluded from XML, System.Text.Json and Newtonsoft serialization, so it exists only in
    ''' memory and is not written by those serializers.
    ''' </summary>
    Private _parsedValues(,) As Double
    <MemoryColumn>
    <System.Xml.Serialization.XmlIgnore()>
    <Text.Json.Serialization.JsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ParsedValues() As Double(,)
        Get
            Return _parsedValues
        End Get
        Set(value As Double(,))
            _parsedValues = value
        End Set
    End Property

    ''' <summary>
    ''' The conversion methods below treat the first dimension as the row chosen by their index
    ''' argument and the second as consecutive hourly slots. Like ParsedValues, it is excluded from
    ''' all three serializers.
    ''' </summary>
    Private _calculatedValues(,) As Double
    ''' <summary>
    ''' Matrix 
    ''' </summary>
    ''' <returns></returns>
    <MemoryColumn>
    <System.Xml.Serialization.XmlIgnore()>
    <Text.Json.Serialization.JsonIgnore()>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property CalculatedValues() As Double(,)
        Get
            Return _calculatedValues
        End Get
        Set(value As Double(,))
            _calculatedValues = value
        End Set
    End Property

    Private _lastValueUpdate As Date
    Public Property LastValueUpdate() As Date
        Get
            Return _lastValueUpdate
        End Get
        Set(value As Date)
            _lastValueUpdate = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _calcIntervalBegin As Date
    Public Property CalcIntervalBegin() As Date
        Get
            Return _calcIntervalBegin
        End Get
        Set(value As Date)
            _calcIntervalBegin = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _calcIntervalEnd As Date
    Public Property CalcIntervalEnd() As Date
        Get
            Return _calcIntervalEnd
        End Get
        Set(value As Date)
            _calcIntervalEnd = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _autoCalc As AutoCalcType
    Public Property AutoCalc() As AutoCalcType
        Get
            Return _autoCalc
        End Get
        Set(value As AutoCalcType)
            _autoCalc = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _calcMode As CalculationMode
    Public Property CalcMode() As CalculationMode
        Get
            Return _calcMode
        End Get
        Set(value As CalculationMode)
            _calcMode = value
        End Set
    End Property

    ''' <summary>
    ''' Produces one queue per index of the first dimension, in order, by calling
    ''' LastgangToValueTimeQueue. For example, a 3×168 matrix yields three queues of 168 items each.
    ''' A one-dimensional array of length 5 yields five empty queues, because the per-row method
    ''' rejects rank 1. On an exception, the error is logged and the list built so far is returned.
    ''' </summary>
    Public Function LastgangToValueTimeQueueComplete() As List(Of ConcurrentQueue(Of clsValueDate))
        Dim tmpList = New List(Of ConcurrentQueue(Of clsValueDate))
        Try
            If CalculatedValues Is Nothing Then Return tmpList
            Dim maxIndex = CalculatedValues.GetUpperBound(0)
            For idx = 0 To maxIndex
                Dim tmp = LastgangToValueTimeQueue(idx)
                tmpList.Add(tmp)
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return tmpList
    End Function

    ''' <summary>
    ''' A null matrix or an index above the first upper bound returns an empty queue. A negative
    ''' index passes both checks and fails on the first element access. That exception is logged,
    ''' and the still-empty queue is returned.
    ''' </summary>
    Public Function LastgangToValueTimeQueue(index As Integer) As ConcurrentQueue(Of clsValueDate)
        Dim tmpQueue As New ConcurrentQueue(Of clsValueDate)
        ' The timestamps are synthetic offsets from this fixed midnight and do not come from
        ' LastValueUpdate or the calculation interval. Column 25 becomes 2 January 2000 01:00.
        Dim tmpDate As New System.DateTime(2000, 1, 1)
        Try
            If CalculatedValues Is Nothing Then Return tmpQueue
            ' The rank test must come before the two-index access. OrElse skips GetUpperBound(0)
            ' only when the array has rank 1 or less.
            If CalculatedValues.Rank <= 1 OrElse CalculatedValues.GetUpperBound(0) < index Then Return tmpQueue
            Dim maxIndex = CalculatedValues.GetUpperBound(1)
            For idx = 0 To maxIndex
                Dim tmp = New clsValueDate With {.Datum = tmpDate.AddHours(idx), .WertNumeric = CalculatedValues(index, idx)}
                tmpQueue.Enqueue(tmp)
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return tmpQueue
    End Function

    ''' <summary>
    ''' Same row-to-hour mapping and guards as LastgangToValueTimeQueue, but fills an
    ''' ObservableCollection, so any change to the mapping must be made in both methods.
    ''' </summary>
    Public Function LastgangToValueTimeCollection(index As Integer) As System.Collections.ObjectModel.ObservableCollection(Of clsValueDate)
        Dim tmpCollection = New System.Collections.ObjectModel.ObservableCollection(Of clsValueDate)
        Dim tmpDate As New System.DateTime(2000, 1, 1)
        Try
            If CalculatedValues Is Nothing Then Return tmpCollection
            If CalculatedValues.Rank <= 1 OrElse CalculatedValues.GetUpperBound(0) < index Then Return tmpCollection
            Dim maxIndex = CalculatedValues.GetUpperBound(1)
            For idx = 0 To maxIndex
                Dim tmp = New clsValueDate With {.Datum = tmpDate.AddHours(idx), .WertNumeric = CalculatedValues(index, idx)}
                tmpCollection.Add(tmp)
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return tmpCollection
    End Function

    ''' <summary>
    ''' Identity is SName alone, matching GetIdentifierProperties; changing one requires changing
    ''' the other.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return SName
    End Function

    ''' <summary>
    ''' Nimmmt in values die identifierValues entgegen und setzt daraus die Instanz eindeutig zusammen (überführt in den Item-Zustand)
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    ''' <summary>
    ''' The result is either True or an UnequalPropertyValueInfo, whichever ShallowCompareHelper
    ''' produces for the two instances.
    ''' </summary>
    Public Function ShallowEquals(other As clsLastgang) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsLastgang).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Lastgang
    End Function

    ''' <summary>
    ''' Lists only SName, the same single property that GetIdentifier returns.
    ''' </summary>
    Public Function GetIdentifierProperties() As System.Collections.Generic.IEnumerable(Of System.String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(SName)}
    End Function
End Class
