''' <summary>
''' This class contains the actual Diagram data for one DK
''' </summary>
''' <remarks>It's a class, because reference types on the heap are far better than structs, because they are not copied while setting new values in a dictionary </remarks>
Public Class clsDKDiagramData

    Public ReadOnly DKSName As String
    Public ReadOnly DK As SiMon_Classes.clsDataKonfig

    ''' <summary>
    ''' key    = diagram SettingsHash - This hash stores only the number of values and time settings (interval, number of intervals, sliding window)
    ''' values = clsDiagramData - the actual data for the diagram with 'min'/'max' time information
    ''' </summary>
    Public ReadOnly DiagramHashData As Dictionary(Of Integer, clsDiagramDataRange)
    ''' <summary>
    ''' Every method here takes this lock before touching DiagramHashData. Code that uses the public
    ''' field directly does not take it.
    ''' </summary>
    Private ReadOnly _DataLock As New Object

    Public Sub New(dk As SiMon_Classes.clsDataKonfig)
        Me.DK = dk
        ' The name is copied once at construction, so a later change of dk.sName does not show up
        ' in DKSName.
        DKSName = dk.sName 'DK.sName is not a DP
        DiagramHashData = New Dictionary(Of Integer, clsDiagramDataRange)
    End Sub

    ''' <summary>
    ''' Replaces the loaded range data of a specific diagram 
    ''' Preloading a new range of data needs to be copied (the use case is that there is other data needed than the diagram is currently loading)
    ''' </summary>
    ''' <param name="diagram">The diagram from which the internal hash code and the settings of the diagram will be used</param>
    ''' <param name="newData">the data</param>
    ''' <param name="fromDate">optional min date - could be simply DateTime.MinValue</param>
    ''' <param name="toDate">optional max date - could be simply DateTime.MaxValue</param>
    ''' <remarks>If this is too slow, maybe consider sorting the data within this method - now all queries will return the data sorted</remarks>
    Public Sub ReplaceDataItems(diagram As simonDiagramm2, newData As List(Of SiMon_Classes.clsValueDate), Optional fromDate As DateTime? = Nothing, Optional toDate As DateTime? = Nothing)
        Try
            ' A given fromDate is used as it is, even if newData reaches further back. With empty
            ' newData and no dates, the range becomes MinValue..MaxValue.
            Dim minDate As DateTime = If(fromDate, GetMinDate(newData))
            Dim maxDate As DateTime = If(toDate, GetMaxDate(newData))
            ' newData is stored by reference, not copied, and is sorted in place. The caller's
            ' list gets reordered, and any later change to it shows up in this range.
            Dim diagramData As New clsDiagramDataRange(minDate, maxDate, newData, True)

            ' Diagrams with equal SettingsHash share one entry, so replacing data for one replaces
            ' it for all of them.
            Dim hc As Integer = diagram.DiagramSettings.SettingsHash ' DP
            SyncLock _DataLock
                If DiagramHashData.ContainsKey(hc) Then
                    DiagramHashData(hc) = diagramData
                Else
                    DiagramHashData.Add(hc, diagramData)
                End If
            End SyncLock
        Catch ex As Exception
            ' The exception is logged and not rethrown. The dictionary is written last, so on
            ' failure the previous range for this hash stays.
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the loaded range data of a specific diagram - it tries to append only if the data is not currently in the diagram
    ''' </summary>
    ''' <param name="diagram">The diagram from which the internal hash code and the settings of the diagram will be used</param>
    ''' <param name="newData">the new data - if there are duplicates, it should still run, because Distinct! tries to prevent duplicates </param>
    ''' <param name="fromDate">optional fromDate for which we need the data for - if null, it calculates the minDate from the currently loaded and new data</param>
    ''' <param name="toDate">optional toDate for which we need the data for - if null, it calculates the maxDate from the currently loaded and new data</param>
    ''' <remarks>This method is useful for updating the data in updating/sliding window diagrams, that already have at least one point. And fromDate wants to be lower than the first Datedata point or toDate wants to be higher than the last data point - so we can add the datapoints</remarks>
    Public Sub UpdateDataItems(diagram As simonDiagramm2, newData As List(Of SiMon_Classes.clsValueDate), Optional fromDate As DateTime? = Nothing, Optional toDate As DateTime? = Nothing)
        ' Unlike ReplaceDataItems, there is no Try here, so exceptions reach the caller.
        Dim hc As Integer = diagram.DiagramSettings.SettingsHash ' DP
        SyncLock _DataLock
            Dim minDate As DateTime
            Dim maxDate As DateTime
            Dim diagramData As clsDiagramDataRange = Nothing

            If DiagramHashData.ContainsKey(hc) Then
                'DiagramData is existent, so we add the data if it is in the range (minDate and maxDate)
                Dim currentDiagramData = DiagramHashData(hc)

                'Bring the currently dataset and the new data set together to calculate min and max
                Dim tmp As New List(Of SiMon_Classes.clsValueDate)
                ' tmp is a new list, so neither the stored Data nor newData is changed by the
                ' merge.
                tmp.AddRange(currentDiagramData.Data)
                tmp.AddRange(newData)

                ' A missing bound comes from the merged points. For example, stored 10:00-10:05
                ' plus new 10:06 gives 10:00-10:06.
                minDate = If(fromDate, GetMinDate(tmp))
                maxDate = If(toDate, GetMaxDate(tmp))

                ' Only bounds that were passed in filter anything. A computed bound is tmp's own
                ' min or max, so it would drop nothing. The lambdas run when ToList is called,
                ' which is still inside the lock.
                Dim filteredData = If(fromDate Is Nothing, tmp, tmp.Where(Function(x) minDate <= x.Datum)) 'Filter fromDate
                filteredData = If(toDate Is Nothing, filteredData, filteredData.Where(Function(x) x.Datum <= maxDate)) 'Filter toDate
                filteredData = filteredData.GroupBy(Function(x) x.Datum).Select(Function(g) g.First()) 'Distinct by Datum, stored point wins

                diagramData = New clsDiagramDataRange(minDate, maxDate, filteredData.ToList, True)
                ' A new range object replaces the old one. A range obtained earlier from
                ' GetDataRange keeps the old list.
                DiagramHashData(hc) = diagramData

            Else
                'DiagramData does not exist, so we set the data and explicitly set a new hash, because of the readonly keyword
                minDate = If(fromDate, GetMinDate(newData))
                maxDate = If(toDate, GetMaxDate(newData))

                ' As in ReplaceDataItems, newData is kept by reference and sorted in place.
                diagramData = New clsDiagramDataRange(minDate, maxDate, newData, True)
                DiagramHashData.Add(hc, diagramData)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a new datapoint to the data for a specific diagram 
    ''' </summary>
    ''' <param name="diagram">the diagram - from which the DiagramHash gets calculated</param>
    ''' <param name="dataItem">the data which will be added</param>
    ''' <remarks></remarks>
    Public Sub AddSingleDataItem(diagram As simonDiagramm2, dataItem As SiMon_Classes.clsValueDate)
        SyncLock _DataLock
            Dim hc As Integer = diagram.DiagramSettings.SettingsHash
            If DiagramHashData.ContainsKey(hc) Then
                Dim diagramData = DiagramHashData(hc)
                ' The point is appended without sorting and without updating the range. If it is
                ' older than the last point, Data is out of order, and FromDate/ToDate keep their
                ' old values.
                diagramData.AddData(dataItem, False, False)
            Else
                ' A first single point gets the open range MinValue..MaxValue, not its own
                ' timestamp.
                Dim newDiagramData As New clsDiagramDataRange(DateTime.MinValue, DateTime.MaxValue, New List(Of SiMon_Classes.clsValueDate) From {dataItem}, False)
                DiagramHashData(hc) = newDiagramData
            End If
        End SyncLock
    End Sub

    Public Function GetData(diagram As simonDiagramm2) As List(Of SiMon_Classes.clsValueDate)
        SyncLock _DataLock
            Dim hc As Integer = diagram.DiagramSettings.SettingsHash
            If DiagramHashData.ContainsKey(hc) Then
                ' This returns the stored list itself. The lock covers only the lookup; what the
                ' caller does with the list afterwards happens outside it.
                Return DiagramHashData(hc).Data
            Else
                ' This list is not stored, so adding to it does not change the cache.
                Return New List(Of SiMon_Classes.clsValueDate)
            End If
        End SyncLock
    End Function

    Public Function GetDataRange(diagram As simonDiagramm2) As clsDiagramDataRange
        SyncLock _DataLock
            Dim hc As Integer = diagram.DiagramSettings.SettingsHash
            If DiagramHashData.ContainsKey(hc) Then
                Return DiagramHashData(hc)
            Else
                ' Callers must handle Nothing for an unknown hash.
                Return Nothing
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Resets all old data - for DKs which needs to have a 'normal' timewindow (loading data up until clearDataUpUntil - but NOT MORE)
    ''' </summary>
    ''' <param name="diagram">The diagram for which the old data will be reset - note: we need the diagram settingshash to access the data</param>
    ''' <param name="clearDataUpUntil"></param>
    ''' <remarks></remarks>
    Public Sub ClearOldDataForDiagram(ByVal diagram As simonDiagramm2, clearDataUpUntil As DateTime)
        Dim hc As Integer = diagram.DiagramSettings.SettingsHash
        SyncLock _DataLock
            'First: Extract curr data
            Dim currDiagramData As clsDiagramDataRange = Nothing
            If Not DiagramHashData.TryGetValue(hc, currDiagramData) Then
                Logging.LogInfo($"Tried to clean old data, but could not find any data for diagram {hc} for dk {DKSName}")
                Return
            End If

            Dim currData = currDiagramData.Data
            ' Points at exactly clearDataUpUntil are kept, because the lower bound is inclusive.
            Dim updateDiagramData = ApplyRangeFilter(currData, fromDate:=clearDataUpUntil)
            ' FromDate becomes the cutoff even if the first remaining point is later. If nothing
            ' remains, GetMaxDate makes ToDate MaxValue.
            Dim _minDate As DateTime = clearDataUpUntil
            Dim _maxDate As DateTime = GetMaxDate(updateDiagramData)
            ' No sort is needed: Where keeps the order of the old list.
            DiagramHashData(hc) = New clsDiagramDataRange(_minDate, _maxDate, updateDiagramData, False)
        End SyncLock
    End Sub

    Public Sub ClearOldDataForEachDiagram(ByVal clearDataUpUntil As Date)
        SyncLock _DataLock
            For Each item In DiagramHashData.ToList()
                Dim diagramKey = item.Key
                Dim diagramValue = item.Value
                Dim data = diagramValue.Data

                ' Same rule as ClearOldDataForDiagram, applied to every settings hash of this DK.
                Dim updateDiagramData = ApplyRangeFilter(data, fromDate:=clearDataUpUntil)
                Dim _minDate As DateTime = clearDataUpUntil
                Dim _maxDate As DateTime = GetMaxDate(updateDiagramData)
                DiagramHashData(diagramKey) = New clsDiagramDataRange(_minDate, _maxDate, updateDiagramData, False)
            Next
        End SyncLock
    End Sub

    Public Sub ClearAllData()
        SyncLock _DataLock
            DiagramHashData.Clear()
        End SyncLock
    End Sub

    Public Sub ClearDataForHash(ByVal hashValue As Integer)
        SyncLock _DataLock
            ' An unknown hash is ignored.
            If DiagramHashData.ContainsKey(hashValue) Then
                DiagramHashData.Remove(hashValue)
            End If
        End SyncLock
    End Sub

#Region "Helper*"

    Private Function GetMinDate(itemList As List(Of SiMon_Classes.clsValueDate)) As Date
        ' An empty or Nothing list gives MinValue, an open start, because Min would throw on an
        ' empty sequence.
        If itemList Is Nothing OrElse itemList.Count = 0 Then Return Date.MinValue
        Return itemList.Min(Function(x As SiMon_Classes.clsValueDate) x.Datum) ' With .datum
    End Function

    Private Function GetMaxDate(itemList As List(Of SiMon_Classes.clsValueDate)) As Date
        ' An empty or Nothing list gives MaxValue, an open end, because Max would throw on an
        ' empty sequence.
        If itemList Is Nothing OrElse itemList.Count = 0 Then Return Date.MaxValue
        Dim tmp = itemList.Max(Function(x As SiMon_Classes.clsValueDate) x.Datum) ' With .datum
        Return tmp
    End Function

    Private Function ApplyRangeFilter(data As List(Of SiMon_Classes.clsValueDate), Optional fromDate As DateTime? = Nothing, Optional toDate As DateTime? = Nothing) As List(Of SiMon_Classes.clsValueDate)
        ' Both bounds are inclusive, and a missing bound is open. The result is always a new list;
        ' the source is not changed.
        Return data.Where(Function(x) (If(fromDate, Date.MinValue) <= x.Datum AndAlso x.Datum <= If(toDate, Date.MaxValue))).ToList
    End Function

#End Region

End Class
