' Bundles what the diagram keeps per plotted series: its configuration and name, OxyPlot series,
' legend row and highlight element.
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Wpf
Imports System.Windows
Imports SiMon_Classes

Public Class clsDiagramSeriesWrapper
    Public Sub New()
    End Sub

    Public Property DKSName As String
    Public Property DK As clsDataKonfig
    Public Property Series As OxyPlot.Series.Series
    Public Property LegendEntry As clsDiagramLegendEntry
    Public Property HighlightItem As FrameworkElement
End Class
