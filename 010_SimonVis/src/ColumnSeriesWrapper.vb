' Bundles one clsDataKonfig with the ColumnSeries drawn for it, its raw DataPoint list, its
' current ColumnItem list and its CustomLegendEntry.
Imports OxyPlot.Series
Imports System.Collections.Concurrent
Imports OxyPlot
Imports SiMon_Classes

Public Class ColumnSeriesWrapper
    Public Property MyDK As SiMon_Classes.clsDataKonfig
    Public Property ValueColl As List(Of OxyPlot.DataPoint)
    Public Property CurrValueColl As List(Of OxyPlot.Series.ColumnItem)
    Public Property Series As OxyPlot.Series.ColumnSeries
    Public Property LegendItem As CustomLegendEntry
End Class
