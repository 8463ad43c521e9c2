' Holds the state of one legend row for a line or column chart. It notifies WPF bindings through
' INotifyPropertyChanged when a settable value changes. The series colour is read live from the
' wrapped OxyPlot series according to SeriesType and converted from OxyColor to a SolidColorBrush.
' The text colour can be given as a brush or as a string parsed by BrushConverter. Setting
' CurrDate also refreshes the separate date and time strings, so bindings on those strings follow
' the date.
Imports System.ComponentModel
Imports Oxyplot.Wpf
Imports Oxyplot.Series
Imports System.Windows.Media
Imports Oxyplot

''' <summary>
''' Class which holds the information for one legenditem in the diagram
''' </summary>
''' <remarks>maybe I should just allow OxyColor - because this makes conversation to a Windows-Brush necessary which is a little bit of overhead without creating the need for a speed boost</remarks>
Public Class CustomLegendEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Decides which series subtype SeriesColor casts Series to, so it has to match the actual type
    ''' of the series that is assigned.
    ''' </summary>
    Public Property SeriesType As ChartType

    Private _series As OxyPlot.Series.Series
    Public Property Series As OxyPlot.Series.Series
        Get
            Return _series
        End Get
        Set(value As OxyPlot.Series.Series)
            _series = value
            RaisePropertyChanged("Series")
        End Set
    End Property

    ''' <summary>
    ''' The series Color (converted from OxyColor to WPF Brushes.SolidColorBrush) (Readonly)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SeriesColor As SolidColorBrush
        Get
            ' A LineSeries supplies its stroke Color and a ColumnSeries supplies its FillColor;
            ' any other SeriesType value gives a transparent brush.
            If SeriesType = ChartType.Line Then Return ConvertToBrush(CType(_series, OxyPlot.Series.LineSeries).Color)
            If SeriesType = ChartType.Bar Then Return ConvertToBrush(CType(_series, OxyPlot.Series.ColumnSeries).FillColor)
            Return Brushes.Transparent
        End Get
    End Property

    Private _TextColor As SolidColorBrush
    Property TextColor As SolidColorBrush
        Get
            ' Defaults lazily to black, so the getter never returns Nothing.
            If _TextColor Is Nothing Then _TextColor = Brushes.Black
            Return _TextColor
        End Get
        Set(value As SolidColorBrush)
            ' Nothing is ignored: the previous brush stays and no event is raised.
            If value IsNot Nothing Then
                _TextColor = value
                RaisePropertyChanged("TextColor")
            End If
        End Set
    End Property

    Private _TextColorString As String
    Property TextColorString As String
        Get
            ' Falls back lazily to the black entry from the language resources when no usable text
            ' has been set.
            If String.IsNullOrWhiteSpace(_TextColorString) Then _TextColorString = SiMon_Languages.Resources.black
            Return _TextColorString
        End Get
        Set(value As String)
            ' Whitespace-only input is ignored. A usable string also drives TextColor, and an
            ' unparsable name turns it transparent. The TextColor change event therefore fires
            ' before the TextColorString one.
            If Not String.IsNullOrWhiteSpace(value) Then
                _TextColorString = value
                TextColor = ConvertToBrush(value)
                RaisePropertyChanged("TextColorString")
            End If
        End Set
    End Property

    ''' <summary>
    ''' SeriesTitle (Readonly)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SeriesTitle As String
        Get
            ' Read from the series on every call, so a title changed on the series shows on the
            ' next read; Series must be set first.
            Return _series.Title
        End Get
    End Property

    Private _currValue As Double
    Public Property CurrValue As Double
        Get
            Return _currValue
        End Get
        Set(value As Double)
            _currValue = value
            RaisePropertyChanged("CurrValue")
        End Set
    End Property

    Private _currDate As Date
    Public Property CurrDate As Date
        Get
            Return _currDate
        End Get
        Set(value As Date)
            _currDate = value
            ' Both strings are set before CurrDate raises its own event. They use a two-digit
            ' day.month.year form and 24-hour time, so 14:05:09 gives "14:05:09".
            Me.CurrDateDateString = _currDate.ToString("dd.MM.yy")
            Me.CurrDateTimeString = _currDate.ToString("HH:mm:ss")
            RaisePropertyChanged("CurrDate")
        End Set
    End Property

    Private _currDateDateString As String
    Public Property CurrDateDateString As String
        Get
            Return _currDateDateString
        End Get
        Set(value As String)
            _currDateDateString = value
            RaisePropertyChanged("CurrDateDateString")
        End Set
    End Property

    Private _currDateTimeString As String
    Public Property CurrDateTimeString As String
        Get
            Return _currDateTimeString
        End Get
        Set(value As String)
            _currDateTimeString = value
            RaisePropertyChanged("CurrDateTimeString")
        End Set
    End Property

    Private _currValueUnit As String
    Public Property CurrValueUnit As String
        Get
            Return _currValueUnit
        End Get
        Set(value As String)
            _currValueUnit = value
            RaisePropertyChanged("CurrValueUnit")
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in must match the property name exactly, or WPF bindings on that property
    ''' will not refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    Public Enum ChartType
        Line
        Bar
    End Enum

    ''' <summary>
    ''' Copies the alpha, red, green and blue channels of the OxyColor one to one into a WPF Color.
    ''' Any exception gives a transparent brush.
    ''' </summary>
    Private Function ConvertToBrush(color As OxyColor) As SolidColorBrush
        Try
            Return New SolidColorBrush(New System.Windows.Media.Color With {
                .A = color.A,
                .B = color.B,
                .G = color.G,
                .R = color.R
            })
        Catch ex As Exception
            Return Brushes.Transparent
        End Try
    End Function

    ''' <summary>
    ''' Accepts colour names or hex strings understood by BrushConverter. If parsing fails, or the
    ''' result is not a SolidColorBrush, a transparent brush is returned.
    ''' </summary>
    Private Function ConvertToBrush(color As String) As SolidColorBrush
        Try
            Dim converter As New BrushConverter()
            Return CType(converter.ConvertFromString(color), SolidColorBrush)
        Catch ex As Exception
            Return Brushes.Transparent
        End Try
    End Function


End Class
