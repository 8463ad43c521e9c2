''' <summary>
''' Maps four write flags to one of eleven write delegates through a sixteen-row table built in the
''' constructor, one row for each combination of history, lastvalue, onlyonchange and
''' revisionssicher. GetCorrectDelegate looks up the row whose four flags all match and returns its
''' delegate. WriteActionCollection is unrelated to the table; it only truncates oversized
''' last-value strings in place.
''' </summary>
Public Class WriteDecisionTree

    ''' <summary>
    ''' One table row: four flags plus the delegate to return. The constructor's isconfig argument
    ''' is accepted but never stored, so it plays no part in the lookup.
    ''' </summary>
    Private Structure structMatrix
        Public ResultDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
        Public history As Boolean
        Public lastvalue As Boolean
        Public onlyonchange As Boolean
        Public revisionssicher As Boolean

        Public Sub New(history As Boolean, lastvalue As Boolean, onlyonchange As Boolean, revisionssicher As Boolean, isconfig As Boolean, resultDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType)
            Me.history = history
            Me.lastvalue = lastvalue
            Me.onlyonchange = onlyonchange
            Me.revisionssicher = revisionssicher
            Me.ResultDelegate = resultDelegate
        End Sub
    End Structure

    Public NoWriteDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteHistoryDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteHistoryOnlyIfDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteHistoryOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteHistoryOnlyIfValueChangeAndDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueAndHistoryDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueHistoryOnlyIfDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueAndHistoryOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
    Public WriteLastValueOnlyIfValueChangeAndHistoryOnlyIfValueChangeAndDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType

    ''' <summary>
    ''' Filled by GenerateMatrix with one row per flag combination.
    ''' </summary>
    Private FullMatrix As New List(Of structMatrix)

    Public Sub New(noWriteDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeHistoryDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeHistoryOnlyIfDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeHistoryOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeHistoryOnlyIfValueChangeAndDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueAndHistoryDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueHistoryOnlyIfDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueAndHistoryOnlyIfValueChangeDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType,
                    writeLastValueOnlyIfValueChangeAndHistoryOnlyIfValueChangeAndDateNotInDBDelegate As SiMon_Classes.clsDataKonfig.DelegateCheckNoType)
        Me.NoWriteDelegate = noWriteDelegate
        Me.WriteLastValueDelegate = writeLastValueDelegate
        Me.WriteLastValueOnlyIfValueChangeDelegate = writeLastValueOnlyIfValueChangeDelegate
        Me.WriteHistoryDelegate = writeHistoryDelegate
        Me.WriteHistoryOnlyIfDateNotInDBDelegate = writeHistoryOnlyIfDateNotInDBDelegate
        Me.WriteHistoryOnlyIfValueChangeDelegate = writeHistoryOnlyIfValueChangeDelegate
        Me.WriteHistoryOnlyIfValueChangeAndDateNotInDBDelegate = writeHistoryOnlyIfValueChangeAndDateNotInDBDelegate
        Me.WriteLastValueAndHistoryDelegate = writeLastValueAndHistoryDelegate
        Me.WriteLastValueHistoryOnlyIfDateNotInDBDelegate = writeLastValueHistoryOnlyIfDateNotInDBDelegate
        Me.WriteLastValueAndHistoryOnlyIfValueChangeDelegate = writeLastValueAndHistoryOnlyIfValueChangeDelegate
        Me.WriteLastValueOnlyIfValueChangeAndHistoryOnlyIfValueChangeAndDateNotInDBDelegate = writeLastValueOnlyIfValueChangeAndHistoryOnlyIfValueChangeAndDateNotInDBDelegate
        ' GenerateMatrix copies the delegate fields' current values into the rows, so it must run
        ' after they are assigned. Reassigning a public delegate field later does not change the
        ' table.
        GenerateMatrix()
    End Sub

    Public Function GetCorrectDelegate(history As Boolean,
                                       lastvalue As Boolean,
                                       onlyonchange As Boolean,
                                       revisionssicher As Boolean) As SiMon_Classes.clsDataKonfig.DelegateCheckNoType
        ' The sixteen rows cover every flag combination, so Find always matches. For example,
        ' history True, lastvalue False, onlyonchange True and revisionssicher False selects the
        ' row returning WriteHistoryOnlyIfValueChangeDelegate. If no row matched, Find would
        ' return a default structure whose ResultDelegate is Nothing.
        Dim foundFullMatrixItem As structMatrix = FullMatrix.Find(Function(x) x.history = history AndAlso
                                                                      x.lastvalue = lastvalue AndAlso
                                                                      x.onlyonchange = onlyonchange AndAlso
                                                                      x.revisionssicher = revisionssicher)

        GetCorrectDelegate = foundFullMatrixItem.ResultDelegate
    End Function

    Private Sub GenerateMatrix()
        ' Clearing first keeps the table at sixteen rows if this runs again.
        FullMatrix.Clear()

        ' With neither history nor lastvalue set, nothing is written, whatever the other two flags
        ' are.
        FullMatrix.Add(New structMatrix(False, False, False, False, False, NoWriteDelegate))
        FullMatrix.Add(New structMatrix(False, False, False, True, False, NoWriteDelegate))
        FullMatrix.Add(New structMatrix(False, False, True, False, False, NoWriteDelegate))
        FullMatrix.Add(New structMatrix(False, False, True, True, False, NoWriteDelegate))

        ' With lastvalue alone, revisionssicher has no effect; only onlyonchange chooses between
        ' the two last-value delegates.
        FullMatrix.Add(New structMatrix(False, True, False, False, False, WriteLastValueDelegate))
        FullMatrix.Add(New structMatrix(False, True, False, True, False, WriteLastValueDelegate))
        FullMatrix.Add(New structMatrix(False, True, True, False, False, WriteLastValueOnlyIfValueChangeDelegate))
        FullMatrix.Add(New structMatrix(False, True, True, True, False, WriteLastValueOnlyIfValueChangeDelegate))

        ' With history alone, revisionssicher selects the DateNotInDB variants and onlyonchange
        ' selects the ValueChange variants; both together select the combined delegate.
        FullMatrix.Add(New structMatrix(True, False, False, False, False, WriteHistoryDelegate))
        FullMatrix.Add(New structMatrix(True, False, False, True, False, WriteHistoryOnlyIfDateNotInDBDelegate))
        FullMatrix.Add(New structMatrix(True, False, True, False, False, WriteHistoryOnlyIfValueChangeDelegate))
        FullMatrix.Add(New structMatrix(True, False, True, True, False, WriteHistoryOnlyIfValueChangeAndDateNotInDBDelegate))

        ' With both history and lastvalue set, the same pattern holds; all four flags true map to
        ' the single fully combined delegate.
        FullMatrix.Add(New structMatrix(True, True, False, False, False, WriteLastValueAndHistoryDelegate))
        FullMatrix.Add(New structMatrix(True, True, False, True, False, WriteLastValueHistoryOnlyIfDateNotInDBDelegate))
        FullMatrix.Add(New structMatrix(True, True, True, False, False, WriteLastValueAndHistoryOnlyIfValueChangeDelegate))
        FullMatrix.Add(New structMatrix(True, True, True, True, False, WriteLastValueOnlyIfValueChangeAndHistoryOnlyIfValueChangeAndDateNotInDBDelegate))
    End Sub
End Class
Public Class WriteActionCollection
    ''' <summary>
    ''' Replaces a String argument through ByRef with its first MaxLengthLastValueText characters;
    ''' any other type is left untouched. The argument must not be Nothing, since GetType is called
    ''' on it. For example, with a limit of 100, a 150-character string becomes its first 100
    ''' characters.
    ''' </summary>
    Public Shared Sub CutLastValueText(ByRef input As Object)
        ' Exact type comparison, so only values whose runtime type is String are truncated.
        If input.GetType() = GetType(String) Then
            Dim maxLength = MaxLengthLastValueText
            Dim inputAsString = input.ToString()
            ' Strings at or below the limit are left as they are.
            If inputAsString.Length > maxLength Then
                'Huge SQL strings Cause the SQL Command to be huge=incredible slow
                input = inputAsString.Substring(0, maxLength)
            End If
        End If

    End Sub

End Class
