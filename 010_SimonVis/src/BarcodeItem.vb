' Holds the width and solid brush colour of one barcode element.
Imports System.Windows.Media

Public Class BarcodeItem
    Public Property Width As Double
    Public Property Color As SolidColorBrush
End Class
