' Two WPF controls react to a left-button release by computing new values for data configurations,
' found by name in the shared cache, and posting them through the cache's websocket sender.
' simonControl sends either a fixed string or the current value plus a step, clamped to optional
' bounds; the step and bounds are parsed once in their property-changed callbacks so clicks reuse
' the cached doubles. simonControlToggle swaps 0 and 1 instead. Both read a pipe-separated
' TargetDataKonfig list: with IsMaster = 1 one value is derived from the first name and sent to
' every target, with IsMaster = 0 each target gets its own value. Holding Ctrl shows an info text
' instead, and each write is logged before it is posted.
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig
Imports SiMon_ValueViewer.Controls.WPF
Imports SiMon_ValueViewer.Library
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports userMessages = SiMon_Languages.Resources

Partial Public Class simonControl
    Inherits SimonControlBase

    ' Parsed numeric values to improve runtime performance
    Private _ParsedValueStep As Double
    ''' <summary>
    ''' Each IsSet flag records whether the matching parsed double holds a usable number; while
    ''' false the step counts as 0 and the bound is not enforced.
    ''' </summary>
    Private _ValueStepIsSet As Boolean
    Private _MinValueIsSet As Boolean
    Private _ParsedMinValue As Double
    Private _MaxValueIsSet As Boolean
    Private _ParsedMaxValue As Double
    ' Activity-Log needed ?
    Private m_DoActivityLog As Integer
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Use fixed value  
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property HasFixedValue As Boolean
        Get
            ' Whitespace-only text counts as no fixed value, so the step path is used instead.
            Return Not String.IsNullOrWhiteSpace(FixedValue)
        End Get
    End Property


