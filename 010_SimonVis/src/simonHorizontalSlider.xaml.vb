' Horizontal variant of simonSlider that builds its XAML-defined visual tree after the base
' constructor runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Helper

Public Class simonHorizontalSlider
    Inherits simonSlider
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
End Class
