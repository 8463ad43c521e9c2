' Derives a concrete class from DiagramBase in which each override only forwards to MyBase with
' the same arguments. Its behaviour is therefore identical to DiagramBase: Init builds the model
' and the left Y axis, but AddSeries, UpdateData, SetHighlights and the color and visibility hooks
' add nothing beyond the base behaviour. Members not listed here, such as the mouse handlers and
' InvalidatePlotView, are inherited unchanged.
Imports SiMon_Classes
Imports System.ComponentModel
Imports System.Windows.Media

Public Class DiagramOverridableDummy
    Inherits DiagramBase

    Public Overrides Sub Init(settings As clsDiagramSettings)
        MyBase.Init(settings)
    End Sub
    Public Overrides Sub BeforeBaseInit(settings As clsDiagramSettings)
        MyBase.BeforeBaseInit(settings)
    End Sub
    Public Overrides Sub InitAxes(settings As clsDiagramSettings)
        MyBase.InitAxes(settings)
    End Sub
    Public Overrides Sub AddSeries(settings As clsDiagramSettings, diagdk As clsDiagramDataKonfig)
        MyBase.AddSeries(settings, diagdk)
    End Sub
    Public Overrides Sub SetHighlights(pos As OxyPlot.ScreenPoint)
        MyBase.SetHighlights(pos)
    End Sub
    ''' <summary>
    ''' Only the optional-parameter UpdateData overload is overridden; the dictionary overload is
    ''' inherited as is.
    ''' </summary>
    Public Overrides Sub UpdateData(Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing, Optional appendData As Boolean = False)
        MyBase.UpdateData(dksname, data, appendData)
    End Sub
    Protected Overrides Sub DiagramSettingsChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramSettingsChangedHandler(sender, e)
    End Sub
    Protected Overrides Sub DiagramDKPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        MyBase.DiagramDKPropertyChangedHandler(sender, e)
    End Sub
    Protected Overrides Sub ChangeSeriesColor(seriesWrapper As clsDiagramSeriesWrapper, colorString As String)
        MyBase.ChangeSeriesColor(seriesWrapper, colorString)
    End Sub
    Protected Overrides Sub ChangeHighlightItemColor(seriesWrapper As clsDiagramSeriesWrapper, colorBrush As SolidColorBrush)
        MyBase.ChangeHighlightItemColor(seriesWrapper, colorBrush)
    End Sub
    Protected Overrides Sub SwitchSeriesVisibility(seriesWrapper As clsDiagramSeriesWrapper, isHidden As Boolean)
        MyBase.SwitchSeriesVisibility(seriesWrapper, isHidden)
    End Sub
    ''' <summary>
    ''' Forwards to the base, so every point is still reported as not visible.
    ''' </summary>
    Protected Overrides Function IsDataPointVisible(dp As OxyPlot.DataPoint) As Boolean
        Return MyBase.IsDataPointVisible(dp)
    End Function
    Public Overrides Sub CleanUp()
        MyBase.CleanUp()
    End Sub
End Class
