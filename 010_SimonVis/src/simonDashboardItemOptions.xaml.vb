' Shows the options for one dashboard item, using the given setting as its data context.
Imports ColorPicker
Imports SiMon_Classes

Public Class simonDashboardItemOptions
    Inherits SimonControlBase

    Public Sub New(item As clsDashboardItemSetting)
        Me.InitializeComponent()
        Me.DataContext = item
    End Sub

End Class
