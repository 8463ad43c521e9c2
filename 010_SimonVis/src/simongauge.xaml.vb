' Defines a WPF gauge control that turns a string Value into a needle angle between -120 and 121
' degrees. The angle is stored in GaugeValue for the template to draw. MinValue and MaxValue are
' strings; their change callbacks parse them into private cached doubles, each with an IsSet flag.
' ValuePropertyChanged reads only those cached fields, so a new range moves the needle only at the
' next Value change, not at once. An ActiveColors string containing a pipe is parsed into
' ActiveColorSegments, whose first start and last end are written back into MinValue and MaxValue,
' chaining three callbacks. TargetDataKonfig names a cache entry that seeds Value and is
' type-checked on load; releasing the mouse on the pointer grid posts EditSliderChangingValue
' through the websocket sender.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports SiMon_Classes


Partial Public Class simonGauge
    Inherits SimonControlBase

#Region "MinMaxValueIsSet"

    ''' <summary>
    ''' Numeric lower bound and whether it parsed, written only by MinValuePropertyChanged. While
    ''' the flag is False, ValuePropertyChanged ignores _MinValue and uses 0. WPF runs no change
    ''' callback for a metadata default, so the "0.0" default of MinValue leaves the flag False
    ''' until MinValue is actually assigned.
    ''' </summary>
    Private _MinValueIsSet As Boolean
    Private _MinValue As Double

    ''' <summary>
    ''' Upper bound, kept the same way as the minimum. While _MaxValueIsSet is False,
    ''' ValuePropertyChanged uses 100, not the 1.0 stored here nor the "1.0" metadata default. A
    ''' gauge whose range was never assigned therefore spans 0 to 100.
    ''' </summary>
    Private _MaxValueIsSet As Boolean
    Private _MaxValue As Double

#End Region

#Region "Dependency Properties TriggerValue"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
      DependencyProperty.Register("TargetDataKonfig",
      GetType(String),
      GetType(simonGauge),
      New FrameworkPropertyMetadata("",
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))
    ''' <summary>
    ''' Key into CacheInstance.NewDKCacheDictionary. It names the entry whose LastValue seeds Value
    ''' and the entry that the mouse-up handler posts edits to.
    ''' </summary>
    Public Property TargetDataKonfig() As String
        Get
            Return CStr(GetValue(TargetDataKonfigProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Seeds Value from the cache entry's LastValue whenever the key changes. Setting Value runs
    ''' ValuePropertyChanged, which moves the needle. If the key is absent, Value is left as it was
    ''' and nothing is logged here; the Loaded handler is where a missing key gets reported.
    ''' </summary>
    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge = CType(d, simonGauge)
            Dim dataKonfig As clsDataKonfig = Nothing

            ' With no cache object the lookup is skipped. No other code in this class copies
            ' LastValue into Value later, so Value then keeps whatever it held before.
            If gauge.CacheInstance Is Nothing Then
                Exit Sub
            End If

            If gauge.CacheInstance.NewDKCacheDictionary.TryGetValue(CStr(e.NewValue), dataKonfig) Then
                gauge.Value = dataKonfig.LastValue
                gauge.RaisePropertyChanged("Value")
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


#End Region