#Region "DependencyProperties"

    ''' <summary>
    ''' Is the triggering control symbol the master 
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly IsMasterProperty As DependencyProperty =
        DependencyProperty.Register("IsMaster", GetType(Integer), GetType(simonControl),
                New FrameworkPropertyMetadata(0,
                    FrameworkPropertyMetadataOptions.AffectsRender,
                    AddressOf IsMasterChanged))
    ''' <summary>
    ''' Only 1 (master mode) and 0 (per-target mode) trigger an action in StartControlAction; any
    ''' other value makes a click do nothing.
    ''' </summary>
    Public Property IsMaster As Integer
        Get
            Return CInt(GetValue(IsMasterProperty))
        End Get
        Set(value As Integer)
            SetValue(IsMasterProperty, value)
        End Set
    End Property
    Private Shared Sub IsMasterChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
        DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonControl),
                New FrameworkPropertyMetadata("",
                    FrameworkPropertyMetadataOptions.AffectsRender,
                    AddressOf TargetDataKonfigChanged))


    ''' <summary>
    ''' Pipe-separated list of DataKonfig names; in master mode the first non-empty name supplies
    ''' the value for all of them.
    ''' </summary>
    Public Property TargetDataKonfig As String
        Get
            Return CType(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ValueStepProperty As DependencyProperty =
            DependencyProperty.Register("ValueStep", GetType(String), GetType(simonControl),
                    New FrameworkPropertyMetadata("",
                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                  AddressOf ValueStepChanged))

    Public Property ValueStep As String
        Get
            Return CType(GetValue(ValueStepProperty), String)
        End Get
        Set(value As String)
            SetValue(ValueStepProperty, value)
        End Set

    End Property
    ''' <summary>
    ''' Caches the parsed step on the instance so clicks do no string parsing; a blank or unparsable
    ''' text resets the step to 0 with the flag cleared, so a click then resends the current value
    ''' (still clamped for numbers).
    ''' </summary>
    Private Shared Sub ValueStepChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim simonControl = CType(d, simonControl)
            Dim newValue = CType(e.NewValue, String)
            If String.IsNullOrWhiteSpace(newValue) Then
                simonControl._ParsedValueStep = 0
                simonControl._ValueStepIsSet = False
                Exit Sub
            Else
                Dim parsedValue As Double = 0
                If Not Double.TryParse(newValue, Globalization.NumberStyles.Any, _ViewerInputCulture, parsedValue) Then
                    simonControl._ParsedValueStep = 0
                    simonControl._ValueStepIsSet = False
                    Exit Sub
                End If
                simonControl._ParsedValueStep = parsedValue
                simonControl._ValueStepIsSet = True
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
            DependencyProperty.Register("MaxValue", GetType(String), GetType(simonControl),
                    New FrameworkPropertyMetadata("",
                                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                                  AddressOf MaxValueChanged))

    Public Property MaxValue As String
        Get
            Return CType(GetValue(MaxValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property
    Private Shared Sub MaxValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim simonControl = CType(d, simonControl)
            ' The shared helper writes straight into this instance's fields, because they are
            ' passed by reference.
            ParseValue(e.NewValue, simonControl._ParsedMaxValue, simonControl._MaxValueIsSet)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly MinValueProperty As DependencyProperty =
    DependencyProperty.Register("MinValue", GetType(String), GetType(simonControl),
            New FrameworkPropertyMetadata("",
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          AddressOf MinValueChanged))

    Public Property MinValue As String
        Get
            Return CType(GetValue(MinValueProperty), String)
        End Get
        Set(value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim simonControl = CType(d, simonControl)
            ' Same handling as MaxValue; the two bounds are parsed and flagged independently, so
            ' either one can be set alone.
            ParseValue(e.NewValue, simonControl._ParsedMinValue, simonControl._MinValueIsSet)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both outputs are ByRef, so callers pass the instance fields themselves; text the extension
    ''' rejects sets the value to 0 and clears the flag, and an exception is only logged, leaving
    ''' the fields as they were.
    ''' </summary>
    Private Shared Sub ParseValue(newValue As Object, ByRef valueToChange As Double, ByRef IsSetProperty As Boolean)
        Try
            Dim newValueString = CType(newValue, String)
            Dim parsedValue As Double = 0
            If Not newValueString.TryParseDoubleForViewerCulture(parsedValue) Then
                valueToChange = 0
                IsSetProperty = False
                Exit Sub
            End If
            valueToChange = parsedValue
            IsSetProperty = True
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly FixedValueProperty As DependencyProperty =
            DependencyProperty.Register("FixedValue", GetType(String), GetType(simonControl),
                    New FrameworkPropertyMetadata("",
                        FrameworkPropertyMetadataOptions.AffectsRender,
                                                  AddressOf FixedValueChanged))

    Public Property FixedValue As String
        Get
            Return CType(GetValue(FixedValueProperty), String)
        End Get
        Set(value As String)
            SetValue(FixedValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Nothing is cached for the fixed value; HasFixedValue and ApplyControlValue read the property
    ''' at click time.
    ''' </summary>
    Private Shared Sub FixedValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True, if Activity-Log will be done immediately after Execute
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
        DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonControl),
                New FrameworkPropertyMetadata(0,
                    FrameworkPropertyMetadataOptions.AffectsRender,
                    AddressOf DoActivityLogChanged))
    ''' <summary>
    ''' Only the value 1 adds an activity-log entry for each write; the TryDKLog message is written
    ''' regardless.
    ''' </summary>
    Public Property DoActivityLog As Integer
        Get
            Return CInt(GetValue(DoActivityLogProperty))
        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property
    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' Either Ctrl key turns the click into an information display, and no value is sent.
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                ShowToolTip()
                Exit Sub
            End If
            ' Defensive Programing: Wir fangen ALLE Exceptions ab und loggen sie
            ' sonst stürzt die ganze Darstellung ab
            StartControlAction()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub userControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonDown
        ' Marking the press handled stops it from routing further up the element tree; the release
        ' handler above still runs.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shows the tooltip
    ''' </summary>
    Private Sub ShowToolTip()
        ' Split runs without options here, so blanks and spaces are kept: "A|B" gives two
        ' DataKonfig lines, and an empty list gives one empty line.
        Dim targetDataKonfigList As String = userControl.GetValue(TargetDataKonfigProperty).ToString()
        Dim targetDataKonfigs = targetDataKonfigList.Split("|")

        Dim textBuilder As New Text.StringBuilder()
        For Each item In targetDataKonfigs
            textBuilder.Append("DataKonfig: ").AppendLine(item)
        Next
        textBuilder.Append("IsMaster: ").AppendLine(IsMaster.ToString())
        textBuilder.Append("ValueStep: ").AppendLine(ValueStep)
        textBuilder.Append("MaxValue: ").AppendLine(MaxValue)
        textBuilder.Append("MinValue: ").AppendLine(MinValue)
        textBuilder.Append("FixedValue: ").AppendLine(FixedValue)
        Dim toolTipText As String = textBuilder.ToString()
        ' The mouse position is relative to this control and is converted to screen coordinates
        ' for the info popup.
        Dim position As Point = PointToScreen(Mouse.GetPosition(Me))
        ShowSimonInfoWithText(toolTipText, position)
    End Sub


    ''' <summary>
    ''' Friend, so code elsewhere in the assembly can run the same action as a click; the mode is
    ''' read from IsMaster at call time.
    ''' </summary>
    Friend Sub StartControlAction()
        Dim _Cache As clsCache = CacheInstance
        Dim websocketSender As IViewerWebsocketSender = _Cache.WebsocketSender
        If IsMaster = 1 Then
            ChangeValuesBasedOnMasterDK(websocketSender)
        ElseIf IsMaster = 0 Then
            ChangeValuesIndividually(websocketSender)
        End If
    End Sub

    Private Sub ChangeValuesBasedOnMasterDK(websocketSender As IViewerWebsocketSender)
        Dim targetDataKonfigList As String = TargetDataKonfig
        If String.IsNullOrWhiteSpace(targetDataKonfigList) Then Exit Sub
        ' Trimming and dropping empty entries means " A | |B " yields ["A","B"], so the master is
        ' always the first real name.
        Dim targetDataKonfigs() As String = targetDataKonfigList.Split("|", StringSplitOptions.TrimEntries Or StringSplitOptions.RemoveEmptyEntries)
        ' A list such as "|||" leaves no names and ends the action here.
        If targetDataKonfigs Is Nothing OrElse targetDataKonfigs.Length = 0 Then Exit Sub

        ' get new value based on master datakonfig
        Dim masterDkName = targetDataKonfigs(0)
        Dim masterDk As clsDataKonfig = Nothing
        ' If the master is not in the cache, no target is written, even targets that do exist.
        If Not CacheInstance.NewDKCacheDictionary.TryGetValue(masterDkName, masterDk) Then
            Exit Sub
        End If

        ' always get the new value and use it for all targets, even if the single targets have different current values
        ' this could cause error with the single target datakonfigs, but this is the expected behavior when using a master datakonfig approach
        Dim newValueString As String = ApplyControlValue(masterDk)

        ' Nothing comes back when the master's value type is not one of the four handled types,
        ' and then no target is written.
        If newValueString Is Nothing Then
            CacheInstance.TryDKLog($"Invalid control values for master datakonfig {masterDkName}, skip setting dks")
            Exit Sub
        End If

        ' The master is the first element, so it receives the same value as the others; names
        ' missing from the cache are skipped without any log entry.
        For Each item In targetDataKonfigs
            Dim targetDataKonfigName As String = item
            Dim targetDk As clsDataKonfig = Nothing
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(targetDataKonfigName, targetDk) Then
                ' Error-Handling
                ' do nothing in case of missing data konfig
            Else

                ' The message pairs the value read from the cache with the new string, and it is
                ' written before the value is posted.
                Dim msg = String.Format(userMessages.user_dk_changes, CacheInstance.UserName, targetDk.sName, targetDk.LastValue, newValueString)
                CacheInstance.TryDKLog(msg)
                If DoActivityLog = 1 Then
                    CacheInstance.DoActivityLogDKChange(targetDk.sName, targetDk.LastValue, newValueString, "")
                End If
                websocketSender.PostDKToWebsocket(targetDk, newValueString, "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each target steps from its own current value: with step "1" and A=3, B=7, A becomes 4 and B
    ''' becomes 8, whereas master mode with A first would send 4 to both.
    ''' </summary>
    Private Sub ChangeValuesIndividually(websocketSender As IViewerWebsocketSender)
        Dim targetDataKonfigList As String = TargetDataKonfig
        If String.IsNullOrWhiteSpace(targetDataKonfigList) Then Exit Sub
        Dim targetDataKonfigs() As String = targetDataKonfigList.Split("|", StringSplitOptions.TrimEntries Or StringSplitOptions.RemoveEmptyEntries)
        If targetDataKonfigs Is Nothing OrElse targetDataKonfigs.Length = 0 Then Exit Sub

        For Each item In targetDataKonfigs
            Dim targetDataKonfigName As String = item
            Dim targetDk As clsDataKonfig = Nothing
            If Not CacheInstance.NewDKCacheDictionary.TryGetValue(targetDataKonfigName, targetDk) Then
                ' Error-Handling
                ' do nothing in case of missing data konfig
            Else
                Dim newValueString As String = ApplyControlValue(targetDk)

                ' One target with an unsupported type is logged and skipped while the loop goes on
                ' with the rest.
                If newValueString Is Nothing Then
                    CacheInstance.TryDKLog($"Invalid control values for datakonfig {targetDataKonfigName}, skip setting value")
                    ' do nothing
                Else

                    Dim msg = String.Format(userMessages.user_dk_changes, CacheInstance.UserName, targetDk.sName, targetDk.LastValue, newValueString)
                    CacheInstance.TryDKLog(msg)
                    If DoActivityLog = 1 Then
                        CacheInstance.DoActivityLogDKChange(targetDk.sName, targetDk.LastValue, newValueString, "")
                    End If
                    websocketSender.PostDKToWebsocket(targetDk, newValueString, "")

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A fixed value wins over the step and is sent as raw text, without parsing or the min/max
    ''' clamp, and the same text goes to every value type.
    ''' </summary>
    Private Function ApplyControlValue(dk As clsDataKonfig) As String
        If HasFixedValue Then
            Return FixedValue
        Else
            Return ApplyValueStep(dk)
        End If
    End Function

    ''' <summary>
    ''' The type tag picks the overload; numeric results use ToWebsocketString while the other types
    ''' use plain ToString.
    ''' </summary>
    Private Function ApplyValueStep(dk As clsDataKonfig) As String
        Select Case dk.valuetyp
            Case DataKonfigTyp._Integer
                Return ApplyValueStep(dk.lastvalueint).ToString()
            Case DataKonfigTyp._Bool
                Return ApplyValueStep(dk.lastvaluebool).ToString()
            Case DataKonfigTyp._Numeric
                Return ApplyValueStep(dk.lastvaluenumeric).ToWebsocketString()
            Case DataKonfigTyp._DateTime
                ' For dates the step counts in days, and the min/max bounds are not applied.
                Return ApplyValueStep(dk.lastvaluedatetime).ToString()
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' CInt rounds half to even, so 3 + 0.5 gives 4 but 2 + 0.5 gives 2; a result outside the Int32
    ''' range throws OverflowException, which the click handler logs.
    ''' </summary>
    Private Function ApplyValueStep(value As Int32) As Int32
        ' add value step first, then apply min/max filter
        Dim result As Double = value + Me._ParsedValueStep
        Dim minMaxFilteredResult As Double = ApplyMinMaxFilter(result)
        Return CInt(minMaxFilteredResult)
    End Function

    ''' <summary>
    ''' Same order of step then clamp; CLng also rounds half to even and throws when the result lies
    ''' outside the Int64 range.
    ''' </summary>
    Private Function ApplyValueStep(value As Int64) As Int64
        ' add value step first, then apply min/max filter
        Dim result As Double = value + Me._ParsedValueStep
        Dim minMaxFilteredResult As Double = ApplyMinMaxFilter(result)
        Return CLng(minMaxFilteredResult)
    End Function

    ''' <summary>
    ''' No rounding here: with step 0.25, min 0 and max 1, the value 0.9 becomes 1.15 and is clamped
    ''' to 1.
    ''' </summary>
    Private Function ApplyValueStep(value As Double) As Double
        ' add value step first, then apply min/max filter
        Dim result As Double = value + Me._ParsedValueStep
        Dim minMaxFilteredResult As Double = ApplyMinMaxFilter(result)
        Return minMaxFilteredResult
    End Function
    Private Function ApplyValueStep(value As DateTime) As DateTime
        ' add value step first, then apply min/max filter
        Dim result As DateTime = value.AddDays(Me._ParsedValueStep)
        Return result
    End Function

    ''' <summary>
    ''' The minimum is applied before the maximum, so when min exceeds max the maximum wins: min 10,
    ''' max 5, value 3 becomes 10 and then 5.
    ''' </summary>
    Private Function ApplyMinMaxFilter(doubleValue As Double) As Double
        If Me._MinValueIsSet AndAlso doubleValue < Me._ParsedMinValue Then doubleValue = Me._ParsedMinValue
        If Me._MaxValueIsSet AndAlso Me._ParsedMaxValue < doubleValue Then doubleValue = Me._ParsedMaxValue
        Return doubleValue
    End Function
End Class

''' <summary>
''' Toggle variant with the same target list, master flag and logging flags, but no step, bounds or
''' fixed value; each click swaps 0 and 1.
''' </summary>
Public Class simonControlToggle
    Inherits SimonControlBase

    Private m_IsMaster As Integer
    Private m_DoActivityLog As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Is the triggering control symbol the master 
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly IsMasterProperty As DependencyProperty =
            DependencyProperty.Register("IsMaster", GetType(Integer), GetType(simonControlToggle),
                    New FrameworkPropertyMetadata(0,
                        FrameworkPropertyMetadataOptions.AffectsRender,
                        AddressOf IsMasterChanged))
    ''' <summary>
    ''' Same rule as simonControl: 1 selects master mode, 0 per-target mode, and any other value
    ''' makes a click do nothing.
    ''' </summary>
    Public Property IsMaster As Integer
        Get
            Return CInt(GetValue(IsMasterProperty))
        End Get
        Set(value As Integer)
            SetValue(IsMasterProperty, value)
        End Set
    End Property
    Private Shared Sub IsMasterChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True, if Activity-Log will be done immediately after Execute
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
        DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonControlToggle),
                New FrameworkPropertyMetadata(0,
                    FrameworkPropertyMetadataOptions.AffectsRender,
                    AddressOf DoActivityLogChanged))
    ''' <summary>
    ''' Only the value 1 adds an activity-log entry next to the TryDKLog message.
    ''' </summary>
    Public Property DoActivityLog As Integer
        Get
            Return CInt(GetValue(DoActivityLogProperty))
        End Get
        Set(value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property
    Private Shared Sub DoActivityLogChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    Private m_TargetDataKonfig As String

    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
            DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonControlToggle),
                    New FrameworkPropertyMetadata("",
                        FrameworkPropertyMetadataOptions.AffectsRender,
                        AddressOf TargetDataKonfigChanged))


    Public Property TargetDataKonfig As String
        Get
            Return CType(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Any exception, including one from CInt on a value that cannot be converted, is logged here
    ''' and never leaves the handler.
    ''' </summary>
    Private Sub UserControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim _Cache As clsCache = CacheInstance
            Dim websocketSender As IViewerWebsocketSender = _Cache.WebsocketSender
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim targetDataKonfigList As String = userControl.GetValue(TargetDataKonfigProperty).ToString()
                Dim targetDataKonfigs = targetDataKonfigList.Split("|")

                Dim textBuilder As New Text.StringBuilder()
                For Each item In targetDataKonfigs
                    textBuilder.Append("DataKonfig: ").AppendLine(item)
                Next
                textBuilder.Append("IsMaster: ").AppendLine(IsMaster)
                Dim toolTipText As String = textBuilder.ToString()
                Dim position As Point = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(toolTipText, position)
            Else
                If IsMaster = 1 Then
                    Dim targetDataKonfigList As String = userControl.GetValue(TargetDataKonfigProperty).ToString()
                    ' This split keeps spaces and empty entries, so " A" is looked up with its
                    ' space; names not found in the cache are skipped silently.
                    Dim targetDataKonfigs() As String = targetDataKonfigList.Split("|")
                    Dim masterDataKonfigName = targetDataKonfigs(0)
                    Dim DataKonfig As clsDataKonfig = Nothing
                    ' A missing master sends nothing to any target.
                    If CacheInstance.NewDKCacheDictionary.TryGetValue(masterDataKonfigName, DataKonfig) Then
                        ' Only 0 and 1 are swapped; any other current value, such as 5, is sent
                        ' back as its integer conversion unchanged.
                        Dim newValue As Integer = CInt(DataKonfig.LastValue)
                        Select Case DataKonfig.LastValue
                            Case 0
                                newValue = 1
                            Case 1
                                newValue = 0
                            Case Else
                        End Select
                        ' Every target, the master included, receives the master's new value
                        ' whatever its own current value is.
                        For Each item In targetDataKonfigs
                            Dim DataKonfigName As String = item
                            Dim dk As clsDataKonfig = Nothing
                            If CacheInstance.NewDKCacheDictionary.TryGetValue(DataKonfigName, dk) Then
                                Dim msg = String.Format(userMessages.user_dk_changes, CacheInstance.UserName, dk.sName, dk.LastValue, newValue)
                                CacheInstance.TryDKLog(msg)
                                If DoActivityLog = 1 Then
                                    CacheInstance.DoActivityLogDKChange(dk.sName, dk.LastValue, newValue, "")
                                End If
                                websocketSender.PostDKToWebsocket(dk, newValue.ToString(), "")
                            End If
                        Next
                    End If
                ElseIf IsMaster = 0 Then
                    Dim targetDataKonfigList As String = userControl.GetValue(TargetDataKonfigProperty).ToString()
                    Dim targetdatakonfigs() As String = targetDataKonfigList.Split("|")
                    For Each item In targetdatakonfigs
                        Dim DataKonfigName As String = item
                        Dim DataKonfig As clsDataKonfig = Nothing
                        If CacheInstance.NewDKCacheDictionary.TryGetValue(DataKonfigName, DataKonfig) Then
                            ' Each target swaps its own value, so targets at 0 and 1 end up at 1
                            ' and 0.
                            Dim newValue As Integer = CInt(DataKonfig.LastValue)
                            Select Case DataKonfig.LastValue
                                Case 0
                                    newValue = 1
                                Case 1
                                    newValue = 0
                                Case Else
                            End Select
                            Dim msg = String.Format(userMessages.user_dk_changes, CacheInstance.UserName, DataKonfig.sName, DataKonfig.LastValue, newValue)
                            CacheInstance.TryDKLog(msg)
                            If DoActivityLog = 1 Then
                                CacheInstance.DoActivityLogDKChange(DataKonfig.sName, DataKonfig.LastValue, newValue, "")
                            End If
                            websocketSender.PostDKToWebsocket(DataKonfig, newValue.ToString(), "")
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub userControl_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Marking the press handled stops it from routing further up; the release handler still
        ' performs the action.
        e.Handled = True
    End Sub
End Class
