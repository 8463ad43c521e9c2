' Holds a list of clsValueDate points together with the FromDate/ToDate range they cover. The
' constructor fixes the range, and afterwards it changes only when an AddData call asks for a
' recalculation from the stored points. Sorting by Datum likewise happens only on request.
Imports SiMon_Classes

Public Class clsDiagramDataRange
    ''' <summary>
    ''' The caller's list is kept rather than copied, so AddData also grows the list that was passed
    ''' to the constructor.
    ''' </summary>
    Public ReadOnly Data As List(Of clsValueDate)

    Public CurrentlyInUse As Boolean = False

    Private _FromDate As DateTime
    Public Property FromDate As DateTime
        Get
            Return _FromDate
        End Get
        Private Set(value As DateTime)
            _FromDate = value
        End Set
    End Property

    Private _ToDate As DateTime
    Public Property ToDate As DateTime
        Get
            Return _ToDate
        End Get
        Private Set(value As DateTime)
            _ToDate = value
        End Set
    End Property

    Public Sub New(fromDate As DateTime, toDate As DateTime, data As List(Of clsValueDate), Optional orderData As Boolean = False)
        Me.FromDate = fromDate
        Me.ToDate = toDate
        Me.Data = data
        If orderData Then SortData()
    End Sub

    Public Sub AddData(data As List(Of clsValueDate), Optional updateRange As Boolean = False, Optional orderData As Boolean = False)
        Me.Data.AddRange(data)
        If orderData Then SortData()
        If updateRange Then RecalculateRange()
    End Sub

    Public Sub AddData(dataItem As clsValueDate, Optional updateRange As Boolean = False, Optional orderData As Boolean = False)
        Me.Data.Add(dataItem)
        If orderData Then SortData()
        If updateRange Then RecalculateRange()
    End Sub

    Private Sub SortData()
        Data.Sort(Function(x, y) x.Datum.CompareTo(y.Datum))
    End Sub

    ''' <summary>
    ''' Replaces the range with the earliest and latest Datum actually stored, so it can shrink as
    ''' well as grow; the list must not be empty.
    ''' </summary>
    Private Sub RecalculateRange()
        FromDate = Data.Min(Function(x) x.Datum)
        ToDate = Data.Max(Function(x) x.Datum)
    End Sub

End Class