#Region "Dependency Properties Value"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly ValueProperty As DependencyProperty =
      DependencyProperty.Register("Value",
      GetType(String),
      GetType(simonGauge),
      New FrameworkPropertyMetadata("0",
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf ValuePropertyChanged)))

    ''' <summary>
    ''' Ist Current Value
    ''' </summary>
    ''' <returns></returns>
    Public Property Value() As String
        Get
            Return CStr(GetValue(ValueProperty))
        End Get
        Set(ByVal value As String)
            ' Text rather than a number, so bound data of any form can arrive. WPF runs
            ' ValuePropertyChanged only when the new string differs from the stored one, so
            ' assigning the same text twice does not recompute the angle.
            SetValue(ValueProperty, value)
            RaisePropertyChanged("value")
        End Set
    End Property

    ''' <summary>
    ''' Recomputes the needle angle from the current Value and the cached range. The pipeline is
    ''' parse, choose bounds, map to an angle, then store it in GaugeValue and, if the edit slider
    ''' is shown, in EditSliderValue. When DisplayValueToAngle rejects the range, neither property
    ''' is written and the needle stays where it was.
    ''' </summary>
    Private Shared Sub ValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge = CType(d, simonGauge)

            ' -120 is the fallback when Value does not parse. It is clamped into the range before
            ' use, so it acts as the minimum, not as an angle: with 0 to 100, text that does not
            ' parse puts the needle at -120.
            Dim currentValue As Double = -120
            Dim minVal As Double = 0
            Dim maxVal As Double = 100
            Dim textBlockNewValue As Double? = -120
            ' Double.TryParse uses the current culture, while MinValue and MaxValue go through
            ' TryParseDoubleForViewerCulture. The same text may therefore parse differently as a
            ' value and as a bound.
            Dim currentValueString As Double = 0.0

            ' Versuche, die Eingabe in eine Zahl zu konvertieren
            If Double.TryParse(gauge.Value, currentValueString) Then
                currentValue = currentValueString
            End If

            ' Unset bounds fall back to 0 and 100 instead of the cached fields, whose reset values
            ' (0.0 and 1.0) are never used for drawing.
            If gauge._MinValueIsSet Then
                minVal = gauge._MinValue
            End If

            If gauge._MaxValueIsSet Then
                maxVal = gauge._MaxValue
            End If

            ' Nothing here means the minimum was not below the maximum; an informational message
            ' has already been logged by the helper.
            textBlockNewValue = DisplayValueToAngle(currentValue, minVal, maxVal)
            If textBlockNewValue.HasValue Then
                gauge.GaugeValue = CDbl(textBlockNewValue)
                ' The slider position is kept in step only while the edit slider is shown;
                ' otherwise EditSliderValue keeps its last value. GetAngleReverse receives the
                ' angle with bounds 120 and -120, the same pair the mouse-up handler gives to
                ' GetAngle to convert back.
                If gauge.EditSliderVis = Visibility.Visible Then
                    Dim sliderValue As Double = ArcSliderHelper.GetAngleReverse(textBlockNewValue.Value, 120, -120)
                    gauge.EditSliderValue = sliderValue
                End If
            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a display value onto the needle angle. The range is checked first: a minimum not below
    ''' the maximum logs an info message and returns Nothing. The value is then clamped, so 150 with
    ''' 0 to 100 gives ratio 1 and angle 121, and -5 gives ratio 0 and angle -120. A caught
    ''' exception returns 0, not Nothing, so the caller then sets the needle to 0 degrees.
    ''' </summary>
    Private Shared Function DisplayValueToAngle(ByVal currentValue As Double, ByVal minVal As Double, ByVal maxVal As Double) As Double?
        Dim angle As Double = 0
        Try
            Dim range As Double
            Dim offset As Double
            Dim ratio As Double

            If minVal >= maxVal Then
                Dim infoText As String = String.Format(SiMon_Languages.Resources.simon_gauge_minval_bigger_maxval, minVal, maxVal)
                Logging.LogInfo(infoText)
                Return Nothing
            End If

            ' Clamping keeps the ratio within 0 to 1, so for any finite input the angle stays
            ' within -120 to 121.
            If currentValue >= maxVal Then
                currentValue = maxVal
            End If
            If currentValue <= minVal Then
                currentValue = minVal
            End If

            ' range is positive here because of the check above, so the division cannot be by
            ' zero.
            range = maxVal - minVal
            offset = currentValue - minVal
            ratio = offset / range
            ' The needle sweeps -120 to 121 degrees across the range. For example, with min 0, max
            ' 100 and value 25, the ratio is 0.25 and the angle is -59.75.
            angle = ratio * 241 - 120
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return angle
    End Function

    ''' <summary>
    ''' Applies the same ratio * 241 - 120 formula to a value on a -120 to 120 scale by default. For
    ''' example, 0 gives offset 120, ratio 0.5 and result 0.5. Only the upper end is checked:
    ''' currVal at or above maxVal logs the min/max message and returns Nothing. Values below minVal
    ''' pass through and give results below -120. A caught exception returns 0.
    ''' </summary>
    Private Shared Function AngleToDisplayValue(ByVal currVal As Double, Optional ByVal minVal As Double = -120, Optional ByVal maxVal As Double = 120) As Double?
        Dim displayValue As Double = 0
        Try
            Dim infoFormat As String
            Dim infoText As String

            If currVal >= maxVal Then
                infoFormat = SiMon_Languages.Resources.simon_gauge_minval_bigger_maxval
                infoText = String.Format(infoFormat, minVal, maxVal)
                Logging.LogInfo(infoText)
                Return Nothing
            End If

            Dim range As Double = maxVal - minVal
            Dim offset As Double = currVal - minVal
            Dim ratio As Double = offset / range
            displayValue = ratio * 241 - 120
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return displayValue
    End Function


