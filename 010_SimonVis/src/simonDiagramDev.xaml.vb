' Provides a developer options panel that turns the diagram settings it receives into XAML markup
' for a diagram element, shows that markup through a bindable property, copies it to the clipboard
' and clears cached diagram data. The generate handler reads the settings, builds the attribute
' list and the child element block, and assigns the result to ConfigXAMLString. The copy handler
' reads that same property, so copying before any generation copies an empty string. Each handler
' catches and logs its exceptions instead of letting them reach the UI.
Imports PelroVan.WPF.Extensions
Imports SiMon_Classes

Public Class simonDiagramDev
    Inherits OptionBase

    ''' <summary>
    ''' Only the clear-cache handler uses this; if it is Nothing, the call there throws inside the
    ''' Try and is only logged.
    ''' </summary>
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _Settings As clsDiagramSettings

    Public Sub New(ByVal settings As clsDiagramSettings, cache As clsCache)
        InitializeComponent()
        _Cache = cache
        _Settings = settings
    End Sub

    Private _ConfigXAMLString As String

    ''' <summary>
    ''' Holds the last generated markup and stays Nothing until the first successful generation; the
    ''' setter raises PropertyChanged so bound text displays refresh.
    ''' </summary>
    Public Property ConfigXAMLString As String
        Get
            Return _ConfigXAMLString
        End Get
        Set
            _ConfigXAMLString = Value
            RaisePropertyChanged(NameOf(ConfigXAMLString))
        End Set
    End Property

    Private Sub CopyXAMLStringToClipboard_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' A Nothing value is replaced by an empty string so the extension call always has an
            ' instance.
            Dim text As String = If(ConfigXAMLString, "")
            text.ToClipboard()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub GenerateXAMLString_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim Settings As clsDiagramSettings = _Settings
            ' Without settings there is nothing to describe, so the previous markup is kept
            ' unchanged.
            If Settings Is Nothing Then Return

            ' The doubled braces survive interpolation as literal {0} and {1} placeholders, which
            ' String.Format later fills with the attribute list and the child block; the tab and
            ' newlines indent the child block one level inside the element.
            Dim mainElementFormatString As String = $"<{"SimonVis"}:{NameOf(simonDiagramm2)} {{0}}>{System.Environment.NewLine}{vbTab}{{1}}{System.Environment.NewLine}</{"SimonVis"}:{NameOf(simonDiagramm2)}>"
            Dim TargetDatakonfigsFormatString As String = $"<{"SimonVis"}:{NameOf(simonDiagramm2)}.{NameOf(simonDiagramm2.TargetDataKonfigs)}>{System.Environment.NewLine}{vbTab}{vbTab}{{0}}{System.Environment.NewLine}{vbTab}</{"SimonVis"}:{NameOf(simonDiagramm2)}.{NameOf(simonDiagramm2.TargetDataKonfigs)}>"
            Dim datakonfigFormatString As String = $"<{"SimonVis"}:{NameOf(clsDiagramDataKonfig)} {{0}}/>"

            ' Turns each pair into an attribute, e.g. key ShowLegend with value True becomes
            ' ShowLegend="True"; GetParameterString joins the pairs with single spaces.
            Dim paramStringFormatstring As String = "{0}=""{1}"""
            Dim GetParameterString = Function(dict As Dictionary(Of String, String))

                                         Return String.Join(" ", dict.Select(Function(x) String.Format(paramStringFormatstring, x.Key, x.Value)))
                                     End Function

            ' Dictionary.Add throws on a repeated key, which would send generation to the catch
            ' block, so each attribute name may be added only once.
            Dim DataKonfigs As New Dictionary(Of String, String)

            DataKonfigs.Add("Filename", "")
            DataKonfigs.Add("ChartType", Settings.SelectedDiagramType.ToString)

            Dim dataKonfigsString As String = ""
            ' With no data configurations the child block stays empty, and the main element gets
            ' only a blank indented line between its tags.
            If Settings.DatakonfigCollection.Count <> 0 Then
                Dim list As New List(Of String)

                For Each dk As clsDiagramDataKonfig In Settings.DatakonfigCollection

                    Dim konfigDict As New Dictionary(Of String, String) From {
                        {NameOf(clsDiagramDataKonfig.DKSName), dk.DKSName},
                        {NameOf(clsDiagramDataKonfig.DiagramColorString), dk.DiagramColorString},
                        {NameOf(clsDiagramDataKonfig.IsHidden), dk.IsHidden},
                        {NameOf(clsDiagramDataKonfig.LineThickness), dk.LineThickness}
                        }

                    Dim dataPointParameterstring As String = GetParameterString(konfigDict)
                    Dim dkString As String = String.Format(datakonfigFormatString, dataPointParameterstring)
                    list.Add(dkString)
                Next

                If list.Count > 0 Then
                    ' Every configuration element after the first starts on a new line with a
                    ' two-tab indent, matching the indent the TargetDataKonfigs format gives the
                    ' first one.
                    Dim joinedList As String = String.Join($"{System.Environment.NewLine}{vbTab}{vbTab}", list)
                    dataKonfigsString = String.Format(TargetDatakonfigsFormatString, joinedList)
                End If
            End If

            DataKonfigs.Add("Von", Settings.FromDateString)
            DataKonfigs.Add("Bis", Settings.ToDateString)


            ' Optional attributes are emitted only when the settings mark them as set, so an unset
            ' refresh timer, data limit or axis bound is left out of the markup.
            If Settings.RefreshTimerHasBeenSet Then
                DataKonfigs.Add("RefreshBehaviour", Settings.RefreshTimerBehaviour.ToString)
                DataKonfigs.Add("RefreshTimer", Settings.RefreshTimerValue)
            End If

            DataKonfigs.Add(NameOf(Settings.ShowLiveChanges), Settings.ShowLiveChanges)
            DataKonfigs.Add("AxisBorderColor", Settings.AxisLineColorString)
            DataKonfigs.Add("FontColor", Settings.FontColorString)
            DataKonfigs.Add("LegendBackgroundColor", Settings.LegendBackgroundColorString)
            DataKonfigs.Add("LegendFontColor", Settings.LegendFontColorString)
            DataKonfigs.Add(NameOf(Settings.LegendPlacement), Settings.LegendPlacement.ToString)
            DataKonfigs.Add(NameOf(Settings.LegendWidth), Settings.LegendWidth)

            If Settings.MaxDataLimitHasBeenSet Then
                DataKonfigs.Add("MaxDataCount", Settings.MaxDataLimit.ToString)
            End If

            DataKonfigs.Add(NameOf(Settings.ShowLegend), Settings.ShowLegend)
            ' The mini menu attribute is always written as True, whatever the settings hold.
            DataKonfigs.Add("ShowMiniMenu", "True")
            DataKonfigs.Add(NameOf(Settings.ShowXAxis), Settings.ShowXAxis)
            DataKonfigs.Add(NameOf(Settings.ShowYAxis), Settings.ShowYAxis)
            DataKonfigs.Add(NameOf(Settings.ShowZoomBar), Settings.ShowZoomBar)

            If Settings.MaxYAxisLimitSet Then
                DataKonfigs.Add("StaticYAxis_Max", Settings.MaxYAxisLimit.ToViewerInputString)
            End If

            If Settings.MinYAxisLimitSet Then
                DataKonfigs.Add("StaticYAxis_Min", Settings.MinYAxisLimit.ToViewerInputString)
            End If

            Dim paramterString As String = GetParameterString(DataKonfigs)

            ' If any earlier step throws, this assignment is skipped and the earlier markup
            ' remains.
            ConfigXAMLString = String.Format(mainElementFormatString, paramterString, dataKonfigsString)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub ClearLocalCache_Button_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The null-conditional call skips clearing when no diagram data storage exists.
            _Cache.DiagramDataStorage?.ClearDiagramData()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
