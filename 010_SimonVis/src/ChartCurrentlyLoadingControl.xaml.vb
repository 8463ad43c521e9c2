''' <summary>
''' Interaction logic for ChartCurrentlyLoadingControl.xaml
''' </summary>
Public Class ChartCurrentlyLoadingControl
End Class