#End Region

#Region "Dependency Properties GaugeValue"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly GaugeValueProperty As DependencyProperty =
      DependencyProperty.Register("GaugeValue",
      GetType(Double),
      GetType(simonGauge),
      New FrameworkPropertyMetadata(-120.0,
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf GaugeValuePropertyChanged)))

    ''' <summary>
    ''' Graduellerner Wert während das Gauge läuft bis zum Value. intern nur
    ''' </summary>
    ''' <returns></returns>
    Public Property GaugeValue() As Double
        Get
            ' Needle angle in degrees, written by ValuePropertyChanged. The -120.0 default equals
            ' the angle DisplayValueToAngle gives for the minimum, so a fresh gauge starts with
            ' the needle at the start of the arc.
            Return CDbl(GetValue(GaugeValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(GaugeValueProperty, value)
            RaisePropertyChanged("GaugeValue")
        End Set
    End Property

    Private Shared Sub GaugeValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties MinValue"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
      DependencyProperty.Register("MinValue",
      GetType(String),
      GetType(simonGauge),
      New FrameworkPropertyMetadata("0.0",
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf MinValuePropertyChanged)))

    Public Property MinValue() As String
        Get
            Return CStr(GetValue(MinValueProperty))
        End Get
        Set(ByVal value As String)
            ' Direct callers get a PropertyChanged notification from this setter.
            ' ActiveColorSegmentsChanged writes MinValueProperty through SetValue on the object
            ' instead, which skips this setter and its notification but still runs
            ' MinValuePropertyChanged.
            SetValue(MinValueProperty, value)
            RaisePropertyChanged("MinValue")
        End Set
    End Property

    ''' <summary>
    ''' Parses MinValue into the cached field. A non-string value, including Nothing, clears the
    ''' flag, and so does text that TryParseDoubleForViewerCulture rejects; the next angle
    ''' calculation then falls back to 0. The needle is not recomputed here and picks up the new
    ''' range only when Value next changes.
    ''' </summary>
    Private Shared Sub MinValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge = CType(d, simonGauge)
            Dim newValue = e.NewValue

            ' Prüfen, ob der Wert aus MinValue auslesbar ist
            If TypeOf newValue IsNot String Then
                gauge._MinValueIsSet = False
                gauge._MinValue = 0.0
            Else

                ' Wert aus Methode holen
                Dim newParsedValue As String = CType(newValue, String)
                Dim parsedTriggerValue As Double = 0
                If Not TryParseDoubleForViewerCulture(newParsedValue, parsedTriggerValue) Then
                    gauge._MinValueIsSet = False
                    gauge._MinValue = 0.0
                Else ' Wert ist in MinValue 
                    ' Only a successful parse sets the flag, so a bound that was valid earlier is
                    ' forgotten as soon as unreadable text replaces it.
                    gauge._MinValueIsSet = True
                    gauge._MinValue = parsedTriggerValue
                End If
            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties MinValueVis"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly MinValueVisProperty As DependencyProperty =
      DependencyProperty.Register("MinValueVis",
      GetType(Visibility),
      GetType(simonGauge),
      New FrameworkPropertyMetadata(Visibility.Collapsed,
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf MinValueVisPropertyChanged)))

    ''' <summary>
    ''' Visibility of the minimum label; nothing in this class reads it, so it affects only the
    ''' template.
    ''' </summary>
    Public Property MinValueVis() As Visibility
        Get
            Return CType(GetValue(MinValueVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(MinValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueVisPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


#End Region

#Region "Dependency Properties MaxValue"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
      DependencyProperty.Register("MaxValue",
      GetType(String),
      GetType(simonGauge),
      New FrameworkPropertyMetadata("1.0",
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf MaxValueChanged)))

    Public Property MaxValue() As String
        Get
            Return CStr(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As String)
            ' Same notification rule as MinValue: segment-driven writes bypass this setter but
            ' still reach MaxValueChanged.
            SetValue(MaxValueProperty, value)
            RaisePropertyChanged("MaxValue")
        End Set
    End Property

    ''' <summary>
    ''' Mirror of MinValuePropertyChanged for the upper bound. On failure _MaxValue is reset to 1.0,
    ''' but with the flag cleared the angle calculation uses 100. For example, if MinValue parsed as
    ''' 20 and MaxValue does not parse, the next Value change maps over 20 to 100.
    ''' </summary>
    Private Shared Sub MaxValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim gauge = CType(d, simonGauge)
            Dim newValue = e.NewValue

            ' Prüfen, ob der Wert aus MaxValue auslesbar ist
            If TypeOf newValue IsNot String Then
                gauge._MaxValueIsSet = False
                gauge._MaxValue = 1.0
            Else

                ' Wert aus Methode holen
                Dim newParsedValue As String = CType(newValue, String)
                Dim parsedTriggerValue As Double = 0
                If Not TryParseDoubleForViewerCulture(newParsedValue, parsedTriggerValue) Then
                    gauge._MaxValueIsSet = False
                    gauge._MaxValue = 1.0
                Else ' Wert ist in MaxValue 
                    ' Nothing compares the new maximum with the cached minimum here; an inverted
                    ' pair is caught only later, when DisplayValueToAngle logs it and leaves the
                    ' needle unchanged.
                    gauge._MaxValueIsSet = True
                    gauge._MaxValue = parsedTriggerValue
                End If
            End If


        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties MaxValueVis"

    ' Using a DependencyProperty as the backing store
    Public Shared ReadOnly MaxValueVisProperty As DependencyProperty =
      DependencyProperty.Register("MaxValueVis",
      GetType(Visibility),
      GetType(simonGauge),
      New FrameworkPropertyMetadata(Visibility.Collapsed,
      FrameworkPropertyMetadataOptions.AffectsRender,
      New PropertyChangedCallback(AddressOf MaxValueVisPropertyChanged)))

    Public Property MaxValueVis() As Visibility
        Get
            Return CType(GetValue(MaxValueVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(MaxValueVisProperty, value)
        End Set
    End Property

    Private Shared Sub MaxValueVisPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


#End Region

#Region "Dependency Properties Gauge Active Colors"

    Public Shared ReadOnly ActiveColorProperty As DependencyProperty = DependencyProperty.Register("ActiveColor",
            GetType(String), GetType(simonGauge),
            New FrameworkPropertyMetadata("Turquoise",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf ActiveColorChanged)))
    ''' <summary>
    ''' Plain colour text used while no segment list drives the drawing; it has no effect on the
    ''' range.
    ''' </summary>
    Public Property ActiveColor() As String
        Get
            Return CStr(GetValue(ActiveColorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ActiveColorProperty, value)

        End Set
    End Property
    Private Shared Sub ActiveColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ActiveColorsProperty As DependencyProperty = DependencyProperty.Register("ActiveColors",
            GetType(String), GetType(simonGauge),
            New FrameworkPropertyMetadata("Transparent",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf ActiveColorsChanged)))
    Public Property ActiveColors() As String
        Get
            Return CStr(GetValue(ActiveColorsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ActiveColorsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Treats the string as a segment list only when it contains a pipe, and hands it to
    ''' ColorSegmentHelper.ParseColorSegments. Text without a pipe leaves ActiveColorSegments as it
    ''' was. Storing the parsed list runs ActiveColorSegmentsChanged, which rewrites MinValue and
    ''' MaxValue, so assigning ActiveColors can change the gauge range. A Nothing string throws on
    ''' Contains and is only logged.
    ''' </summary>
    Private Shared Sub ActiveColorsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            ' Neue Farbsegmente aus ActiveColors parsen und in ActiveColorSegments setzen
            Dim ActiveColorsString = CType(d.GetValue(ActiveColorsProperty), String)
            If ActiveColorsString.Contains("|") Then
                ' Gibt mehre Farben, also parsen
                Dim newActiveColorSegments = ColorSegmentHelper.ParseColorSegments(ActiveColorsString)
                d.SetValue(ActiveColorSegmentsProperty, newActiveColorSegments)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ActiveColorSegmentsProperty As DependencyProperty =
    DependencyProperty.Register("ActiveColorSegments",
    GetType(List(Of ActiveColorSegment)), GetType(simonGauge),
    New FrameworkPropertyMetadata(New List(Of ActiveColorSegment)(), FrameworkPropertyMetadataOptions.AffectsRender,
                                  New PropertyChangedCallback(AddressOf ActiveColorSegmentsChanged)))
    ''' <summary>
    ''' Holds the parsed colour segments; setting it is the step that derives MinValue and MaxValue.
    ''' </summary>
    Public Property ActiveColorSegments() As List(Of ActiveColorSegment)
        Get
            Return CType(GetValue(ActiveColorSegmentsProperty), List(Of ActiveColorSegment))
        End Get
        Set(ByVal value As List(Of ActiveColorSegment))
            SetValue(ActiveColorSegmentsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Derives the gauge range from the segments. MinValue becomes the first segment's StartValue
    ''' and MaxValue the last segment's EndValue. Both are written as strings through
    ''' ToViewerInputString, so their own callbacks parse them back into the cached fields. Segments
    ''' in between are not inspected: with 0–40, 40–70 and 70–90 the range becomes 0 to 90. An empty
    ''' list makes FirstOrDefault return Nothing and leaves the range unchanged.
    ''' </summary>
    Private Shared Sub ActiveColorSegmentsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            ' Set MinValue and MaxValue by ActiveColorSegments
            Dim segments As List(Of ActiveColorSegment) = CType(d.GetValue(ActiveColorSegmentsProperty), List(Of ActiveColorSegment))

            Dim firstActiveColorSegment As ActiveColorSegment = segments.FirstOrDefault()
            Dim lastActiveColorSegment As ActiveColorSegment = segments.LastOrDefault()

            If (firstActiveColorSegment Is Nothing OrElse lastActiveColorSegment Is Nothing) Then
                Exit Sub
            End If

            Dim startValue As Double = firstActiveColorSegment.StartValue
            Dim endValue As Double = lastActiveColorSegment.EndValue
            ' Minimum is written before maximum, and each write runs its parse callback
            ' immediately. Value is not reapplied afterwards, so the needle keeps its old angle
            ' until Value changes.
            d.SetValue(MinValueProperty, startValue.ToViewerInputString())
            d.SetValue(MaxValueProperty, endValue.ToViewerInputString())
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly ActiveColorSegmentsGridProperty As DependencyProperty =
    DependencyProperty.Register("ActiveColorSegmentsGrid",
    GetType(Grid), GetType(simonGauge),
    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender,
                                  New PropertyChangedCallback(AddressOf ActiveColorSegmentsGridChanged)))
    Public Property ActiveColorSegmentsGrid() As Grid
        Get
            Return CType(GetValue(ActiveColorSegmentsGridProperty), Grid)
        End Get
        Set(ByVal value As Grid)
            SetValue(ActiveColorSegmentsGridProperty, value)
        End Set
    End Property
    Private Shared Sub ActiveColorSegmentsGridChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly UseActiveColorSegmentsProperty As DependencyProperty = DependencyProperty.Register("UseActiveColorSegments",
            GetType(Boolean), GetType(simonGauge),
            New FrameworkPropertyMetadata(False,
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf UseActiveColorSegmentsChanged)))
    ''' <summary>
    ''' Flag with an empty change callback; nothing in this class reads it, so any effect comes from
    ''' the template.
    ''' </summary>
    Public Property UseActiveColorSegments() As Boolean
        Get
            Return CBool(GetValue(UseActiveColorSegmentsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(UseActiveColorSegmentsProperty, value)
        End Set
    End Property
    Private Shared Sub UseActiveColorSegmentsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly InactiveColorProperty As DependencyProperty = DependencyProperty.Register("InactiveColor",
            GetType(String), GetType(simonGauge),
            New FrameworkPropertyMetadata("#FF484D5F",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf InactiveColorChanged)))
    Public Property InactiveColor() As String
        Get
            Return CStr(GetValue(InactiveColorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(InactiveColorProperty, value)

        End Set
    End Property
    Private Shared Sub InactiveColorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties Einheit"

    ''' <summary>
    ''' Der String, welche als Einheit unten im gauge angezeigt werden soll.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EinheitValueProperty As DependencyProperty = DependencyProperty.Register("EinheitValue",
            GetType(String), GetType(simonGauge),
            New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf EinheitValuePropertyChanged)))
    ''' <summary>
    ''' Unit text shown by the template; its change callback does nothing, and no calculation here
    ''' uses it.
    ''' </summary>
    Public Property EinheitValue() As String
        Get
            Return CStr(GetValue(EinheitValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(EinheitValueProperty, value)
        End Set
    End Property
    Private Shared Sub EinheitValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visibility der Einheit. Extra Dependency weil die schriftart auch noch dependent ist
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EinheitVisProperty As DependencyProperty = DependencyProperty.Register("EinheitVis",
            GetType(Visibility), GetType(simonGauge),
            New FrameworkPropertyMetadata(Visibility.Collapsed,
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf EinheitVisChanged)))
    ''' <summary>
    ''' Separate visibility for the unit label, read only by the template.
    ''' </summary>
    Public Property EinheitVis() As Visibility
        Get
            Return CType(GetValue(EinheitVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EinheitVisProperty, value)
        End Set
    End Property
    Private Shared Sub EinheitVisChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties Controller Slider"

    ''' <summary>
    ''' Der Slider immer falls man mal an was anderem außerhalb rummachen will
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EditSliderVisProperty As DependencyProperty = DependencyProperty.Register("EditSliderVis",
            GetType(Visibility), GetType(simonGauge),
            New FrameworkPropertyMetadata(Visibility.Collapsed,
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf EditSliderVisPropertyChanged)))
    ''' <summary>
    ''' Besides hiding the slider, this gates ValuePropertyChanged: only while it is Visible does a
    ''' new Value also move EditSliderValue.
    ''' </summary>
    Public Property EditSliderVis() As Visibility
        Get
            Return CType(GetValue(EditSliderVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EditSliderVisProperty, value)
        End Set
    End Property
    Private Shared Sub EditSliderVisPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Immer der letzte Wert nach dem Loslassen der Maus. Erstmal nur Wert wo die Maus losgelassen. 
    ''' Später evtl. vorher Slider überschreiben und Wert weitersenden solang die Maus gedrückt wird
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EditSliderValueProperty As DependencyProperty = DependencyProperty.Register("EditSliderValue",
                GetType(Double), GetType(simonGauge),
                New FrameworkPropertyMetadata(CDbl(0),
                FrameworkPropertyMetadataOptions.AffectsRender,
                New PropertyChangedCallback(AddressOf EditSliderValuePropertyChanged)))
    ''' <summary>
    ''' Slider position, set from the needle angle by ValuePropertyChanged. The mouse-up handler
    ''' turns it back into an angle with ArcSliderHelper.GetAngle.
    ''' </summary>
    Public Property EditSliderValue() As Double
        Get
            Return CDbl(GetValue(EditSliderValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(EditSliderValueProperty, value)
            RaisePropertyChanged("EditSliderValue")
        End Set
    End Property
    Private Shared Sub EditSliderValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fürs setzen des Wertes, den das gauge kriegen soll 
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EditSliderChangingValueProperty As DependencyProperty = DependencyProperty.Register("EditSliderChangingValue",
            GetType(Double), GetType(simonGauge),
            New FrameworkPropertyMetadata(CDbl(0),
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf EditSliderChangingValuePropertyChanged)))
    ''' <summary>
    ''' This is the number posted to the websocket on mouse-up, not the value computed there from
    ''' EditSliderValue.
    ''' </summary>
    Public Property EditSliderChangingValue() As Double
        Get
            Return CDbl(GetValue(EditSliderChangingValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(EditSliderChangingValueProperty, value)
            RaisePropertyChanged("EditSliderChangingValue")
        End Set
    End Property
    Private Shared Sub EditSliderChangingValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visibility im Gauge für den roten Regler Dot
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly EditSliderChangingValueVisProperty As DependencyProperty = DependencyProperty.Register("EditSliderChangingValueVis",
            GetType(Visibility), GetType(simonGauge),
            New FrameworkPropertyMetadata(Visibility.Collapsed,
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf EditSliderChangingValueVisPropertyChanged)))
    ''' <summary>
    ''' Toggled by the pointer handlers: Visible on left button down, Collapsed on release once the
    ''' angle has been computed.
    ''' </summary>
    Public Property EditSliderChangingValueVis() As Visibility
        Get
            Return CType(GetValue(EditSliderChangingValueVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(EditSliderChangingValueVisProperty, value)
            RaisePropertyChanged("EditSliderChangingValueVis")
        End Set
    End Property
    Private Shared Sub EditSliderChangingValueVisPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Der Controller der sich bewegt um den Wert zu übertragen
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly SliderColorProperty As DependencyProperty = DependencyProperty.Register("SliderColor",
            GetType(String), GetType(simonGauge),
            New FrameworkPropertyMetadata("Red",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf SliderColorPropertyChanged)))
    ''' <summary>
    ''' Colour name for the moving controller dot; only the template reads it.
    ''' </summary>
    Public Property SliderColor() As String
        Get
            Return CStr(GetValue(SliderColorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SliderColorProperty, value)
        End Set
    End Property
    Private Shared Sub SliderColorPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "Dependency Properties UI"

    ' Transparenz
    Public Shared ReadOnly GaugeDebugVisProperty As DependencyProperty = DependencyProperty.Register("DebugVis",
            GetType(Visibility), GetType(simonGauge),
            New FrameworkPropertyMetadata(Visibility.Collapsed,
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf GaugeDebugVisPropertyChanged)))
    Public Property GaugeDebugVis() As Visibility
        Get
            Return CType(GetValue(GaugeDebugVisProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(GaugeDebugVisProperty, value)
            RaisePropertyChanged("GaugeDebugVisProperty")
        End Set
    End Property
    Private Shared Sub GaugeDebugVisPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "My Properties"

#Region "Dependency Properties Canvas"

    ''' <summary>
    ''' Intern für rotieren etc.
    ''' </summary>
    Private _templateCanvas As Canvas
    Private _radianValue As Double

#End Region

#End Region

#Region "Datenverbindung"

    ''' <summary>
    ''' Validates the configured data entry when the control loads. A missing key, or an entry whose
    ''' type is neither _Integer nor _Numeric, is logged as an error built from a localized format
    ''' string. Nothing is thrown, and the gauge keeps running with whatever Value it has. Unlike
    ''' TargetDataKonfigChanged, this handler does not copy LastValue into Value.
    ''' </summary>
    Private Sub simonGauge_Loaded(sender As Object, e As RoutedEventArgs)
        Dim dataKonfig As clsDataKonfig = Nothing

        If Not CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, dataKonfig) Then
            Dim errorText = String.Format(SiMon_Languages.Resources.simon_gauge_couldn_t_find_dk, TargetDataKonfig)
            Logging.LogError(New Exception(errorText))
        Else
            If Not (dataKonfig.valuetyp = clsDataKonfig.DataKonfigTyp._Integer OrElse dataKonfig.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric) Then
                Dim errorText = String.Format(SiMon_Languages.Resources.simon_gauge_needs_integer_numeric,
                                                            TargetDataKonfig, dataKonfig.valuetyp)
                Logging.LogError(New Exception(errorText))
            End If

        End If

    End Sub

#Region "PointerManipulation"

    ''' <summary>
    ''' True between left button down and up on the pointer grid; Pointer_MouseMove reads it.
    ''' </summary>
    Private _isPressed As Boolean

    ''' <summary>
    ''' Pressing marks the edit as started and shows the dot; no value is read or sent at this
    ''' point.
    ''' </summary>
    Private Sub Pointer_Grid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Start editing manually
        Try
            _isPressed = True
            EditSliderChangingValueVis = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a manual edit. GetAngle turns EditSliderValue into an angle with bounds 120 and
    ''' -120, rounded half away from zero. The angle is then mapped linearly from the -120 to 120
    ''' span onto MinValue to MaxValue: angle 0 with 0 to 100 gives 120 / 240 * 100 = 50. That
    ''' result is only written to the console.
    ''' </summary>
    Private Sub Pointer_Grid_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            ' End editing manually
            _isPressed = False

            Dim angle As Double = Math.Round(ArcSliderHelper.GetAngle(EditSliderValue, 120, -120), MidpointRounding.AwayFromZero)
            ' CDbl converts the range strings with the current culture and throws on text it
            ' cannot read. The Catch then takes over before the dot is hidden and before anything
            ' is posted.
            Dim val As Double = ((angle - -120) / 240 * (CDbl(MaxValue) - CDbl(MinValue))) + (CDbl(MinValue))
            Console.WriteLine(SiMon_Languages.Resources.calculate_angle & angle)
            Console.WriteLine(SiMon_Languages.Resources.calculate_value & val)
            EditSliderChangingValueVis = Visibility.Collapsed

            ' Sends the target key, EditSliderChangingValue and a timestamp from DateTime.Now in
            ' the current culture's default text form; a failure is logged and not retried.
            CacheInstance.WebsocketSender.PostDKToWebsocket(TargetDataKonfig, EditSliderChangingValue, DateTime.Now.ToString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub Pointer_MouseMove(sender As Object, e As MouseEventArgs)
        Try
            ' Mouse moves are handled only while the left button is held, so hovering without
            ' pressing does nothing.
            If _isPressed Then

            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#End Region


End Class
