Option Explicit On
Option Strict On

Imports System.Windows.Media.Animation
Imports SiMon_Classes
Imports SiMon_ValueViewer
Imports SiMon_ValueViewer.Controls.WPF
Imports System.Windows

''' <summary>
''' Vertical layout of simonSlider. All behaviour, bindings and handlers come from the base
''' class.
''' </summary>
Public Class simonVerticalSlider : Inherits simonSlider


    Public Sub New()

        MyBase.New()

        '' This call is required by the designer.
        InitializeComponent()

        '' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
