' Shows a live list of values for one data configuration taken from the shared cache, with the
' newest value first. On load, the control reads the target key and the list length from
' TargetDataKonfigs, and falls back to NumberOfLastValues for the length. It then looks the
' configuration up in the cache and subscribes to its value changes. Next it asks the websocket
' sender for recent history on a worker task and appends that history after any live values.
' Ctrl+click shows the configured string in an info popup.
Imports SiMon_Classes
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Interop
Imports System.Collections.ObjectModel


Public Class simonValueList
    Inherits SimonControlBase

    Private m_DkObj As clsDataKonfig
    Private m_TargetDataKonfigs As String
    ''' <summary>
    ''' Stays Nothing until the load handler has finished the history request, so live inserts that
    ''' arrive before then skip the refresh.
    ''' </summary>
    Private _CollecitonView As ICollectionView

#Region "Properties"
    Public Shared ReadOnly DkObjProperty As DependencyProperty = DependencyProperty.Register("DkObj", GetType(clsDataKonfig), GetType(simonValueList), New FrameworkPropertyMetadata(New clsDataKonfig(), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DataKonfigChanged)))
    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfigs", GetType(String), GetType(simonValueList))
    ''' <summary>
    ''' Defaults to 1 and is only read when TargetDataKonfigs contains no "|".
    ''' </summary>
    Public Shared ReadOnly NumberOfLastValuesProperty As DependencyProperty = DependencyProperty.Register("NumberOfLastValues", GetType(Integer), GetType(simonValueList), New FrameworkPropertyMetadata(1))
    ' DK-Obj DependencyProperty
    Public Property DkObj() As clsDataKonfig
        Get
            Return GetValue(DkObjProperty)
        End Get
        Set(value As clsDataKonfig)
            SetValue(DkObjProperty, value)
        End Set
    End Property

    Public Property TargetDataKonfigs() As String
        Get
            Return GetValue(TargetDataKonfigsProperty)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property
#End Region

    Private Shared Sub DataKonfigChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property NumberOfLastValues() As Integer
        Get
            Return GetValue(NumberOfLastValuesProperty)
        End Get
        Set(value As Integer)
            SetValue(NumberOfLastValuesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Splits TargetDataKonfigs into the cache key and how many past values to request. With
    ''' "key|n" the text after the bar decides: "Temp|5" gives ("Temp", 5), "Temp|*" gives 999, and
    ''' "Temp|" or "Temp|abc" keep the default 1. Any further bar-separated parts are ignored.
    ''' Without a bar the whole string is the key, and NumberOfLastValues is used only in 1..999, so
    ''' 20 gives 20 while 0 or 1500 give 1.
    ''' </summary>
    Private Function EvaluateDataKonfigAndLastValue() As (String, Integer)
        Dim targetDk = ""
        Dim targetListLength As Integer = 1

        If TargetDataKonfigs.Contains("|") Then
            Dim parts = TargetDataKonfigs.Split("|")
            targetDk = parts(0)
            Dim lengthStr As String = parts(1)
            If String.IsNullOrWhiteSpace(lengthStr) Then

            ElseIf lengthStr.Equals("*") Then
                targetListLength = 999
            Else
                Dim targetLength As Integer = 0
                Dim result As Boolean = Integer.TryParse(lengthStr, targetLength)
                If result Then
                    targetListLength = targetLength
                End If
            End If
        Else
            targetDk = TargetDataKonfigs
            If 0 < NumberOfLastValues AndAlso NumberOfLastValues <= 999 Then targetListLength = NumberOfLastValues
        End If

        Return (targetDk, targetListLength)
    End Function

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        Try
            ' Either Ctrl key must be held; a plain click does nothing here.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim displayString As String = ""
                displayString = $"DataKonfig: {TargetDataKonfigs}"
                ' The mouse position relative to the control is converted to screen coordinates
                ' for the popup.
                Dim position As Point = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(displayString, position)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Async Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Without a target nothing is looked up and the list never gets an items source.
            If String.IsNullOrWhiteSpace(TargetDataKonfigs) Then Return
            Dim cache As clsCache = CacheInstance
            Dim websocket = cache.WebsocketSender
            Dim targetDataKonfigAndLastValue = EvaluateDataKonfigAndLastValue()
            Dim targetDk = targetDataKonfigAndLastValue.Item1
            Dim targetListLength = targetDataKonfigAndLastValue.Item2
            Dim valueList As New Collections.ObjectModel.ObservableCollection(Of clsWertMig)

            ' DkObj is passed ByRef, so VB writes the looked-up object back into the dependency
            ' property; on a miss it receives Nothing.
            Dim dkFound As Boolean = cache.NewDKCacheDictionary.TryGetValue(targetDk, DkObj)

            ' Subscribe to when the Value of DataKonfig is changed
            If dkFound Then

                ' The handler is attached before the history request so that values arriving
                ' during the wait are kept. Dispatcher.Invoke runs the insert on the control's
                ' thread, and inserting at index 0 keeps the newest value on top.
                AddHandler DkObj.ValueChanged, Sub(sender1, e1)
                                                   Dispatcher.Invoke(Sub()
                                                                         If valueList Is Nothing Or DkObj.LastValue Is Nothing Then Return
                                                                         Dim wertMigObj = New clsWertMig() With {.Datum = DateTime.Now, .Wert = DkObj.LastValue}
                                                                         valueList.Insert(0, wertMigObj)
                                                                         If Not _CollecitonView Is Nothing Then _CollecitonView.Refresh()
                                                                     End Sub)
                                               End Sub

                lbDK.Content = DkObj.bez
                ' Awaiting a worker task keeps the UI responsive during the request. A Nothing
                ' result leaves only the live values in the list.
                Dim lastValueList As List(Of clsWertMig) = Await Task.Run(Function() websocket.RequestValueListAndWaitForAnswer(targetDk, targetListLength, Nothing, 60))
                ' Live values that arrived while waiting are already at the front of valueList, so
                ' the history is appended after them.
                If Not lastValueList Is Nothing Then
                    For Each wertMig In lastValueList
                        valueList.Add(wertMig)
                    Next
                End If
            Else
                ' An unknown key is shown between dollar signs, and an empty list is still bound
                ' below.
                lbDK.Content = $"${targetDk}$"
            End If


            ' Assigning the view here is what lets the Refresh call in the value handler take
            ' effect for later live values.
            _CollecitonView = CollectionViewSource.GetDefaultView(valueList)
            lstMain.ItemsSource = _CollecitonView

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

End Class
